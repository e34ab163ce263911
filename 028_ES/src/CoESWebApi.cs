/*
 * Keeps a tree of Web API categories and a log of Web API requests in the database.
 * ESWebApiClassRepo maps ES_WebApiClass rows to ESWebApiClassItem objects: reads fill both current
 * and underscore-prefixed copies, and saves send both back to the table. Every add, edit or
 * reorder runs in a transaction and then calls a stored procedure that recalculates levels and
 * paths before commit. ESWebApiRequestLogRepo writes log rows with the action's display text as
 * ActionName, and counts, pages, clears or exports those rows. Its raw-SQL methods use the
 * connection supplied through Connect or JoinTrans.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Web;
using System.IO;
using CLDBCommon;

/// <summary>
/// Holds two log settings. RefreshByDB_ is empty, so values come only from the setters.
/// </summary>
public class ESWebApiLogSetting : BOItem
{
    private int __KeepTimeDays;
    private bool __SaveResponse;

    public int KeepTimeDays
    {
        get { return __KeepTimeDays; }
        set { __KeepTimeDays = value; }
    }

    public bool SaveResponse
    {
        get { return __SaveResponse; }
        set { __SaveResponse = value; }
    }

    internal override void RefreshByDB_()
    {
    }
}

/// <summary>
/// One category node. Each underscore-prefixed field keeps the value last read or saved, next to
/// the public value the caller edits.
/// </summary>
public class ESWebApiClassItem
{
    internal int _Id;

    private int __Id;
    public int Id
    {
        get { return __Id; }
        set { __Id = value; }
    }

    public string Name = "";
    internal string _Name = "";
    public int SuperId;
    internal int _SuperId;
    public string Path = "";
    public string FullName = "";
    public int OrdNum;
    public string SuperFullName = "";

    /// <summary>
    /// Marks the item as unchanged. Called only after a commit succeeds, so a failed save keeps the
    /// old originals for the next attempt.
    /// </summary>
    internal void AcceptChanges()
    {
        _Id = Id;
        _Name = Name;
        _SuperId = SuperId;
    }
}

public class ESWebApiClass : BOList<ESWebApiClassItem>
{
    /// <summary>
    /// 增加一项
    /// </summary>
    public void Add(ESWebApiClassItem x)
    {
        // Keys the entry by Id, e.g. Id 12 is stored under "K12".
        Add("K" + x.Id, x, x.Id);
    }
}

public class ESWebApiClassRepo : BOSet
{
    public ESWebApiClassRepo()
    {
        Init_();
    }

    /// <summary>
    /// Maps the class table and its view. The alternate key on SuperId plus ClassName makes a name
    /// unique among siblings; CheckUnique and BATH_Import_ depend on that rule. SuperFullName and
    /// Level are declared with a different flag from the stored columns and are only read back.
    /// ES_WebApi rows link through ClassId with the setdefault delete option.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_WebApiClass", "ES_v_WebApiClass", "", "", "", "");
        AddFldInMain("ClassId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SuperId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "ClassId", 59604, false, true, "", false, false, false);
        AddFldInMain("ClassName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FullName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("OrdNum", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Path", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SuperFullName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Level", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UpdTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        MainTable.AddAk("SuperId,ClassName", 0);
        AddSubTable("ES_WebApi", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_WebApi", "ClassId", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_WebApi", "ClassId", "ClassId", BOSet.Enum_DelAction.setdefault, BOSet.Enum_DelAction.none);
    }

    /// <summary>
    /// 从句柄读取数据
    /// </summary>
    private ESWebApiClassItem GetBO_(int r = 0)
    {
        // Reads row r and sets each underscore copy equal to its value, so a freshly loaded item
        // counts as unchanged. SuperFullName is not read here and stays empty.
        ESWebApiClassItem item = new ESWebApiClassItem();
        item.Id = MainTable.GetFldValue<int>("ClassId", r, false);
        item._Id = item.Id;
        item.SuperId = MainTable.GetFldValue<int>("SuperId", r, false);
        item._SuperId = item.SuperId;
        item.Name = MainTable.GetFldValue<string>("ClassName", r, false);
        item._Name = item.Name;
        item.FullName = MainTable.GetFldValue<string>("FullName", r, false);
        item.OrdNum = MainTable.GetFldValue<int>("OrdNum", r, false);
        item.Path = MainTable.GetFldValue<string>("Path", r, false);
        return item;
    }

    /// <summary>
    /// Always writes row 0. Id, SuperId and Name go in with their original values; FullName, OrdNum
    /// and Path go in with the current value only.
    /// </summary>
    private void SetBO_(ESWebApiClassItem item)
    {
        int row = 0;
        MainTable.SetFldValue("ClassId", item.Id, item._Id, row, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("SuperId", item.SuperId, item._SuperId, row, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("ClassName", item.Name, item._Name, row, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("FullName", item.FullName, row, false, null, Enum_FldValueState.normal, true, false, true);
        MainTable.SetFldValue("OrdNum", item.OrdNum, row, false, null, Enum_FldValueState.normal, true, false, true);
        MainTable.SetFldValue("Path", item.Path, row, false, null, Enum_FldValueState.normal, true, false, true);
    }

    /// <summary>
    /// 保存在句柄中的类别
    /// </summary>
    public bool Save(ref ESWebApiClassItem x)
    {
        bool result = false;
        // An Id of 0 means the item has never been stored, so it is inserted; any other Id updates
        // the existing row.
        if (x.Id == 0)
        {
            result = Add_(ref x);
        }
        else
        {
            result = Edit_(ref x);
        }
        return result;
    }

    private bool Add_(ref ESWebApiClassItem x)
    {
        // Takes the new Id from the system id generator before the transaction starts, so SetBO_
        // can write it into row 0.
        x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdClass, 1);
        ClearValuesAndFilter();
        SetBO_(x);
        bool inTrans = false;
        try
        {
            BeginTrans(ref inTrans);
            if (!Add(false, "", true))
            {
                return false;
            }
            // Recalculates level and path inside the same transaction, so the new row and its
            // derived columns commit together.
            BATH_ReCalculateLevelPath_(x.Id);
            LogAction(85809, GetErrMsg(85809, new string[0]) + x.Name, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            bool ok = CommitTrans(ref inTrans);
            if (ok)
            {
                // Originals are refreshed only after a successful commit. On a failed insert or an
                // exception, x keeps its previous originals.
                x.AcceptChanges();
            }
            return ok;
        }
        catch (Exception e)
        {
            SetErr(85812, new string[] { e.Message });
            return false;
        }
        finally
        {
            // Runs on every exit, including the early return when Add fails.
            EndTrans(inTrans);
        }
    }

    /// <summary>
    /// Calls the path stored procedure with the class id and "," as the separator, which is the
    /// same separator BATH_Import_ uses in FullName. Dm wraps the arguments in parentheses and
    /// MySql uses call instead of exec; every other DBMS uses the plain exec form.
    /// </summary>
    private void BATH_ReCalculateLevelPath_(int id = 0)
    {
        string sql = "exec ES_p_AdjustWebApiClassPath ?,?";
        if (m_oDba.DBMSType == DBMSTypes.Dm)
        {
            sql = "exec ES_p_AdjustWebApiClassPath (?,?)";
        }
        else if (m_oDba.DBMSType == DBMSTypes.MySql)
        {
            sql = "call ES_p_AdjustWebApiClassPath (?,?)";
        }
        cESParams ps = new cESParams();
        DBHelper.SetCol(ref ps, "id", id, ESDataTypes.esInt, false, null, false, -1);
        DBHelper.SetCol(ref ps, "splitChar", ",", ESDataTypes.esString, false, null, false, -1);
        m_oDba.ExecSql(ref sql, ps, null, false, null);
    }

    private bool Edit_(ref ESWebApiClassItem x)
    {
        // Mirrors Add_ but keeps the existing Id and updates instead of inserting. Errors use code
        // 85813 instead of 85812.
        ClearValuesAndFilter();
        SetBO_(x);
        bool inTrans = false;
        try
        {
            BeginTrans(ref inTrans);
            if (!Update(false, "", false, ""))
            {
                return false;
            }
            BATH_ReCalculateLevelPath_(x.Id);
            LogAction(85810, GetErrMsg(85810, new string[0]) + x.Name, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            bool ok = CommitTrans(ref inTrans);
            if (ok)
            {
                x.AcceptChanges();
            }
            return ok;
        }
        catch (Exception e)
        {
            SetErr(85813, new string[] { e.Message });
            return false;
        }
        finally
        {
            EndTrans(inTrans);
        }
    }

    public bool DeleteItem(int id)
    {
        // Filters on the single ClassId and deletes. On failure the caller must read the error set
        // by Delete.
        ClearValuesAndFilter();
        MainTable.SetFilter("ClassId", id, "=", null, false);
        if (!Delete(true, true, true))
        {
            return false;
        }
        return true;
    }

    public ESWebApiClass GetAll()
    {
        try
        {
            ClearValuesAndFilter();
            // Sorts by Level, then by OrdNum within a level. Column names are bracketed to suit
            // the current DBMS. A failed query returns null with the table's error copied.
            if (!MainTable.GetList(false, "", SqlHelper.AddSquareBrackets("level,OrdNum", ',', DBMSType2), false, 0, false))
            {
                SetErr(MainTable.ErrInfo);
                return null;
            }
            ESWebApiClass list = new ESWebApiClass();
            ESWebApiClassItem item = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                item = GetBO_(i);
                list.Add(item);
            }
            return list;
        }
        catch (Exception e)
        {
            SetErr(e.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    /// <summary>
    /// Has two failure paths, both returning null. A query error copies the table's error; a
    /// missing row sets error 85814.
    /// </summary>
    public ESWebApiClassItem GetOne(int id)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ClassId", id, "=", null, false);
        if (!MainTable.GetOne("", false))
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        if (MainTable.RecordNum == 0)
        {
            SetErr(85814, new string[0]);
            return null;
        }
        return GetBO_(0);
    }

    /// <summary>
    /// subIds lists the children of id in their new order. For "7,3,9", row 0 gets ClassId 7 with
    /// OrdNum 1, row 1 gets 3 with 2, and row 2 gets 9 with 3.
    /// </summary>
    public bool UpdateSubOrder(int id, string subIds)
    {
        bool inTrans = false;
        try
        {
            ClearValuesAndFilter();
            // An empty or non-numeric entry makes int.Parse throw. The catch then records the
            // message, rolls back and returns false.
            string[] ids = subIds.Split(',');
            for (int i = 0; i < ids.Length; i++)
            {
                int subId = int.Parse(ids[i]);
                MainTable.SetFldValue("ClassId", subId, subId, i, null, Enum_FldValueState.normal, true, false);
                MainTable.SetFldValue("OrdNum", i + 1, i, false, null, Enum_FldValueState.normal, true, false, true);
            }
            // Values are staged before the transaction opens; only the database write, the path
            // recalculation and the log entry run inside it.
            BeginTrans(ref inTrans);
            // Writes only OrdNum for each staged row, matched by ClassId, for all rows (-1).
            if (!MainTable.Update2DB(-1, "ClassId", "OrdNum"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            // Recalculates from the parent id, so the paths of the reordered children are rebuilt.
            BATH_ReCalculateLevelPath_(id);
            LogAction(85815, GetErrMsg(85815, new string[] { subIds }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            return CommitTrans(ref inTrans);
        }
        catch (Exception e)
        {
            SetErr("Error in ESWebApiClass.UpdateSubOrder: " + e.Message, CESEnum_ErrType.Customed, "");
            RollbackTrans(ref inTrans);
            return false;
        }
        finally
        {
            EndTrans(inTrans);
        }
    }

    public bool CheckUnique(int superId, string className)
    {
        // Builds a throwaway item with Id 0 so the alternate-key check sees only the SuperId and
        // ClassName pair in row 0.
        ESWebApiClassItem item = new ESWebApiClassItem();
        item.SuperId = superId;
        item.Name = className;
        ClearValuesAndFilter();
        SetBO_(item);
        bool unique = MainTable.CheckUnique(0, false);
        if (!unique)
        {
            SetErr(MainTable.ErrInfo);
        }
        return unique;
    }

    /// <summary>
    /// className is a comma-separated path from the root, for example "A,B,C". Each level reuses an
    /// existing class or creates it under the previous one. New FullNames grow as "A", "A,B",
    /// "A,B,C". Returns the Id of the last level, or 0 for an empty path or a failed add.
    /// </summary>
    internal int BATH_Import_(string className)
    {
        if (string.IsNullOrEmpty(className))
        {
            return 0;
        }
        string[] names = className.Split(',');
        // parent starts as a blank item with Id 0 and an empty FullName, so the first name is
        // looked up and created at SuperId 0.
        ESWebApiClassItem current = new ESWebApiClassItem();
        ESWebApiClassItem parent = new ESWebApiClassItem();
        for (int i = 0; i < names.Length; i++)
        {
            // current is reassigned on every pass, so after the loop it holds the deepest level.
            current = GetBySuperId_(names[i], parent.Id);
            if (current != null)
            {
                parent = current;
            }
            else
            {
                current = new ESWebApiClassItem();
                current.Name = names[i];
                current.SuperId = parent.Id;
                if (!string.IsNullOrEmpty(parent.FullName))
                {
                    current.FullName = parent.FullName + "," + current.Name;
                }
                else
                {
                    current.FullName = current.Name;
                }
                // Each level commits in its own Add_ transaction. If a later level fails, the
                // earlier levels stay created and the method returns 0.
                if (!Add_(ref current))
                {
                    return 0;
                }
                parent = current;
            }
        }
        return current.Id;
    }

    private ESWebApiClassItem GetBySuperId_(string name, int superId)
    {
        // The result of GetOne is ignored; an empty result or a failed query both show up as
        // RecordNum 0 and return null.
        ClearValuesAndFilter();
        MainTable.SetFilter("ClassName", name, "=", null, false);
        MainTable.SetFilter("SuperId", superId, "=", null, false);
        MainTable.GetOne("", false);
        if (MainTable.RecordNum == 0)
        {
            return null;
        }
        return GetBO_(0);
    }
}

/// <summary>
/// A date left at its 1900-01-01 default counts as unset in ESWebApiRequestLogRepo.GetAll, and an
/// empty likeStr means no text search.
/// </summary>
public class CESType_FilterWebApiRequestLog
{
    public DateTime startDate = new DateTime(1900, 1, 1);
    public DateTime endDate = new DateTime(1900, 1, 1);
    public string likeStr = "";
}
public class ESWebApiRequestLog
{
    private string __Hint;
    public string Hint
    {
        get { return __Hint; }
        set { __Hint = value; }
    }
    private int __ErrCode;
    public int ErrCode
    {
        get { return __ErrCode; }
        set { __ErrCode = value; }
    }
    private string __ErrMsg;
    public string ErrMsg
    {
        get { return __ErrMsg; }
        set { __ErrMsg = value; }
    }
    private string __ActionName;
    public string ActionName
    {
        get { return __ActionName; }
        set { __ActionName = value; }
    }
    private DateTime __RequestTime;
    public DateTime RequestTime
    {
        get { return __RequestTime; }
        set { __RequestTime = value; }
    }
    private string __AppKey;
    public string AppKey
    {
        get { return __AppKey; }
        set { __AppKey = value; }
    }
    private string __FromIp;
    public string FromIp
    {
        get { return __FromIp; }
        set { __FromIp = value; }
    }
}

public class ESWebApiRequestLogRepo : BOSet
{
    /// <summary>
    /// Maps each action to localized text, and that text is what the ActionName column stores.
    /// GetLogCnt matches on the same text. An action missing from this map throws
    /// KeyNotFoundException from the indexer in AddLog and GetLogCnt.
    /// </summary>
    private Dictionary<CESEnum_WebApiAction, string> __ActionNames = new Dictionary<CESEnum_WebApiAction, string>()
    {
        { CESEnum_WebApiAction.getToken, ResourceExternal.LoadResString("R85833", "获取access_token") },
        { CESEnum_WebApiAction.getReportData, ResourceExternal.LoadResString("R85834", "获取模板数据") },
        { CESEnum_WebApiAction.newCase, ResourceExternal.LoadResString("R85836", "批量新建表单") },
        { CESEnum_WebApiAction.deleteCase, ResourceExternal.LoadResString("R85837", "批量删除表单") },
        { CESEnum_WebApiAction.updateCase, ResourceExternal.LoadResString("R85838", "批量修改表单") },
        { CESEnum_WebApiAction.newCaseByXl, ResourceExternal.LoadResString("R85839", "新建表单") },
        { CESEnum_WebApiAction.getToDoList, ResourceExternal.LoadResString("R85840", "查询待办列表") },
        { CESEnum_WebApiAction.getToDoListByLoginName, ResourceExternal.LoadResString("R85841", "按登录名查询待办事项列表") },
        { CESEnum_WebApiAction.getCanNewCaseTmpListByLoginName, ResourceExternal.LoadResString("R85842", "查询某用户可新建表单的模板名称列表") },
        { CESEnum_WebApiAction.addUser, ResourceExternal.LoadResString("R85843", "添加用户") },
        { CESEnum_WebApiAction.updateUser, ResourceExternal.LoadResString("R85844", "更新用户") },
        { CESEnum_WebApiAction.deleteUser, ResourceExternal.LoadResString("R85845", "删除用户") },
        { CESEnum_WebApiAction.disableUser, ResourceExternal.LoadResString("R85846", "停用用户") },
        { CESEnum_WebApiAction.enableUser, ResourceExternal.LoadResString("R85847", "启用用户") },
        { CESEnum_WebApiAction.getQryData, ResourceExternal.LoadResString("R85848", "获取自定义查询数据") },
        { CESEnum_WebApiAction.accountVerify, ResourceExternal.LoadResString("R85849", "用户验证") }
    };

    public ESWebApiRequestLogRepo()
    {
        Init_();
    }

    protected override void Init_()
    {
        // Hint is the flagged field and the alternate key. ClearLog filters on it, and SaveLog
        // writes it as a column.
        SetMainTable("ES_WebApiRequestLog", "", "", "", "RequestTime", "");
        AddFldInMain("Hint", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ErrCode", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_WebApiRequestLog_ErrCode), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ErrMsg", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_LoginLog_ErrMsg), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ActionName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_WebApiRequestLog_ActionName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("RequestTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_WebApiRequestLog_RequestTime), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("AppKey", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FromIp", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_WebApiRequestLog_FromIp), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        MainTable.AddAk("Hint", 0);
    }

    /// <summary>
    /// Public pass-throughs of the base connection methods. They let a caller attach this
    /// repository to a connection or an existing transaction, which the raw-SQL methods then use
    /// through dba.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
    }

    public void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
    }

    public void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
    }

    /// <param name="action">只能指定一种类型</param>
    public int GetLogCnt(string appKey, CESEnum_WebApiAction action, DateTime startTime, DateTime endTime)
    {
        // Counts only successful requests (ErrCode 0) for one app key and one action. The time
        // range is inclusive at both ends because of between.
        string sql = "select count(1) from ES_WebApiRequestLog where AppKey = ? and ErrCode = 0 and ActionName = ? and RequestTime between ? and ?";
        cESParams ps = new cESParams();
        DBHelper.SetCol(ref ps, "AppKey", appKey, ESDataTypes.esString, false, null, false, -1);
        DBHelper.SetCol(ref ps, "ActionName", __ActionNames[action], ESDataTypes.esString, false, null, false, -1);
        DBHelper.SetCol(ref ps, "StartTime", startTime, ESDataTypes.esDateTime, false, null, false, -1);
        DBHelper.SetCol(ref ps, "EndTime", endTime, ESDataTypes.esDateTime, false, null, false, -1);
        IESRecordset rs = dba.ExecQuery(sql, ps, null);
        // Reads the count from the first column of the first row.
        return rs.get_fieldsInt(0, 0);
    }

    public IESRecordset GetAll(CESType_FilterWebApiRequestLog filter, ref int rowCount, int pageSize = 0, int pageNo = 0, string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, bool useDisp = true)
    {
        IESRecordset rs = new IESRecordset();
        string fields = "RequestTime,ActionName,ErrCode,ErrMsg,Hint,AppKey,FromIp";
        fields = MainTable.FldNames(EnumFldPrefix.none, true, false, false, false, fields, useDisp, false, false, false, false, true);
        DateTime minDate = new DateTime(1900, 1, 1);
        DateTimeFormatInfo fmt = new DateTimeFormatInfo();
        // In the custom format, ':' is replaced by the time separator, so it is set explicitly to
        // ":".
        fmt.TimeSeparator = ":";
        string table = "ES_WebApiRequestLog";
        string where = "";
        // When the start is set and the end is not before it, the end is moved to the last moment
        // of its day. Adding one day and subtracting 1 ms turns midnight into 23:59:59.999, and
        // the format prints 23:59:59. If the end is before the start, only the lower bound is
        // applied. If only the end is set, rows before the next midnight match. If neither is set,
        // no date filter is added.
        if (filter.startDate > minDate)
        {
            if (filter.endDate >= filter.startDate)
            {
                Pubfunc.f_appItemToList("RequestTime between '" + filter.startDate.ToString("yyyy-MM-dd HH:mm:ss", fmt) + "' and '" + filter.endDate.AddDays(1d).AddMilliseconds(-1d).ToString("yyyy-MM-dd HH:mm:ss", fmt) + "'", ref where, " and ", true);
            }
            else
            {
                Pubfunc.f_appItemToList("RequestTime >= '" + filter.startDate.ToString("yyyy-MM-dd HH:mm:ss", fmt) + "'", ref where, " and ", true);
            }
        }
        else if (filter.endDate > minDate)
        {
            Pubfunc.f_appItemToList("RequestTime < '" + filter.endDate.AddDays(1d).ToString("yyyy-MM-dd HH:mm:ss", fmt) + "'", ref where, " and ", true);
        }
        if (!string.IsNullOrEmpty(filter.likeStr))
        {
            // Single quotes are doubled for the SQL literal. Braces are doubled because
            // string.Format runs on the result, so "a{b" becomes "a{{b" and comes back as "a{b".
            string likeStr = filter.likeStr.Replace("'", "''").Replace("{", "{{").Replace("}", "}}");
            string likeWhere = "";
            // Each searched column adds one condition, and the six are joined with or. The {0}
            // placeholder before each literal is filled in afterwards.
            Pubfunc.f_appItemToList("ActionName like {0}'%" + likeStr + "%' ESCAPE '''' ", ref likeWhere, " or ", true);
            Pubfunc.f_appItemToList("ErrCode like {0}'%" + likeStr + "%' ESCAPE '''' ", ref likeWhere, " or ", true);
            Pubfunc.f_appItemToList("ErrMsg like {0}'%" + likeStr + "%' ESCAPE '''' ", ref likeWhere, " or ", true);
            Pubfunc.f_appItemToList("Hint like {0}'%" + likeStr + "%' ESCAPE '''' ", ref likeWhere, " or ", true);
            Pubfunc.f_appItemToList("AppKey like {0}'%" + likeStr + "%' ESCAPE '''' ", ref likeWhere, " or ", true);
            Pubfunc.f_appItemToList("FromIp like {0}'%" + likeStr + "%' ESCAPE '''' ", ref likeWhere, " or ", true);
            // SQL Server gets the N prefix for Unicode literals; other DBMS types get nothing.
            likeWhere = string.Format(likeWhere, dba.DBMSType != DBMSTypes.SqlServer ? "" : "N");
            // The date part and the text part are each parenthesized before being joined with and,
            // so the or-joined text conditions cannot loosen the date range.
            if (!string.IsNullOrEmpty(where))
            {
                where = "(" + where + ")";
                where = where + " and (" + likeWhere + ")";
            }
            else
            {
                where = "(" + likeWhere + ")";
            }
        }
        // The default order is newest first, by the display name, or by the alias when useDisp is
        // false. It matches the column names built into fields above.
        string orderBy = SqlHelper.AddSquareBrackets(MainTable.Flds["RequestTime".ToLower()].FldNameDisp, m_oDba.DBMSType) + " desc";
        if (!useDisp)
        {
            orderBy = SqlHelper.AddSquareBrackets(MainTable.Flds["RequestTime".ToLower()].FldAlias, m_oDba.DBMSType) + " desc";
        }
        // With display names on, sortName may be a column caption. It is translated to the field
        // name when it is not already a field key.
        if (useDisp && !string.IsNullOrEmpty(sortName) && !MainTable.Flds.ContainsKey(sortName.ToLower()))
        {
            foreach (BOFld fld in MainTable.Flds.Values)
            {
                if (fld.FldNameDisp == sortName)
                {
                    sortName = fld.FldName;
                    break;
                }
            }
        }
        // An unknown sortName leaves the default order in place. A known one sorts ascending
        // unless descending is requested explicitly.
        if (!string.IsNullOrEmpty(sortName) && MainTable.Flds.ContainsKey(sortName.ToLower()))
        {
            orderBy = SqlHelper.AddSquareBrackets(MainTable.Flds[sortName.ToLower()].FldNameDisp, m_oDba.DBMSType);
            if (!useDisp)
            {
                orderBy = SqlHelper.AddSquareBrackets(MainTable.Flds[sortName.ToLower()].FldAlias, m_oDba.DBMSType);
            }
            if (sortType == CESEnum_OrdType.eOrderByDesc)
            {
                orderBy += " desc";
            }
        }
        int pageCount = 0;
        // Page size, page number and row count are passed through to the paging helper, which
        // updates pageNo and rowCount by reference. A null result records the connection's error.
        rs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref pageCount, ref rowCount, fields, table, where, orderBy, null, st.dbMajorVersion, false, false);
        if (rs == null)
        {
            SetErr(m_oDba.errDescription, CESEnum_ErrType.Customed, "");
        }
        return rs;
    }

    public bool AddLog(string hint, int errCode, string errMsg, CESEnum_WebApiAction action, DateTime requestTime, string appKey, string fromIp)
    {
        ClearErr();
        try
        {
            string sql = "insert into ES_WebApiRequestLog(Hint,ErrCode,ErrMsg,ActionName,RequestTime,AppKey,FromIp) values (?,?,?,?,?,?,?)";
            cESParams ps = new cESParams();
            DBHelper.SetCol(ref ps, "Hint", hint, ESDataTypes.esString, false, null, false, -1);
            DBHelper.SetCol(ref ps, "ErrCode", errCode, ESDataTypes.esInt, false, null, false, -1);
            // Truncates to the 500 characters declared for ErrMsg in Init_. A null errMsg throws
            // here and ends in the catch, which returns false.
            DBHelper.SetCol(ref ps, "ErrMsg", errMsg.Length > 500 ? errMsg.Substring(0, 500) : errMsg, ESDataTypes.esString, false, null, false, -1);
            DBHelper.SetCol(ref ps, "ActionName", __ActionNames[action], ESDataTypes.esString, false, null, false, -1);
            DBHelper.SetCol(ref ps, "RequestTime", requestTime, ESDataTypes.esDateTime, false, null, false, -1);
            DBHelper.SetCol(ref ps, "AppKey", appKey, ESDataTypes.esString, false, null, false, -1);
            DBHelper.SetCol(ref ps, "FromIp", fromIp, ESDataTypes.esString, false, null, false, -1);
            dba.ExecSql(ref sql, ps, null, false, null);
            // Commits the transaction on the attached connection directly, so a caller that joined
            // its own transaction gets it committed here.
            bool ok = dba.CommitTrans();
            if (!ok)
            {
                SetErr(dba.errDescription, CESEnum_ErrType.Customed, "");
            }
            return ok;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }

    public bool ClearLog()
    {
        ClearValuesAndFilter();
        // Deletes only rows whose Hint is not an empty string. A user-operation entry is logged
        // only when the delete succeeds.
        MainTable.SetFilter("Hint", "", "<>", null, false);
        bool ok = Delete(true, true, true);
        if (ok)
        {
            DBHelper.LogAction(st, ResourceExternal.LoadResString("R85835", "清除WebApi请求日志"), ResourceExternal.LoadResString("R85835", "清除WebApi请求日志"), "", "", "", CESEnum_LogType.UserOperation);
        }
        return ok;
    }

    public bool SaveLog(string vBakFile)
    {
        ClearValuesAndFilter();
        IESRecordset rs = null;
        try
        {
            rs = MainTable.GetRs(false, "", "", 0, false, false, false);
            if (rs == null)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // An empty log returns true without creating or touching vBakFile.
            if (rs.eof)
            {
                return true;
            }
            // Overwrites any existing file (append false) and writes UTF-8 text. Columns are
            // separated by tabs, in the same order as the header.
            StreamWriter writer = new StreamWriter(vBakFile, false, Encoding.UTF8);
            StringBuilder header = new StringBuilder();
            header.Append(GetDisplayName(Enum_DispName.ES_WebApiRequestLog_RequestTime) + "\t");
            header.Append(GetDisplayName(Enum_DispName.ES_WebApiRequestLog_ActionName) + "\t");
            header.Append(GetDisplayName(Enum_DispName.ES_WebApiRequestLog_ErrCode) + "\t");
            header.Append(GetDisplayName(Enum_DispName.ES_LoginLog_ErrMsg) + "\t");
            header.Append("Hint\t");
            header.Append("AppKey\t");
            header.Append(GetDisplayName(Enum_DispName.ES_WebApiRequestLog_FromIp) + "\t");
            // The header line ends with a trailing tab; data lines do not.
            writer.WriteLine(header.ToString());
            string line = "";
            while (!rs.eof)
            {
                object requestTime = rs.get_fields("RequestTime", System.Reflection.Missing.Value);
                // A null RequestTime becomes an empty cell, not a literal "null".
                line = requestTime == null ? "" : requestTime.ToString();
                line += "\t";
                line += rs.get_fieldsText("ActionName", "");
                line += "\t";
                line += rs.get_fieldsInt("ErrCode", 0).ToString();
                line += "\t";
                line += rs.get_fieldsText("ErrMsg", "");
                line += "\t";
                line += rs.get_fieldsText("Hint", "");
                line += "\t";
                line += rs.get_fieldsText("AppKey", "");
                line += "\t";
                line += rs.get_fieldsText("FromIp", "");
                writer.WriteLine(line);
                rs.MoveNext();
            }
            writer.Close();
            return true;
        }
        catch (Exception e)
        {
            SetErr(53702, new string[] { e.Message });
            return false;
        }
        finally
        {
            // Disposes the recordset on every exit path. A using block accepts a null rs, so this
            // also covers a failed GetRs.
            using (rs)
            {
            }
        }
    }
}
