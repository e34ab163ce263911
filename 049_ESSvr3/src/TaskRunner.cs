/*
 * Runs scheduled automatic tasks one at a time from the ES_TaskSche table. LoadTask finds the
 * earliest pending schedule row across the system database and every application database, and
 * stores it in currentTask. ExecuteTask then runs that row by its task type, writes the outcome
 * back, logs it, and in its finally block queues the next run through ScheduleNext. ExecuteTask
 * reads only currentTask, so LoadTask must run first; with nothing loaded, ExecuteTask does
 * nothing and returns true. Errors go through the inherited m_err, and database writes go through
 * m_oDba, with an explicit CommitTrans after each step.
 */
using System;
using CLDBCommon;
using EsWeb.Utility;

class TaskRunner: BaseDBOperator {
    /// <summary>
    /// One pending row from the union built by QueryPendingTasks: schedule number, task id and
    /// type, planned time, database name and application id (AppId is 0 for the system database).
    /// </summary>
    private class TaskRecord {
        public int ScheduleNo;
        public int TaskId;
        public CESEnum_AutoTaskType TaskType;
        public DateTime PlanTime;
        public string DbName;
        public int AppId;
    }
    /// <summary>
    /// The task that LoadTask loaded most recently; null when nothing is pending or the last read
    /// failed. ExecuteTask and both properties read it, and ReadNextTask replaces it.
    /// </summary>
    private TaskRecord currentTask;
    /// <summary>
    /// Created on first use by the BK, RS or IDT branches and kept for later calls, so its
    /// connection is made with the connection state current at that first use.
    /// </summary>
    private ESWebBook webBook;
    /// <summary>
    /// Planned time of the loaded task as an OLE Automation date (a double), or 0 when no task is
    /// loaded.
    /// </summary>
    public double PlanTimeOle
	{
		get
		{
            if (currentTask == null) return 0;
            return  currentTask.PlanTime.ToOADate();
		}
	}
	/// <summary>
	/// Database of the loaded task, or an empty string when none is loaded.
	/// </summary>
	public string DbName
	{
		get
		{
            if (currentTask == null) return "";
			return currentTask.DbName;
		}
	}

    /// <summary>
    /// Loads the next pending task into currentTask and returns the number of pending rows
    /// ReadNextTask saw, or 0 on error. With restart false and a task already loaded, the search
    /// starts at that task's PlanTime and skips its ScheduleNo, so tasks sharing the same time are
    /// still found. Otherwise the search starts at midnight today with exclusion 0.
    /// </summary>
    public int LoadTask(bool restart)
    {
        base.ClearErr();
        if (!restart&&currentTask != null)
        {
            return ReadNextTask(currentTask.PlanTime, currentTask.ScheduleNo);
        }
        return ReadNextTask(DateTime.Today, 0);
    }

