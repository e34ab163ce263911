/*
 * Runs the server's background housekeeping and scheduled-task work through a COM-visible class
 * that keeps state between calls. RunPeriodicTasks is meant to be called once per tick and decides
 * which jobs are due: clearing idle sessions, setting lock timeouts, auto-commit, notices,
 * reminder mails, agent revocation and notifications. GetFstSch and ExecSche drive the task
 * schedule: one loads the next planned task and its time, the other runs it and then waits for the
 * next. Each public entry point first calls ed, which opens the database connection the first time
 * it is needed. Errors add to one shared error object that ResetRun clears, and results are read
 * back through Log, DelSessions, wiMsgToServer and the error properties.
 */
namespace ESSvr3 {
  using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.IO;
  using System.Runtime.InteropServices;
  using System.Threading;
  using System.Xml;
  using CLDBCommon;

  /// <summary>
  /// The state lives in fields between calls, so one instance has to serve the whole run of the
  /// service; a fresh instance starts again at tick zero and reconnects.
  /// </summary>
  [Guid("C2E20A49-6A63-4E9B-B6D3-E147A9AEB898"),
  ClassInterface(ClassInterfaceType.AutoDual),
  ComVisible(true)]
  public class SchedulerService {
    private int di;
    private bool dj;
    private DateTime dh = DateTime.Now;
    private CESTypeConnState dk;
    private cESSysSetting sysOption;
    /// <summary>
    /// Starts at -1 so the first RunPeriodicTasks call raises it to 0, and 0 modulo any interval is
    /// 0, so every enabled job runs on that first call.
    /// </summary>
    private long tickCount = -1;
    /// <summary>
    /// Holds how many ticks apart each job runs; RunPeriodicTasks reads each key with the indexer,
    /// so a missing key throws and is reported through SetError.
    /// </summary>
    private Dictionary<CESEnum_SysOpInterval, int> opIntervals;
    private string logText = "";
    private int sessionTimeOut;
    private TaskRunner taskRunner = new TaskRunner();
    private string wiMsg = "";
    /// <summary>
    /// Holds the ids of sessions ended by the last clearing pass as a comma-separated list with no
    /// leading comma.
    /// </summary>
    private string delSessions = "";
    private SessionManager sessionManager;
    private CESError dv = new CESError();
    private IDBAccessor dw;
    /// <summary>
    /// Holds a comma list of databases already opened through OpenLocalDB, so ExecSche opens each
    /// one only once per instance.
    /// </summary>
    private string openedLocalDbs = "";

    public SchedulerService() {
    }
    public int ErrNumber {
      get { return dv.ErrNumber; }
    }

    public string ErrDescription {
      get { return dv.ErrDescription; }
    }

    public string DelSessions {
      get { return delSessions; }
    }
    #region log

    public string Log {
      get { return logText; }
    }
    #endregion
    /// <summary>
    /// 获取服务进程开启用户
    /// </summary>
    /// <returns></returns>
    private static string GetServiceUser() {
      // Runs whoami with its output redirected and no window, and returns the first line trimmed;
      // any failure, including no output at all, is written to the console and gives an empty
      // string.
      try {
        var psi = new ProcessStartInfo("whoami") {
          RedirectStandardOutput = true,
          UseShellExecute = false,
          CreateNoWindow = true
        };

        using (var process = Process.Start(psi)) {
          using (StreamReader sr = process.StandardOutput) {
            return sr.ReadLine().Trim();
          }
        }
      } catch (Exception e) {
        Console.WriteLine("Error retrieving current user: " + e.Message);
        return string.Empty;
      }
    }

    public static string g_sVersion {
      get {
        string v = "";
        // Reads the version from the native registry view first and falls back to the Wow6432Node
        // path, where 32-bit installs write on a 64-bit system; the result is empty if neither key
        // exists.
        v = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Cynoren\ES2016", "version");
        if (string.IsNullOrEmpty(v)) {
          v = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Wow6432Node\Cynoren\ES2016", "version");
        }
        return v;
      }
    }

    public string wiMsgToServer {
      get { return wiMsg; }
    }
    #region cang

