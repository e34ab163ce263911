/*
 * Finds and runs pending scheduled tasks recorded in ES_TaskSche, then queues each task's next
 * run. getFstSch or getSchByTaskId loads one pending row (State 0) into m_oSche. Exec then sets
 * that row's State to 2 and runs the task through the repository or ESWebBook call that matches
 * its type. It writes the outcome back to the row and to the system log, and in its finally block
 * inserts the next schedule row through NewSche. getNextSchRs merges pending rows from ESSystem
 * and from every database listed in ES_Application, ordered by planned time. m_oSche is the shared
 * state: Exec does nothing unless a lookup filled it first.
 */
using System;
using System.Linq;
using System.Text;
using System.Web;
using CLDBCommon;
using EsWeb.Utility;
using ESBasic;

/// <summary>
/// 数据表ES_TaskSche的数据仓储
/// </summary>
internal class ESTaskScheRepo : BaseDBOperator
{
    /// <summary>
    /// 内部对象
    /// </summary>
    sche m_oSche = null;

    /// <summary>
    /// Created on first use by the task-creation, resave and init-data branches of Exec and kept
    /// for later calls; it is connected with m_oConnState, and the target database is passed on
    /// each call instead.
    /// </summary>
    EsWeb.Utility.ESWebBook m_oESWb = null;

    /// <summary>
    /// Planned time of the loaded schedule as an OLE Automation date (days since 1899-12-30 with
    /// the time of day as the fraction, so noon adds 0.5); 0 when nothing is loaded.
    /// </summary>
    public double pTime
    {
        get
        {
            if (m_oSche == null) return 0;
            return m_oSche.m_dpTime.ToOADate();
        }
    }

    /// <summary>
    /// Database the loaded schedule belongs to, 'ESSystem' for system tasks from getNextSchRs;
    /// empty when nothing is loaded.
    /// </summary>
    public string DB
    {
        get
        {
            if (m_oSche == null) return "";
            return m_oSche.m_sDB;
        }
    }

    /// <summary>
    /// 获取最近的有效定时任务，不执行。
    /// </summary>
    /// <param name="isFstCall">是否是第一次执行</param>
    /// <returns>任务总数</returns>
    public int getFstSch(bool isFstCall)
    {
        // Errors from a previous call are dropped so the caller only sees this lookup's outcome.
        ClearErr();
        // Later calls resume at the current row's planned time and skip its SchNo, so other rows
        // planned for the same moment are still found; the result is the count of pending rows
        // from that point, and m_oSche becomes the earliest of them.
        if (!isFstCall && m_oSche != null) return getNextSch(m_oSche.m_dpTime, m_oSche.m_lSchNo);
        // First call, or nothing loaded: start from midnight today with SchNo 0, so pending rows
        // planned earlier today are included.
        return getNextSch(DateTime.Today, 0);
    }


