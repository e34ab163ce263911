/*
 * Defines repair-data auto tasks, each an ordered list of steps that name a form (RtId) and an
 * operation, and a repository that stores them in the task main table plus the ES_RepairDataStep
 * sub-table. Save writes a task's steps into sub-table rows, then adds or updates, queues the
 * schedule and logs, all in one transaction. GetOne and GetAll read main rows and attach the step
 * rows that match on TaskId. Execute loads a task and runs RepairRt for each step inside one
 * transaction. Delete and RefreshSche keep the schedule queue in line with the stored task.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

/// <summary>
/// One step of a repair task; StepNo is rewritten from list position on save, and TaskId is filled
/// only when the step is read back.
/// </summary>
public class CESType_RepairDataStep
{
    public int StepNo;
    internal int TaskId;
    public string RtId = "";
    public CesEnum_RepairDataOp Op;

    public CESType_RepairDataStep() { }
}

/// <summary>
/// 修復登錄日尾差任務
/// </summary>
public class ESRepairDataTask : ESAutoTask
{
    /// <summary>
    /// Execute runs the steps in list order, and callers build or reorder a task through this list
    /// directly.
    /// </summary>
    private List<CESType_RepairDataStep> steps = new List<CESType_RepairDataStep>();

    public List<CESType_RepairDataStep> Steps
    {
        get { return this.steps; }
    }

    public int StepCount
    {
        get { return (this.steps.Count); }
    }

    /// <summary>
    /// Returns null instead of throwing when i is at or past the end, e.g. Step(2) on a two-step
    /// task.
    /// </summary>
    public CESType_RepairDataStep Step(int i)
    {
        if (this.steps.Count > i)
        {
            return (this.steps[i]);
        }
        return null;
    }

    public ESRepairDataTask()
    {
        this.TaskType = CESEnum_AutoTaskType.RepairData;
    }

}

public class ESRepairDataTasks : BOList<ESRepairDataTask>
{
    public ESRepairDataTasks() { }
}

public class ESRepairDataTaskRepo : ESAutoTaskRepo
{
    #region Repo interface

    /// <summary>
    /// These new-declared members only forward to the base; a call through an ESAutoTaskRepo
    /// reference reaches the base version directly, which here has the same effect.
    /// </summary>
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
    }

    public new void Connect(IDBAccessor dba)
    {
        base.Connect(dba);
    }

    public new void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
    }

    public new void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
    }

    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
    }

    #endregion

    #region list

    /// <summary>
    /// Adds the step sub-table after the base schema: rows are keyed by TaskId and StepNo, one task
    /// to many steps, and the TaskId foreign key is declared with the cascade delete action. RtId
    /// holds up to 20 characters, and Op is stored as an integer.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();

        // steps
        this.AddSubTable("ES_RepairDataStep", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "TaskId,StepNo");
        this.AddFldInSub("ES_RepairDataStep", "TaskId", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_RepairDataStep", "StepNo", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_RepairDataStep", "RtId", ESDataTypes.eString, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFldInSub("ES_RepairDataStep", "Op", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        this.AddFk("ES_RepairDataStep", "TaskId", "TaskId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    protected override void GetBO_()
    {
        base.GetBO_();
    }

    protected override void SetBO_()
    {
        base.SetBO_();
    }

    /// <summary>
    /// Fills a task from main row aRowIndex, then scans every loaded step row and keeps the rows
    /// whose TaskId equals the task's Id. If GetAll has loaded step rows for tasks 3, 3 and 5,
    /// reading task 3 takes only the first two.
    /// </summary>
    private ESRepairDataTask ReadTask(int aRowIndex = 0)
    {
        ESRepairDataTask task = new ESRepairDataTask();
        ESAutoTask aTask = task;
        this._GetBO0(ref aTask, aRowIndex);

        BOTable subTable = null;
        subTable = this.SubTable("ES_RepairDataStep");

        CESType_RepairDataStep step = null;

        for (int i = 0; i < subTable.RecordNum; i++)
        {
            if (task.Id == subTable.GetFldValue<int>("TaskId", i))
            {
                step = this.ReadStep(i);
                task.Steps.Add(step);
            }
        }
        return (task);
    }

    private CESType_RepairDataStep ReadStep(int aRowIndex)
    {
        BOTable subTable = this.SubTable("ES_RepairDataStep");
        CESType_RepairDataStep step = null;

        step = new CESType_RepairDataStep();

        step.TaskId = subTable.GetFldValue<int>("TaskId", aRowIndex);
        step.StepNo = subTable.GetFldValue<int>("StepNo", aRowIndex);
        step.RtId = subTable.GetFldValue<string>("RtId", aRowIndex);
        step.Op = (CesEnum_RepairDataOp)subTable.GetFldValue<int>("Op", aRowIndex);

        return (step);
    }

    /// <summary>
    /// Clears buffered values and writes the main row plus one sub-table row per step; Add or
    /// Update then persists what is buffered here.
    /// </summary>
    private void WriteTask(ref ESRepairDataTask task)
    {
        this.ClearValues();

        ESAutoTask aTask = task;
        this._SetBO0(ref aTask);

        BOTable subTable = this.SubTable("ES_RepairDataStep");
        CESType_RepairDataStep step = null;

        for (int i = 0; i < task.Steps.Count; i++)
        {
            step = task.Steps[i];

            // regular
            subTable.SetFldValue("TaskId", task.Id, task.Id_0, i);
            // StepNo comes from list position, not from step.StepNo: steps held as 4 and 7 are
            // written as 1 and 2, which keeps the TaskId,StepNo key unique.
            subTable.SetFldValue("StepNo", i + 1, i);

            subTable.SetFldValue("RtId", step.RtId, i);
            subTable.SetFldValue("Op", (int)step.Op, i);
        }
    }

    /// <summary>
    /// Clears earlier values and filters so they cannot narrow this lookup. Returns null when no
    /// row matches.
    /// </summary>
    public ESRepairDataTask GetOne(int taskId)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("TaskId", taskId, "=");

        if (this.GetOne(false, "", "", true) == false)
        {
            return (null);
        }
        ESRepairDataTask task = this.ReadTask(0);
        return (task);
    }

    /// <summary>
    /// Matches TaskName exactly; only row 0 of the result is read.
    /// </summary>
    public ESRepairDataTask GetOne(string taskname)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("TaskName", taskname, "=");

        if (this.GetOne(false, "", "", true) == false)
        {
            return (null);
        }
        ESRepairDataTask task = this.ReadTask(0);
        return (task);
    }

    /// <summary>
    /// The queue entry and the task are removed in one transaction, and the result is the commit's.
    /// A failed delete returns false; an exception records 87502. EndTrans runs on every path.
    /// </summary>
    public bool Delete(int id)
    {
        bool checkAuth = false;

        try
        {
            this.ClearFilter();
            this.BeginTrans(ref checkAuth);

            this._RemoveQueue(id);

            this.MainTable.SetFilter("TaskId", id, "=");
            if (this.Delete(true, true, true) == false)
            {
                return (false);
            }

            // action log
            this.LogAction(87500, this.GetErrMsg(87501, id.ToString()), CESEnum_AppNo.AdminConsole, CESEnum_LogType.UserOperation);

            // commit
            return (this.CommitTrans(ref checkAuth));
        }
        catch (Exception x)
        {
            this.SetErr(87502, (CESEnum_ErrType)(-1), x.Message);
            return (false);
        }
        finally
        {
            this.EndTrans(checkAuth);
        }
    }

    /// <summary>
    /// isNew is read before WriteTask so that the choice between Add and Update follows the stored
    /// state. After a successful write, _InitQueue queues the task before logging and commit, and
    /// an exception records 87507.
    /// </summary>
    public bool Save(ref ESRepairDataTask x)
    {
        bool checkAuth = false;

        try
        {
            // 是否是新增庫檔
            bool isNew = !x.ExistsInDB;

            this.WriteTask(ref x);

            bool rtn = false;

            this.BeginTrans(ref checkAuth);

            if (isNew)
            {
                rtn = this.Add(true, "", true);
            }
            else
            {
                rtn = this.Update(true);
            }

            if (rtn == false)
            {
                return (false);
            }

            this._InitQueue(x);

            // action log
            this.LogAction(isNew ? 87503 : 87504, this.GetErrMsg(isNew ? 87505 : 87506, x.Name), (CESEnum_AppNo)this.st.loginInfo.appNo, CESEnum_LogType.UserOperation);

            // commit
            return (this.CommitTrans(ref checkAuth));
        }
        catch (Exception x_1)
        {
            this.SetErr(87507, (CESEnum_ErrType)(-1), x_1.Message);
            return (false);
        }
        finally
        {
            this.EndTrans(checkAuth);
        }
    }

    /// <summary>
    /// The old queue entry is removed before the next time is computed, so it is not left beside
    /// the new one. Errors are recorded and return false.
    /// </summary>
    public bool RefreshSche(ESRepairDataTask plan)
    {
        try
        {
            this._RemoveQueue(plan.Id);
            DateTime lastTime = this.GetLastPTime(plan.Id);

            DateTime nextTime = plan.Schedule.GetNextTime(lastTime);
            // add - 予約時間非常接近或小於現在，則不再准時列入本次，改為下一次
            if (nextTime < DateTime.Now)
            {
                // For example, a daily task last run three days ago yields a time that has already
                // passed, so the next slot is counted from now instead.
                nextTime = plan.Schedule.GetNextTime(DateTime.Now);
            }
            return (this.NewSche(plan.Id, nextTime));
        }
        catch (Exception e)
        {
            this.SetErr(e);
            return (false);
        }
    }

    /// <summary>
    /// Loads Id, Name and TaskType into main row 0 for the table's unique check. msg is set only on
    /// failure.
    /// </summary>
    public bool CheckUnique(ESRepairDataTask x, ref string msg)
    {
        // 設定欄位值
        this.ClearValues();

        this.MainTable.SetFldValue("TaskId", x.Id, x.Id_0);
        this.MainTable.SetFldValue("TaskName", x.Name, x.Name_0);
        this.MainTable.SetFldValue("TaskType", (int)x.TaskType, (int)x.TaskType);

        // 做驗證
        bool ok = this.MainTable.CheckUnique(0);

        // log
        if (ok == false)
        {
            msg = this.MainTable.ErrDescription;
        }

        // ret
        return (ok);
    }

    /// <summary>
    /// Lists tasks whose TaskType equals 13. Returns null if the query fails and an empty
    /// collection if none match.
    /// </summary>
    public ESRepairDataTasks GetAll()
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("TaskType", 13, "=");

        if (this.GetList(true, false) == false)
        {
            return (null);
        }

        ESRepairDataTask task = null;
        ESRepairDataTasks result = new ESRepairDataTasks();

        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            task = this.ReadTask(i);
            result.Add(task.Name, task, task.Id);
        }
        return (result);
    }

    #endregion

    #region Execute

    /// <summary>
    /// 執行計畫
    /// </summary>
    /// <param name="id">記畫 ID</param>
    /// <param name="task">ref:任務</param>
    /// <returns>執行成功或失敗</returns>
    public bool Execute(int id, ref ESRepairDataTask task)
    {
        task = null;

        // 讀取計畫
        ESRepairDataTask rta = this.GetOne(id);
        if (rta == null)
        {
            return (false);
        }

        // 若無個體就視為已經被刪除
        if (rta.Steps.Count == 0)
        {
            return (true);
        }

        task = rta;

        bool checkAuth = false;
        try
        {
            // All steps share one transaction, so an exception in any RepairRt call rolls back the
            // whole run and returns false.
            this.BeginTrans(ref checkAuth);

            foreach (CESType_RepairDataStep step in rta.Steps)
            {
                this.RepairRt(step.RtId, step.Op);
            }
            return (this.CommitTrans(ref checkAuth));
        }
        catch (Exception x)
        {
            this.SetErr("Error in ESRepairDataTaskRepo.Execute: " + x.Message, CESEnum_ErrType.Customed, "");
            this.RollbackTrans(ref checkAuth);
            return (false);
        }
        finally
        {
            this.EndTrans(checkAuth);
        }
    }

    /// <summary>
    /// Loads the form's table schemas under the filter, checks whether the form has a workflow, and
    /// collects orphan records into s. RepairRepCase runs only when s is non-empty; it receives
    /// true for the delete flag when op is Del.
    /// </summary>
    private void RepairRt(string rtName, CesEnum_RepairDataOp op)
    {
        CESType_FilterRtTable filter = new CESType_FilterRtTable();
        filter.CreatedOnly = true;  // i.e. 尾差檔
        filter.RtId = rtName;
        ESRtTableRepo tb = new ESRtTableRepo();
        tb.Connect(this.st);
        ESRtTables tbSchemas = tb.GetAll(filter, true, false, false, false);

        cWorkflowRepo wfrepo = new cWorkflowRepo();
        wfrepo.Connect(this.st);
        bool hasWorkflow = wfrepo.HasWorkflow(rtName);

        // check for orphan records
        string s = "";
        DBHelper.CheckTmpMissingData(this.st, tbSchemas, ref s);

        if (!string.IsNullOrEmpty(s))
        {
            // for each lost record, delete if no real data, or move tmp-data into rm
            DBHelper.RepairRepCase(this.st, rtName, tbSchemas, s, op == CesEnum_RepairDataOp.Del, hasWorkflow);
        }
    }

    #endregion
}
