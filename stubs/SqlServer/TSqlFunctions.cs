// Stand-in for SQL Server's built-in functions that the project's SQL calls and SQLite lacks:
// GETDATE, CONVERT/CAST (as TSQL_CONVERT), DATEDIFF, DATEPART and DATEADD. Dates are kept as text
// 'yyyy-MM-dd HH:mm:ss[.fff]'.
using System;
using System.Globalization;
using Mono.Data.Sqlite;

namespace SqlServer
{
    internal static class TSqlFunctions
    {
        public static void Register()
        {
            SqliteFunction.RegisterFunction(typeof(GetDate));
            SqliteFunction.RegisterFunction(typeof(Convert));
            SqliteFunction.RegisterFunction(typeof(DateDiff));
            SqliteFunction.RegisterFunction(typeof(DatePart));
            SqliteFunction.RegisterFunction(typeof(DateAdd));
        }

        public static string Format(DateTime d)
        {
            return d.ToString(d.Millisecond == 0 ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
        }

        private static DateTime ToDate(object v)
        {
            if (v is DateTime) return (DateTime)v;
            string s = System.Convert.ToString(v, CultureInfo.InvariantCulture).Trim();
            return s.Length == 0 ? new DateTime(1900, 1, 1) : DateTime.Parse(s, CultureInfo.InvariantCulture);
        }

        private static bool IsNull(object v) { return v == null || v is DBNull; }

        /// <summary>The T-SQL name of a date part in its long form.</summary>
        private static string Part(object p)
        {
            switch (p.ToString().ToLowerInvariant())
            {
                case "yy": case "yyyy": case "year": return "year";
                case "qq": case "q": case "quarter": return "quarter";
                case "mm": case "m": case "month": return "month";
                case "dy": case "y": case "dayofyear": return "dayofyear";
                case "dd": case "d": case "day": return "day";
                case "wk": case "ww": case "week": return "week";
                case "dw": case "w": case "weekday": return "weekday";
                case "hh": case "hour": return "hour";
                case "mi": case "n": case "minute": return "minute";
                case "ss": case "s": case "second": return "second";
                case "ms": case "millisecond": return "millisecond";
                default: throw new ArgumentException("Unknown date part: " + p);
            }
        }

        [SqliteFunction(Name = "GETDATE", Arguments = 0, FuncType = FunctionType.Scalar)]
        private sealed class GetDate : SqliteFunction
        {
            public override object Invoke(object[] args) { return Format(DateTime.Now); }
        }

        [SqliteFunction(Name = "TSQL_CONVERT", Arguments = -1, FuncType = FunctionType.Scalar)]
        private sealed class Convert : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                string type = args[0].ToString().ToLowerInvariant();
                object v = args[1];
                if (IsNull(v)) return DBNull.Value;
                int paren = type.IndexOf('(');
                string name = paren < 0 ? type : type.Substring(0, paren);
                int size;
                // A type with no length, such as varchar, keeps the whole text here; SQL Server's
                // CONVERT and CAST give varchar without a length 30 characters.
                if (paren < 0 || !int.TryParse(type.Substring(paren + 1).TrimEnd(')').Split(',')[0], out size)) size = 0;
                string text = System.Convert.ToString(v, CultureInfo.InvariantCulture).Trim();
                switch (name)
                {
                    case "int": case "bigint": case "smallint": case "tinyint": case "bit":
                        // Text with a fraction such as '1.5' gives 1 here, while SQL Server fails
                        // to convert a varchar holding a decimal point to int.
                        return text.Length == 0 ? 0L : (long)decimal.Truncate(decimal.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture));
                    case "decimal": case "numeric": case "money": case "float": case "real":
                        return text.Length == 0 ? 0d : double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
                    case "date":
                        return Format(ToDate(v).Date);
                    case "datetime": case "smalldatetime": case "datetime2":
                        return Format(ToDate(v));
                    case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext":
                        // Without a style argument, a date keeps its stored text here; SQL
                        // Server's default style for datetime to varchar gives the month-name form
                        // 'mon dd yyyy hh:miAM'.
                        if (args.Length > 2 && (v is DateTime || System.Text.RegularExpressions.Regex.IsMatch(text, @"^\d{4}-\d{2}-\d{2}")))
                        {
                            string style = args[2].ToString();
                            string fmt = style == "23" ? "yyyy-MM-dd" : style == "112" ? "yyyyMMdd" : style == "108" ? "HH:mm:ss"
                                : style == "121" ? "yyyy-MM-dd HH:mm:ss.fff" : "yyyy-MM-dd HH:mm:ss";
                            text = ToDate(v).ToString(fmt, CultureInfo.InvariantCulture);
                        }
                        return size > 0 && text.Length > size ? text.Substring(0, size) : text;
                    default:
                        return v;
                }
            }
        }

        [SqliteFunction(Name = "DATEDIFF", Arguments = 3, FuncType = FunctionType.Scalar)]
        private sealed class DateDiff : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (IsNull(args[1]) || IsNull(args[2])) return DBNull.Value;
                DateTime a = ToDate(args[1]), b = ToDate(args[2]);
                switch (Part(args[0]))
                {
                    case "year": return (long)(b.Year - a.Year);
                    case "quarter": return (long)((b.Year * 4 + (b.Month - 1) / 3) - (a.Year * 4 + (a.Month - 1) / 3));
                    case "month": return (long)((b.Year * 12 + b.Month) - (a.Year * 12 + a.Month));
                    case "week": return (long)(b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).Days / 7;
                    case "hour": return Ticks(a, b, TimeSpan.TicksPerHour);
                    case "minute": return Ticks(a, b, TimeSpan.TicksPerMinute);
                    case "second": return Ticks(a, b, TimeSpan.TicksPerSecond);
                    case "millisecond": return Ticks(a, b, TimeSpan.TicksPerMillisecond);
                    default: return (long)(b.Date - a.Date).Days;
                }
            }

            private static long Ticks(DateTime a, DateTime b, long unit) { return b.Ticks / unit - a.Ticks / unit; }
        }

        [SqliteFunction(Name = "DATEPART", Arguments = 2, FuncType = FunctionType.Scalar)]
        private sealed class DatePart : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (IsNull(args[1])) return DBNull.Value;
                DateTime d = ToDate(args[1]);
                switch (Part(args[0]))
                {
                    case "year": return (long)d.Year;
                    case "quarter": return (long)((d.Month - 1) / 3 + 1);
                    case "month": return (long)d.Month;
                    case "dayofyear": return (long)d.DayOfYear;
                    case "week": return (long)CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday);
                    // Sunday is always 1 here; SQL Server's weekday follows SET DATEFIRST, which
                    // makes Sunday 1 only under a setting such as the us_english default.
                    case "weekday": return (long)d.DayOfWeek + 1;
                    case "hour": return (long)d.Hour;
                    case "minute": return (long)d.Minute;
                    case "second": return (long)d.Second;
                    case "millisecond": return (long)d.Millisecond;
                    default: return (long)d.Day;
                }
            }
        }

        [SqliteFunction(Name = "DATEADD", Arguments = 3, FuncType = FunctionType.Scalar)]
        private sealed class DateAdd : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                if (IsNull(args[1]) || IsNull(args[2])) return DBNull.Value;
                int n = System.Convert.ToInt32(args[1], CultureInfo.InvariantCulture);
                DateTime d = ToDate(args[2]);
                switch (Part(args[0]))
                {
                    case "year": return Format(d.AddYears(n));
                    case "quarter": return Format(d.AddMonths(3 * n));
                    case "month": return Format(d.AddMonths(n));
                    case "week": return Format(d.AddDays(7 * n));
                    case "hour": return Format(d.AddHours(n));
                    case "minute": return Format(d.AddMinutes(n));
                    case "second": return Format(d.AddSeconds(n));
                    case "millisecond": return Format(d.AddMilliseconds(n));
                    default: return Format(d.AddDays(n));
                }
            }
        }
    }
}
