/*
 * Runs scheduled automatic tasks one at a time, stepping through schedule rows in (nextTime,
 * IDSched) order. getFstSch loads the next row into m_firstSchedule, starting from today on the
 * first call and from just after the held row afterwards; pTime and DB expose that row. Exec marks
 * the row as status 2, hands the task to the backup, AF, report-query or auto-delete repository by
 * type, writes the final status and message back, queues the task's following run time and logs
 * the outcome. Exec returns true without doing anything unless getFstSch has loaded a row first.
 */
using System;
using CLDBCommon;
using CoESOakLib;
using System.Runtime.CompilerServices;
using ESWebbook8.ESWeb10;

public class ESTaskScheRepo : BaseDBOperator
{
    /// <summary>
    /// The schedule row currently held; null when none was found or the last lookup threw.
    /// </summary>
    private tagSchedule m_firstSchedule;
    /// <summary>
    /// Web client for AF tasks, created and connected on the first AF run and reused by later Exec
    /// calls on this instance.
    /// </summary>
    private ESWebBook m_AFWebCli;

    /// <summary>
    /// The held row's run time as an OLE Automation date (days since 30 Dec 1899), or 0 when no row
    /// is held.
    /// </summary>
    public double pTime
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get
        {
            if (m_firstSchedule == null) return 0;
            return m_firstSchedule.nextTime.ToOADate();
        }
    }

    public string DB
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        get
        {
            // Returns an empty string rather than null when no row is held.
            if (m_firstSchedule == null) return "";
            return m_firstSchedule.db;
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public int getFstSch(bool isFstCall)
    {
        ClearErr();
        // On later calls the held row's (nextTime, sIDSched) acts as a cursor, so the next lookup
        // returns the row after it; otherwise the search starts at today's midnight with ID 0.
        if ( !isFstCall && m_firstSchedule != null)
            return _getFSidSchFromDB(m_firstSchedule.nextTime, m_firstSchedule.sIDSched);
        return _getFSidSchFromDB(DateTime.Today, 0);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool Exec(ref int hasAutoRmd, ref string wiMsgToServer)
    {
        ClearErr();
        wiMsgToServer = "";
        hasAutoRmd = 0;
        bool bRlt = true;
        try
        {
            // No row held is treated as success.
            if (m_firstSchedule == null) return true;

            cESParams IParam = new cESParams();
            // Marks the row as status 2 with a cleared message and a timestamp, committed before
            // the task runs.
            IParam.SetInt(0, "IDSched", m_firstSchedule.sIDSched, false, null);

            cESParams OParam = new cESParams();
            OParam.SetInt(0, "Status", 2, false, null);
            OParam.SetText(1, "ErrDesc", "", false, false, null);
            OParam.SetDate(2, "UpdateWhen", DateTime.Now);
            m_oDba.UpdateTable("Get_Schedule_It",  OParam, IParam);
            m_oDba.CommitTrans();

            Boolean isRun = false;
            // Base time for the next run is the later of now and the slot time. For example, a
            // slot of 09:00 run at 09:05 bases the next time on 09:05.
            DateTime dt = DateTime.Now;
            if (m_firstSchedule.nextTime > dt)
                dt = m_firstSchedule.nextTime;
            string strInfo = "";
            string strMethod = "";
            string strErrDesc = "";
            
            // If no branch below applies, or AF or REPORT_QRY is skipped because feature is 0,
            // isRun stays false, strInfo stays empty and dt stays at the base time.
            if (m_firstSchedule.taskType == CESEnum_AutoTaskType.AUTO_TASK_BK)
            {
                strMethod = "BK";
                ESBKPlanRepo oRepo = new ESBKPlanRepo();
                oRepo.Connect(m_oConnState, "", "");
                cESBKPlan oBK = oRepo.GetOne(m_firstSchedule.nIDTask);
                if (oBK == null)
                {
                    strInfo = "Error:" + oRepo.ErrNumber + "(" + oRepo.ErrDescription;
                    bRlt = false;
                    m_err.SetError(strInfo);
                }
                else
                {
                    isRun = oRepo.Exec(oBK);
                    if (!isRun)
                    {
                        strInfo = oBK.TaskName + "Error:" + oBK.ErrNumber + "(" + oBK.ErrDescription;
                        bRlt = false;
                        m_err.SetError(strInfo);
                    }
                    else
                    {
                        strInfo = oBK.TaskName + "执行COMPLETED";
                    }
                }
                // The next run time is only advanced when the plan loaded; otherwise dt stays at
                // the base time.
                if (oBK != null)
                    dt = oBK.Schedule.GetNextTime(dt);
            }
            else if (m_firstSchedule.taskType == CESEnum_AutoTaskType.AUTO_TASK_AF)
            {
                if (m_oConnState.loginInfo.feature > 0)
                {
                    strMethod = "AF";
                    ESAFPlanRepo oRepo = new ESAFPlanRepo();
                    oRepo.Connect(m_oConnState, "", "");
                    ESAFPlan oAF = oRepo.GetOnePlan(m_firstSchedule.nIDTask);
                    if (oAF == null)
                    {
                        strInfo = "Error:" + oRepo.ErrNumber + "(" + oRepo.ErrDescription;
                        bRlt = false;
                        m_err.SetError(strInfo);
                    }
                    else
                    {
                        if (m_AFWebCli == null)
                        {
                            m_AFWebCli = new ESWebBook();
                            m_AFWebCli.conn(m_oConnState.server, m_oConnState.port);
                        }
                        string strRlt = "";
                        // RtIds is comma separated, and each ID gets its own NewCase call. bRlt
                        // turns false if any call fails, but isRun keeps only the last call's
                        // result.
                        string[] arrApplID = oAF.RtIds.Split(',');
                        for (int i = 0; i < arrApplID.Length; i++)
                        {
                            isRun = m_AFWebCli.NewCase(oAF.db, arrApplID[i], oAF.UserId, ref strRlt, "", m_firstSchedule.appType, oAF.ValidNotNull);
                            if (isRun)
                            {
                                strInfo = strInfo + oAF.Name + "(" + arrApplID[i] + ")执行COMPLETED";
                            }
                            else
                            {
                                strInfo = strInfo + oAF.Name + "(" + arrApplID[i] + ")执行FAIL" + "Error:" + m_AFWebCli.errNumber() + "(" + m_AFWebCli.errDesc() + ")";
                                bRlt = false;
                                m_err.SetError(strInfo);
                            }
                            // Each call's strRlt is added to wiMsgToServer under "AF".
                            Pubfunc.f_appItemToList(strRlt, ref wiMsgToServer, "AF", false);
                        }
                    }
                    if (oAF != null)
                        dt = oAF.Schedule.GetNextTime(dt);
                }
            }
            else if (m_firstSchedule.taskType == CESEnum_AutoTaskType.AUTO_TASK_REPORT_QRY)
            {
                if (m_oConnState.loginInfo.feature > 0)
                {
                    strMethod = "REPORT_QRY";
                    ESQryRepo oRepo = new ESQryRepo();
                    cESQry oQry = null;
                    // The connection state is pointed at the schedule's database and app type,
                    // with user ID 1, before the repository connects.
                    CESTypeConnState oConnState = m_oConnState;
                    oConnState.db = m_firstSchedule.db;
                    oConnState.loginInfo.appId = (int)m_firstSchedule.appType;
                    oConnState.loginInfo.userId = 1;
                    oRepo.Connect(oConnState, "", "");
                    isRun = oRepo.QrySchedule(m_firstSchedule.nIDTask, ref hasAutoRmd, ref oQry);
                    // Whatever QrySchedule wrote to hasAutoRmd is overwritten, so callers always
                    // receive 0.
                    hasAutoRmd = 0;
                    if (!isRun)
                    {
                        strInfo = strErrDesc + " Error:" + oRepo.ErrNumber + "(" + oRepo.ErrDescription;
                        bRlt = false;
                        m_err.SetError(strInfo);
                    }
                    else
                    {
                        strInfo = oQry.Name + "执行COMPLETED";
                    }
                    dt = oQry.Schedule.GetNextTime(dt);
                }
            }
            else if (m_firstSchedule.taskType == CESEnum_AutoTaskType.AUTO_TASK_AUTODEL)
            {
                strMethod = "AUTODEL";
                ESDelTaskRepo oRepo = new ESDelTaskRepo();
                ESDelTask oTask = null;
                // Same connection setup as the report query branch, but userId is left unchanged.
                CESTypeConnState oConnState = m_oConnState;
                oConnState.db = m_firstSchedule.db;
                oConnState.loginInfo.appId = (int)m_firstSchedule.appType;
                oRepo.Connect(oConnState, "", "");
                isRun = oRepo.Execute(m_firstSchedule.nIDTask, ref oTask);
                if (!isRun)
                {
                    strInfo = "Error:" + oRepo.ErrNumber + "(" + oRepo.ErrDescription;
                    bRlt = false;
                    m_err.SetError(strInfo);
                }
                else
                {
                    strInfo = oTask.Name + "执行COMPLETED";
                }
                dt = oTask.Schedule.GetNextTime(dt);
            }

            IParam.Clear();
            OParam.Clear();
            IParam.SetInt(0, "IDSched", m_firstSchedule.sIDSched, false, null);
            // Final status is 1 when the task ran and 2 otherwise, and ErrDesc holds the
            // accumulated message.
            OParam.SetInt(0, "Status", isRun ? 1 : 2, false, null);
            OParam.SetText(1, "ErrDesc", strInfo, false, false, null);
            m_oDba.UpdateTable("Get_Schedule_It",  OParam, IParam);
            m_oDba.CommitTrans();

            // Queues the task's next run at dt, and the insert is committed just after.
            _addSchToNextTime(m_firstSchedule.nIDTask, dt, m_oDba);
            m_oDba.CommitTrans();

            ESSysLogRepo oLogRepo = new ESSysLogRepo();
            oLogRepo.Connect(m_oConnState, "", "");
            oLogRepo.Add(new ESLogItem(strMethod, strInfo + "下次执行时间::" + dt, CESEnum_AppNo.ESAPP_PM_SCHEDULING, CESEnum_LogType.eLog_Event, ""));
            return bRlt;
        }
        catch (Exception ex)
        {
            // Any exception is recorded and makes Exec return false. Updates already committed are
            // kept.
            m_err.SetError(ex);
        }
        return false;
    }

    /// <summary>
    /// Adds a schedule row for IDTask at schTime unless one already exists for that task and time,
    /// so repeated runs never queue the same slot twice. Committing is left to the caller.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private void _addSchToNextTime(int IDTask, DateTime schTime, IDBAccessor iDba)
    {
        // A new process ID is taken from DBHelper.GetSysId even when the existence check then
        // returns early.
        int nProcID = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SYSID_PROC, 1);
        cESParams IParam1 = new cESParams();
        IParam1.SetInt(0, "IDTask", IDTask, false, null);
        IParam1.SetDate(1, "nextTime", schTime);
        IESRecordset rs = iDba.SelectTable("Get_Schedule_Set", "Status", IParam1, null, null, null);
        // A non-empty result means that slot is already queued.
        if (!rs.eof)
            return;
        cESParams IParam = new cESParams();
        IParam.SetInt(0, "IDProc", nProcID, false, null);
        IParam.SetInt(1, "IDTask", IDTask, false, null);
        IParam.SetDate(2, "nextTime", schTime, false, null);
        iDba.InsertTable("Get_Schedule_It", IParam, null, null, null);
    }

    /// <summary>
    /// One row of the due-schedule query, copied column by column in _getFSidSchFromDB.
    /// </summary>
    private class tagSchedule
    {
        public int sIDSched;
        public int nIDTask;
        public CESEnum_AutoTaskType taskType;
        public DateTime nextTime;
        public string db;
        public int appType;
    }

    /// <summary>
    /// Finds the earliest ON_SCHEDULE row for agents of type 6 strictly after the (dt_right,
    /// right_IDSched) cursor and stores it in m_firstSchedule. Ties on nextTime are broken by
    /// IDSched. With a cursor of (10:00, 5), (10:00, 7) qualifies while (10:00, 3) and (09:00, 9)
    /// do not. Returns the row count, or 0 on error.
    /// </summary>
    private int _getFSidSchFromDB(DateTime dt_right, int right_IDSched)
    {
        try
        {
            string strSql = "SELECT a.IDAgent,a.IDSched,IDTask,AutoTaskType,nextTime,db,AppType" +
"	FROM _vw_sch a" +
"	JOIN _vw_ag  b" +
"	ON (a.IDAgent=b.IDAgent AND a.apptype=b.apptype)" +
"	JOIN master_app d ON (a.apptype=d.apptype)" +
"	WHERE d.Method='ON_SCHEDULE' AND b.IPAddr=? AND b.agtype=6 AND ((nextTime>?) OR (nextTime=? AND IDSched>?))" +
"	ORDER BY nextTime asc,IDSched ASC LIMIT 1";
            cESParams oParams = new cESParams();
            oParams.SetDate(0, "IPAddr", dt_right);
            oParams.SetInt(1, "IPAddr", right_IDSched);
            IESRecordset oRs = m_oDba.ExecQuery(strSql, oParams, null);
            if (!oRs.eof)
            {
                m_firstSchedule = new tagSchedule();
                m_firstSchedule.sIDSched = oRs.get_fieldsInt("IDSched");
                m_firstSchedule.nIDTask = oRs.get_fieldsInt("IDTask");
                m_firstSchedule.taskType = (CESEnum_AutoTaskType)oRs.get_fieldsInt("AutoTaskType");
                m_firstSchedule.nextTime = oRs.get_fieldsDate("nextTime");
                m_firstSchedule.db = oRs.get_fieldsText("db");
                m_firstSchedule.appType = oRs.get_fieldsInt("AppType");
            }
            else
                m_firstSchedule = null;
            // LIMIT 1 means this is at most 1.
            return oRs.rowCount;
        }
        catch (Exception ex)
        {
            m_err.SetError(ex);
        }
        // After an exception no row is held, so a following Exec does nothing.
        m_firstSchedule = null;
        return 0;
    }
}
