/*
 * Runs the scheduled automatic tasks kept in the ES_TaskSche table, across the ESSystem database
 * and each database listed in ES_Application. getFstSch loads the earliest pending row (State 0)
 * into m_curSch through qry and qryNext, and the pTime and DB properties expose that row; Exec
 * then runs it. Exec marks the row as running and dispatches on its task type to the matching
 * repository or web-book call. It then writes the final state and message back and logs the
 * outcome. Its finally block queues the task's next run through insertNextTask and reports any
 * recorded error.
 */
using System;
using System.Text;
using CLDBCommon;
using ESBasic;
using ESBasic.Helpers;
using ESBasic.Security;
using ESBasic.Runnable;

using ESBasic.Collections;
using ESBasic.Logger;
using ESBasic.Helpers.CC;
using ESBasic.Loggers;
using ESPlus.Rules;
using ESPlus.Rules.Basic;
using ESPlus.Security;
using ESPlus.Application.Basic;
using ESPlus.Application.Basic.Server;
using ESPlus.Application.Statistics;
using ESPlus.Application.Template;
using ESPlus.Application.Template.Server;
using ESPlus.Application.BizNotifiction.Server;
using ESPlus.Application.Privilege.Server;
using ESPlus.Application.FavouriteCase.Server;
using ESPlus.Application.FavouriteCase;
using ESPlus.Application.Workflow;
using ESPlus.Application.Workflow.Server;
using ESPlus.Application.EntityRelation;
using ESPlus.Application.EntityRelation.Server;
using ESPlus.Application.Account;
using ESPlus.Application.Account.Server;
using ESPlus.Application.SmartRemind;
using ESPlus.Application.SmartRemind.Server;
using ESPlus.Application.Basic.XmlCfg;

namespace ESPlus.DataRepository
{
  
    /// <summary>
    /// One instance keeps the current row and the web book between calls, so getFstSch and Exec
    /// have to be called on the same instance, getFstSch first.
    /// </summary>
    public class ESTaskScheRepo:BaseDBOperator
    {
        /// <summary>
        /// The pending row chosen by the last qry call; it is null when no row matched or the query
        /// threw, and in that case Exec does nothing.
        /// </summary>
        private SchItem m_curSch= null;
        /// <summary>
        /// Created on first use by the archive, resave and init-data branches of Exec, connected
        /// with this object's connection state, and then kept for later calls.
        /// </summary>
        private EsWeb.Utility.ESWebBook m_webBook = null;
        /// <summary>
        /// Planned time of the current row as an OLE Automation date, or 0 when no row is loaded.
        /// </summary>
        public double pTime
        {
            get
            {
                if (m_curSch == null)
                    return 0;
                return m_curSch.planTime.ToOADate();
            }
        }
        /// <summary>
        /// Database name of the current row, or an empty string when none is loaded; rows from the
        /// system part of the query carry 'ESSystem'.
        /// </summary>
        public string DB
        {
            get
            {
                if (m_curSch == null)
                    return "";
                return m_curSch.dbName;
            }
        }

        /// <summary>
        /// Loads the next pending row and returns how many pending rows the query matched. A first
        /// call, or a call with nothing loaded, searches from today's midnight and excludes no row.
        /// Otherwise the search starts at the current row's planned time and excludes that row's
        /// number, so other rows planned for the same moment are still found.
        /// </summary>
        public int getFstSch(bool isFstCall)
        {
            ClearErr();
            if (!isFstCall&&m_curSch!=null)
                return qry(m_curSch.planTime,m_curSch.schNo);
            return qry(DateTime.Today, 0);
        }