    /// <summary>
    /// Runs currentTask and returns false if any step reported an error or an exception was caught.
    /// affected is always 0 on return, because it is reset after each repository call that writes
    /// to it. newCaseIds receives the case results from BK tasks. The finally block runs even after
    /// the return inside try, so ScheduleNext and the error notice happen on both the success and
    /// the failure path.
    /// </summary>
    public bool ExecuteTask(ref int affected,ref string newCaseIds)
	{
		base.ClearErr();
        newCaseIds = "";
		affected = 0;
        // result turns false only where m_err is set. succeeded decides the State written back.
        // They can differ: with a feature count of 0 or less, result stays true but State becomes
        // 2.
        bool result = true;
        // The starting point for the next run. It is later raised to PlanTime if the plan lies in
        // the future, then moved forward by the task's Schedule.GetNextTime. A branch that stops
        // before GetNextTime leaves it at this starting value, and ScheduleNext queues the next
        // run at that time.
        DateTime nextTime = DateTime.Now;
		// Recipient of the error notice in the finally block. It stays 0 unless a branch sets it
		// from the plan or query, or to 1.
		int creatorId = 0;
		if (currentTask != null)
		{
            try
            {
                // Marks the row with State 2 and an interim message, and commits, before the task
                // runs. From then on the row no longer matches the State=0 filter in
                // QueryPendingTasks, so it is not loaded again, even if the run throws.
                cESParams keyParams = new cESParams();
                keyParams.SetInt(0, "SchNo", currentTask.ScheduleNo, false, null);
                cESParams valueParams = new cESParams();
                valueParams.SetInt(0, "State", 2, false, null);
                valueParams.SetText(1, "Msg", ResourceExternal.LoadResString(54618, ""), false, false, null);
                valueParams.SetDate(2, "ETime", DateTime.Now, false, null);
                m_oDba.UpdateTable("ES_TaskSche", valueParams, keyParams, null, null, null);
                m_oDba.CommitTrans();
                bool succeeded = false;
                if (currentTask.PlanTime > nextTime)
                	nextTime = currentTask.PlanTime;
                string message = "";
                string title = "";
                string remindName = "";
                // EX runs a plan from ESBKPlanRepo, connected without a database name. It is the
                // one of the three branches (with RT and LOGBK) that does not check the login's
                // feature count first.
                if (currentTask.TaskType == CESEnum_AutoTaskType.EX)
                {
                    title = ResourceExternal.LoadResString(54613, "");
                    ESBKPlanRepo eSBKPlanRepo = new ESBKPlanRepo();
                    eSBKPlanRepo.Connect(m_oConnState, "", "");
                    cESBKPlan plan = eSBKPlanRepo.GetOne(currentTask.TaskId);
                    if (plan == null)
                    {
                        message = $" error:({eSBKPlanRepo.ErrNumber}){eSBKPlanRepo.ErrDescription}";
                        result = false;
                        m_err.SetError(message, CESEnum_ErrType.AG);
                    }
                    else
                    {
                        // creatorId is fixed at 1 here rather than taken from the plan.
                        creatorId = 1;
                        succeeded = eSBKPlanRepo.Exec(plan);
                        if (!succeeded)
                        {
                            message = $"{plan.TaskName}: error:({eSBKPlanRepo.ErrNumber}){eSBKPlanRepo.ErrDescription}";
                            result = false;
                            m_err.SetError(message, CESEnum_ErrType.AG);
                        }
                        else
                        {
                            message = plan.TaskName + ": succeeded.";
                        }
                        nextTime = plan.Schedule.GetNextTime(nextTime);
                    }
                }
                else if (currentTask.TaskType == CESEnum_AutoTaskType.BK)
                {
                    title = ResourceExternal.LoadResString(54614, "");
                    // A feature count of 0 or less skips the task. The message comes from resource
                    // 54619, but succeeded stays false, so the row ends with State 2 while result
                    // stays true and m_err is not set.
                    if (m_oConnState.loginInfo.feature <= 0)
                    {
                        message = ResourceExternal.LoadResString(54619, "");
                    }
                    else
                    {
                        ESAFPlanRepo eSAFPlanRepo = new ESAFPlanRepo();
                        eSAFPlanRepo.Connect(m_oConnState, currentTask.DbName, "");
                        ESAFPlan oPlan = eSAFPlanRepo.GetOnePlan(currentTask.TaskId);
                        if (oPlan == null)
                        {
                            message = $" GetOne error:({eSAFPlanRepo.ErrNumber}){eSAFPlanRepo.ErrDescription}";
                            result = false;
                            m_err.SetError(message, CESEnum_ErrType.AG);
                        }
                        else
                        {
                            if (webBook == null)
                            {
                                webBook = new ESWebBook();
                                webBook.conn(m_oConnState);
                            }
                            creatorId = oPlan.CreatorId;
                            // Plans whose name starts with "tmp_dgn_fill" are fill plans. Any
                            // other plan creates one case per comma-separated template id in
                            // RtIds, all as oPlan.UserId, with TempSave taken from the plan.
                            if (!oPlan.Name.StartsWith("tmp_dgn_fill"))
                            {
                                string caseResult = "";
                                string[] rtIds = oPlan.RtIds.Split(new char[1]
                                {
                                    ','
                                });
                                // Each case appends a line to message, and each failure sets m_err
                                // and result. succeeded ends up reflecting only the last id, and
                                // that is what decides the row's State. For example, RtIds "3,5"
                                // where 3 fails and 5 succeeds gives State 1 but result false.
                                for (int i = 0; i < rtIds.Length; i++)
                                {
                                    succeeded = webBook.NewCase(currentTask.DbName, rtIds[i], oPlan.UserId, ref caseResult, "", currentTask.AppId, oPlan.ValidNotNull, oPlan.TempSave, false, 0);
                                    if (succeeded)
                                    {
                                        message = message + oPlan.Name + ": new case " + rtIds[i] + " succeeded. \n";
                                    }
                                    else
                                    {
                                        message = message + oPlan.Name + ": new case " + rtIds[i] + " error:(" + webBook.errNumber() + ")" + webBook.errDesc() + "\n";
                                        result = false;
                                        m_err.SetError(message, CESEnum_ErrType.AG);
                                    }
                                    // Each case result is passed, success or not, to
                                    // Pubfunc.f_appItemToList along with newCaseIds by ref and the
                                    // "|||||" separator.
                                    Pubfunc.f_appItemToList(caseResult, ref newCaseIds, "|||||", false);
                                }
                            }
                            else
                            {
                                // When the fill plan names no users, the user list is taken from
                                // cTmpRepo.GetAllByUserAuth for the plan's RtIds. The connection
                                // uses the task's database and app, with userId 1.
                                if (string.IsNullOrWhiteSpace(oPlan.UserIds))
                                {
                                    cTmpRepo cTmpRepo = new cTmpRepo();
                                    CESTypeConnState connState = m_oConnState;
                                    connState.db = currentTask.DbName;
                                    connState.loginInfo.appId = currentTask.AppId;
                                    connState.loginInfo.userId = 1;
                                    cTmpRepo.Connect(connState, "", "");
                                    oPlan.UserIds = cTmpRepo.GetAllByUserAuth(oPlan.RtIds);
                                }
                                // If the user list is still blank after that lookup, nothing runs:
                                // message stays empty and succeeded false, so the row gets State 2
                                // with no error raised.
                                if (!string.IsNullOrWhiteSpace(oPlan.UserIds))
                                {
                                    string fillResult = "";
                                    // FillType 1 hands the whole plan to
                                    // SessionManager.NewCaseNotify. Any other FillType creates one
                                    // case per user id, passing the full RtIds string as the
                                    // template and TempSave false.
                                    if (oPlan.FillType == 1)
                                    {
                                        SessionManager sessionManager = new SessionManager();
                                        CESTypeConnState connState = m_oConnState;
                                        connState.db = currentTask.DbName;
                                        connState.loginInfo.appId = currentTask.AppId;
                                        connState.loginInfo.userId = 1;
                                        sessionManager.Connect(connState, "", "");
                                        if (!sessionManager.NewCaseNotify(oPlan))
                                        {
                                            succeeded = false;
                                            result = false;
                                            m_err.SetError(sessionManager.ErrInfo);
                                            message = $"{oPlan.Name}: error:({sessionManager.ErrNumber}){sessionManager.ErrDescription}";
                                        }
                                        else
                                        {
                                            succeeded = true;
                                            message = oPlan.Name + ": succeeded.";
                                        }
                                    }
                                    else
                                    {
                                        string[] userIds = oPlan.UserIds.Split(new char[1]
                                        {
                                            ','
                                        });
                                        foreach (string userId in userIds)
                                        {
                                            // Convert.ToInt32 throws on a user id that is not
                                            // numeric. The outer catch then ends the run, and the
                                            // row keeps the State 2 written before execution.
                                            succeeded = webBook.NewCase(currentTask.DbName, oPlan.RtIds, Convert.ToInt32(userId), ref fillResult, "", currentTask.AppId, oPlan.ValidNotNull, false, false, 0);
                                            if (succeeded)
                                            {
                                                message = message + oPlan.Name + ": new case " + oPlan.RtIds + " succeeded. \n";
                                            }
                                            else
                                            {
                                                message = message + oPlan.Name + ": new case " + oPlan.RtIds + " error:(" + webBook.errNumber() + ")" + webBook.errDesc() + "\n";
                                                result = false;
                                                m_err.SetError(message, CESEnum_ErrType.AG);
                                            }
                                            Pubfunc.f_appItemToList(fillResult, ref newCaseIds, "|||||", false);
                                        }
                                    }
                                }
                            }
                            // Set only when the plan was found, so a failed GetOnePlan leaves
                            // nextTime at its starting value.
                            nextTime = oPlan.Schedule.GetNextTime(nextTime);
                        }
                    }
                }
                else
                {
                    // ER runs a scheduled query through ESQryRepo under the task's database and
                    // app with userId 1. The query object from QrySchedule supplies the creator,
                    // the name and the schedule.
                    if (currentTask.TaskType == CESEnum_AutoTaskType.ER)
                    {
                        title = ResourceExternal.LoadResString(54615, "");
                        if (m_oConnState.loginInfo.feature <= 0)
                        {
                            message = ResourceExternal.LoadResString(54619, "");
                        }
                        else
                        {
                            ESQryRepo eSQryRepo = new ESQryRepo();
                            cESQry cESQry = null;
                            CESTypeConnState connState = m_oConnState;
                            connState.db = currentTask.DbName;
                            connState.loginInfo.appId = currentTask.AppId;
                            connState.loginInfo.userId = 1;
                            eSQryRepo.Connect(connState, "", "");
                            succeeded = eSQryRepo.QrySchedule(currentTask.TaskId, ref affected, ref cESQry);
                            // The count QrySchedule wrote into affected is discarded, so callers
                            // never see it.
                            affected = 0;
                            creatorId = cESQry.CreUid;
                            if (!succeeded)
                            {
                                message = $"{cESQry.Name}: error:({eSQryRepo.ErrNumber}){eSQryRepo.ErrDescription}";
                                result = false;
                                m_err.SetError(message, CESEnum_ErrType.AG);
                            }
                            else
                            {
                                message = cESQry.Name + ": succeeded.";
                            }
                            nextTime = cESQry.Schedule.GetNextTime(nextTime);
                        }
                    }
                    else if (currentTask.TaskType == CESEnum_AutoTaskType.RT)
                    {
                        // RT runs ESDelTaskRepo.Execute with the task's database and app, without
                        // overriding userId and without a feature check. The returned task object
                        // gives the name and schedule.
                        title = ResourceExternal.LoadResString(54616, "");
                        ESDelTaskRepo eSDelTaskRepo = new ESDelTaskRepo();
                        ESDelTask esdelTask = null;
                        CESTypeConnState connState = m_oConnState;
                        connState.db = currentTask.DbName;
                        connState.loginInfo.appId = currentTask.AppId;
                        eSDelTaskRepo.Connect(connState, "", "");
                        succeeded = eSDelTaskRepo.Execute(currentTask.TaskId, ref esdelTask);
                        creatorId = 1;
                        if (!succeeded)
                        {
                            message = $"{esdelTask.Name}: error:({eSDelTaskRepo.ErrNumber}){eSDelTaskRepo.ErrDescription}";
                            result = false;
                            m_err.SetError(message, CESEnum_ErrType.AG);
                        }
                        else
                        {
                            message = esdelTask.Name + ": succeeded.";
                        }
                        nextTime = esdelTask.Schedule.GetNextTime(nextTime);
                    }
                    else if (currentTask.TaskType == CESEnum_AutoTaskType.TMPSMARTREMIND)
                    {
                        title = "Tmp-Smart-Remind";
                        if (m_oConnState.loginInfo.feature <= 0)
                        {
                            message = ResourceExternal.LoadResString(54619, "");
                        }
                        else
                        {
                            cTmpRmdRepo cTmpRmdRepo = new cTmpRmdRepo();
                            cTmpRmd ctmpRmd = null;
                            CESTypeConnState connState = m_oConnState;
                            connState.db = currentTask.DbName;
                            connState.loginInfo.appId = currentTask.AppId;
                            connState.loginInfo.userId = 1;
                            cTmpRmdRepo.Connect(connState, "", "");
                            // Same pattern as ER, through cTmpRmdRepo. The creator and schedule
                            // come from the returned ctmpRmd, and affected is reset to 0 again.
                            succeeded = cTmpRmdRepo.QrySchedule(currentTask.TaskId, ref affected, ref ctmpRmd);
                            affected = 0;
                            creatorId = ctmpRmd.CreUid;
                            if (!succeeded)
                            {
                                // remindName is never assigned, so the error text here starts with
                                // an empty name.
                                message = $"{remindName}: error:({cTmpRmdRepo.ErrNumber}){cTmpRmdRepo.ErrDescription}";
                                result = false;
                                m_err.SetError(message, CESEnum_ErrType.AG);
                            }
                            else
                            {
                                message = ctmpRmd.RmdName + ": succeeded.";
                            }
                            nextTime = ctmpRmd.Schedule.GetNextTime(nextTime);
                        }
                    }
                    else if (currentTask.TaskType == CESEnum_AutoTaskType.AC || currentTask.TaskType == CESEnum_AutoTaskType.GC)
                    {
                        title = ResourceExternal.LoadResString(54617, "");
                        if (m_oConnState.loginInfo.feature <= 0)
                        {
                            message = ResourceExternal.LoadResString(54619, "");
                        }
                        else
                        {
                            ESSyncLdap eSSyncLdap = null;
                            ESSyncLdapRepo eSSyncLdapRepo = new ESSyncLdapRepo();
                            CESTypeConnState connState = m_oConnState;
                            connState.db = currentTask.DbName;
                            connState.loginInfo.appId = currentTask.AppId;
                            connState.loginInfo.userId = 1;
                            eSSyncLdapRepo.Connect(connState, "", "");
                            succeeded = eSSyncLdapRepo.LdapTimingSync(currentTask.TaskId, ref eSSyncLdap);
                            creatorId = 1;
                            if (!succeeded)
                            {
                                message = $"{title}: error:({eSSyncLdapRepo.ErrNumber}){eSSyncLdapRepo.ErrDescription}";
                                result = false;
                                m_err.SetError(message, CESEnum_ErrType.AG);
                            }
                            else
                            {
                                message = title + ": succeeded.";
                            }
                            nextTime = eSSyncLdap.Schedule.GetNextTime(nextTime);
                        }
                    }
                    else if (currentTask.TaskType == CESEnum_AutoTaskType.RS)
                    {
                        // RS first asks the repository for the record ids to re-save. Only a
                        // non-empty id list goes on to webBook.ReSave.
                        title = ResourceExternal.LoadResString("R54620", "定时重存表单");
                        if (m_oConnState.loginInfo.feature <= 0)
                        {
                            message = ResourceExternal.LoadResString(54619, "");
                        }
                        else
                        {
                            string rcIds = "";
                            ESResaveTaskRepo eSResaveTaskRepo = new ESResaveTaskRepo();
                            CESTypeConnState connState = m_oConnState;
                            connState.db = currentTask.DbName;
                            connState.loginInfo.appId = currentTask.AppId;
                            eSResaveTaskRepo.Connect(connState, "", "");
                            ESResaveTask esresaveTask = null;
                            succeeded = eSResaveTaskRepo.GetResaveRcIds(currentTask.TaskId, ref esresaveTask, ref rcIds);
                            if (!succeeded)
                            {
                                message = $"{title},{esresaveTask.Name}: error:({eSResaveTaskRepo.ErrNumber}){eSResaveTaskRepo.ErrDescription}";
                                result = false;
                                m_err.SetError(message, CESEnum_ErrType.AG);
                            }
                            else if (!string.IsNullOrEmpty(rcIds))
                            {
                                if (webBook == null)
                                {
                                    webBook = new ESWebBook();
                                    webBook.conn(m_oConnState);
                                }
                                succeeded = webBook.ReSave(currentTask.DbName, rcIds, 1, currentTask.AppId);
                                if (succeeded)
                                {
                                    message = title + "," + esresaveTask.Name + ": succeeded.";
                                }
                                else
                                {
                                    message = $"{title},{esresaveTask.Name}: error:({webBook.errNumber()}){webBook.errDesc()}";
                                    result = false;
                                    m_err.SetError(message, CESEnum_ErrType.AG);
                                }
                            }
                            nextTime = esresaveTask.Schedule.GetNextTime(nextTime);
                        }
                    }
                    else if (currentTask.TaskType == CESEnum_AutoTaskType.IDT)
                    {
                        // IDT loads the init-data task and has webBook.InitData apply the task's
                        // XmlData to its RtId in the task's database.
                        title = ResourceExternal.LoadResString("R54621", "定时初始化数据");
                        if (m_oConnState.loginInfo.feature <= 0)
                        {
                            message = ResourceExternal.LoadResString(54619, "");
                        }
                        else
                        {
                            ESInitDataTaskRepo eSInitDataTaskRepo = new ESInitDataTaskRepo();
                            eSInitDataTaskRepo.Connect(m_oConnState, currentTask.DbName, "");
                            ESInitDataTask oOne = eSInitDataTaskRepo.GetOne(currentTask.TaskId);
                            if (oOne == null)
                            {
                                message = $"{title} GetOne error:({eSInitDataTaskRepo.ErrNumber}){eSInitDataTaskRepo.ErrDescription}";
                                result = false;
                                m_err.SetError(message, CESEnum_ErrType.AG);
                            }
                            else
                            {
                                if (webBook == null)
                                {
                                    webBook = new ESWebBook();
                                    webBook.conn(m_oConnState);
                                }
                                succeeded = webBook.InitData(currentTask.DbName, 1, oOne.RtId, oOne.XmlData, currentTask.AppId, false);
                                if (succeeded)
                                {
                                    message = title + "," + oOne.Name + ": succeeded.";
                                }
                                else
                                {
                                    message = $"{title},{oOne.Name}: error:({webBook.errNumber()}){webBook.errDesc()}";
                                    result = false;
                                    m_err.SetError(message, CESEnum_ErrType.AG);
                                }
                                nextTime = oOne.Schedule.GetNextTime(nextTime);
                            }
                        }
                    }
                    else if (currentTask.TaskType == CESEnum_AutoTaskType.RDT)
                    {
                        // RDT runs a repair-data task through ESRepairDataTaskRepo under the
                        // task's database and app, in the same shape as RT but behind the feature
                        // check.
                        title = ResourceExternal.LoadResString("R54622", "定时修复数据");
                        if (m_oConnState.loginInfo.feature <= 0)
                        {
                            message = ResourceExternal.LoadResString(54619, "");
                        }
                        else
                        {
                            ESRepairDataTaskRepo eSRepairDataTaskRepo = new ESRepairDataTaskRepo();
                            ESRepairDataTask esrepairDataTask = null;
                            CESTypeConnState connState = m_oConnState;
                            connState.db = currentTask.DbName;
                            connState.loginInfo.appId = currentTask.AppId;
                            eSRepairDataTaskRepo.Connect(connState, "", "");
                            succeeded = eSRepairDataTaskRepo.Execute(currentTask.TaskId, ref esrepairDataTask);
                            if (succeeded)
                            {
                                message = title + "," + esrepairDataTask.Name + ": succeeded.";
                            }
                            else
                            {
                                message = $"{title},{esrepairDataTask.Name}: error:({eSRepairDataTaskRepo.ErrNumber}){eSRepairDataTaskRepo.ErrDescription}";
                                result = false;
                                m_err.SetError(message, CESEnum_ErrType.AG);
                            }
                            nextTime = esrepairDataTask.Schedule.GetNextTime(nextTime);
                        }
                    }
                    else if (currentTask.TaskType == CESEnum_AutoTaskType.LOGBK)
                    {
                        // LOGBK runs a log backup plan through ESLogBKPlanRepo, connected with the
                        // base connection state only, without a feature check. creatorId is fixed
                        // at 1.
                        title = ResourceExternal.LoadResString("R54623", "定时日志备份");
                        ESLogBKPlanRepo eSLogBKPlanRepo = new ESLogBKPlanRepo();
                        eSLogBKPlanRepo.Connect(m_oConnState);
                        ESLogBKPlan logPlan = eSLogBKPlanRepo.GetOne(currentTask.TaskId);
                        if (logPlan == null)
                        {
                            message = $" error:({eSLogBKPlanRepo.ErrNumber}){eSLogBKPlanRepo.ErrDescription}";
                            result = false;
                            m_err.SetError(message, CESEnum_ErrType.AG);
                        }
                        else
                        {
                            creatorId = 1;
                            succeeded = eSLogBKPlanRepo.Exec(logPlan);
                            if (!succeeded)
                            {
                                message = $"{logPlan.TaskName}: error:({eSLogBKPlanRepo.ErrNumber}){eSLogBKPlanRepo.ErrDescription}";
                                result = false;
                                m_err.SetError(message, CESEnum_ErrType.AG);
                            }
                            else
                            {
                                message = logPlan.TaskName + ": succeeded.";
                            }
                            nextTime = logPlan.Schedule.GetNextTime(nextTime);
                        }
                    }
                }
                // Task types matched by no branch arrive here with empty title and message and
                // succeeded false, so they are marked State 2 without an error.
                keyParams.Clear();
                valueParams.Clear();
                keyParams.SetInt(0, "SchNo", currentTask.ScheduleNo, false, null);
                // Writes the final state, 1 on success and 2 otherwise, and commits. The message
                // is cut to 1000 characters: a 1200-character message stores its first 1000.
                valueParams.SetInt(0, "State", (!succeeded) ? 2 : 1, false, null);
                valueParams.SetText(1, "Msg", (message.Length > 1000) ? message.Substring(0, 1000) : message, false, false, null);
                m_oDba.UpdateTable("ES_TaskSche", valueParams, keyParams, null, null, null);
                m_oDba.CommitTrans();
                ESSysLogRepo eSSysLogRepo = new ESSysLogRepo();
                eSSysLogRepo.Connect(m_oConnState, currentTask.DbName, "");
                // The system log entry keeps at most 470 characters of the message, followed by "
                // next: " and nextTime.
                eSSysLogRepo.Add(new ESLogItem(title, ((message.Length > 470) ? message.Substring(0, 470) : message) + " next: " + nextTime, CESEnum_AppNo.AA, CESEnum_LogType.RZ, ""));
                return result;
            }
            catch (Exception ex)
            {
            	// The exception goes into m_err, so the finally block sees a nonzero ErrNumber and
            	// sends the failure notice.
            	m_err.SetError(ex, -1, CESEnum_ErrType.UNKNOWN);
                result = false;
            }
            finally
            {
                 // ScheduleNext runs on every path, including after an exception. Its own failure
                 // is caught here, so the notice below still runs.
                 try
                 {
                    ScheduleNext(currentTask.DbName, currentTask.TaskId, nextTime, m_oDba);
                    m_oDba.CommitTrans();
                 }
                 catch (Exception ex)
                 {
                	m_err.SetError(ex, -1, CESEnum_ErrType.UNKNOWN);
                 }
                 // Because ClearErr runs at the start, any error noted here came from this run,
                 // including a failure inside ScheduleNext. The notice goes to creatorId, which
                 // may still be 0.
                 if (m_err.ErrNumber != 0)
                 {
                    SessionManager sessionManager = new SessionManager();
                    sessionManager.Connect(m_oConnState, "", "");
                    sessionManager.NotifyTaskExecErr(currentTask.TaskId, currentTask.TaskType, currentTask.DbName, creatorId, m_err.ErrDescription);
                 }
            }
		}
		return result;
	}

