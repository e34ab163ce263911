/*
 * Loads and stores automatic-fill plans across two tables: the task main table (name, enable flag,
 * creation time, schedule columns) and the ES_AFPlan sub table joined on TaskId (users,
 * report-table ids, type, fill options). Reads set filters, load through GetOne or GetList, build
 * each plan with GetAFPFromRs_Static, then add report-table and user names by separate queries.
 * Save copies the plan into both tables with SetAFPFromRs and calls RefreshSche in the same
 * transaction, so a stored plan also gets its queued run replaced. Most public methods start with
 * ClearValuesAndFilter because the repo's record set and filters are shared between calls.
 */
using System;
using System.Linq;
using CLDBCommon;

/// <summary>
/// ESAFPlan Repo 自动填充界面用到的实体
/// </summary>
public class ESAFPlan : BOItem
{
    /// <summary>
    /// 方案ID
    /// </summary>
    public int Id = 0;
    /// <summary>
    /// Id as last read from or written to the database; together with ExistsInDB it tells Save
    /// whether to insert or update, and it is passed beside Id whenever TaskId is set in either
    /// table.
    /// </summary>
    internal int _Id_ = 0;
    /// <summary>
    /// 方案名称
    /// </summary>
    public string Name = "";
    /// <summary>
    /// 方案任务周期安排
    /// </summary>
    public ESSchedule Schedule = new ESSchedule();
    /// <summary>
    /// 备表IDS
    /// </summary>
    public string RtIds = "";
    /// <summary>
    /// 备表名称
    /// </summary>
    public string RtNames = "";
    /// <summary>
    /// 创建用户Id
    /// </summary>
    public int UserId = 0;
    /// <summary>
    /// 创建用户名称
    /// </summary>
    public string UserName = "";
    /// <summary>
    /// 创建者Id
    /// </summary>
    public int CreatorId = 0;
    /// <summary>The application the plan belongs to (the web pages keep plans in ESSystem by application).</summary>
    public int AppId = 0;
    /// <summary>
    /// 创建者名称
    /// </summary>
    public string CreatorName = "";
    /// <summary>
    /// 方案类型0-临时方案，1-常规方案
    /// </summary>
    public int Type = 0;// 0-临时 1-常规
    /// <summary>
    /// 方案是否有效
    /// </summary>
    public bool Enable = true;
    /// <summary>
    /// 排除非空用户
    /// </summary>
    public bool ValidNotNull = false;
    /// <summary>
    /// 用户IDS
    /// </summary>
    public string UserIds = "";
    /// <summary>
    /// 填充方式
    /// </summary>
    public int FillType = 2;
    /// <summary>
    /// 是否为临时保存
    /// </summary>
    public bool TempSave;

    /// <summary>
    /// Runs after a successful insert in Save: copying Id into _Id_ and setting ExistsInDB makes a
    /// second Save of the same object take the update path instead of adding again.
    /// </summary>
    internal override void RefreshByDB_() 
    {
        _Id_ = Id;
        ExistsInDB = true;
    }
}

public class ESAFPlans : BOList<ESAFPlan> {}

/// <summary>
/// 自动填充方案Repo
/// </summary>

public class ESAFPlanRepo : ESAutoTaskRepo
{
    public ESAFPlanRepo() { }
    /// <summary>
    /// Adds the plan sub table to the task main table: ES_AFPlan is one-to-many, linked by its
    /// TaskId, saved on add and update, and its TaskId foreign key is declared with cascade so its
    /// rows follow the task row. The plan name, enable flag, creation time and schedule are not
    /// columns here; they live in the main table.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();
        AddSubTable("ES_AFPlan", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many,"","TaskId");
        AddFldInSub("ES_AFPlan", "TaskId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "UserId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "RtIds", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "RtNames", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none);

