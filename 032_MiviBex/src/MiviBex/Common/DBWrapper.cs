/*
 * Wraps Dapper calls so SQL Server style SQL runs on whichever DBMS DBFactory was configured for.
 * Each call either reuses a given transaction's connection and leaves it open, or opens its own
 * connection by database name and disposes it when done. The SQL and parameters then pass through
 * TransSql, which rewrites them for the DBMS and sets the schema on that connection before the
 * Dapper call runs. When QueryDetailShow is 1, startQuery and endQuery time each call and append
 * the rewritten SQL and elapsed milliseconds as HTML to QueryDetail, which getQuery returns and
 * clears.
 */
using System;
using System.Data;
using System.Text;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Dapper;
using System.Linq;
using System.Reflection;
using CLDBCommon;
using System.Diagnostics;

namespace MiviBex.Common
{
    /// <summary>
    /// 对Dapper包装，提供各数据库兼容查询
    /// </summary>
    public static class DBWrapper
    {
        // 兼容查询代码
        public const string Top = "Top 100 percent ";
        /// <summary>
        /// Grows by one HTML block per timed call until getQuery drains it. Being static, it is one
        /// buffer shared by every caller.
        /// </summary>
        public static StringBuilder QueryDetail = new StringBuilder();
        /// <summary>
        /// Read once when the class loads; only the value 1 turns timing and logging on.
        /// </summary>
        static int QueryDetailShow = ConfigHelper.GetInt32Value("QueryDetailShow");
        /// <summary>
        /// A single stopwatch serves all calls: startQuery restarts it, and endQuery stops it and
        /// reads the elapsed time.
        /// </summary>
        static Stopwatch sw = new Stopwatch();
        private static void startQuery()
        {
            if (QueryDetailShow == 1)
                sw.Restart();
        }
        private static void endQuery(string sql)
        {
            if (QueryDetailShow == 1)
            {
                sw.Stop();
                // The logged text is the SQL after TransSql has rewritten it, so it shows what the
                // DBMS actually received, e.g. '?' markers on MariaDB.
                QueryDetail.AppendFormat("<div class=\"sui-msg msg-success msg-block msg-large remember\" style=\"display:block;\"><div class=\"msg-con\">{0}, <b style='color:red'>耗时: {1} 毫秒</b></div></div>",
                    sql, sw.ElapsedMilliseconds);
            }
        }
        /// <summary>
        /// Returns the collected HTML and empties the buffer, so a second call right after returns
        /// an empty string. With logging off, it returns an empty string.
        /// </summary>
        public static string getQuery()
        {
            if (QueryDetailShow == 1)
            {
                var query = QueryDetail.ToString();
                QueryDetail.Clear();
                return query;
            }
            return "";
        }
        public static List<T> AsList<T>(this IEnumerable<T> source)
        {
            // A source that is already a List<T> comes back as the same instance, and null stays
            // null; any other sequence is copied into a new list.
            return (source == null || source is List<T>) ? (List<T>)source : source.ToList();
        }
        # region IDbConnection扩展方法