    /// <summary>
    /// 根据当前计划，执行
    /// </summary>
    /// <param name="wiMsgToServer"></param>
    /// <returns></returns>
    public bool Exec(ref int hasAutoRmd, ref string wiMsgToServer)
    {
        // Clearing first matters: the finally block sends an error notification whenever m_err
        // holds an error, so a stale one would produce a report for this run.
        ClearErr();
        wiMsgToServer = "";
        hasAutoRmd = 0;
        // succeed is the return value and drops to false on any failure; isSucceed is what gets
        // written to State, and in the looping branches it holds the outcome of the last call
        // only.
        bool rt = true, succeed = true;
        // pt becomes the time of the next run. It starts at now, is raised to the planned time if
        // that lies ahead, and each branch that loads its task advances it with
        // Schedule.GetNextTime; if a branch does not, or an exception comes first, the next row is
        // queued at this starting value.
        DateTime pt = DateTime.Now;
        int userId = 0;
        try
        {
            // Nothing loaded: reports success, and the finally block does nothing either because
            // m_oSche is null.
            if (m_oSche == null) return true;

            //首先更新状态
            cESParams paraSche = new cESParams();
            paraSche.SetInt(0, "SchNo", m_oSche.m_lSchNo);
            cESParams val = new cESParams();
            val.SetInt(0, "State", 2);
            val.SetText(1, "Msg", ResourceExternal.LoadResString(54618, ""));
            val.SetDate(2, "ETime", DateTime.Now);
            m_oDba.UpdateTable("ES_TaskSche", val, paraSche);
            // The row gets State 2, a start message and ETime, and is committed before the task
            // runs, so it no longer matches the State=0 filter of the lookups even if the run
            // throws or takes long.
            m_oDba.CommitTrans();

            //执行
            bool isSucceed = false;
            if (m_oSche.m_dpTime > pt) pt = m_oSche.m_dpTime;
            string taskDesc = "", msg = "", logAppName = "";
            #region 执行本次预约备份
            // Database backup: the plan is read on the caller's connection, not on m_oSche.m_sDB;
            // a missing plan counts as a failure and leaves pt unchanged.
            if (m_oSche.m_itType == CESEnum_AutoTaskType.BackupDB)
            {
                logAppName = ResourceExternal.LoadResString(54613, "");
                ESBKPlanRepo bkPlanRepo = new ESBKPlanRepo();
                bkPlanRepo.Connect(m_oConnState);
                cESBKPlan bkPlan = bkPlanRepo.GetOne(m_oSche.m_ltId);
                if (bkPlan == null)
                {
                    taskDesc = " error:(" + bkPlanRepo.ErrNumber + ")" + bkPlanRepo.ErrDescription;
                    succeed = false;
                    m_err.SetError(taskDesc);//这属本身错误，应该记录
                }
                else
                {
                    // userId is passed to NotifyTaskExecErr in the finally block; branches set it
                    // to 1 or to the task's creator, and where a branch does not set it, it stays
                    // 0.
                    userId = 1;
                    isSucceed = bkPlanRepo.Exec(bkPlan);
                    if (!isSucceed)
                    {
                        taskDesc = bkPlan.TaskName + ": error:(" + bkPlanRepo.ErrNumber + ")" + bkPlanRepo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    else taskDesc = bkPlan.TaskName + ": succeeded.";
                }
                //获得下一预约时间
                if (bkPlan != null) pt = bkPlan.Schedule.GetNextTime(pt);
            }
            #endregion
            #region 执行本次发起任务
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.WfDeadline)
            {
                logAppName = ResourceExternal.LoadResString(54614, "");
                // 企业版功能判断
                if (m_oConnState.loginInfo.feature <= 0)
                {
                    // Without the feature level the task is skipped with only a message: isSucceed
                    // stays false, so State becomes 2, but succeed stays true, no error is
                    // recorded and pt is not advanced. The same gate repeats in the later
                    // branches.
                    taskDesc = ResourceExternal.LoadResString(54619, "");//"(标准版无该功能)";
                }
                else
                {
                    ESAFPlanRepo repo = new ESAFPlanRepo();
                    // The plan repository is connected to the schedule's own database.
                    repo.Connect(m_oConnState, m_oSche.m_sDB, "");
                    ESAFPlan plan = repo.GetOnePlan(m_oSche.m_ltId);
                    if (plan == null)
                    {
                        taskDesc = " GetOne error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);//这属本身错误，应该记录
                    }
                    else
                    {
                        if (m_oESWb == null)
                        {
                            m_oESWb = new EsWeb.Utility.ESWebBook();
                            m_oESWb.conn(m_oConnState);//EsWeb.Utility.ESWebBook自己挑选Db
                        }
                        userId = plan.CreatorId;

                        // Plans whose name starts with tmp_dgn_fill take the smart-fill path
                        // below; all others create one case per id listed in RtIds.
                        if (!plan.Name.StartsWith("tmp_dgn_fill"))//发起任务
                        {
                            string reIds = "";
                            // For example RtIds "12,15" gives two NewCase calls on behalf of
                            // plan.UserId, and taskDesc gains one line per id; a failure on one id
                            // does not stop the others.
                            string[] a = plan.RtIds.Split(',');
                            for (int i = 0; i < a.Length; i++)//a.len总是大于零,否则是onRepoUpdata有错误已经退出
                            {
                                isSucceed = m_oESWb.NewCase(m_oSche.m_sDB, a[i], plan.UserId, ref reIds, "", m_oSche.m_lAppId, plan.ValidNotNull, plan.TempSave, false);
                                if (isSucceed)
                                    taskDesc += plan.Name + ": new case " + a[i] + " succeeded. \n";
                                else
                                {
                                    taskDesc += plan.Name + ": new case " + a[i] + " error:(" + m_oESWb.errNumber() + ")" + m_oESWb.errDesc() + "\n";
                                    succeed = false;
                                    m_err.SetError(taskDesc);//这是不如意的原因
                                }
                                // The ids returned through reIds are passed to
                                // Pubfunc.f_appItemToList together with wiMsgToServer and the
                                // "|||||" separator, once per loop pass.
                                Pubfunc.f_appItemToList(reIds, ref wiMsgToServer, "|||||");
                            }
                        }
                        else//智能填报任务。tmp_dgn_fill
                        {
                            //如果没有设置表单节点,则自动将所有有权限的表单节点加上
                            if (string.IsNullOrWhiteSpace(plan.UserIds))
                            {
                                //获取表单有权限的用户
                                cTmpRepo tmpRepo = new cTmpRepo();
                                // cs is m_oConnState with db, appId and userId set to the
                                // schedule's database, its application and user 1 before
                                // connecting; the later branches prepare their connection the same
                                // way.
                                CESTypeConnState cs = m_oConnState;
                                cs.db = m_oSche.m_sDB;
                                cs.loginInfo.appId = m_oSche.m_lAppId;
                                cs.loginInfo.userId = 1;
                                tmpRepo.Connect(cs);
                                // With no users configured, the list comes from GetAllByUserAuth
                                // for the plan's RtIds; if it is still blank, neither notification
                                // nor cases are created and taskDesc stays empty.
                                plan.UserIds = tmpRepo.GetAllByUserAuth(plan.RtIds);
                            }
                            if (!string.IsNullOrWhiteSpace(plan.UserIds))
                            {
                                string reId = "";
                                // FillType 1 sends notifications through cESM; any other value
                                // creates one case per user id.
                                if (plan.FillType == 1)//1,通知方式
                                {
                                    //通知填报
                                    cESM notify = new cESM();
                                    CESTypeConnState cs = m_oConnState;
                                    cs.db = m_oSche.m_sDB;
                                    cs.loginInfo.appId = m_oSche.m_lAppId;
                                    cs.loginInfo.userId = 1;
                                    notify.Connect(cs);

                                    if (!notify.NewCaseNotify(plan))
                                    {
                                        isSucceed = false;
                                        succeed = false;
                                        m_err.SetError(notify.ErrInfo);
                                        taskDesc = plan.Name + ": error:(" + notify.ErrNumber + ")" + notify.ErrDescription;
                                    }
                                    else
                                    {
                                        isSucceed = true;
                                        taskDesc = plan.Name + ": succeeded.";
                                    }
                                }
                                else//0,新建方式
                                {
                                    //建立智能填报任务对象，完成设置工作,开始新建填报实例

                                    string[] a = plan.UserIds.Split(',');
                                    for (int i = 0; i < a.Length; i++)//a.len总是大于零,否则是onRepoUpdata有错误已经退出
                                    {
                                        string userStr = a[i];
                                        // Each UserIds entry is parsed with Convert.ToInt32, so a
                                        // non-numeric entry throws, the outer catch records it and
                                        // Exec returns false. Every case receives the whole RtIds
                                        // string.
                                        isSucceed = m_oESWb.NewCase(m_oSche.m_sDB, plan.RtIds, Convert.ToInt32(userStr), ref reId, "", m_oSche.m_lAppId, plan.ValidNotNull, false, false);
                                        if (isSucceed)
                                            taskDesc += plan.Name + ": new case " + plan.RtIds + " succeeded. \n";
                                        else
                                        {
                                            taskDesc += plan.Name + ": new case " + plan.RtIds + " error:(" + m_oESWb.errNumber() + ")" + m_oESWb.errDesc() + "\n";
                                            succeed = false;
                                            m_err.SetError(taskDesc);//这是不如意的原因
                                        }
                                        Pubfunc.f_appItemToList(reId, ref wiMsgToServer, "|||||");
                                    }
                                }
                            }
                        }
                    }
                    //获得下一预约时间
                    if (plan != null) pt = plan.Schedule.GetNextTime(pt);
                }
            }
            #endregion
            #region 执行本次统计任务
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.TmpRmd)
            {
                // Statistics task: QrySchedule may set hasAutoRmd, but it is reset to 0 right
                // after, so the caller still receives 0 from this branch.
                logAppName = ResourceExternal.LoadResString(54615, "");
                // 企业版功能判断
                if (m_oConnState.loginInfo.feature <= 0)
                {
                    taskDesc = ResourceExternal.LoadResString(54619, "");//"(标准版无该功能)";
                }
                else
                {
                    ESQryRepo repo = new ESQryRepo();
                    cESQry rmd = null;
                    CESTypeConnState cs = m_oConnState;
                    cs.db = m_oSche.m_sDB;
                    cs.loginInfo.appId = m_oSche.m_lAppId;
                    cs.loginInfo.userId = 1;
                    repo.Connect(cs);
                    isSucceed = repo.QrySchedule(m_oSche.m_ltId, ref hasAutoRmd, ref rmd);
                    hasAutoRmd = 0;
                    userId = rmd.CreUid;
                    if (!isSucceed)
                    {
                        taskDesc = rmd.Name + ": error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    else taskDesc = rmd.Name + ": succeeded.";

                    //获得下一预约时间
                    pt = rmd.Schedule.GetNextTime(pt);
                }
            }
            #endregion
            #region 删除数据
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.DelData)
            {
                // Data deletion runs without the feature check and without setting
                // cs.loginInfo.userId; the notification user is 1.
                logAppName = ResourceExternal.LoadResString(54616, "");
                ESDelTaskRepo repo = new ESDelTaskRepo();
                ESDelTask delTask = null;
                CESTypeConnState cs = m_oConnState;
                cs.db = m_oSche.m_sDB;
                cs.loginInfo.appId = m_oSche.m_lAppId;//指定应用
                repo.Connect(cs);
                // Execute fills delTask, whose name and Schedule supply the description and the
                // next run time in both outcomes.
                isSucceed = repo.Execute(m_oSche.m_ltId, ref delTask);
                userId = 1;
                if (!isSucceed)
                {
                    taskDesc = delTask.Name + ": error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                    succeed = false;
                    m_err.SetError(taskDesc);
                }
                else taskDesc = delTask.Name + ": succeeded.";

                //获得下一预约时间
                pt = delTask.Schedule.GetNextTime(pt);
            }
            #endregion
            #region 临时智能提醒
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.TmpRmd)
            {
                logAppName = "Tmp-Smart-Remind";
                // 企业版功能判断
                if (m_oConnState.loginInfo.feature <= 0)
                {
                    taskDesc = ResourceExternal.LoadResString(54619, "");//"(标准版无该功能)";
                }
                else
                {
                    cTmpRmdRepo repo = new cTmpRmdRepo();
                    cTmpRmd rmd = null;
                    CESTypeConnState cs = m_oConnState;
                    cs.db = m_oSche.m_sDB;
                    cs.loginInfo.appId = m_oSche.m_lAppId;
                    cs.loginInfo.userId = 1;
                    repo.Connect(cs);
                    isSucceed = repo.QrySchedule(m_oSche.m_ltId, ref hasAutoRmd, ref rmd);
                    hasAutoRmd = 0;
                    userId = rmd.CreUid;

                    if (!isSucceed)
                    {
                        taskDesc = msg + ": error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    else taskDesc = rmd.RmdName + ": succeeded.";

                    //获得下一预约时间
                    pt = rmd.Schedule.GetNextTime(pt);
                }
            }
            #endregion
            #region 同步LDAP
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.Ldap || m_oSche.m_itType == CESEnum_AutoTaskType.Ldap)
            {
                logAppName = ResourceExternal.LoadResString(54617, "");
                // 企业版功能判断
                if (m_oConnState.loginInfo.feature <= 0)
                {
                    taskDesc = ResourceExternal.LoadResString(54619, "");//"(标准版无该功能)";
                }
                else
                {
                    ESSyncLdap syncLdeInfo = null;
                    ESSyncLdapRepo repo = new ESSyncLdapRepo();
                    CESTypeConnState cs = m_oConnState;
                    cs.db = m_oSche.m_sDB;
                    cs.loginInfo.appId = m_oSche.m_lAppId;
                    cs.loginInfo.userId = 1;
                    repo.Connect(cs);
                    // LdapTimingSync fills syncLdeInfo; the description uses the branch's log name
                    // rather than a task name.
                    isSucceed = repo.LdapTimingSync(m_oSche.m_ltId, ref syncLdeInfo);
                    userId = 1;
                    if (!isSucceed)
                    {
                        taskDesc = logAppName + ": error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    else taskDesc = logAppName + ": succeeded.";

                    //获得下一预约时间
                    pt = syncLdeInfo.Schedule.GetNextTime(pt);
                }
            }
            #endregion
            #region 定时重存表单
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.Resave)
            {
                // This resource is looked up by a string key with a fallback text, unlike the
                // numeric keys above; userId stays 0 in this branch, as in the init-data and
                // repair branches.
                string tmpLogAppName = ResourceExternal.LoadResString("R54620", "定时重存表单");
                logAppName = tmpLogAppName; //"定时重存表单";
                // 企业版功能判断
                if (m_oConnState.loginInfo.feature <= 0)
                {
                    taskDesc = ResourceExternal.LoadResString(54619, "");//"(标准版无该功能)";
                }
                else
                {
                    string rcIds = "";
                    ESResaveTaskRepo repo = new ESResaveTaskRepo();
                    CESTypeConnState cs = m_oConnState;
                    cs.db = m_oSche.m_sDB;
                    cs.loginInfo.appId = m_oSche.m_lAppId;
                    repo.Connect(cs);
                    ESResaveTask task = null;
                    // GetResaveRcIds fills task and the record ids to resave. If it succeeds but
                    // returns no ids, nothing is resaved and taskDesc stays empty, yet State
                    // becomes 1 and pt still advances.
                    isSucceed = repo.GetResaveRcIds(m_oSche.m_ltId, ref task, ref rcIds);
                    if (!isSucceed)
                    {
                        taskDesc = tmpLogAppName + "," + task.Name + ": error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    else if (!string.IsNullOrEmpty(rcIds))
                    {
                        if (m_oESWb == null)
                        {
                            m_oESWb = new EsWeb.Utility.ESWebBook();
                            m_oESWb.conn(m_oConnState);//EsWeb.Utility.ESWebBook自己挑选Db
                        }
                        isSucceed = m_oESWb.ReSave(m_oSche.m_sDB, rcIds, 1, m_oSche.m_lAppId);
                        if (isSucceed) taskDesc = tmpLogAppName + "," + task.Name + ": succeeded.";
                        else
                        {
                            taskDesc = tmpLogAppName + "," + task.Name + ": error:(" + m_oESWb.errNumber() + ")" + m_oESWb.errDesc();
                            succeed = false;
                            m_err.SetError(taskDesc);
                        }
                    }
                    //获得下一预约时间
                    pt = task.Schedule.GetNextTime(pt);
                }
            }
            #endregion
            #region 计划初始化数据
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.InitData)
            {
                string tmpLogAppName = ResourceExternal.LoadResString("R54621", "定时初始化数据");
                logAppName = tmpLogAppName; //"定时初始化数据";
                // 企业版功能判断
                if (m_oConnState.loginInfo.feature <= 0)
                {
                    taskDesc = ResourceExternal.LoadResString(54619, "");//"(标准版无该功能)";
                }
                else
                {
                    ESInitDataTaskRepo repo = new ESInitDataTaskRepo();
                    // This repository takes the database as a separate argument instead of a
                    // modified connection state.
                    repo.Connect(m_oConnState, m_oSche.m_sDB);
                    ESInitDataTask task = repo.GetOne(m_oSche.m_ltId);
                    if (task == null)
                    {
                        taskDesc = tmpLogAppName + " GetOne error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    else
                    {
                        if (m_oESWb == null)
                        {
                            m_oESWb = new EsWeb.Utility.ESWebBook();
                            m_oESWb.conn(m_oConnState);//EsWeb.Utility.ESWebBook自己挑选Db
                        }
                        // InitData is given user 1, the task's RtId and XmlData; pt advances only
                        // when the task was found.
                        isSucceed = m_oESWb.InitData(m_oSche.m_sDB, 1, task.RtId, task.XmlData, m_oSche.m_lAppId, false);
                        if (isSucceed) taskDesc = tmpLogAppName + "," + task.Name + ": succeeded.";
                        else
                        {
                            taskDesc = tmpLogAppName + "," + task.Name + ": error:(" + m_oESWb.errNumber() + ")" + m_oESWb.errDesc();
                            succeed = false;
                            m_err.SetError(taskDesc);
                        }
                        //获得下一预约时间
                        pt = task.Schedule.GetNextTime(pt);
                    }
                }
            }
            #endregion
            #region 数据维护
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.RepairData)
            {
                string tmpLogAppName = ResourceExternal.LoadResString("R54622", "定时修复数据");
                logAppName = tmpLogAppName; //"定时修复数据";
                // 企业版功能判断
                if (m_oConnState.loginInfo.feature <= 0)
                {
                    taskDesc = ResourceExternal.LoadResString(54619, "");//"(标准版无该功能)";
                }
                else
                {
                    ESRepairDataTaskRepo repo = new ESRepairDataTaskRepo();
                    ESRepairDataTask task = null;
                    CESTypeConnState cs = m_oConnState;
                    cs.db = m_oSche.m_sDB;
                    cs.loginInfo.appId = m_oSche.m_lAppId;//指定应用
                    repo.Connect(cs);
                    isSucceed = repo.Execute(m_oSche.m_ltId, ref task);
                    if (isSucceed) taskDesc = tmpLogAppName + "," + task.Name + ": succeeded.";
                    else
                    {
                        taskDesc = tmpLogAppName + "," + task.Name + ": error:(" + repo.ErrNumber + ")" + repo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    //获得下一预约时间
                    pt = task.Schedule.GetNextTime(pt);
                }
            }
            #endregion
            #region 定时日志备份
            else if (m_oSche.m_itType == CESEnum_AutoTaskType.BackupLog)
            {
                // Log backup follows the database backup branch, with its own plan repository on
                // the caller's connection.
                logAppName = ResourceExternal.LoadResString("R54623", "定时日志备份");
                ESLogBKPlanRepo bkPlanRepo = new ESLogBKPlanRepo();
                bkPlanRepo.Connect(m_oConnState);
                ESLogBKPlan bkPlan = bkPlanRepo.GetOne(m_oSche.m_ltId);
                if (bkPlan == null)
                {
                    taskDesc = " error:(" + bkPlanRepo.ErrNumber + ")" + bkPlanRepo.ErrDescription;
                    succeed = false;
                    m_err.SetError(taskDesc);//这属本身错误，应该记录
                }
                else
                {
                    userId = 1;
                    isSucceed = bkPlanRepo.Exec(bkPlan);
                    if (!isSucceed)
                    {
                        taskDesc = bkPlan.TaskName + ": error:(" + bkPlanRepo.ErrNumber + ")" + bkPlanRepo.ErrDescription;
                        succeed = false;
                        m_err.SetError(taskDesc);
                    }
                    else taskDesc = bkPlan.TaskName + ": succeeded.";
                }
                //获得下一预约时间
                if (bkPlan != null) pt = bkPlan.Schedule.GetNextTime(pt);
            }
            #endregion
            //之后工作
            paraSche.Clear();
            // The parameter objects from the first update are reused, so they are cleared before
            // being filled again.
            val.Clear();
            paraSche.SetInt(0, "SchNo", m_oSche.m_lSchNo);
            // ETime is not written again; it keeps the start time from the first update.
            val.SetInt(0, "State", (isSucceed ? 1 : 2));
            // Msg is capped at 1000 characters: a 1200-character description keeps its first 1000.
            val.SetText(1, "Msg", taskDesc.Length <= 1000 ? taskDesc : taskDesc.Substring(0, 1000));
            m_oDba.UpdateTable("ES_TaskSche", val, paraSche);
            m_oDba.CommitTrans();

            ESSysLogRepo logRepo = new ESSysLogRepo();
            logRepo.Connect(m_oConnState, m_oSche.m_sDB);
            // The log entry goes to the schedule's database; the description is cut to 470
            // characters before " next: " and the next run time are appended.
            logRepo.Add(new ESLogItem(logAppName, (taskDesc.Length <= 470 ? taskDesc : taskDesc.Substring(0, 470)) + " next: " + pt));
            // Returning here still runs the finally block, which queues the next run.
            return succeed;
        }
        catch (Exception er)
        {
            // An exception skips the final State update and the log entry; the row keeps State 2
            // from the first update, and execution falls through to return false after the finally
            // block.
            m_err.SetError(er);
        }
        finally
        {
            if (m_oSche != null)
            {
                try
                {
                    // The next row is queued at pt whether the run succeeded, failed or threw; a
                    // failure while queuing is recorded in m_err instead of escaping.
                    NewSche(m_oSche.m_sDB, m_oSche.m_ltId, pt, m_oDba);
                    m_oDba.CommitTrans();
                }
                catch (Exception er)
                {
                    m_err.SetError(er);
                }
                // Any error recorded during this call, including one from NewSche, is reported
                // once through cESM with the task id, type, database and userId.
                if (m_err.ErrNumber != 0)
                {
                    //记录错误到系统日志
                    cESM msg = new cESM();
                    msg.Connect(m_oConnState);//这里为ESSystem库,所以不需要m_oSche.m_sDB,直接按采用与m_oConnState都是ESSystem库
                    msg.NotifyTaskExecErr(m_oSche.m_ltId, m_oSche.m_itType, m_oSche.m_sDB, userId, m_err.ErrDescription);
                }
            }
        }
        // Reached only after an exception was caught.
        return false;
    }

    /// <summary>
    /// 如果schno对应的任务已经most recent结束，插入下一预约日程，insert xxx,select。
    /// </summary>
    /// <param name="db"></param>
    /// <param name="tId"></param>
    /// <param name="pTime"></param>
    /// <param name="dba"></param>
    private void NewSche(string db, int tId, DateTime pTime, IDBAccessor dba)
    {
        // A new SchNo is requested from the system id generator before any of the checks below.
        int schId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdAutoTaskId, 1);

        cESParams paras = new cESParams();
        paras.SetInt(0, "TaskId", tId);
        paras.SetDate(1, "PTime", pTime);
        paras.SetText(2, "Db", db);
        IESRecordset rs = dba.SelectTable("ES_TaskSche", "SchNo", paras);
        // Rows are matched on TaskId, PTime and Db regardless of State, so a row for the same next
        // time is inserted only once, even if Exec runs twice for it.
        if (!rs.eof) return;//只能插入一次

        // The task definition is read from the database named by db: SQL Server addresses it as
        // db.dbo.ES_AutoTask, other systems as db.ES_AutoTask. Both values are formatted into the
        // text, not bound as parameters.
        string sqlCheck = "select Enable,Cycle,CustomInterval from {0}.dbo.ES_AutoTask where TaskId ={1}";
        if (dba.DBMSType != CLDBCommon.DBMSTypes.MsSqlServer)
            sqlCheck = "select Enable,Cycle,CustomInterval from {0}.ES_AutoTask where TaskId ={1}";
        rs = dba.ExecQuery(string.Format(sqlCheck, db, tId));
        // No next row is queued when the task row is gone, when Enable is 0, or when Cycle is 9
        // with a CustomInterval of 0.
        if (rs.eof) return;//任务删除了
        if (rs.get_fieldsInt("Enable") == 0) return;//任务已经禁用
        if (rs.get_fieldsInt("Cycle") == 9 && rs.get_fieldsInt("CustomInterval") == 0) return;

        cESParams data = new cESParams();
        data.SetInt(0, "SchNo", schId);
        data.SetInt(1, "TaskId", tId);
        data.SetDate(2, "PTime", pTime);
        data.SetText(3, "Db", db);

        // The insert runs on the dba passed in; the caller commits it.
        dba.InsertTable("ES_TaskSche", data);
   }

    /// <summary>
    /// 检索应用Application，形成纪录集
    /// </summary>
    /// <param name="baseTime"></param>
    /// <param name="schno"></param>
    /// <returns></returns>
    private IESRecordset getNextSchRs(DateTime baseTime, int schno)
    {
        //系统库中的任务放在开头
        string fixedsql = @"select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'ESSystem' as DB,0 as AppId
            from ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='ESSystem'
            where PTime>= ? and State=0 and Schno<>? ";

        // System tasks come first with DB 'ESSystem' and AppId 0. Each application's tasks are
        // read from its own database but joined to ES_TaskSche on the current connection, filtered
        // by Db; its database name and AppId are formatted in as literal columns.
        string interSql = @"select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'{0}' as DB,{1} as AppId
            from {0}.dbo.ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='{0}'
            where PTime>= ? and State=0 and Schno<>? ";
        if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MsSqlServer)
            interSql = @"select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'{0}' as DB,{1} as AppId
                from {0}.ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='{0}'
                where PTime>= ? and State=0 and Schno<>? ";

        // Every row of ES_Application adds one more block to the union.
        string apps = "select AppId,Db from ES_Application";
        cESParams apppara = new cESParams();
        apppara.SetDate(0, "PTime", baseTime);
        apppara.SetInt(1, "Schno", schno);
        StringBuilder sb = new StringBuilder();
        sb.AppendLine(fixedsql);//系统库
        IESRecordset rs = m_oDba.ExecQuery(apps);
        while (!rs.eof)
        {
            sb.AppendLine(@" union all ");
            sb.AppendLine(string.Format(interSql, rs.get_fieldsText("Db"), rs.get_fieldsInt("AppId")));//应用
            // Each block has two ? placeholders, PTime then Schno, bound by position, so one pair
            // is appended per application using the current count as the next index. With two
            // applications the union holds three blocks and six parameters.
            apppara.SetDate(apppara.count, "PTime", baseTime);
            apppara.SetInt(apppara.count, "Schno", schno);
            rs.MoveNext();
        }
        // The application list is disposed before the combined query runs on the same accessor.
        rs.Dispose();
        //排序
        apps = string.Format("select * from ({0}) t1 order by PTime", sb.ToString());
        // The union is wrapped in an outer select ordered by PTime, so the first row is the
        // earliest pending schedule across all databases; ties have no defined order.
        rs = m_oDba.ExecQuery(apps, apppara);

        return rs;
    }

    /// <summary>
    /// 返回指定时间的以后的任务,并在m_oSche形成当前任务
    /// </summary>
    /// <param name="baseTime"></param>
    /// <param name="schno"></param>
    /// <returns></returns>
    private int getNextSch(DateTime baseTime, int schno)
    {
        try
        {
            IESRecordset rs = getNextSchRs(baseTime, schno);

            // Only the first row is loaded into m_oSche; the return value is the total row count,
            // or 0 when the query fails.
            if (!rs.eof)
            {
                m_oSche = new sche()
                {
                    m_lSchNo = rs.get_fieldsInt("SchNo"),
                    m_ltId = rs.get_fieldsInt("TaskId"),
                    m_itType = (CESEnum_AutoTaskType)rs.get_fieldsInt("TaskType"),
                    m_dpTime = rs.get_fieldsDate("PTime"),
                    m_sDB = rs.get_fieldsText("DB"),
                    m_lAppId = rs.get_fieldsInt("AppId")
                };
            }
            else m_oSche = null;
            return rs.rowCount;
        }
        catch (Exception er) { m_err.SetError(er); }
        // After an exception the current schedule is cleared, so a following Exec does nothing.
        m_oSche = null;
        return 0;
    }

    /// <summary>
    /// 获取指定任务的预约任务
    /// </summary>
    /// <param name="taskId"></param>
    /// <returns></returns>
    public int getSchByTaskId(int taskId, string db)
    {
        try
        {

            string dbName = db;
            // An application database must match a row in ES_Application, and the stored Db value
            // is used from then on; an unknown name clears m_oSche and returns 0. ESSystem skips
            // this check in any letter case.
            if (!string.Equals(db, "ESSystem", StringComparison.OrdinalIgnoreCase))
            {
                cESParams dbPara = new cESParams();
                dbPara.SetText(0, "Db", db);
                IESRecordset dbRs = m_oDba.SelectTable("ES_Application", "Db", dbPara);
                bool found = !dbRs.eof;
                if (found) dbName = dbRs.get_fieldsText("Db");
                dbRs.Dispose();
                if (!found)
                {
                    m_oSche = null;
                    return 0;
                }
            }

            string sql = @"select s.SchNo,s.TaskId,s.PTime,t.TaskType,'{2}' as DB, a.AppId";
            // Oracle and Gbase address the task table as db.ES_AutoTask; every other system uses
            // db.dbo.ES_AutoTask.
            if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.Oracle || m_oDba.DBMSType == CLDBCommon.DBMSTypes.Gbase)
                sql += " from {0}.ES_AutoTask t ";
            else sql += " from {0}.dbo.ES_AutoTask t ";
            sql += @" join ES_TaskSche s on t.TaskId=s.TaskId and s.Db=?";
            sql += @" left outer join ES_Application a on a.Db=?";
            sql += @" where State=0 and t.TaskId={1}";
            sql += @" order by s.PTime";
            // {0} is the database prefix, {1} the task id and {2} the name as a string literal
            // with single quotes doubled, so a'b becomes 'a''b'.
            sql = string.Format(sql, dbName, taskId, dbName.Replace("'", "''"));
            cESParams sqlPara = new cESParams();
            // Both ? placeholders, the schedule's Db filter and the application join, take the
            // same database name.
            sqlPara.SetText(0, "Db", dbName);
            sqlPara.SetText(1, "Db", dbName);
            IESRecordset rs = m_oDba.ExecQuery(sql, sqlPara);

            // As in getNextSch, only the earliest pending row (State 0) for the task is loaded,
            // and the row count is returned.
            if (!rs.eof)
            {
                m_oSche = new sche()
                {
                    m_lSchNo = rs.get_fieldsInt("SchNo"),
                    m_ltId = rs.get_fieldsInt("TaskId"),
                    m_itType = (CESEnum_AutoTaskType)rs.get_fieldsInt("TaskType"),
                    m_dpTime = rs.get_fieldsDate("PTime"),
                    m_sDB = rs.get_fieldsText("DB"),
                    m_lAppId = rs.get_fieldsInt("AppId")
                };
            }
            else m_oSche = null;
            return rs.rowCount;
        }
        catch (Exception er) { m_err.SetError(er); }
        m_oSche = null;
        return 0;

    }

    /// <summary>
    /// One ES_TaskSche row joined with its task, loaded by getNextSch or getSchByTaskId and read by
    /// Exec and the pTime and DB properties.
    /// </summary>
    private class sche
    {
        /// <summary>
        /// Filled from SchNo; the key for both State updates in Exec.
        /// </summary>
        public int m_lSchNo;
        /// <summary>
        /// Filled from TaskId; each branch of Exec loads its task definition with it, and NewSche
        /// queues it again.
        /// </summary>
        public int m_ltId;
        /// <summary>
        /// Filled from TaskType; selects the branch in Exec.
        /// </summary>
        public CESEnum_AutoTaskType m_itType;
        public DateTime m_dpTime;
        /// <summary>
        /// Database holding the task, 'ESSystem' for system tasks.
        /// </summary>
        public string m_sDB;
        /// <summary>
        /// Application id; 0 for system tasks from getNextSchRs.
        /// </summary>
        public int m_lAppId;
    }
}
