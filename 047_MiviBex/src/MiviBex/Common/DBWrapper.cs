/*
 * Static Dapper helpers in which each call names a database, gets an open connection from
 * DBFactory, runs one SqlMapper call between start() and stop(), and returns the result. When the
 * "dbWatch" setting equals 1, start and stop time each call with one shared Stopwatch and append
 * the SQL text and elapsed milliseconds to QueryDetail, which getQuery drains. Most methods
 * dispose their connection in a using block; ExecuteReader and QueryMultiple leave it open behind
 * the returned reader. GetPagedList rewrites a plain SELECT into a count query plus a row_number
 * page query.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using Dapper;
using System.Data.SqlClient;
using System.Data.OleDb;

namespace MiviBex.Common
{
    /// <summary>
    /// dapper 操作数据库扩展
    /// </summary>
    public static class DBWrapper
    {
        /// <summary>
        /// 动态排列sql查询结果顺序
        /// </summary>
        public static string Top = "";
        /// <summary>
        /// 存放查询内容（用于性能参考）
        /// </summary>
        public static StringBuilder QueryDetail = new StringBuilder();

        /// <summary>
        /// 计时器
        /// </summary>
        private static System.Diagnostics.Stopwatch stopwatch = new System.Diagnostics.Stopwatch();
        /// <summary>
        /// Start计时
        /// </summary>
        private static void start()
        {
            // Restart zeroes the elapsed time so each entry measures only its own call; the
            // Stopwatch and QueryDetail are static and shared by every caller and thread.
            if (Switch == 1)
            {
                stopwatch.Restart();
            }
        }

        /// <summary>
        /// Stop计时，并记录
        /// </summary>
        private static void stop(string sql)
        {
            if (Switch == 1)
            {
                stopwatch.Stop();
                // Each entry looks like "Query: select 1;  time:12" followed by a blank line.
                QueryDetail.AppendFormat("Query: {0};  time:{1}\r\n\r\n", sql, stopwatch.ElapsedMilliseconds);
            }
        }

        /// <summary>
        /// 如果是1，打开计数器
        /// </summary>
        private static int Switch = ConfigHelper.GetInt32Value("dbWatch");

        /// <summary>
        /// 如果是1，打开计数器,并输出相关性能
        /// </summary>
        public static string getQuery()
        {
            // Returns everything logged so far and clears the builder, so the next call sees only
            // newer entries; with the switch off it returns "" and leaves QueryDetail untouched.
            if (Switch == 1)
            {
                string query = DBWrapper.QueryDetail.ToString();
                DBWrapper.QueryDetail.Clear();
                return query;
            }
            return "";
        }

        /// <summary>
        /// 无需引用System.Linq;
        /// </summary>
        public static List<T> AsList<T>(this IEnumerable<T> source)
        {
            // A null source is returned as null and an existing List<T> is returned as the same
            // instance; any other sequence is copied into a new list by ToList.
            return source == null || source is List<T> ? (List<T>)source : source.ToList();
        }

        #region 最核心的Execute、ExecuteScalar、QueryMultiple

        /// <summary>
        /// 执行 insert、delete、update
        /// </summary>
        /// <param name="sql">语句</param>
        /// <param name="param">实体</param>
        /// <param name="transaction">事务</param>
        /// <returns>返回计数</returns>
        public static int Execute(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            // A fresh connection is opened for this single statement and disposed when the using
            // block ends.
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Dapper's Execute returns the number of rows affected.
                var result = SqlMapper.Execute(conn, sql, param, transaction, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 经常用来执行一个单一汇总功能，比如某一个查询的总记录数
        /// 返回bool，object类型
        /// </summary>
        public static object ExecuteScalar(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Returns the first column of the first row as object, or null when no row comes
                // back.
                var result = SqlMapper.ExecuteScalar(conn, sql, param, transaction, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// ExecuteScalar<T>泛型，返回任意类型
        /// 经常用来执行一个单一汇总功能，比如某一个查询的总记录数
        /// </summary>
        public static T ExecuteScalar<T>(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Same as above, with the value converted to T by Dapper.
                var result = SqlMapper.ExecuteScalar<T>(conn, sql, param, transaction, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 查询一对多，将返回类型封装成一个类型
        /// </summary>
        public static IEnumerable<TReturn> Query<TFirst, TSecond, TReturn>(string sql, string dbName, Func<TFirst, TSecond, TReturn> map, object param = null, IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id", int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            // Dapper splits each row at the column named by splitOn (default "Id") into TFirst and
            // TSecond and passes both to map; buffered defaults to true, so rows are read into
            // memory before the connection is disposed.
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                var result = SqlMapper.Query(conn, sql, map, param, transaction, buffered, splitOn, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 查询一对多，将返回类型封装成一个类型
        /// </summary>
        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TReturn>(string sql, string dbName, Func<TFirst, TSecond, TThird, TReturn> map, object param = null, IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id", int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Same pattern as the two-type overload; splitOn can hold comma-separated
                // boundaries, e.g. "Id,Id" for three types.
                var result = SqlMapper.Query(conn, sql, map, param, transaction, buffered, splitOn, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 查询一对多，将返回类型封装成一个类型
        /// </summary>
        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TReturn>(string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TReturn> map, object param = null, IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id", int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Four-type variant of the same multi-map call.
                var result = SqlMapper.Query(conn, sql, map, param, transaction, buffered, splitOn, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 查询一对多，将返回类型封装成一个类型
        /// </summary>
        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TFifth, TReturn>(string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TFifth, TReturn> map, object param = null, IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id", int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Five-type variant of the same multi-map call.
                var result = SqlMapper.Query(conn, sql, map, param, transaction, buffered, splitOn, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 查询一对多，将返回类型封装成一个类型
        /// </summary>
        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TReturn>(string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TReturn> map, object param = null, IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id", int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Six-type variant of the same multi-map call.
                var result = SqlMapper.Query(conn, sql, map, param, transaction, buffered, splitOn, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 查询一对多，将返回类型封装成一个类型
        /// </summary>
        public static IEnumerable<TReturn> Query<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TSeventh, TReturn>(string sql, string dbName, Func<TFirst, TSecond, TThird, TFourth, TFifth, TSixth, TSeventh, TReturn> map, object param = null, IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id", int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Seven-type variant of the same multi-map call.
                var result = SqlMapper.Query(conn, sql, map, param, transaction, buffered, splitOn, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 泛型查询，返回对象为TReturn
        /// </summary>
        public static IEnumerable<TReturn> Query<TReturn>(string sql, string dbName, Type[] types, Func<object[], TReturn> map, object param = null, IDbTransaction transaction = null, bool buffered = true, string splitOn = "Id", int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            // From this overload on, a null or blank dbName returns null without touching the
            // database, so callers must handle a null result.
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // types gives the type of each split section in order, and map receives the mapped
                // objects as an object[] in that same order.
                var result = SqlMapper.Query(conn, sql, types, map, param, transaction, buffered, splitOn, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }
        

        /// <summary>
        /// ExecuteReader执行sql并返回IDataReader对象
        /// </summary>
        public static IDataReader ExecuteReader(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            IDataReader reader = null;
            // The connection is not disposed here, because the returned reader still reads through
            // it.
            var conn = DBFactory.CreateConnection(dbName);
            start();
            reader = SqlMapper.ExecuteReader(conn, sql, param, transaction, commandTimeout, commandType);
            // The timing ends when the reader is returned, so it excludes the time spent reading
            // rows.
            stop(sql);
            return reader;
        }
        #endregion

        #region Dapper微妙的Query
        /// <summary>
        /// 原生Dapper功能，查询，返回object集合
        /// </summary>
        public static IEnumerable<object> Query(string sql, string dbName, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Without a type argument Dapper yields one dynamic row object per record.
                var result = SqlMapper.Query(conn, sql, param, transaction, buffered, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 原生Dapper功能，查询，返回<T>集合
        /// </summary>
        public static IEnumerable<T> Query<T>(string sql, string dbName, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Columns are mapped to T by name.
                var result = SqlMapper.Query<T>(conn, sql, param, transaction, buffered, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// 原生Dapper功能，把查询结果的第一个读取出来
        /// </summary>
        public static T QueryFirstOrDefault<T>(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            // A blank dbName yields default(T), e.g. 0 for int or null for a class.
            if (string.IsNullOrWhiteSpace(dbName)) return default(T);
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Returns the first row mapped to T, or default(T) when the query returns no rows.
                var result = SqlMapper.QueryFirstOrDefault<T>(conn, sql, param, transaction, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// Query,<T>要写成object的形式Convert.ChangeType(i, typeof(object))
        /// </summary>
        public static IEnumerable<object> Query(Type type, string sql, string dbName, object param = null, IDbTransaction transaction = null, bool buffered = true, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            using (var conn = DBFactory.CreateConnection(dbName))
            {
                start();
                // Rows are mapped to a type chosen at run time and returned typed as object.
                var result = SqlMapper.Query(conn, type, sql, param, transaction, buffered, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        /// <summary>
        /// QueryMultiple可以将多个sql语句传入进来，形如：select * from tbA;select * from tbB;select * from tbC;
        /// </summary>
        /// <param name="sql">形如：select * from tbA;select * from tbB;select * from tbC;</param>
        public static Dapper.SqlMapper.GridReader QueryMultiple(string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            // As with ExecuteReader, the connection stays open for the GridReader; the braces
            // below only form a scope block, not a using.
            var conn = DBFactory.CreateConnection(dbName);
            {
                start();
                Dapper.SqlMapper.GridReader result = SqlMapper.QueryMultiple(conn, sql, param, transaction, commandTimeout, commandType);
                stop(sql);
                return result;
            }
        }

        #endregion

        #region 单表操作(增删改改查),其实基本没用
        public static int AddModel(string sql, string dbName, object para)
        {
            // This goes through ExecuteScalar<int>, so it returns the first column of the first
            // row, not an affected-row count; the SQL itself must select the value to return.
            return DBWrapper.ExecuteScalar<int>(sql, dbName, para);
        }

        public static int UpdateModel(string sql, string dbName, object para)
        {
            // Returns the affected-row count from Execute.
            return DBWrapper.Execute(sql, dbName, para);
        }

        public static int DeleteModel(string sql, string dbName, object para)
        {
            // Same call as UpdateModel; the SQL decides what is deleted.
            return DBWrapper.Execute(sql, dbName, para);
        }

        public static T GetModel<T>(string sql, string dbName, object param)
        {
            // Yields the first matching row or default(T).
            return DBWrapper.QueryFirstOrDefault<T>(sql, dbName, param);
        }

        public static List<T> GetList<T>(string sql, string dbName, object param = null)
        {
            // ToList copies the query result into a new list.
            return DBWrapper.Query<T>(sql, dbName, (object)param).ToList();
        }
        #endregion

        #region 分页获取List
        /// <summary>
        /// 获取分页数据list
        /// </summary>
        /// <param name="orderBy">形如“CreateAt desc”</param>
        public static PagedList<T> GetPagedList<T>(string sql, string dbName, int pageIndex, int pageSize, string orderBy, object param)
        {
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            // Lowercasing and flattening line breaks and tabs to spaces lets the " from " and
            // "order by" searches match whatever the original case or layout; every character is
            // lowercased, literals included.
            sql = sql.ToLower().Replace("\r", " ").Replace("\n", " ").Replace("\t", " ");
            StringBuilder query = new StringBuilder();

            // fromIndex is the first " from "; orderByIndex is the last "order by", or -1 when
            // there is none.
            int fromIndex = sql.IndexOf(" from ");
            int orderByIndex = sql.LastIndexOf("order by");
            // Example: "select id,name from t where a=1 order by id" gives querypage " from t
            // where a=1 " and count query "select count(*)  from t where a=1 "; with no order by,
            // everything from " from " onward is kept.
            string querypage = orderByIndex > fromIndex ? sql.Substring(fromIndex, orderByIndex - fromIndex) : sql.Substring(fromIndex);
            string subQuery = string.Format("select count(*) {0}", querypage);
            // The trailing order by is cut because the SQL becomes a derived table, where SQL
            // Server rejects ORDER BY without TOP; the page order comes from orderBy instead.
            if (orderByIndex > fromIndex) sql = sql.Substring(0, orderByIndex);

            // pageIndex is 1-based: pageIndex 2 with pageSize 10 keeps rowNumber 11 through 20;
            // orderBy is inserted verbatim into the OVER clause.
            string sqlPage = string.Format(@"select A.* from (select row_number() over (order by {0}) as rowNumber, * from ({1}) Tb) A 
                                                    where rowNumber > {2} and rowNumber <={3}", orderBy, sql, (pageIndex - 1) * pageSize, (pageSize * pageIndex));
            

            // Both statements go into one batch, so one round trip returns the count grid first
            // and the page grid second; the reads below must follow that order.
            query.AppendLine(subQuery); 
            query.AppendLine(sqlPage);

            using (IDbConnection conn = DBFactory.CreateConnection(dbName))
            {
                start();
                using (var multi = SqlMapper.QueryMultiple(conn, query.ToString(), param))
                {
                    // Single requires the count query to return exactly one row.
                    int totalCount = multi.Read<int>().Single();
                    // Dapper's Read<T> buffers by default, so the page rows are in memory before
                    // multi and the connection are disposed.
                    IEnumerable<T> list = multi.Read<T>();
                    // PagedList is given pageIndex - 1, so page 1 becomes 0.
                    var result = new PagedList<T>(list, pageIndex - 1, pageSize, totalCount);
                    // The logged text is the combined batch of count and page queries.
                    stop(query.ToString());
                    return result;
                }
            }
        }

        /// <summary>
        /// 获取分页数据list《多对多写法》
        /// </summary>
        /// <param name="orderBy">形如“Id desc”</param>
        public static PagedList<TReturn> GetPagedList<TFirst, TSecond, TReturn>(string sql, string dbName, Func<TFirst, TSecond, TReturn> map, int pageIndex, int pageSize, string orderBy, string splitOn, object param)
        {
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            sql = sql.ToLower().Replace("\r", " ").Replace("\n", " ").Replace("\t", " ");

            // Same paging formula as the single-type overload: page 3 of 20 keeps rowNumber 41
            // through 60.
            string sqlPage = string.Format(@"select A.* from (select row_number() over (order by {0}) as rowNumber, * from ({1}) Tb) A 
                                                    where rowNumber > {2} and rowNumber <={3}", orderBy, sql, (pageIndex - 1) * pageSize, (pageSize * pageIndex));

            using (IDbConnection conn = DBFactory.CreateConnection(dbName))
            {
                int fromIndex = sql.IndexOf(" from ");
                int orderByIndex = sql.LastIndexOf("order by");
                var querypage = orderByIndex > fromIndex ? sql.Substring(fromIndex, orderByIndex - fromIndex) : sql.Substring(fromIndex);
                var subQuery = string.Format("select count(*) {0}", querypage);

                // The count runs as its own call with its own connection and timing entry;
                // FirstOrDefault gives 0 if no row returns.
                int totalCount = DBWrapper.Query<int>(subQuery, dbName, param).FirstOrDefault();
                // The page query is a second round trip, split into TFirst and TSecond at splitOn
                // and combined by map.
                IEnumerable<TReturn> list = DBWrapper.Query<TFirst, TSecond, TReturn>(sqlPage, dbName, map, param, splitOn: splitOn);
                var result = new PagedList<TReturn>(list, pageIndex - 1, pageSize, totalCount);
                return result;
            }
        }
        #endregion

        /// <summary>
        /// 根据连接字符串连接数据库
        /// </summary>
        public static IDataReader ExecuteReader(string connStr, int dbmsType, string sql, string dbName, object param = null, IDbTransaction transaction = null, int? commandTimeout = default(int?), CommandType? commandType = default(CommandType?))
        {
            // dbName is only checked for emptiness here; the connection itself comes from connStr
            // and dbmsType.
            if (string.IsNullOrWhiteSpace(dbName)) return null;
            IDataReader reader = null;
            // As in the other ExecuteReader, the connection stays open because the returned reader
            // depends on it.
            var conn = DBFactory.CreateConnectionConn(connStr, dbmsType);
            start();
            reader = SqlMapper.ExecuteReader(conn, sql, param, transaction, commandTimeout, commandType);
            stop(sql);
            return reader;
        }
        
    }
}
