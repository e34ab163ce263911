/*
 * Builds a multi-table, optionally paged query on top of the BOSet main table. SetTableName and
 * AddJoinTable build the from clause and record each table name, and AddField registers columns on
 * MainTable, joining unseen tables on ExcelServerRcId. GetList then builds the select and where
 * parts from MainTable's fields and filters, runs either one unpaged query or a single page, and
 * loads the rows back into MainTable. The select part is cached after the first query, so tables
 * and fields should be set before then. ClearFilterAndOrder drops only the cached where part, the
 * parameters and the order list.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
/// <summary>
/// 增加多表查询的基类
///     此对象适用于单个类保存一个完整词条，并且保存时一个词条对应可能的多张表的情况
/// 0708 增
/// </summary>
public class DBQry : BOSet
{
    #region members
    /// <summary>
    /// Names of every table already in the from clause, used to reject a second join of the same
    /// table and to check that a join target exists.
    /// </summary>
    List<string> m_SubTables = new List<string>();
    /// <summary>
    /// 查询的字段
    /// </summary>
    string m_SelectPart = "";
    /// <summary>
    /// where子句
    /// </summary>
    string m_WherePart = "";
    /// <summary>
    /// Parameters filled by GetWherePartByFilter together with m_WherePart; the two are always
    /// passed together when the query runs.
    /// </summary>
    cESParams m_wheres = new cESParams();
    /// <summary>
    /// 包含所有 join 表定义的 from
    /// </summary>
    string m_FromPart = "";
    /// <summary>
    /// Rows per page, used only when a page number above 0 is requested.
    /// </summary>
    int _pageSize=15;
    public int PageSize
    {
        get { return _pageSize; }
        set { _pageSize = value; }
    }
    int _pageCount;
    public int PageCount
    {
        get { return _pageCount; }
    }
    int _pageNo;
    public int PageNo
    {
        get { return _pageNo; }
    }
    int _totalRecordCount;
    public int TotalRecordCount
    {
        get { return _totalRecordCount; }
    }
    /// <summary>
    /// Comma-separated order list built by SetOrderFld; SetOrderFld("A") then SetOrderFld("B",
    /// true) gives "A,B desc".
    /// </summary>
    string _orderFld = "";
    #endregion
    #region 设置查询
    public string FromPart
    {
        get { return m_FromPart; }
    }
    /// <summary>
    /// 为以 table 为主体的数据设置主表
    /// </summary>
    /// <param name="tableName">表名</param>
    /// <param name="viewName">视图名</param>
    /// <param name="tableAlias">表别名</param>
    public void SetTableName(string tableName, string viewName = "", string tableAlias = "")
    {
        // Calling this again resets m_FromPart to the bare table name, but names recorded earlier
        // stay in m_SubTables.
        MainTable.SetTableName(tableName, viewName, tableAlias);
        m_SubTables.Add(tableName);
        m_FromPart = tableName;
    }
    /// <summary>
    /// 为以前的主表设置关联表
    /// </summary>
    /// <param name="t1">t1表名</param>
    /// <param name="f1">t1字段名</param>
    /// <param name="t2">t2表名</param>
    /// <param name="f2">t2字段名</param>
    /// <param name="rela">关系</param>
    public void AddJoinTable(string t1, string f1,
        string t2 = "", string f2 = "", string rela = "inner")
    {
        // t1 must not be in the query yet; a repeat join throws ESProgException.
        if (m_SubTables.Contains(t1))
        {
            throw new ESProgException(
                String.Format("Table {0} has been added before.", t1));
        }
        if (t2 != "")
        {
            if (!(m_SubTables.Contains(t2)))
            {
                throw new ESProgException(
                    String.Format("Table {0} has not been added before.", t2));
            }
        }
        else
        {
            // With no table yet, t1 becomes the main table instead of a join; otherwise an empty
            // t2 means joining to the main table.
            if (m_SubTables.Count == 0)
            {
                SetTableName(t1, "", "");
                return;
            }
            t2 = MainTable.TableName;
        }
        // An empty f2 joins on the same column name on both sides.
        if (f2 == "")
        {
            f2 = f1;
        }
        if (!m_SubTables.Contains(t1))
        {
            m_SubTables.Add(t1);
        }
        // Example: with main table A, AddJoinTable("B", "Id") makes m_FromPart "A inner join B on
        // B.Id=A.Id".
        m_FromPart += " " + rela
            + String.Format(" join {0} on {1}.{2}={3}.{4}", t1, t1, f1,
                t2, f2);
    }
    public void AddField(string fldName, string fldAlias = "", ESDataTypes dataType = ESDataTypes.ESVarchar,
        string fldExpr = "",
        string tableName = "")
    {
        if (tableName != "")
        {
            // A table that is not in the query yet is joined to the main table on ExcelServerRcId
            // before the field is registered.
            if (!m_SubTables.Contains(tableName))
            {
                AddJoinTable(tableName, "ExcelServerRcId");
            }
        }
        MainTable.AddField(fldName, dataType, "", fldAlias,
            0, false, CESEnum_SysId.none, false, fldExpr, "", 0, false, true,
            "", 0, "", "", false, false, true, true);
    }

    public void SetOrderFld(string fldName, bool desc = false)
    {
        if (_orderFld != "")
            _orderFld += ",";
        _orderFld += fldName;

        if (desc)
            _orderFld += " desc";
    }
    /// <summary>
    /// 清除当前的过滤条件等
    /// </summary>
    public void ClearFilterAndOrder()
    {
        // Clearing m_WherePart makes the next GetRs rebuild it from the now-empty field filters;
        // the cached select part and the paging counters are kept.
        foreach (BOFld f in MainTable.Flds.Values)
        {
            f.ClearFilter();
        }
        m_WherePart = "";
        m_wheres.Clear();
        _orderFld = "";
    }
    /// <summary>
    /// Same paging rules as the private GetRs, but the caller supplies every SQL part and parameter
    /// and can ask for distinct rows.
    /// </summary>
    protected IESRecordset GetRs(string select, string from, string where, cESParams oWheres, string orderBy,
        int pageNo, bool hasDistinct = false)
    {
        try
        {
            IESRecordset rs;
            /////更改后:至少返回1页
            if (pageNo == 0)
            {
                // pageNo 0 loads the whole result as one page: PageCount becomes 1 if any row came
                // back, 0 if none, and PageNo is set to 1.
                string sql = SqlHelper.MakeSql(select, from, where, orderBy, false, false);
                rs = m_oDba.ExecQuery(sql, oWheres);
                _totalRecordCount = rs.rowCount;
                if (_totalRecordCount == 0)
                    _pageCount = 0;
                else
                    _pageCount = 1;
                _pageNo = 1;
            }
            else
            {
                // GetOnePage takes the page number by ref and may change it; the value it leaves
                // becomes PageNo, and it also fills the page and row totals.
                rs = SqlHelper.GetOnePage(m_oDba, _pageSize,
                    ref pageNo, ref _pageCount, ref _totalRecordCount,
                    select, from,
                    where, orderBy, oWheres, st.dbMajorVersion, hasDistinct, false);
                _pageNo = pageNo;
            }
            return rs;
        }
        catch (Exception e)
        {
            // Failures are recorded with SetErr and give null, so callers must test the result.
            SetErr(e);
            return null;
        }
    }
    protected void ReSetPageNo()
    {
        _pageCount = 0;
        _pageNo = 0;
        _totalRecordCount = 0;
    }
    #endregion
    #region 查询
    /// <summary>
    /// 获取列表
    /// 0607 增
    /// </summary>
    /// <param name="pageNo">页数</param>
    /// <param name="topN">最多返回的记录数</param>
    /// <returns>获取的记录集，失败时为 null</returns>
    IESRecordset GetRs(int pageNo, int topN = 0)
    {
        if (m_SelectPart == "")
        {
            // Built once from MainTable's fields and reused by later calls until something clears
            // it.
            m_SelectPart = MainTable.FldNames(EnumFldPrefix.none, false, false, false, false, "",false,false, false, false, false, true);
        }
        if (m_WherePart == "")
        {
            // Rebuilt only when empty; GetWherePartByFilter fills m_wheres by ref to match the
            // placeholders in the where text.
            m_WherePart = MainTable.GetWherePartByFilter(ref m_wheres);
        }
        try
        {
            IESRecordset rs;
            /////更改后:至少返回1页
            if (pageNo == 0)
            {
                // topN reaches the SQL only in the unpaged path.
                string sql = SqlHelper.MakeSql(m_SelectPart, m_FromPart, m_WherePart, _orderFld, false, false, topN, 0, m_oDba.DBMSType);
                rs = m_oDba.ExecQuery(sql, m_wheres);
                _totalRecordCount = rs.rowCount;
                if (_totalRecordCount == 0)
                    _pageCount = 0;
                else
                    _pageCount = 1;
                _pageNo = 1;
            }
            else
            {
                rs = SqlHelper.GetOnePage(m_oDba, _pageSize,
                    ref pageNo, ref _pageCount, ref _totalRecordCount,
                    m_SelectPart, m_FromPart,
                    m_WherePart, _orderFld, m_wheres, st.dbMajorVersion);
                _pageNo = pageNo;
            }
            return rs;
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }
    /// <summary>
    /// pageNo 0 loads every row, and append keeps the rows already in MainTable. The query is
    /// always built with topN 0, so topN only limits what GetListFromRs loads.
    /// </summary>
    public bool GetList(int pageNo = 0, bool append = false, int topN = 0)
    {
        ClearErr();
        try
        {
            IESRecordset rs = GetRs(pageNo, 0);
            if (rs == null)
                return false;
            MainTable.GetListFromRs(rs, append, topN);
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }
    public bool GetFirstPage()
    {
        return GetList(1);
    }
    /// <summary>
    /// 获取更多页列表
    /// 0607 增
    /// </summary>
    /// <returns>获取是否成功</returns>
    public bool GetOneMorePage()
    {
        // Example: after GetFirstPage, _pageNo is 1, so this requests page 2 and appends it to the
        // rows already loaded.
        return GetList(this._pageNo + 1, true);
    }
    public bool GetPage(int pageNo)
    {
        return GetList(pageNo, false);
    }
    #endregion

    #region BOSet abstrats
    protected override void Init_()
    {
        throw new NotImplementedException();
    }

    protected override void GetBO_()
    {
        throw new NotImplementedException();
    }

    protected override void SetBO_()
    {
        throw new NotImplementedException();
    }
    /// <summary>
    /// The members below forward directly to MainTable; the row index i defaults to the first
    /// record.
    /// </summary>
    public T GetFldValue<T>(string fldName, int i = 0, bool oldValue = false)
    {
        return MainTable.GetFldValue<T>(fldName, i, oldValue);
    }
    public void SetFilterIn(string fldName, string values, bool notIn = false, char splitChar = ',')
    {
        MainTable.SetFilterIn(fldName, values, notIn, splitChar);
    }
    public void SetFilter(string fldName, object v, string op = "=", object v1 = null)
    {
        MainTable.SetFilter(fldName, v, op, v1);
    }
    public string SourceFilePath
    {
        get { return MainTable.SourceFilePath; }
        set { MainTable.SourceFilePath = value; }
    }
    public int RecordNum
    {
        get { return MainTable.RecordNum; }
    }
    public string GetFldSource(string fldName, int i = 0)
    {
        return MainTable.GetFldSource(fldName, i);
    }
    public string GetFldText(string fldName, int i = 0)
    {
        return MainTable.GetFldText(fldName, i);
    }
    protected bool _GetListFromRs(IESRecordset rs, bool append = false, int topN = 0, bool useFldAlias = false)
    {
        return MainTable.GetListFromRs(rs, append, topN, useFldAlias);
    }
    protected string FldNames(EnumFldPrefix fldPrefix = EnumFldPrefix.none)
    {
        return MainTable.FldNames(fldPrefix, false, false, false, false, "",false,false, false, false, false, true);
    }
    #endregion
}
