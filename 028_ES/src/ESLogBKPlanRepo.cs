/*
 * Stores log backup plans across a main plan table and three linked tables, and runs them: the
 * plan row, a one-to-one auto task row holding the name and schedule, one row per selected
 * application, and pending run entries in the schedule table. Read methods rebuild an ESLogBKPlan
 * by joining the auto task and application rows to each main row by TaskId. Save and RefreshSche
 * write inside one transaction and queue the next run computed from the plan's schedule. Exec
 * exports each selected application's logs to text files in a new timestamped folder, then may
 * clear those logs and prune old backup folders. Connect must be called first, since every other
 * method uses the connection it sets up.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using CLDBCommon;

public class ESLogBKPlanRepo : BOSet
{
    /// <summary>
    /// Writes the operation log entries after add, update, delete and run; it gets its connection
    /// from Connect.
    /// </summary>
    private ESSysLogRepo mgrSySLog = new ESSysLogRepo();
    /// <summary>
    /// Used both to name each new backup folder and, in _isValidBkDir, to recognise folders that
    /// may be pruned, so changing it means existing folders no longer match and are never deleted.
    /// </summary>
    private string prefix = "ESLogBackup_";//日志备份目录名规则
    /// <summary>
    /// Each of these prefixes begins one export file name, followed by the application's Db and the
    /// run timestamp, as built in Exec.
    /// </summary>
    private string optPrefix = "ESOptLogBackup_";//文件备份文件名规则
    private string loginPrefix = "ESLoginLogBackup_";//文件备份文件名规则
    private string imPrefix = "ESImLogBackup_";//文件备份文件名规则
    private string mailPrefix = "ESMailLogBackup_";//文件备份文件名规则
    private string smsPrefix = "ESSmsLogBackup_";//文件备份文件名规则

    public ESLogBKPlanRepo()
    {
        this.Init_(); 
    }

    // 连接; instStype = "ESSystem"
    public void Connect(CESTypeConnState st)
    {
        // Both this repository and the system log repository need the connection; otherwise the
        // log entries written after each operation would have no database.
        Connect(st, "ESSystem");
        mgrSySLog.Connect(st);
    }

    /// <summary>
    /// Declares the table layout that GetList, GetOne, Add, Update and Delete act on. The auto task
    /// and application tables have cascade delete on TaskId, while the schedule table has none,
    /// which is why Delete clears schedule rows itself before removing the plan.
    /// </summary>
    override protected void Init_()
    {

        string db_table = "ES_LogBkPlan";
        string db_view = "ES_v_LogBkPlan";

        SetMainTable(db_table, db_view, "", "", "", "");//主表（inst）
        this.AddFldInMain("TaskId", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none);
        this.AddFldInMain("Path", ESDataTypes.ES_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        this.AddFldInMain("DelOld", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInMain("DelNum", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInMain("DelUnit", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInMain("ClearLog", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInMain("LogScope", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInMain("LastTime", ESDataTypes.ES_DateTime, "", "", 0, false, CESEnum_SysId.none, true);

        // One auto task row per plan carries the task name, creation time and every schedule
        // setting that _GetScheByIdx reads back.
        AddSubTable("ES_AutoTask", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);//日志备份计划的调度任务
        this.AddFldInSub("ES_AutoTask", "TaskId", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_AutoTask", "TaskName", ESDataTypes.ES_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInSub("ES_AutoTask", "TaskDesc", ESDataTypes.ES_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        this.AddFldInSub("ES_AutoTask", "TaskType", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "CTime", ESDataTypes.ES_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "SchType", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "Cycle", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "CycleNum", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "Wk", ESDataTypes.ES_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 7);
        this.AddFldInSub("ES_AutoTask", "Md", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "Tod", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "StartTime", ESDataTypes.ES_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "EndTime", ESDataTypes.ES_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "IntervalUnit", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "HInterval", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "SchDesc", ESDataTypes.ES_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        this.AddFldInSub("ES_AutoTask", "Months", ESDataTypes.ES_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInSub("ES_AutoTask", "Enable", ESDataTypes.ES_Int, "", "", 0);
        this.AddFldInSub("ES_AutoTask", "BaseTime", ESDataTypes.ES_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_AutoTask", "Times", ESDataTypes.ES_Int, "", "", 0);
        this.AddFk("ES_AutoTask", "TaskId","TaskId",BOSet.Enum_DelAction.cascade,BOSet.Enum_DelAction.none);

        // One-to-many: a plan holds one row per selected application, written by _SetAppItemByIdx
        // and read back as a comma-separated list.
        AddSubTable("ES_LogBkPlanApp", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
        this.AddFldInSub("ES_LogBkPlanApp", "TaskId", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_LogBkPlanApp", "AppId", ESDataTypes.ES_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFk("ES_LogBkPlanApp", "TaskId", "TaskId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // 计划表
        this.AddSubTable("ES_TaskSche", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);
        // Each row here is one queued run of a plan for one database, with its planned time and
        // state; _AddFileBKTask adds rows and _DelOldFileBKTask removes unprocessed ones.
        this.AddFldInSub("ES_TaskSche", "schNo", ESDataTypes.ES_Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInSub("ES_TaskSche", "TaskId", ESDataTypes.ES_Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TaskSche", "pTime", ESDataTypes.ES_DateTime,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TaskSche", "eTime", ESDataTypes.ES_DateTime,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TaskSche", "state", ESDataTypes.ES_Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        this.AddFldInSub("ES_TaskSche", "msg", ESDataTypes.ES_String,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
        this.AddFldInSub("ES_TaskSche", "Db", ESDataTypes.ES_String, "", "", 256);

        this.AddFk("ES_TaskSche", "TaskId", "TaskId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);

    }

    #region 有关ESLogBKPlan的私有方法
    /// <summary>
    /// Builds the plan at main-table row idx, then fills schedule and application data from the sub
    /// tables by matching TaskId.
    /// </summary>
    private ESLogBKPlan _GetItemByIdx(int idx = 0)
    {
        ESLogBKPlan value = new ESLogBKPlan();
        value.TaskId = MainTable.GetFldValue<int>("TaskId", idx);
        // RecTaskId mirrors the loaded id, which makes Save treat this plan as an update rather
        // than an add, because Save adds only when RecTaskId is 0.
        value.RecTaskId = value.TaskId;
        value.ExistsInDB = true;//对于从数据库获取的对象，设置如下两个属性
        value.Path = MainTable.GetFldValue<string>("Path", idx);
        // Flags are stored as integers; any nonzero value reads as true.
        value.DelOld = MainTable.GetFldValue<int>("DelOld", idx) == 0 ? false : true;
        value.DelNum = MainTable.GetFldValue<int>("DelNum", idx);
        value.DelUnit = MainTable.GetFldValue<int>("DelUnit", idx);
        value.ClearLog = MainTable.GetFldValue<int>("ClearLog", idx) == 0 ? false : true;
        value.LogScope = MainTable.GetFldValue<int>("LogScope", idx);
        value.LastTime = MainTable.GetFldValue<DateTime>("LastTime", idx);

        this._GetScheByIdx(ref value);
        this._GetAppByIdx(ref value);
        return value;
    }
    /// <summary>
    /// Scans every loaded auto task row and copies the first one whose TaskId matches; if none
    /// matches, Schedule, TaskName and Enable keep their defaults.
    /// </summary>
    private void _GetScheByIdx(ref ESLogBKPlan value)
    {
        BOTable t = this.SubTable("ES_AutoTask");
        for (int i = 0; i < t.RecordNum; i++)
        {
            if (t.GetFldValue<int>("TaskId", i) == value.TaskId)
            {
                value.TaskName = t.GetFldValue<string>("TaskName", i);
                value.CreTime = t.GetFldValue<DateTime>("CTime", i);
                value.Schedule = new ESSchedule();
                value.Schedule.Cycle = (CESEnum_TimeUnit)t.GetFldValue<int>("Cycle", i);
                value.Schedule.CycleNum = t.GetFldValue<int>("CycleNum", i);
                value.Schedule.Wks = t.GetFldValue<string>("Wk", i);
                value.Schedule.MonthDay = t.GetFldValue<int>("Md", i);
                value.Schedule.TimesOneDay = t.GetFldValue<int>("Tod", i);
                value.Schedule.StartTime = t.GetFldValue<DateTime>("StartTime", i);
                value.Schedule.EndTime = t.GetFldValue<DateTime>("EndTime", i);
                value.Schedule.Interval = t.GetFldValue<int>("HInterval", i);
                value.Schedule.ValUnit = t.GetFldValue<int>("InterValUnit", i);
                value.Schedule.Months = t.GetFldValue<string>("Months", i);
                value.Enable = t.GetFldValue<int>("Enable", i) == 0 ? false : true;
                value.Schedule.BaseTime = t.GetFldValue<DateTime>("BaseTime", i);
                value.Schedule.Times = t.GetFldValue<int>("Times", i);
                break;
            }
        }
    }
    /// <summary>
    /// Joins every matching AppId into one comma-separated string; with no matching rows AppIds is
    /// empty, and Exec then does nothing for this plan.
    /// </summary>
    private void _GetAppByIdx(ref ESLogBKPlan value)
    {
        BOTable t = this.SubTable("ES_LogBkPlanApp");
        string appIds = "";
        for (int i = 0; i < t.RecordNum; i++)
        {
            if (t.GetFldValue<int>("TaskId", i) == value.TaskId)
            {
                Pubfunc.f_appItemToList(
                    t.GetFldValue<int>("AppId", i).ToString(), ref appIds, ",");
            }
        }
        value.AppIds = appIds;
    }
    private void _SetMainItemByIdx(ESLogBKPlan value, int idx = 0)
    {
        // RecTaskId, the id the plan was loaded with (0 for a new plan), is passed alongside the
        // TaskId being written.
        this.MainTable.SetFldValue("TaskId", value.TaskId, value.RecTaskId);
        this.MainTable.SetFldValue("Path", value.Path);
        this.MainTable.SetFldValue("DelOld", value.DelOld == false ? 0 : 1);
        this.MainTable.SetFldValue("DelNum", value.DelNum);
        this.MainTable.SetFldValue("DelUnit", value.DelUnit);
        this.MainTable.SetFldValue("ClearLog", value.ClearLog == false ? 0 : 1);
        this.MainTable.SetFldValue("LogScope", value.LogScope);
    }
    /// <summary>
    /// Fills the single auto task row from the plan; TaskType is always BackupLog, which is the
    /// value GetOne(string) and CheckUnique filter on, and SchType is always Frequency.
    /// </summary>
    private void _SetAutoTaskItemByIdx(ESLogBKPlan value, int idx = 0)
    {
        DateTime dtTime = DateTime.MinValue, dtTime2 = DateTime.MinValue;
        DBHelper.GetSysDate(m_oDba, ref dtTime, ref dtTime2);
        BOTable t = this.SubTable("ES_AutoTask");
        t.SetFldValue("TaskId", value.TaskId, value.RecTaskId);
        t.SetFldValue("TaskName", value.TaskName);
        t.SetFldValue("TaskType", (int)CESEnum_AutoTaskType.BackupLog);
        // A plan that was never loaded has no creation time, so the current time is stored; a
        // loaded plan keeps its original creation time.
        if (value.CreTime == DateTime.MinValue)
        {
            t.SetFldValueCurrentTime("CTime", 0);
        }
        else
        {
            t.SetFldValue("CTime", value.CreTime);
        }
        t.SetFldValue("SchType", (int)ESEnum_SysAutoTaskSchType.Frequency);
        t.SetFldValue("Cycle", value.Schedule.Cycle);
        t.SetFldValue("CycleNum", value.Schedule.CycleNum);
        t.SetFldValue("Wk", value.Schedule.Wks);
        t.SetFldValue("Md", value.Schedule.MonthDay);
        t.SetFldValue("Tod", value.Schedule.TimesOneDay);
        t.SetFldValue("StartTime", value.Schedule.StartTime);
        t.SetFldValue("EndTime", value.Schedule.EndTime);
        t.SetFldValue("HInterval", value.Schedule.Interval);
        // The schedule description is computed from the schedule at save time, not taken from the
        // plan.
        t.SetFldValue("SchDesc", value.Schedule.Description());
        t.SetFldValue("InterValUnit", value.Schedule.ValUnit);
        t.SetFldValue("Months", value.Schedule.Months);
        t.SetFldValue("Enable", value.Enable == true ? 1 : 0);
        t.SetFldValue("BaseTime", value.Schedule.BaseTime);
        t.SetFldValue("Times", value.Schedule.Times);
    }
    /// <summary>
    /// Writes one row per comma-separated entry, row i taking entry i. Each entry must parse as an
    /// integer; an empty or non-numeric entry throws, and Save's catch turns that into a false
    /// return.
    /// </summary>
    private void _SetAppItemByIdx(ESLogBKPlan value, int idx = 0)
    {
        BOTable t = this.SubTable("ES_LogBkPlanApp");
        string[] appItems = value.AppIds.Split(',');
        for (int i = 0; i < appItems.Length; i++)
        {
            t.SetFldValue("TaskId", value.TaskId, i);
            t.SetFldValue("AppId", int.Parse(appItems[i]), i);
        }
    }
    #endregion 有关ESLogBKPlan的私有方法


    #region 有关ESLogBKPlan的接口方法
    /// <summary>
    /// Loads all plans with no filter. Returns an empty collection when there are none, or null
    /// with the error set if the load fails.
    /// </summary>
    public ESLogBKPlans GetAll()
    {
        try
        {
            this.ClearValuesAndFilter();

            bool ret = GetList();
            if (!ret)
            {
                this.ThrowError(ErrInfo);
            }

            ESLogBKPlans values = new ESLogBKPlans();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                values.Add(this._GetItemByIdx(i));
            }
            return values;
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.GetAll:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Filters the main table on taskId, loads it and builds the plan from row 0; on failure
    /// returns null with the error set.
    /// </summary>
    public ESLogBKPlan GetOne(int taskId)
    {
        try
        {
            this.ClearValuesAndFilter();

            MainTable.SetFilter("TaskId", taskId);
            bool bRet = GetOne();
            if (!bRet)
            {
                this.ThrowError(ErrInfo);
            }
            return this._GetItemByIdx(0);
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Filtering on TaskType keeps auto tasks of other kinds that share the name from being
    /// returned.
    /// </summary>
    public ESLogBKPlan GetOne(string taskName)
    {
        try
        {
            this.ClearValuesAndFilter();

            BOTable tableAutoTask = this.SubTable("ES_AutoTask");
            tableAutoTask.SetFilter("TaskName", taskName);
            tableAutoTask.SetFilter("TaskType", (int)CESEnum_AutoTaskType.BackupLog);
            // The name is looked up in the auto task table; the plan is then loaded by its TaskId.
            bool bRet = tableAutoTask.GetOne("TaskId");
            if (!bRet)
            {
                this.ThrowError(tableAutoTask.ErrInfo);
            }
            int taskId = tableAutoTask.GetFldValue<int>("TaskId", 0);
            return this.GetOne(taskId);
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }

    }

    /// <summary>
    /// 刷新时间
    /// </summary>
    /// <param name="plan"></param>
    public bool RefreshSche(ESLogBKPlan plan)
    {
        // bInTrans is set by BeginTrans and passed to CommitTrans and EndTrans, so the finally
        // block ends the transaction on every exit path, including an exception.
        bool bInTrans = false;
        try
        {
            this.ClearValuesAndFilter();

            BeginTrans(ref bInTrans);

            // 清除老的文件备份任务
            _DelOldFileBKTask(plan.TaskId);

            // 添加调度任务.
            DateTime dtNextTime = plan.Schedule.GetNextTime(DateTime.Now);
            // Pending runs are deleted before the new one is added in the same transaction, so if
            // the add fails the deleted entries are not lost.
            _AddFileBKTask(plan.TaskId, dtNextTime);

            return CommitTrans(ref bInTrans);
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.RefreshSche:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bInTrans);
        }
    }
    /// <summary>
    /// Adds one schedule row for this task on the current database with its planned time; the new
    /// SchNo comes from the system id generator.
    /// </summary>
    private void _AddFileBKTask(int TaskId, DateTime NextTime)
    {
        // 添加最近一次的计划到计划表
        int schNo = DBHelper.GetSysId(st, CESEnum_SysId.SysIdSchNo, 1);
        BOTable t = this.SubTable("ES_TaskSche");
        // The new system id is the value and the old (key) value of row 0.
        t.SetFldValue("SchNo", schNo, schNo, 0);
        t.SetFldValue("TaskId", TaskId);
        t.SetFldValue("Db", st.db);
        t.SetFldValue("PTime", NextTime);
        // Only SchNo, TaskId and PTime are named in this column list.
        bool ret = t.Add2DB(-1, "SchNo,TaskId,PTime");
        if (!ret)
        {
            this.ThrowError(t.ErrInfo);
        }
    }
    

    /// <summary>
    /// Adds when RecTaskId is 0 and updates otherwise, then requeues the next run. All of this
    /// shares one transaction, so a failure at any step returns false and nothing is committed.
    /// </summary>
    public bool Save(ref ESLogBKPlan plan)
    {
        bool bInTrans = false;
        try
        {
            this.ClearValuesAndFilter();

            BeginTrans(ref bInTrans);

            if (plan.RecTaskId == 0)//Add
            {
                this._AddItem(plan);
            }
            else//Update
            {
                this._UpdateItem(plan);
            }
            // Runs after the add, so for a new plan it uses the TaskId that _AddItem has just
            // assigned.
            this._AddSubTask(plan.TaskId, plan.Schedule);

            return CommitTrans(ref bInTrans);
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.Save:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bInTrans);
        }
    }
    /// <summary>
    /// Takes a new TaskId from the system id generator before any row is filled, because all three
    /// tables key on it.
    /// </summary>
    private void _AddItem(ESLogBKPlan value)
    {
        int autoTaskId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdAutoTaskId);
        value.TaskId = autoTaskId;
        this._SetMainItemByIdx(value);
        this._SetAutoTaskItemByIdx(value);
        this._SetAppItemByIdx(value);
        if (!Add(true))
        {
            this.ThrowError(ErrInfo);
        }
        // Reloads the plan after the insert and then writes an operation log entry naming the
        // task.
        value.RefreshByDB_();
        ESLogItem logItem = new ESLogItem(ResourceExternal.Name(54520),
            ResourceExternal.ErrMsg(54521, value.TaskName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
        mgrSySLog.Add(logItem);
    }
    /// <summary>
    /// Writes the same three tables as _AddItem but keeps the plan's existing TaskId and CreTime.
    /// </summary>
    private void _UpdateItem(ESLogBKPlan value)
    {
        //---update
        this._SetMainItemByIdx(value);
        this._SetAutoTaskItemByIdx(value);
        this._SetAppItemByIdx(value);
        if (!Update(true))
        {
            this.ThrowError(ErrInfo);
        }
        //Update done
        ESLogItem logItem = new ESLogItem(ResourceExternal.Name(54522),
            ResourceExternal.ErrMsg(54523, value.TaskName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
        mgrSySLog.Add(logItem);
    }

    /// <summary>
    /// Returns true when no backup-log auto task has this name. A false result can mean either that
    /// the name is taken or that an error occurred, which ErrInfo tells apart.
    /// </summary>
    public bool CheckUnique(string taskName)
    {
        try
        {
            this.ClearValuesAndFilter();

            BOTable tableAutoTask = this.SubTable("ES_AutoTask");
            tableAutoTask.SetFilter("TaskName", taskName);
            tableAutoTask.SetFilter("TaskType", (int)CESEnum_AutoTaskType.BackupLog);
            bool bRet = tableAutoTask.GetOne("taskId");
            if (!bRet)
            {
                this.ThrowError(tableAutoTask.ErrInfo);
            }
            return tableAutoTask.RecordNum == 0;
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.CheckUnique:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    /// <summary>
    /// Pending schedule rows are removed by hand because the schedule table's foreign key does not
    /// cascade; the main-row delete then cascades to the auto task and application rows.
    /// </summary>
    public bool Delete(ESLogBKPlan bkPlan)
    {
        bool bInTrans = false;
        try
        {
            this.ClearValuesAndFilter();

            BeginTrans(ref bInTrans);

            //删除计划下的所有计划调度
            _DelOldFileBKTask(bkPlan.TaskId);
            //删除协议本身
            MainTable.SetFilter("TaskId", bkPlan.TaskId);
            bool bRet = Delete(true, false, true);
            if (!bRet)
            {
                this.ThrowError(ErrInfo);
            }
            // The operation log entry is written only after the commit succeeds, so a rolled-back
            // delete is never logged.
            bRet = CommitTrans(ref bInTrans);
            if (!bRet)
                return false;
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(54524),
                ResourceExternal.ErrMsg(54525, bkPlan.TaskName),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            mgrSySLog.Add(logItem);
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.Delete:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bInTrans);
        }
    }

    /// <summary>
    /// Runs one backup right away. Exports come first, clearing only after every export has
    /// succeeded, so logs are never cleared unless they were written to a file; any failure returns
    /// false at once, which leaves files already written in place.
    /// </summary>
    public bool Exec(ESLogBKPlan bkPlan)
    {
        ClearErr(); 

        try
        {
            // A plan with no applications or no path counts as success: nothing is created and no
            // log entry is written.
            if (string.IsNullOrEmpty(bkPlan.AppIds))
            {
                return true;
            }
            if (string.IsNullOrEmpty(bkPlan.Path))
            {
                return true;
            }

            DateTime dtNow = DateTime.Now;
            // The folder name is prefix plus the 14-digit yyyyMMddHHmmss run time, the exact form
            // _isValidBkDir later accepts for pruning.
            string path = Path.Combine(bkPlan.Path, prefix + dtNow.ToString("yyyyMMddHHmmss"));

            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }

            //获取应用列表
            ESApplicationRepo repoApp = new ESApplicationRepo();
            repoApp.Connect(st);
            cESApplications cApps = repoApp.GetAll();
            if (cApps == null)
            {
                this.SetErr(repoApp.ErrInfo);
                return false;
            }


            //初始化公共日志对象
            ESLogRepo repoOptLog = new ESLogRepo();
            ESLoginLogRepo repoLoginLog = new ESLoginLogRepo();
            ESImQ repoIm = new ESImQ();
            ESMailQ repoMail = new ESMailQ();
            ESSmsQ repoSms = new ESSmsQ();

            //导出所有应用、指定应用的日志信息
            string[] apps = bkPlan.AppIds.Split(',');

            Dictionary<string, int> appDic = new Dictionary<string, int>();
            CESTypeConnState cst = st;
            // Ids missing from the application list are skipped. A non-numeric id throws, and two
            // ids sharing one Db make appDic.Add throw; the catch turns either into a false
            // return.
            for (int i = 0; i < apps.Length; i++)
            {
                if (cApps.ContainsId(int.Parse(apps[i])))
                {
                    cESApplication app = cApps.ItemById(int.Parse(apps[i]));
                    // Each log repository is reconnected to the current application's database
                    // before use.
                    cst.db = app.Db;
                    appDic.Add(app.Db, app.AppId);
                    if (bkPlan.OptLogEnable)
                    {
                        // All files of one run share dtNow, so their timestamps match the folder
                        // name.
                        string fn = string.Format("{0}{1}_{2}.txt", optPrefix, app.Db, dtNow.ToString("yyyyMMddHHmmss"));
                        repoOptLog.Connect(cst);
                        if (!repoOptLog.SaveLog(Path.Combine(path, fn)))
                        {
                            this.SetErr(repoOptLog.ErrInfo);
                            return false;
                        }
                    }

                    if (bkPlan.LoginLogEnable)
                    {
                        string fn = string.Format("{0}{1}_{2}.txt", loginPrefix, app.Db, dtNow.ToString("yyyyMMddHHmmss"));
                        repoLoginLog.Connect(cst);
                        if (!repoLoginLog.SaveLog(Path.Combine(path, fn)))
                        {
                            this.SetErr(repoLoginLog.ErrInfo);
                            return false;
                        }
                    }

                    if (bkPlan.ImLogEnable)
                    {
                        string fn = string.Format("{0}{1}_{2}.txt", imPrefix, app.Db, dtNow.ToString("yyyyMMddHHmmss"));
                        repoIm.Connect(cst);
                        if (!repoIm.SaveIm2Txt(Path.Combine(path, fn), app.AppId))
                        {
                            this.SetErr(repoIm.ErrInfo);
                            return false;
                        }
                    }
                    if (bkPlan.MailLogEnable)
                    {
                        string fn = string.Format("{0}{1}_{2}.txt", mailPrefix, app.Db, dtNow.ToString("yyyyMMddHHmmss"));
                        repoMail.Connect(cst);
                        using (IESRecordset rs = repoMail.GetAllMail(0))
                        {
                            if (!repoMail.ExportToTxt(Path.Combine(path, fn), rs))
                            {
                                this.SetErr(repoMail.ErrInfo);
                                return false;
                            }
                        }
                    }
                    if (bkPlan.SmsLogEnable)
                    {
                        string fn = string.Format("{0}{1}_{2}.txt", smsPrefix, app.Db, dtNow.ToString("yyyyMMddHHmmss"));
                        repoSms.Connect(cst);
                        repoSms.WriteSms(Path.Combine(path, fn), CESEnum_SmState.smAll, app.AppId);
                        if (repoSms.ErrNumber != 0)
                        {
                            this.SetErr(repoSms.ErrInfo);
                            return false;
                        }
                    }
                }
            }

            // Clearing covers only applications whose logs were exported above, which appDic
            // records by Db together with their AppId.
            if (bkPlan.ClearLog && appDic.Count > 0)
            {
                foreach (string db in appDic.Keys)
                {
                    cst.db = db;
                    if (bkPlan.OptLogEnable)
                    {
                        //清空应用日志
                        repoOptLog.Connect(cst);
                        if (!repoOptLog.ClearLog(false))
                        {
                            this.SetErr(repoOptLog.ErrInfo);
                            return false;
                        }
                    }

                    if (bkPlan.LoginLogEnable)
                    {
                        //清空应用登录日志
                        repoLoginLog.Connect(cst);
                        if (!repoLoginLog.ClearLog())
                        {
                            this.SetErr(repoLoginLog.ErrInfo);
                            return false;
                        }
                    }

                    if (bkPlan.ImLogEnable)
                    {
                        //清空消息日志
                        repoIm.Connect(cst);
                        // Messages are cleared in two passes, succeeded and then failed, so
                        // messages in any other send state are kept.
                        CESType_ImFilter cmImFilter1 = new CESType_ImFilter();
                        cmImFilter1.Target = CESEnum_ImQTarget.all;
                        cmImFilter1.State = CESEnum_ImQSendState.succ;
                        if (!repoIm.ClearIm(cmImFilter1,appDic[db]))
                        {
                            this.SetErr(repoIm.ErrInfo);
                            return false;
                        }
                        cmImFilter1.State = CESEnum_ImQSendState.err;
                        if (!repoIm.ClearIm(cmImFilter1, appDic[db]))
                        {
                            this.SetErr(repoIm.ErrInfo);
                            return false;
                        }
                    }

                    if (bkPlan.MailLogEnable)
                    {
                        //清空邮件日志
                        repoMail.Connect(cst);
                        // The -1 argument is passed as it stands to ClearSent together with the
                        // application's id.
                        if (!repoMail.ClearSent(appDic[db], -1))
                        {
                            this.SetErr(repoMail.ErrInfo);
                            return false;
                        }
                    }
                    if (bkPlan.SmsLogEnable)
                    {
                        //清空短信日志
                        repoSms.Connect(cst);
                        // As with messages, only succeeded and failed SMS records are deleted, one
                        // state per call.
                        cCESType_FilterSmQ filter = new cCESType_FilterSmQ();
                        filter.AppId = appDic[db];
                        filter.State = CESEnum_SmState.smSucc;
                        if (!repoSms.Delete(filter))
                        {
                            this.SetErr(repoSms.ErrInfo);
                            return false;
                        }
                        filter.State = CESEnum_SmState.smFail;
                        if (!repoSms.Delete(filter))
                        {
                            this.SetErr(repoSms.ErrInfo);
                            return false;
                        }
                    }
                }
            }

            //删除超出保存时间的备份文件
            if (bkPlan.DelOld)
            {
                // Pruning runs last, after the new folder exists. The new folder's timestamp is
                // the current time, so it is never older than the cutoff.
                _DelOldFile(bkPlan);
            }

            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(54526),
                ResourceExternal.ErrMsg(54527, bkPlan.TaskName),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            mgrSySLog.Add(logItem);

            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESLogBKPlanRepo.Exec:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// Computes a cutoff from DelNum and DelUnit, then recursively deletes each folder directly
    /// under Path that is older than the cutoff and is named like a backup folder. For example,
    /// DelUnit 1 with DelNum 2 gives a cutoff 14 days back.
    /// </summary>
    private void _DelOldFile(ESLogBKPlan bkPlan)
    {
        DateTime dtSave = DateTime.MinValue;
        // A DelUnit other than 0, 1 or 2 leaves the cutoff at DateTime.MinValue, so no folder is
        // older and nothing is deleted.
        switch (bkPlan.DelUnit)
        {
            case 0: //day
                DateTime dtNow0 = DateTime.Now;
                dtSave = dtNow0.AddDays(-1 * bkPlan.DelNum);
                break;
            case 1: //week
                DateTime dtNow1 = DateTime.Now;
                dtSave = dtNow1.AddDays(-1 * bkPlan.DelNum * 7);
                break;
            case 2: //month
                dtSave = DateTime.Now.AddMonths(-1 * bkPlan.DelNum);
                break;
        }
        foreach (string d in Directory.GetDirectories(bkPlan.Path))
        {
            DirectoryInfo dir = new DirectoryInfo(d);
            // Age comes from the folder's last write time, not from the timestamp in its name; the
            // name check only stops unrelated folders from being removed.
            if (dir.LastWriteTime < dtSave && _isValidBkDir(dir.Name))
            {
                dir.Delete(true);
            }
        }
    }
    /// <summary>
    /// Accepts a name that is the prefix followed by exactly 14 digits which also form a valid date
    /// and time.
    /// </summary>
    private bool _isValidBkDir(string dirName)
    {
        string strEndDir = "";
        int index = dirName.LastIndexOf(Path.DirectorySeparatorChar);
        if (index > -1)
        {
            strEndDir = dirName.Remove(index);
        }
        else
        {
            strEndDir = dirName;
        }
        if (strEndDir.StartsWith(prefix))
        {
            // Replace removes every occurrence of the prefix, not just the leading one, before the
            // digits are checked.
            string strEndDir11 = strEndDir.Replace(prefix, "");
            Regex re = new Regex(@"^[0-9]{14}$");

            if (re.IsMatch(strEndDir11))
            {
                // The digits are rebuilt as "yyyy-MM-dd HH:mm:ss" and passed to Pubfunc.IsDate, so
                // 14 digits alone are not enough; they must also form a real date and time.
                string date = "";
                date = strEndDir11.Substring(0, 4);
                date = date + "-" + strEndDir11.Substring(4, 2);
                date = date + "-" + strEndDir11.Substring(6, 2);
                date = date + " " + strEndDir11.Substring(8, 2);
                date = date + ":" + strEndDir11.Substring(10, 2);
                date = date + ":" + strEndDir11.Substring(12, 2);
                if (Pubfunc.IsDate(date))
                {
                    return true;
                }
            }

            return false;
        }
        else
        {
            return false;
        }
    }
    /// <summary>
    /// 删除旧的文件备份任务. 
    /// </summary>
    /// <param name="TaskId"></param>
    private void _DelOldFileBKTask(int TaskId)
    {
        // 删除调度计划表
        BOTable t = this.SubTable("ES_TaskSche");
        t.SetFilter("TaskId", TaskId);
        t.SetFilter("Db", st.db);
        // Only unprocessed entries for this task on the current database are removed, so records
        // of runs already processed are kept. A failure throws, which makes the calling method
        // roll back and return false.
        t.SetFilter("State", (int)ESEnum_SchTaskState.SchTaskState_NotProcessed);
        bool ret = t.Delete(true);
        if (!ret)
        {
            this.ThrowError(t.ErrInfo);
        }
    }


    /// <summary>
    /// 刷新.执行之后需要计算下一次的时间.
    /// 
    /// </summary>
    /// <param name="TaskId"></param>
    /// <param name="schedule"></param>
    private void _AddSubTask(int TaskId, ESSchedule schedule)
    {
        // The auto task repository joins this repository's transaction, so removing the task from
        // its queue and creating the new schedule commit or fail together with the plan save.
        ESAutoTaskRepo repoAT = new ESAutoTaskRepo();
        repoAT.Connect(this.m_oDba);
        repoAT.JoinTrans(this as BaseDBOperator);
        repoAT._RemoveQueue(TaskId);
        // The next run is computed from the current time, not from the last run.
        DateTime dtNextTime = schedule.GetNextTime(DateTime.Now);
        if (!repoAT.NewSche(TaskId, dtNextTime))
        {
            ThrowError(repoAT.ErrInfo);
        }
    }
    #endregion 有关ESLogBKPlan的接口方法

}