    public void SyncSystemId() {
      // Whenever the clock is past the stored time, the stored time is moved up to now and nothing
      // else happens; the rest runs only when the clock is at or before the stored time.
      if (System.DateTime.Now > dh) {
        dh = System.DateTime.Now;
        return;
      }

      dv.Reset();
      try {
        // Makes sure the connection exists, then loads the stored hour offset from ES_SysId on the
        // first pass only.
        ed();
        if (!dj) {
          di = dz();
          dj = true;
        }

        // Rounds the clock shift to whole hours, so a shift of two hours or less in either
        // direction is treated as no shift.
        int dd = Convert.ToInt32((DateTime.Now - dh).TotalHours);
        dh = System.DateTime.Now;
        if (Math.Abs(dd) <= 2) {
          return;// 无需修正
        }

        // For example, if the clock goes back five hours, dd is -5 and the offset falls by 5.
        di += dd; // 修正新的时间偏移量

        cESParams rs_par = new cESParams();
        cESParams rs_where = new cESParams();
        // Stores the offset as a sign flag plus a date shifted from the fixed base date; an offset
        // of -5 gives MaxId 1 and a date five hours after the base, which dz reads back as -5.
        rs_par.SetInt(0, "MaxId", di >= 0 ? 0 : 1);
        rs_par.SetDate(1, "MaxDate", new DateTime(1900, 1, 1).AddHours(-1 * di));
        rs_where.SetInt(0, "IdName", 3);
        dw.UpdateTable("ES_SysId", rs_par, rs_where);

        // Any failure while updating or committing is swallowed, so the method gives no error to
        // the caller.
        dw.CommitTrans();
      } catch (Exception) {
      }
    }

    /// <summary>
    /// Reads the ES_SysId row with IdName 3 and turns its date into a whole number of hours after
    /// the fixed base date; it returns 0 when there is no row or MaxId is 0, and otherwise the
    /// negated hour count.
    /// </summary>
    private int dz() {
      cESParams rs_where = new cESParams();
      rs_where.SetInt(0, "IdName", 3);
      IESRecordset rs = dw.SelectTable("ES_SysId", "maxId,maxDate",
        rs_where, "", "ESSystem");
      if (rs.eof) {
        return 0;
      }
      int maxId = rs.get_fieldsInt("MaxId", 0);
      System.DateTime maxDate = rs.get_fieldsDate("MaxDate", default(DateTime));

      int iTmp = Convert.ToInt32((maxDate - new DateTime(1900, 1, 1)).TotalHours);
      if (maxId == 0) {
        return iTmp - iTmp;
      } else {
        return -1 * iTmp;
      }
    }

    /// <summary>
    /// Gives null when the connection state is not assigned or when creating the accessor throws,
    /// so callers must check for null.
    /// </summary>
    private static IDBAccessor CreateDba(CESTypeConnState cs) {
      if (cs.assigned == 0) {
        return null;
      }

      try {
        cDBAccessorCreator dbaCreator = new cDBAccessorCreator();
        return dbaCreator.CreateAccessor(cs.server, cs.port, cs.proxy, cs.db,
          cs.token, cs.dbmsType, cs.dbDriverType, cs.isLocal != 0, cs.isWeb, cs.loginInfo.sesId);
      } catch {
        return null;
      }
    }

