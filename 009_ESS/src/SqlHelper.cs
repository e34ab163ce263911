/*
 * Builds SQL text by string concatenation, in three groups. The first group assembles
 * Select/From/Where/Order By text, splices extra conditions into a statement, and reverses sort
 * directions. GetOnePage ties these together: it counts rows through a wrapped COUNT(*) query,
 * picks a paging strategy from the page number, order clause and DBMS version, and runs one or
 * more statements through IDBAccessor. getPageData first splits a complete statement with
 * _SplitSqlParts and then calls GetOnePage. The second group substitutes cESParams values into the
 * text as literals. The third, DataFilterItemSql with its date and cast helpers, turns a filter
 * item into a predicate and appends @P-numbered parameters to the caller's cESParams, continuing
 * the numbering from its current count.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.DirectoryServices;
using CLDBCommon;

public static class SqlHelper
{
    /// <summary>
    /// Matches one or more spaces, then AND, then any spaces, ignoring case. For example, it
    /// matches inside "5 and 9". DataFilterItemSql uses it to decide whether a filter value holds
    /// several conditions.
    /// </summary>
    static System.Text.RegularExpressions.Regex _regexMatch_v1 = new System.Text.RegularExpressions.Regex(@" +AND *", System.Text.RegularExpressions.RegexOptions.IgnoreCase);  //匹配 Version1 条件中的 AND

    /// <summary>
    /// Lookup table read by SysFldName. An enum value with no entry here gives an empty name.
    /// </summary>
    public static Dictionary<CESEnum_SysFld, string> sysFldName = new Dictionary<CESEnum_SysFld, string>() 
        {
        {CESEnum_SysFld.sysRcId, "SysRCID"},
        {CESEnum_SysFld.sysWiId, "SysWIID"},
        {CESEnum_SysFld.sysRn, "SysRN"},
        {CESEnum_SysFld.sysCn, "SysCN"},
        {CESEnum_SysFld.sysRc1, "SysRC1"},
        {CESEnum_SysFld.sysChanged, "SysChanged"},
        {CESEnum_SysFld.sysRtId, "SysRTID"}
     };

    /// <summary>
    /// 返回创建sql需要的select语句部分
    /// </summary>
    /// <param name="selectPart">Select部分的语句</param>
    /// <param name="fromPart">From 部分的语句</param>
    /// <param name="wherePart">Where 部分的语句</param>
    /// <param name="orderPart">OrderBy 部分的语句</param>
    /// <param name="reverseOrder">是否需要反向排序</param>
    /// <param name="hasDistinct">包含Distinct关键词</param>
    /// <param name="topNum">只读取top部分数据</param>
    /// <param name="dbms">数据库类型</param>
    /// <returns></returns> 
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string MakeSql(string selectPart, string fromPart, string wherePart = "", string orderPart = "", bool reverseOrder = false, bool hasDistinct = false, int topNum = 0, CLDBCommon.DBMSTypes dbms = DBMSTypes.SqlServer)
    {
        // Clauses are appended in a fixed order: Select, optional Distinct, optional Top, the
        // select list, From, optional Where, and optional Order By.
        StringBuilder sb = new StringBuilder();
        sb.Append("Select ");

        if (hasDistinct)
        {
            sb.Append("Distinct ");
        }

        // TOP is written only for SQL Server, and "Top n" carries no trailing space; the space
        // appended next separates it from the list. For example, topNum 10 and selectPart "a,b"
        // give "Select Top 10 a,b From ...".
        if (topNum > 0 && dbms == DBMSTypes.SqlServer)
        {
            sb.Append("Top " + topNum.ToString());
        }

        sb.Append(" ");
        sb.Append(selectPart);

        sb.Append(" From ");
        sb.Append(fromPart);

        // Only the empty string suppresses the Where clause here, whereas orderPart below also
        // treats null as absent.
        if (wherePart != "")
        {
            sb.Append(" Where ");
            sb.Append(wherePart);
        }

        if (orderPart != null && orderPart != "")
        {
            sb.Append(" Order By ");

            // With reverseOrder set, every item's direction is flipped by ReverseOrderStr before
            // it is written.
            if (reverseOrder)
            {
                sb.Append(ReverseOrderStr(orderPart));
            }
            else
            {
                sb.Append(orderPart);
            }
        }

        // For Oracle, the row limit is written as " Where RowNum<=n" after every other clause,
        // including any Where or Order By already appended.
        if (topNum > 0 && dbms == DBMSTypes.Oracle)
        {
            sb.Append(" Where RowNum<=" + topNum.ToString());
        }

        return sb.ToString();
    }

    /// <summary>
    /// Adds condSql to an existing statement by replacing the first keyword found from a fixed
    /// list, and falls back to appending a new Where clause. The keywords are checked in this
    /// order: the last ORDER BY, the first GROUP BY, then the last " HAVING ".
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string GetSql_AddCond(string sql, string condSql)
    {
        // A null or empty condition returns the statement unchanged.
        if (string.IsNullOrEmpty(condSql))
        {
            return sql;
        }

        string newSql = sql;
        // The search is case-insensitive because it runs on an upper-cased copy. The positions
        // found index the original string, which is valid because upper-casing keeps the string's
        // length for ordinary text. A match at position 0 is ignored (_pos > 0).
        int _pos = newSql.ToUpper().LastIndexOf("ORDER BY");

        if (_pos > 0)
        {
            // The matched keyword is removed, " AND (cond) " is put in its place, and the text
            // after the keyword is kept.
            newSql = newSql.Substring(0, _pos) + " AND (" + condSql + ") " + newSql.Substring(_pos + "ORDER BY".Length);
        }
        else
        {
            _pos = newSql.ToUpper().IndexOf("GROUP BY");

            if (_pos > 0)
            {
                newSql = newSql.Substring(0, _pos) + " AND (" + condSql + ") " + newSql.Substring(_pos + "GROUP BY".Length);
            }
            else
            {
                _pos = newSql.ToUpper().LastIndexOf(" HAVING ");

                if (_pos > 0)
                {
                    newSql = newSql.Substring(0, _pos) + " AND (" + condSql + ") " + newSql.Substring(_pos + " HAVING ".Length);
                }
                else
                {
                    // Used only when none of the three keywords occurs after position 0. For
                    // example, "Select * From t" with "a=1" becomes "Select * From t Where a=1".
                    newSql = newSql + " Where " + condSql;
                }
            }
        }

        return newSql;
    }

    /// <summary>
    /// 反向排序，如原句相添加Desc可以反向排序，否则直接加Desc
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static string ReverseOrderStr(string orderPart)
    {
        StringBuilder sb = new StringBuilder();
        // Each comma-separated item is handled on its own, and the items are rejoined with commas
        // in their original order.
        string[] orgOrderParts = orderPart.Split(',');

        for (int i = 0; i < orgOrderParts.Length; i++)
        {
            if (i > 0)
            {
                sb.Append(",");
            }

            // The pattern is a space or '[', then any run of spaces or ']', then Desc, ignoring
            // case. For "Name Desc" the run " Desc" is removed, leaving "Name", which sorts
            // ascending.
            if (System.Text.RegularExpressions.Regex.Match(orgOrderParts[i], @"[ \[][ \]]*Desc", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Success)
            {
                sb.Append(System.Text.RegularExpressions.Regex.Replace(orgOrderParts[i], @"[ \[][ \]]*Desc", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase));
            }
            else if (System.Text.RegularExpressions.Regex.Match(orgOrderParts[i], @"[ \[][ \]]*Asc", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Success)
            {
                // An explicit Asc is replaced by " Desc", so "Name Asc" becomes "Name Desc".
                sb.Append(System.Text.RegularExpressions.Regex.Replace(orgOrderParts[i], @"[ \[][ \]]*Asc", " Desc", System.Text.RegularExpressions.RegexOptions.IgnoreCase));
            }
            else
            {
                // An item with no direction is ascending by default, so " Desc" is appended.
                sb.Append(orgOrderParts[i]);
                sb.Append(" Desc");
            }
        }

        // All square brackets are stripped from the result. For example, "[Name], Age Desc"
        // becomes "[Name] Desc, Age" and then "Name Desc, Age".
        return sb.ToString().Replace("[", "").Replace("]", "");
    }

    /// <summary>
    /// 取得分页数据
    /// </summary>
    /// <param name="dba">ESIDBAccess</param>
    /// <param name="pageSize">每页的记录数</param>
    /// <param name="pageNo">欲取得的当前页</param>
    /// <param name="pageCount">总页数</param>
    /// <param name="totalRecordCount">总记录数</param>
    /// <param name="selectPart">Select部分的语句</param>
    /// <param name="fromPart">From 部分的语句</param>
    /// <param name="wherePart">Where 部分的语句</param>
    /// <param name="orderPart">OrderBy 部分的语句</param>
    /// <param name="pars">参数</param>
    /// <param name="hasDistinct">包含Distinct关键词</param>
    /// <param name="dbVer">数据库版本</param>
    /// <returns></returns>  
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] 
    public static IESRecordset GetOnePage(IDBAccessor dba, int pageSize, ref int pageNo, ref int pageCount, ref int totalRecordCount, string selectPart, string fromPart, string wherePart, string orderPart, cESParams pars, bool hasDistinct = false, int dbVer = 0)
    {
        IESRecordset mRC;
        string sql = "";

        // pageSize 0 runs one unpaged query with ordering. Only totalRecordCount is set (0 for a
        // null recordset); pageNo and pageCount are left as passed.
        if (pageSize == 0)  // 不分页
        {
            sql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, orderPart, hasDistinct: hasDistinct);
            mRC = dba.CommitQuery(sql, pars, null, false, null, false, false);
            totalRecordCount = mRC == null ? 0 : mRC.rowCount;
            return mRC;
        }

        // The count query is built without the order clause and wrapped as derived table Tmp, so a
        // Distinct select list is counted by distinct rows.
        string sctSql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, hasDistinct: hasDistinct);
        sctSql = string.Format("SELECT COUNT(*) FROM ({0}) Tmp", sctSql);
        int _totalRecordCount = 0;

        mRC = dba.CommitQuery(sctSql, pars, null, false, false, true, false);

        // An empty count result is treated as 0; otherwise the count is read from row 0, column 0.
        if (mRC.rowCount == 0)
        {
            _totalRecordCount = 0;
        }
        else
        {
            _totalRecordCount = mRC.get_fieldsInt(0, 0);
        }

        totalRecordCount = _totalRecordCount;

        List<string> lSql = new List<string>();

        StringBuilder _sb = new StringBuilder();

        // When every record fits on one page, a single unpaged query runs and pageNo is forced to
        // 1. pageCount becomes 0 for an empty result and 1 otherwise.
        if (_totalRecordCount <= pageSize)
        {
            sql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, orderPart, hasDistinct: hasDistinct);
            lSql.Add(sql);
            pageNo = 1;
            pageCount = _totalRecordCount == 0 ? 0 : 1;
        }
        else
        {
            // For example, 95 records with pageSize 10 give Ceiling(9.5) = 10 pages.
            int _pageCount = (int)Math.Ceiling((decimal)_totalRecordCount / (decimal)pageSize);

            int _topNum = 0;

            pageCount = _pageCount;

            // MakeSql is called without dbms here, so its SQL Server default applies and Top is
            // always emitted on every paging path below.
            if (pageNo == 1) //第一页
            {
                _topNum = pageSize;
                sql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, orderPart, hasDistinct: hasDistinct, topNum: _topNum);
                lSql.Add(sql);
            }
            else if (pageNo >= _pageCount && orderPart != "") //最后一页且有orderBy句
            {
                // A pageNo past the end is clamped, and the clamped value reaches the caller
                // through the ref parameter.
                if (pageNo > _pageCount)
                {
                    pageNo = _pageCount;
                }

                // Rows on the last page: with 95 records and pageSize 10, 95 - 9*10 = 5. The inner
                // query takes the top 5 in reversed order, and the outer select re-sorts them by
                // the original orderPart.
                _topNum = _totalRecordCount - ((_pageCount - 1) * pageSize);
                sql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, orderPart, reverseOrder: true, hasDistinct: hasDistinct, topNum: _topNum);
                _sb.Remove(0, _sb.Length);

                _sb.Append("Select * From (");
                _sb.Append(sql);
                _sb.Append(") t Order By ");
                _sb.Append(orderPart);
                lSql.Add(_sb.ToString());
            }
            else if (dba.DBMSType == DBMSTypes.SqlServer && dbVer >= 611)
            {
                // SQLServer 2005以上
                // 可以移除总数统计查询, 但其它DBMS不支持该用法
                sql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, null, hasDistinct: hasDistinct);

                // Used for SQL Server with dbVer 611 or more when the page is neither the first
                // nor the last ordered page. The inner query carries no ordering, and paging is
                // applied around it.
                _sb.Remove(0, _sb.Length);

                // Below 706, a ROW_NUMBER over orderPart is computed and filtered with an
                // inclusive Between. For page 3 with pageSize 10, the bounds are Between 20 And
                // 30.
                if (dbVer < 706)
                {
                    _sb.Append("Select * From (Select ROW_NUMBER() Over(Order by " + orderPart + ") As RowNum, ResultSqlCTE.* From (");
                    _sb.Append(sql);
                    _sb.Append(") ResultSqlCTE ) ResultSql Where RowNum Between " + ((pageNo - 1) * pageSize).ToString() + " And " + (pageSize * pageNo).ToString());
                }
                else
                {
                    // 2012更简略的方式
                    _sb.Append(sql + " ORDER BY " + orderPart);
                    // From 706 on, OFFSET/FETCH is used. Page 3 with pageSize 10 skips 20 rows and
                    // returns the next 10. The ORDER BY here takes orderPart as given.
                    _sb.Append(" OFFSET " + ((pageNo - 1) * pageSize).ToString() + " ROWS " + " FETCH NEXT " + pageSize + " ROWS ONLY ");
                }

                lSql.Add(_sb.ToString());
            }
            else
            {
                // The remaining case produces two statements: a Select over a Top query aliased t,
                // then a Select from t filtered on RowNum and ordered by RowNum. Both are run
                // below in sequence.
                bool invert = false;

                if (orderPart != "")
                {
                    // Reversal is chosen only when there is an order clause and the page is in the
                    // second half. For example, with 10 pages, pages 5 and later are read in
                    // reversed order.
                    invert = pageNo >= (int)Math.Ceiling((decimal)_pageCount / 2);
                }

                int _topNum2 = 0;

                if (invert)
                {
                    // Counts the rows from the start of this page to the end. With 95 records,
                    // page 6 and pageSize 10, this is 95 - 50 = 45, so the reversed Top is 45.
                    _topNum2 = _totalRecordCount - (((pageNo - 1) * pageSize));
                    sql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, orderPart, reverseOrder: true, hasDistinct: hasDistinct, topNum: _topNum2);
                    _sb.Remove(0, _sb.Length);

                    _sb.Append("Select * From (");
                    _sb.Append(sql);
                    _sb.Append(") t");
                    lSql.Add(_sb.ToString());

                    // With _topNum2 = 45 and pageSize 10, the filter is "RowNum < 35".
                    sql = SqlHelper.MakeSql(" * ", " t ", "RowNum < " + ((_topNum2 - pageSize).ToString()), "RowNum", reverseOrder: false, hasDistinct: false, topNum: 0);
                    lSql.Add(sql);
                }
                else
                {
                    // Forward reading takes the top pageNo*pageSize rows; for page 3 with pageSize
                    // 10 that is 30.
                    _topNum2 = (pageNo) * pageSize;
                    sql = SqlHelper.MakeSql(selectPart, fromPart, wherePart, orderPart, hasDistinct: hasDistinct, topNum: _topNum2);
                    _sb.Remove(0, _sb.Length);

                    _sb.Append("Select * From (");
                    _sb.Append(sql);
                    _sb.Append(") t");
                    lSql.Add(_sb.ToString());

                    // For page 3 with pageSize 10, the filter is "RowNum < 20".
                    sql = SqlHelper.MakeSql(" * ", " t ", "RowNum < " + (((pageNo - 1) * pageSize).ToString()), "RowNum", reverseOrder: false, hasDistinct: false, topNum: 0);
                    lSql.Add(sql);
                }
            }
        }

        // A single statement goes straight to CommitQuery. Several statements are each passed
        // through AddOrderSquareBracket and dba.MakeSql first. All but the last run through
        // ExecSql, and only the last one's recordset is returned, so they must run in this order
        // on the same accessor.
        if (lSql.Count == 1)
        {
            mRC = dba.CommitQuery(lSql[0], pars, null, false, null, false, true);
        }
        else
        {
            for (int i = 0; i < lSql.Count; i++)
            {
                sql = lSql[i];
                sql = AddOrderSquareBracket(sql, pars);

                dba.MakeSql(ref sql, pars);

                if (i == lSql.Count - 1) //最后一句
                {
                    mRC = dba.CommitQuery(sql, pars, null, false, null, false, true);
                }
                else
                {
                    dba.ExecSql(ref sql, pars, null, false, null);
                }
            }
        }

        return mRC;
    }

    /// <summary>
    /// 为Order By中未加上中括号的字段名加上中括号
    /// </summary>
    /// <param name="sql"></param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static string AddOrderSquareBracket(string sql, cESParams pars)
    {
        // Text with no '?' is returned unchanged.
        int _pos = sql.IndexOf('?');

        if (_pos < 0)
        {
            return sql;
        }

        int parsIndex = 0;

        StringBuilder _sb = new StringBuilder();
        string _col = "";

        // Each '?' is replaced, left to right, by the trimmed name of the parameter at the same
        // index, wrapped in [] unless it already starts with '['. For example, "a = ?" with first
        // name "P1" becomes "a = [P1]". pars must hold at least as many names as there are '?'
        // marks, and each name must be non-empty for Substring(0, 1).
        while (_pos >= 0)
        {
            _sb.Append(sql.Substring(0, _pos));

            // current par name
            _col = (pars.get_name(parsIndex)).Trim();

            //确保名字用[]括起来
            if (_col.Substring(0, 1) != "[")
            {
                _col = "[" + _col + "]";
            }

            _sb.Append(_col);

            // The copied prefix and its '?' are dropped, so the next IndexOf searches only the
            // remaining text.
            sql = sql.Substring(_pos + 1);
            _pos = sql.IndexOf('?');

            parsIndex++;
        }

        _sb.Append(sql);

        return _sb.ToString();
    }
    /// <summary>
    /// 构造最终需要的SQL语句（将 cESParams 中的参数构造到SQL中）
    /// </summary>
    /// <param name="sql"></param>
    /// <param name="paras"></param>
    /// <param name="dbms">为非0表示Oracle，增加特例处理</param>
    /// <returns>sql</returns> 
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string MakeSql(string sql, cESParams paras, int dbms = 0, string dsName = "")
    {
        // The int is cast directly to CESEnum_DBMSType, so it must use that enum's numeric values.
        return MakeSql(sql, paras, (CESEnum_DBMSType)dbms, dsName);
    }

    /// <summary>
    /// 将 cESParams 中的参数构造到SQL中
    /// </summary>
    /// <param name="sql"></param>
    /// <param name="paras"></param>
    /// <param name="dbms">为非0表示Oracle，增加特例处理</param>
    /// <returns>num</returns> 
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string MakeSql(string sql, cESParams paras, CESEnum_DBMSType dbms = CESEnum_DBMSType.esDsSqlServer, string dsName = "")
    {
        // Only SQL Server with no parameters returns early. Oracle continues even with zero
        // parameters, because the block wrapping at the end still applies.
        if (paras.count == 0 && dbms == CESEnum_DBMSType.esDsSqlServer)
        {
            return sql;
        }

        string res = sql;
        string k = "";
        string _v = "";
        string _sql = "";

        // Every occurrence of each parameter name anywhere in the text is replaced by its literal,
        // in index order, with no check for whole tokens.
        for (int i = 0; i < paras.count; i++)
        {
            k = paras.get_name(i);
            _v = paras.get_ValText(0, i);

            // Items flagged as plain text are inserted raw, with no quoting or escaping.
            if (paras.itemPlainText(i)) //含有效的纯文本
            {
                _sql = paras.get_ValText(0, i);
            }
            else
            {
                switch ((ESDataTypes)paras.itemDataType(i))
                {
                    case ESDataTypes.esdtNumber:
                        // Numbers are formatted with ToString, which uses the current culture for
                        // the Double case.
                        _sql = paras.get_ValInt(0, i).ToString();

                        break;
                    case ESDataTypes.esdtDouble:
                        _sql = paras.get_ValDouble(0, i).ToString();

                        break;
                    case ESDataTypes.esdtDateTime:
                        DateTime _dt = paras.get_ValDate(0, i);
                        _sql = "NULL";

                        // A date at or before 1900-01-01 at midnight, such as DateTime.MinValue,
                        // stays NULL.
                        if (_dt <= new DateTime(1900, 1, 1) && _dt.Hour <= 0 && _dt.Minute <= 0 && _dt.Second <= 0)
                        {
                            break;
                        }

                        if (dbms == CESEnum_DBMSType.esDsSqlServer)
                        {
                            // The SQL Server literal keeps six fractional-second digits.
                            _sql = string.Format("Cast('{0}' As DateTime)", _dt.ToString("yyyy-MM-dd HH:mm:ss.ffffff"));
                        }

                        // The Oracle literal keeps whole seconds only. A DBMS that is neither SQL
                        // Server nor Oracle leaves the value NULL.
                        if (DBHelper.IsOracle(dbms))
                        {
                            _sql = string.Format("to_date('{0}', 'yyyy-mm-dd hh24:mi:ss')", _dt.ToString("yyyy-MM-dd HH:mm:ss"));
                        }

                        break;
                    default:
                        // A null or empty value becomes NULL. Otherwise single quotes are doubled
                        // and the value is quoted, with an N prefix on SQL Server; for example,
                        // O'Brien becomes N'O''Brien'.
                        _sql = "NULL";

                        if (!string.IsNullOrEmpty(_v))
                        {
                            _sql = ((dbms == CESEnum_DBMSType.esDsSqlServer) ? "N" : "") + "'" + _SqlStr(_v) + "'";
                        }

                        break;
                }
            }

            res = res.Replace(k, _sql);
        }

        // For Oracle, quotes in the whole statement are doubled, and the statement is embedded as
        // a string literal inside an anonymous Begin/End block that calls
        // dsName.OpenRecordResultSet.
        if (DBHelper.IsOracle(dbms))
        {
            res = _SqlStr(res);
            res = string.Format("Begin {0}.OpenRecordResultSet(r_set, qsl_ == null ? '{1}' : qsl_); End;", dsName, res);
        }

        return res;
    }

    /// <summary>
    /// 特殊字符处理
    /// </summary>
    /// <param name="str"></param>
    /// <returns>v1</returns> 
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    internal static string _SqlStr(string str)
    {
        // Doubles every single quote, so "it's" becomes "it''s". A null argument throws, because
        // Replace is called on it.
        string v1 = str.Replace("'", "''");
        return v1;
    }

    /// <summary>
    /// 取得分页数据
    /// </summary>
    /// <param name="dba">ESDbAccessor</param>
    /// <param name="sql">sql</param>
    /// <param name="pageSize">每页的记录数</param>
    /// <param name="pageNo">当前页</param>
    /// <param name="rowCount">总记录数</param>
    /// <param name="dbVersion">数据库版本</param>
    /// <returns>mrc</returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static IESRecordset getPageData(IDBAccessor dba, string sql, int pageSize, int pageNo, ref int rowCount, int dbVersion = 0)
    {
        IESRecordset mrc = null;
        cESParams paras = new cESParams();

        // pageSize 0 runs the statement as-is, with an empty parameter set.
        if (pageSize == 0)
        {
            mrc = dba.CommitQuery(sql, paras, null, false, null, false, true);
            rowCount = mrc.rowCount;
        }
        else
        {
            string orderBy = "";
            string selPart = "";
            string fromPart = "";
            string wherePart = "";
            int pageCount = 0;
            bool hasDistinct = false;

            // pageNo is passed by value into this method, so GetOnePage's clamping is not seen by
            // the caller, and pageCount is discarded.
            _SplitSqlParts(sql, ref selPart, ref fromPart, ref wherePart, ref orderBy, ref hasDistinct);

            mrc = GetOnePage(dba, pageSize, ref pageNo, ref pageCount, ref rowCount, selPart, fromPart, wherePart, orderBy, paras, hasDistinct, dbVersion);
        }

        return mrc;
    }

    /// <summary>
    /// Splits a statement into select, from, where and order parts by cutting keywords off from the
    /// end. The ref outputs are assigned only when their keyword is found, apart from selPart and
    /// hasDistinct. For example, "SELECT a, b FROM t WHERE x=1 ORDER BY a" gives selPart "a, b",
    /// fromPart "t", wherePart "x=1 " and orderPart " a".
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static void _SplitSqlParts(string rcSetSql, ref string selPart, ref string fromPart, ref string wherePart, ref string orderPart, ref bool hasDistinct)
    {
        string mySql = rcSetSql;
        // Uses the first ORDER BY, ignoring case. The text after it, including its leading space,
        // becomes the order part.
        int _pos = mySql.IndexOf("ORDER BY", StringComparison.OrdinalIgnoreCase);

        if (_pos >= 0)
        {
            orderPart = mySql.Substring(_pos + "ORDER BY".Length);
            mySql = mySql.Substring(0, _pos);
        }

        // WHERE and FROM are searched with surrounding spaces, so a keyword at the very start or
        // the very end of the text is not matched.
        _pos = mySql.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase);

        if (_pos >= 0)
        {
            wherePart = mySql.Substring(_pos + " WHERE ".Length);
            mySql = mySql.Substring(0, _pos);
        }

        _pos = mySql.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase);

        if (_pos >= 0)
        {
            fromPart = mySql.Substring(_pos + " FROM ".Length);
            mySql = mySql.Substring(0, _pos);
        }

        // If "SELECT DISTINCT " occurs anywhere, that many characters are skipped from the start.
        // Otherwise "SELECT ".Length characters are skipped, which assumes the text begins with
        // that keyword.
        _pos = mySql.IndexOf("SELECT DISTINCT ", StringComparison.OrdinalIgnoreCase);

        if (_pos >= 0)
        {
            hasDistinct = true;
            selPart = mySql.Substring("SELECT DISTINCT ".Length);
        }
        else
        {
            hasDistinct = false;
            selPart = mySql.Substring("SELECT ".Length);
        }
    }

    /// <summary>
    /// 需要时自动加字段名的中括号: []
    /// </summary>
    /// <param name="list"></param>
    /// <param name="splitChar"></param>
    /// <param name="dbms"></param>
    /// <returns></returns>  
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string AddSquareBrackets(string list, char splitChar, CESEnum_DBMSType dbms = CESEnum_DBMSType.esDsSqlServer)
    {
        // Null or empty input gives an empty string.
        if (string.IsNullOrEmpty(list))
        {
            return "";
        }

        string res = "";
        // Items are split on splitChar, bracketed one by one without trimming, and rejoined with a
        // comma separator. For example, "a;b" with ';' yields the items "[a]" and "[b]".
        string[] refs = list.Split(splitChar);

        foreach (string r in refs)
        {
            Pubfunc.f_appItemToList(AddSquareBrackets(r, dbms), ref res, ",", false);
        }

        return res;
    }

    /// <summary>
    /// 需要时自动加字段名的中括号: []
    /// </summary>
    /// <param name="word"></param>
    /// <param name="dbms"></param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string AddSquareBrackets(string word, CESEnum_DBMSType dbms = CESEnum_DBMSType.esDsSqlServer)
    {
        // Null or empty input gives an empty string.
        if (string.IsNullOrEmpty(word))
        {
            return "";
        }

        // Only SQL Server gets brackets; other DBMS types get the word back unchanged.
        if (dbms != CESEnum_DBMSType.esDsSqlServer)
        {
            return word;
        }

        string res = word;

        // Only the first character is checked, so "Name" becomes "[Name]" and "[Name]" is left as
        // is.
        if (!word.StartsWith("["))
        {
            res = "[" + word + "]";
        }

        return res;
    }

    /// <summary>
    /// 产生的语句不带条件中的 AND, 语句尾部带连接符
    /// </summary>
    /// <param name="dfci">数据过滤条件项</param>
    /// <param name="pars">返回参数</param>
    /// <param name="acJoiner">连接符</param>
    /// <param name="now">现在的时间</param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    internal static string DataFilterItemSql(CESType_DataFilterCondItem dfci, ref cESParams pars, string acJoiner, DateTime now)
    {
        string r = "";  //返回语句
        string fld = "";

        // The field is always bracketed SQL Server style. For example, table "Orders" and field
        // "Id" give "[Orders].[Id]".
        if (!string.IsNullOrEmpty(dfci.TName))
        {
            fld = AddSquareBrackets(dfci.TName, CESEnum_DBMSType.esDsSqlServer) + ".";
        }

        fld += AddSquareBrackets(dfci.FName, CESEnum_DBMSType.esDsSqlServer);

        // Relative date filters (a non-zero DateValueType) are built entirely by _sqlDateValType,
        // which fills r and adds the parameters.
        if (dfci.BaseType == CESEnum_BaseType.esBaseTypeDate && dfci.DateValueType != 0)
        {
            _sqlDateValType(fld, dfci.op, dfci.DateValueType, ref pars, ref r, now);
            return r;
        }

        CESEnum_BaseType _basType = dfci.BaseType;
        string vs = dfci.v;
        string vs1 = dfci.v1;
        string exOp = dfci.op;

        // dfci.v 输入了有效的日期格式，需要处理
        if (dfci.BaseType == CESEnum_BaseType.esBaseTypeDate && dfci.DateValueType == 0 && dfci.op != "in")
        {
            DateTime _dt;
            // The text is parsed with dashes removed. If it does not parse, v1 is used instead, or
            // an empty value when v1 is empty.
            if (!DateTime.TryParse(vs.Replace("-", ""), out _dt)) //非有效日期格式
            {
                vs = (!string.IsNullOrEmpty(vs1)) ? vs1 : "";
            }
        }

        // New keys continue from the current parameter count. If pars already holds 3 items, the
        // next key is @P4.
        int paraCount = pars.count;
        string pkey = ""; //Par Key
        string pkey2 = "";

        switch (exOp)
        {
            case "in":
                {
                    // The field is cast according to its base type by _wrapStrForSql before being
                    // compared.
                    fld = _wrapStrForSql(_basType, fld);

                    // Two keys are reserved. With count 0, this gives "( f = @P1 OR f = @P2 )",
                    // where v is bound to @P1 and v1 to @P2.
                    paraCount += 2;
                    pkey = "@P" + paraCount.ToString();
                    pkey2 = "@P" + (paraCount - 1).ToString();

                    r = string.Format(" ({0} = {1} OR {0} = {2}) ", fld, pkey2, pkey);

                    DBHelper.SetCol(ref pars, pkey2, vs, DBHelper.BaseType2DataType(_basType));
                    DBHelper.SetCol(ref pars, pkey, vs1, DBHelper.BaseType2DataType(_basType));

                    break;
                }
            case "IN":
                {
                    // Uppercase IN adds no parameters. Strings get charindex tests of the field,
                    // with a literal '?', and other types get a comma-wrapped field expression.
                    if (_basType == CESEnum_BaseType.esBaseTypeString)
                    {
                        r = string.Format(" (charindex('(' + {0} + ')', {1}) > 0 OR charindex('(' + ?+ ')', {0}) > 0) ", fld, fld);
                    }
                    else
                    {
                        r = string.Format(" ',' + {0} + ',' ", fld);
                    }

                    break;
                }
            case "-IN":
                {
                    // -IN has the same structure as IN but with negated tests joined by AND, and
                    // it also adds no parameters.
                    if (_basType == CESEnum_BaseType.esBaseTypeString)
                    {
                        r = String.Format(" (charindex('(' + {0} + ')', {1}) <= 0 AND charindex('(' + ? + ')', {0}) <= 0) ", fld, fld);
                    }
                    else
                    {
                        r = String.Format(" ',' + {0} + ',' ", fld);
                    }

                    break;
                }
            default:
                {
                    // Every remaining operator is written as "field op key", with one parameter
                    // per part of the value.
                    fld = _wrapStrForSql(_basType, fld);
                    paraCount++;
                    pkey = "@P" + paraCount.ToString();
                    // 操作符

                    if (vs == "")
                    {
                        // An empty value binds a single parameter. For the isnull operator, the
                        // empty value is first turned into "''" by _wrapStrForSql.
                        if (exOp == "isnull")
                        {
                            vs = _wrapStrForSql(vs);
                        }

                        r = string.Format("{0} {1} {2}", fld, exOp, pkey);

                        DBHelper.SetCol(ref pars, pkey, vs, DBHelper.ConvertExpType2DataType(_basType), false, exOp);
                    }
                    else if (vs.StartsWith("(") && vs.EndsWith(")"))   // 在被包围中
                    {
                        // A value wrapped in parentheses is used whole, without the parentheses
                        // and without splitting. For example, "(a b)" binds "a b".
                        vs = vs.Substring(1, vs.Length - 2);

                        // The % operator gets its value quoted by _wrapStrForSql.
                        if (exOp == "%") // 带 SQL 通配符
                        {
                            vs = _wrapStrForSql(vs);
                        }

                        r = string.Format("{0} {1} {2}", fld, exOp, pkey);

                        DBHelper.SetCol(ref pars, pkey, vs, DBHelper.ConvertExpType2DataType(_basType), false, exOp);
                    }
                    else
                    {
                        // The value is split on "AND " if either check finds it, and on single
                        // spaces otherwise.
                        System.Text.RegularExpressions.Match _m = _regexMatch_v1.Match(vs);

                        string[] _vItems;

                        if (vs.IndexOf("AND ") >= 0 || _m.Success)
                        {
                            _vItems = vs.Split(new string[] { "AND " }, StringSplitOptions.None);
                        }
                        else
                        {
                            _vItems = vs.Split(' ');
                        }

                        string rr = "";

                        // Several parts are grouped in parentheses and joined by acJoiner. For
                        // example, "5 AND 9" with op ">" and count 0 gives "(f > @P1" + acJoiner +
                        // "f > @P2)", binding "5 " and "9".
                        if (_vItems.Length > 1)
                        {
                            r += "(";
                        }

                        for (int j = 0; j < _vItems.Length; j++)
                        {
                            rr = _vItems[j];

                            if (exOp == "%") // 带 SQL 通配符
                            {
                                rr = _wrapStrForSql(rr);
                            }

                            // paraCount was already incremented above, so part j uses count + 1 +
                            // j. This keeps keys unique and matches the order of the SetCol calls.
                            pkey = "@P" + (paraCount + j).ToString();

                            if (j > 0)
                            {
                                r += acJoiner;
                            }

                            r += string.Format("{0} {1} {2}", fld, exOp, pkey);

                            DBHelper.SetCol(ref pars, pkey, rr, DBHelper.ConvertExpType2DataType(_basType), false, exOp);
                        }

                        if (_vItems.Length > 1)
                        {
                            r += ")";
                        }
                    }

                    break;
                }
        }

        return r;
    }

    /// <summary>
    /// 日期类型的处理
    /// </summary>
    /// <param name="fld"></param>
    /// <param name="op"></param>
    /// <param name="dateType"></param>
    /// <param name="pars"></param>
    /// <param name="r"></param>
    /// <param name="now"></param>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static void _sqlDateValType(string fld, string op, CesEnum_FilterDateType dateType, ref cESParams pars, ref string r, DateTime now)
    {
        // Each case sets a window [dtFrom, dtTo) around now. Today, Yesterday, Week and Tomorrow
        // keep now's time of day, while Month, Quarter and Year start at midnight on day 1.
        DateTime dtFrom = now;
        DateTime dtTo = dtFrom;
        DateTime _now = dtFrom;

        switch (dateType)
        {
            case CesEnum_FilterDateType.CesToday:
                dtFrom = _now;
                dtTo = dtFrom.AddDays(1);
                break;
            case CesEnum_FilterDateType.CesYesterday:
                dtTo = _now;
                dtFrom = dtTo.AddDays(-1);
                break;
            case CesEnum_FilterDateType.CesWeek:
                // DayOfWeek counts from Sunday = 0. On a Wednesday (3) the window starts 2 days
                // back, on the Monday, but on a Sunday it starts on the following day.
                dtFrom = _now.AddDays(1 - (int)_now.DayOfWeek);
                dtTo = dtFrom.AddDays(7);
                break;
            case CesEnum_FilterDateType.CesMonth:
                dtFrom = new DateTime(_now.Year, _now.Month, 1);
                dtTo = dtFrom.AddMonths(1);
                break;
            case CesEnum_FilterDateType.CesQuarter: // 季度
                // For example, August (month 8) gives _q = 2, so the window runs from July 1 for 3
                // months.
                int _q = (_now.Month - 1) / 3;
                dtFrom = new DateTime(_now.Year, _q * 3 + 1, 1);
                dtTo = dtFrom.AddMonths(3);
                break;
            case CesEnum_FilterDateType.CesYear:
                dtFrom = new DateTime(_now.Year, 1, 1);
                dtTo = new DateTime(_now.Year + 1, 1, 1);
                break;
            case CesEnum_FilterDateType.CesTomorrow:
                dtFrom = _now.AddDays(1);
                dtTo = dtFrom.AddDays(1);
                break;
            default:
                break;
        }

        // Keys continue from the parameter count, as in DataFilterItemSql. An unrecognised op
        // leaves r as the caller passed it and adds no parameters.
        int paraCount = pars.count;
        string lFldName = "";
        string rFldName = "";

        switch (op)
        {
            // Compares against the window start with >=.
            case "equalOrLaterToday":
                paraCount++;
                lFldName = "@P" + paraCount.ToString();
                r = string.Format("{0} >= {1}", fld, lFldName);
                DBHelper.SetCol(ref pars, lFldName, dtFrom, ESDataTypes.esdtDateTime, false, ">=");
                break;
            // Compares against the window end with <.
            case "earlierToday":
                paraCount++;
                rFldName = "@P" + paraCount.ToString();
                r = string.Format("{0} < {1}", fld, rFldName);
                DBHelper.SetCol(ref pars, rFldName, dtTo, ESDataTypes.esdtDateTime, false, "<");
                break;
            // Compares against the window start with <.
            case "equalLaterThanAllSelYesterday":
                paraCount++;
                rFldName = "@P" + paraCount.ToString();
                r = string.Format("{0} < {1}", fld, rFldName);
                DBHelper.SetCol(ref pars, rFldName, dtFrom, ESDataTypes.esdtDateTime, false, "<");
                break;
            // Matches values outside the window: before dtFrom, or at or after dtTo. Two keys are
            // used, with count 0 giving @P1 and @P2.
            case "earlierThanOrEqualToAllSelYesterday":
                paraCount += 2;
                lFldName = "@P" + (paraCount - 1).ToString();
                rFldName = "@P" + (paraCount).ToString();
                r = String.Format("({0} < {1} OR {2} >= {3})", fld, lFldName, fld, rFldName);
                DBHelper.SetCol(ref pars, lFldName, dtFrom, ESDataTypes.esdtDateTime, false, "<");
                DBHelper.SetCol(ref pars, rFldName, dtTo, ESDataTypes.esdtDateTime, false, ">=");
                break;
            // Compares against the window start with <=.
            case "earlierThanOrEqualToAllSelTomorrow":
                paraCount++;
                rFldName = "@P" + paraCount.ToString();
                r = string.Format("{0} <= {1}", fld, rFldName);
                DBHelper.SetCol(ref pars, rFldName, dtFrom, ESDataTypes.esdtDateTime, false, "<=");
                break;
            // Matches values inside the window [dtFrom, dtTo).
            case "earlierThanOrEqualToAllSelWeek":
                paraCount += 2;
                lFldName = "@P" + (paraCount - 1).ToString();
                rFldName = "@P" + (paraCount).ToString();
                r = String.Format("{0} >= {1} AND {0} < {2}", fld, lFldName, rFldName);
                DBHelper.SetCol(ref pars, lFldName, dtFrom, ESDataTypes.esdtDateTime, false, ">=");
                DBHelper.SetCol(ref pars, rFldName, dtTo, ESDataTypes.esdtDateTime, false, "<");
                break;
            default:
                break;
        }
    }

    /// <summary>
    /// 为字符串类型加上外包字符: 'str1'
    /// </summary>
    /// <param name="str"></param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static string _wrapStrForSql(string str)
    {
        string s = str;

        // Quotes the text only when it neither starts nor ends with a quote. "abc" becomes
        // "'abc'", while "'abc" is left unchanged. Null input throws.
        if (!str.StartsWith("'") && !str.EndsWith("'"))
        {
            s = "'" + str + "'"; //Ansi
        }

        return s;
    }

    /// <summary>
    /// 按类型为字段加上类型转换
    /// </summary>
    /// <param name="basType"></param>
    /// <param name="str"></param>
    /// <param name="wrapStr">是否应用此操作</param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static string _wrapStrForSql(CESEnum_BaseType basType, string str, bool wrapStr = true)
    {
        if (!wrapStr)
        {
            return str;
        }

        bool mayBeStr = false;

        // Text longer than 5 characters ending in "type') ", trailing space included and case
        // ignored, is not cast to NVarChar below.
        if (str.Length > 5)
        {
            mayBeStr = str.EndsWith("type') ", StringComparison.OrdinalIgnoreCase);
        }

        string s = str;

        switch (basType)
        {
            case CESEnum_BaseType.esBaseTypeNum:
                // For example, "[T].[Amt]" becomes "Cast([T].[Amt] As Decimal)". Base types other
                // than number, string and ntext are returned unchanged.
                s = string.Format("Cast({0} As Decimal)", str);
                break;
            case CESEnum_BaseType.esBaseTypeString:
            case CESEnum_BaseType.esBaseTypeNText:
                if (!mayBeStr)
                {
                    s = string.Format("Cast({0} As NVarChar)", str);
                }

                break;
            default:
                break;
        }
        return s;
    }

    /// <summary>
    /// DBMS 内部函数的替代
    /// </summary>
    /// <param name="funcName"></param>
    /// <param name="dbms"></param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string dbFuncSpec(CESEnum_dbFunc funcName, CESEnum_DBMSType dbms = CESEnum_DBMSType.esDsSqlServer)
    {
        // Any combination of function and DBMS not handled below gives an empty string.
        string s = "";

        switch (funcName)
        {
            case CESEnum_dbFunc.dbfSysDateTime:
                switch (dbms)
                {
                    case CESEnum_DBMSType.esDsSqlServer:
                        s = "Getdate()";
                        break;
                    case CESEnum_DBMSType.esDsOracle:
                        s = "Sysdate";
                        break;
                    default:
                        break;
                }

                break;
            case CESEnum_dbFunc.dbfSysDate:
                switch (dbms)
                {
                    case CESEnum_DBMSType.esDsSqlServer:
                        // On SQL Server, DateDiff(dd, 0, GetDate()) yields an integer count of
                        // days rather than a datetime value.
                        s = "DateDiff(dd, 0, GetDate())";
                        break;
                    case CESEnum_DBMSType.esDsOracle:
                        // On Oracle, the time part is dropped by formatting sysdate as yyyy-mm-dd
                        // and parsing it back.
                        s = "to_date(to_char(sysdate, 'yyyy-mm-dd'), 'yyyy-mm-dd')";

                        break;
                    default:
                        break;
                }

                break;
            default:
                break;
        }

        return s;
    }

    /// <summary>
    /// Casts by numeric value, so DBMSTypes and CESEnum_DBMSType must share numbering.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string dbFuncSpec(CESEnum_dbFunc funcName, CLDBCommon.DBMSTypes dbms = CLDBCommon.DBMSTypes.SqlServer)
    {
        return dbFuncSpec(funcName, (CESEnum_DBMSType)dbms);
    }

    /// <summary>
    /// The int is cast straight to CESEnum_DBMSType, so 0 stands for whatever that enum numbers 0.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string dbFuncSpec(CESEnum_dbFunc funcName, int dbms = 0)
    {
        return dbFuncSpec(funcName, (CESEnum_DBMSType)dbms);
    }

    /// <summary>
    /// 系统字段名
    /// </summary>
    /// <param name="fldName"></param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string SysFldName(CESEnum_SysFld fldName)
    {
        string name = "";

        // TryGetValue sets name to null on a miss, so it is reset to make unknown fields return an
        // empty string.
        if (!sysFldName.TryGetValue(fldName, out name))
        {
            name = "";
        }

        return name;
    }
}
