/*
 * Loads workflow work items into WorkItem objects. WxWorkItemsRepository registers the work-item
 * columns on MainTable in Init_. Each query method follows the same steps: ClearValuesAndFilter,
 * set filters, run GetOne or GetList, then map each loaded row through GetBo, recording
 * MainTable.ErrInfo with SetErr when the query fails. GetList chains two queries on the same
 * MainTable: it first resolves a work item's piId, then lists every work item of that process
 * instance.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;


/// <summary>
/// Plain data holder filled by WxWorkItemsRepository.GetBo; ComDate and CreDate hold text read
/// through GetFldText, not DateTime values.
/// </summary>
public class WorkItem
{
    string _piId;
    /// <summary>
    /// 流程Id
    /// </summary>
    public string PiId
    {
        get { return _piId; }
        set { _piId = value; }
    }

    string _prevWi;
    /// <summary>
    /// 上一步工作编号
    /// </summary>
    public string PrevWi
    {
        get { return _prevWi; }
        set { _prevWi = value; }
    }

    string _wiId;
    /// <summary>
    /// 工作编号
    /// </summary>
    public string WiId
    {
        get { return _wiId; }
        set { _wiId = value; }
    }

    string _taskName;
    /// <summary>
    /// 任务名称
    /// </summary>
    public string TaskName
    {
        get { return _taskName; }
        set { _taskName = value; }
    }

    string _wiDesc;
    /// <summary>
    /// 工作描述
    /// </summary>
    public string WiDesc
    {
        get { return _wiDesc; }
        set { _wiDesc = value; }
    }

    int _state;
    /// <summary>
    /// 状态
    /// </summary>
    public int State
    {
        get { return _state; }
        set { _state = value; }
    }

    string _comDate;
    /// <summary>
    /// 完成日期
    /// </summary>
    public string ComDate
    {
        get { return _comDate; }
        set { _comDate = value; }
    }

    string _comByName;
    /// <summary>
    /// 完成人姓名
    /// </summary>
    public string ComByName
    {
        get { return _comByName; }
        set { _comByName = value; }
    }

    string _rcId;
    /// <summary>
    /// 参与者
    /// </summary>
    public string RcId
    {
        get { return _rcId; }
        set { _rcId = value; }
    }

    int _creBy;
    /// <summary>
    /// 创建人
    /// </summary>
    public int CreBy
    {
        get { return _creBy; }
        set { _creBy = value; }
    }

    string _creByName;
    /// <summary>
    /// 创建人姓名
    /// </summary>
    public string CreByName
    {
        get { return _creByName; }
        set { _creByName = value; }
    }

    string _creDate;
    /// <summary>
    /// 创建日期
    /// </summary>
    public string CreDate
    {
        get { return _creDate; }
        set { _creDate = value; }
    }

    int _userId;
    /// <summary>
    /// 待办人
    /// </summary>
    public int UserId
    {
        get { return _userId; }
        set { _userId = value; }
    }

    string _toDoUser;
    /// <summary>
    /// 待办人姓名
    /// </summary>
    public string toDoUser
    {
        get { return _toDoUser; }
        set { _toDoUser = value; }
    }

    int _comBy;
    /// <summary>
    /// 完成人
    /// </summary>
    public int ComBy
    {
        get { return _comBy; }
        set { _comBy = value; }
    }

    string _stateDesc;
    /// <summary>
    /// 状态描述
    /// </summary>
    public string StateDesc
    {
        get { return _stateDesc; }
        set { _stateDesc = value; }
    }

    int _tId;
    /// <summary>
    /// 版本
    /// </summary>
    public int TId
    {
        get { return _tId; }
        set { _tId = value; }
    }

    int _wiType;
    /// <summary>
    /// 工作项类型
    /// </summary>
    public int WiType
    {
        get { return _wiType; }
        set { _wiType = value; }
    }
}


public class WxWorkItemsRepository : BOSet
{

    public WxWorkItemsRepository()
    {
        Init_();
    }

    /// <summary>
    /// this() runs Init_ first, so the columns are registered before Connect(fromType) runs; the
    /// parameterless constructor registers fields but never calls Connect.
    /// </summary>
    public WxWorkItemsRepository(CESTypeConnState fromType)
        : this()
    {
        Connect(fromType);
    }

    protected override void Init_()
    {
        MainTable.SetTableName("ES_WorkItems", "ES_v_WxWorkItems", "");
        MainTable.AddField("piId", ESDataTypes.String);
        MainTable.AddField("prevwi", ESDataTypes.String);
        MainTable.AddField("wiId", ESDataTypes.String);
        MainTable.AddField("tName", ESDataTypes.String);
        MainTable.AddField("wiDesc", ESDataTypes.String);
        MainTable.AddField("State", ESDataTypes.Int);
        MainTable.AddField("ComDate", ESDataTypes.DateTime);
        MainTable.AddField("ComByName", ESDataTypes.String);
        MainTable.AddField("RcId", ESDataTypes.String);
        MainTable.AddField("CreBy", ESDataTypes.Int);
        MainTable.AddField("CreByName", ESDataTypes.String);
        MainTable.AddField("CreDate", ESDataTypes.DateTime);
        MainTable.AddField("UserId", ESDataTypes.Int);
        MainTable.AddField("userName", ESDataTypes.String);
        MainTable.AddField("ComBy", ESDataTypes.Int);
        MainTable.AddField("StateDesc", ESDataTypes.String);
        MainTable.AddField("TId", ESDataTypes.Int);
        MainTable.AddField("WiType", ESDataTypes.Int);
    }
        

    /// <summary>
    /// Copies row index (default 0, the single row GetOne loads) into a new WorkItem; ComDate and
    /// CreDate go through GetFldText, so they arrive as strings.
    /// </summary>
    private WorkItem GetBo(Int32 index = 0)
    {
        WorkItem wi = new WorkItem();

        wi.PiId = MainTable.GetFldValue<string>("piId", index);
        wi.PrevWi = MainTable.GetFldValue<string>("prevwi", index);
        wi.WiId = MainTable.GetFldValue<string>("wiId", index);
        wi.TaskName = MainTable.GetFldValue<string>("tName", index);
        wi.WiDesc = MainTable.GetFldValue<string>("wiDesc", index);
        wi.State = MainTable.GetFldValue<Int32>("State", index);
        wi.ComDate = MainTable.GetFldText("ComDate", index);
        wi.ComByName = MainTable.GetFldValue<string>("ComByName", index);
        wi.RcId = MainTable.GetFldValue<string>("RcId", index);
        wi.CreBy = MainTable.GetFldValue<Int32>("CreBy", index);
        wi.CreByName = MainTable.GetFldValue<string>("CreByName", index);
        wi.CreDate = MainTable.GetFldText("CreDate", index);
        wi.UserId = MainTable.GetFldValue<Int32>("UserId", index);
        wi.toDoUser = MainTable.GetFldValue<string>("userName", index);
        wi.ComBy = MainTable.GetFldValue<Int32>("ComBy", index);
        wi.StateDesc = MainTable.GetFldValue<string>("StateDesc", index);
        wi.TId = MainTable.GetFldValue<Int32>("TId", index);
        wi.WiType = MainTable.GetFldValue<Int32>("WiType", index);

        return wi;
    }

    /// <summary>
    /// Returns every work item in the same process instance as wiId. The first GetOne resolves wiId
    /// to its piId, and the filters are then cleared so the wiId filter does not narrow the second
    /// query to that one item. If the wiId lookup returns false, the list comes back empty and no
    /// error is set. If the piId listing fails, the error is recorded and the list is still empty.
    /// </summary>
    public List<WorkItem> GetList(string wiId)
    {
        List<WorkItem> wiList = new List<WorkItem>();
        WorkItem wi = new WorkItem();

        ClearValuesAndFilter();
        MainTable.SetFilter("wiId", wiId);

        if (MainTable.GetOne())
        {
            wi = GetBo();
            string piId = wi.PiId;
            
            ClearValuesAndFilter();
            MainTable.SetFilter("piId", piId);

            // Builds the extra clause passed as the third argument of MainTable.GetList: wiId,
            // then the function SqlHelper.IsNullFunc picks for DBMSType2, applied to ComDate with
            // getdate() as its second argument, e.g. wiId,F(ComDate,getdate()) for a returned name
            // F.
            string addclause = string.Format("wiId,{0}(ComDate,getdate())", SqlHelper.IsNullFunc(DBMSType2));

            #region MySQL 支持
            // MySQL Compatibility: function isnull does not exist in MySQL. convert getdate to now
            if (DBMSType2 == CLDBCommon.DBMSTypes.MySql || DBMSType2 == CLDBCommon.DBMSTypes.MariaDB)
            {
                // MySQL and MariaDB have no getdate(), so wiId,F(ComDate,getdate()) becomes
                // wiId,F(ComDate,now()).
                addclause = addclause.Replace("getdate()", "now()");
            }
            #endregion
        
            if (MainTable.GetList(false, "", addclause))
            {
                // RecordNum is the row count of the list just loaded; each index becomes one
                // WorkItem in loaded order.
                for (Int32 i = 0; i < MainTable.RecordNum; i++)
                {
                    wiList.Add(GetBo(i));
                }
            }
            else
            {
                SetErr(MainTable.ErrInfo);
            }
        }
        return wiList;
    }

    /// <summary>
    /// Returns the piId of work item wiId, or an empty string when GetOne returns false, with the
    /// error recorded through SetErr.
    /// </summary>
    public string GetPiId(string wiId)
    {
        string piid = "";
        WorkItem wi = new WorkItem();

        ClearValuesAndFilter();
        MainTable.SetFilter("wiId", wiId);

        if (MainTable.GetOne())
        {
            wi = GetBo();
            piid = wi.PiId;
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }

        return piid;
    }

    /// <summary>
    /// Never returns null: when GetOne returns false, the result is a new WorkItem with default
    /// fields. Callers must detect a miss through the recorded error, not a null check.
    /// </summary>
    public WorkItem GetOneByWiId(string wiId)
    {
        WorkItem wi = new WorkItem();

        ClearValuesAndFilter();
        MainTable.SetFilter("wiId", wiId);

        if (MainTable.GetOne())
        {
            wi = GetBo();
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }

        return wi;
    }

    /// <summary>
    /// 正在进行任务
    /// </summary>
    /// <returns></returns>
    public List<WorkItem> GetDoing(int uId)
    {
        List<WorkItem> list = new List<WorkItem>();
        ClearValuesAndFilter();
        // Filters on the open state (CESEnum_wiState.wiState_Open cast to its int value) and on
        // uId, giving the items a user still has open.
        MainTable.SetFilter("State", (int)CESEnum_wiState.wiState_Open);
        MainTable.SetFilter("UserId", uId);
        // 获取多条记录方式
        if (MainTable.GetList())
        {
            // 批量填充
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                list.Add(GetBo(i));
            }
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }

        return list;
    }

}