    /// <summary>
    /// 检查设置：
    ///   1. sys, option超时值，清理死会话
    ///   2. sysop，定时操作设置：设置锁超时
    ///   先检查&提交autocommit,之后才能考虑其他
    /// </summary>
    /// <returns></returns>
    public int RunPeriodicTasks() {
      int ret = 0;
      try {
        // Clears the error, log, session list and message from the last call before anything runs,
        // so the properties show this call only.
        ResetRun();
        ed();
        // Options are loaded only once, but if loading fails sysOption stays null and the next
        // tick tries again.
        if (sysOption == null) {
          LoadSysOptions(); // 读取超时值、Idle值
        }

        if (dv.HasError()) {
          return 0;
        }

        // Each job runs when its interval is above zero and the tick count divides by it; with an
        // interval of 3 a job runs on ticks 0, 3, 6 and so on.
        tickCount++;
        // 1.clear dead sessions
        if (sessionTimeOut > 0 && opIntervals[CESEnum_SysOpInterval.esoii_EvClrOutSession] > 0 && tickCount % opIntervals[CESEnum_SysOpInterval.esoii_EvClrOutSession] == 0) {
          AddLog("1.clear dead sessions.");
          // Runs only when the options give a positive timeout, and the returned count of ended
          // sessions becomes this method's result.
          ret = ClearDeadSessions(sessionTimeOut, ref delSessions);
        }

        //2. lock timeout
        if (opIntervals[CESEnum_SysOpInterval.esoii_EvSetLockTime] > 0 && tickCount % opIntervals[CESEnum_SysOpInterval.esoii_EvSetLockTime] == 0) {
          AddLog("2.set lock.");
          EnsureSessionManager();
          if (!sessionManager.SetLocks()) {
            SetError(sessionManager.ErrInfo);
          }
        }

        //3. auto_commit
        if (opIntervals[CESEnum_SysOpInterval.esoii_EvAutoSqlCmd] > 0 && tickCount % opIntervals[CESEnum_SysOpInterval.esoii_EvAutoSqlCmd] == 0) {
          AddLog("3.autocommit.");
          EnsureSessionManager();
          // A failed auto-commit is also written to the system action log and committed on its
          // own, besides being added to the error text.
          if (!sessionManager.AutoCommit()) {
            SetError(sessionManager.ErrInfo);
            string s = ResourceExternal.LoadResString(27303, "") + sessionManager.ErrInfo.ErrDescription;
            DBHelper.LogSysAction(dw, dk, ResourceExternal.LoadResString(27304, ""), s);
            dw.CommitTrans();
          }
        }

        //6. 发送通知public公告
        if (dk.loginInfo.feature > 0 && opIntervals[CESEnum_SysOpInterval.esoii_MakeNoticeState] > 0 && tickCount % opIntervals[CESEnum_SysOpInterval.esoii_MakeNoticeState] == 0) {
          AddLog("4.maked notice.");
          EnsureSessionManager();
          if (!sessionManager.SetNoticeState()) {
            SetError(sessionManager.ErrInfo);
          }
        }

        //5.提醒邮件
        if (dk.loginInfo.feature > 0 && sysOption.UseSmtp == true && opIntervals[CESEnum_SysOpInterval.esoii_MakeReminderMail] > 0 && tickCount % opIntervals[CESEnum_SysOpInterval.esoii_MakeReminderMail] == 0) {
          // Mail jobs also need the feature value that ee read to be positive and SMTP to be
          // turned on in the options.
          AddLog("5.1. make reminder mails of workitems.");
          MakeReminderMails();//提醒邮件
          AddLog("5.2. sent mails.");
          SendWaitingMails();//发送邮件
        }

        // 通知委托
        RevokeAgents();

        // 发送通知
        EnsureSessionManager();
        // Agent revocation and notification sending run on every tick, with no interval check.
        if (!sessionManager.SendFWNotify()) {
          SetError(sessionManager.ErrInfo);
        }
      } catch (Exception ex) {
        // An exception stops the remaining jobs for this tick, but ret keeps any session count
        // already set.
        SetError(-1, ex.Message);
      }
      return ret;
    }

    /// <summary>
    /// Blocks the caller and retries once a minute until the task runner loads without error,
    /// keeping errors from earlier tries because clearError is false.
    /// </summary>
    private int WaitForFstSch(ref double pTime) {
      int ret = 0;

      // 无fstSch，等待
      while (true) { // 直到有fstSch或出错
        ret = GetFstSch(ref pTime, false);
        if (taskRunner.ErrNumber == 0) {
          break;
        } else {
          Thread.Sleep(1000 * 60);//1分钟
        }
      }
      return ret;
    }