        AddFldInSub("ES_AFPlan", "CreatorId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "Type", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
        // ValidNotNull and TempSave are stored as Int: written as 1 or 0 and read back as true
        // only for exactly 1.
        AddFldInSub("ES_AFPlan", "ValidNotNull", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "UserIds", ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "FillType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "TempSave", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_AFPlan", "AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
        AddFk("ES_AFPlan", "TaskId", "TaskId", Enum_DelAction.cascade, Enum_DelAction.none);
    }

    protected override void GetBO_(){}

    protected override void SetBO_(){}

    /// <summary>
    /// Builds a plan from sub-table row index and the main-table row with the same TaskId. RtNames,
    /// UserName and CreatorName stay empty here; callers fill them with separate lookups.
    /// </summary>
    private ESAFPlan GetAFPFromRs_Static(int index=0)
    {
        ESAFPlan plan = new ESAFPlan();
        BOTable tab = SubTable("ES_AFPlan");
        plan.Id = tab.GetFldValue<int>("TaskId", index);
        plan._Id_ = plan.Id;
        plan.ExistsInDB = true;
        plan.UserId = tab.GetFldValue<int>("UserId", index);
        plan.RtIds = tab.GetFldValue<string>("RtIds", index);
        plan.CreatorId = tab.GetFldValue<int>("CreatorId", index);
        plan.AppId = tab.GetFldValue<int>("AppId", index);
        plan.Type = tab.GetFldValue<int>("Type", index);
        plan.ValidNotNull = tab.GetFldValue<int>("ValidNotNull", index) == 1 ? true : false;
        plan.TempSave =  tab.GetFldValue<int>("TempSave", index) == 1 ? true : false;            

        // rIndex stays 0 when no main row matches, and the loop does not stop early, so the last
        // match wins: with main TaskIds [5, 7, 9] and sub TaskId 9, rIndex ends at 2.
        int rIndex = 0;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            if (MainTable.GetFldValue<int>("TaskId", i) == tab.GetFldValue<int>("TaskId", index))
                rIndex = i;
        }

        plan.Name = MainTable.GetFldValue<string>("TaskName", rIndex);
        plan.UserIds =tab.GetFldValue<string>("UserIds", index);
        plan.FillType = tab.GetFldValue<int>("FillType", index);

        plan.Enable = MainTable.GetFldValue<int>("Enable", rIndex) == 0 ? false : true;
        plan.CreTime = MainTable.GetFldValue<DateTime>("CTime", rIndex);

        
        ESSchedule sche = plan.Schedule;
        SetScheFromRs(ref sche, rIndex );
        return plan;
    }

    /// <summary>
    /// Reads the schedule from main row index; several columns differ in name from their
    /// properties, e.g. Wk to Wks, Md to MonthDay, Tod to TimesOneDay, HInterval to Interval and
    /// IntervalUnit to ValUnit, and Cycle is cast from int to CESEnum_TimeUnit.
    /// </summary>
    private void SetScheFromRs(ref ESSchedule sche, int  index = 0)
    {
        sche.Cycle = (CESEnum_TimeUnit)MainTable.GetFldValue<int>("Cycle", index);
        sche.CycleNum = MainTable.GetFldValue<int>("CycleNum", index);
        sche.Wks = MainTable.GetFldValue<string>("Wk", index);
        sche.MonthDay = MainTable.GetFldValue<int>("Md", index);
        sche.TimesOneDay = MainTable.GetFldValue<int>("Tod", index);
        sche.StartTime = MainTable.GetFldValue<DateTime>("StartTime", index);
        sche.EndTime = MainTable.GetFldValue<DateTime>("EndTime", index);
        sche.ValUnit = MainTable.GetFldValue<int>("IntervalUnit", index);
        sche.Interval = MainTable.GetFldValue<int>("HInterval", index);
        sche.Months = MainTable.GetFldValue<string>("Months", index);
        sche.BaseTime = MainTable.GetFldValue<DateTime>("BaseTime", index);
        sche.CustomInterval = MainTable.GetFldValue<int>("CustomInterval", index);
        sche.CustomUnit = MainTable.GetFldValue<int>("CustomUnit", index);
        sche.Times = MainTable.GetFldValue<int>("Times", index);
    }