        /// <summary>
        /// Runs the loaded row and returns true only when no step in the chosen branch failed;
        /// false is also returned after an exception. wiMsgToServer collects the messages from the
        /// web-book NewCase calls, and hasAutoRmd is cleared again after each reminder query.
        /// </summary>
        public bool Exec(ref int hasAutoRmd,ref string wiMsgToServer)
        {
            ClearErr();
            wiMsgToServer = "";
            hasAutoRmd = 0;
            bool rslt = true;
            // Base for the next run time: now, or the planned time if that is later. Example: a
            // row planned for 09:00 that runs at 09:05 gives 09:05, and the task's schedule is
            // asked for the time after that. Branches that stop early, such as an inactive feature
            // or a missing plan, leave it at this value.
            DateTime nextPtime = DateTime.Now;
            // Id passed to NotifyTaskExecErr when an error is reported: a plan's CreatorId, a
            // reminder's CreUid, or 1. It stays 0 when the failure comes before any branch sets
            // it.
            int err_log=0;
            try 
            {
                // Returning here still runs the finally block, which does nothing when no row is
                // loaded.
                if (m_curSch == null)
                    return true;

                cESParams processParams = new cESParams();
                processParams.SetInt(0, "SchNo", m_curSch.schNo);
                cESParams retParams = new cESParams();
                // State 2 with the running message is written and committed before the task
                // starts. While the task runs, the row no longer matches the State=0 filter in
                // qryNext, and a run that never reaches the final update leaves it at 2.
                retParams.SetInt(0, "State", 2);
                retParams.SetText(1, "Msg", k.dc(54618, "正在执行..."));
                retParams.SetDate(2, "ETime", DateTime.Now);
                m_oDba.UpdateTable("ES_TaskSche", retParams, processParams, null, null);
                m_oDba.CommitTrans();

                // flg holds the outcome of the last operation a branch performed and sets the
                // final State (1 for true, 2 for false). In the per-id loops it reflects only the
                // final id, while rslt turns false on any failure. Branches that find the feature
                // inactive leave it false.
                bool flg=false;
                if (m_curSch.planTime > nextPtime)
                    nextPtime = m_curSch.planTime;
                string msg = "";
                string fName = "";
                string applicableModParams = "";
                // Backup: loads the plan by task id and runs it. The next time comes from the
                // plan's schedule only when the plan was found.
                if (m_curSch.taskType == CESEnum_AutoTaskType.A01_BackupDb)
                {
                    fName = k.dc(54613, "数据库备份");
                    ESBKPlanRepo bkRep = new ESBKPlanRepo();
                    bkRep.Connect(m_oConnState, "", "");
                    cESBKPlan bkPlan = bkRep.GetOne(m_curSch.taskId);

                    if (bkPlan == null)
                    {
                        msg = " error:(" + bkRep.ErrNumber + ")" + bkRep.ErrDescription;
                        rslt = false;
                        m_err.SetError(msg);
                    }
                    else
                    {
                        err_log = 1;
                        flg = bkRep.Exec(bkPlan);
                        if (!flg)
                        {
                            msg=bkPlan.TaskName+": error:(" + bkRep.ErrNumber + ")" + bkRep.ErrDescription;
                            rslt = false;
                            m_err.SetError(msg);
                        }
                        else
                            msg = bkPlan.TaskName + ": succeeded.";
                    }
                    if (bkPlan != null)
                        nextPtime = bkPlan.Schedule.GetNextTime(nextPtime);
                }
                else if (m_curSch.taskType == CESEnum_AutoTaskType.A02_ArchDb)
                {
                    fName = k.dc(54614, "归档数据");
                    // A feature value of 0 or less only records a not-activated message. No error
                    // is set here, so no notification follows, but the final State is 2 because
                    // flg stays false.
                    if (m_oConnState.loginInfo.feature <= 0)
                        msg = k.dc(54619, "功能未激活，无法执行. ");
                    else
                    {
                        ESAFPlanRepo afRep = new ESAFPlanRepo();
                        afRep.Connect(m_oConnState, m_curSch.dbName, "");
                        ESAFPlan afPlan = afRep.GetOnePlan(m_curSch.taskId);
                        if (afPlan == null)
                        {
                            msg = " GetOne error:(" + afRep.ErrNumber + ")" + afRep.ErrDescription;
                            rslt = false;
                            m_err.SetError(msg);
                        }
                        else
                        {
                            // The web book is built and connected only once and is then reused by
                            // this and later Exec calls.
                            if (m_webBook == null)
                            {
                                m_webBook = new EsWeb.Utility.ESWebBook();
                                m_webBook.conn(this.m_oConnState);
                            }

                            err_log = afPlan.CreatorId;
                            // Plans whose name does not start with tmp_dgn_fill create one case
                            // per RtIds entry for the plan's single UserId; fill plans work per
                            // user instead.
                            if (!afPlan.Name.StartsWith("tmp_dgn_fill"))
                            {
                                string wiMsg = "";
                                // Example: RtIds "3,7" gives two NewCase calls, for "3" and then
                                // "7", and each appends its own line to msg.
                                string[] ids = afPlan.RtIds.Split(new char[] { ',' });
                                for (int i = 0; i < ids.Length; i++)
                                {
                                    flg = m_webBook.NewCase(m_curSch.dbName, ids[i], afPlan.UserId, ref wiMsg, "", m_curSch.appId, afPlan.ValidNotNull);
                                    if (flg)
                                        msg += afPlan.Name + ": new case " + ids[i] + " succeeded. \n";
                                    else
                                    {
                                        msg += afPlan.Name + ": new case " + ids[i] + " error:(" + m_webBook.errNumber() + ")" + m_webBook.errDesc() + "\n";
                                        rslt = false;
                                        m_err.SetError(msg);
                                    }

                                    // Each call's wiMsg is added to wiMsgToServer with "|||||" as
                                    // the separator.
                                    Pubfunc.f_appItemToList(wiMsg, ref wiMsgToServer, "|||||", false);
                                }
                            }
                            else
                            {
                                // When the fill plan names no users, the list is taken from
                                // cTmpRepo.GetAllByUserAuth for the plan's RtIds, using the
                                // schedule's database and app with user id 1.
                                if (string.IsNullOrWhiteSpace(afPlan.UserIds))
                                {
                                    cTmpRepo rpt = new cTmpRepo();
                                    CESTypeConnState conn2 = this.m_oConnState;
                                    conn2.db = m_curSch.dbName;
                                    conn2.loginInfo.appId = m_curSch.appId;
                                    conn2.loginInfo.userId = 1;
                                    rpt.Connect(conn2, "", "");
                                    afPlan.UserIds = rpt.GetAllByUserAuth(afPlan.RtIds);
                                }

                                // If the user list is still blank, nothing runs: flg stays false
                                // and msg stays empty.
                                if (!string.IsNullOrWhiteSpace(afPlan.UserIds))
                                {
                                    string wiMsg = "";
                                    // FillType 1 hands the whole plan to cESM.NewCaseNotify in one
                                    // call. Any other value creates a case for the full RtIds
                                    // string once for each user id.
                                    if (afPlan.FillType == 1)
                                    {
                                        cESM esm = new cESM();
                                        CESTypeConnState conn2 = this.m_oConnState;
                                        conn2.db = m_curSch.dbName;
                                        conn2.loginInfo.appId = m_curSch.appId;
                                        conn2.loginInfo.userId = 1;
                                        esm.Connect(conn2, "", "");
                                        if (!esm.NewCaseNotify(afPlan))
                                        {
                                            flg = false;
                                            rslt = false;
                                            m_err.SetError(esm.ErrInfo);
                                            msg = afPlan.Name + ": error:(" + esm.ErrNumber + ")" + esm.ErrDescription;
                                        }
                                        else
                                        {
                                            flg = true;
                                            msg = afPlan.Name + ": succeeded.";
                                        }
                                    }
                                    else
                                    {
                                        string[] uids = afPlan.UserIds.Split(new char[] { ',' });
                                        foreach (string uid_str in uids)
                                        {
                                            // Convert.ToInt32 throws on an id that is not a
                                            // number, which ends Exec through the catch block with
                                            // the next time not yet advanced.
                                            flg = m_webBook.NewCase(m_curSch.dbName, afPlan.RtIds, Convert.ToInt32(uid_str), ref wiMsg, "", m_curSch.appId, afPlan.ValidNotNull);
                                            if (flg)
                                                msg += afPlan.Name + ": new case " + afPlan.RtIds + " succeeded. \n";
                                            else
                                            {
                                                msg += afPlan.Name + ": new case " + afPlan.RtIds + " error:(" + m_webBook.errNumber() + ")" + m_webBook.errDesc() + "\n";
                                                rslt = false;
                                                m_err.SetError(msg);
                                            }

                                            Pubfunc.f_appItemToList(wiMsg, ref wiMsgToServer, "|||||", false);
                                        }
                                    }
                                }
                            }
                        }

                        // The next time is taken from the plan's schedule only when the plan was
                        // loaded, whatever the case results were.
                        if (afPlan != null)
                            nextPtime = afPlan.Schedule.GetNextTime(nextPtime);
                    }
                }
                else if (m_curSch.taskType == CESEnum_AutoTaskType.A04_SmartRemind)
                {
                    // Smart reminder: runs the reminder query's schedule on the schedule's
                    // database with user id 1.
                    fName = k.dc(54615, "智能备忘");
                    if (m_oConnState.loginInfo.feature <= 0)
                        msg = k.dc(54619, "功能未激活，无法执行.");
                    else
                    {
                        ESQryRepo rptRmd = new ESQryRepo();
                        cESQry rmd = null;
                        CESTypeConnState conn2 = this.m_oConnState;
                        conn2.db = m_curSch.dbName;
                        conn2.loginInfo.appId = m_curSch.appId;
                        conn2.loginInfo.userId = 1;
                        rptRmd.Connect(conn2, "", "");
                        flg = rptRmd.QrySchedule(m_curSch.taskId, ref hasAutoRmd, ref rmd);
                        // The value QrySchedule wrote into hasAutoRmd is dropped at once, so
                        // callers see 0 from this branch.
                        hasAutoRmd = 0;
                        err_log = rmd.CreUid;
                        if (!flg)
                        {
                            msg = rmd.Name + ": error:(" + rptRmd.ErrNumber + ")" + rptRmd.ErrDescription;
                            rslt = false;
                            m_err.SetError(msg);
                        }
                        else
                            msg = rmd.Name + ": succeeded.";
                        nextPtime = rmd.Schedule.GetNextTime(nextPtime);
                    }
                }
                else if (m_curSch.taskType == CESEnum_AutoTaskType.A05_Delete)
                {
                    fName = k.dc(54616, "删除过期备份");
                    // Expired-backup deletion. Unlike most branches, it neither checks the feature
                    // value nor sets user id 1 on the connection.
                    ESDelTaskRepo delRpt = new ESDelTaskRepo();
                    ESDelTask delTask = null;
                    CESTypeConnState conn2 = this.m_oConnState;
                    conn2.db = m_curSch.dbName;
                    conn2.loginInfo.appId = m_curSch.appId;
                    delRpt.Connect(conn2, "", "");
                    flg = delRpt.Execute(m_curSch.taskId, ref delTask);
                    err_log = 1;
                    if (!flg)
                    {
                        msg = delTask.Name + ": error:(" + delRpt.ErrNumber + ")" + delRpt.ErrDescription;
                        rslt = false;
                        m_err.SetError(msg);
                    }
                    else
                        msg = delTask.Name + ": succeeded.";
                    nextPtime = delTask.Schedule.GetNextTime(nextPtime);
                }
                else if (m_curSch.taskType == CESEnum_AutoTaskType.A07_SRSchedule)
                {
                    fName = "Tmp-Smart-Remind";

                    if (m_oConnState.loginInfo.feature <= 0)
                        msg = k.dc(54619, "功能未激活，无法执行.");
                    else
                    {
                        cTmpRmdRepo rptRmd = new cTmpRmdRepo();
                        cTmpRmd rmd = null;
                        CESTypeConnState conn2 = this.m_oConnState;
                        conn2.db = m_curSch.dbName;
                        conn2.loginInfo.appId = m_curSch.appId;
                        conn2.loginInfo.userId = 1;
                        rptRmd.Connect(conn2, "", "");
                        flg = rptRmd.QrySchedule(m_curSch.taskId, ref hasAutoRmd, ref rmd);
                        hasAutoRmd = 0;
                        err_log = rmd.CreUid;
                        if (!flg)
                        {
                            msg = applicableModParams + ": error:(" + rptRmd.ErrNumber + ")" + rptRmd.ErrDescription;
                            rslt = false;
                            m_err.SetError(msg);
                        }
                        else
                            msg = rmd.RmdName + ": succeeded.";
                        nextPtime = rmd.Schedule.GetNextTime(nextPtime);
                    }
                }
                else if (m_curSch.taskType == CESEnum_AutoTaskType.A06_SyncLdap || m_curSch.taskType == CESEnum_AutoTaskType.A09_SyncRpt)
                {
                    fName = k.dc(54617, "定时同步用户");

                    if (m_oConnState.loginInfo.feature <= 0)
                        msg = k.dc(54619, "功能未激活，无法执行.");
                    else
                    {
                        ESSyncLdap task=null;
                        ESSyncLdapRepo sRpt = new ESSyncLdapRepo();
                        CESTypeConnState conn2 = this.m_oConnState;
                        conn2.db = m_curSch.dbName;
                        conn2.loginInfo.appId = m_curSch.appId;
                        conn2.loginInfo.userId = 1;
                        sRpt.Connect(conn2, "", "");
                        flg = sRpt.LdapTimingSync(m_curSch.taskId,ref task);
                        err_log = 1;
                        if (!flg)
                        {
                            msg = fName + ": error:(" + sRpt.ErrNumber + ")" + sRpt.ErrDescription;
                            rslt = false;
                            m_err.SetError(msg);
                        }
                        else
                            msg = fName + ": succeeded.";
                        nextPtime = task.Schedule.GetNextTime(nextPtime);
                    }
                }
                else if (m_curSch.taskType == CESEnum_AutoTaskType.A11)
                {
                    fName = k.dc("R54620", "定时重存表单");
                    if (m_oConnState.loginInfo.feature <= 0)
                        msg = k.dc(54619, "功能未激活，无法执行.");
                    else
                    {
                        // rcs receives the record ids to resave. When it comes back empty after a
                        // successful lookup, nothing is resaved, flg keeps the lookup's true
                        // result, and msg stays empty.
                        string rcs = "";
                        ESResaveTaskRepo repOne = new ESResaveTaskRepo();
                        CESTypeConnState conn2 = this.m_oConnState;
                        conn2.db = m_curSch.dbName;
                        conn2.loginInfo.appId = m_curSch.appId;
                        repOne.Connect(conn2, "", "");
                        ESResaveTask task = null;
                        flg = repOne.GetResaveRcIds(m_curSch.taskId, ref task, ref rcs);
                        if (!flg)
                        {
                            msg = fName + "," + task.Name + ": error:(" + repOne.ErrNumber + ")" + repOne.ErrDescription;
                            rslt = false;
                            m_err.SetError(msg);
                        }
                        else if (!string.IsNullOrEmpty(rcs))
                        {
                            if (m_webBook == null)
                            {
                                m_webBook = new EsWeb.Utility.ESWebBook();
                                m_webBook.conn(this.m_oConnState);
                            }
                            flg = m_webBook.ReSave(m_curSch.dbName, rcs, 1, m_curSch.appId);
                            if (flg)
                                msg = fName + "," + task.Name + ": succeeded.";
                            else
                            {
                                msg = fName + "," + task.Name + ": error:(" + m_webBook.errNumber() + ")" + m_webBook.errDesc();
                                rslt = false;
                                m_err.SetError(msg);
                            }
                        }
                        nextPtime = task.Schedule.GetNextTime(nextPtime);
                    }
                }
                else if (m_curSch.taskType == CESEnum_AutoTaskType.A12)
                {
                    // Init data: loads the task from the schedule's database and passes its RtId
                    // and XmlData to the web book. When the task is missing, the next time is not
                    // advanced.
                    fName = k.dc("R54621", "定时初始化数据");
                    if (m_oConnState.loginInfo.feature <= 0)
                        msg = k.dc(54619, "功能未激活，无法执行.");
                    else
                    {
                        ESInitDataTaskRepo task1 = new ESInitDataTaskRepo();
                        task1.Connect(m_oConnState, m_curSch.dbName, "");
                        ESInitDataTask task = task1.GetOne(m_curSch.taskId);
                        if (task == null)
                        {
                            msg = fName + " GetOne error:(" + task1.ErrNumber + ")" + task1.ErrDescription;
                            rslt = false;
                            m_err.SetError(msg);
                        }
                        else
                        {
                            if (m_webBook == null)
                            {
                                m_webBook = new EsWeb.Utility.ESWebBook();
                                m_webBook.conn(this.m_oConnState);
                            }

                            flg = m_webBook.InitData(m_curSch.dbName, 1, task.RtId, task.XmlData, m_curSch.appId, false);
                            if (flg)
                                msg = fName + "," + task.Name + ": succeeded.";
                            else
                            {
                                msg = fName + "," + task.Name + ": error:(" + m_webBook.errNumber() + ")" + m_webBook.errDesc();
                                rslt = false;
                                m_err.SetError(msg);
                            }
                            nextPtime = task.Schedule.GetNextTime(nextPtime);
                        }
                    }
                }

                // Final update: State is 1 or 2 from flg, and the message is cut to its first 1000
                // characters. ETime is not rewritten, so it keeps the start time written earlier.
                processParams.Clear();
                retParams.Clear();
                processParams.SetInt(0, "SchNo", m_curSch.schNo);
                retParams.SetInt(0, "State", flg ? 1 : 2);
                retParams.SetText(1, "Msg", msg.Length > 1000 ? msg.Substring(0, 1000) : msg);
                m_oDba.UpdateTable("ES_TaskSche", retParams, processParams, null, null);
                m_oDba.CommitTrans();

                // Writes a log entry in the schedule's database with msg cut to 470 characters,
                // followed by the computed next time.
                ESSysLogRepo srLog = new ESSysLogRepo();
                srLog.Connect(m_oConnState, m_curSch.dbName, "");
                srLog.Add(new ESLogItem(fName, (msg.Length>470? msg.Substring(0,470):msg )+ " next: " + nextPtime, CESEnum_AppNo.FL_onlineTask));
                return rslt;
            }
            catch (System.Exception ee)
            {
                // Exceptions are recorded rather than rethrown; control goes through the finally
                // block and then returns false.
                m_err.SetError(ee);
            }
            finally
            {
                // Runs on every path where a row is loaded, including success and exceptions, so
                // the task is queued again even after a failure.
                if (m_curSch != null)
                {
                    try
                    {
                        // Errors raised while queueing the next run are recorded as well and can
                        // trigger the notification below.
                        insertNextTask(m_curSch.dbName,m_curSch.taskId, nextPtime, m_oDba);
                        m_oDba.CommitTrans();
                    }
                    catch (System.Exception ee)
                    {
                        m_err.SetError(ee);
                    }
                    // Any recorded error, whether from a branch, an exception or the queueing
                    // step, is reported once with err_log and the recorded description.
                    if (m_err.ErrNumber != 0)
                    {
                        cESM esm = new cESM();
                        esm.Connect(this.m_oConnState, "", "");
                        esm.NotifyTaskExecErr(m_curSch.taskId, m_curSch.taskType, m_curSch.dbName, err_log, m_err.ErrDescription);
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Adds a pending row for taskId at ptime unless one already exists for the same task, time
        /// and database, or the task is missing or disabled in that database's ES_AutoTask, or it
        /// has Cycle 9 with CustomInterval 0. The new row sets only SchNo, TaskId, PTime and Db, so
        /// State is whatever the table supplies by default.
        /// </summary>
        private void insertNextTask(string db,int taskId, DateTime ptime,CLDBCommon.IDBAccessor dba)
        {
            // The number is drawn before any check, so one is used up even when no row is
            // inserted.
            int schno = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.A35_TaskScheNo, 1, "");

            cESParams checkKeyParams = new cESParams();
            checkKeyParams.SetInt(0, "TaskId", taskId);
            checkKeyParams.SetDate(1, "PTime", ptime);
            checkKeyParams.SetText(2, "Db", db);
            // Duplicate guard: running Exec twice on the same row, or a next time equal to an
            // existing row's time, adds nothing new.
            IESRecordset rs = dba.SelectTable("ES_TaskSche", "SchNo", checkKeyParams, null, null);
            if (!rs.eof)
                return;

            // The task table is read from the named database with the dbo schema prefix, except on
            // the MySCT types, which use db.table naming.
            string sql = "select Enable,Cycle,CustomInterval from {0}.dbo.ES_AutoTask where TaskId ={1}";
            if (dba.DBMSType == DBMSTypes.MySCT|| dba.DBMSType == DBMSTypes.MySCTLight)
                sql = "select Enable,Cycle,CustomInterval from {0}.ES_AutoTask where TaskId ={1}";
            rs = dba.ExecQuery(string.Format(sql,db, taskId), null, null);
            if (rs.eof)
                return;

            if (rs.get_fieldsInt("Enable",0) == 0)
                return;
            if (rs.get_fieldsInt("Cycle", 0) == 9 && rs.get_fieldsInt("CustomInterval", 0)==0)
                return;

            cESParams retParams = new cESParams();
            retParams.SetInt(0, "SchNo",schno);
            retParams.SetInt(1, "TaskId", taskId);
            retParams.SetDate(2, "PTime", ptime);
            retParams.SetText(3, "Db", db);
            dba.InsertTable("ES_TaskSche", retParams);
        }

        /// <summary>
        /// Builds one query over all databases: the ESSystem part plus one part per ES_Application
        /// row. The parts are joined with union all and sorted by PTime, and the open recordset is
        /// returned to the caller.
        /// </summary>
        private IESRecordset qryNext(DateTime ptime, int schno)
        {
            // {0} is the application's database and {1} its AppId, inserted as text. ES_AutoTask
            // is read from that database, while ES_TaskSche is the connected database's table
            // filtered on its Db column.
            string sql = @"select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'{0}' as DB,{1} as AppId
            from {0}.dbo.ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='{0}'
            where PTime>= ? and State=0 and Schno<>? ";
            if (m_oDba.DBMSType == DBMSTypes.MySCT|| m_oDba.DBMSType == DBMSTypes.MySCTLight)
                sql = @"select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'{0}' as DB,{1} as AppId
                from {0}.ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='{0}'
                where PTime>= ? and State=0 and Schno<>? ";

            string sqlSys = @"select ts.SchNo,ts.TaskId,ts.PTime,at.TaskType,'ESSystem' as DB,0 as AppId
            from ES_AutoTask at join ES_TaskSche ts on at.TaskId=ts.TaskId and ts.Db='ESSystem'
            where PTime>= ? and State=0 and Schno<>? ";

            string sqlApp = "select AppId,Db from ES_Application";
            cESParams parms = new cESParams();

            // Positional parameters must follow the ? markers in order, with each part adding one
            // PTime and then one Schno. Example: two applications give three parts and six
            // parameters, at indices 0 to 5.
            parms.SetDate(0, "PTime", ptime);
            parms.SetInt(1, "Schno", schno);
            StringBuilder sb = new StringBuilder();
            sb.AppendLine(sqlSys);
            IESRecordset rs=m_oDba.ExecQuery(sqlApp, null, null);
            while (!rs.eof)
            {
                sb.AppendLine(" union all ");
                sb.AppendLine(string.Format(sql, rs.get_fieldsText("Db", null), rs.get_fieldsInt("AppId", 0)));

                parms.SetDate(parms.count, "PTime", ptime);
                parms.SetInt(parms.count, "Schno", schno);
                rs.MoveNext();
            }
            // The application list is released before rs is reused for the combined query.
            rs.Dispose();

            sqlApp = string.Format(@"select * from ({0}) t1 order by PTime",sb.ToString());
            rs = m_oDba.ExecQuery(sqlApp, parms,null);

            return rs;
        }

        /// <summary>
        /// Makes the first row from qryNext the current item and returns the recordset's row count.
        /// With no rows, m_curSch becomes null; on an exception it is also set to null, the error
        /// is recorded and 0 is returned.
        /// </summary>
        private int qry(DateTime ptime, int schno)
        {
            try
            {
                IESRecordset rs = qryNext(ptime,schno);
                if (!rs.eof)
                {
                    SchItem item = new SchItem();
                    item.schNo = rs.get_fieldsInt("SchNo", 0);
                    item.taskId = rs.get_fieldsInt("TaskId", 0);
                    item.taskType = (CESEnum_AutoTaskType)rs.get_fieldsInt("TaskType", 0);
                    item.planTime = rs.get_fieldsDate("PTime", default(DateTime));
                    item.dbName = rs.get_fieldsText("DB", "");
                    item.appId = rs.get_fieldsInt("AppId", 0);
                    m_curSch = item;
                }
                else
                    m_curSch = null;
                return rs.rowCount;
            }
            catch (System.Exception ee)
            {
                m_err.SetError(ee);
            }
            m_curSch = null;
            return 0;
        }


        /// <summary>
        /// One ES_TaskSche row together with its task type, database name and app id, as read by
        /// qry.
        /// </summary>
        private class SchItem
        {
            public int schNo;
            public int taskId;
            public CESEnum_AutoTaskType taskType;
            public DateTime planTime;
            public string dbName;
            public int appId;
            public SchItem()
            {

            }
        }
    }

   

}
