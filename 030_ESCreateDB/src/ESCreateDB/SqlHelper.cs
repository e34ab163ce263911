/*
 * Builds and rewrites SQL text for several DBMS dialects as plain strings. It assembles select
 * statements, adds WHERE conditions, reverses ORDER BY lists and fetches one page of a result set.
 * GetOnePage and GetOnePageForLargeRc first run a count query. They then choose a paging form by
 * DBMS type and database version: ROW_NUMBER, OFFSET/FETCH, LIMIT, or a top-N query read from the
 * start or the end. The chosen statements run in order, and only the last one returns rows. Other
 * helpers put parameter values into SQL text, turn filter items into WHERE expressions with
 * numbered <@COND_n> parameters, quote identifiers and map system field names.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Data;
using System.Windows.Forms;
namespace  ESCreateDB
{
    /// <summary>
    /// SQL处理类
    /// </summary>
    public static class SqlHelper
    {
        /// <summary>
        /// 使用各种参数生成sql语句
        /// </summary>
        /// <param name="selectPart">查询项</param>
        /// <param name="fromPart">基础表达式</param>
        /// <param name="wherePart">where 条件</param>
        /// <param name="orderPart">order by 表达式</param>
        public static string MakeSql(string selectPart, string fromPart, string wherePart = "", string orderPart = "",
            bool reverseOrder = false, bool hasDistinct = false, int topNum = 0, int offset = 0,
            CLDBCommon.DBMSTypes dbms = CLDBCommon.DBMSTypes.dbmsMSSql)
        {
            // The statement is assembled clause by clause in SQL order. A row limit goes into two
            // places depending on dialect: "top n" after select for dbmsMSSql, dbmsShentu1 and
            // dbmsPostgresql, or "limit" at the very end for the two MySql types. Any other DBMS
            // gets no limit even when topNum > 0. For example, MakeSql("a,b", "t", "x=1", "a",
            // false, true, 10) yields "select distinct top 10 a,b from t where x=1 order by a".
            StringBuilder sb = new StringBuilder();
            sb.Append("select");
            if (hasDistinct)
                sb.Append(" distinct");

            // topNum of zero or less means no row limit. Only the top keyword is placed here; the
            // limit forms are added after ORDER BY further down.
            if (topNum > 0)
            {
                if (dbms == CLDBCommon.DBMSTypes.dbmsMSSql || dbms == CLDBCommon.DBMSTypes.dbmsShentu1 || dbms == CLDBCommon.DBMSTypes.dbmsPostgresql)
                    sb.Append(" top " + topNum.ToString());
            }

            // selectPart and fromPart are inserted verbatim, so they must already be valid SQL
            // fragments for the target dialect.
            sb.Append(" ");
            sb.Append(selectPart);
            sb.Append(" from ");
            sb.Append(fromPart);
            // Only the empty string counts as "no condition" here. The ORDER BY test below also
            // accepts null, and GetOnePage passes null for orderPart.
            if (wherePart != "")
            {
                sb.Append(" where ");
                sb.Append(wherePart);
            }

            if (orderPart != null && orderPart != "")
            {
                sb.Append(" order by ");
                // With reverseOrder every sort direction is flipped. GetOnePage uses this to take
                // the last n rows of a result by reading it from the end.
                if (reverseOrder)
                    sb.Append(_ReverseOrder(orderPart));
                else
                    sb.Append(orderPart);
            }

            // dbmsMySql gets "limit n" and ignores offset, while dbmsMySQLNew gets "limit
            // offset,n". For example, offset 40 and topNum 20 give " limit 40,20".
            if (topNum > 0)
            {
                if (dbms == CLDBCommon.DBMSTypes.dbmsMySql)
                    sb.Append(" limit " + topNum.ToString());
                else if (dbms == CLDBCommon.DBMSTypes.dbmsMySQLNew)
                    sb.Append(" limit " + offset.ToString() + "," + topNum.ToString());
            }
            return sb.ToString();
        }

        /// <summary>
        /// Adds condSql to an existing statement without re-parsing it. It is placed after the last
        /// WHERE if one exists, else before the first GROUP BY, else before the last ORDER BY, else
        /// at the end. The keyword is written back in upper case. Example: "select * from t where
        /// a=1 order by a" with "b=2" becomes "select * from t WHERE b=2 and a=1 order by a".
        /// </summary>
        public static string GetSql_AddCond(string sql, string condSql)
        {
            // A null or empty condition leaves the statement untouched.
            if (string.IsNullOrEmpty(condSql))
            {
                return sql;
            }
            string useSql = sql;
            // The search runs on an upper-cased copy so lower-case keywords are found; the
            // positions are then used on the original text. Matches must have a space on both
            // sides, and position 0 is not accepted.
            int wherePos = useSql.ToUpper().LastIndexOf(" WHERE ");
            if (wherePos > 0)
            {
                // The new condition is put in front of the existing conditions, joined with " and
                // ", and neither side is wrapped in parentheses.
                useSql = useSql.Substring(0, wherePos) + " WHERE " + condSql + " and " +
                   useSql.Substring(wherePos + " WHERE ".Length);
            }
            else
            {
                // GROUP BY is found by its first occurrence, whereas WHERE and ORDER BY use the
                // last one.
                int groupPos = useSql.ToUpper().IndexOf(" GROUP BY ");
                if (groupPos > 0)
                {
                    useSql = useSql.Substring(0, groupPos) + " WHERE " + condSql + " GROUP BY " +
                   useSql.Substring(groupPos + " GROUP BY ".Length);

                }
                else
                {
                    int orderPos = useSql.ToUpper().LastIndexOf(" ORDER BY ");
                    if (orderPos > 0)
                    {
                        useSql = useSql.Substring(0, orderPos) + " WHERE " + condSql + " ORDER BY " +
                           useSql.Substring(orderPos + " ORDER BY ".Length);
                    }
                    else
                    {
                        // No clause to anchor on, so the condition goes at the end.
                        useSql = useSql + " WHERE " + condSql;
                    }
                }
            }
            return useSql;
        }
        /// <summary>
        /// 倒排 order by
        /// </summary>
        private static string _ReverseOrder(string orderBy)
        {
            // The list is split on commas, and each item's trailing asc/desc word (any case) is
            // swapped. An item with no direction is treated as ascending and becomes desc. The
            // <asc>/<desc> markers keep the two final replacements from undoing each other.
            // Example: "a desc, b" becomes "a <desc>, b <asc>" and then "a asc, b desc".
            StringBuilder sb = new StringBuilder();
            string[] flds = orderBy.Split(',');
            for (int i = 0; i < flds.Length; i++)
            {
                if (i > 0)
                    sb.Append(",");
                if (Regex.Match(flds[i], @"\s+desc\s*$", RegexOptions.IgnoreCase).Success)
                {
                    sb.Append(Regex.Replace(flds[i], @"\s+desc\s*$", " <desc>", RegexOptions.IgnoreCase));
                }
                else if (Regex.Match(flds[i], @"\s+asc\s*$", RegexOptions.IgnoreCase).Success)
                {
                    sb.Append(Regex.Replace(flds[i], @"\s+asc\s*$", " <asc>", RegexOptions.IgnoreCase));
                }
                else
                {
                    sb.Append(flds[i]);
                    sb.Append(" <asc>");
                }

            }
            return sb.ToString().Replace("<asc>", "desc").Replace("<desc>", "asc");
        }

        /// <summary>
        /// Returns one page of rows and writes back, through ref, the total row count, the page
        /// count and the page number actually used. A count query runs first. Its result decides
        /// between a single unpaged query and a paging form picked by DBMS type, dbVer and whether
        /// an order is given. The statements are gathered in ls and run in order, with the last one
        /// returning the recordset.
        /// </summary>
        public static CLDBCommon.IESRecordset GetOnePage(CLDBCommon.IDBAccessor dba, int pageSize, ref int pageNo, ref int pageCount, ref int totalRecordCount, string selectPart,
            string fromPart, string wherePart, string orderPart, CLDBCommon.cESParams pars, int dbVer, bool hasDistinct = false, bool notUseOffset = false)
        {

            CLDBCommon.IESRecordset rc = null;
            string sql = "";

            // pageSize 0 means no paging: the whole ordered result comes back, the row count is
            // taken from it, and pageNo and pageCount are left unchanged.
            if (pageSize == 0)
            {
                sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                rc = dba.CommitQuery(sql, pars);
                totalRecordCount = rc == null ? 0 : rc.rowCount;
                return rc;
            }

            // The count query never carries an ORDER BY. For DISTINCT the distinct select is
            // wrapped as a derived table so that distinct rows are counted. Otherwise the select
            // list is replaced by count(1), which overwrites the string built just above.
            string sqlCount = MakeSql(selectPart, fromPart, wherePart, "", false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
            if (hasDistinct)
            {
                sqlCount = string.Format("select count(*) from ({0}) a", sqlCount);
            }
            else
            {
                sqlCount = MakeSql("count(1)", fromPart, wherePart, "", false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
            }
            int rowCount = 0;

            // The count query passes logLastActTime false. The single-statement page query later
            // in the method omits it, while the final statement of the multi-statement path passes
            // false too.
            rc = dba.CommitQuery(sqlCount, pars, logLastActTime: false);
            // An empty recordset counts as zero rows; otherwise the count is read from the first
            // field.
            if (rc.rowCount == 0)
            {
                rowCount = 0;
            }
            else
            {
                rowCount = rc.get_fieldsInt(0);
            }
            totalRecordCount = rowCount;
            List<string> ls = new List<string>();
            StringBuilder sb = new StringBuilder();
            // Everything fits on one page, so the plain ordered query is used, pageNo is forced to
            // 1, and pageCount is 0 for no rows or 1 otherwise.
            if (rowCount <= pageSize)
            {
                sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                ls.Add(sql);
                pageNo = 1;
                pageCount = (rowCount == 0) ? 0 : 1;
            }
            else
            {
                #region new
                // The page count rounds up. For example, 95 rows with pageSize 20 give 5 pages,
                // the last holding 15 rows.
                int totalPage = (int)Math.Ceiling((decimal)rowCount / (decimal)pageSize);
                int n = 0;
                pageCount = totalPage;
                // SQL Server paging via ROW_NUMBER or OFFSET/FETCH is chosen only for dbmsMSSql
                // with dbVer at least 611 and a non-blank order. Both forms need an ORDER BY.
                if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsMSSql && dbVer >= 611 && !string.IsNullOrWhiteSpace(orderPart))
                {
                    // The inner query is built without ORDER BY (null orderPart); the ordering is
                    // applied by the outer paging clause instead.
                    sql = MakeSql(selectPart, fromPart, wherePart, null, false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                    // Removing the "dt." prefix lets the order refer to the column names exposed
                    // by the derived table a. The stripped text is also used by the OFFSET form
                    // below, because orderPart itself is reassigned.
                    orderPart = orderPart.Replace("dt.", "");
                    sb.Remove(0, sb.Length);
                    // For dbVer below 706, or when notUseOffset is set, rows are numbered with
                    // ROW_NUMBER and the page is picked by range. The lower bound is exclusive and
                    // the upper bound inclusive: pageNo 3 with pageSize 20 keeps _rowNum 41 to 60.
                    if (dbVer < 706 || notUseOffset)
                    {
                        sb.Append("SELECT * FROM  (SELECT ROW_NUMBER() OVER (ORDER BY " + orderPart + " ) _rowNum,* FROM  (");
                        sb.Append(sql);
                        sb.Append(@") a  ) tmp_tbl_select WHERE tmp_tbl_select._rowNum > " + ((pageNo - 1) * pageSize).ToString() +
                           " AND tmp_tbl_select._rowNum <= " + (pageSize * pageNo).ToString());
                    }
                    else
                    {
                        // OFFSET/FETCH form: pageNo 3 with pageSize 20 gives "offset 40 row fetch
                        // next 20 rows only".
                        sb.Append(sql + " ORDER BY " + orderPart);
                        sb.Append(" offset " + ((pageNo - 1) * pageSize) + " row fetch next " + (pageSize) + " rows only");
                    }
                    ls.Add(sb.ToString());
                }
                else
                {
                    // dbmsMySQLNew pages with "limit offset,size" through MakeSql, using the real
                    // DBMS type so that the limit syntax is emitted.
                    if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsMySQLNew)
                    {
                        sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, pageSize, (pageNo - 1) * pageSize, dba.DBMSType);
                        ls.Add(sql);
                    }
                    else
                    {
                        // The remaining paths number the first n rows and keep the last pageSize
                        // of them. With an order, pages in the second half are read from the end
                        // with the order reversed, which keeps n small. pageNo counts as second
                        // half when it is at least ceil(totalPage / 2): with 5 pages, pages 3, 4
                        // and 5.
                        bool bottomGetPage = false;
                        if (orderPart != "")
                            bottomGetPage = pageNo >= (int)Math.Ceiling((decimal)totalPage / 2m);
                        n = 0;
                        if (bottomGetPage)
                        {
                            // n is the number of rows from the start of the requested page to the
                            // end of the data. With 95 rows, pageSize 20 and pageNo 4: n = 95 - 60
                            // = 35. The reversed top 35 rows, filtered to _rowNum > 15 and
                            // re-sorted by _rowNum desc, are forward rows 61 to 80.
                            n = rowCount - (pageNo - 1) * pageSize;
                            // n is zero or less only when pageNo lies past the last row. Then n is
                            // set to 1 and the always-false "1<>1" is put in front of the
                            // condition, so the query returns no rows.
                            if (n <= 0)
                            {
                                n = 1;
                                if (!string.IsNullOrEmpty(wherePart))
                                    wherePart = " and " + wherePart;
                                wherePart = "1<>1" + wherePart;
                            }
                            // MakeSql is given dbmsMSSql on every DBMS here, so the limit is
                            // always written as "top n", together with the reversed order.
                            sql = MakeSql(selectPart, fromPart, wherePart, orderPart, true, hasDistinct, n, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                            sb.Remove(0, sb.Length);

                            // Outside dbmsMSSql the result is wrapped so that the rownum pseudo
                            // column numbers the reversed rows. Rows above n - pageSize are kept,
                            // then sorted back into forward order.
                            if (dba.DBMSType != CLDBCommon.DBMSTypes.dbmsMSSql)
                            {
                                sb.Append("select * from (select rownum as _rowNum, a.* from (");
                                sb.Append(sql);
                                sb.Append(") a) b");
                                sb.Append(" where _rowNum>" + (n - pageSize));
                                sb.Append(" order by _rowNum desc");
                                sql = sb.ToString();
                            }
                            else
                            {
                                // On dbmsMSSql two statements are queued. The first copies the
                                // reversed top n rows into temp table #qry with an identity
                                // _rowNum; the second reads the page from #qry. They must run in
                                // this order, on the same connection, for #qry to exist.
                                sb.Append("select identity(int,1,1) as _rowNum, a.* into #qry from (");
                                sb.Append(sql);
                                sb.Append(") a");
                                ls.Add(sb.ToString());
                                // This call to MakeSql uses its defaults (SQL Server dialect, no
                                // top) and orders by _rowNum desc to restore forward order.
                                sql = MakeSql("*", "#qry", "_rowNum>" + (n - pageSize), "_rowNum desc");
                            }
                            ls.Add(sql);
                        }
                        else
                        {
                            // Forward reading takes the first pageNo * pageSize rows and keeps
                            // those after (pageNo - 1) * pageSize. For example, pageNo 2 with
                            // pageSize 20 takes the top 40 and keeps rows 21 to 40.
                            n = pageNo * pageSize;
                            sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, n, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                            sb.Remove(0, sb.Length);

                            if (dba.DBMSType != CLDBCommon.DBMSTypes.dbmsMSSql)
                            {
                                sb.Append("select * from (select rownum as _rowNum, a.* from (");
                                sb.Append(sql);
                                sb.Append(") a) b");
                                sb.Append(" where _rowNum>" + ((pageNo - 1) * pageSize));
                                sb.Append(" order by _rowNum");
                                sql = sb.ToString();
                            }
                            else
                            {
                                sb.Append("select identity(int,1,1) as _rowNum, a.* into #qry from (");
                                sb.Append(sql);
                                sb.Append(") a");
                                ls.Add(sb.ToString());
                                sql = MakeSql("*", "#qry", "_rowNum>" + ((pageNo - 1) * pageSize), "_rowNum");
                            }
                            ls.Add(sql);

                        }
                    }
                }
                #endregion
            }
            // A single statement is run as it is, with pars passed through unchanged.
            if (ls.Count == 1)
            {
                rc = dba.CommitQuery(ls[0], pars);
            }
            else
            {
                // In the multi-statement path, each statement's '?' markers become named
                // placeholders through _Ask2ParaName before dba.MakeSql. Every statement except
                // the last runs through ExecSql (creating #qry), and the last one is queried. A
                // null pars is replaced by an empty parameter set.
                for (int i = 0; i < ls.Count; i++)
                {
                    sql = ls[i];
                    sql = _Ask2ParaName(sql, pars);
                    dba.MakeSql(ref sql, pars == null ? new CLDBCommon.cESParams() : pars);
                    if (i == ls.Count - 1)
                        rc = dba.CommitQuery(sql, pars == null ? new CLDBCommon.cESParams() : pars, logLastActTime: false);
                    else
                        dba.ExecSql(ref sql, pars == null ? new CLDBCommon.cESParams() : pars);
                }
            }

            return rc;
        }

        /// <summary>
        /// Same contract as GetOnePage, with these differences. Page 1 uses a plain top/limit query
        /// in the real dialect. Pages at or past the end read the last page directly. Every final
        /// select is capped at pageSize rows. The result can also be wrapped in the appendSql
        /// template through procAppendSql. dbVer defaults to 0, which skips the SQL Server
        /// ROW_NUMBER/OFFSET forms.
        /// </summary>
        public static CLDBCommon.IESRecordset GetOnePageForLargeRc(CLDBCommon.IDBAccessor dba, int pageSize, ref int pageNo, ref int pageCount, ref int totalRecordCount, string selectPart,
            string fromPart, string wherePart, string orderPart, CLDBCommon.cESParams pars, bool hasDistinct = false, int dbVer = 0, string appendSql = "")
        {
            CLDBCommon.IESRecordset rc = null;
            string sql = "";

            // When a template is given, the order is left out of the inner query and passed to
            // procAppendSql. Because noPage is true there, the template replaces the built
            // statement, with its "<<sql>>" subquery join removed.
            if (pageSize == 0)
            {
                sql = MakeSql(selectPart, fromPart, wherePart, string.IsNullOrEmpty(appendSql) ? orderPart : "", false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                sql = procAppendSql(sql, appendSql, dba, true, orderPart);
                rc = dba.CommitQuery(sql, pars);
                totalRecordCount = rc == null ? 0 : rc.rowCount;
                return rc;
            }

            // Counting works as in GetOnePage: the distinct select becomes a derived table, and
            // otherwise a count(1) select replaces the string built here.
            string sqlCount = MakeSql(selectPart, fromPart, wherePart, "", false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
            if (hasDistinct)
            {
                sqlCount = string.Format("select count(*) from ({0}) a", sqlCount);
            }
            else
            {
                sqlCount = MakeSql("count(1)", fromPart, wherePart, "", false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
            }
            int rowCount = 0;

            rc = dba.CommitQuery(sqlCount, pars, logLastActTime: false);
            if (rc.rowCount == 0)
            {
                rowCount = 0;
            }
            else
            {
                rowCount = rc.get_fieldsInt(0);
            }
            totalRecordCount = rowCount;
            List<string> ls = new List<string>();
            StringBuilder sb = new StringBuilder();
            bool noPage = false;
            // When all rows fit on one page, the query still carries pageSize as a row limit in
            // the real dialect. noPage makes procAppendSql use the template without the page
            // subquery.
            if (rowCount <= pageSize)
            {
                sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, pageSize, 0, dba.DBMSType);
                ls.Add(sql);
                pageNo = 1;
                pageCount = (rowCount == 0) ? 0 : 1;
                noPage = true;
            }
            else
            {
                #region new
                int totalPage = (int)Math.Ceiling((decimal)rowCount / (decimal)pageSize);
                int n = 0;
                pageCount = totalPage;

                // The first page needs no skipping, so it is just the first pageSize rows in the
                // real dialect (top or limit).
                if (pageNo == 1)
                {
                    n = pageSize;
                    sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, n, 0, dba.DBMSType);
                    ls.Add(sql);
                }
                else if (pageNo >= totalPage && orderPart != "")
                {
                    if (pageNo > totalPage) pageNo = totalPage;//防止再往后翻页
                    n = rowCount - (totalPage - 1) * pageSize;


                    if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsMySQLNew)
                    {
                        // For dbmsMySQLNew the last page is fetched directly with "limit
                        // offset,n", for example "limit 80,15".
                        int offset = (pageNo - 1) * pageSize;

                        sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, n, offset, dba.DBMSType);
                        ls.Add(sql);
                    }
                    else
                    {
                        // For the other DBMS types the reversed top n rows are the last page
                        // backwards. The outer "top pageSize" select puts them back in forward
                        // order, using orderPart without its "dt." prefix. The top syntax is
                        // written for every such DBMS.
                        sql = MakeSql(selectPart, fromPart, wherePart, orderPart, true, hasDistinct, n, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                        sb.Remove(0, sb.Length);
                        sb.Append("select top " + pageSize + " * from (");
                        sb.Append(sql);
                        sb.Append(") a");
                        sb.Append(" order by " + orderPart.Replace("dt.", ""));
                        ls.Add(sb.ToString());
                    }
                }
                else
                {
                    // The same SQL Server choice as in GetOnePage. The ROW_NUMBER column follows *
                    // here, and the derived table is named tbl_hasrownum_. Only the ROW_NUMBER
                    // form strips "dt." from the order. The OFFSET form keeps orderPart unchanged,
                    // so it must be valid against the inner sql itself.
                    if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsMSSql && dbVer >= 611 && !string.IsNullOrWhiteSpace(orderPart))
                    {
                        sql = MakeSql(selectPart, fromPart, wherePart, null, false, hasDistinct, 0, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                        sb.Remove(0, sb.Length);
                        if (dbVer < 706)
                        {
                            sb.Append("SELECT * FROM  (SELECT *,ROW_NUMBER() OVER (ORDER BY " + orderPart.Replace("dt.", "") + " ) _rowNum FROM  (");
                            sb.Append(sql);
                            sb.Append(@") tbl_hasrownum_  ) tmp_tbl_select WHERE tmp_tbl_select._rowNum > " + ((pageNo - 1) * pageSize).ToString() +
                               " AND tmp_tbl_select._rowNum <= " + (pageSize * pageNo).ToString());
                        }
                        else
                        {
                            sb.Append(sql + " ORDER BY " + orderPart);
                            sb.Append(" offset " + ((pageNo - 1) * pageSize) + " row fetch next " + (pageSize) + " rows only");
                        }
                        ls.Add(sb.ToString());
                    }
                    else
                    {
                        // Middle pages on dbmsMySQLNew use "limit offset,pageSize", for example
                        // offset 20 for page 2.
                        if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsMySQLNew)
                        {
                            int offset = (pageNo - 1) * pageSize;
                            sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, pageSize, offset, dba.DBMSType);
                            ls.Add(sql);
                        }
                        else
                        {
                            // The same start-or-end choice as GetOnePage, with one addition: the
                            // final select is capped by "top pageSize". This path has no guard for
                            // pages past the end, because those were clamped to the last page
                            // above.
                            bool bottomGetPage = false;
                            if (orderPart != "")
                                bottomGetPage = pageNo >= (int)Math.Ceiling((decimal)totalPage / 2m);
                            n = 0;
                            if (bottomGetPage)
                            {
                                n = rowCount - (pageNo - 1) * pageSize;
                                sql = MakeSql(selectPart, fromPart, wherePart, orderPart, true, hasDistinct, n, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                                sb.Remove(0, sb.Length);

                                if (dba.DBMSType != CLDBCommon.DBMSTypes.dbmsMSSql)
                                {
                                    sb.Append("select top " + pageSize + " * from (select rownum as _rowNum, a.* from (");
                                    sb.Append(sql);
                                    sb.Append(") a) b");
                                    sb.Append(" where _rowNum>" + (n - pageSize));
                                    sb.Append(" order by _rowNum desc");
                                    sql = sb.ToString();
                                }
                                else
                                {
                                    // Same two-step #qry approach as in GetOnePage, except that
                                    // the read from the temp table is limited with top pageSize
                                    // inside the select list.
                                    sb.Append("select identity(int,1,1) as _rowNum, a.* into #qry from (");
                                    sb.Append(sql);
                                    sb.Append(") a");
                                    ls.Add(sb.ToString());
                                    sql = MakeSql("top " + pageSize + " *", "#qry", "_rowNum>" + (n - pageSize), "_rowNum desc");
                                }
                                ls.Add(sql);
                            }
                            else
                            {
                                n = pageNo * pageSize;
                                sql = MakeSql(selectPart, fromPart, wherePart, orderPart, false, hasDistinct, n, 0, CLDBCommon.DBMSTypes.dbmsMSSql);
                                sb.Remove(0, sb.Length);

                                if (dba.DBMSType != CLDBCommon.DBMSTypes.dbmsMSSql)
                                {
                                    sb.Append("select top " + pageSize + " * from (select rownum as _rowNum, a.* from (");
                                    sb.Append(sql);
                                    sb.Append(") a) b");
                                    sb.Append(" where _rowNum>" + ((pageNo - 1) * pageSize));
                                    sb.Append(" order by _rowNum");
                                    sql = sb.ToString();
                                }
                                else
                                {
                                    sb.Append("select identity(int,1,1) as _rowNum, a.* into #qry from (");
                                    sb.Append(sql);
                                    sb.Append(") a");
                                    ls.Add(sb.ToString());
                                    sql = MakeSql("top " + pageSize + " *", "#qry", "_rowNum>" + ((pageNo - 1) * pageSize), "_rowNum");
                                }
                                ls.Add(sql);
                            }
                        }
                    }
                }
                #endregion
            }
            // procAppendSql is applied only to the statement that returns rows, never to the
            // temp-table setup statements.
            if (ls.Count == 1)
            {
                sql = ls[0];
                sql = procAppendSql(ls[0], appendSql, dba, noPage, orderPart);
                rc = dba.CommitQuery(sql, pars == null ? new CLDBCommon.cESParams() : pars);
            }
            else
            {
                // The statements run in order: the earlier ones through ExecSql and the last one,
                // after template wrapping, through CommitQuery with logLastActTime false.
                for (int i = 0; i < ls.Count; i++)
                {
                    sql = ls[i];
                    sql = _Ask2ParaName(sql, pars);
                    dba.MakeSql(ref sql, pars == null ? new CLDBCommon.cESParams() : pars);
                    if (i == ls.Count - 1)
                    {
                        sql = procAppendSql(sql, appendSql, dba, noPage, orderPart);
                        rc = dba.CommitQuery(sql, pars == null ? new CLDBCommon.cESParams() : pars, logLastActTime: false);
                    }
                    else
                        dba.ExecSql(ref sql, pars == null ? new CLDBCommon.cESParams() : pars);
                }
            }

            return rc;
        }
        ///处理 AppendSql
        private static string procAppendSql(string sql, string appendSql, CLDBCommon.IDBAccessor dba, bool noPage, string orderPart)
        {
            if (string.IsNullOrEmpty(appendSql))
            {
                return sql;
            }
            string useSql = sql;
            if (noPage)
            {
                // The page query is dropped entirely. Only the template is kept, minus the ",
                // (<<sql>>) as #onepagedt1" derived table and its join on ES_RepCase.RcId. Both
                // removals only match when the template text is exactly in that form.
                useSql = appendSql;
                useSql = useSql.Replace(", (<<sql>>) as " + AddSquareBrackets("#onepagedt1", dba.DBMSType), "");
                useSql = useSql.Replace(string.Format(" and ES_RepCase.RcId={0}._rcId", AddSquareBrackets("#onepagedt1", dba.DBMSType)), "");
            }
            else
            {
                if (Regex.Matches(appendSql, "<<sql>>").Count > 1)
                {

                    // This finds the " from " of the outermost select. Each "(select" met before
                    // the current " from " is taken to own that from, so both searches move past
                    // it. For example, in "select a,(select x from y) b from t" the first from is
                    // skipped and wherePos ends on the outer one. The variable name
                    // notwithstanding, wherePos holds that from position.
                    int wherePos = sql.ToLower().IndexOf(" from ");
                    int selectPos = sql.ToLower().IndexOf("(select", 5);
                    while (selectPos > 0 && selectPos < wherePos)
                    {
                        selectPos = sql.ToLower().IndexOf("(select", wherePos + 6);
                        wherePos = sql.ToLower().IndexOf(" from ", wherePos + 6);
                    }
                    string sqlAll = "";
                    // whereSql is now the outer select list, from "select" up to the outer from.
                    // sqlAll keeps an unchanged copy of it for the alias searches below.
                    string whereSql = sql.Substring(0, wherePos);

                    // The id column is looked for in two shapes: the dt system record-id column
                    // aliased as _rcId (bracketed for the DBMS), or ",rep.rcId as _rcId". Either
                    // shape decides how the narrowed select list begins.
                    bool hasERCID = whereSql.IndexOf(string.Format("dt.{0} as {1}", AddSquareBrackets("ExcelServerRcId", dba.DBMSType), AddSquareBrackets("_rcId", dba.DBMSType))) > 0;
                    bool hasRcid = whereSql.IndexOf(",rep.rcId as _rcId") > 0;
                    sqlAll = whereSql;

                    // A "select top N" prefix is kept so that the narrowed query returns the same
                    // rows. topPos is the space after N, so "select top 20 dt.a ..." keeps "select
                    // top 20".
                    if (whereSql.StartsWith("select top "))
                    {
                        int topPos = whereSql.IndexOf(" ", "select top ".Length);
                        whereSql = whereSql.Substring(0, topPos);
                    }
                    else
                        whereSql = "select";

                    // The narrowed select begins with the id column in whichever form was found.
                    // With neither, it is just the bracketed _rcId name, produced by the {1}
                    // placeholder filled in on the next line.
                    string whereSqlNew = whereSql + " " + (hasERCID ? "dt.{0} as {1}" : (hasRcid ? "rep.rcId as _rcId" : "{1}"));
                    whereSqlNew = string.Format(whereSqlNew, AddSquareBrackets("ExcelServerRcId", dba.DBMSType), AddSquareBrackets("_rcId", dba.DBMSType));

                    // When the id comes from dt and an order exists, every order field other than
                    // _rcid must still be selectable by its alias. So its source expression is
                    // copied from the original select list, found through its " as <field>" alias.
                    if (hasERCID && !string.IsNullOrEmpty(orderPart))
                    {
                        #region  判断是否有 otherfld ,若有otherfld 则设置值
                        string[] orders = orderPart.Split(',');
                        for (int i = 0; i < orders.Length; i++)
                        {
                            string ss = orders[i];
                            // The trailing direction is removed only when it is a single space
                            // followed by asc or desc, in any case.
                            if (ss.ToLower().EndsWith(" asc"))
                            {
                                ss = ss.Remove(ss.Length - 4);
                            }
                            else if (ss.ToLower().EndsWith(" desc"))
                            {
                                ss = ss.Remove(ss.Length - 5);
                            }
                            ss = AddSquareBrackets(ss, dba.DBMSType);
                            if (!string.Equals(ss, AddSquareBrackets("_rcid", dba.DBMSType), StringComparison.OrdinalIgnoreCase))
                            {
                                // Splitting the original select list on " as <field>" leaves, in
                                // sps[0], the text ending with that field's expression. One piece
                                // means the alias is absent, and the field is skipped.
                                string[] sps = sqlAll.Split(new string[] { " as " + ss }, StringSplitOptions.RemoveEmptyEntries);
                                if (sps.Length > 1)
                                {
                                    // The expression normally starts after the last comma, or
                                    // after the last space when there is no comma. An expression
                                    // that is exactly dt.<field> is not added again.
                                    int pos = sps[0].LastIndexOf(',');
                                    string fldnames = "";

                                    if (!sps[0].Contains("lockdeletestate"))
                                    {
                                        if (pos < 0)
                                        {
                                            pos = sps[0].LastIndexOf(' ');
                                        }
                                        if (pos > 1)
                                        {
                                            fldnames = sps[0].Substring(pos + 1);
                                            if (string.CompareOrdinal(fldnames, "dt." + ss) != 0)
                                            {
                                                fldnames = fldnames + " as " + ss;
                                                whereSqlNew = whereSqlNew + "," + fldnames;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // When the preceding text contains "lockdeletestate", the
                                        // fallback without a comma starts the expression at the
                                        // last '(' and includes that bracket, since tInt is 0.
                                        // With a comma, the comma itself is skipped.
                                        int tInt = 1;
                                        if (pos < 0)
                                        {
                                            pos = sps[0].LastIndexOf('(');
                                            tInt = 0;
                                        }
                                        if (pos > 1)
                                        {
                                            fldnames = sps[0].Substring(pos + tInt);
                                            if (string.CompareOrdinal(fldnames, "dt." + ss) != 0)
                                            {
                                                fldnames = fldnames + " as " + ss;
                                                whereSqlNew = whereSqlNew + "," + fldnames;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        #endregion
                    }
                    // On dbmsMSSql the narrowed select runs at once as "select ... into
                    // #onpagedt_rc" plus the page query's from and the rest, and the template then
                    // reads from that temp table. So this method has a side effect on the
                    // connection before the final query runs.
                    if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsMSSql)
                    {
                        whereSqlNew += string.Format(" into {0} ", AddSquareBrackets("#onpagedt_rc", dba.DBMSType));
                        whereSqlNew += sql.Substring(wherePos);
                        dba.ExecSql(ref whereSqlNew);
                        useSql = appendSql.Replace("(<<sql>>)", AddSquareBrackets("#onpagedt_rc", dba.DBMSType));
                    }
                    else
                    {
                        // On other DBMS types the narrowed query is placed inline, in parentheses,
                        // at each "(<<sql>>)" in the template.
                        string s = string.Format("({0} {1})", whereSqlNew, sql.Substring(wherePos));
                        useSql = appendSql.Replace("(<<sql>>)", s);
                    }
                }
                else
                {
                    // With a single marker (or none) the full page query is put in place of
                    // "<<sql>>", with no surrounding parentheses added.
                    useSql = appendSql.Replace("<<sql>>", useSql);
                }
            }
            return useSql;
        }
        /// <summary>
        /// Reduces a select list to the names it outputs. An item starting with "[" is kept whole;
        /// otherwise the text after its first " as " is kept, and an item with no alias is kept as
        /// it stands. Example: "a.x as y, [z], b" gives "y,[z],b". Commas inside expressions would
        /// split items.
        /// </summary>
        private static string _ClearSelectPart(string s) //s should be 'select items'
        {
            string[] slist = s.Split(',');
            string item = "";
            string useItem = "";
            string selStr = "";
            int ss = -1;
            for (int i = 0; i < slist.Length; i++)
            {
                item = slist[i].Trim();
                if (item.StartsWith("["))
                {
                    useItem = item;
                }
                else
                {
                    useItem = item;
                    ss = item.ToLower().IndexOf(" as ");
                    if (ss >= 0)
                    {
                        useItem = item.Substring(ss + 4);
                    }
                }
                selStr = selStr + "," + useItem;
            }
            if (selStr == "")
                return "";
            else
                return selStr.Substring(1);
        }

        /// <summary>
        /// Replaces each '?' from left to right with the name of the parameter at the same
        /// position, adding angle brackets unless the name already starts with "&lt;". Example:
        /// "a=? and b=?" with names "p1" and "&lt;p2&gt;" gives "a=&lt;p1&gt; and b=&lt;p2&gt;".
        /// Every '?' is replaced, including one inside a string literal, so pars must have at least
        /// as many entries as there are markers.
        /// </summary>
        private static string _Ask2ParaName(string sql, CLDBCommon.cESParams pars)
        {
            string useSql = sql;
            int index = 0;
            StringBuilder sb = new StringBuilder();
            int pos = useSql.IndexOf('?');
            if (pos < 0)
                return useSql;
            else
            {
                string pn = "";
                while (pos >= 0)
                {
                    sb.Append(useSql.Substring(0, pos));
                    pn = pars.get_name(index).Trim();
                    if (pn.Substring(0, 1) != "<")
                        pn = "<" + pn + ">";
                    sb.Append(pn);
                    useSql = useSql.Substring(pos + 1);
                    pos = useSql.IndexOf('?');
                    index++;
                }
                sb.Append(useSql);
                return sb.ToString();
            }
        }

        /// <summary>
        /// Replace params with value
        /// <para>警告：此功能目前不会处理双引号和中括号</para>
        /// </summary>
        /// <param name="sql">要处理的sql语句</param>
        /// <param name="paras">参数</param>
        /// <param name="dbms">数据库类型</param>
        /// <param name="dsName">数据源名</param>
        /// <param name="inQuot">输出结果放在引号内</param>
        /// <param name="dsIsOracle">dsName指向一个oracle数据库</param>
        public static string MakeSql(string sql, CLDBCommon.cESParams paras, CLDBCommon.DBMSTypes dbms = CLDBCommon.DBMSTypes.dbmsMSSql, string dsName = "", bool inQuot = false, bool dsIsOracle = false)
        {
            // Only dbmsMSSql with no parameters returns at once; other types continue so that the
            // openquery wrapping can still apply.
            if (paras.count == 0 && dbms == CLDBCommon.DBMSTypes.dbmsMSSql)
                return sql;

            string useSql = sql;
            // In a custom format string ':' stands for the time separator, so it is fixed here to
            // keep the HH:mm:ss output independent of culture.
            DateTimeFormatInfo dtfm = new DateTimeFormatInfo();
            dtfm.TimeSeparator = ":";
            string pname = "";
            string pValue = "";
            string v = "";
            DateTime dd;

            for (int i = 0; i < paras.count; i++)
            {
                pname = paras.get_name(i);
                pValue = paras.get_ValText(0, i);
                // A plain-text parameter is inserted as raw SQL, with no quoting or escaping.
                if (paras.itemPlainText(i))
                    v = paras.get_ValText(0, i);
                else
                {
                    switch ((CLDBCommon.ESDataTypes)paras.itemDataType(i))
                    {
                        case CLDBCommon.ESDataTypes.esInt:
                            v = paras.get_ValInt(0, i).ToString();
                            break;
                        case CLDBCommon.ESDataTypes.esDouble:
                            v = paras.get_ValDouble(0, i).ToString();
                            break;
                        case CLDBCommon.ESDataTypes.esDate:
                            dd = paras.get_ValDate(0, i);
                            // Dates at or before 1900-01-01 00:00:00 with no time part count as
                            // empty and become an empty string literal, '' (or '''' inside
                            // quotes). Anything later, or with a time of day, gets a
                            // dialect-specific conversion.
                            v = inQuot ? "''''" : "''";
                            if (dd > new DateTime(1900, 1, 1) || dd.Hour > 0 || dd.Minute > 0 || dd.Second > 0)
                            {
                                if (dbms == CLDBCommon.DBMSTypes.dbmsMSSql)
                                    v = string.Format("cast('{0}' as datetime)", dd.ToString("yyyy-MM-dd HH:mm:ss", dtfm));
                                if (dbms == CLDBCommon.DBMSTypes.dbmsShentu1 || dbms == CLDBCommon.DBMSTypes.dbmsPostgresql)
                                    v = string.Format(inQuot ? "to_date(''{0}'',''yyyy/mm/dd hh24:mi:ss'')" : "to_date('{0}','yyyy/mm/dd hh24:mi:ss')",
                                        dd.ToString("yyyy-MM-dd HH:mm:ss", dtfm));
                                if (dbms == CLDBCommon.DBMSTypes.dbmsMySQLNew)
                                    v = string.Format(inQuot ? "TO_TIMESTAMP(''{0}'',''yyyy/mm/dd hh24:mi:ss'')" : "TO_TIMESTAMP('{0}','yyyy/mm/dd hh24:mi:ss')",
                                        dd.ToString("yyyy-MM-dd HH:mm:ss", dtfm));
                                //格式化linked server sql
                                if (dsIsOracle)
                                    v = string.Format("to_date('{0}','yyyy/mm/dd hh24:mi:ss')", dd.ToString("yyyy-MM-dd HH:mm:ss", dtfm));

                            }

                            break;
                        default:
                            // Other types become string literals: an empty value gives '' (doubled
                            // inside quotes). Otherwise quotes are doubled, and dbmsMSSql gets the
                            // N prefix for a Unicode literal. Example: O'Neil becomes N'O''Neil'.
                            v = inQuot ? "''''" : "''";
                            if (!string.IsNullOrEmpty(pValue))
                            {
                                v = ((dbms == CLDBCommon.DBMSTypes.dbmsMSSql) ? "N" : "") +
                                    ((inQuot) ? "''" : "'") + _insteadQuotes(pValue) + ((inQuot) ? "''" : "'");
                            }

                            break;
                    }
                }
                // Every occurrence is replaced, in parameter order, so a name contained in a later
                // name would be replaced inside it too. The angle-bracket names used across this
                // class avoid that.
                useSql = useSql.Replace(pname, v);
            }
            // The finished statement has its quotes doubled and becomes the string argument of
            // openquery on the linked source dsName.
            if (dsIsOracle)
            {
                useSql = _insteadQuotes(useSql);
                useSql = string.Format("select * from openquery({0},'{1}')", dsName, useSql);
            }
            return useSql;

        }

        /// <summary>
        /// Doubles single quotes so that the text can sit inside a SQL string literal: it's becomes
        /// it''s.
        /// </summary>
        internal static string _insteadQuotes(string s)
        {
            string sql = s.Replace("'", "''");
            return sql;
        }

        /// <summary>
        /// Pages an already complete SQL statement. With pageSize 0 it runs as it is, and rowCount
        /// is taken from the result. Otherwise it is split into parts and passed to GetOnePage. The
        /// page count is discarded, and pageNo is a value parameter here, so a page number adjusted
        /// by GetOnePage is not returned to the caller.
        /// </summary>
        public static CLDBCommon.IESRecordset getPageData(CLDBCommon.IDBAccessor dba, string sql, int pageSize, int pageNo, ref int rowCount, int dbVersion, bool notLogLastActTime = false, bool notUseOffset = false, CLDBCommon.cESParams arrW = null)
        {
            CLDBCommon.IESRecordset rc = null;
            if (pageSize == 0)
            {
                // The int comparison amounts to passing !notLogLastActTime.
                rc = dba.CommitQuery(sql, arrW, logLastActTime: (notLogLastActTime ? 0 : 1) != 0);
                rowCount = rc.rowCount;
            }
            else
            {
                string orderBy = "";
                string selpart = "";
                string frompart = "";
                string wherepart = "";
                int pc = 0;
                bool hasDistinct = false;
                _decomposeSql(sql, ref selpart, ref frompart, ref wherepart, ref orderBy, ref hasDistinct);
                rc = GetOnePage(dba, pageSize, ref pageNo, ref pc, ref rowCount, selpart, frompart, wherepart, orderBy, arrW, dbVersion, hasDistinct, notUseOffset);
            }
            return rc;
        }

        /// <summary>
        /// Cuts a flat select into its parts from the back. The first " order by ", then " where ",
        /// then " from " are found case-insensitively, and each cut drops the text after it.
        /// Example: "select distinct a,b from t where x=1 order by a" gives order "a", where "x=1",
        /// from "t", select "a,b" and hasDistinct true. A keyword inside a subquery or literal
        /// would be found first. Parts that are absent keep the caller's values.
        /// </summary>
        private static void _decomposeSql(string sql, ref string selectPart, ref string fromPart, ref string wherePart,
            ref string orderPart, ref bool hasDistinct)
        {
            string useSql = sql;
            int po;
            po = useSql.IndexOf(" order by ", StringComparison.OrdinalIgnoreCase);
            if (po >= 0)
            {
                orderPart = useSql.Substring(po + " order by ".Length);
                useSql = useSql.Substring(0, po);
            }
            po = useSql.IndexOf(" where ", StringComparison.OrdinalIgnoreCase);
            if (po >= 0)
            {
                wherePart = useSql.Substring(po + " where ".Length);
                useSql = useSql.Substring(0, po);
            }
            po = useSql.IndexOf(" from ", StringComparison.OrdinalIgnoreCase);
            if (po >= 0)
            {
                fromPart = useSql.Substring(po + " from ".Length);
                useSql = useSql.Substring(0, po);
            }
            // DISTINCT is detected anywhere before FROM, but the select list is then cut at a
            // fixed length. This assumes the text starts with exactly "select distinct " or
            // "select ".
            po = useSql.IndexOf(" distinct ", StringComparison.OrdinalIgnoreCase);
            if (po >= 0)
            {
                hasDistinct = true;
                selectPart = useSql.Substring("select distinct ".Length);
            }
            else
            {
                hasDistinct = false;
                selectPart = useSql.Substring("select ".Length);
            }
        }

        /// <summary>
        /// 为每可能一存在风险的字段名添加自定义的中括号 []
        /// add []
        /// </summary>
        /// <param name="list">列表对象</param>
        /// <param name="splitChar">列表分割符</param>
        /// <param name="dbms">当前数据库类型</param>
        public static string AddSquareBrackets(this string list, char splitChar, CLDBCommon.DBMSTypes dbms)
        {
            if (string.IsNullOrEmpty(list)) return "";
            string newList = "";
            string[] names = list.Split(splitChar);
            foreach (string name in names)
            {
                Pubfunc.f_appItemToList(AddSquareBrackets(name, dbms), ref newList, ",");
            }
            return newList;
        }

        /// <summary>
        /// 为可能一存在风险的字段名添加自定义的中括号 []
        /// add []
        /// </summary>
        /// <param name="word">字段名</param>
        /// <param name="dbms">当前数据库类型</param>
        public static string AddSquareBrackets(this string word, CLDBCommon.DBMSTypes dbms)
        {
            if (string.IsNullOrEmpty(word)) return "";

            if (WithBrackets(word))
            {
                word = word.Substring(1, word.Length - 2);
            }
            string useWord = word;
            switch (dbms)
            {
                case CLDBCommon.DBMSTypes.dbmsMSSql:
                case CLDBCommon.DBMSTypes.dbmsMySql:
                    // After stripping, a word that still starts with the opening character
                    // (unbalanced) is returned unchanged.
                    if (!word.StartsWith("["))
                        useWord = "[" + word + "]";
                    break;
                default:
                    if (!word.StartsWith("\""))
                        useWord = "\"" + word + "\"";
                    break;
            }
            return useWord;
        }
        /// <summary>
        /// These two return the closing and opening quote characters that match AddSquareBrackets:
        /// brackets for dbmsMSSql and dbmsMySql, double quotes otherwise.
        /// </summary>
        public static char RightSquareBrackets(CLDBCommon.DBMSTypes dbms)
        {
            switch (dbms)
            {
                case CLDBCommon.DBMSTypes.dbmsMSSql:
                case CLDBCommon.DBMSTypes.dbmsMySql:
                    return ']';
                default:
                    return '"';
            }
        }
        public static char LeftSquareBrackets(CLDBCommon.DBMSTypes dbms)
        {
            switch (dbms)
            {
                case CLDBCommon.DBMSTypes.dbmsMSSql:
                case CLDBCommon.DBMSTypes.dbmsMySql:
                    return '[';
                default:
                    return '"';
            }
        }
        /// <summary>
        /// Accepts a balanced pair of either style, whatever the DBMS.
        /// </summary>
        private static bool WithBrackets(string word)
        {
            //无论哪种数据库，默认把中括号去除，后续统一增加
            return (word.StartsWith("[") && word.EndsWith("]") || word.StartsWith("\"") && word.EndsWith("\""));
        }

        /// <summary>
        /// Only dbmsMSSql checks for []. Every other type, dbmsMySql included, checks for a
        /// double-quote pair, which differs from the bracket choice in AddSquareBrackets.
        /// </summary>
        public static bool WithBrackets(string word, CLDBCommon.DBMSTypes dbms)
        {
            switch (dbms)
            {
                case CLDBCommon.DBMSTypes.dbmsMSSql:
                    return (word.StartsWith("[") && word.EndsWith("]"));
                default:
                    return (word.StartsWith("\"") && word.EndsWith("\""));
            }
        }

        /// <summary>
        /// 移除任意数据库类型的中括号
        /// </summary>
        public static string RemoveBrackets(string word, CLDBCommon.DBMSTypes dbms)
        {
            // Strips one outer pair of either [] or double quotes, whichever encloses the word.
            if (WithBrackets(word))
                return word.Substring(1, word.Length - 2);
            else
                return word;
        }
        /// <summary>
        /// Turns a statement into an execute immediate call: a trailing ';' is added if missing and
        /// single quotes are doubled. Example: "drop table t" becomes "execute immediate 'drop
        /// table t;';".
        /// </summary>
        internal static string AddExecuteImmediate(string sql)
        {
            string useSql = sql;
            if (!useSql.EndsWith(";"))
                useSql += ";";
            return "execute immediate '" + _insteadQuotes(useSql) + "';";
        }

        /// <summary>
        /// Separator between a database name and a table name: ".." for dbmsMSSql (database..table,
        /// default schema), "." otherwise.
        /// </summary>
        public static string DBNameSepTName(CLDBCommon.DBMSTypes dbms)
        {
            switch (dbms)
            {
                case CLDBCommon.DBMSTypes.dbmsMSSql:
                    return "..";
                default:
                    return ".";
            }
        }
        //将filter cond 转换为 where的条件语句
        internal static string Cond2WhereExpr(CESType_DataFilterCondItem condItem, ref CLDBCommon.cESParams arrW, string lineOp, DateTime currentDate, CLDBCommon.DBMSTypes dbms)
        {
            string col = "";

            string fName = "";
            if (!string.IsNullOrEmpty(condItem.TName))
                fName = AddSquareBrackets(condItem.TName, dbms) + ".";
            fName += AddSquareBrackets(condItem.FName, dbms);

            // Date filters with a preset range (today, this month and so on) are turned into date
            // bounds instead of using the typed value.
            if (condItem.BaseType == CESEnum_BaseType.esBaseTypeDate && condItem.DateValueType != CesEnum_FilterDateType.CesUserDefined)
            {
                _DateValue(fName, condItem.op, condItem.DateValueType, ref arrW, ref col, currentDate);
                return col;
            }
            CESEnum_BaseType baseType = condItem.BaseType;
            string v = condItem.v;
            string v1 = condItem.v1;
            string op = condItem.op;
            DateTime dd;
            // For a user-defined date that is not a between filter, v is used if it parses as a
            // date once double quotes are removed. Otherwise v1 is used, or empty if v1 is empty.
            if (condItem.BaseType == CESEnum_BaseType.esBaseTypeDate && condItem.DateValueType == CesEnum_FilterDateType.CesUserDefined &&
                condItem.op != "between")
            {
                if (!DateTime.TryParse(v.Replace("\"", ""), out dd))
                {
                    v = !string.IsNullOrEmpty(v1) ? v1 : "";
                }
            }
            int k = arrW.count;
            string pname = "";
            string pname1 = "";
            switch (op)
            {
                // Between uses two parameters. With arrW.count 3 on a numeric field: "isnull(f,0)
                // >= <@COND_4> and isnull(f,0) <= <@COND_5>".
                case "between":
                    fName = _AddIsNull(baseType, fName, dbms);
                    k = k + 2;
                    pname = $"<@COND_{ k - 1 }>";
                    pname1 = $"<@COND_{ k }>";
                    col = string.Format("{0} >= {1} and {2} <= {3}", fName, pname, fName, pname1);
                    DBHelper.SetCol(ref arrW, pname, v, DBHelper.BaseType2DataType(baseType));
                    DBHelper.SetCol(ref arrW, pname1, v1, DBHelper.BaseType2DataType(baseType));
                    break;
                case "is not null":
                    // For strings, "not null" also excludes empty strings, and "is null" below
                    // also matches them.
                    if (baseType == CESEnum_BaseType.esBaseTypeString)
                    {
                        col = string.Format("{0} is not null and {0} <> ''", fName, fName);
                    }
                    else
                    {
                        col = string.Format("{0} is not null", fName);
                    }
                    break;
                case "is null":
                    if (baseType == CESEnum_BaseType.esBaseTypeString)
                    {
                        col = string.Format("({0} is null or {0} = '')", fName, fName);
                    }
                    else
                    {
                        col = string.Format(" {0} is null", fName);
                    }
                    break;
                case "like":
                case "=":
                case "<>":
                case ">":
                case "<":
                case ">=":
                case "<=":
                    // Comparisons wrap the field with _AddIsNull, so a null compares as 0 or ''.
                    // An empty v gives one parameter with the empty value, which becomes "%%" for
                    // like. A value wrapped in double quotes is one value even if it has spaces.
                    fName = _AddIsNull(baseType, fName, dbms);
                    k = k + 1;
                    pname = $"<@COND_{ k }>";
                    if (v == "")
                    {
                        if (op == "like")
                            v = _likeValue(v);
                        col = string.Format("{0} {1} {2}", fName, op, pname);
                        DBHelper.SetCol(ref arrW, pname, v, DBHelper.ConvertExpType2DataType(baseType), false, op);
                    }
                    else if (v.StartsWith("\"") && v.EndsWith("\""))
                    {
                        v = v.Substring(1, v.Length - 2);
                        if (op == "like")
                            v = _likeValue(v);
                        col = string.Format("{0} {1} {2}", fName, op, pname);
                        DBHelper.SetCol(ref arrW, pname, v, DBHelper.ConvertExpType2DataType(baseType), false, op);
                    }
                    else
                    {
                        // An unquoted value may hold several values. They are split on the
                        // "|*1+|-0|" separator when it is present or when the value holds a
                        // date-time such as 2020/1/2 3:04:05 (so its space is not a split point);
                        // otherwise they are split on spaces. Each value gets its own parameter,
                        // and the conditions are joined with lineOp inside parentheses. Example:
                        // "a b" with like, lineOp " or ", arrW empty gives "(isnull(f,'') like
                        // <@COND_1> or isnull(f,'') like <@COND_2>)".
                        Match m = r.Match(v);
                        string[] vList;
                        if (v.IndexOf("|*1+|-0|") >= 0 || m.Success)
                        {
                            vList = v.Split(new string[] { "|*1+|-0|" }, StringSplitOptions.None);
                        }
                        else
                        {
                            vList = v.Split(' ');
                        }
                        string s;
                        if (vList.Length > 1)
                            col += "(";
                        for (int jj = 0; jj < vList.Length; jj++)
                        {
                            s = vList[jj];
                            if (op == "like")
                                s = _likeValue(s);
                            pname = $"<@COND_{ k + jj}>";
                            if (jj > 0)
                                col += lineOp;
                            col += string.Format("{0} {1} {2}", fName, op, pname);
                            DBHelper.SetCol(ref arrW, pname, s, DBHelper.ConvertExpType2DataType(baseType), false, op);
                        }
                        if (vList.Length > 1)
                            col += ")";
                    }
                    break;
                // "repeat" keeps rows whose field value occurs more than once in the real table,
                // using a correlated exists with t_repeat as the alias. Null and, for strings,
                // empty values are excluded. Without TRealName the result stays "".
                case "repeat":
                    if (!string.IsNullOrEmpty(condItem.TRealName))
                    {
                        string sPn = "";
                        if (baseType == CESEnum_BaseType.esBaseTypeString)
                        {
                            sPn = "{1}.{2} is not null and {1}.{2} <> ''";
                        }
                        else
                        {
                            sPn = "{1}.{2} is not null";
                        }

                        col = "exists (select 1 from {0} {1} where " + sPn + " and {3}.{2}={1}.{2} group by {1}.{2} having count({1}.{2}) > 1)";
                        col = string.Format(col, AddSquareBrackets(condItem.TRealName, dbms), "t_repeat", AddSquareBrackets(condItem.FName, dbms), AddSquareBrackets(condItem.TName, dbms));
                    }
                    break;
                // "in" builds the whole literal list with mkInSql and passes it as one string
                // parameter. An empty list "()" leaves col empty, so the condition is dropped.
                case "in":
                    fName = _AddIsNull(baseType, fName, dbms);
                    v = mkInSql(v, baseType);
                    //插入值为空 直接返回 不参与 in - 将会被后续的 “WhereGroup.Length > 0 ” 过滤掉
                    if (v != "()")
                    {
                        k = k + 1;
                        pname = $"<@COND_{ k }>";
                        col = string.Format("{0} {1} {2}", fName, op, pname);
                        DBHelper.SetCol(ref arrW, pname, v, CLDBCommon.ESDataTypes.esString, false, "in", true);
                    }
                    break;
            }
            return col;
        }

        //处理检索条件
        private static string mkInSql(string v, CESEnum_BaseType type)
        {
            string r = v;

            string str;
            bool isNumType = type == CESEnum_BaseType.esBaseTypeNum;

            List<string> items = new List<string>();
            //str 的处理有 两种情况   1 数字使用,分割，2 字符串使用“'”分割
            str = r.Trim(' ', '(', ')');

            //使用json解析，检索条件中如果有非法字符，解析不会正确。所以先使用字符串操作把 文字前后的 “'” 转移。
            StringBuilder jsonStr = new StringBuilder();
            // Json.NET reads single-quoted strings but not SQL's doubled quote. Inside a quoted
            // item, '' is therefore rewritten as \' before parsing: 'b''c' becomes 'b\'c'. The
            // instr flag tracks whether the scan is inside such an item.
            bool instr = false;
            for (int i = 0; i < str.Length; i++)
            {
                jsonStr.Append(str[i]);
                if (str[i] == '\'')
                {
                    if (!instr)
                    {
                        instr = true;
                    }
                    else
                    {
                        if (i != str.Length - 1 && str[i + 1] == '\'')
                        {
                            jsonStr[jsonStr.Length - 1] = '\\';
                            jsonStr.Append('\'');
                            i++;
                        }
                        else
                            instr = false;
                    }
                }
            }
            try
            {
                // Unquoted numbers such as 1,2,3 also parse and are read as the strings "1", "2",
                // "3".
                items = Newtonsoft.Json.JsonConvert.DeserializeObject<List<string>>($"[{jsonStr}]");
            }
            catch
            {
                // Fallback: each comma-separated item is trimmed, one outer quote is removed from
                // each end, doubled quotes are undone, and duplicates are skipped. Commas inside
                // quoted values split them here.
                foreach (var item in str.Split(','))
                {
                    string tmpS = item;
                    string s = tmpS.Trim();
                    if (!string.IsNullOrEmpty(s))
                    {
                        if (s.StartsWith("'")) s = s.Substring(1);
                        if (s.EndsWith("'")) s = s.Substring(0, s.Length - 1);
                        s = s.Replace("''", "'");
                    }
                    if (!items.Contains(s)) items.Add(s);
                }
            }


            //允许插入的值为空，则获取不到  items.count == 0就是 空值。
            //允许个数为0 则 直接返回空值。
            if (isNumType)
            {
                // Non-numeric items are silently dropped for numeric fields, so a list with no
                // numbers becomes "()".
                r = $"({string.Join(",", items.Where(t => Pubfunc.IsNumeric(t)))})";
            }
            else
            {
                //where a in (1) 在oracle中会尽进行int转换。所以需要设定对应数据类型。
                r = $"({string.Join(",", items.Select(t => "'" + _insteadQuotes(t) + "'"))})";
            }
            return r;
        }

        /// <summary>
        /// Converts a relative date preset into a half-open range [fromTime, toTime) around
        /// currentDate, then writes a condition for op into col with one or two date parameters.
        /// Weeks start on Monday: Sunday (DayOfWeek 0) counts as day 7. A preset not listed leaves
        /// both bounds at currentDate; an op not listed leaves col as it was.
        /// </summary>
        private static void _DateValue(string fName, string op, CesEnum_FilterDateType dateType,
            ref CLDBCommon.cESParams arrW, ref string col, DateTime currentDate)
        {
            DateTime t = currentDate;
            DateTime fromTime = t, toTime = t;
            int q;
            switch (dateType)
            {
                case CesEnum_FilterDateType.CesToday:
                    fromTime = t;
                    toTime = fromTime.AddDays(1);
                    break;
                case CesEnum_FilterDateType.CesYesterday:
                    toTime = t;
                    fromTime = toTime.AddDays(-1);
                    break;
                case CesEnum_FilterDateType.CesWeek:
                    // On a Wednesday (DayOfWeek 3) this steps back 2 days to Monday, and the range
                    // covers 7 days from there.
                    fromTime = t.AddDays(1 - (t.DayOfWeek == 0 ? 7 : (int)t.DayOfWeek));
                    toTime = fromTime.AddDays(7);
                    break;
                case CesEnum_FilterDateType.CesMonth:
                    fromTime = new DateTime(t.Year, t.Month, 1);
                    toTime = fromTime.AddMonths(1);
                    break;
                case CesEnum_FilterDateType.CesQuarter:
                    // Quarter start: for month 8, q = 7 / 3 = 2, so the range starts in month 7
                    // and runs 3 months.
                    q = (t.Month - 1) / 3;
                    fromTime = new DateTime(t.Year, q * 3 + 1, 1);
                    toTime = fromTime.AddMonths(3);
                    break;
                case CesEnum_FilterDateType.CesYear:
                    fromTime = new DateTime(t.Year, 1, 1);
                    toTime = new DateTime(t.Year + 1, 1, 1);
                    break;
                case CesEnum_FilterDateType.CesTomorrow:
                    fromTime = t.AddDays(1);
                    toTime = fromTime.AddDays(1);
                    break;
                case CesEnum_FilterDateType.CesLastWeek:
                    fromTime = t.AddDays(1 - (t.DayOfWeek == 0 ? 7 : (int)t.DayOfWeek)).AddDays(-7);
                    toTime = fromTime.AddDays(7);
                    break;
                case CesEnum_FilterDateType.CesWithin3days:
                    // "Within 3 days" spans from the day before yesterday to the end of today:
                    // three calendar days ending today.
                    fromTime = t.AddDays(-2);
                    toTime = t.AddDays(1);
                    break;
                case CesEnum_FilterDateType.CesWithin2weeks:
                    // "Within 2 weeks" starts on last week's Monday and covers 14 days, so it
                    // includes the current week.
                    fromTime = t.AddDays(1 - (t.DayOfWeek == 0 ? 7 : (int)t.DayOfWeek)).AddDays(-7);
                    toTime = fromTime.AddDays(14);
                    break;
                case CesEnum_FilterDateType.CesWithin2months:
                    // The month-based windows start on the 1st of an earlier month (1 or 5 months
                    // back) and end at the end of the current month.
                    fromTime = new DateTime(t.Year, t.Month, 1).AddMonths(-1);
                    toTime = fromTime.AddMonths(2);
                    break;
                case CesEnum_FilterDateType.CesWithin6months:
                    fromTime = new DateTime(t.Year, t.Month, 1).AddMonths(-5);
                    toTime = fromTime.AddMonths(6);
                    break;
            }
            int k = arrW.count;
            string pname = "";
            string pname1 = "";
            switch (op)
            {
                // "=" means inside the range: two parameters, >= from and < to.
                case "=":
                    k = k + 2;
                    pname = $"<@COND_{ k - 1 }>";
                    pname1 = $"<@COND_{ k }>";
                    col = $"({fName} >= {pname} and {fName} < {pname1})";
                    DBHelper.SetCol(ref arrW, pname, fromTime, CLDBCommon.ESDataTypes.esDate, op: ">=");
                    DBHelper.SetCol(ref arrW, pname1, toTime, CLDBCommon.ESDataTypes.esDate, op: "<");
                    return;
                case ">=":
                    k = k + 1;
                    pname = $"<@COND_{ k }>";
                    col = $"({ fName } >= { pname })";
                    DBHelper.SetCol(ref arrW, pname, fromTime, CLDBCommon.ESDataTypes.esDate, op: ">=");
                    return;
                // ">" means after the whole range, so it compares >= toTime. Likewise "<="
                // compares < toTime, and "<" compares < fromTime.
                case ">":
                    k = k + 1;
                    pname = $"<@COND_{ k }>";
                    col = $"({ fName } >= { pname })";
                    DBHelper.SetCol(ref arrW, pname, toTime, CLDBCommon.ESDataTypes.esDate, op: ">=");
                    return;
                case "<=":
                    k = k + 1;
                    pname = $"<@COND_{ k }>";
                    col = $"({fName} < {pname})";
                    DBHelper.SetCol(ref arrW, pname, toTime, CLDBCommon.ESDataTypes.esDate, op: "<");
                    return;
                case "<":
                    k = k + 1;
                    pname = $"<@COND_{ k }>";
                    col = $"({fName} < {pname})";
                    DBHelper.SetCol(ref arrW, pname, fromTime, CLDBCommon.ESDataTypes.esDate, op: "<");
                    return;
                // "<>" means outside the range: before fromTime or at or after toTime.
                case "<>":
                    k = k + 2;
                    pname = $"<@COND_{ k - 1 }>";
                    pname1 = $"<@COND_{ k }>";
                    col = $"({fName} < {pname} or {fName} >= {pname1})";
                    DBHelper.SetCol(ref arrW, pname, fromTime, CLDBCommon.ESDataTypes.esDate, op: "<");
                    DBHelper.SetCol(ref arrW, pname1, toTime, CLDBCommon.ESDataTypes.esDate, op: ">=");
                    return;
            }
        }
        /// <summary>
        /// Matches a date-time such as yyyy/M/d H:m:s. Cond2WhereExpr uses it to keep such a value,
        /// which contains a space, as one value.
        /// </summary>
        private static readonly Regex r = new Regex(@"\d\d\d\d/\d{1,2}/\d{1,2} \d{1,2}:\d{1,2}:\d{1,2}", RegexOptions.IgnoreCase);
        //增加对 time 条件的支持。如b.time=2018/12/26 12:00:00
        private static string _AddIsNull(CESEnum_BaseType iType, string txt, CLDBCommon.DBMSTypes dbms, bool useIsNull = true)
        {
            if (!useIsNull)
                return txt;

            //判断此字段是否是rcId，直接返回（用rcId时不能isnull）
            bool isRecId = false;
            if (txt.Length > 5)
            {
                isRecId = txt.EndsWith(".rcid", StringComparison.OrdinalIgnoreCase);
            }

            string r = txt;
            switch (iType)
            {
                case CESEnum_BaseType.esBaseTypeNum:
                    if (dbms == CLDBCommon.DBMSTypes.dbmsMySQLNew || dbms == CLDBCommon.DBMSTypes.dbmsPostgresql)
                        r = $"COALESCE({txt},0)";
                    else
                        r = $"isnull({txt},0)";
                    break;
                case CESEnum_BaseType.esBaseTypeString:
                case CESEnum_BaseType.esBaseTypeNText:
                    if (!isRecId)
                    {
                        if (dbms == CLDBCommon.DBMSTypes.dbmsMySQLNew || dbms == CLDBCommon.DBMSTypes.dbmsPostgresql)
                            r = $"COALESCE({txt},'')";
                        else
                            r = $"isnull({txt},'')";
                    }
                    break;
            }
            return r;
        }
        /// <summary>
        /// Adds % on both sides only when the value has no % at either end: "ab" becomes "%ab%",
        /// while "ab%" stays as it is.
        /// </summary>
        private static string _likeValue(string v)
        {
            string newValue = v;
            if (!v.StartsWith("%") && !v.EndsWith("%"))
                newValue = "%" + v + "%";
            return newValue;
        }
        /// <summary>
        /// Returns the SQL expression for the current date-time or current date in each dialect.
        /// dbfSysDate on dbmsMSSql uses convert style 120 cut to 10 characters (yyyy-mm-dd). An
        /// unlisted DBMS or function gives "".
        /// </summary>
        public static string dbFuncSpec(CESEnum_dbFunc funcName, CLDBCommon.DBMSTypes dbms)
        {
            string r = "";
            switch (funcName)
            {
                case CESEnum_dbFunc.dbfSysDateTime:
                    switch (dbms)
                    {
                        case CLDBCommon.DBMSTypes.dbmsMSSql:
                        case CLDBCommon.DBMSTypes.dbmsShentu1:
                            r = @"getdate()";
                            break;
                        case CLDBCommon.DBMSTypes.dbmsPostgresql:
                        case CLDBCommon.DBMSTypes.dbmsMySQLNew:

                            r = @"now()";
                            break;
                        case CLDBCommon.DBMSTypes.dbmsOracle:
                            r = @"(select sysdate from dual)";
                            break;
                    }
                    break;
                case CESEnum_dbFunc.dbfSysDate:
                    switch (dbms)
                    {
                        case CLDBCommon.DBMSTypes.dbmsMSSql:
                            r = "convert(nvarchar(10),getdate(),120)";
                            break;
                        case CLDBCommon.DBMSTypes.dbmsOracle:
                            r = "(select sysdate from dual)";
                            break;
                        case CLDBCommon.DBMSTypes.dbmsShentu1:
                            r = "to_char(getdate(),'yyyy-mm-dd')";
                            break;
                        case CLDBCommon.DBMSTypes.dbmsPostgresql:
                        case CLDBCommon.DBMSTypes.dbmsMySQLNew:
                            r = "to_char(now(),'yyyy-mm-dd')";
                            break;
                    }
                    break;
            }
            return r;
        }

        /// <summary>
        /// 获取系统字段名称
        /// </summary>
        public static string SysFldName(CESEnum_SysFld fldName)
        {
            string r = "";
            if (!sysFldName.TryGetValue(fldName, out r))
            {
                r = "";
            }
            return r;
        }

        /// <summary>
        /// Maps each system field enum value to its physical column name. The dictionary is a
        /// public static, so every caller shares the same instance.
        /// </summary>
        public static Dictionary<CESEnum_SysFld, string> sysFldName = new Dictionary<CESEnum_SysFld, string> {
            {
                CESEnum_SysFld.sysRcId,
                "ExcelServerRCID"
            },
            {
                CESEnum_SysFld.sysWiId,
                "ExcelServerWIID"
            },
            {
                CESEnum_SysFld.sysRn,
                "ExcelServerRN"
            },
            {
                CESEnum_SysFld.sysCn,
                "ExcelServerCN"
            },
            {
                CESEnum_SysFld.sysRc1,
                "ExcelServerRC1"
            },
            {
                CESEnum_SysFld.sysChanged,
                "ExcelServerCHG"
            },
            {
                CESEnum_SysFld.sysRtId,
                "ExcelServerRTID"
            },
            {
                CESEnum_SysFld.sysCreTime,
                "ExcelServerCT"
            }
        };

        /// <summary>
        /// Maps lower-case base character type names to the collate clause added for them.
        /// OpenGaussCollate reads it.
        /// </summary>
        private static Dictionary<string, string> openGaussCollateDic = new Dictionary<string, string> {
            {
                "text",
                "collate 'utf8_general_ci'"
            },
            {
                "varchar",
                "collate 'utf8_general_ci'"
            },
            {
                "char",
                "collate 'utf8_general_ci'"
            },
            {
                "nvarchar",
                "collate 'utf8_general_ci'"
            },
            {
                "nvarchar2",
                "collate 'utf8_general_ci'"
            },
            {
                "nchar",
                "collate 'utf8_general_ci'"
            }
        };

        /// <summary>
        /// Builds a like condition on fldName with a single quote as the ESCAPE character. Outer %
        /// signs are trimmed first, and a value in double quotes is matched as one phrase. An
        /// unquoted value with several space-separated words becomes one like per word, joined with
        /// " and " in parentheses. Patterns are inserted as literals through MakeSql. An empty
        /// value, or one that is empty after trimming, gives "".
        /// </summary>
        public static string MakeFldLike(string fldName, string likeStr, CLDBCommon.DBMSTypes dbms = CLDBCommon.DBMSTypes.dbmsMSSql)
        {
            if (string.IsNullOrEmpty(likeStr)) return "";
            string sql = "";

            //清理like字符串，并判断是否要精确匹配（""）
            CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
            string str = likeStr;
            str = str.Trim('%');

            bool isFullMatch = false;
            if (str.StartsWith("\"") && str.EndsWith("\""))
            {
                isFullMatch = true;
                str = str.Trim('"');
            }
            str = str.Trim();
            if (string.IsNullOrEmpty(str)) return "";
            //精确匹配或单条件模糊匹配
            string[] slist = str.Split(' ');
            if (isFullMatch || slist.Length == 1)
            {
                str = "%" + str + "%";
                DBHelper.SetCol(ref pars, "<likestr>", str, CLDBCommon.ESDataTypes.String);
                sql = fldName + " like <likestr> ESCAPE '''' ";
                sql = MakeSql(sql, pars, dbms);

            }
            else
            {
                //组合模糊匹配
                for (int i = 0; i < slist.Length; i++)
                {
                    string s = slist[i].Trim();
                    if (string.IsNullOrEmpty(s)) continue;
                    s = "%" + s + "%";
                    DBHelper.SetCol(ref pars, "<likestr" + i + ">", s, CLDBCommon.ESDataTypes.String);
                    Pubfunc.f_appItemToList(fldName + " like <likestr" + i + "> ESCAPE '''' ", ref sql, " and ");
                }
                if (!string.IsNullOrEmpty(sql))
                {
                    sql = MakeSql(sql, pars, dbms);
                    sql = "(" + sql + ")";
                }
            }
            return sql;
        }
        /// <summary>
        /// 获取指定数据类型的collate设置
        /// </summary>
        public static string OpenGaussCollate(string fldType)
        {
            // The type name is cut at '(' and lower-cased, so "NVARCHAR(50)" is looked up as
            // "nvarchar". On a miss TryGetValue sets res to null, so unknown types return null. A
            // null fldType throws before the lookup, the exception is caught, and the initial ""
            // is returned.
            string res = "";
            try
            {
                string lowerFldType = fldType.Split('(')[0].ToLower();
                openGaussCollateDic.TryGetValue(lowerFldType, out res);

            }
            catch
            {
            }
            return res;
        }
        /// <summary>
        /// The null-replacement function name matches the one _AddIsNull uses: COALESCE for
        /// dbmsPostgresql and dbmsMySQLNew, isNull otherwise.
        /// </summary>
        public static string IsNullFunc(CLDBCommon.DBMSTypes dbmstype)
        {
            string isNull = "";
            switch (dbmstype)
            {
                case CLDBCommon.DBMSTypes.dbmsPostgresql:
                case CLDBCommon.DBMSTypes.dbmsMySQLNew:
                    isNull = "COALESCE";
                    break;
                default:
                    isNull = "isNull";
                    break;
            }
            return isNull;
        }

        //根据前端传入的fldname特殊字段找到对应足的系统字段
        private static Dictionary<string, string> sysFldCaseMapping = new Dictionary<string, string>() {
            {
                "_rcId".ToLower(),
                "_rcId"
            },
            {
                "_wiId".ToLower(),
                "_wiId"
            },
            {
                "_lstFiller".ToLower(),
                "_lstFiller"
            },
            {
                "_lockState".ToLower(),
                "_lockState"
            },
            {
                "_lockDeleteState".ToLower(),
                "_lockDeleteState"
            },
            {
                "_noticeState".ToLower(),
                "_noticeState"
            },
            {
                "fillDate".ToLower(),
                "fillDate"
            },
            {
                "lstFillDate".ToLower(),
                "lstFillDate"
            },
            {
                "printTime".ToLower(),
                "printTime"
            },
            {
                "_First".ToLower(),
                "_First"
            },
            {
                "_dealPrt".ToLower(),
                "_dealPrt"
            },
            {
                "_readPrt".ToLower(),
                "_readPrt"
            },
            {
                "_procState".ToLower(),
                "_procState"
            },
            {
                "_dlDate".ToLower(),
                "_dlDate"
            },
            {
                "_canWatchWfProc".ToLower(),
                "_canWatchWfProc"
            },
            {
                "_tId".ToLower(),
                "_tId"
            },
            {
                "_canReturn".ToLower(),
                "_canReturn"
            },
            {
                "_saveRetData".ToLower(),
                "_saveRetData"
            },
            {
                "_todoUserCanDel".ToLower(),
                "_todoUserCanDel"
            },
            {
                "_comDate".ToLower(),
                "_comDate"
            }
        };

        /// <summary>
        /// The dictionary compares keys case-sensitively, so only input that is already lower case
        /// is mapped: "_rcid" gives "_rcId", but "_RCID" comes back unchanged. Unknown names are
        /// returned as they are.
        /// </summary>
        public static string GetSysFldNameIgnoreCase(string s)
        {
            if (!sysFldCaseMapping.ContainsKey(s)) return s;

            return sysFldCaseMapping[s];
        }

        //使用sqlcmd调用执行脚本
        public static string ExecSqlCmd(string sql)
        {
            string d = " begin";
            //记下原设置，执行后恢复
            d += "   DECLARE @adv INT, @shell INT;";
            d += "   SELECT @adv = CONVERT(INT, value_in_use) FROM sys.configurations WHERE name = 'show advanced options';";
            d += "   SELECT @shell = CONVERT(INT, value_in_use) FROM sys.configurations WHERE name = 'xp_cmdshell';";
            //允许执行
            d += "	EXEC sp_configure 'show advanced options', 1;";

            d += "	RECONFIGURE;";

            d += "	EXEC sp_configure 'xp_cmdshell', 1;";

            d += "	RECONFIGURE;";

            d += "   DECLARE @cmd NVARCHAR(4000);";

            // Double quotes in sql are doubled so that the text stays inside the double-quoted -Q
            // argument of the command line.
            d += "   SET @cmd = 'sqlcmd -Q \"" + sql.Replace("\"", "\"\"") + "\"';";

            d += "   EXEC xp_cmdshell @cmd;";

            d += "	EXEC sp_configure 'xp_cmdshell', @shell;";

            d += "	RECONFIGURE;";

            d += "	EXEC sp_configure 'show advanced options', @adv;";

            d += "	RECONFIGURE;";

            d += " end";

            return d;
        }
    }
}