	/// <summary>
	/// Inserts the next ES_TaskSche row for the task at planTime, in pending state as read by
	/// QueryPendingTasks, unless one of four checks stops it. A row already exists for the same
	/// TaskId, PTime and Db. The task has no ES_AutoTask row in dbName. Enable is 0. Or Cycle is 9
	/// with CustomInterval 0. The caller commits the insert.
	/// </summary>
	private void ScheduleNext(string dbName, int taskId, DateTime planTime, IDBAccessor dba)
	{
		// The new schedule number is obtained before any of the checks, so it is drawn even when
		// no row ends up inserted.
		int sysId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.CG, 1, "");
		var oPara = new cESParams();
		oPara.SetInt(0, "TaskId", taskId, false, null);
		oPara.SetDate(1, "PTime", planTime, false, null);
		oPara.SetText(2, "Db", dbName, false, false, null);
		// A non-empty recordset means a row for this exact task, time and database is already
		// queued, and returning here avoids a duplicate.
		IESRecordset iESRecordset = dba.SelectTable("ES_TaskSche", "SchNo", oPara, null, null, null);
		if (!iESRecordset.eof)
		{
			return;
		}
		// SQL Server names the table as database.dbo.table. Other database types drop the dbo
		// part, and the same split appears in QueryPendingTasks.
		string sql = "select Enable,Cycle,CustomInterval from {0}.dbo.ES_AutoTask where TaskId ={1}";
		if (dba.DBMSType != DBMSTypes.SQLServer)
		{
			sql = "select Enable,Cycle,CustomInterval from {0}.ES_AutoTask where TaskId ={1}";
		}
		iESRecordset = dba.ExecQuery(string.Format(sql, dbName, taskId.ToString()), null, null);
		if (iESRecordset.eof)
		{
			return;
		}
		if (iESRecordset.get_fieldsInt("Enable", 0) == 0)
		{
			return;
		}
		if (iESRecordset.get_fieldsInt("Cycle", 0) == 9 && iESRecordset.get_fieldsInt("CustomInterval", 0) == 0)
		{
			return;
		}
		var oPara2 = new cESParams();
		oPara2.SetInt(0, "SchNo", sysId, false, null);
		oPara2.SetInt(1, "TaskId", taskId, false, null);
		oPara2.SetDate(2, "PTime", planTime, false, null);
		oPara2.SetText(3, "Db", dbName, false, false, null);
		dba.InsertTable("ES_TaskSche", oPara2, null, null, null);
	}

	/// <summary>
	/// Builds a single query that unions the system database's pending schedule rows with one
	/// subquery per ES_Application row, ordered by PTime. Pending means State 0, PTime at or after
	/// fromTime, and SchNo not equal to excludeScheduleNo.
	/// </summary>
	private IESRecordset QueryPendingTasks(DateTime fromTime, int excludeScheduleNo)
	{
		// The system subquery labels its rows with database 'ESSystem' and AppId 0, and reads
		// ES_AutoTask from the current connection.
		string systemSql = "select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'ESSystem' as DB,0 as AppId\r\n            from ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='ESSystem'\r\n            where PTime>= ? and State=0 and Schno<>? ";
		// {0} is the application's Db and {1} its AppId. The Db value is placed both as a database
		// prefix and as a literal to match ES_TaskSche.Db.
		string appSql = "select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'{0}' as DB,{1} as AppId\r\n            from {0}.dbo.ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='{0}'\r\n            where PTime>= ? and State=0 and Schno<>? ";
		if (m_oDba.DBMSType != DBMSTypes.SQLServer)
		{
			appSql = "select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'{0}' as DB,{1} as AppId\r\n                from {0}.ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='{0}'\r\n                where PTime>= ? and State=0 and Schno<>? ";
		}
		string listSql = "select AppId,Db from ES_Application";
		// Each subquery has two positional placeholders, PTime then SchNo, so the parameters must
		// be added in that order, once per subquery.
		var pPara = new cESParams();
		pPara.SetDate(0, "PTime", fromTime, false, null);
		pPara.SetInt(1, "Schno", excludeScheduleNo, false, null);
		var stringBuilder = new System.Text.StringBuilder();
		stringBuilder.AppendLine(systemSql);
		IESRecordset iESRecordset = m_oDba.ExecQuery(listSql, null, null);
		while (!iESRecordset.eof)
		{
			stringBuilder.AppendLine(" union all ");
			stringBuilder.AppendLine(string.Format(appSql, iESRecordset.get_fieldsText("Db", null), iESRecordset.get_fieldsInt("AppId", 0).ToString()));
			// pPara.count serves as the next index, so each application adds two parameters after
			// the two already there. With 2 applications, 3 subqueries get parameters 0 to 5.
			pPara.SetDate(pPara.count, "PTime", fromTime, false, null);
			pPara.SetInt(pPara.count, "Schno", excludeScheduleNo, false, null);
			iESRecordset.MoveNext();
		}
		iESRecordset.Dispose();
		// Sorting the union by PTime puts the earliest pending task first, and that row is the one
		// ReadNextTask loads.
		listSql = string.Format("select * from ({0}) t1 order by PTime", stringBuilder.ToString());
		return m_oDba.ExecQuery(listSql, pPara, null);
	}

	/// <summary>
	/// Loads the first row of QueryPendingTasks into currentTask, or sets it to null when there is
	/// none. Returns the recordset's rowCount, which counts every pending row, not just the one
	/// loaded. On an exception the error goes into m_err, currentTask becomes null and the result
	/// is 0.
	/// </summary>
	private int ReadNextTask(DateTime fromTime, int excludeScheduleNo)
	{
		try
		{
			IESRecordset iESRecordset = QueryPendingTasks(fromTime, excludeScheduleNo);
			if (!iESRecordset.eof)
			{
				TaskRunner.TaskRecord record = new TaskRunner.TaskRecord();
				record.ScheduleNo = iESRecordset.get_fieldsInt("SchNo", 0);
				record.TaskId = iESRecordset.get_fieldsInt("TaskId", 0);
				record.TaskType = (CESEnum_AutoTaskType)iESRecordset.get_fieldsInt("TaskType", 0);
				record.PlanTime = iESRecordset.get_fieldsDate("PTime", default(DateTime));
				record.DbName = iESRecordset.get_fieldsText("DB", "");
				record.AppId = iESRecordset.get_fieldsInt("AppId", 0);
				currentTask = record;
			}
			else
			{
				currentTask = null;
			}
			return iESRecordset.rowCount;
		}
        catch (Exception ex)
        {
        	m_err.SetError(ex, -1, CESEnum_ErrType.UNKNOWN);
        }
		currentTask = null;
		return 0;
	}
}
