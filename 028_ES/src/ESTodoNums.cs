using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Web.Security;

public class ESTodoNum
{
    /// <summary>
    /// Every property below reads through this record, which the only constructor replaces with the
    /// caller's instance.
    /// </summary>
    TodoNum_ tnum_ = new TodoNum_();
    public ESTodoNum(TodoNum_ t)
    {
        tnum_ = t;
    }
    public int UserId
    {
        get { return tnum_.UserId; }
    }
    public string RtId
    {
        get { return tnum_.RtId; }
    }
    public string RtName
    {
        get { return tnum_.RtName; }
    }
    public int TaskId
    {
        get { return tnum_.TaskId; }
    }
    public string TaskName
    {
        get { return tnum_.TaskName; }
    }
    public int Num
    {
        get { return tnum_.Num; }
    }
    public string IconProp
    {
        get { return tnum_.IconProp; }
    }
    public int ReadCount
    {
        get { return tnum_.ReadCount; }
    }
}

public class ESTodoNums :
  Dictionary<int, ESTodoNum>
{
    public CESError err
    {
        get { return sn_.ErrInfo; }
    }
    TodoNumRepository sn_ = new TodoNumRepository();
    WxWorkItemsRepository _wiRep = new WxWorkItemsRepository();
    CESTypeConnState _cnnT;
    /// <summary>
    /// Keeps the field-initialized repositories, which have no connection state.
    /// </summary>
    public ESTodoNums()
    { }
    public ESTodoNums(CESTypeConnState cnnT)
    {
        _cnnT = cnnT;
        sn_ = new TodoNumRepository(cnnT);
        _wiRep = new WxWorkItemsRepository(cnnT);
    }

    /// <summary>
    /// Clears first so a second call replaces the previous user's entries instead of merging with
    /// them. Entries are keyed by TaskId, so two records with the same TaskId would make
    /// Dictionary.Add throw ArgumentException.
    /// </summary>
    public void GetAll(int userId, string filter = "")
    {
        this.Clear();
        List<TodoNum_> tnums = sn_.GetAll(userId);
        for (var i = 0; i < tnums.Count; i++)
        {
            ESTodoNum t = new ESTodoNum(tnums[i]);
            this.Add(t.TaskId,t);
        }
    }

}


public class MbTodoList : DBQry
{
    private CESTypeConnState _cnnT;
    int _taskId;