    /// <summary>
    /// 通过GetOvertime，获取第一个调度项
    /// 0:无
    /// 1:有
    /// </summary>
    /// <returns></returns>
    public int GetFstSch(ref double pTime, bool clearError = true) {
      // A pTime of zero on entry forces a full reload; on return pTime holds the planned time as
      // an OLE date number when a task is found, and 0 otherwise.
      try {
        if (clearError) {
          ResetRun();
        }
        bool force = pTime == 0;
        int ret = 0;
        pTime = 0f;

        ed();
        taskRunner.Connect(dk);
        ret = taskRunner.LoadTask(force);
        if (taskRunner.ErrNumber != 0) {
          SetError(taskRunner.ErrInfo);
          return 0;
        }
        if (ret > 0) {
          pTime = taskRunner.PlanTimeOle;
        }
        return ret;
      } catch (System.Exception ex) {
        SetError(-1, ex.Message);
      }
      return 0;
    }

    public void GetTimeOut() {
      LoadSysOptions();
    }

    public Int32 ExecSche(ref double pTime, ref int hasAutoRmd) {
      ResetRun();

      // Connects the task runner only when no connection exists yet; otherwise it keeps the
      // connection from an earlier GetFstSch.
      if (dk.assigned == 0) {
        ed();
        taskRunner.Connect(dk);
      }

      try {
        string bos = taskRunner.DbName;
        // Opens the task's own database with OpenLocalDB before running it, then points the
        // session manager back at the main connection so later jobs use it.
        if (!string.IsNullOrEmpty(bos) && !Pubfunc.f_itemExists(bos, openedLocalDbs, ",")) {
          var dks = dk;
          dks.db = bos;
          EnsureSessionManager();
          sessionManager.Connect(dks, "", dks.db); // 有可能跨dk打开
          sessionManager.OpenLocalDB();
          sessionManager.Connect(dk);

          Pubfunc.f_appItemToList(dks.db, ref openedLocalDbs);
        }
        // A failed run only records the error; the method still goes on to load the next task so
        // the schedule keeps moving.
        if (!taskRunner.ExecuteTask(ref hasAutoRmd, ref wiMsg)) {
          SetError(taskRunner.ErrInfo);
        }

        return WaitForFstSch(ref pTime);
      } catch (System.Exception ex) {
        pTime = 0f;
        SetError(-1, ex.Message);
      }
      return 0;
    }



    /// <summary>
    /// 调度、提醒、期限结点刷新
    /// </summary>
    /// <returns></returns>
    public bool RefreshScheTimeOnStartSvr() {
      // Goes through ESSystem and every database listed in ES_Application and recalculates the
      // schedule of each enabled auto task; one task failing does not stop the rest, and the
      // result is false if any of them failed.
      try {
        ResetRun();
        AddLog("Refresh the schedules list when starting service.");

        ed();
        EnsureSessionManager();
        List<string> al = new List<string>();
        al.Add("ESSystem");
        // 获取所有bos库
        IESRecordset rs = dw.SelectTable("ES_Application", "Db");
        while (!rs.eof) {
          al.Add(rs.get_fieldsText("Db"));
          rs.MoveNext();
        }

        var o = new ESAutoTaskRepo();
        foreach (string db in al) {
          o.Connect(dk, db);
          var ts = o.GetAll();
          foreach (var t in ts) {
            if (t.Enable) {
              if (!o.RefreshSche(t)) {
                SetError(o.ErrInfo);
              }
            }
          }
        }

        return !dv.HasError();
      } catch (Exception ex) {
        SetError(-1, ex.Message);
        return false;
      }
    }

    /// <summary>
    /// When the interval table cannot be read, the error is recorded and sysOption and the timeout
    /// keep their earlier values.
    /// </summary>
    private void LoadSysOptions() {
      var o = new ESSysSettingRepo();
      o.Connect(dk);
      opIntervals = o.GetSysOpInteval();
      if (opIntervals == null) {
        dv.SetError(o.ErrInfo);
        return;
      }

      sysOption = o.GetOption();
      sessionTimeOut = sysOption.TimeOut;
    }

    /// <summary>
    /// Does nothing once the connection is assigned; otherwise it connects to ESSystem through the
    /// loopback address on port 7777, sets the client version and creates the accessor that the
    /// rest of the class uses.
    /// </summary>
    private void ed() {
      if (dk.assigned != 0) {
        return;
      }

      dk = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, "ESSystem", "", null);
      dk.clientInfo.version = g_sVersion;

      dw = DBHelper.CreateDba(dk);

      ee();
    }

