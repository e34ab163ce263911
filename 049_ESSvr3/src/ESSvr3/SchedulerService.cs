namespace ESSvr3 {
  using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.IO;
  using System.Runtime.InteropServices;
  using System.Threading;
  using System.Xml;
  using CLDBCommon;

  [Guid("C2E20A49-6A63-4E9B-B6D3-E147A9AEB898"),
  ClassInterface(ClassInterfaceType.AutoDual),
  ComVisible(true)]
  public class SchedulerService {
    private int di;
    private bool dj;
    private DateTime dh = DateTime.Now;
    private CESTypeConnState dk;
    private cESSysSetting dl;
    private long dn = -1;
    private Dictionary<CESEnum_SysOpInterval, int> dm;
    private string dq = "";
    private int dp;
    private TaskRunner ds = new TaskRunner();
    private string dt = "";
    private string du = "";
    private SessionManager dr;
    private CESError dv = new CESError();
    private IDBAccessor dw;
    private string dx = "";

    public SchedulerService() {
    }
    public int ErrNumber {
      get { return dv.ErrNumber; }
    }

    public string ErrDescription {
      get { return dv.ErrDescription; }
    }

    public string DelSessions {
      get { return du; }
    }
    #region log

    public string Log {
      get { return dq; }
    }
    #endregion
    /// <summary>
    /// 获取服务进程开启用户
    /// </summary>
    /// <returns></returns>
    private static string dy() {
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
        v = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Cynoren\ES2016", "version");
        if (string.IsNullOrEmpty(v)) {
          v = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Wow6432Node\Cynoren\ES2016", "version");
        }
        return v;
      }
    }

    public string wiMsgToServer {
      get { return dt; }
    }
    #region cang

    public void SyncSystemId() {
      if (System.DateTime.Now > dh) {
        dh = System.DateTime.Now;
        return;
      }

      dv.Reset();
      try {
        ed();
        if (!dj) {
          di = dz();
          dj = true;
        }

        int dd = Convert.ToInt32((DateTime.Now - dh).TotalHours);
        dh = System.DateTime.Now;
        if (Math.Abs(dd) <= 2) {
          return;// 无需修正
        }

        di += dd; // 修正新的时间偏移量

        cESParams rs_par = new cESParams();
        cESParams rs_where = new cESParams();
        rs_par.SetInt(0, "MaxId", di >= 0 ? 0 : 1);
        rs_par.SetDate(1, "MaxDate", new DateTime(1900, 1, 1).AddHours(-1 * di));
        rs_where.SetInt(0, "IdName", 3);
        dw.UpdateTable("ES_SysId", rs_par, rs_where);

        dw.CommitTrans();
      } catch (Exception) {
      }
    }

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

    private static IDBAccessor ea(CESTypeConnState cs) {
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
        en();
        ed();
        if (dl == null) {
          ec(); // 读取超时值、Idle值
        }

        if (dv.HasError()) {
          return 0;
        }

        dn++;
        // 1.clear dead sessions
        if (dp > 0 && dm[CESEnum_SysOpInterval.esoii_EvClrOutSession] > 0 && dn % dm[CESEnum_SysOpInterval.esoii_EvClrOutSession] == 0) {
          ef("1.clear dead sessions.");
          ret = eg(dp, ref du);
        }

        //2. lock timeout
        if (dm[CESEnum_SysOpInterval.esoii_EvSetLockTime] > 0 && dn % dm[CESEnum_SysOpInterval.esoii_EvSetLockTime] == 0) {
          ef("2.set lock.");
          el();
          if (!dr.SetLocks()) {
            em(dr.ErrInfo);
          }
        }

        //3. auto_commit
        if (dm[CESEnum_SysOpInterval.esoii_EvAutoSqlCmd] > 0 && dn % dm[CESEnum_SysOpInterval.esoii_EvAutoSqlCmd] == 0) {
          ef("3.autocommit.");
          el();
          if (!dr.AutoCommit()) {
            em(dr.ErrInfo);
            string s = ResourceExternal.LoadResString(27303, "") + dr.ErrInfo.ErrDescription;
            DBHelper.LogSysAction(dw, dk, ResourceExternal.LoadResString(27304, ""), s);
            dw.CommitTrans();
          }
        }

        //6. 发送通知public公告
        if (dk.loginInfo.feature > 0 && dm[CESEnum_SysOpInterval.esoii_MakeNoticeState] > 0 && dn % dm[CESEnum_SysOpInterval.esoii_MakeNoticeState] == 0) {
          ef("4.maked notice.");
          el();
          if (!dr.SetNoticeState()) {
            em(dr.ErrInfo);
          }
        }

        //5.提醒邮件
        if (dk.loginInfo.feature > 0 && dl.UseSmtp == true && dm[CESEnum_SysOpInterval.esoii_MakeReminderMail] > 0 && dn % dm[CESEnum_SysOpInterval.esoii_MakeReminderMail] == 0) {
          ef("5.1. make reminder mails of workitems.");
          ei();//提醒邮件
          ef("5.2. sent mails.");
          ej();//发送邮件
        }

        // 通知委托
        ek();

        // 发送通知
        el();
        if (!dr.SendFWNotify()) {
          em(dr.ErrInfo);
        }
      } catch (Exception ex) {
        em(-1, ex.Message);
      }
      return ret;
    }

    private int eb(ref double pTime) {
      int ret = 0;

      // 无fstSch，等待
      while (true) { // 直到有fstSch或出错
        ret = GetFstSch(ref pTime, false);
        if (ds.ErrNumber == 0) {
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
      try {
        if (clearError) {
          en();
        }
        bool force = pTime == 0;
        int ret = 0;
        pTime = 0f;

        ed();
        ds.Connect(dk);
        ret = ds.LoadTask(force);
        if (ds.ErrNumber != 0) {
          em(ds.ErrInfo);
          return 0;
        }
        if (ret > 0) {
          pTime = ds.PlanTimeOle;
        }
        return ret;
      } catch (System.Exception ex) {
        em(-1, ex.Message);
      }
      return 0;
    }

    public void GetTimeOut() {
      ec();
    }

    public Int32 ExecSche(ref double pTime, ref int hasAutoRmd) {
      en();

      if (dk.assigned == 0) {
        ed();
        ds.Connect(dk);
      }

      try {
        string bos = ds.DbName;
        if (!string.IsNullOrEmpty(bos) && !Pubfunc.f_itemExists(bos, dx, ",")) {
          var dks = dk;
          dks.db = bos;
          el();
          dr.Connect(dks, "", dks.db); // 有可能跨dk打开
          dr.OpenLocalDB();
          dr.Connect(dk);

          Pubfunc.f_appItemToList(dks.db, ref dx);
        }
        if (!ds.ExecuteTask(ref hasAutoRmd, ref dt)) {
          em(ds.ErrInfo);
        }

        return eb(ref pTime);
      } catch (System.Exception ex) {
        pTime = 0f;
        em(-1, ex.Message);
      }
      return 0;
    }



    /// <summary>
    /// 调度、提醒、期限结点刷新
    /// </summary>
    /// <returns></returns>
    public bool RefreshScheTimeOnStartSvr() {
      try {
        en();
        ef("Refresh the schedules list when starting service.");

        ed();
        el();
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
                em(o.ErrInfo);
              }
            }
          }
        }

        return !dv.HasError();
      } catch (Exception ex) {
        em(-1, ex.Message);
        return false;
      }
    }

    private void ec() {
      var o = new ESSysSettingRepo();
      o.Connect(dk);
      dm = o.GetSysOpInteval();
      if (dm == null) {
        dv.SetError(o.ErrInfo);
        return;
      }

      dl = o.GetOption();
      dp = dl.TimeOut;
    }

    private void ed() {
      if (dk.assigned != 0) {
        return;
      }

      dk = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, "ESSystem", "", null);
      dk.clientInfo.version = g_sVersion;

      dw = DBHelper.CreateDba(dk);

      ee();
    }

    private void ee() {
      var wrap = new cESDBWrapperRegClass();
      var dks = dk;
      dks.db = "";

      try {
        const int MAX_COUNT = 32;
        int rtyCount = 0;
        while (true) {
          rtyCount++;
          if (wrap.B2F8176(dks.server, dks.port, dks.db, dks.token,
            (int)dks.dbmsType, (int)dks.dbDriverType,
            1, 0, "", dks.clientInfo.version)) {
            var s = dks.token + dks.db + '_' + 'b';
            IDBAccessor dba = new cDBAccessorCreator().CreateAccessor_Local(s);
            IESRecordset rs = dba.SelectTable("t1", "*");
            var s1 = rs.get_fields(0, "").ToString();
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
    private void ef(string msg) {
      dq += msg;
    }

    private int eg(int timeOut, ref string sessId) {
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
        if (!string.IsNullOrEmpty(dl.TimeOutExceptionUsers)) {
          XmlDocument xd = new XmlDocument();
          xd.LoadXml(dl.TimeOutExceptionUsers);
          ele = (XmlElement)xd.SelectSingleNode("root");
        }

        var errs = "";
        int errsCount = 0;
        while (!rs.eof) {
          if (eh(ele, rs.get_fieldsInt("appId", -1), rs.get_fieldsInt("UserId"))) {
            rs.MoveNext();
            continue;
          }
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

        if (delSession.Length > 0) {
          sessId = delSession.Substring(1);
        }
        string lStr = "";
        if (ret > 0) {
          lStr = ResourceExternal.ErrMsg(27301, new string[] { ret.ToString() }) + ", " + userNames;
        }
        if (errsCount > 0) {
          lStr = lStr + ResourceExternal.ErrMsg(27302, new string[] { errsCount.ToString() });
          lStr += errs;
        }

        DBHelper.LogSysAction(dw, dk, ResourceExternal.LoadResString(27300, ""), lStr);
        dw.CommitTrans();
      } catch (Exception ex) {
        em(-1, ex.Message);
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
    private bool eh(XmlElement xmlUsers, int appId, int userId) {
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
    private void ei() {
      el();

      if (dl.UseSmtp != true) {
        return;
      }
      if (!dr.MakeReminderMails()) {
        em(dr.ErrInfo); // 写日志
      }
    }

    /// <summary>
    /// 将发件箱的邮件发送出去
    /// </summary>
    /// <returns></returns>
    private void ej() {
      var s = new ESMailQ();
      s.Connect(dk);
      if (!s.SendWaitingEmail()) {
        em(s.ErrInfo); // 写日志
      }
    }

    /// <summary>
    /// 通知代办人去办理代办任务
    /// </summary>
    /// <returns></returns>
    private void ek() {
      el();
      dr.RevokeAgent();
    }
    #endregion
    #region pubfunc
    private void el() {
      if (dr != null) {
        return;
      }
      dr = new SessionManager();
      dr.Connect(dk);
    }

    private void em(CESError em) {
      dv.SetError(em.ErrNumber, dv.ErrDescription + em.ErrDescription);
    }

    private void em(int em, string em2) {
      dv.SetError(em, dv.ErrDescription + em2);
    }

    private void en() {
      dv.Reset();
      dq = "";
      du = "";
      dt = "";
    }
    #endregion
  }
}