    /// <summary>
    /// Declares each ES_v_Todo column with its type so the base query can read rows from that view.
    /// </summary>
    private void InitFields()
    {
        this.SetTableName("ES_v_Todo");
        AddField("RcId", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("WiId", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("PiId", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("TaskId", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("WiType", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("WiDesc", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("State", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("DlDate", "", ESDataTypes.FTime, "", "ES_v_Todo");
        AddField("UserId", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("RtId", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("CreDate", "", ESDataTypes.FTime, "", "ES_v_Todo");
        AddField("UserLogin", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("UserName", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("PrevWiId", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("RtName", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("TaskName", "", ESDataTypes.FString, "", "ES_v_Todo");
        AddField("ifReadOnly", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("CanReturn", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("IsFirst", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("State1", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("_del", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("CanWatchWfProc", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("SaveRetData", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("_read", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("_todoUserCanDel", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("_lockState", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("_lockDeleteState", "", ESDataTypes.FInt, "", "ES_v_Todo");
        AddField("_lstFiller", "", ESDataTypes.FInt, "", "ES_v_Todo");
    }
    public MbTodoList()
    {
        InitFields();
    }
    /// <summary>
    /// Chains to this() so the fields are registered before Connect. It also stores the connection
    /// state that GetPageByFilter passes to the repositories it creates, and only this constructor
    /// sets it.
    /// </summary>
    public MbTodoList(CESTypeConnState argCnnT) : this()
    {
        this.Connect(argCnnT);
        this._cnnT = argCnnT;
    }
    //#region public properties =============================================
    public int TaskId
    {
        get
        {
            return _taskId;
        }
    }

    //#endregion

    //#region init method ===================================================
    public bool GetPage(int taskId, int userId, int pageNo, string filter, string rtId)
    {
        // Recorded so that TaskId reports the task of the last page request.
        _taskId = taskId;
        ReSetPageNo();
        PageSize = 20;
        SetOrderFld("CreDate", true);
        // These task and user filters apply to the plain GetPage(pageNo) path. GetPageByFilter
        // writes the same two conditions into its own SQL text.
        SetFilter("TaskId", taskId);
        SetFilter("UserId", userId);
        if (!string.IsNullOrEmpty(filter))
        {
            // A null or empty filter takes the plain paging path. Any other text goes to the
            // hand-built search query.
            return this.GetPageByFilter(taskId, userId, rtId, filter, pageNo);
        }
        else
        {
            return GetPage(pageNo);
        }
    }
    /// <summary>
    ///根据wiId获取详细的事项
    /// </summary>
    /// <returns></returns>
    public bool GetOne(string wiId)
    {
        // Drops the task and user filters left by GetPage, so only WiId restricts this lookup.
        ClearFilter();
        base.SetFilter("WiId", wiId);
        base.GetOne(false, "", "", true, false);
        // No row means the item is gone. The message says it may already have been handled by
        // someone else, and the method returns false.
        if (this.RecordNum == 0)
        {
            SetErr(string.Format("待办事项 {0} 不存在，可能它已经被其他人办理过了。", wiId), CESEnum_ErrType.Customed, "");
            return false;
        }
        return true;
    }

    bool GetPageByFilter(int taskId, int userId, string rtId, string filter, int pageNo)
    {
        cTmpRepo tplR = new cTmpRepo();
        tplR.Connect(_cnnT);
        // The template for rtId supplies IndexSpec, which decides whether report fields are
        // searched, and IndexDesc, which selects which fields are searched.
        var tpl = tplR.GetOne(rtId);
        string fields = FldNames(EnumFldPrefix.tableName);
        // Comma-separated table list for the FROM clause. One "<DtName>_wi" table is appended for
        // each data table that has a searched field.
        string dts = "ES_v_Todo,ES_RepCase";
        string dtName = "";
        string cond = "";
        string cond2 = "";
        string st, order;
        CLDBCommon.cESParams oPs;
        // Doubles single quotes so the search text stays inside the quoted like literals built
        // below.
        filter = filter.Replace("'", "''");
        //search contents in report data
        if (tpl.IndexSpec.IndexOf("<T") > -1)
        {
            // Report fields are searched only when IndexSpec contains "<T". Otherwise only
            // ES_RepCase.rcDesc is matched.
            ESRtFieldRepo oRFRep = new ESRtFieldRepo();
            oRFRep.Connect(_cnnT);
            var tmpFlds = oRFRep.GetAllFldsInTmp(rtId);
            string fldRealName = "";

            foreach (ESRtField o in tmpFlds)
            {
                fldRealName = SqlHelper.RemoveBrackets(o.RealName, dba.DBMSType);
                // A field is searched only if IndexDesc contains "DtName.RealName" with the
                // brackets removed from the real name.
                if (tpl.IndexDesc.IndexOf(o.DtName + "." + fldRealName) > -1)
                {
                    dtName = o.DtName;
                    // Wrapping both strings in commas makes the check match whole names. With dts
                    // "ES_v_Todo,ES_RepCase,T1_wi", dtName "T1" finds ",T1_wi,", so each table is
                    // joined only once.
                    if (("," + dts + ",").IndexOf("," + dtName + "_wi,") < 0)
                    {
                        dts += "," + dtName + "_wi";
                        cond2 += " and ES_v_Todo.RcId = " + dtName + "_wi.ExcelServerRcId";
                    }
                    if (filter.Contains("\""))
                    {
                        // A quoted phrase is collapsed to one term, so "a b" in double quotes
                        // becomes ab. Because filter itself is reassigned, later fields and the
                        // rcDesc condition also see the collapsed text.
                        filter = filter.Replace(" ", "").Replace("\"", "");
                    }
                    if (filter.Contains(" "))
                    {
                        // Each non-blank space-separated term becomes its own like condition, ORed
                        // with the rest. For "foo bar" on T1.Name this gives T1_wi.Name like
                        // N'%foo%' ESCAPE '''' or T1_wi.Name like N'%bar%' ESCAPE ''''.
                        string[] fts = filter.Split(' ');
                        foreach (string f in fts)
                        {
                            if (f.Trim() != "")
                            {
                                if (cond == "")
                                {
                                    // On SQL Server the literal gets the N prefix for Unicode
                                    // text. ESCAPE '''' makes the single quote the like escape
                                    // character.
                                    cond = dtName + "_wi." + fldRealName + (dba.DBMSType == CLDBCommon.DBMSTypes.SqlServer ? " like N'%" : " like '%") + f.Trim() + "%' ESCAPE '''' ";
                                }
                                else
                                {
                                    cond = cond + "or " + dtName + "_wi." + fldRealName + (dba.DBMSType == CLDBCommon.DBMSTypes.SqlServer ? " like N'%" : " like '%") + f.Trim() + "%' ESCAPE '''' ";
                                }
                            }
                        }
                    }
                    else if (cond == "")
                    {
                        cond = dtName + "_wi." + fldRealName + (dba.DBMSType == CLDBCommon.DBMSTypes.SqlServer ? " like N'%" : " like '%") + filter + "%' ESCAPE '''' ";
                    }
                    else
                    {
                        cond = cond + "or " + dtName + "_wi." + fldRealName + (dba.DBMSType == CLDBCommon.DBMSTypes.SqlServer ? " like N'%" : " like '%") + filter + "%' ESCAPE '''' ";
                    }
                }
            }
        }
        if (cond != "")
        {
            // rcDesc is always searched, ORed after any field conditions. Here the whole filter is
            // used without splitting, so "foo bar" must appear as one phrase.
            cond = cond + "or ES_RepCase.rcDesc" + (dba.DBMSType == CLDBCommon.DBMSTypes.SqlServer ? " like N'%" : " like '%") + filter + "%' ESCAPE '''' ";
        }
        else
        {
            cond = cond + "ES_RepCase.rcDesc" + (dba.DBMSType == CLDBCommon.DBMSTypes.SqlServer ? " like N'%" : " like '%") + filter + "%' ESCAPE '''' ";
        }
        {
            // With taskId 5, userId 9 and one joined table, this gives "TaskId =5 and UserId =9
            // and ES_v_Todo.RcId = T1_wi.ExcelServerRcId and ES_v_Todo.RcId = ES_RepCase.RcId and
            // (...)". The parentheses keep the ORed matches inside the AND.
            st = "TaskId =" + taskId + " and UserId =" + userId + cond2 + " and ES_v_Todo.RcId = ES_RepCase.RcId and (";
            st += cond;
            st += ")";
            order = "CreDate";
            // Stays empty because every value is already inlined in st.
            oPs = new CLDBCommon.cESParams();//设置参数
            try
            {
                ReSetPageNo();
                var rs = base.GetRs(fields, dts, st, oPs, order, pageNo);
                // The base reports query failures through ErrInfo rather than by throwing, so a
                // non-empty description means failure.
                if (base.ErrInfo.ErrDescription != "")
                {
                    return false;
                }
                //计算列表
                this._GetListFromRs(rs, false);
                return true;
            }
            catch (Exception ex)
            {
                SetErr(ex);
                return false;
            }
        }
    }
    /// <summary>
    /// 该方法返回的字段和方法GetPage不同，控件调用时填写对应的条件进行取值
    /// </summary>
    /// <param name="userId"></param>
    /// <returns></returns>
    public CLDBCommon.IESRecordset GetDoingList(int userId)
    {
        CLDBCommon.IESRecordset oRterTmpRec;
        CLDBCommon.cESParams oPs = new CLDBCommon.cESParams();
        // userId is an int, so the condition text is always a plain number comparison.
        string st = "CheckoutBy = " + userId;
        try
        {

            oRterTmpRec = base.GetRs("TName, WiDesc, RtId, TId, rtName, CheckoutBy, IconProp, WiDesc ", "ES_v_MbDoing", st, oPs, "", 0);

            return oRterTmpRec;
        }
        catch (Exception ex)
        {
            // Returns null with the error set, so callers must check for null before using the
            // recordset.
            SetErr("Error in cWorkItemRepo.GetDoingList: " + ex.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }
}