    /// <summary>
    /// Calls the wrapper with the database name cleared, then reads the feature value that gates
    /// the notice and reminder-mail jobs.
    /// </summary>
    private void ee() {
      var wrap = new cESDBWrapperRegClass();
      var dks = dk;
      dks.db = "";

      try {
        // When the wrapper reports error 922, it retries up to 32 more times, waiting 10, 20, and
        // so on up to 60 seconds between tries; any other error stops at once.
        const int MAX_COUNT = 32;
        int rtyCount = 0;
        while (true) {
          rtyCount++;
          if (wrap.B2F8176(dks.server, dks.port, dks.db, dks.token,
            (int)dks.dbmsType, (int)dks.dbDriverType,
            1, 0, "", dks.clientInfo.version)) {
            // Opens a local store named from the token, the empty database name and the suffix _b,
            // and reads the first field of table t1.
            var s = dks.token + dks.db + '_' + 'b';
            IDBAccessor dba = new cDBAccessorCreator().CreateAccessor_Local(s);
            IESRecordset rs = dba.SelectTable("t1", "*");
            var s1 = rs.get_fields(0, "").ToString();
            // Splits on the three-character sequence as a whole and parses the third part; a
            // non-number gives 0, and too few parts throw and are swallowed below.
            string[] arr = s1.Split(new string[] { "\n\r\t" }, StringSplitOptions.None);
            int.TryParse(arr[2], out dk.loginInfo.feature);
            break;
          } else {
            if (wrap.errNumber != 922 || rtyCount > MAX_COUNT) {
              break;
            }
            // database in update status.
            Thread.Sleep(10000 * (rtyCount > 6 ? 6 : rtyCount));
          }
        }
      } catch (Exception) {
      }
    }
    #endregion

    #region cang es_int.sess
    // 日志
    private void AddLog(string msg) {
      // Messages are joined with no separator, and ResetRun clears them at the start of each run.
      logText += msg;
    }

    /// <summary>
    /// With no error it returns the number of sessions ended, and sessId is given their ids; a
    /// negative timeout does nothing.
    /// </summary>
    private int ClearDeadSessions(int timeOut, ref string sessId) {
      if (timeOut < 0) {
        return 0;
      }

      int ret = 0;

      try {
        sessId = "";
        SessionManager m = new SessionManager();
        var dks = dk;
        string delSession = "";
        cESParams pars = new cESParams();
        // A timeout of zero adds no date filter, so every session row is selected and ended with
        // an empty reason; that case then returns 0 without logging or filling sessId.
        if (timeOut > 0) {
          System.DateTime dt1 = DateTime.Now.AddMinutes(-1 * timeOut);//dt1是dt减去TimeOut分钟之后的时间，即小于该时间的记录需删除
          pars.SetDate(0, "lastActTime", dt1, false, "<");
        }
        IESRecordset rs = dw.SelectTable("ES_v_SesLog", "sesId,appId,db,UserName,UserId", pars);

        string userNames = "";
        if (rs.eof) {
          return 0;
        }

        XmlElement ele = null;
        // Users exempt from the timeout come from XML in the options with a root element; without
        // it, nobody is exempt.
        if (!string.IsNullOrEmpty(sysOption.TimeOutExceptionUsers)) {
          XmlDocument xd = new XmlDocument();
          xd.LoadXml(sysOption.TimeOutExceptionUsers);
          ele = (XmlElement)xd.SelectSingleNode("root");
        }

        var errs = "";
        int errsCount = 0;
        while (!rs.eof) {
          if (IsExceptedUser(ele, rs.get_fieldsInt("appId", -1), rs.get_fieldsInt("UserId"))) {
            rs.MoveNext();
            continue;
          }
          // Each row connects a fresh session manager with that row's application and database, so
          // the session is ended in its own context.
          dks.loginInfo.appId = rs.get_fieldsInt("appId"); //强制模拟
          dks.db = rs.get_fieldsText("db");
          m.Connect(dks);

          var sid = rs.get_fieldsText("sesId");
          if (m.TerminateSession(sid, timeOut > 0 ? ResourceExternal.LoadResString(27305, "") : "")) {
            delSession += "," + sid;
            ret++;
            Pubfunc.f_appItemToList(rs.get_fieldsText("UserName"), ref userNames);
          } else {
            errs += '\n' + m.ErrDescription;
            errsCount++;
          }

          rs.MoveNext();
        }

        if (timeOut == 0) {
          return 0;
        }

        // Every id is added with a leading comma, so the first character is dropped to give a
        // clean list.
        if (delSession.Length > 0) {
          sessId = delSession.Substring(1);
        }
        string lStr = "";
        if (ret > 0) {
          // The log text puts the ended count and user names first, then the failure count and
          // each failure message on its own line.
          lStr = ResourceExternal.ErrMsg(27301, new string[] { ret.ToString() }) + ", " + userNames;
        }
        if (errsCount > 0) {
          lStr = lStr + ResourceExternal.ErrMsg(27302, new string[] { errsCount.ToString() });
          lStr += errs;
        }

        DBHelper.LogSysAction(dw, dk, ResourceExternal.LoadResString(27300, ""), lStr);
        dw.CommitTrans();
      } catch (Exception ex) {
        SetError(-1, ex.Message);
      }
      return ret;
    }

