using System;
using System.Collections.Generic;
using System.Text;
using Npgsql;

namespace CLDBCommon
{
    /// <summary>
    /// How SQL written for SQL Server runs on PostgreSQL here, settled once for every part: each
    /// statement that a server accessor runs (whatever DBMSType its caller names) passes through
    /// ToPostgreSql, which rewrites outside literals and comments: [name] to "name" in lower case
    /// (as PostgreSQL folds plain names), N'x' to 'x', SELECT TOP n to LIMIT n, isnull( to
    /// coalesce(, getdate() to localtimestamp, len( to length(, newid() to gen_random_uuid(),
    /// @@identity and scope_identity() to lastval(), rownum (the paging of SqlHelper.GetOnePage) to row_number() over (), a placeholder standing as an
    /// argument of CONCAT to text, the types nvarchar, nchar, ntext, datetime
    /// and tinyint to PostgreSQL's, a stored-procedure call (Name args, exec Name args, {call Name (args)})
    /// to select * from Name(args), db..table and db.dbo.table to db.table (each ES database is a
    /// schema, see cDBAccessorCreator.Target), "Name" to "name" (as the openGauss branch turns on
    /// enable_ignore_case_in_dquotes), and drops dbo., the linked-server mark @., and the hints
    /// with (nolock), a bare (nolock), (rowlock,nolock) and the join hints (inner hash join …); DATEADD(unit, n, date) to
    /// date + n * interval '1 unit'; a temp table #name or ##name to
    /// pg_temp.name, and the row number identity(int,1,1) of a SELECT … INTO to row_number() over (). Install gives each
    /// database the + operator on text (SQL Server's string concatenation) when an accessor first
    /// connects to it. Values are bound untyped, so PostgreSQL takes their type from the column,
    /// as SQL Server converts literals.
    /// </summary>
    public static class SqlServerDialect
    {
        private static readonly HashSet<string> s_installed = new HashSet<string>();

        internal static void Install(NpgsqlConnection conn)
        {
            lock (s_installed) { if (!s_installed.Add(conn.ConnectionString)) return; }
            using (NpgsqlCommand c = conn.CreateCommand())
            {
                c.CommandText = "DO $$ BEGIN IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' " +
                    "AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN " +
                    "CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); END IF; END $$;";
                try { c.ExecuteNonQuery(); } catch (PostgresException) { }
            }
        }