    /// <summary>
    /// 方案自动填充设置界面到数据库实体
    /// </summary>
    /// <param name="plan"></param>
    /// <param name="index"></param>
    private void SetAFPFromRs(ESAFPlan plan, int index = 0)
    {
        // Copies the plan into main row index, the inverse of GetAFPFromRs_Static, then writes the
        // sub row. TaskId gets both Id and _Id_, the same pair as in the sub row, so both rows
        // carry one key.
        MainTable.SetFldValue("TaskId", plan.Id, plan._Id_, index, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("TaskName", plan.Name, index, false, null, Enum_FldValueState.normal);
        // TaskType is always AutoFill, which is what the name, list and uniqueness filters in this
        // class select on.
        MainTable.SetFldValue("TaskType", CESEnum_AutoTaskType.AutoFill, index, false, null, Enum_FldValueState.normal);
        

        // DateTime.MinValue, the unset default, means a new plan, so it is stamped with the
        // current time; a loaded plan keeps its stored creation time.
        if (plan.CreTime == DateTime.MinValue)
            MainTable.SetFldValueCurrentTime("CTime", index);
        else
            MainTable.SetFldValue("CTime", plan.CreTime, index, false, null, Enum_FldValueState.normal);

        // SchType is fixed at 1 for every plan written here.
        MainTable.SetFldValue("SchType",1, index, false, null, Enum_FldValueState.normal);
       
        MainTable.SetFldValue("Cycle", plan.Schedule.Cycle, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("CycleNum",  plan.Schedule.CycleNum, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("Wk", plan.Schedule.Wks, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("Md",plan.Schedule.MonthDay, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("Tod",plan.Schedule.TimesOneDay, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("StartTime", plan.Schedule.StartTime, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("EndTime", plan.Schedule.EndTime, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("HInterval", plan.Schedule.Interval,  index, false, null, Enum_FldValueState.normal);
        // SchDesc is derived from the schedule by Description() and stored with it;
        // GetAFPFromRs_Static does not read it back.
        MainTable.SetFldValue("SchDesc", plan.Schedule.Description(),  index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("IntervalUnit", plan.Schedule.ValUnit,  index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("Months", plan.Schedule.Months, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("Enable", plan.Enable ? 1 : 0, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("BaseTime", plan.Schedule.BaseTime, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("CustomInterval", plan.Schedule.CustomInterval, index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("CustomUnit", plan.Schedule.CustomUnit,index, false, null, Enum_FldValueState.normal);
        MainTable.SetFldValue("Times", plan.Schedule.Times,index, false, null, Enum_FldValueState.normal);
        SetAFPFromRs_Sche(plan, index);
    }

    /// <summary>
    /// Writes sub row index. UserName and CreatorName are not stored; reads look them up by UserId
    /// and CreatorId. RtNames is stored, but reads rebuild it from RtIds.
    /// </summary>
    private void SetAFPFromRs_Sche(ESAFPlan plan,int index = 0)
    {
        BOTable tab = SubTable("ES_AFPlan");
        
        tab.SetFldValue("TaskId", plan.Id, plan._Id_ , index, null, Enum_FldValueState.normal, true, false);
        tab.SetFldValue("UserId", plan.UserId, index, false, null, Enum_FldValueState.normal);
        tab.SetFldValue("RtIds", plan.RtIds, index, false, null, Enum_FldValueState.normal);
        tab.SetFldValue("RtNames", plan.RtNames, index, false, null, Enum_FldValueState.normal);

        tab.SetFldValue("CreatorId", plan.CreatorId, index, false, null, Enum_FldValueState.normal);
        tab.SetFldValue("AppId", plan.AppId, index, false, null, Enum_FldValueState.normal);
        tab.SetFldValue("Type", plan.Type, index, false, null, Enum_FldValueState.normal);

        tab.SetFldValue("ValidNotNull", plan.ValidNotNull ? 1 : 0, index, false, null, Enum_FldValueState.normal);
        tab.SetFldValue("UserIds", plan.UserIds, index, false, null, Enum_FldValueState.normal);
        tab.SetFldValue("FillType", plan.FillType, index, false, null, Enum_FldValueState.normal);
        tab.SetFldValue("TempSave", plan.TempSave ? 1 : 0, index, false, null, Enum_FldValueState.normal);
    }

    /// <summary>
    /// 根据任务编号获取一个方案
    /// </summary>
    /// <param name="taskId"></param>
    /// <returns></returns>
    public ESAFPlan GetOnePlan(int taskId)
    {
        // Loads one task by id into both tables and builds the plan from row 0. A failed load
        // throws to the catch, which records the error with SetErr and returns null, so callers
        // must check for null. No TaskType filter is applied here, unlike the name lookup.
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("TaskId", taskId);

            if (!GetOne(false, "", "", true))
                ThrowError(ErrInfo);

            ESAFPlan plan = GetAFPFromRs_Static();
            // Names are filled by extra queries: report-table names from RtIds, then user and
            // creator names; an unknown user id yields an empty name.
            plan.RtNames = GetRtNamesbyRtIds(plan.RtIds);

            plan.UserName = GetUserNsmeByUserId(plan.UserId);
            plan.CreatorName = GetUserNsmeByUserId(plan.CreatorId);

            return plan;
        }
        catch(Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }
    /// <summary>
    /// 根据方案名称获取方案
    /// </summary>
    /// <param name="taskName"></param>
    /// <returns></returns>
    public ESAFPlan GetOnePlan(string taskName)
    {
        try
        {
            // Resolves an exact name among auto-fill tasks to a task id from the main table alone,
            // then hands off to GetOnePlan(int), which clears the filters again and does the full
            // load.
            ClearValuesAndFilter();
            MainTable.SetFilter("TaskName", taskName);
            MainTable.SetFilter("TaskType", (int)CESEnum_AutoTaskType.AutoFill);

            if (!MainTable.GetOne("TaskId"))
                ThrowError(MainTable.ErrInfo);

            int taskId = MainTable.GetFldValue<int>("TaskId");
            return GetOnePlan(taskId);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// Maps comma-separated report-table ids to comma-separated names from ES_Tmp with one bound ?
    /// per id: '3,8' gives 'where rtId in (?,?)' with '3' and '8' bound as text, untrimmed. Names
    /// come in query order, and ids with no row add nothing.
    /// </summary>
    private string GetRtNamesbyRtIds(string rtIds)
    {
        string str = "";
        string inSq = "";
        string[] strs;
        CLDBCommon.cESParams par = new CLDBCommon.cESParams();

        // Null or empty input returns an empty string before any query is built.
        if (string.IsNullOrEmpty(rtIds))
            return "";

        CLDBCommon.IESRecordset rs;

        string sq = "select rtName from " + DBHelper.GetTableName("ES_Tmp");

        strs = rtIds.Split(',');
        for (int i = 0; i < strs.Length; i++)
        {
            par.SetText(i, "", strs[i]);
            Pubfunc.f_appItemToList("?", ref inSq, ",", true);
        }
        sq += " where rtId in ("+ inSq + ")";
        rs = dba.ExecQuery(sq, par);
        for (int i = 0; i < rs.rowCount; i++)
        {
            Pubfunc.f_appItemToList(rs.get_fieldsText("rtName"),ref str,",", false);
            rs.MoveNext();
        }
        return str;
    }

    /// <summary>
    /// 刷新方案的task
    /// </summary>
    /// <param name="plan"></param>
    /// <returns></returns>
    public bool RefreshSche(ESAFPlan plan)
    {
        // Replaces the plan's queued run: removes the queue entry for the task, takes the next
        // time after the last run time, and if that is already past, the next time after now, then
        // queues it. A plan idle for a while is thus queued from now rather than for a missed
        // slot. A failed NewSche returns false before CommitTrans, leaving EndTrans in finally to
        // close the transaction.
        bool tranAct = false;
        try
        {
            BeginTrans(ref tranAct);
            int taskId = plan.Id;
            _RemoveQueue(taskId);
            DateTime dt = GetLastPTime(taskId);
            dt = plan.Schedule.GetNextTime(dt);
            if (dt < DateTime.Now) dt = plan.Schedule.GetNextTime(DateTime.Now);
            if (!NewSche(taskId, dt))
                return false;
            return CommitTrans(ref tranAct);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(tranAct);
        }
    }

    public bool Save(ESAFPlan plan)
    {
        // Writes both tables and requeues the plan in one transaction. A plan is new only when
        // _Id_ is 0 and ExistsInDB is false; it then draws an id from the SysIdAutoTaskId sequence
        // before the fields are copied, so both rows get the new TaskId. Every failure throws into
        // the catch, which sets the error and returns false.
        bool tranAct = false;
        try 
        {
            ClearValuesAndFilter();

            BeginTrans(ref tranAct);

            if(plan._Id_ == 0 && !plan.ExistsInDB)
                plan.Id = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdAutoTaskId);

            SetAFPFromRs(plan);
            bool rst;
            // Same test as above; SetAFPFromRs changes neither _Id_ nor ExistsInDB, so the id draw
            // and the insert always go together.
            if ( plan._Id_ == 0 && !plan.ExistsInDB)
            {
                rst = Add(true, "", true);
                if (!rst)
                    ThrowError(ErrInfo);
                plan.RefreshByDB_();
            }
            else
            {
                rst = Update(true);
                if (!rst)
                    ThrowError(ErrInfo);
            }

            // The requeue runs inside this transaction, so its failure returns false before
            // CommitTrans.
            if (!RefreshSche(plan))
                return false;
            return CommitTrans(ref tranAct);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(tranAct);
        }
    }

    /// <summary>
    /// 自动填充删除同时删除任务表中对应的脚本任务
    /// </summary>
    /// <param name="planId"></param>
    /// <returns></returns>
    public bool DeleteById(int planId)
    {
        bool tranAct = false;
        try
        {
            ClearValuesAndFilter();
            // The plan is loaded first so its name and schedule description can go into the log
            // after the row is gone; a missing plan returns false with the error GetOnePlan
            // recorded.
            ESAFPlan plan = GetOnePlan(planId);
            if (plan == null) return false;

            bool rst;
            rst = Delete(plan.Id);
            if (!rst)
                ThrowError(ErrInfo);
            ESLogItem dbt = new ESLogItem(ResourceExternal.Name(54411),
                    ResourceExternal.ErrMsg(54412, new string[]{plan.Name})  + " " + plan.Schedule.Description(), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            // The session id and application number come from the login info; AppNo replaces the
            // value given to the constructor.
            dbt.SesId = st.loginInfo.sesId;
            dbt.AppNo = st.loginInfo.appNo;
            dbt.LogType = Convert.ToInt32(CESEnum_LogType.UserOperation);
            DBHelper.LogAction(dbt, dba, st);
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(tranAct);
        }
    }

    /// <summary>
    /// 到主表检查任务名称是否唯一
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    public bool CheckUnique(string name)
    {
        try
        {
            ClearValuesAndFilter();
            // Puts TaskName and TaskType into main row 0 and lets MainTable.CheckUnique judge
            // them, so a name only has to be unique among auto-fill tasks. A thrown error also
            // returns false, the same as a taken name.
            MainTable.SetFldValue("TaskName", name, 0, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("TaskType", (int)CESEnum_AutoTaskType.AutoFill, 0, false, null, Enum_FldValueState.normal, true, false, true);
            return MainTable.CheckUnique();
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    /// <summary>The plans that user userId keeps for application appId, as the web's SetESAFPlan saves them (0: any).</summary>
    public ESAFPlans GetListPlan(int appId, int userId, int type)
    {
        // Filters the sub table by AppId and UserId, each skipped when 0, and passes 0 to ListPlan
        // so no CreatorId filter is added; this overload matches UserId, the other matches
        // CreatorId.
        ClearValuesAndFilter();
        BOTable tab = SubTable("ES_AFPlan");
        if (appId != 0)
            tab.SetFilter("AppId", appId);
        if (userId != 0)
            tab.SetFilter("UserId", userId);
        return ListPlan(0, type);
    }

    /// <summary>
    /// 获取符合传入参数的计划列表
    /// </summary>
    /// <param name="userId"></param>
    /// <param name="type"></param>
    /// <returns></returns>
    public ESAFPlans GetListPlan(int userId = 0, int type = -1)
    {
        // userId reaches ListPlan, which filters on CreatorId; type -1 means any type.
        ClearValuesAndFilter();
        return ListPlan(userId, type);
    }

    private ESAFPlans ListPlan(int userId, int type)
    {
        try
        {
            // Adds its filters to whatever the caller set after ClearValuesAndFilter: Type unless
            // -1, CreatorId unless 0, and TaskType AutoFill on the main table. One plan is built
            // per sub row, each with up to three extra name queries. Errors return null, not an
            // empty list.
            BOTable tab = SubTable("ES_AFPlan");
            if(type != -1)
                tab.SetFilter("Type", type);
            if(userId != 0)
                tab.SetFilter("CreatorId",userId );
            
            MainTable.SetFilter("TaskType", (int)CESEnum_AutoTaskType.AutoFill);
            if (!GetList(true))
                ThrowError(MainTable.ErrInfo);

            ESAFPlans ret = new ESAFPlans();
            for (int i = 0; i < tab.RecordNum; i++)
            {
                ESAFPlan item = GetAFPFromRs_Static( i );
                item.RtNames = GetRtNamesbyRtIds(item.RtIds);

                item.UserName = GetUserNsmeByUserId(item.UserId);
                item.CreatorName = GetUserNsmeByUserId(item.CreatorId);
                ret.Add(item);
            }
            return ret;
        }
        catch(Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    private string GetDBNameByAppId(int appId)
    {
        ESApplicationRepo app = new ESApplicationRepo();
        app.Connect(st);
        return app.GetDBNameByAppId(appId);
    }

    private string GetUserNsmeByUserId(int userId)
    {
        // Returns UserName of one user from ES_v_User with the id bound as a parameter, or an
        // empty string when no row matches.
        CLDBCommon.cESParams par = new CLDBCommon.cESParams();
        par.SetInt(0, "UserId", userId);
        string sq = "select UserName from "+DBHelper.GetTableName("ES_v_User");
        sq += " where UserId=?";
        CLDBCommon.IESRecordset rs = dba.ExecQuery(sq, par);
        if (rs.eof) return string.Empty;
        return rs.get_fieldsText("UserName");
    }
    private string GetUserNsmeByUserIds(string userId)
    {
        // Builds 'in(?,?..)' from the comma list, trimming each piece and skipping empty or
        // non-integer ones; n counts only accepted ids so parameter positions stay contiguous. '
        // 4, x,,9' binds 4 and 9 as 'in(?,?)'. With no valid id it returns an empty string without
        // a query.
        CLDBCommon.cESParams par = new CLDBCommon.cESParams();
        string inSq = "";
        int n = 0;
        foreach (string s in (userId ?? "").Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
            int id;
            if (int.TryParse(s.Trim(), out id))
            {
                par.SetInt(n, "", id);
                n++;
                Pubfunc.f_appItemToList("?", ref inSq, ",", true);
            }
        }
        if (inSq == "")
            return "";
        string sq = "select UserName from " + DBHelper.GetTableName("ES_v_User");
        sq = sq + " where UserId in(" + inSq + ")";
        CLDBCommon.IESRecordset rs = dba.ExecQuery(sq, par);
        string result="";
        while (!rs.eof)
        {
            // Each name is prefixed with a comma and the leading one is trimmed after the loop,
            // giving e.g. 'A,B'.
            result = result + "," + rs.get_fieldsText("UserName");
            rs.MoveNext();
        }
        if (!string.IsNullOrWhiteSpace(result))
        {
            return result.TrimStart(',');
        }
        return result;
    }
    /// <summary>
    /// service function.
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    public ESAFPlan GetOneTmpDesignPlan(string rtId)
    {
        try
        {
            // Finds an auto-fill task whose name begins with tmp_dgn_fill_, rtId and '(' using
            // LIKE, then reloads it by task id the same way GetOnePlan(int) does. The '(' keeps
            // rtId 1 from matching a name made for rtId 12.
            ClearValuesAndFilter();
            MainTable.SetFilter("TaskName", "tmp_dgn_fill_" + rtId + "(%", "like", null, false);
            MainTable.SetFilter("TaskType", CESEnum_AutoTaskType.AutoFill);

            if (!MainTable.GetOne("TaskId", false))
                ThrowError(MainTable.ErrInfo);

            int taskId = MainTable.GetFldValue<int>("TaskId");

            ClearValuesAndFilter();
            MainTable.SetFilter("TaskId", taskId);

            if (!GetOne(false, "", "", true))
                ThrowError(ErrInfo);

            ESAFPlan plan = GetAFPFromRs_Static();
            plan.RtNames = GetRtNamesbyRtIds(plan.RtIds);
            // UserName comes from the UserIds list here rather than UserId, and stays empty when
            // UserIds is blank; the creator is looked up only for a non-zero CreatorId.
            if (!string.IsNullOrWhiteSpace(plan.UserIds))
            {//老方法 为兼容老数据
                plan.UserName = GetUserNsmeByUserIds(plan.UserIds);
            }
            if (plan.CreatorId != 0)
            {
                plan.CreatorName = GetUserNsmeByUserId(plan.CreatorId);
            }

            return plan;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }
}