        /// <summary>
        /// Executes a command, returning the number of rows affected
        /// </summary>
        /// <param name="sql">The SQL to execute.</param>
        /// <param name="dbName">数据库的名称</param>
        /// <param name="param">The parameters to pass, if any.</param>
        /// <param name="transaction">透明地参与一个存在的数据库transaction.</param>
        /// <param name="commandTimeout">执行command超时时间 (in seconds).</param>
        /// <param name="commandType"><see cref="System.Data.CommandType"/> if the command is a stored procedure or a TableDirect, otherwise <see cref="System.Data.CommandType">CommandType.Text</see></param>
        public static int Execute(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        {
            // With no transaction, a new open connection is made for dbName and disposed at the
            // end of the using block. With a transaction, ownConn is null, so using disposes
            // nothing and the transaction's connection stays open for the caller. TransSql must
            // run after the connection exists, because it executes a schema statement on it, and
            // before the command, because it rewrites sql and param.
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Returns the affected-row count reported by Dapper.
                int rt = conn.Execute(sql, param, transaction, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }

        public static object ExecuteScalar(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Returns the first column of the first row as an untyped object.
                object obj = conn.ExecuteScalar(sql, param, transaction, commandTimeout, commandType);
                endQuery(sql);
                return obj;
            }
        }

        public static T ExecuteScalar<T>(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Dapper converts the first column of the first row to T.
                T rt = conn.ExecuteScalar<T>(sql, param, transaction, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }
        /// <summary>
        /// Executes a query, returning the data typed as per T
        /// param TFirst
        /// param TSecond
        /// param TReturn
        /// param sql
        /// param map
        /// param param
        /// param transaction
        /// param buffered
        /// param splitOn
        /// param commandTimeout
        /// param commandType
        /// </summary>
        /// <returns></returns>
        public static IEnumerable<TReturn> Query<TFirst, TSecond, TReturn>(
            string sql, string dbName, Func<TFirst, TSecond, TReturn> map, object param = null,
            IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id",
            int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // The buffered argument is not passed on; true is always sent, so every row is
                // read and mapped before the using block disposes the connection. Each row is
                // split into TFirst and TSecond at the splitOn column, "Id" by default.
                var rt = conn.Query(sql, map, param, transaction, true, splitOn, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }

        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TReturn>(
        string sql, string dbName, Func<TFirst, TSecond, TThird, TReturn> map, object param = null,
        IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id",
        int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Same buffering and splitting as the two-type overload, here into three objects
                // per row.
                var rt = conn.Query(sql, map, param, transaction, true, splitOn, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }


        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TReturn>(
        string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TReturn> map, object param = null,
        IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id",
        int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Four objects per row, split at each splitOn column and always buffered.
                var rt = conn.Query(sql, map, param, transaction, true, splitOn, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }


        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TFifth, TReturn>(
        string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TFifth, TReturn> map, object param = null,
        IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id",
        int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Five objects per row, buffered as above.
                var rt = conn.Query(sql, map, param, transaction, true, splitOn, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }

        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TReturn>(
        string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TReturn> map, object param = null,
        IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id",
        int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Six objects per row, buffered as above.
                var rt = conn.Query(sql, map, param, transaction, true, splitOn, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }

        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TSeventh, TReturn>(
        string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TSeventh, TReturn> map, object param = null,
        IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id",
        int? commandTimeout = null, CommandType? commandType = null)
        {
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Seven objects per row, buffered as above.
                var rt = conn.Query(sql, map, param, transaction, true, splitOn, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }

        public static IEnumerable<TReturn> Query<TReturn>(
           string sql, string dbName, Type[] types, Func<object[], TReturn> map, object param = null,
           IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id",
           int? commandTimeout = null, CommandType? commandType = null)
        {
            // Unlike Execute and the fixed-count Query overloads, a blank dbName returns null
            // without opening a connection. The types array lists the classes each row is split
            // into, in column order, and map receives them as an object array.
            if (string.IsNullOrWhiteSpace(dbName))
            {
                return null;
            }
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                var rt = conn.Query<TReturn>(sql, types, map, param, transaction, true, splitOn, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }

        public static DataTable ExecuteReader(string sql, string dbName, string tableName,
            object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        {
            if (string.IsNullOrWhiteSpace(dbName))
            {
                return null;
            }
            IDataReader rdr = null;
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // The reader and the connection are both used up inside this block, so the rows
                // are copied into a DataTable first.
                rdr = conn.ExecuteReader(sql, param, transaction, commandTimeout, commandType);
                endQuery(sql);
                DataTable dataTable = new DataTable(tableName);
                try
                {
                    // An exception raised while loading is caught and not rethrown, so the method
                    // still returns the table.
                    dataTable.Load(rdr);
                }
                catch (Exception)
                {
                }
                // The reader is closed before the using block disposes its connection.
                rdr.Close();
                return dataTable;
            }
        }
        /// <summary>
        /// Executes a query, returning the data as dynamic rows
        /// </summary>
        public static IEnumerable<dynamic> Query(string sql, string dbName, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = null, CommandType? commandType = null)
        {
            if (string.IsNullOrWhiteSpace(dbName))
            {
                return null;
            }
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // True is passed for buffering whatever buffered says, so the dynamic rows are
                // fully read before the connection is disposed.
                var result = conn.Query(sql, param, transaction, true, commandTimeout, commandType);
                endQuery(sql);
                return result;
            }
        }

        /// <summary>
        /// Executes a query, returning the data typed as T
        /// </summary>
        public static IEnumerable<T> Query<T>(string sql, string dbName, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = null, CommandType? commandType = null)
        {
            if (string.IsNullOrWhiteSpace(dbName))
            {
                return null;
            }
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                var result = conn.Query<T>(sql, param, transaction, true, commandTimeout, commandType);
                endQuery(sql);
                return result;
            }
        }

        public static T QueryFirstOrDefault<T>(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        {
            if (string.IsNullOrWhiteSpace(dbName))
            {
                // A blank dbName gives default(T), e.g. null for a class or 0 for int, without any
                // database call.
                return default(T);
            }
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Returns the first row mapped to T, or default(T) when the query yields no rows.
                var rt = conn.QueryFirstOrDefault<T>(sql, param, transaction, commandTimeout, commandType);
                endQuery(sql);
                return rt;
            }
        }

        /// <summary>
        /// Executes a query, returning the data typed as the given type
        /// </summary>
        public static IEnumerable<dynamic> Query(Type type, string sql, string dbName, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = null, CommandType? commandType = null)
        {
            if (string.IsNullOrWhiteSpace(dbName))
            {
                return null;
            }
            using (var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null)
            {
                var conn = ownConn ?? transaction.Connection;
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                // Rows are mapped to the given runtime type and returned as dynamic, always
                // buffered.
                var result = conn.Query(type, sql, param, transaction, true, commandTimeout, commandType);
                endQuery(sql);
                return result;
            }
        }

        public static SqlMapper.GridReader QueryMultiple(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = null, CommandType? commandType = null)
        {
            if (string.IsNullOrWhiteSpace(dbName))
            {
                return null;
            }
            // There is no using block here because the returned GridReader reads its result sets
            // from this connection. On success the connection stays open; it is disposed only when
            // an exception occurs.
            var ownConn = transaction == null ? DBFactory.CreateConnection(dbName) : null;
            var conn = ownConn ?? transaction.Connection;
            try
            {
                startQuery();
                TransSql(DBFactory.DBMSType, conn, dbName, ref sql, ref param);
                var result = conn.QueryMultiple(sql, param, transaction, commandTimeout, commandType);
                endQuery(sql);
                return result;
            }
            catch
            {
                if (ownConn != null)
                    ownConn.Dispose();
                // Rethrows the original exception, keeping its stack trace, after any connection
                // opened here has been disposed.
                throw;
            }
        }

        #endregion

        /// <summary>
        /// INSERT，返回标量结果
        /// </summary>
        public static int AddModel(string sql, string dbName, object para)
        {
            // Returns the scalar as int. An example is the new identity from an "insert … ) select
            // @@IDENTITY" batch, which TransSql rewrites for the PostgreSQL family and MariaDB.
            return ExecuteScalar<int>(sql, dbName, para);
        }

        /// <summary>
        /// INSERT/UPDATE/DELETE
        /// </summary>
        public static int UpdateModel(string sql, string dbName, object para)
        {
            // Returns the affected-row count; DeleteModel below makes the same call.
            return Execute(sql, dbName, para);
        }

        /// <summary>
        /// INSERT/UPDATE/DELETE
        /// </summary>
        public static int DeleteModel(string sql, string dbName, object para)
        {
            return Execute(sql, dbName, para);
        }

        // 查询单个
        public static T GetModel<T>(string sql, string dbName, object param)
        {
            // Returns default(T) both when dbName is blank and when no row matches.
            return QueryFirstOrDefault<T>(sql, dbName, param);
        }

        // 查询列表
        public static List<T> GetList<T>(string sql, string dbName, object param = null)
        {
            // No transaction is passed, so each call opens and disposes its own connection.
            return Query<T>(sql, dbName, param, null).ToList();
        }

        #region   数据库语法转换 

        static readonly string cstPattern = @"(?<!@)@\w+";
        static readonly Regex ParamRegex = new Regex(cstPattern, RegexOptions.Compiled);

        /// <summary>
        /// 根据DBMS的不同，重新组织SQL和参数
        /// </summary>
        /// <param name="sql"></param>
        /// <param name="param"></param>
        private static void TransSql(DBMSTypes DBMSType, IDbConnection conn, string dbName, ref string sql, ref object param)
        {
            // 达梦DM
            if (DBMSType == DBMSTypes.DM)
            {
                // On DM, the SQL Server hint is removed and " with ur" is appended to the end of
                // the whole statement.
                if (sql.Contains("with (nolock)"))
                {
                    sql = sql.Replace("with (nolock)", "");
                    sql += " with ur";
                }
                // 替换参数

                if (sql.Contains("@"))
                {
                    // @@IDENTITY is first swapped for a marker text, so turning every other '@'
                    // into ':' leaves it untouched; the marker is then turned back. For example,
                    // "where id=@id" becomes "where id=:id".
                    sql = sql.Replace("@@IDENTITY", "u&5f^9)%eu");
                    sql = sql.Replace("@", ":");
                    sql = sql.Replace("u&5f^9)%eu", "@@IDENTITY");
                }

                // Characters other than word characters are stripped from dbName before it enters
                // the statement; e.g. "ES-Data 1" gives "set schema ESData1;". This runs on the
                // command's own connection before every command.
                conn.Execute(string.Format("set schema {0};", Regex.Replace(dbName, @"[^\w]", "")));
            }
            // postgreSQL
            else if (DBMSType == DBMSTypes.PostgreSQL)
            {
                // The PostgreSQL family takes the SQL Server text of the DAL as Kingbase's compatible mode does.
                // A DAL's "insert … ) select @@IDENTITY" is one batch in SQL Server; PostgreSQL needs the select as a statement of its own.
                sql = Regex.Replace(sql, @"\)\s*select\s+@@IDENTITY", "); select @@IDENTITY", RegexOptions.IgnoreCase);
                // ES_DataField's column NotNull is a reserved word in PostgreSQL: the schema names it "notnull".
                sql = Regex.Replace(sql, @"(?<=[,\s])NotNull(?=[,\s=])", "\"notnull\"");
                // The shared dialect helper runs after the two regex rewrites above, so it already
                // sees "); select @@IDENTITY" and the quoted "notnull".
                sql = CLDBCommon.SqlServerDialect.ToPostgreSql(sql);
                // Here the hint is only removed, with nothing added in its place.
                if (sql.Contains("with (nolock)"))
                {
                    sql = sql.Replace("with (nolock)", "");
                }
                if (sql.Contains("@@IDENTITY"))
                {
                    // The @@IDENTITY text is replaced by lastval().
                    sql = sql.Replace("@@IDENTITY", "lastval()");
                }

                // Single quotes are doubled so the name stays inside the literal, e.g. O'X becomes
                // 'O''X'; the name is the schema's as created, folded to lower case.
                conn.Execute(string.Format("set schema '{0}';", dbName.ToLower().Replace("'", "''")));
            }
            else if (DBMSType == DBMSTypes.MariaDB)
            {
                // On MariaDB, the hint is dropped and @@IDENTITY becomes last_insert_id().
                if (sql.Contains("with (nolock)"))
                {
                    sql = sql.Replace("with (nolock)", "");
                }
                if (sql.Contains("@@IDENTITY"))
                {
                    sql = sql.Replace("@@IDENTITY", "last_insert_id()");
                }
                // ODBC markers are positional, so named parameters become an ordered list with one
                // value for each @name occurrence in the SQL text.
                if (param != null)
                {
                    // For example, "where a=@A and b=@b" with param new { A = 1, B = 2 } gives the
                    // entries (A, 1) and (b, 2). Each entry keeps the SQL's spelling, while the
                    // property is found regardless of case.
                    MatchCollection mc = Regex.Matches(sql, cstPattern);
                    List<string> paramNames = mc.Cast<Match>().Select(m => m.Value).ToList<string>();
                    if (paramNames.Count > 0)
                    {
                        List<string> listParamName = new List<string>();

                        List<KeyValuePair<string,object>> listParams = new List<KeyValuePair<string, object>>();
                        string name;
                        Type type = param.GetType();
                        PropertyInfo prop;
                        foreach (string paramName in paramNames)
                        {
                            name = paramName.TrimStart('@');
                            // Only public instance properties of the param object's type are
                            // searched, and a name with no such property throws.
                            prop = type.GetProperty(name, BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.Public);
                            if (prop == null)
                                throw new Exception("not found paramname:" + name);
                            else
                            {
                                // A repeated name gets a "1" suffix so there is one list entry per
                                // occurrence: "@id ... @id" gives id and id1, both holding the
                                // same value. Further occurrences keep adding "1" until the name is unused.
                                while (listParamName.Contains(name))
                                    name = name + "1";
                                listParamName.Add(name);
                                listParams.Add(new KeyValuePair<string,object>(name, prop.GetValue(param, null)));
                            }
                        }
                        // param is replaced by the ordered list only when at least one @name was
                        // found; otherwise the original object is kept.
                        param = listParams;
                    }
                }
                // Every @name becomes '?', even when param was null. The example above becomes
                // "where a=? and b=?".
                sql = ParamRegex.Replace(sql, "?");
                // The schema is chosen by setting search_path to the lower-cased dbName, with
                // single quotes doubled inside the literal.
                conn.Execute(string.Format("set search_path to '{0}';", dbName.ToLower().Replace("'", "''")));
            }
        }
        #endregion
    }

}
