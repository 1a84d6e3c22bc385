// Stand-in for SQL Server's command: runs a T-SQL batch statement by statement on the SQLite file
// (translated by TSql.cs), with @name parameters and the batch's DECLAREd variables bound. The rows
// of the batch's SELECTs come back as a reader (one result set a SELECT). CREATE PROCEDURE stores
// the procedure's body in the file; EXEC runs it with its arguments bound as its parameters.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServer
{
    public class SqlServerCommand : DbCommand
    {
        private readonly SqliteCommand parameters = new SqliteCommand();

        public SqlServerCommand() { CommandType = CommandType.Text; CommandTimeout = 30; }

        public SqlServerCommand(string commandText, SqlServerConnection connection) : this()
        {
            CommandText = commandText;
            Connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbParameterCollection DbParameterCollection { get { return parameters.Parameters; } }
        protected override DbTransaction DbTransaction { get; set; }

        /// <summary>
        /// Does nothing here, where SqlCommand tries to stop a command that is running.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() { return new SqliteParameter(); }

        public override int ExecuteNonQuery()
        {
            // A batch of only DECLARE and SET statements gives 0 here, where SqlCommand gives -1.
            return Run(new List<DataTable>());
        }

        public override object ExecuteScalar()
        {
            var results = new List<DataTable>();
            Run(results);
            return results.Count > 0 && results[0].Rows.Count > 0 ? results[0].Rows[0][0] : null;
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            var results = new List<DataTable>();
            Run(results);
            // Rows are already read into tables, so the connection closes at once; SqlCommand
            // closes it when the reader closes, and streams rows rather than holding them all.
            if ((behavior & CommandBehavior.CloseConnection) != 0) Connection.Close();
            return new DataTableReader(results.Count > 0 ? results.ToArray() : new[] { new DataTable() });
        }

        private SqliteConnection Sqlite
        {
            get
            {
                var c = Connection as SqlServerConnection;
                if (c == null || c.Inner == null) throw new InvalidOperationException("ExecuteReader requires an open and available Connection.");
                return c.Inner;
            }
        }

        private int Run(List<DataTable> results)
        {
            var vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // Parameter values are only read: output and return-value parameters are never set
            // back, unlike SqlCommand.
            foreach (SqliteParameter p in parameters.Parameters)
                vars["@" + p.ParameterName.TrimStart('@')] = p.Value;
            string sql = CommandType == CommandType.StoredProcedure
                ? "EXEC " + CommandText + " " + string.Join(",", vars.Keys.Select(k => k + "=" + k))
                : CommandText;
            return RunBatch(sql, vars, results);
        }

        private int RunBatch(string sql, Dictionary<string, object> vars, List<DataTable> results)
        {
            int affected = 0;
            // GO lines split the text into batches here; SqlCommand sends GO to the server, which
            // reports a syntax error.
            foreach (string batch in Regex.Split(sql, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                List<List<Tok>> list = TSql.Split(TSql.Tokenize(batch));
                for (int i = 0; i < list.Count; ) i = Unit(list, i, true, batch, vars, results, ref affected);
            }
            return affected;
        }

        /// <summary>Runs (or, with run false, steps over) one statement, BEGIN .. END block or IF [ELSE]; the index after it.</summary>
        private int Unit(List<List<Tok>> list, int i, bool run, string batch, Dictionary<string, object> vars, List<DataTable> results, ref int affected)
        {
            List<Tok> st = list[i];
            if (st.Count == 1 && st[0].Is("BEGIN"))
            {
                for (i++; i < list.Count && !list[i][0].Is("END"); ) i = Unit(list, i, run, batch, vars, results, ref affected);
                return i + 1;
            }
            if (st[0].Is("IF"))
            {
                var test = new List<Tok> { new Tok(TokKind.Word, "CASE"), new Tok(TokKind.Word, "WHEN") };
                test.AddRange(st.Skip(1));
                test.AddRange(TSql.Tokenize("THEN 1 ELSE 0 END"));
                bool holds = run && Convert.ToInt64(Scalar(test, vars)) == 1;
                i = Unit(list, i + 1, run && holds, batch, vars, results, ref affected);
                if (i < list.Count && list[i][0].Is("ELSE")) i = Unit(list, i + 1, run && !holds, batch, vars, results, ref affected);
                return i;
            }
            if (run) affected += RunStatement(st, batch, vars, results);
            return i + 1;
        }

        private int RunStatement(List<Tok> st, string batch, Dictionary<string, object> vars, List<DataTable> results)
        {
            Tok first = st[0];
            if (TSql.IsProcedureDefinition(st)) return DefineProcedure(st, batch);
            if (first.Is("DROP") && st.Count > 2 && (st[1].Is("PROC") || st[1].Is("PROCEDURE")))
                return NonQuery("DELETE FROM TSQL_PROCEDURES WHERE Name = @name", new Dictionary<string, object> { { "@name", ProcedureName(st, 2) } });
            // SET options such as NOCOUNT are skipped and take no effect here, unlike on SQL
            // Server.
            if (first.Is("END") || first.Is("ELSE") || first.Is("SET") && !(st.Count > 2 && st[1].Kind == TokKind.Var)) return 0;
            if (first.Is("DECLARE"))
            {
                for (int i = 1; i < st.Count; i++)
                {
                    if (st[i].Kind != TokKind.Var) continue;
                    int end = TSql.Find(st, i + 1, st.Count, ",");
                    int eq = TSql.Find(st, i + 1, end, "=");
                    // The declared type is not applied, where SQL Server converts the value to it.
                    vars[st[i].Text] = eq < end ? Scalar(st.GetRange(eq + 1, end - eq - 1), vars) : null;
                    i = end;
                }
                return 0;
            }
            if (first.Is("SET"))
            {
                vars[st[1].Text] = Scalar(st.GetRange(3, st.Count - 3), vars);
                return 0;
            }
            if (first.Is("EXEC") || first.Is("EXECUTE")) return Exec(st, vars, results);
            if (first.Is("SELECT") && TSql.Find(st, 1, st.Count, "INTO") == st.Count)
            {
                // SELECT @v = expr, .. FROM ..: the variables take the values of the last row
                var assigned = new List<string>();
                var q = new List<Tok>(st);
                int from = TSql.Find(q, 1, q.Count, "FROM");
                for (int i = 1; i + 1 < from; i++)
                    if (q[i].Kind == TokKind.Var && q[i + 1].IsSym("=") && (q[i - 1].IsSym(",") || q[i - 1].Is("SELECT") || q[i - 2 < 0 ? 0 : i - 2].Is("TOP")))
                    {
                        assigned.Add(q[i].Text);
                        q.RemoveRange(i, 2);
                        from -= 2;
                    }
                DataTable dt = Query(TSql.Translate(q), Bind(q, vars));
                if (assigned.Count == 0) results.Add(dt);
                else if (dt.Rows.Count > 0)
                    for (int c = 0; c < assigned.Count; c++) vars[assigned[c]] = dt.Rows[dt.Rows.Count - 1][c];
                return 0;
            }
            return NonQuery(TSql.Translate(st), Bind(st, vars));
        }

        private int DefineProcedure(List<Tok> st, string batch)
        {
            string name = ProcedureName(st, 2);
            int asAt = TSql.Find(st, 3, st.Count, "AS");
            if (asAt >= st.Count) throw new InvalidOperationException("Incorrect syntax near '" + name + "': AS expected.");
            string names = string.Join(",", st.Skip(3).Take(asAt - 3).Where(t => t.Kind == TokKind.Var).Select(t => t.Text));
            string body = batch.Substring(st[asAt].End, st[st.Count - 1].End - st[asAt].End);
            return NonQuery("INSERT OR REPLACE INTO TSQL_PROCEDURES (Name, Params, Body) VALUES (@name, @params, @body)",
                new Dictionary<string, object> { { "@name", name }, { "@params", names }, { "@body", body } });
        }

        /// <summary>EXEC [@rc =] name arg, @param = arg, ..: the body runs with its parameters bound.</summary>
        private int Exec(List<Tok> st, Dictionary<string, object> vars, List<DataTable> results)
        {
            // With EXEC @rc = name .., @rc is not set to the procedure's return value here, unlike
            // SQL Server.
            int at = st.Count > 3 && st[1].Kind == TokKind.Var && st[2].IsSym("=") ? 3 : 1;
            string name = ProcedureName(st, at);
            var proc = Query("SELECT Params, Body FROM TSQL_PROCEDURES WHERE Name = @name", new Dictionary<string, object> { { "@name", name } });
            if (proc.Rows.Count == 0) throw new InvalidOperationException("Could not find stored procedure '" + name + "'.");
            string[] names = proc.Rows[0][0].ToString().Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            var args = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // A parameter the call leaves out is null, as defaults in the definition are not kept;
            // SQL Server uses the default or reports it missing.
            foreach (string p in names) args[p] = null;
            int i = at + 1;
            for (int n = 0; i < st.Count; n++)
            {
                int end = TSql.Find(st, i, st.Count, ",");
                string param = n < names.Length ? names[n] : "@" + n;
                if (st[i].Kind == TokKind.Var && i + 1 < end && st[i + 1].IsSym("=")) { param = st[i].Text; i += 2; }
                args[param] = Scalar(st.GetRange(i, end - i), vars);
                i = end + 1;
            }
            return RunBatch(proc.Rows[0][1].ToString(), args, results);
        }

        private static string ProcedureName(List<Tok> st, int at)
        {
            int i = at;
            while (i + 2 < st.Count && st[i + 1].IsSym(".")) i += 2;
            return st[i].Name;
        }

        private object Scalar(List<Tok> expr, Dictionary<string, object> vars)
        {
            var q = new List<Tok> { new Tok(TokKind.Word, "SELECT") };
            q.AddRange(expr);
            DataTable dt = Query(TSql.Translate(q), Bind(q, vars));
            return dt.Rows.Count > 0 ? dt.Rows[0][0] : null;
        }

        /// <summary>The values of the @names that the statement uses, spelled as it spells them.</summary>
        private static Dictionary<string, object> Bind(List<Tok> st, Dictionary<string, object> vars)
        {
            var bound = new Dictionary<string, object>();
            foreach (Tok t in st.Where(t => t.Kind == TokKind.Var && !t.Text.StartsWith("@@")))
            {
                object v;
                if (!vars.TryGetValue(t.Text, out v)) throw new InvalidOperationException("Must declare the scalar variable \"" + t.Text + "\".");
                if (v is DateTime) v = TSqlFunctions.Format((DateTime)v);
                bound[t.Text] = v ?? DBNull.Value;
            }
            return bound;
        }

        private SqliteCommand Command(string sql, Dictionary<string, object> bound)
        {
            var cmd = new SqliteCommand(sql, Sqlite) { CommandTimeout = CommandTimeout };
            foreach (var b in bound) cmd.Parameters.Add(new SqliteParameter(b.Key, b.Value));
            return cmd;
        }

        private int NonQuery(string sql, Dictionary<string, object> bound)
        {
            using (var cmd = Command(sql, bound)) return cmd.ExecuteNonQuery();
        }

        /// <summary>The rows of a SELECT; a column whose values share one type gets that type.</summary>
        private DataTable Query(string sql, Dictionary<string, object> bound)
        {
            var dt = new DataTable();
            var rows = new List<object[]>();
            using (var cmd = Command(sql, bound))
            using (var r = cmd.ExecuteReader())
            {
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    for (int i = 0; i < row.Length; i++) row[i] = Value(r, i);
                    rows.Add(row);
                }
                // A computed column (no declared type) whose values are all dates of the stand-in's text form
                // (GETDATE, a DATETIME column) is a datetime, as SQL Server types it.
                var dateColumns = Enumerable.Range(0, r.FieldCount).Where(i => rows.Any(x => x[i] is string) && rows.All(x => x[i] is DBNull || x[i] is string && DateText.IsMatch((string)x[i]))).ToList();
                System.Data.DataTable schema = null;
                try { if (dateColumns.Count > 0) schema = r.GetSchemaTable(); } catch (SqliteException) { }
                if (schema != null)
                {
                    foreach (int i in dateColumns.Where(i => Convert.ToString(schema.Rows[i]["DataTypeName"]).Trim() == ""))
                        foreach (var row in rows) if (row[i] is string) row[i] = DateTime.Parse((string)row[i], CultureInfo.InvariantCulture);
                }
                for (int i = 0; i < r.FieldCount; i++)
                {
                    var types = rows.Select(x => x[i]).Where(v => !(v is DBNull)).Select(v => v.GetType()).Distinct().ToList();
                    // Types come from the values, not from declared column types as with
                    // SqlDataReader: mixed int, long, double and decimal become decimal, all-null
                    // columns take SQLite's reported type, other mixes are object.
                    Type type = types.Count == 1 ? types[0]
                        : types.Count > 0 && types.All(x => x == typeof(long) || x == typeof(int) || x == typeof(decimal) || x == typeof(double)) ? typeof(decimal)
                        : types.Count == 0 ? r.GetFieldType(i) : typeof(object);
                    string name = r.GetName(i);
                    while (dt.Columns.Contains(name)) name += i.ToString(CultureInfo.InvariantCulture);
                    dt.Columns.Add(name, type);
                }
            }
            foreach (object[] row in rows) dt.Rows.Add(row);
            return dt;
        }

        private static readonly Regex DateText = new Regex(@"^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2}(\.\d+)?)?$");

        /// <summary>A value as SQL Server gives it: '' in a date column reads as 1900-01-01.</summary>
        private static object Value(SqliteDataReader r, int i)
        {
            try
            {
                return r.GetValue(i);
            }
            catch (FormatException)
            {
                string s = r.GetString(i);
                return string.IsNullOrWhiteSpace(s) ? (object)new DateTime(1900, 1, 1) : s;
            }
        }
    }
}
