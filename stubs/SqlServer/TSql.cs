// Rewrites the T-SQL of the program's statements into PostgreSQL: a small tokenizer builds a tree
// of parenthesised groups, and each statement is written out again with the T-SQL forms turned
// into their PostgreSQL equivalents (TOP n, ISNULL, GETDATE(), table hints, [names], + on
// strings, CONVERT, CAST types, DATEADD/DATEDIFF/DATEPART, LEN, ISNUMERIC, TRY_PARSE (whole numbers), STR, IIF, @@IDENTITY, @@DATEFIRST (7: DATEPART's
// weekdays count from Sunday), N'...', DELETE t, INSERT t, db..name (master's or this database's),
// UPDATE t ... FROM joins holding t (first or joined), name = expression in a select list, COLLATE, INSERT t(t.a), SET t.a,
// ORDER BY t.a of a UNION, ORDER BY's NULLs (first, last with DESC),
// IF EXISTS ... BEGIN ... END ELSE BEGIN ... END, LIKE '[_]', a time alone ('hh:mm:ss.fff': 1900-01-01),
// CASE ... THEN '' ELSE <int> END, ALTER TABLE ... ALTER COLUMN / ADD with a T-SQL type,
// geography::Point(...).STDistance(geography::Point(...))).
// Unquoted names are folded to lower case by PostgreSQL, as T-SQL ignores their case; [Name]
// becomes "name" to match.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SqlServer
{
    public static class TSql
    {
        class N { public char K; public string S; public List<N> Kids; }   // K: s string, n number, w word, q [name], o operator, g (group)

        static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "READPAST", "XLOCK", "PAGLOCK", "NOWAIT" };

        static readonly Dictionary<string, string> Types = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "nvarchar", "varchar" }, { "varchar", "varchar" }, { "nchar", "char" }, { "char", "char" }, { "ntext", "text" }, { "text", "text" },
            { "datetime", "timestamp" }, { "smalldatetime", "timestamp" }, { "datetime2", "timestamp" }, { "date", "date" }, { "time", "time" },
            { "bit", "smallint" }, { "tinyint", "smallint" }, { "smallint", "smallint" }, { "int", "integer" }, { "integer", "integer" }, { "bigint", "bigint" },
            { "money", "numeric(19,4)" }, { "smallmoney", "numeric(19,4)" }, { "decimal", "numeric" }, { "numeric", "numeric" }, { "float", "double precision" },
            { "real", "real" }, { "uniqueidentifier", "uuid" }, { "image", "bytea" }, { "varbinary", "bytea" }, { "binary", "bytea" }
        };

        // CONVERT styles of dates as PostgreSQL to_char/to_timestamp patterns.
        static readonly Dictionary<int, string> Styles = new Dictionary<int, string>
        {
            { 1, "MM/DD/YY" }, { 101, "MM/DD/YYYY" }, { 2, "YY.MM.DD" }, { 102, "YYYY.MM.DD" }, { 3, "DD/MM/YY" }, { 103, "DD/MM/YYYY" },
            { 4, "DD.MM.YY" }, { 104, "DD.MM.YYYY" }, { 5, "DD-MM-YY" }, { 105, "DD-MM-YYYY" }, { 8, "HH24:MI:SS" }, { 108, "HH24:MI:SS" },
            { 12, "YYMMDD" }, { 112, "YYYYMMDD" }, { 20, "YYYY-MM-DD HH24:MI:SS" }, { 120, "YYYY-MM-DD HH24:MI:SS" },
            { 21, "YYYY-MM-DD HH24:MI:SS.MS" }, { 121, "YYYY-MM-DD HH24:MI:SS.MS" }, { 126, "YYYY-MM-DD\"T\"HH24:MI:SS.MS" }
        };

        // Date parts: name or abbreviation -> PostgreSQL field.
        static readonly Dictionary<string, string> Parts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "year", "year" }, { "yy", "year" }, { "yyyy", "year" }, { "quarter", "quarter" }, { "qq", "quarter" }, { "q", "quarter" },
            { "month", "month" }, { "mm", "month" }, { "m", "month" }, { "dayofyear", "doy" }, { "dy", "doy" }, { "y", "doy" },
            { "day", "day" }, { "dd", "day" }, { "d", "day" }, { "week", "week" }, { "wk", "week" }, { "ww", "week" },
            { "weekday", "dow" }, { "dw", "dow" }, { "hour", "hour" }, { "hh", "hour" }, { "minute", "minute" }, { "mi", "minute" },
            { "n", "minute" }, { "second", "second" }, { "ss", "second" }, { "s", "second" }, { "millisecond", "millisecond" }, { "ms", "millisecond" }
        };

        /// <summary>The statement in PostgreSQL; names receives each name of the text by its lower-case form.</summary>
        public static string Rewrite(string sql, Dictionary<string, string> names)
        {
            int p = 0;
            var nodes = Parse(sql, ref p, false);
            // DECLARE @a INT = 1, @b INT = 2 ahead of a statement (the paged reads): the values
            // stand in for the names.
            if (nodes.Count > 0 && Is(nodes[0], "DECLARE"))
            {
                var vars = new Dictionary<string, N>(StringComparer.OrdinalIgnoreCase);
                int i = 1;
                for (; i + 3 < nodes.Count && nodes[i].K == 'w' && nodes[i].S.StartsWith("@") && nodes[i + 2].S == "="; i += 4)
                {
                    vars[nodes[i].S] = nodes[i + 3];
                    if (i + 4 < nodes.Count && nodes[i + 4].S == ",") i++;
                }
                nodes = Subst(nodes.GetRange(i, nodes.Count - i), vars);
            }
            // IF EXISTS (q) BEGIN SELECT ... END ELSE BEGIN SELECT ... END (088 asks so whether a
            // column exists): the rows of the branch that holds, as one SELECT.
            if (nodes.Count > 4 && Is(nodes[0], "IF") && Is(nodes[1], "EXISTS") && nodes[2].K == 'g' && Is(nodes[3], "BEGIN"))
            {
                int e1 = nodes.FindIndex(4, n => Is(n, "END"));
                if (e1 > 0 && e1 + 3 < nodes.Count && Is(nodes[e1 + 1], "ELSE") && Is(nodes[e1 + 2], "BEGIN") && Is(nodes[nodes.Count - 1], "END"))
                {
                    N W(string s) => new N { K = 'w', S = s };
                    N G(List<N> k) => new N { K = 'g', Kids = k };
                    N q = nodes[2];
                    nodes = new List<N> { W("SELECT"), new N { K = 'o', S = "*" }, W("FROM"), G(nodes.GetRange(4, e1 - 4)), W("tsql_a"), W("WHERE"), W("EXISTS"), q,
                        W("UNION"), W("ALL"), W("SELECT"), new N { K = 'o', S = "*" }, W("FROM"), G(nodes.GetRange(e1 + 3, nodes.Count - e1 - 4)), W("tsql_b"),
                        W("WHERE"), W("NOT"), W("EXISTS"), q };
                }
            }
            // ALTER TABLE t ALTER COLUMN c <type> [NOT] NULL (088 retypes an attribute's column):
            // ALTER COLUMN c TYPE <type> USING CAST(c AS <type>), then DROP or SET NOT NULL;
            // ALTER TABLE t ADD c <type> ...: the type by its PostgreSQL name.
            if (nodes.Count > 5 && Is(nodes[0], "ALTER") && Is(nodes[1], "TABLE"))
            {
                if (nodes.Count > 6 && Is(nodes[3], "ALTER") && Is(nodes[4], "COLUMN"))
                {
                    int n = Is(nodes[nodes.Count - 1], "NULL") ? (Is(nodes[nodes.Count - 2], "NOT") ? 2 : 1) : 0;
                    string c = R(nodes.GetRange(5, 1)), t = Type(nodes.GetRange(6, nodes.Count - 6 - n));
                    Collect(nodes, names);
                    return "ALTER TABLE " + R(nodes.GetRange(2, 1)) + " ALTER COLUMN " + c + " TYPE " + t + " USING CAST(" + c + " AS " + t + ")" +
                        (n == 0 ? "" : ", ALTER COLUMN " + c + (n == 2 ? " SET" : " DROP") + " NOT NULL");
                }
                if (Is(nodes[3], "ADD") && Types.ContainsKey(nodes[5].S))
                {
                    int k = nodes.Count > 6 && nodes[6].K == 'g' ? 2 : 1;
                    nodes[5] = new N { K = 'w', S = Type(nodes.GetRange(5, k)) };
                    if (k == 2) nodes.RemoveAt(6);
                }
            }
            // UPDATE t SET ... FROM t INNER JOIN x ON c [WHERE w]: the rows of t itself, so
            // FROM x WHERE (c) [AND (w)].
            int f = nodes.FindIndex(n => Is(n, "FROM")), w = nodes.FindIndex(n => Is(n, "WHERE"));
            bool bUpdate = nodes.Count > 2 && Is(nodes[0], "UPDATE") && Is(nodes[2], "SET") && f > 0;
            if (bUpdate && f + 5 < nodes.Count && Is(nodes[f + 1], nodes[1].S) && Is(nodes[f + 2], "INNER") && Is(nodes[f + 3], "JOIN") && Is(nodes[f + 5], "ON")
                && !nodes.Skip(f + 6).Take((w < 0 ? nodes.Count : w) - f - 6).Any(n => Is(n, "JOIN")))
            {
                var on = new N { K = 'g', Kids = nodes.Skip(f + 6).Take((w < 0 ? nodes.Count : w) - f - 6).ToList() };
                var rest = nodes.Take(f + 1).Concat(new[] { nodes[f + 4], new N { K = 'w', S = "WHERE" }, on }).ToList();
                if (w >= 0) rest.AddRange(new[] { new N { K = 'w', S = "AND" }, new N { K = 'g', Kids = nodes.Skip(w + 1).ToList() } });
                nodes = rest;
            }
            // UPDATE t SET c = e, ... FROM <joins holding t anywhere, as t or t a, also inside a first (...)>
            // [WHERE w]: T-SQL updates the rows of t that the joins give. PostgreSQL would join the
            // target with a second copy (names ambiguous, or the table twice), so the values come
            // from the joins in a subquery tied to the target row through ctid:
            // UPDATE t AS tsql_u SET (c, ...) = (SELECT e, ... FROM <joins> WHERE a.ctid = tsql_u.ctid
            // [AND (w)] LIMIT 1) WHERE tsql_u.ctid IN (SELECT a.ctid FROM <joins> [WHERE (w)]).
            else if (bUpdate && mTargetInFrom(nodes, f, nodes[1].S) is string a)
            {
                var from = nodes.Skip(f + 1).Take((w < 0 ? nodes.Count : w) - f - 1).ToList();
                var where = w < 0 ? new List<N>() : new List<N> { new N { K = 'w', S = "AND" }, new N { K = 'g', Kids = nodes.Skip(w + 1).ToList() } };
                // A lone value or parameter stays a plain assignment (its type is the column's).
                var cols = new List<N>();
                var vals = new List<N> { new N { K = 'w', S = "SELECT" } };
                var plain = new List<N>();
                foreach (var set in Args(nodes.Skip(3).Take(f - 3).ToList()))
                {
                    int eq = set.FindIndex(n => n.S == "=");
                    var into = set.Count == eq + 2 && (set[eq + 1].K != 'w' || Is(set[eq + 1], "NULL") || set[eq + 1].S.StartsWith("@")) ? plain : cols;
                    if (into.Count > 0) into.Add(new N { K = 'o', S = "," });
                    if (into == plain) { plain.AddRange(new[] { set[eq - 1], set[eq], set[eq + 1] }); continue; }
                    if (vals.Count > 1) vals.Add(new N { K = 'o', S = "," });
                    cols.Add(set[eq - 1]);
                    vals.AddRange(set.Skip(eq + 1));
                }
                N W(string s) => new N { K = 'w', S = s };
                vals.Add(W("FROM"));
                vals.AddRange(from);
                vals.AddRange(new[] { W("WHERE"), W(a + ".ctid"), new N { K = 'o', S = "=" }, W("tsql_u.ctid") }.Concat(where));
                vals.AddRange(new[] { W("LIMIT"), new N { K = 'n', S = "1" } });
                var ids = new List<N> { W("SELECT"), W(a + ".ctid"), W("FROM") }.Concat(from).ToList();
                if (w >= 0) ids.AddRange(new[] { W("WHERE"), where[1] });
                var upd = new List<N> { nodes[0], nodes[1], W("AS"), W("tsql_u"), nodes[2] }.Concat(plain).ToList();
                if (cols.Count > 0)
                {
                    if (plain.Count > 0) upd.Add(new N { K = 'o', S = "," });
                    upd.AddRange(new[] { new N { K = 'g', Kids = cols }, new N { K = 'o', S = "=" }, new N { K = 'g', Kids = vals } });
                }
                nodes = upd.Concat(new[] { W("WHERE"), W("tsql_u.ctid"), W("IN"), new N { K = 'g', Kids = ids } }).ToList();
            }
            // UPDATE t SET t.a = 1: PostgreSQL takes no table name before a SET column.
            if (nodes.Count > 2 && Is(nodes[0], "UPDATE"))
                for (int j = 2; j + 3 < nodes.Count && !Is(nodes[j], "FROM") && !Is(nodes[j], "WHERE"); j++)
                    if ((Is(nodes[j - 1], "SET") || nodes[j - 1].S == ",") && Is(nodes[j], nodes[1].S) && nodes[j + 1].S == "." && nodes[j + 3].S == "=") nodes.RemoveRange(j, 2);
            // DELETE [FROM] t FROM t a JOIN ... [WHERE w]: the rows of a, so
            // DELETE FROM t WHERE ctid IN (SELECT a.ctid FROM t a JOIN ... [WHERE w]).
            int d = nodes.Count > 1 && Is(nodes[0], "DELETE") ? (Is(nodes[1], "FROM") ? 2 : 1) : -1;
            if (d > 0 && d + 3 < nodes.Count && Is(nodes[d + 1], "FROM") && Is(nodes[d + 2], nodes[d].S))
            {
                N a = nodes[d + 3].K == 'w' && !new[] { "WHERE", "INNER", "LEFT", "RIGHT", "JOIN", "CROSS", "FULL" }.Any(k => Is(nodes[d + 3], k)) ? nodes[d + 3] : nodes[d];
                var sel = new List<N> { new N { K = 'w', S = "SELECT" }, new N { K = 'w', S = a.S + ".ctid" } }.Concat(nodes.Skip(d + 1)).ToList();
                nodes = new List<N> { new N { K = 'w', S = "DELETE" }, new N { K = 'w', S = "FROM" }, nodes[d], new N { K = 'w', S = "WHERE" },
                    new N { K = 'w', S = "ctid" }, new N { K = 'w', S = "IN" }, new N { K = 'g', Kids = sel } };
            }
            // SELECT t.a AS x ... UNION ... ORDER BY t.a: PostgreSQL orders a union by its output
            // names only, so t.a becomes x, the name the first SELECT gives it.
            int u = nodes.FindIndex(n => Is(n, "UNION")), o = nodes.FindLastIndex(n => Is(n, "ORDER"));
            for (int j = o + 2; u > 0 && o > u && j + 2 < nodes.Count; j++)
                for (int k = 0; nodes[j].K == 'w' && nodes[j + 1].S == "." && k + 4 < u; k++)
                    if (Is(nodes[k], nodes[j].S) && nodes[k + 1].S == "." && Is(nodes[k + 2], nodes[j + 2].S) && Is(nodes[k + 3], "AS"))
                    { nodes.RemoveRange(j, 3); nodes.Insert(j, nodes[k + 4]); break; }
            CaseInts(nodes);
            Collect(nodes, names);
            return R(nodes);
        }

        static readonly HashSet<string> IntCalls = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "DATEDIFF", "DATEPART", "COUNT", "LEN", "YEAR", "MONTH", "DAY", "CHARINDEX" };

        // CASE ... THEN '' ELSE <integer> END: SQL Server converts '' to the CASE's int (0);
        // PostgreSQL refuses, so the '' becomes 0 where another branch is an int call or number.
        static void CaseInts(List<N> L)
        {
            foreach (var g in L.Where(n => n.K == 'g')) CaseInts(g.Kids);
            for (int c = L.FindIndex(n => Is(n, "CASE")); c >= 0; c = L.FindIndex(c + 1, n => Is(n, "CASE")))
            {
                int e = L.FindIndex(c, n => Is(n, "END"));
                if (e < 0) return;
                var vals = Enumerable.Range(c, e - c).Where(j => Is(L[j], "THEN") || Is(L[j], "ELSE")).Select(j => j + 1).ToList();
                bool bInt = vals.Any(j => L[j].K == 'n' && !L[j].S.Contains(".") || L[j].K == 'w' && IntCalls.Contains(L[j].S) && L[j + 1].K == 'g');
                foreach (int j in vals)
                    if (bInt && L[j].S == "''" && (Is(L[j + 1], "ELSE") || Is(L[j + 1], "WHEN") || Is(L[j + 1], "END"))) L[j] = new N { K = 'n', S = "0" };
            }
        }

        static List<N> Parse(string s, ref int p, bool nested)
        {
            var list = new List<N>();
            while (p < s.Length)
            {
                char c = s[p];
                int st = p;
                if (char.IsWhiteSpace(c)) { p++; continue; }
                if (c == '-' && At(s, p + 1, '-')) { while (p < s.Length && s[p] != '\n') p++; continue; }
                if (c == '/' && At(s, p + 1, '*')) { int e = s.IndexOf("*/", p + 2, StringComparison.Ordinal); p = e < 0 ? s.Length : e + 2; continue; }
                if (c == ')' && nested) { p++; return list; }
                if (c == '(') { p++; list.Add(new N { K = 'g', Kids = Parse(s, ref p, true) }); continue; }
                if ((c == 'N' || c == 'n') && At(s, p + 1, '\'')) { p++; st++; c = '\''; }
                if (c == '\'')
                {
                    for (p++; p < s.Length; p++) if (s[p] == '\'') { if (At(s, p + 1, '\'')) p++; else break; }
                    p++;
                    list.Add(new N { K = 's', S = s.Substring(st, Math.Min(p, s.Length) - st) });
                }
                else if (c == '[' || c == '"')
                {
                    int e = s.IndexOf(c == '[' ? ']' : '"', p + 1);
                    if (e < 0) e = s.Length;
                    list.Add(new N { K = 'q', S = s.Substring(p + 1, e - p - 1) });
                    p = e + 1;
                }
                else if (char.IsDigit(c) || c == '.' && p + 1 < s.Length && char.IsDigit(s[p + 1]))
                {
                    while (p < s.Length)
                        if (char.IsDigit(s[p]) || s[p] == '.') p++;
                        else if ((s[p] == 'e' || s[p] == 'E') && p + 1 < s.Length && (char.IsDigit(s[p + 1]) || s[p + 1] == '-' || s[p + 1] == '+')) p += 2;
                        else break;
                    list.Add(new N { K = 'n', S = s.Substring(st, p - st) });
                }
                else if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    while (p < s.Length && (char.IsLetterOrDigit(s[p]) || s[p] == '_' || s[p] == '@' || s[p] == '#' || s[p] == '$')) p++;
                    list.Add(new N { K = 'w', S = s.Substring(st, p - st) });
                }
                else
                {
                    p += p + 1 < s.Length && "<>!=|:".IndexOf(c) >= 0 && "<>=|:".IndexOf(s[p + 1]) >= 0 ? 2 : 1;
                    list.Add(new N { K = 'o', S = s.Substring(st, p - st) });
                }
            }
            return list;
        }

        static List<N> Unqualify(List<N> k) =>
            k.Where((n, j) => !((n.K == 'w' || n.K == 'q') && j + 1 < k.Count && k[j + 1].S == ".") && !(n.S == "." && j > 0 && (k[j - 1].K == 'w' || k[j - 1].K == 'q'))).ToList();

        // The name the target t of an UPDATE goes by in its FROM (its alias, or t), where t is a
        // table of the FROM's joins (first, or after a JOIN, also inside a first group); else null.
        static string mTargetInFrom(List<N> nodes, int f, string t) => mTargetIn(nodes.Skip(f + 1).ToList(), t);

        static string mTargetIn(List<N> L, string t)
        {
            for (int k = 0; k < L.Count && !Is(L[k], "WHERE"); k++)
            {
                if (k > 0 && !Is(L[k - 1], "JOIN")) continue;
                if (k == 0 && L[0].K == 'g' && mTargetIn(L[0].Kids, t) is string g) return g;
                if (!Is(L[k], t)) continue;
                N a = k + 2 < L.Count && Is(L[k + 1], "AS") ? L[k + 2] : k + 1 < L.Count ? L[k + 1] : null;
                return a != null && a.K == 'w' && !new[] { "WHERE", "INNER", "LEFT", "RIGHT", "JOIN", "CROSS", "FULL", "ON", "WITH" }.Any(w => Is(a, w)) ? a.S : t;
            }
            return null;
        }

        static bool At(string s, int p, char c) => p < s.Length && s[p] == c;

        static List<N> Subst(List<N> L, Dictionary<string, N> vars) =>
            L.Select(n => n.K == 'g' ? new N { K = 'g', Kids = Subst(n.Kids, vars) } : n.K == 'w' && vars.TryGetValue(n.S, out N v) ? v : n).ToList();

        // A SELECT's columns are named as its select list spells them (a derived table's or
        // subquery's too); a name written only after its FROM (a condition, a join) leaves the
        // columns of * named as the table declares them, as SQL Server names them.
        static void Collect(List<N> nodes, Dictionary<string, string> names)
        {
            int from = nodes.Count > 0 && Is(nodes[0], "SELECT") ? nodes.FindIndex(n => Is(n, "FROM")) : -1;
            for (int i = 0; i < nodes.Count; i++)
            {
                var n = nodes[i];
                if (n.K == 'g') { if (from < 0 || i < from || n.Kids.Count > 0 && Is(n.Kids[0], "SELECT")) Collect(n.Kids, names); }
                else if ((from < 0 || i < from) && (n.K == 'w' || n.K == 'q') && !names.ContainsKey(n.S.ToLowerInvariant())) names[n.S.ToLowerInvariant()] = n.S;
            }
        }

        static bool IsHints(N n) => n.K == 'g' && n.Kids.Count > 0 && n.Kids.All(k => k.K == 'w' && Hints.Contains(k.S) || k.S == ",");

        static bool Is(N n, string word) => n != null && (n.K == 'w' || n.K == 'q') && string.Equals(n.S, word, StringComparison.OrdinalIgnoreCase);

        // One level of the tree written out as PostgreSQL.
        static string R(List<N> L)
        {
            var sb = new StringBuilder();
            string limit = null;
            bool bSelectList = false, bOrderBy = false;
            for (int i = 0; i < L.Count; i++)
            {
                N n = L[i], nx = i + 1 < L.Count ? L[i + 1] : null;
                if (bOrderBy && (n.S == "," || n.S == ";" || Is(n, "OFFSET") || Is(n, "FOR")))   // ORDER BY a: NULL first, as SQL Server
                { Add(sb, Is(L[i - 1], "DESC") ? "NULLS LAST" : "NULLS FIRST"); bOrderBy = n.S == ","; }  // sorts it (last with DESC)
                if (Is(n, "ORDER") && Is(nx, "BY")) bOrderBy = true;
                if (Is(n, "SELECT")) bSelectList = true; else if (Is(n, "FROM")) bSelectList = false;
                if (bSelectList && n.K == 'w' && nx?.S == "=" && i + 2 < L.Count && (L[i - 1].S == "," || Is(L[i - 1], "SELECT")))
                {                                                                            // name = expression in a select list
                    int e = i + 2;
                    while (e < L.Count && L[e].S != "," && !Is(L[e], "FROM")) e++;
                    Add(sb, R(L.GetRange(i + 2, e - i - 2)) + " AS " + n.S); i = e - 1; continue;
                }
                if (IsHints(n)) continue;                                                    // t (NOLOCK)
                if (Is(n, "geography") && nx?.S == "::" && i + 6 < L.Count && Is(L[i + 5], "STDistance") && L[i + 6].K == 'g' && L[i + 6].Kids.Count == 4)
                {   // geography::Point(lat, lng, srid).STDistance(geography::Point(...)): metres (the schema's geo_distance)
                    var p = Args(L[i + 3].Kids); var q = Args(L[i + 6].Kids[3].Kids);
                    Add(sb, "geo_distance(" + R(p[0]) + ", " + R(p[1]) + ", " + R(q[0]) + ", " + R(q[1]) + ")"); i += 6; continue;
                }
                if (Is(n, "COLLATE") && nx?.K == 'w')                                        // a case-sensitive collation -> "C"
                { if (nx.S.IndexOf("_CS", StringComparison.OrdinalIgnoreCase) >= 0) Add(sb, "COLLATE \"C\""); i++; continue; }
                if ((Is(n, "WITH") && IsHints(nx)) || (Is(n, "OPTION") && nx?.K == 'g') || (Is(n, "dbo") && nx?.S == ".")) { i++; continue; }
                if (n.S == "." && nx?.S == ".")                                              // master..name -> master.name (a schema here),
                { if (i > 0 && !Is(L[i - 1], "master")) Add(sb, ".public"); continue; }      // db..name -> db.public.name (db: this database)
                if (Is(n, "INSERT") && !Is(nx, "INTO")) { Add(sb, n.S + " INTO"); continue; }   // INSERT t(...) -> INSERT INTO t(...)
                if (Is(n, "TOP") && nx != null)                                              // TOP n -> LIMIT n at the end
                {
                    limit = nx.K == 'g' ? R(nx.Kids) : nx.S;
                    i += Is(i + 2 < L.Count ? L[i + 2] : null, "PERCENT") ? 2 : 1;
                    continue;
                }
                if (Is(n, "DELETE") && nx != null && (nx.K == 'w' || nx.K == 'q') && !Is(nx, "FROM"))   // DELETE t WHERE / DELETE t FROM t
                {
                    bool bFrom = L.Skip(i + 2).Any(k => Is(k, "FROM"));
                    Add(sb, bFrom ? "DELETE" : "DELETE FROM");
                    if (bFrom) i++;
                    continue;
                }
                if (n.S == ";" && limit != null) { Add(sb, "LIMIT " + limit); limit = null; }
                if ((n.K == 'w' || n.K == 'q') && nx?.K == 'g' && i > 0 && (Is(L[i - 1], "INTO") || Is(L[i - 1], "INSERT")))   // INSERT t(t.a, t.b) -> t(a, b)
                { Add(sb, (n.K == 'q' ? "\"" + n.S.ToLowerInvariant() + "\"" : n.S) + "(" + R(Unqualify(nx.Kids)) + ")"); i++; continue; }
                if (n.K == 'w' && nx?.K == 'g' && !IsHints(nx)) { Add(sb, Call(n.S, nx.Kids)); i++; continue; }
                switch (n.K)
                {
                    case 'q': Add(sb, "\"" + n.S.ToLowerInvariant() + "\""); break;
                    case 'g': Add(sb, "(" + R(n.Kids) + ")"); break;
                    case 's' when i > 0 && Is(L[i - 1], "AS") && n.S[0] == '\'':            // a column alias in quotes: AS 'a b' -> AS "a b"
                        Add(sb, "\"" + n.S.Substring(1, n.S.Length - 2).Replace("''", "'") + "\""); break;
                    case 's' when i > 0 && Is(L[i - 1], "LIKE"):                             // LIKE 'a[_]b': T-SQL's escaped _ and % -> \_ and \%
                        Add(sb, n.S.Replace("[_]", "\\_").Replace("[%]", "\\%")); break;
                    case 's' when System.Text.RegularExpressions.Regex.IsMatch(n.S, @"^'\d\d:\d\d:\d\d\.\d\d\d'$"):   // a time alone ('00:00:00.000', DataTools.gsTime2Sql)
                        Add(sb, "'1900-01-01 " + n.S.Substring(1)); break;                                    // is a datetime of 1900-01-01 in T-SQL
                    case 'o': Add(sb, n.S == "+" && (L[Math.Max(i - 1, 0)].K == 's' || nx?.K == 's') ? "||" : n.S); break;
                    case 'w':
                        string u = n.S.ToUpperInvariant();
                        Add(sb, u == "@@IDENTITY" ? "LASTVAL()" : u == "@@DATEFIRST" ? "7" : u == "CURRENT_TIMESTAMP" ? "LOCALTIMESTAMP" : u == "LIKE" ? "ILIKE" : u == "BINARY" ? "\"binary\"" : n.S);   // a column Binary: reserved in PostgreSQL
                        break;
                    default: Add(sb, n.S); break;
                }
            }
            if (bOrderBy) Add(sb, Is(L[L.Count - 1], "DESC") ? "NULLS LAST" : "NULLS FIRST");
            if (limit != null) Add(sb, "LIMIT " + limit);
            return sb.ToString();
        }

        static void Add(StringBuilder sb, string t)
        {
            if (sb.Length > 0 && "(.".IndexOf(sb[sb.Length - 1]) < 0 && "),.".IndexOf(t[0]) < 0) sb.Append(' ');
            sb.Append(t);
        }

        static List<List<N>> Args(List<N> kids)
        {
            var args = new List<List<N>> { new List<N>() };
            foreach (var k in kids) if (k.S == ",") args.Add(new List<N>()); else args[args.Count - 1].Add(k);
            return args;
        }

        // A function call name(kids).
        static string Call(string name, List<N> kids)
        {
            var a = Args(kids);
            string A(int i) => i < a.Count ? R(a[i]) : "NULL";
            switch (name.ToUpperInvariant())
            {
                case "ISNULL":                                                         // T-SQL's ISNULL takes the first argument's type: an integer
                    if (a.Count == 2 && a[1].Count == 1 && a[1][0].K == 'n' && !a[1][0].S.Contains(".") && !(a[0].Count == 1 && Is(a[0][0], "NULL")))   // literal as the second one goes in as an untyped '0'
                        return "COALESCE(" + A(0) + ", '" + a[1][0].S + "')";
                    if (a.Count == 2 && a[1].Count == 1 && a[1][0].S == "''" && !(a[0].Count == 1 && (a[0][0].K == 's' || Is(a[0][0], "NULL"))))   // and '' as 0 for a number, '' for a text
                        return "COALESCE(" + A(0) + ", isnull_empty(" + A(0) + "))";
                    return "COALESCE(" + R(kids) + ")";
                case "LEN": return "LENGTH(RTRIM(" + R(kids) + "))";
                case "DATALENGTH": return "OCTET_LENGTH(" + R(kids) + ")";
                case "GETDATE": case "SYSDATETIME": return "LOCALTIMESTAMP";
                case "GETUTCDATE": return "(NOW() AT TIME ZONE 'UTC')";
                case "SCOPE_IDENTITY": return "LASTVAL()";
                case "NEWID": return "GEN_RANDOM_UUID()";
                case "SPACE": return "REPEAT(' ', " + R(kids) + ")";
                case "CHARINDEX": return "STRPOS(" + A(1) + ", " + A(0) + ")";
                case "STR": return "LPAD(CAST(ROUND(" + A(0) + ", " + (a.Count > 2 ? A(2) : "0") + ") AS text), " + (a.Count > 1 ? A(1) : "10") + ")";
                case "IIF": return "CASE WHEN " + A(0) + " THEN " + A(1) + " ELSE " + A(2) + " END";
                case "COUNT": return "CAST(COUNT(" + R(kids) + ") AS integer)";       // T-SQL's COUNT is an int
                case "ISNUMERIC":                                                      // 1 for a number's text (sign, decimals, exponent), else 0
                    return "(CASE WHEN CAST(" + R(kids) + " AS text) ~ '^[[:space:]]*[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)([eE][-+]?[0-9]+)?[[:space:]]*$' THEN 1 ELSE 0 END)";
                case "CAST":
                    int asAt = kids.FindLastIndex(k => Is(k, "AS"));
                    return asAt < 0 ? "CAST(" + R(kids) + ")" : "CAST(" + R(kids.GetRange(0, asAt)) + " AS " + Type(kids.Skip(asAt + 1).ToList()) + ")";
                case "TRY_PARSE":                                                      // NULL for a text that is no whole number
                    int tryAs = kids.FindLastIndex(k => Is(k, "AS"));
                    string tryText = "CAST(" + R(kids.GetRange(0, tryAs)) + " AS text)";
                    return "(CASE WHEN " + tryText + " ~ '^[[:space:]]*[-+]?[0-9]{1,9}[[:space:]]*$' THEN CAST(TRIM(" + tryText + ") AS " + Type(kids.Skip(tryAs + 1).ToList()) + ") END)";
                case "CONVERT":
                    string type = Type(a[0]);
                    if (type == "char") type = "char(30)";                             // T-SQL's CONVERT to char without a length keeps 30 characters
                    if (a.Count < 3 || !int.TryParse(A(2), out int style) || !Styles.TryGetValue(style, out var fmt)) return "CAST(" + A(1) + " AS " + type + ")";
                    return type.Contains("char") || type == "text" ? "TO_CHAR(" + A(1) + ", '" + fmt + "')" : "CAST(TO_TIMESTAMP(" + A(1) + ", '" + fmt + "') AS " + type + ")";
                case "DATEADD":
                    string part = Part(a[0]);
                    return "(" + Date(a[2]) + " + (" + A(1) + ") * INTERVAL '" + (part == "quarter" ? "3 month" : part == "doy" || part == "dow" ? "1 day" : "1 " + part) + "')";
                case "DATEDIFF": return Diff(Part(a[0]), Date(a[1]), Date(a[2]));
                case "DATEPART":
                    string f = Part(a[0]);
                    return "CAST(FLOOR(EXTRACT(" + f + " FROM " + Date(a[1]) + "))" + (f == "dow" ? " + 1" : "") + " AS integer)";
                case "YEAR": case "MONTH": case "DAY": return "CAST(EXTRACT(" + name + " FROM " + Date(kids) + ") AS integer)";
                default: return name + "(" + R(kids) + ")";
            }
        }

        // A T-SQL type name (with its length) as a PostgreSQL type.
        static string Type(List<N> t)
        {
            if (t.Count == 0 || !Types.TryGetValue(t[0].S, out var pg)) return R(t);
            bool len = t.Count > 1 && t[1].K == 'g' && !pg.Contains("(") && pg != "bytea" && pg != "text";
            if (len && Is(t[1].Kids.FirstOrDefault(), "max")) return "text";
            return pg + (len ? "(" + R(t[1].Kids) + ")" : "");
        }

        static string Part(List<N> p) => p.Count == 1 && Parts.TryGetValue(p[0].S.Trim('\''), out var f) ? f : throw new NotSupportedException("date part " + R(p));

        // A date argument; a number (or a DATEDIFF) counts days from 1900-01-01 as in T-SQL.
        static string Date(List<N> d)
        {
            if (d.Count == 1 && d[0].K == 'n' || d.Count == 2 && Is(d[0], "DATEDIFF"))
                return "(TIMESTAMP '1900-01-01' + (" + R(d) + ") * INTERVAL '1 day')";
            return "CAST(" + R(d) + " AS timestamp)";
        }

        // DATEDIFF counts the part boundaries crossed between a and b.
        static string Diff(string part, string a, string b)
        {
            string U(string x) => part == "year" ? "EXTRACT(YEAR FROM " + x + ")"
                : part == "quarter" ? "(EXTRACT(YEAR FROM " + x + ") * 4 + EXTRACT(QUARTER FROM " + x + "))"
                : "(EXTRACT(YEAR FROM " + x + ") * 12 + EXTRACT(MONTH FROM " + x + "))";
            switch (part)
            {
                case "year": case "quarter": case "month": return "CAST(" + U(b) + " - " + U(a) + " AS integer)";
                case "week": return "((CAST(" + b + " AS date) - CAST(" + a + " AS date)) / 7)";
                case "hour": case "minute": case "second": case "millisecond":
                    string secs = part == "hour" ? "3600" : part == "minute" ? "60" : part == "second" ? "1" : "0.001";
                    return "CAST(FLOOR(EXTRACT(EPOCH FROM DATE_TRUNC('" + part + "', " + b + ") - DATE_TRUNC('" + part + "', " + a + ")) / " + secs + ") AS integer)";
                default: return "(CAST(" + b + " AS date) - CAST(" + a + " AS date))";
            }
        }
    }
}