    /// <summary>
    /// 判断某用户是否属于除外情况
    /// </summary>
    /// <param name="xmlUsers"></param>
    /// <param name="appId"></param>
    /// <param name="userId"></param>
    /// <returns></returns>
    private bool IsExceptedUser(XmlElement xmlUsers, int appId, int userId) {
      // Finds the user element whose appId attribute matches and checks whether the user id
      // appears in its comma-separated userIds attribute; with no XML or no match, the user is not
      // exempt.
      if (xmlUsers == null) {
        return false;
      }
      XmlNode eu = xmlUsers.SelectSingleNode(string.Format("user[@appId='{0}']", appId));
      if (eu == null) {
        return false;
      }
      string userIds = ((XmlElement)eu).GetAttribute("userIds");

      return Pubfunc.f_itemExists(userId.ToString(), userIds, ",");
    }

    /// <summary>
    /// 创建提醒邮件
    /// </summary>
    /// <returns></returns>
    private void MakeReminderMails() {
      EnsureSessionManager();

      // Checked again here because the caller's SMTP test can be bypassed if this method is called
      // from elsewhere.
      if (sysOption.UseSmtp != true) {
        return;
      }
      if (!sessionManager.MakeReminderMails()) {
        SetError(sessionManager.ErrInfo); // 写日志
      }
    }

    /// <summary>
    /// 将发件箱的邮件发送出去
    /// </summary>
    /// <returns></returns>
    private void SendWaitingMails() {
      // Sends the waiting mail through a separate mail queue connected to the main connection, not
      // through the session manager.
      var s = new ESMailQ();
      s.Connect(dk);
      if (!s.SendWaitingEmail()) {
        SetError(s.ErrInfo); // 写日志
      }
    }

    /// <summary>
    /// 通知代办人去办理代办任务
    /// </summary>
    /// <returns></returns>
    private void RevokeAgents() {
      EnsureSessionManager();
      sessionManager.RevokeAgent();
    }
    #endregion
    #region pubfunc
    /// <summary>
    /// The manager is created once and connected to the main connection at that time; ExecSche may
    /// change its target for a short while but always points it back.
    /// </summary>
    private void EnsureSessionManager() {
      if (sessionManager != null) {
        return;
      }
      sessionManager = new SessionManager();
      sessionManager.Connect(dk);
    }

    /// <summary>
    /// Keeps the latest error number but adds each description to those already there, so several
    /// failures in one run all show in ErrDescription.
    /// </summary>
    private void SetError(CESError err) {
      dv.SetError(err.ErrNumber, dv.ErrDescription + err.ErrDescription);
    }

    private void SetError(int errNumber, string errDescription) {
      dv.SetError(errNumber, dv.ErrDescription + errDescription);
    }

    /// <summary>
    /// Each public entry point calls this first; GetFstSch skips it when clearError is false so
    /// errors from retries add up.
    /// </summary>
    private void ResetRun() {
      dv.Reset();
      logText = "";
      delSessions = "";
      wiMsg = "";
    }
    #endregion
  }
}
