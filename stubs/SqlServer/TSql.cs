// Stand-in for SQL Server's T-SQL: the text of a batch is split into statements and each one is
// rewritten into SQLite's dialect. Only the constructs that the project's SQL uses are handled:
//   [@T] names (kept: SQLite reads [..] names), N'..' literals, -- and /* */ comments, dbo. prefixes
//   several statements in one batch with or without ';' (and GO lines between batches)
//   TOP n                        -> SELECT * FROM (SELECT .. LIMIT n)
//   ISNULL / LEN / SUBSTRING     -> IFNULL / LENGTH / SUBSTR
//   GETDATE()                    -> a registered function (TSqlFunctions)
//   CONVERT(type, x[, style]), CAST(x AS type) -> TSQL_CONVERT('type', x[, style])
//   DATEDIFF / DATEPART / DATEADD(part, ..) -> the same registered functions, the part as text
//   WITH(UPDLOCK) and other table hints -> removed
//   UPDATE alias SET alias.c = .. FROM t alias JOIN .. WHERE .. -> UPDATE t AS alias SET c = .. FROM .. WHERE
//   DELETE alias FROM t alias JOIN .. WHERE .. -> DELETE FROM t WHERE rowid IN (SELECT alias.rowid FROM ..)
//   SELECT .. INTO #t FROM ..    -> CREATE TEMP TABLE [#t] AS SELECT .. FROM ..
//   a + b where the chain holds a text literal, ISNULL(x, 'text') or CONVERT((n)(var)char, x) -> a || b
//   DECLARE @v, SET @v = .., SELECT @v = .., IF cond .. [ELSE ..], BEGIN/END blocks, EXEC proc args,
//   CREATE/ALTER/DROP PROCEDURE: run by SqlServerCommand.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SqlServer
{
    internal enum TokKind { Word, Quoted, Str, Num, Var, Sym }

    internal sealed class Tok
    {
        public TokKind Kind;
        public string Text;
        public int Start, End;

        public Tok(TokKind kind, string text) { Kind = kind; Text = text; }

        public bool Is(string word)
        {
            return Kind == TokKind.Word && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
        }

        public bool IsSym(string s) { return Kind == TokKind.Sym && Text == s; }

        public string Name { get { return Kind == TokKind.Quoted ? Text.Substring(1, Text.Length - 2) : Text; } }

        public override string ToString()
        {
            if (Kind == TokKind.Str) return "'" + Text.Replace("'", "''") + "'";
            return Kind == TokKind.Word && Text.StartsWith("#") ? "[" + Text + "]" : Text;
        }
    }

    internal static class TSql
    {
        private static readonly string[] Hints = { "UPDLOCK", "NOLOCK", "ROWLOCK", "HOLDLOCK", "READPAST", "TABLOCK", "XLOCK", "PAGLOCK" };
        private static readonly string[] JoinWords = { "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "JOIN", "ON", "WHERE", "AS" };
        private static readonly string[] JoinStarts = { "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN" };

        public static List<Tok> Tokenize(string sql)
        {
            var list = new List<Tok>();
            int i = 0, n = sql.Length;
            while (i < n)
            {
                char c = sql[i];
                char d = i + 1 < n ? sql[i + 1] : '\0';
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && d == '-') { while (i < n && sql[i] != '\n') i++; continue; }
                if (c == '/' && d == '*') { int e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? n : e + 2; continue; }
                int start = i;
                Tok t;
                if (c == '\'' || ((c == 'N' || c == 'n') && d == '\''))
                {
                    if (c != '\'') i++;
                    var sb = new StringBuilder();
                    i++;
                    while (i < n)
                    {
                        if (sql[i] == '\'')
                        {
                            if (i + 1 < n && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; }
                            i++;
                            break;
                        }
                        sb.Append(sql[i++]);
                    }
                    t = new Tok(TokKind.Str, sb.ToString());
                }
                else if (c == '[' || c == '"')
                {
                    int e = sql.IndexOf(c == '[' ? ']' : '"', i + 1);
                    i = e < 0 ? n : e + 1;
                    t = new Tok(TokKind.Quoted, "[" + sql.Substring(start + 1, i - start - 2) + "]");
                }
                else if (char.IsDigit(c) || (c == '.' && char.IsDigit(d)))
                {
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    t = new Tok(TokKind.Num, sql.Substring(start, i - start));
                }
                else if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
                {
                    i++;
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '#' || sql[i] == '$' || sql[i] == '@')) i++;
                    t = new Tok(c == '@' ? TokKind.Var : TokKind.Word, sql.Substring(start, i - start));
                }
                else
                {
                    string two = sql.Substring(i, Math.Min(2, n - i));
                    bool pair = two == "<>" || two == "<=" || two == ">=" || two == "!=" || two == "||";
                    i += pair ? 2 : 1;
                    t = new Tok(TokKind.Sym, pair ? two : c.ToString());
                }
                t.Start = start;
                t.End = i;
                list.Add(t);
            }
            return list;
        }

        /// <summary>Splits a batch into statements at ';' and at the words that start a statement.</summary>
        public static List<List<Tok>> Split(List<Tok> toks)
        {
            var result = new List<List<Tok>>();
            var cur = new List<Tok>();
            int depth = 0, cases = 0;
            bool setSeen = false, bodySeen = false;
            foreach (Tok t in toks)
            {
                if (t.IsSym("(")) depth++;
                if (t.IsSym(")")) depth--;
                if (t.Is("CASE")) cases++;
                bool blockEnd = (t.Is("END") || t.Is("ELSE")) && cases == 0;
                if (t.Is("END") && cases > 0) cases--;
                if (depth == 0 && cur.Count > 0 && !IsProcedureDefinition(cur))
                {
                    string kind = cur[0].Text.ToUpperInvariant();
                    Tok prev = cur[cur.Count - 1];
                    bool starts =
                        t.IsSym(";") || blockEnd || t.Is("BEGIN") && !kind.Equals("BEGIN") ||
                        t.Is("UPDATE") || t.Is("INSERT") || t.Is("DELETE") || t.Is("DECLARE") || t.Is("EXEC") || t.Is("EXECUTE") ||
                        t.Is("CREATE") || t.Is("ALTER") || t.Is("DROP") || t.Is("TRUNCATE") || t.Is("IF") || t.Is("RETURN") ||
                        t.Is("SELECT") && !(prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || kind == "INSERT" && !bodySeen) ||
                        t.Is("SET") && !(kind == "UPDATE" && !setSeen);
                    if (starts || cur[0].Is("END") || cur[0].Is("ELSE"))
                    {
                        result.Add(cur);
                        cur = new List<Tok>();
                        setSeen = bodySeen = false;
                    }
                }
                if (t.IsSym(";") && depth == 0) continue;
                if (cur.Count > 0 && cur[0].Is("UPDATE") && t.Is("SET")) setSeen = true;
                if (cur.Count > 0 && cur[0].Is("INSERT") && (t.Is("SELECT") || t.Is("VALUES"))) bodySeen = true;
                cur.Add(t);
            }
            if (cur.Count > 0) result.Add(cur);
            return result;
        }

        public static bool IsProcedureDefinition(List<Tok> st)
        {
            return st.Count > 1 && (st[0].Is("CREATE") || st[0].Is("ALTER")) && (st[1].Is("PROC") || st[1].Is("PROCEDURE"));
        }

        /// <summary>The statement in SQLite's dialect.</summary>
        public static string Translate(List<Tok> stmt)
        {
            var t = new List<Tok>(stmt);
            for (int i = 0; i < t.Count; i++)
            {
                // table hints and schema prefixes
                if (t[i].Is("WITH") && i + 2 < t.Count && t[i + 1].IsSym("(") && Hints.Any(h => t[i + 2].Is(h)))
                {
                    // The hints are dropped, so a locking hint locks nothing by itself; SQLite's
                    // write lock on the whole file is all that keeps writers apart.
                    t.RemoveRange(i, Close(t, i + 1) - i + 1);
                    i--;
                    continue;
                }
                // Only dbo. is dropped; any other prefix stays, and SQLite reads it as the name of
                // an attached database, not a schema.
                if ((t[i].Is("dbo") || t[i].Text.Equals("[dbo]", StringComparison.OrdinalIgnoreCase)) && i + 1 < t.Count && t[i + 1].IsSym("."))
                {
                    t.RemoveRange(i, 2);
                    i--;
                    continue;
                }
                if (t[i].Kind != TokKind.Word || i + 1 >= t.Count || !t[i + 1].IsSym("(")) continue;
                string f = t[i].Text.ToUpperInvariant();
                // IFNULL keeps the type of whichever argument it returns, where ISNULL converts to
                // its first argument's type; LENGTH counts trailing spaces, which LEN leaves out,
                // so for 'ab' followed by two spaces LEN gives 2 and LENGTH 4.
                if (f == "ISNULL") t[i] = new Tok(TokKind.Word, "IFNULL");
                else if (f == "LEN") t[i] = new Tok(TokKind.Word, "LENGTH");
                else if (f == "SUBSTRING") t[i] = new Tok(TokKind.Word, "SUBSTR");
                else if ((f == "DATEDIFF" || f == "DATEPART" || f == "DATEADD") && i + 2 < t.Count)
                    t[i + 2] = new Tok(TokKind.Str, t[i + 2].Text);
                else if (f == "CONVERT")
                {
                    int comma = Find(t, i + 2, Close(t, i + 1), ",");
                    string type = string.Concat(t.Skip(i + 2).Take(comma - i - 2).Select(x => x.Text));
                    t.RemoveRange(i, comma - i);
                    t.InsertRange(i, new[] { new Tok(TokKind.Word, "TSQL_CONVERT"), new Tok(TokKind.Sym, "("), new Tok(TokKind.Str, type) });
                }
                else if (f == "CAST")
                {
                    int close = Close(t, i + 1);
                    int asAt = i + 2;
                    for (int k = i + 2, dep = 0; k < close; k++)
                    {
                        if (t[k].IsSym("(")) dep++;
                        if (t[k].IsSym(")")) dep--;
                        if (dep == 0 && t[k].Is("AS")) asAt = k;
                    }
                    string type = string.Concat(t.Skip(asAt + 1).Take(close - asAt - 1).Select(x => x.Text));
                    var expr = t.Skip(i + 2).Take(asAt - i - 2).ToList();
                    t.RemoveRange(i, close - i + 1);
                    var repl = new List<Tok> { new Tok(TokKind.Word, "TSQL_CONVERT"), new Tok(TokKind.Sym, "("), new Tok(TokKind.Str, type), new Tok(TokKind.Sym, ",") };
                    repl.AddRange(expr);
                    repl.Add(new Tok(TokKind.Sym, ")"));
                    t.InsertRange(i, repl);
                }
            }
            RewriteTop(t);
            RewriteConcat(t);
            if (t.Count > 2 && t[0].Is("UPDATE")) t = RewriteUpdateFrom(t);
            if (t.Count > 2 && t[0].Is("DELETE") && !t[1].Is("FROM") && Find(t, 2, t.Count, "FROM") == t.Count)
                t.Insert(1, new Tok(TokKind.Word, "FROM"));
            if (t.Count > 2 && t[0].Is("DELETE") && !t[1].Is("FROM"))
            {
                // DELETE alias FROM a alias JOIN .. WHERE ..: the rows of the alias that the join finds
                int from = Find(t, 2, t.Count, "FROM");
                string table = t[1].Text;
                for (int k = from + 2; k < t.Count; k++)
                    if (t[k].Text.Equals(t[1].Text, StringComparison.OrdinalIgnoreCase) && !t[k - 1].IsSym("."))
                    {
                        Tok named = t[k - 1].Is("AS") ? t[k - 2] : t[k - 1];
                        if (named.Kind == TokKind.Quoted || named.Kind == TokKind.Word && !JoinWords.Any(w => named.Is(w))) table = named.Text;
                        break;
                    }
                var o = new List<Tok> { new Tok(TokKind.Word, "DELETE FROM " + table + " WHERE rowid IN ( SELECT " + t[1].Text + ".rowid") };
                o.AddRange(t.Skip(from));
                o.Add(new Tok(TokKind.Sym, ")"));
                t = o;
            }
            int into = t.Count > 2 && t[0].Is("SELECT") ? Find(t, 1, t.Count, "INTO") : t.Count;
            if (into + 1 < t.Count)
            {
                // Every INTO target becomes a temporary table, a name without # too, where SQL
                // Server makes a permanent table for such a name.
                var o = new List<Tok> { new Tok(TokKind.Word, "CREATE TEMP TABLE"), t[into + 1], new Tok(TokKind.Word, "AS") };
                t.RemoveRange(into, 2);
                o.AddRange(t);
                t = o;
            }
            return string.Join(" ", t.Select(x => x.ToString()));
        }

        /// <summary>SELECT TOP n .. becomes SELECT * FROM (SELECT .. LIMIT n), so that it also holds in UNIONs and sub-queries.</summary>
        private static void RewriteTop(List<Tok> t)
        {
            for (int i = 0; i < t.Count; i++)
            {
                if (!t[i].Is("SELECT")) continue;
                int j = i + 1 < t.Count && t[i + 1].Is("DISTINCT") ? i + 2 : i + 1;
                if (j + 1 >= t.Count || !t[j].Is("TOP")) continue;
                // Only TOP n and TOP (n) are rewritten; PERCENT and WITH TIES get no special
                // handling here.
                int topLen = t[j + 1].IsSym("(") ? 4 : 2;
                string n = t[j + 1].IsSym("(") ? t[j + 2].Text : t[j + 1].Text;
                int end = j, dep = 0;
                for (; end < t.Count; end++)
                {
                    if (t[end].IsSym("(")) dep++;
                    if (t[end].IsSym(")") && --dep < 0) break;
                    if (dep == 0 && (t[end].Is("UNION") || t[end].Is("EXCEPT") || t[end].Is("INTERSECT"))) break;
                }
                t.InsertRange(end, new[] { new Tok(TokKind.Word, "LIMIT"), new Tok(TokKind.Num, n), new Tok(TokKind.Sym, ")") });
                t.RemoveRange(j, topLen);
                t.InsertRange(i, new[] { new Tok(TokKind.Word, "SELECT"), new Tok(TokKind.Sym, "*"), new Tok(TokKind.Word, "FROM"), new Tok(TokKind.Sym, "(") });
                i += 4;
            }
        }

        /// <summary>In a chain a + b + .. that holds a text literal, '+' joins text: '||'.</summary>
        private static void RewriteConcat(List<Tok> t)
        {
            for (int p = 1; p < t.Count - 1; p++)
            {
                // Without a recognised text operand '+' stays, and SQLite adds text as numbers:
                // for two varchar columns holding '12' and '3', a + b gives 15 here and '123' on
                // SQL Server.
                if (!t[p].IsSym("+") || !(t[p - 1].Kind != TokKind.Sym || t[p - 1].IsSym(")"))) continue;
                var pluses = new List<int> { p };
                var operands = new List<int[]>();
                int s = OperandStart(t, p - 1);
                operands.Add(new[] { s, p - 1 });
                while (s > 1 && t[s - 1].IsSym("+"))
                {
                    pluses.Add(s - 1);
                    int s2 = OperandStart(t, s - 2);
                    operands.Add(new[] { s2, s - 2 });
                    s = s2;
                }
                int r = p;
                while (r + 1 < t.Count && t[r].IsSym("+"))
                {
                    int e = OperandEnd(t, r + 1);
                    operands.Add(new[] { r + 1, e });
                    if (r != p) pluses.Add(r);
                    r = e + 1;
                }
                if (operands.Any(o => IsText(t, o)))
                    foreach (int q in pluses) t[q] = new Tok(TokKind.Sym, "||");
                p = r - 1;
            }
        }

        /// <summary>An operand that is text: a text literal, IFNULL/COALESCE(.., 'text') or a conversion to a character type.</summary>
        private static bool IsText(List<Tok> t, int[] o)
        {
            if (o[0] == o[1]) return t[o[0]].Kind == TokKind.Str;
            if (t[o[0]].Kind != TokKind.Word || !t[o[0] + 1].IsSym("(") || !t[o[1]].IsSym(")")) return false;
            if (t[o[0]].Is("TSQL_CONVERT")) return t[o[0] + 2].Kind == TokKind.Str && t[o[0] + 2].Text.ToUpperInvariant().Contains("CHAR");
            return (t[o[0]].Is("IFNULL") || t[o[0]].Is("COALESCE")) && t[o[1] - 1].Kind == TokKind.Str && t[o[1] - 2].IsSym(",");
        }

        private static int OperandStart(List<Tok> t, int k)
        {
            if (t[k].IsSym(")"))
            {
                k = Open(t, k);
                if (k > 0 && t[k - 1].Kind == TokKind.Word) k--;
            }
            while (k > 1 && t[k - 1].IsSym(".")) k -= 2;
            return k;
        }

        private static int OperandEnd(List<Tok> t, int k)
        {
            if (t[k].IsSym("(")) return Close(t, k);
            while (k + 2 < t.Count && t[k + 1].IsSym(".")) k += 2;
            if (k + 1 < t.Count && t[k].Kind == TokKind.Word && t[k + 1].IsSym("(")) return Close(t, k + 1);
            return k;
        }

        /// <summary>
        /// UPDATE x SET x.c = .. FROM a x JOIN b y ON .. WHERE w becomes
        /// UPDATE a AS x SET c = .. FROM b y WHERE (on-condition of x) AND (w).
        /// </summary>
        private static List<Tok> RewriteUpdateFrom(List<Tok> t)
        {
            string target = t[1].Name;
            int set = Find(t, 2, t.Count, "SET");
            int from = Find(t, set + 1, t.Count, "FROM");
            if (set >= t.Count || from >= t.Count) return t;
            int where = Find(t, from + 1, t.Count, "WHERE");
            var f = t.GetRange(from + 1, where - from - 1);
            var extra = new List<Tok>();
            string table = null, alias = null;
            for (int c = 0; c < f.Count && table == null; c++)
            {
                bool first = c == 0, afterJoin = c > 0 && (f[c - 1].Is("JOIN") || f[c - 1].IsSym(","));
                if (!(first || afterJoin) || Depth(f, c) != 0) continue;
                string name = f[c].Name, al = name;
                int next = c + 1;
                if (next < f.Count && f[next].Is("AS")) next++;
                if (next < f.Count && (f[next].Kind == TokKind.Word || f[next].Kind == TokKind.Quoted) && !JoinWords.Any(w => f[next].Is(w))) al = f[next++].Name;
                else next = c + 1;
                if (!al.Equals(target, StringComparison.OrdinalIgnoreCase)) continue;
                table = f[c].Text;
                alias = al;
                // the end of this entry's ON condition: the next join at depth 0
                int endOn = next;
                while (endOn < f.Count && !(Depth(f, endOn) == 0 && JoinStarts.Any(w => f[endOn].Is(w)) && endOn > next)) endOn++;
                if (first)
                {
                    // the first joined table takes the place of the target; its ON condition goes to WHERE
                    int k = next;
                    while (k < f.Count && !f[k].Is("JOIN")) k++;
                    int on = Find(f, k + 1, f.Count, "ON");
                    int onEnd = on + 1;
                    while (onEnd < f.Count && !(Depth(f, onEnd) == 0 && JoinStarts.Any(w => f[onEnd].Is(w)))) onEnd++;
                    if (on < f.Count) extra = f.GetRange(on + 1, onEnd - on - 1);
                    var rest = new List<Tok>();
                    if (k < f.Count)
                    {
                        rest.AddRange(f.GetRange(k + 1, Math.Min(on, f.Count) - k - 1));
                        rest.AddRange(f.GetRange(Math.Min(onEnd, f.Count), f.Count - Math.Min(onEnd, f.Count)));
                    }
                    f = rest;
                }
                else
                {
                    int joinStart = c - 1;
                    while (joinStart > 0 && JoinStarts.Any(w => f[joinStart - 1].Is(w))) joinStart--;
                    int on = Find(f, next, endOn, "ON");
                    if (on < endOn) extra = f.GetRange(on + 1, endOn - on - 1);
                    f.RemoveRange(joinStart, endOn - joinStart);
                }
            }
            if (table == null) return t;
            var sets = t.GetRange(set + 1, from - set - 1);
            for (int k = 0; k + 2 < sets.Count; k++)
                if ((k == 0 || sets[k - 1].IsSym(",") && Depth(sets, k) == 0) && sets[k + 1].IsSym("."))
                    sets.RemoveRange(k, 2);
            var o = new List<Tok> { t[0], new Tok(TokKind.Word, table), new Tok(TokKind.Word, "AS"), new Tok(TokKind.Word, alias), t[set] };
            o.AddRange(sets);
            if (f.Count > 0) { o.Add(new Tok(TokKind.Word, "FROM")); o.AddRange(f); }
            var conds = new List<List<Tok>>();
            if (extra.Count > 0) conds.Add(extra);
            if (where < t.Count) conds.Add(t.GetRange(where + 1, t.Count - where - 1));
            for (int k = 0; k < conds.Count; k++)
            {
                o.Add(new Tok(TokKind.Word, k == 0 ? "WHERE" : "AND"));
                o.Add(new Tok(TokKind.Sym, "("));
                o.AddRange(conds[k]);
                o.Add(new Tok(TokKind.Sym, ")"));
            }
            return o;
        }

        private static int Depth(List<Tok> t, int at)
        {
            int d = 0;
            for (int k = 0; k < at; k++)
            {
                if (t[k].IsSym("(")) d++;
                if (t[k].IsSym(")")) d--;
            }
            return d;
        }

        /// <summary>The first word or symbol s at depth 0 in [from, to); to when there is none.</summary>
        public static int Find(List<Tok> t, int from, int to, string s)
        {
            int d = 0;
            for (int k = from; k < to; k++)
            {
                if (d == 0 && (t[k].Is(s) || t[k].IsSym(s))) return k;
                if (t[k].IsSym("(")) d++;
                if (t[k].IsSym(")")) d--;
            }
            return to;
        }

        public static int Close(List<Tok> t, int open)
        {
            int d = 0;
            for (int k = open; k < t.Count; k++)
            {
                if (t[k].IsSym("(")) d++;
                if (t[k].IsSym(")") && --d == 0) return k;
            }
            return t.Count - 1;
        }

        private static int Open(List<Tok> t, int close)
        {
            int d = 0;
            for (int k = close; k >= 0; k--)
            {
                if (t[k].IsSym(")")) d++;
                if (t[k].IsSym("(") && --d == 0) return k;
            }
            return 0;
        }
    }
}
