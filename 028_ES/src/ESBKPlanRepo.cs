/*
 * Maps backup plans between the database and cESBKPlan objects. The main table ES_BKPlan is read
 * through the view ES_v_BKPlan. The sub table ES_AutoTask holds each plan's name and schedule,
 * ES_BkPlanApp holds its app ids, and ES_TaskSche queues its runs; all are joined on TaskId. Reads
 * load rows into the table buffers, and ReadPlan then turns each main row into a plan by matching
 * sub table rows. Writes go the other way: the Set*Values methods fill the buffers, and Add,
 * Update or Delete runs inside a BeginTrans/CommitTrans/EndTrans transaction. Public methods catch
 * every exception, record it with SetErr and return null or false, so callers must check ErrInfo.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using CLDBCommon;
using System.Text.RegularExpressions;
using System.IO;
using Microsoft.VisualBasic.FileIO;

/******
 * describle:  dao of CHM_BKPlan
 * **/
public class ESBKPlanRepo : BOSet
{
    /// <summary>
    /// Connect connects this with the same connection state, and it records an entry after each
    /// add, update, delete and execution.
    /// </summary>
    private ESSysLogRepo logRepo = new ESSysLogRepo();
    /// <summary>
    /// Init_ must run before any read or write, because it registers the table and field layout
    /// that every buffer access below relies on.
    /// </summary>
    public ESBKPlanRepo()
	{
        Init_();
	}

    /// <summary>
    /// The base repository always connects with the fixed name "ESSystem".
    /// </summary>
    public void Connect(CESTypeConnState st,string otherDB = "",string localDbKey = "")
    {
        base.Connect(st, "ESSystem", ""); logRepo.Connect(st);
    }

