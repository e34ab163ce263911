using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using Dapper;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// The data access of 061's classes: SQL texts whose ~1, ~2 … stand for the
    /// arguments, run through DBWrapper on the database of the session's application.
    /// </summary>
    public static class CDAL
    {
        public static List<T> QueryBy<T>(string sql, params string[] args)
        {
            return (DBWrapper.Query<T>(Bind(sql, args.Length), ES_ApplicationBLL.GetDBName(), Params(args)) ?? new List<T>()).ToList();
        }

        /// <summary>QueryBy, its rows handed back in a QueryResult.</summary>
        public static QueryResult QueryBy_p<T>(string sql, params string[] args)
        {
            return new QueryResult { Rows = QueryBy<T>(sql, args) };
        }

        public static DataSet ExecuteQuery(string sql)
        {
            var ds = new DataSet();
            var table = DBWrapper.ExecuteReader(sql, ES_ApplicationBLL.GetDBName(), "Table");
            if (table == null) return ds;
            // The database may hand the names back in another case: each column takes its name as the SQL text spells it.
            foreach (DataColumn dc in table.Columns)
            {
                var alias = Regex.Match(sql, @"\bas\s+(" + Regex.Escape(dc.ColumnName) + @")\b", RegexOptions.IgnoreCase);
                if (alias.Success) dc.ColumnName = alias.Groups[1].Value;
            }
            ds.Tables.Add(table);
            return ds;
        }

        public static bool ExecuteSql(string sql)
        {
            if (string.IsNullOrWhiteSpace(sql)) return false;
            DBWrapper.Execute(sql, ES_ApplicationBLL.GetDBName());
            return true;
        }

        // ~n becomes the parameter @pn, the highest first so that ~1 leaves ~10 whole.
        private static string Bind(string sql, int count)
        {
            for (int i = count; i >= 1; i--) sql = sql.Replace("~" + i, "@p" + i);
            return sql;
        }

        // A number is passed as a number, as the text ~n stood for it.
        private static DynamicParameters Params(string[] args)
        {
            var p = new DynamicParameters();
            for (int i = 0; i < args.Length; i++) p.Add("p" + (i + 1), long.TryParse(args[i], out var n) ? (object)n : args[i]);
            return p;
        }
    }

    /// <summary>The rows that CDAL.QueryBy_p reads.</summary>
    public class QueryResult
    {
        public IEnumerable Rows { get; set; }
    }
}
