// Stand-in for System.Data.OracleClient over PostgreSQL: the statement rewriter. The SQL stays as
// the code writes it; at execution time only the Oracle-only forms that the Back end's statements
// use and orafce lacks are turned into PostgreSQL:
//   bare SYSDATE                          -> the statement time to the second, as oracle.date
//   seq.NEXTVAL / seq.CURRVAL             -> nextval('seq') / currval('seq')
//   SCHEMA.FUNC_name without arguments    -> SCHEMA.FUNC_name() (Oracle calls it without parentheses)
//   DELETE tbl WHERE ...                  -> DELETE FROM tbl WHERE ...
//   UPDATE tbl t1 SET t1.col = ...        -> UPDATE tbl t1 SET col = ...
//   the empty literal ''                  -> NULL (Oracle's reading), except beside ||
//   a.x = b.y(+) in a comma join          -> LEFT JOIN b ON ...
//   LTRIM(MAX(SYS_CONNECT_BY_PATH(c,',')) KEEP (DENSE_RANK LAST ORDER BY o),',') ... CONNECT BY ...
//                                         -> string_agg(c, ',' ORDER BY o) (the list of the approval
//                                            groups in DataAccessClass.12)
//   SELECT c FROM t START WITH ... CONNECT BY PRIOR p = q
//                                         -> WITH RECURSIVE over t (the node tree in dbutil.10)
//   a subquery in FROM without an alias   -> given one (PostgreSQL 15 requires it)
//   WHERE/AND ROWNUM <= n, < n, = 1       -> LIMIT at the end of that query level
//   :name binds                           -> @name (Npgsql's named parameters)
//   TRIM(x)                               -> ora_trim(x) (compat.sql; also takes a number, as the
//                                            quotation sums of ClsCoverntQuataReport need)
// String literals, quoted names and comments are set aside first, so nothing in them is touched.
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace System.Data.OracleClient
{
    internal static class OracleSql
    {
        private const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant;
        private static readonly Regex Sysdate = new Regex(@"(?<![\w$.])SYSDATE(?![\w$]|\s*\()", I);
        private static readonly Regex Sequence = new Regex(@"(?<![\w$.])((?:[A-Za-z_][\w$]*\.)?[A-Za-z_][\w$]*)\.(NEXTVAL|CURRVAL)\b", I);
        private static readonly Regex BareFunction = new Regex(@"(?<![\w$.])((?:INS|REINS|CONFSYS)\.FUNC_[\w$]+)(?![\w$]|\s*\()", I);
        private static readonly Regex DeleteNoFrom = new Regex(@"^(\s*DELETE)\s+(?!FROM\b)", I);
        private static readonly Regex UpdateAlias = new Regex(@"^\s*UPDATE\s+[\w$.]+\s+(?!SET\b)([A-Za-z_]\w*)\s+SET\b", I);
        private static readonly Regex Plus = new Regex(@"\s*\(\s*\+\s*\)");
        private static readonly Regex ConnectByList = new Regex(@"LTRIM\s*\(\s*MAX\s*\(\s*SYS_CONNECT_BY_PATH\s*\(\s*([\w.]+)\s*,\s*(\x01\d+\x01)\s*\)\s*\)\s*KEEP\s*\(\s*DENSE_RANK\s+LAST\s+ORDER\s+BY\s+([\w.]+)\s*\)\s*,\s*\x01\d+\x01\s*\)", I);
        private static readonly Regex ConnectByTree = new Regex(@"SELECT\s+(\w+)\s+FROM\s+([\w$.]+)\s+START\s+WITH\s+([\s\S]+?)\s+CONNECT\s+BY\s+PRIOR\s+(\w+)\s*=\s*(\w+)", I);
        private static readonly Regex FromSubquery = new Regex(@"\b(?:FROM|JOIN)\s*\(\s*(?:SELECT|WITH)\b", I);
        private static readonly Regex NeedsAlias = new Regex(@"^\s*(\)|,|$|(WHERE|GROUP|ORDER|CONNECT|START|UNION|HAVING|INTERSECT|EXCEPT|MINUS|LEFT|RIGHT|INNER|FULL|CROSS|JOIN)\b)", I);
        private static readonly Regex Rownum = new Regex(@"\bWHERE\s+ROWNUM\s*(?<op><=|<|=)\s*(?<n>\d+)(?<and>\s+AND\b)?|\bAND\s+ROWNUM\s*(?<op><=|<|=)\s*(?<n>\d+)", I);
        private static readonly Regex Trim = new Regex(@"(?<![\w$.])TRIM(?=\s*\()", I);
        private static readonly Regex Bind = new Regex(@"(?<![:\w\x01]):([A-Za-z_]\w*)");

        public static string Rewrite(string sql)
        {
            var hidden = new List<string>();
            string s = Hide(sql, hidden);
            s = Sysdate.Replace(s, "CAST(date_trunc('second', CAST(statement_timestamp() AS timestamp)) AS oracle.date)");
            s = Sequence.Replace(s, m => m.Groups[2].Value.ToLowerInvariant() + "('" + m.Groups[1].Value + "')");
            s = BareFunction.Replace(s, "$1()");
            s = DeleteNoFrom.Replace(s, "$1 FROM ");
            var update = UpdateAlias.Match(s);
            if (update.Success)
            {
                string rest = s.Substring(update.Length);
                int where = Top(rest, @"\bWHERE\b", 0);
                string set = where < 0 ? rest : rest.Substring(0, where);
                set = Regex.Replace(set, @"(?<=(?:^|,)\s*)" + Regex.Escape(update.Groups[1].Value) + @"\.(?=\w+\s*=)", "", I);
                s = s.Substring(0, update.Length) + set + (where < 0 ? "" : rest.Substring(where));
            }
            if (ConnectByList.IsMatch(s))
                s = Regex.Replace(ConnectByList.Replace(s, "string_agg(CAST($1 AS text), $2 ORDER BY $3)"), @"\s+CONNECT\s+BY\b[\s\S]*$", "", I);
            s = ConnectByTree.Replace(s, "WITH RECURSIVE cb AS (SELECT * FROM $2 WHERE $3 UNION SELECT c.* FROM $2 c JOIN cb ON c.$5 = cb.$4) SELECT $1 FROM cb");
            if (Plus.IsMatch(s)) s = OuterJoins(s);
            s = SubqueryAliases(s);
            for (var m = Rownum.Match(s); m.Success; m = Rownum.Match(s))
            {
                int n = int.Parse(m.Groups["n"].Value);
                string op = m.Groups["op"].Value;
                s = s.Remove(m.Index, m.Length).Insert(m.Index, m.Groups["and"].Success ? "WHERE" : "");
                s = s.Insert(EndOfLevel(s, m.Index), " LIMIT " + (op == "<" ? n - 1 : op == "=" ? (n == 1 ? 1 : 0) : n));
            }
            s = Trim.Replace(s, "ora_trim");
            s = Bind.Replace(s, "@$1");
            return Regex.Replace(s, @"\x01(\d+)\x01", m => hidden[int.Parse(m.Groups[1].Value)]);
        }

        // Sets literals, quoted names and comments aside as \x01n\x01; the empty literal becomes NULL.
        private static string Hide(string sql, List<string> hidden)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < sql.Length;)
            {
                char c = sql[i], next = i + 1 < sql.Length ? sql[i + 1] : '\0';
                int j;
                if (c == '\'')
                {
                    for (j = i + 1; j < sql.Length; j++)
                        if (sql[j] == '\'') { if (j + 1 < sql.Length && sql[j + 1] == '\'') j++; else break; }
                    j = Math.Min(j + 1, sql.Length);
                }
                else if (c == '"') { j = sql.IndexOf('"', i + 1); j = j < 0 ? sql.Length : j + 1; }
                else if (c == '-' && next == '-') { j = sql.IndexOf('\n', i); j = j < 0 ? sql.Length : j; }
                else if (c == '/' && next == '*') { j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal); j = j < 0 ? sql.Length : j + 2; }
                else { sb.Append(c); i++; continue; }
                string token = sql.Substring(i, j - i);
                if (token == "''" && !sb.ToString().TrimEnd().EndsWith("||") && !sql.Substring(j).TrimStart().StartsWith("||")) sb.Append("NULL");
                else { sb.Append('\x01').Append(hidden.Count).Append('\x01'); hidden.Add(token); }
                i = j;
            }
            return sb.ToString();
        }

        // Paren depth before each position of s.
        private static int[] Depths(string s)
        {
            var d = new int[s.Length + 1];
            for (int i = 0; i < s.Length; i++) d[i + 1] = d[i] + (s[i] == '(' ? 1 : s[i] == ')' ? -1 : 0);
            return d;
        }

        // First match of pattern at or after start that is outside every parenthesis.
        private static int Top(string s, string pattern, int start)
        {
            var d = Depths(s);
            foreach (Match m in new Regex(pattern, I).Matches(s))
                if (m.Index >= start && d[m.Index] == 0) return m.Index;
            return -1;
        }

        private static List<string> SplitTop(string s, string separator)
        {
            var d = Depths(s);
            var parts = new List<string>();
            int last = 0;
            foreach (Match m in new Regex(separator, I).Matches(s))
                if (d[m.Index] == 0) { parts.Add(s.Substring(last, m.Index - last)); last = m.Index + m.Length; }
            parts.Add(s.Substring(last));
            return parts;
        }

        // Where the query level holding position ends: its closing parenthesis, or the end of s.
        private static int EndOfLevel(string s, int from)
        {
            for (int i = from, depth = 0; i < s.Length; i++)
            {
                if (s[i] == '(') depth++;
                else if (s[i] == ')' && depth-- == 0) return i;
            }
            return s.TrimEnd().TrimEnd(';').TrimEnd().Length;
        }

        // FROM a A, b B WHERE A.x = B.x(+) AND B.y(+) = 'v' AND ...
        //   -> FROM a A LEFT JOIN b B ON A.x = B.x AND B.y = 'v' WHERE ...
        // A (+) on an unqualified column belongs to the one outer-joined table.
        private static string OuterJoins(string s)
        {
            int from = Top(s, @"\bFROM\b", 0), where = from < 0 ? -1 : Top(s, @"\bWHERE\b", from);
            if (where < 0) return s;
            int end = Top(s, @"\b(GROUP\s+BY|ORDER\s+BY|HAVING|UNION)\b", where);
            if (end < 0) end = s.Length;
            var tables = SplitTop(s.Substring(from + 4, where - from - 4), ",").Select(t => t.Trim()).ToList();
            string AliasOf(string t) { string w = Regex.Split(t, @"\s+").Last(); return w.Substring(w.LastIndexOf('.') + 1); }
            var on = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
            var keep = new List<string>();
            var loose = new List<string>();
            foreach (string c in SplitTop(s.Substring(where + 5, end - where - 5), @"\bAND\b"))
            {
                if (!Plus.IsMatch(c)) { keep.Add(c.Trim()); continue; }
                var q = Regex.Match(c, @"(\w+)\.\w+\s*\(\s*\+\s*\)");
                string cond = Plus.Replace(c, "").Trim();
                if (!q.Success) { loose.Add(cond); continue; }
                if (!on.ContainsKey(q.Groups[1].Value)) on[q.Groups[1].Value] = new List<string>();
                on[q.Groups[1].Value].Add(cond);
            }
            if (on.Count == 0 || on.Keys.Any(a => !tables.Any(t => string.Equals(AliasOf(t), a, StringComparison.OrdinalIgnoreCase)))) return s;
            if (on.Count == 1) on.Values.First().InsertRange(0, loose); else keep.AddRange(loose);
            var sb = new StringBuilder(" " + string.Join(" CROSS JOIN ", tables.Where(t => !on.ContainsKey(AliasOf(t)))));
            foreach (string t in tables.Where(t => on.ContainsKey(AliasOf(t))))
                sb.Append(" LEFT JOIN ").Append(t).Append(" ON ").Append(string.Join(" AND ", on[AliasOf(t)]));
            if (keep.Count > 0) sb.Append(" WHERE ").Append(string.Join(" AND ", keep));
            return s.Substring(0, from + 4) + sb + " " + s.Substring(end);
        }

        private static string SubqueryAliases(string s)
        {
            int n = 0;
            for (var m = FromSubquery.Match(s); m.Success; m = FromSubquery.Match(s, m.Index + 1))
            {
                int open = s.IndexOf('(', m.Index), close = EndOfLevel(s, open + 1);
                if (close < s.Length && s[close] == ')' && NeedsAlias.IsMatch(s.Substring(close + 1)))
                    s = s.Insert(close + 1, " sq" + ++n + " ");
            }
            return s;
        }
    }
}