    /// <summary>
    /// Registers the main table, its view, each field's type and size, the sub tables with their
    /// save action and relation type, and the TaskId foreign keys. The field names given here are
    /// the ones the read and write methods below pass to GetFldValue and SetFldValue.
    /// </summary>
    protected override void Init_()
    {
        //-----------table info
        SetMainTable("ES_BKPlan", "ES_v_BKPlan", "", "", "", "");
        //--field info
        AddFldInMain("TaskId", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("Path", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false);
        AddFldInMain("DelOld", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("DelNum", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("DelUnit", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("BkNFSFile", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInMain("FilePath", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false);
        // ReadPlan reads LastTime, but SetMainValues never writes it.
        AddFldInMain("LastTime", ESDataTypes.DATETIME, "", "", 0, false, CESEnum_SysId.none, true);
        //--sub table
        AddSubTable("ES_AutoTask", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2One);
        // ES_AutoTask is registered One2One, so each plan has a single task row holding its name,
        // type and schedule settings.
        AddFldInSub("ES_AutoTask", "TaskId", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_AutoTask", "TaskName", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
        AddFldInSub("ES_AutoTask", "TaskDesc", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false);
        AddFldInSub("ES_AutoTask", "TaskType", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "CTime", ESDataTypes.DATETIME, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "SchType", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "Cycle", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "CycleNum", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "Wk", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 7, false);
        AddFldInSub("ES_AutoTask", "Md", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "Tod", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "StartTime", ESDataTypes.DATETIME, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "EndTime", ESDataTypes.DATETIME, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "IntervalUnit", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "HInterval", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "SchDesc", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false);
        AddFldInSub("ES_AutoTask", "Months", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
        AddFldInSub("ES_AutoTask", "Enable", ESDataTypes.INTEGER, "", "", 0, false);
        AddFldInSub("ES_AutoTask", "BaseTime", ESDataTypes.DATETIME, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_AutoTask", "Times", ESDataTypes.INTEGER, "", "", 0, false);
        // This link and the ES_BkPlanApp link pass cascade as their first action; the ES_TaskSche
        // link passes none for both actions.
        AddFk("ES_AutoTask", "TaskId", "TaskId", Enum_DelAction.cascade, Enum_DelAction.none);

        //--sub
        AddSubTable("ES_BkPlanApp", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many);
        // ES_BkPlanApp is One2Many: one row per app in the plan, identified by the pair TaskId and
        // AppId.
        AddFldInSub("ES_BkPlanApp", "TaskId", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_BkPlanApp", "AppId", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFk("ES_BkPlanApp", "TaskId", "TaskId", Enum_DelAction.cascade, Enum_DelAction.none);

        //--sub
        AddSubTable("ES_TaskSche", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2One);
        // ES_TaskSche rows are identified by schNo, drawn from a system id sequence in AddSche,
        // with TaskId as an ordinary column. Several queued runs can therefore point at one task.
        AddFldInSub("ES_TaskSche", "schNo", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_TaskSche", "TaskId", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_TaskSche", "pTime", ESDataTypes.DATETIME, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_TaskSche", "eTime", ESDataTypes.DATETIME, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_TaskSche", "state", ESDataTypes.INTEGER, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        AddFldInSub("ES_TaskSche", "msg", ESDataTypes.NVARCHAR, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000, false);
        AddFldInSub("ES_TaskSche", "Db", ESDataTypes.NVARCHAR, "", "", 256, false);
        AddFk("ES_TaskSche", "TaskId", "TaskId", Enum_DelAction.none, Enum_DelAction.none);
    }

    /// <summary>
    /// Left empty because the mapping between buffers and objects is done explicitly by ReadPlan
    /// and the Set*Values methods.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    /// <summary>
    /// Builds a plan from one loaded main row; row 0 suits the single-record loads made by GetOne.
    /// The schedule and the app list come only from sub table rows already in the buffers, so this
    /// must follow a load that filled them.
    /// </summary>
    private cESBKPlan ReadPlan(int row = 0)
    {
        cESBKPlan s = new cESBKPlan();
        s.TaskId = MainTable.GetFldValue<int>("TaskId", row);
        // Setting origTaskId to TaskId and ExistsInDB to true marks the plan as stored, so Save
        // updates it rather than inserting.
        s.origTaskId = s.TaskId;
        s.ExistsInDB = true;
        s.Path = MainTable.GetFldValue<string>("Path", row);
        // Integer flags become booleans: 0 is false, and any other value is true.
        s.DelOld = (MainTable.GetFldValue<int>("DelOld", row) == 0) ? false : true;
        s.DelNum = MainTable.GetFldValue<int>("DelNum", row);
        s.DelUnit = MainTable.GetFldValue<int>("DelUnit", row);
        s.FilePath = MainTable.GetFldValue<string>("FilePath", row);
        s.BkNFSFile = (MainTable.GetFldValue<int>("BkNfsFile", row) == 0) ? false : true;
        s.LastTime = MainTable.GetFldValue<DateTime>("LastTime", row);
        // get schedule
        ReadSchedule(ref s);
        // get app list
        ReadAppIds(ref s);
        return s;
    }

    /// <summary>
    /// Scans the loaded task rows for the first one whose TaskId matches and copies it into the
    /// plan. If no row matches, Schedule, TaskName, CreTime and Enable keep whatever the plan
    /// already held.
    /// </summary>
    private void ReadSchedule(ref cESBKPlan plan)
    {
        BOTable oa = SubTable("ES_AutoTask");
        for (int i = 0; i < oa.RecordNum; i++)
        {
            if (oa.GetFldValue<int>("TaskId", i) == plan.TaskId)
            {
                plan.TaskName = oa.GetFldValue<string>("TaskName", i);
                plan.CreTime = oa.GetFldValue<DateTime>("CTime", i);
                plan.Schedule = new ESSchedule();
                // The schedule unit is stored as an integer and cast back to CESEnum_TimeUnit.
                plan.Schedule.Cycle = (CESEnum_TimeUnit)oa.GetFldValue<int>("Cycle", i);
                plan.Schedule.CycleNum = oa.GetFldValue<int>("CycleNum", i);
                plan.Schedule.Wks = oa.GetFldValue<string>("Wk", i);
                plan.Schedule.MonthDay = oa.GetFldValue<int>("Md", i);
                plan.Schedule.TimesOneDay = oa.GetFldValue<int>("Tod", i);
                plan.Schedule.StartTime = oa.GetFldValue<DateTime>("StartTime", i);
                plan.Schedule.EndTime = oa.GetFldValue<DateTime>("EndTime", i);
                plan.Schedule.Interval = oa.GetFldValue<int>("HInterval", i);
                plan.Schedule.ValUnit = oa.GetFldValue<int>("InterValUnit", i);
                plan.Schedule.Months = oa.GetFldValue<string>("Months", i);
                plan.Enable = (oa.GetFldValue<int>("Enable", i) == 0) ? false : true;
                plan.Schedule.BaseTime = oa.GetFldValue<DateTime>("BaseTime", i);
                plan.Schedule.Times = oa.GetFldValue<int>("Times", i);
                return;
            }
        }
    }

    /// <summary>
    /// Collects the AppId of every loaded row with this TaskId into one ','-separated string, the
    /// form SetAppValues later splits. With no matching rows, AppIds becomes an empty string.
    /// </summary>
    private void ReadAppIds(ref cESBKPlan plan)
    {
        BOTable appTable = SubTable("ES_BkPlanApp");
        string set = "";
        for (int i = 0; i < appTable.RecordNum; i++)
        {
            if (appTable.GetFldValue<int>("TaskId", i) == plan.TaskId)
            {
                Pubfunc.f_appItemToList(appTable.GetFldValue<int>("AppId", i).ToString(), ref set, ",", false);
            }
        }
        plan.AppIds = set;
    }

    /// <summary>
    /// TaskId is written together with origTaskId, which is 0 for a plan that has not been stored
    /// and equals the loaded id for one read by ReadPlan.
    /// </summary>
    private void SetMainValues(cESBKPlan plan, int row = 0)
    {
        MainTable.SetFldValue("TaskId", plan.TaskId, plan.origTaskId, row);
        MainTable.SetFldValue("Path", plan.Path, row);
        MainTable.SetFldValue("DelOld", plan.DelOld, row);
        MainTable.SetFldValue("DelNum", plan.DelNum, row);
        MainTable.SetFldValue("DelUnit", plan.DelUnit, row);
        MainTable.SetFldValue("bkNFSFile", plan.BkNFSFile, row);
        MainTable.SetFldValue("FilePath", plan.FilePath, row);
    }

    /// <summary>
    /// Fills the single ES_AutoTask row that matches the plan's main row.
    /// </summary>
    private void SetTaskValues(cESBKPlan plan, int row = 0)
    {
        DateTime sysDate = DateTime.MinValue;
        DateTime sysTime = DateTime.MinValue;
        DBHelper.GetSysDate(m_oDba, ref sysDate, ref sysTime);
        BOTable taskTable = SubTable("ES_AutoTask");
        // add record of task info
        taskTable.SetFldValue("TaskId", plan.TaskId, plan.origTaskId, row);
        taskTable.SetFldValue("TaskName", plan.TaskName, row);
        // TaskType 2 marks the task as a backup plan. GetOne(string) and CheckUnique filter on
        // this value, so only these tasks are found by name.
        taskTable.SetFldValue("TaskType", 2, row);
        // DateTime.MinValue means no creation time has been set, as for a new plan. Such a plan is
        // stamped with the current time, while a loaded plan keeps the CTime that ReadSchedule
        // copied.
        if (plan.CreTime == DateTime.MinValue)
        {
            taskTable.SetFldValueCurrentTime("CTime", row);
        }
        else { taskTable.SetFldValue("CTime", plan.CreTime, row); }
        taskTable.SetFldValue("SchType", 1, 0);
        // schedule props
        taskTable.SetFldValue("Cycle", plan.Schedule.Cycle, row);
        taskTable.SetFldValue("CycleNum", plan.Schedule.CycleNum, row);
        taskTable.SetFldValue("Wk", plan.Schedule.Wks, row);
        taskTable.SetFldValue("Md", plan.Schedule.MonthDay, row);
        taskTable.SetFldValue("Tod", plan.Schedule.TimesOneDay, row);
        taskTable.SetFldValue("StartTime", plan.Schedule.StartTime, row);
        taskTable.SetFldValue("EndTime", plan.Schedule.EndTime, row);
        taskTable.SetFldValue("HInterval", plan.Schedule.Interval, row);
        // SchDesc is regenerated from the schedule on every save and is never read back by
        // ReadSchedule.
        taskTable.SetFldValue("SchDesc", plan.Schedule.Description(), row);
        taskTable.SetFldValue("InterValUnit", plan.Schedule.ValUnit, row);
        taskTable.SetFldValue("Months", plan.Schedule.Months, row);
        taskTable.SetFldValue("Enable", (plan.Enable ? 1 : 0), row);
        taskTable.SetFldValue("BaseTime", plan.Schedule.BaseTime, row);
        taskTable.SetFldValue("Times", plan.Schedule.Times, row);
    }

    /// <summary>
    /// Writes one ES_BkPlanApp row per entry of AppIds, at buffer index i. For example, "3,7" gives
    /// row 0 with AppId 3 and row 1 with AppId 7, both carrying plan.TaskId. Every entry must parse
    /// as an integer. An empty AppIds splits into one empty entry, int.Parse then throws, and the
    /// exception reaches Save's catch, which returns false.
    /// </summary>
    private void SetAppValues(cESBKPlan plan, int row = 0)
    {
        BOTable appTable = SubTable("ES_BkPlanApp");
        string[] sArray = plan.AppIds.Split(',');
        for (int i = 0; i < sArray.Length; i++)
        {
            appTable.SetFldValue("TaskId", plan.TaskId, i);
            appTable.SetFldValue("AppId", int.Parse(sArray[i]), i);
        }
    }

    /// <summary>
    /// 获得所有备份计划
    /// </summary>
    /// <returns></returns>
    public cESBKPlans GetAll()
    {
        // Loads every plan with its sub table rows in one GetList call, then builds one plan per
        // main row. The per-plan sub table scans therefore read rows from that same load, and
        // their cost grows with the number of plans times the number of sub rows.
        try
        {
            // clear status and criterial
            ClearValuesAndFilter();
            // ThrowError turns a failed load into an exception, so the catch below records the
            // message and the method returns null.
            if (!GetList(true)) ThrowError(ErrInfo);
            cESBKPlans bkplanS = new cESBKPlans();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                bkplanS.Add(ReadPlan(i));
            }
            return bkplanS;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBKPlanRepo.GetAll:" + ex.Message);
            return null;
        }
    }

    /// <summary>
    /// get one
    /// </summary>
    /// <param name="taskId"></param>
    /// <returns></returns>
    public cESBKPlan GetOne(int taskId)
    {
        try
        {
            ClearValuesAndFilter();
            // ClearValuesAndFilter above drops filters left by an earlier call, so this TaskId
            // filter is the only condition on the main table.
            MainTable.SetFilter("TaskId", taskId, "=");
            if (!GetOne()) ThrowError(ErrInfo);
            return ReadPlan();
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBKPlanRepo.GetOne:" + ex.Message);
            return null;
        }
    }

    /// <summary>
    /// get one
    /// </summary>
    /// <param name="taskName"></param>
    /// <returns></returns>
    public cESBKPlan GetOne(string taskName)
    {
        try
        {
            ClearValuesAndFilter();
            // The name is a column of the auto task table: the plan is looked up there, then
            // loaded by its TaskId.
            BOTable taskTable = SubTable("ES_AutoTask");
            taskTable.SetFilter("TaskName", taskName, "=");
            taskTable.SetFilter("TaskType", 2, "=");
            // GetOne(int) clears values and filters again before loading, so the name and type
            // filters set here do not restrict the reload. If the inner call fails, it records its
            // own error and its null is returned unchanged.
            if (!taskTable.GetOne("taskId")) ThrowError(taskTable.ErrInfo);
            return GetOne(taskTable.GetFldValue<int>("TaskId", 0));
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBKPlanRepo.GetOne:" + ex.Message);
            return null;
        }
    }

    /// <summary>
    /// save next schedule
    /// </summary>
    /// <param name="plan"></param>
    /// <returns></returns>
    public bool RefreshSche(cESBKPlan plan)
    {
        // Replaces the task's waiting queue entries with one entry at the schedule's next time
        // after now. Both steps run in one transaction, so on failure the old entries are kept.
        bool needRollBack = false;
        try
        {
            ClearValuesAndFilter();
            // clear other schedule
            BeginTrans(ref needRollBack);
            DeleteWaitingSche(plan.TaskId);
            // GetNextTime is evaluated against the local clock at the moment of the call.
            DateTime nextTime = plan.Schedule.GetNextTime(DateTime.Now);
            AddSche(plan.TaskId, nextTime);
            return CommitTrans(ref needRollBack);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBKPlanRepo.RefreshSche:" + ex.Message);
            return false;
        }
        finally { EndTrans(needRollBack); }
    }

    /// <summary>
    /// Inserts one ES_TaskSche row for the current database. Its schNo is taken from the SysIdSchNo
    /// sequence with a step of 1, and Add2DB is given the column list SchNo,TaskId,PTime.
    /// </summary>
    private void AddSche(int taskId, DateTime planTime)
    {
        // get next schedule id
        int schNo = DBHelper.GetSysId(st, CESEnum_SysId.SysIdSchNo, 1);
        BOTable scheTable = SubTable("ES_TaskSche");
        scheTable.SetFldValue("SchNo", schNo, schNo, 0);
        scheTable.SetFldValue("TaskId", taskId, 0);
        // Stamping the row with st.db ties the entry to this database; DeleteWaitingSche filters
        // on the same value.
        scheTable.SetFldValue("Db", st.db, 0);
        scheTable.SetFldValue("PTime", planTime, 0);
        bool success = scheTable.Add2DB(-1, "SchNo,TaskId,PTime");
        if (!success) { ThrowError(scheTable.ErrInfo); }
    }

    /// <summary>
    /// save
    /// </summary>
    /// <param name="plan"></param>
    /// <returns></returns>
    public bool Save(ref cESBKPlan plan)
    {
        // Stores the plan and its next queued run in one transaction. If any step throws, the
        // catch returns false and EndTrans in the finally block ends the transaction with the
        // current needRollBack flag.
        bool needRollBack = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref needRollBack);
            // origTaskId 0 marks a new plan. ReadPlan sets it to the stored id, so loaded plans go
            // through UpdatePlan.
            if (plan.origTaskId == 0)
            {
                AddPlan(plan);
            }
            else { UpdatePlan(plan); }
            // save schedule
            SaveSche(plan.TaskId, plan.Schedule);
            return CommitTrans(ref needRollBack);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBKPlanRepo.Save:" + ex.Message);
            return false;
        }
        finally { EndTrans(needRollBack); }
    }

    /// <summary>
    /// A new TaskId is drawn from the SysIdAutoTaskId sequence before any buffer is filled, because
    /// all three written tables carry it. Add(true) then inserts the main, task and app rows.
    /// </summary>
    private void AddPlan(cESBKPlan plan)
    {
        int taskId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdAutoTaskId, 1);
        plan.TaskId = taskId;
        SetMainValues(plan);
        SetTaskValues(plan);
        SetAppValues(plan);
        if (!Add(true)) { ThrowError(ErrInfo); }
        plan.RefreshByDB_();

        // write log
        ESLogItem logItem = new ESLogItem( ResourceExternal.Name(54511), ResourceExternal.ErrMsg(54513,plan.TaskName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
        // The log entry is added before SaveSche and the commit run in Save.
        logRepo.Add(logItem);
    }

    /// <summary>
    /// The same three buffers as AddPlan are filled, but Update(true) stores them over the existing
    /// plan; the log entry again precedes SaveSche and the commit.
    /// </summary>
    private void UpdatePlan(cESBKPlan plan)
    {
        SetMainValues(plan);
        SetTaskValues(plan);
        SetAppValues(plan);
        if (!Update(true)) { ThrowError(plan.ErrInfo); }

         // write log
        ESLogItem logItem = new ESLogItem(ResourceExternal.Name(54512), ResourceExternal.ErrMsg(54514, plan.TaskName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
        logRepo.Add(logItem);
    }

    /// <summary>
    /// check task name unique
    /// </summary>
    /// <param name="taskName"></param>
    /// <returns></returns>
    public bool CheckUnique(string taskName)
    {
        // Returns true only when no backup-plan task (TaskType 2) has this exact name. A failed
        // query also returns false, so an error reads as not unique; check ErrInfo to tell the two
        // apart.
        try
        {
            ClearValuesAndFilter();
            BOTable taskTable = SubTable("ES_AutoTask");
            taskTable.SetFilter("TaskName", taskName, "=");
            taskTable.SetFilter("TaskType", 2, "=");
            if (!taskTable.GetOne("taskId")) ThrowError(taskTable.ErrInfo);
            if (taskTable.RecordNum == 0) return true;
            else return false;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBkPlanRepo.CheckUnique:" + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// delete one plan
    /// </summary>
    /// <param name="bkPlan"></param>
    /// <returns></returns>
    public bool Delete(cESBKPlan bkPlan)
    {
        // Removes the plan's waiting queue entries and its main row in one transaction. The log
        // entry is written only after the commit succeeds; if the commit fails, the method returns
        // false without logging.
        bool needRoll = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref needRoll);
            DeleteWaitingSche(bkPlan.TaskId);

            // The main table filter is set after DeleteWaitingSche, so that call's sub table
            // filters and this filter apply to different tables.
            MainTable.SetFilter("TaskId", bkPlan.TaskId, "=");
            if (!Delete(true)) ThrowError(ErrInfo);
            if (!CommitTrans(ref needRoll)) return false;

            //log
            ESLogItem LogBizItem = new ESLogItem(ResourceExternal.Name(54515), ResourceExternal.ErrMsg(54516,bkPlan.TaskName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            logRepo.Add(LogBizItem);

            return true;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBKPlanRepo.Delete:" + ex.Message);
            return false;
        }
        finally { EndTrans(needRoll); }
    }

    /// <summary>
    /// 
    /// exec backup apps
    /// </summary>
    /// <param name="bkPlan"></param>
    /// <returns></returns>
    public bool Exec(cESBKPlan bkPlan)
    {
        // Runs the backup now through ESBackUpRepo on the same connection state. When AppIds is
        // empty, no backup runs and success stays false, yet old file pruning and the log entry
        // still happen and the call returns false.
        try
        {
            bool success = false;
            ESBackUpRepo backRepo = new ESBackUpRepo();
            backRepo.Connect(st);
            if (!string.IsNullOrEmpty(bkPlan.AppIds))
            {
                string filePath = "";
                if (bkPlan.BkNFSFile)
                {
                    // With BkNFSFile set, the plan's FilePath is passed on as an extra target for
                    // the backup.
                    success = backRepo.BackupApps(1, bkPlan.AppIds, bkPlan.Path, ref filePath, bkPlan.FilePath);
                }
                else { success = backRepo.BackupApps(1, bkPlan.AppIds, bkPlan.Path, ref filePath); }
            }
            // delete old
            if (bkPlan.DelOld && ComputerHelper.IsLocalHost(m_oConnState.dbServer)) DeleteOldFiles(bkPlan);
            //log
            ESLogItem LogBizItem = new ESLogItem(ResourceExternal.Name(54517), ResourceExternal.ErrMsg(54518,bkPlan.TaskName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            logRepo.Add(LogBizItem);
            // The backup repository's error text is copied here so callers can read the failure
            // from this object.
            if (!success) SetErr(backRepo.ErrInfo);
            return success;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESBKPlanRepo.Exec:" + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// delete the old file
    /// </summary>
    /// <param name="bkPlan"></param>
    private void DeleteOldFiles(cESBKPlan bkPlan)
    {
        // Builds a cutoff time from DelNum and DelUnit: 0 means days, 1 weeks, 2 months. For
        // example, DelNum 3 with DelUnit 1 gives now minus 21 days. Any other unit leaves the
        // cutoff at DateTime.MinValue, so no file is old enough and nothing is deleted.
        DateTime limitTime = DateTime.MinValue;
        switch (bkPlan.DelUnit)
        {
            //Day
            case 0:
                limitTime = DateTime.Now.AddDays(-1 * bkPlan.DelNum);
                break;
            //Week
            case 1:
                limitTime = DateTime.Now.AddDays(-1 * bkPlan.DelNum * 7);
                break;
            //Month
            case 2:
                limitTime = DateTime.Now.AddMonths(-1 * bkPlan.DelNum);
                break;
        }

        //delete general backup file
        foreach (string file in Directory.GetFiles(bkPlan.Path))
        {
            FileInfo fi = new FileInfo(file);
            if (fi.LastWriteTime < limitTime && IsBackupFile(fi))
            {
                fi.Delete();
            }
        }

        //delete nfs backup file
        if (bkPlan.BkNFSFile)
        {
            // NFS pruning needs a target folder; an empty FilePath stops the method here, after
            // the plain files have been handled.
            if (string.IsNullOrEmpty(bkPlan.FilePath)) return;
            foreach (string file in Directory.GetDirectories(bkPlan.FilePath))
            {
                DirectoryInfo di = new DirectoryInfo(file);
                if (di.LastWriteTime < limitTime && IsNfsBackupDir(di.Name))
                {
                    // Passing true removes each matching directory with all of its contents.
                    di.Delete(true);
                }
            }
        }
    }

    /// <summary>
    /// Accepts a directory name that contains "nfs" in any case. The characters from index 4 up to
    /// the next '_' must be exactly 14 digits forming a valid timestamp. The digits are regrouped
    /// 4-2-2 2-2-2 into a "yyyy-MM-dd HH:mm:ss" text and checked with Pubfunc.IsDate.
    /// </summary>
    private bool IsNfsBackupDir(string dirName)
    {
        string name = "";
        int i = dirName.LastIndexOf(Path.DirectorySeparatorChar);
        if (i > -1)
        {
            name = dirName.Remove(i);
        }
        else
        {
            name = dirName;
        }

        i = name.ToLower().IndexOf("nfs");
        if (i == -1)
        {
            return false;
        }

        // Four leading characters are skipped before the timestamp is read.
        string timePart = name.Substring(4);
        i = timePart.IndexOf("_");
        if (i == -1)
        {
            return false;
        }
        timePart = timePart.Remove(i);
        // Shorter timestamps are rejected here, and the regex below also rejects longer ones, so
        // exactly 14 digits pass.
        if (timePart.Length < 14)
        {
            return false;
        }
        if (Regex.IsMatch(timePart, "^[0-9]{14}$"))
        {
            string dateText = "";
            dateText = timePart.Substring(0, 4);
            dateText += "-" + timePart.Substring(4, 2);
            dateText += "-" + timePart.Substring(6, 2);
            dateText += " " + timePart.Substring(8, 2);
            dateText += ":" + timePart.Substring(10, 2);
            dateText += ":" + timePart.Substring(12, 2);
            if (Pubfunc.IsDate(dateText)) { return true; }
        }
        return false;
    }

    /// <summary>
    /// Accepts a file whose name starts with "ESDBBAK_" in any case and whose extension is .bak on
    /// SQL Server or .dmp on any other DBMS. The text after that 8-character prefix, up to the next
    /// '_', must be a valid 14-digit timestamp, checked the same way as in IsNfsBackupDir.
    /// </summary>
    private bool IsBackupFile(FileInfo file)
    {
        if (file.Name.ToUpper().StartsWith("ESDBBAK_") && file.Extension.ToLower() == (DBMSType2 == DBMSTypes.SqlServer ? ".bak" : ".dmp"))
        {
            string timePart = file.Name.Substring(8);
            int i = timePart.IndexOf("_");
            if (i == -1)
            {
                return false;
            }
            timePart = timePart.Substring(0, i);
            if (Regex.IsMatch(timePart, "^[0-9]{14}$"))
            {
                string dateText = "";
                dateText = timePart.Substring(0, 4);
                dateText += "-" + timePart.Substring(4, 2);
                dateText += "-" + timePart.Substring(6, 2);
                dateText += " " + timePart.Substring(8, 2);
                dateText += ":" + timePart.Substring(10, 2);
                dateText += ":" + timePart.Substring(12, 2);
                if (Pubfunc.IsDate(dateText)) { return true; }
            }
        }

        return false;
    }

    /// <summary>
    /// is delete the special task record in table 'ES_TaskSche'
    /// </summary>
    /// <param name="taskId"></param>
    private void DeleteWaitingSche(int taskId)
    {
        // Deletes only this task's entries for the current database with State 0. Rows in any
        // other state are kept.
        BOTable scheTable = SubTable("ES_TaskSche");
        scheTable.SetFilter("TaskId", taskId, "=");
        scheTable.SetFilter("Db", st.db, "=");
        scheTable.SetFilter("State", 0, "=");
        if (!scheTable.Delete(true)) { ThrowError(scheTable.ErrInfo); }
    }

    /// <summary>
    /// An ESAutoTaskRepo joins this repository's transaction, so its queue removal and its new
    /// schedule entry commit or roll back together with Save. The next run is computed from now.
    /// </summary>
    private void SaveSche(int taskId, ESSchedule plan)
    {
        ESAutoTaskRepo taskRepo = new ESAutoTaskRepo(); taskRepo.Connect(m_oDba); taskRepo.JoinTrans(this);
        taskRepo._RemoveQueue(taskId);
        DateTime nextTime = plan.GetNextTime(DateTime.Now);
        if (!taskRepo.NewSche(taskId, nextTime)) ThrowError(taskRepo.ErrInfo);
    }
}