        private static readonly Dictionary<string, string> s_words = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "isnull(", "coalesce" }, { "getdate()", "localtimestamp" }, { "len(", "length" },
            { "newid()", "gen_random_uuid()" }, { "nvarchar", "varchar" }, { "nchar", "char" },
            { "ntext", "text" }, { "datetime", "timestamp" }, { "tinyint", "smallint" },
            { "@@identity", "lastval()" }, { "scope_identity()", "lastval()" },
            { "rownum", "row_number() over ()" },
        };

        /// <summary>Replaces the i-th ? outside literals with mark(i); n is their count.</summary>
        internal static string Placeholders(string sql, Func<int, string> mark, ref int n)
        {
            StringBuilder sb = new StringBuilder(sql.Length + 16);
            int i = 0;
            while (i < sql.Length)
            {
                int j = Skip(sql, i);
                if (j > i) { sb.Append(sql, i, j - i); i = j; continue; }
                if (sql[i] == '?') sb.Append(mark(n++)); else sb.Append(sql[i]);
                i++;
            }
            return sb.ToString();
        }

        /// <summary>End of a literal, quoted name or comment starting at i (i itself when none starts there).</summary>
        private static int Skip(string s, int i)
        {
            char c = s[i];
            if (c == '\'' || c == '"')
            {
                int j = i + 1;
                while (j < s.Length) { if (s[j] == c) { if (j + 1 < s.Length && s[j + 1] == c) j += 2; else return j + 1; } else j++; }
                return s.Length;
            }
            if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { int j = s.IndexOf('\n', i); return j < 0 ? s.Length : j; }
            if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { int j = s.IndexOf("*/", i + 2, StringComparison.Ordinal); return j < 0 ? s.Length : j + 2; }
            return i;
        }

        private static bool At(string s, int i, string text)
        {
            return string.Compare(s, i, text, 0, text.Length, StringComparison.OrdinalIgnoreCase) == 0;
        }

        private static bool IsWord(char c) { return char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#' || c == '$'; }

        private static readonly HashSet<string> s_statements = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "select", "insert", "update", "delete", "with", "create", "alter", "drop", "truncate", "merge", "values",
            "table", "begin", "commit", "rollback", "end", "abort", "start", "savepoint", "release", "set", "reset",
            "declare", "if", "while", "return", "print", "raiserror", "go", "use", "grant", "deny", "revoke", "lock",
            "show", "explain", "analyze", "vacuum", "copy", "do", "comment", "refresh", "reindex", "cluster",
            "prepare", "deallocate", "open", "close", "fetch", "move", "listen", "notify", "unlisten", "discard",
            "dbcc", "backup", "restore", "bulk", "checkpoint", "reconfigure", "kill", "waitfor", "enable", "disable",
        };

        private static readonly System.Text.RegularExpressions.Regex s_call = new System.Text.RegularExpressions.Regex(
            @"^\s*(?:(exec|execute|call)\s+)?([A-Za-z_][\w\.]*)(?:\s*\((.*)\)|\s+(.*?))?\s*;?\s*$",
            System.Text.RegularExpressions.RegexOptions.Singleline | System.Text.RegularExpressions.RegexOptions.IgnoreCase);

        private static readonly System.Text.RegularExpressions.Regex s_delete = new System.Text.RegularExpressions.Regex(
            @"\G\s+(?!from\b)([A-Za-z_][\w\.]*)\s+(?:from\s+([A-Za-z_]))?",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase);

        /// <summary>
        /// A statement that only calls a stored procedure, in the form each DBMS branch writes it
        /// (SQL Server's "Name args" and "exec Name args", ODBC's "{call Name (args)}", openGauss's
        /// "call Name (args)"), becomes "select * from Name(args)": the procedures are functions here.
        /// </summary>
        private static string ProcedureCall(string sql)
        {
            string s = sql.Trim();
            if (s.StartsWith("{") && s.EndsWith("}")) s = s.Substring(1, s.Length - 2);
            System.Text.RegularExpressions.Match m = s_call.Match(s);
            if (!m.Success) return null;
            string verb = m.Groups[1].Value, name = m.Groups[2].Value;
            if (verb.Length == 0 ? s_statements.Contains(name) : name.Equals("immediate", StringComparison.OrdinalIgnoreCase)) return null;
            string args = m.Groups[3].Success ? m.Groups[3].Value : m.Groups[4].Value;
            return "select * from " + name + "(" + args + ")";
        }

        /// <summary>Whether the statement (already rewritten) fills a temp table, which the next statement of its session reads.</summary>
        internal static bool FillsTempTable(string pgSql)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(pgSql, @"\b(into|table)\s+pg_temp\.", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }

        public static string ToPostgreSql(string sql)
        {
            sql = ProcedureCall(sql) ?? sql;
            StringBuilder sb = new StringBuilder(sql.Length + 16);
            // The LIMIT of a TOP waits for the end of its statement or of its parentheses.
            Stack<string> limits = new Stack<string>();
            Stack<int> limitDepth = new Stack<int>();
            int depth = 0;
            string prev = "";
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'' && (i == 0 || !IsWord(sql[i - 1]))) { i++; continue; }
                int j = Skip(sql, i);
                if (j > i) { sb.Append(c == '"' ? sql.Substring(i, j - i).ToLowerInvariant() : sql.Substring(i, j - i)); i = j; continue; }
                if (c == '[')
                {
                    int k = sql.IndexOf(']', i);
                    if (k < 0) { sb.Append(sql, i, sql.Length - i); break; }
                    string name = sql.Substring(i + 1, k - i - 1);
                    i = k + 1;
                    if (name.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i < sql.Length && sql[i] == '.') { i++; continue; }
                    sb.Append('"').Append(name.ToLowerInvariant()).Append('"');
                    if (At(sql, i, "..")) { sb.Append('.'); i += 2; }
                    prev = name;
                    continue;
                }
                if (At(sql, i, "(rowlock,nolock)")) { i += 16; continue; }
                if (At(sql, i, "(nolock)")) { i += 8; continue; }
                if (c == '(') depth++;
                if (c == ')' || c == ';')
                {
                    while (limitDepth.Count > 0 && limitDepth.Peek() == depth) { limitDepth.Pop(); sb.Append(" LIMIT ").Append(limits.Pop()).Append(' '); }
                    if (c == ')') depth--;
                }
                if (!IsWord(c) || (i > 0 && IsWord(sql[i - 1]))) { sb.Append(c); i++; continue; }
                int e = i;
                while (e < sql.Length && IsWord(sql[e])) e++;
                string w = sql.Substring(i, e - i);
                string wl = w.ToLowerInvariant();
                string next = e < sql.Length ? sql.Substring(e, Math.Min(2, sql.Length - e)) : "";
                int call = e;
                while (call < sql.Length && char.IsWhiteSpace(sql[call])) call++;
                if (wl == "top" && (prev == "select" || prev == "distinct" || prev == "all"))
                {
                    int k = e;
                    while (k < sql.Length && char.IsWhiteSpace(sql[k])) k++;
                    int s0 = k;
                    if (k < sql.Length && sql[k] == '(') { k = sql.IndexOf(')', k) + 1; if (k == 0) k = sql.Length; }
                    else while (k < sql.Length && char.IsDigit(sql[k])) k++;
                    limits.Push(sql.Substring(s0, k - s0));
                    limitDepth.Push(depth);
                    i = k;
                    prev = wl;
                    continue;
                }
                if (wl == "delete" && prev == "")
                {
                    // T-SQL's "delete T where …" and "delete a from T a where …" take FROM first.
                    System.Text.RegularExpressions.Match d = s_delete.Match(sql, e);
                    if (d.Success) { sb.Append("delete from "); i = d.Groups[2].Success ? d.Groups[2].Index : d.Groups[1].Index; prev = "from"; continue; }
                }
                // A temp table (#name, ##name) lives in the session's pg_temp; SELECT identity(type, seed, step) numbers its rows.
                if (w[0] == '#') { sb.Append("pg_temp.").Append(w.TrimStart('#')); i = e; prev = wl; continue; }
                if (wl == "identity" && At(sql, call, "(") && sql.IndexOf(')', call) > 0 && sql.Substring(call, sql.IndexOf(')', call) - call).Split(',').Length == 3)
                {
                    sb.Append("row_number() over ()");
                    i = sql.IndexOf(')', call) + 1;
                    prev = wl;
                    continue;
                }
                if (wl == "dbo" && next.StartsWith(".")) { i = e + 1; continue; }
                if (next == "..") { sb.Append(w).Append('.'); i = e + 2; prev = wl; continue; }
                if (wl == "@" && next.StartsWith(".")) { i = e + 1; continue; }
                if ((wl == "hash" || wl == "merge" || wl == "loop") && At(sql, call, "join")) { i = call; continue; }
                if (wl == "dateadd" && At(sql, call, "("))
                {
                    // DATEADD(unit, n, date) is the date plus n units.
                    List<string> args = new List<string>();
                    int level = 0, start = call + 1, k = call;
                    for (; k < sql.Length; k++)
                    {
                        if (sql[k] == '(') level++;
                        else if (sql[k] == ')' && --level == 0) break;
                        else if (sql[k] == ',' && level == 1) { args.Add(sql.Substring(start, k - start)); start = k + 1; }
                    }
                    args.Add(sql.Substring(start, Math.Min(k, sql.Length) - start));
                    if (args.Count == 3 && k < sql.Length)
                    {
                        // The date and n are rewritten in turn as the scan goes on over them.
                        sql = sql.Substring(0, i) + "(" + args[2] + " + (" + args[1] + ") * interval '1 " + args[0].Trim().ToLowerInvariant()
                            + "')" + sql.Substring(k + 1);
                        continue;
                    }
                }
                if (wl == "with" && (At(sql, call, "(nolock)") || At(sql, call, "(rowlock,nolock)")))
                {
                    i = sql.IndexOf(')', e) + 1;
                    continue;
                }
                string rep;
                if (At(sql, call, "()") && s_words.TryGetValue(wl + "()", out rep)) { sb.Append(rep); i = sql.IndexOf(')', e) + 1; }
                else if (At(sql, call, "(") && s_words.TryGetValue(wl + "(", out rep)) { sb.Append(rep); i = e; }
                else if (s_words.TryGetValue(wl, out rep)) { sb.Append(rep); i = e; }
                else { sb.Append(w); i = e; }
                prev = wl;
            }
            while (limits.Count > 0) sb.Append(" LIMIT ").Append(limits.Pop());
            return s_concat.Replace(sb.ToString(), m => s_concatArg.Replace(m.Value, "$1::text"));
        }

        // A value handed to CONCAT is taken as text, as SQL Server's CONCAT converts its arguments (PostgreSQL can't type
        // an untyped parameter that stands alone as an argument of it).
        private static readonly System.Text.RegularExpressions.Regex s_concat = new System.Text.RegularExpressions.Regex(
            @"\bconcat\s*\((?:[^()]|\((?:[^()]|\([^()]*\))*\))*\)", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        private static readonly System.Text.RegularExpressions.Regex s_concatArg = new System.Text.RegularExpressions.Regex(
            @"(?<=[(,]\s*)(@p\d+)(?=\s*[,)])");
    }
}
