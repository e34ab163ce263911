/*
 * The entry point of the database upgrade tool, run on its own STA thread. Start reads the
 * version, an optional ESUpg flag and a comma-separated list of application databases from the
 * arguments or para.ini, and loads connection settings from server.ini in the server's install
 * folder. It upgrades ESSystem, then each application database using registration names from a
 * per-DBMS PackAppDB.ini, commits and closes, and optionally creates ESUpg. Progress goes to a
 * frmSys_PackDB window through showMsg. SaveLog collects log lines in m_oLogInfo, and WriteLog
 * writes them under dblog in the finally block. All state is static and shared by these steps.
 */
using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Collections.Generic;
using CLDBCommon;

namespace ESPackDB
{
    static class modMain
    {
        /// <summary>
        /// Key of the log list that receives every line, whatever database it belongs to.
        /// </summary>
        private const string cstAll = "all";

        private static string m_sVersion = "";

        /// <summary>
        /// Set to 1 when the argument after a numeric version asks for the ESUpg stage; otherwise
        /// 0.
        /// </summary>
        private static int m_iUpg = 0;

        private static string[] m_oParam = null;

        /// <summary>
        /// Comma-separated application database names. When still empty after argument parsing,
        /// they are read from ESSystem.
        /// </summary>
        private static string m_sAppDbNames = "";

        private static string m_sDbPwd;

        private static string m_sTargetDir;
        /// <summary>
        /// Connection settings filled by ReadIni_ and then adjusted in Start. They are shared by
        /// the accessor, the IDBM object and the ESUpg step.
        /// </summary>
        private static CESTypeConnState m_oSt = new CESTypeConnState();

        private static ServerIni m_oServerIni = null; // ini文件

        private static IDBAccessor m_oDba = null;

        private static IDBM20 m_oIDBM = null;

        /// <summary>
        /// Progress form used by showMsg and InitProgress; it is set only between its creation in
        /// Start and the finally block.
        /// </summary>
        private static frmSys_PackDB m_fPackDB;

        /// <summary>
        /// 日志信息
        /// </summary>
        private static Dictionary<string, List<string>> m_oLogInfo = new Dictionary<string, List<string>>();
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        /// <param name="param">The command-line arguments.</param>
        static void Main(params string[] param)
        {
            m_oParam = param;

            // WinForms dialogs need a single-threaded apartment, so the work runs on an STA thread
            // and Main waits for it with Join.
            Thread threadWinform = new Thread(new ParameterizedThreadStart(Start));
            threadWinform.SetApartmentState(ApartmentState.STA);
            threadWinform.Start();
            threadWinform.Join();

        }

        private static void Start(object sender)
        {
            string errMsg = "";
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            try
            {
                string _sProduct = "";

                // Accepts three argument forms. With no arguments, the version comes from
                // para.ini. If the first argument does not start with a digit, para.ini is still
                // read and the second argument is the database list. If it starts with a digit, it
                // is the version, followed by an optional ESUpg flag (int.Parse) and the list:
                // "9.1 1 A,B" gives version 9.1, m_iUpg 1 and databases A,B.
                if (m_oParam == null || m_oParam.Length == 0)
                {
                    modPackFunc.ReadPara(ref m_sVersion, ref _sProduct);

                }
                else if (!Pubfunc.IsNumeric(m_oParam[0].Substring(0, 1)))
                {
                    modPackFunc.ReadPara(ref m_sVersion, ref _sProduct);
                    int iLen = m_oParam.Length;
                    if (iLen > 1)
                    {
                        m_sAppDbNames = m_oParam[1];
                    }
                }
                else
                {
                    m_sVersion = m_oParam[0];
                    int iLen = m_oParam.Length;
                    if (iLen > 1)
                    {
                        m_iUpg = int.Parse(m_oParam[1]);
                    }
                    if (iLen > 2)
                    {
                        m_sAppDbNames = m_oParam[2];
                    }
                }

                // Log keys are created from the names known now. If the list is later read from
                // ESSystem, only the cstAll key exists and every line lands there.
                InitLog(m_sAppDbNames);

                // The install folder must be known before the log folder and server.ini paths
                // below are built from it.
                m_sTargetDir = modPackFunc.GetTargetPath_();

                string sTargetLogDir = m_sTargetDir + @"\dblog";
                if (!Directory.Exists(sTargetLogDir))
                {
                    Directory.CreateDirectory(sTargetLogDir);
                }
                SaveLog("PackDB begin");

                // Used only in the text shown when the upgrade reports an error. WriteLog builds
                // the real file names with each log key in place of xxx.
                string sTargetLog = sTargetLogDir + @"\ESPackDB_xxx_" + m_sVersion + ".log";

                ReadIni_();
                m_oSt.isLocal = 1;
                // Overrides the database name read from server.ini so the connection targets
                // ESSystem.
                m_oSt.db = "ESSystem";
                m_oSt.assigned = 1; // 2014.01.23 不升级密 这里还不是通过参数传密进来的。so文件读的数据库连接没有用到 SM4密钥加密，在这里保持为 1  modSM4_TBS.assigned
                m_oIDBM = IDBMFactory.CreateIDBM(m_oSt.dbmsType, m_oSt);
                m_oDba = DBHelper.CreateDba(m_oSt);

                // After a successful ReadIni_, pwdPlain is 1 and pwd already holds the decrypted
                // value, so the first branch applies.
                if (m_oSt.pwdPlain == 1)
                {
                    m_sDbPwd = m_oSt.pwd;
                }
                else
                {
                    m_sDbPwd = DBHelper.DecryptDbPwd_(m_oSt.pwd);
                }

                if (string.IsNullOrEmpty(m_sAppDbNames))
                {
                    // Relies on the ESSystem accessor created above.
                    m_sAppDbNames = modPackDB_1.GetAppDBs_(m_oDba);
                }

                m_fPackDB = new frmSys_PackDB();
                m_fPackDB.ShowAndReturn();
                // Spins for roughly two seconds (Seconds must exceed 1), pumping messages so the
                // modeless progress window is drawn before the blocking upgrade work starts.
                DateTime d1 = DateTime.Now;
                var flag = true;
                while (flag)
                {
                    DateTime d2 = DateTime.Now;
                    var diff = d2.Subtract(d1);
                    if (diff.Seconds > 1)
                    {
                        flag = false;
                    }
                    Application.DoEvents();
                }
                // Gives one bar step per showMsg call: one per application database, one for
                // ESSystem, and one more for ESUpg. For example, "A,B" with m_iUpg 1 gives 4 steps
                // of 25.
                int iStep = m_sAppDbNames.Split(',').Length + 1 + (m_iUpg == 1 ? 1 : 0);
                InitProgress(iStep);

                string sMsg = "";
                // Stays 0 for database systems other than SQL Server, and is still passed to
                // UpgESSystem_.
                long dbVersion = 0;
                if (m_oSt.dbmsType == DBMSTypes.SQLServer)
                {
                    m_oIDBM.GetVersion(ref sMsg, ref dbVersion);
                }
                showMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41105, "升级 @ 数据库 ......"), "ESSystem"));

                sMsg = "";
                bool blnUpgErr = false;
                // Read while the connection is still open, because the flag is needed only at the
                // end, after CloseConn.
                bool bShowErrorOnUpgradeDB = modPackDB_1.ShowErrorOnUpgradeDB(m_oDba);

                // Results come back through sMsg and blnUpgErr. The same blnUpgErr variable is
                // also passed to every UpgAppDB_ call below.
                modPackDB_1.UpgESSystem_(m_sVersion, m_oDba, m_oIDBM, m_oSt.uid, m_sDbPwd, ref sMsg, ref blnUpgErr, dbVersion);

                SaveLog(sMsg);

                // 读 需要添加或修改的 RegName app
                string sPath = "";
                // Each listed DBMS has its own folder under the startup path holding
                // PackAppDB.ini; any other type leaves sPath empty.
                if (m_oDba.DBMSType == DBMSTypes.KingbaseES)
                {
                    sPath = Application.StartupPath + "\\KingbaseES";
                }
                else if (m_oDba.DBMSType == DBMSTypes.DMDB)
                {
                    sPath = Application.StartupPath + "\\DM";
                }
                else if (m_oDba.DBMSType == DBMSTypes.SQLServer)
                {
                    sPath = Application.StartupPath + "\\MsSql";
                }
                else if (m_oDba.DBMSType == DBMSTypes.openGauss)
                {
                    sPath = Application.StartupPath + "\\openGauss";
                }
                string sIniFile = sPath + "\\PackAppDB.ini";
                string sRegNames = "";
                string sMsg2 = "";

                // Either early return skips the application databases, ESUpg and the alert message
                // after the try block, but finally still writes the logs.
                if (!modPackDB_1.ReadIni2Str(sIniFile, ref sRegNames, ref sMsg2))
                {
                    SaveLog("error in opening ini file [" + sIniFile + "], cannot upgrade application database. " + sMsg2);
                    return;
                }

                if (string.IsNullOrEmpty(sRegNames))
                {
                    SaveLog("the file [" + sIniFile + "] is empty.");
                    return;
                }

                // SQL Server adds names from a version-specific ini in the startup folder itself.
                // Versions above 8 use PackAppDB_2005.ini, others PackAppDB_2000.ini, and a
                // missing or empty file adds nothing.
                if (m_oSt.dbmsType == DBMSTypes.SQLServer)
                {
                    if (dbVersion > 8)
                    {
                        sIniFile = Application.StartupPath + "\\PackAppDB_2005.ini";
                    }
                    else
                    {
                        sIniFile = Application.StartupPath + "\\PackAppDB_2000.ini";
                    }

                    string sRegNames2 = "";
                    if (modPackDB_1.ReadIni2Str(sIniFile, ref sRegNames2, ref sMsg2) && !string.IsNullOrEmpty(sRegNames2))
                    {
                        sRegNames += "," + sRegNames2;
                    }
                }

                var dbs = m_sAppDbNames.Split(',');
                sMsg = "";
                for (int i = 0; i < dbs.Length; i++)
                {
                    showMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41105, "升级 @ 数据库 ......"), dbs[i]));
                    modPackDB_1.UpgAppDB_(m_sVersion, dbs[i], m_oDba, m_oIDBM, m_oSt.uid, m_sDbPwd, sRegNames, ref sMsg, ref blnUpgErr);
                    // With a database name, the line goes to cstAll and, if that database has a
                    // list, to its own log.
                    SaveLog(sMsg, dbs[i]);
                }
                // Commits once after all application databases. Any text in
                // modPackDBResaveDataWithSM4.AlertMsg is then gathered into errMsg for display
                // after logging.
                m_oDba.CommitTrans();
                if (!string.IsNullOrEmpty(modPackDBResaveDataWithSM4.AlertMsg))
                {
                    Pubfunc.f_appItemToList(modPackDBResaveDataWithSM4.AlertMsg,ref errMsg , "\r\n", false);
                }

                m_oDba.CloseConn();

                if (m_iUpg == 1)
                {
                    showMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41105, "升级 @ 数据库 ......"), "ESUpg"));
                    bool blndesUpg_ = false;
                    // ESUpg is created from the settings in m_oSt after the shared connection has
                    // been closed.
                    modInitDBFunc.CreateESUpg_(m_oSt, "", ref blndesUpg_, m_sVersion);
                    SaveLog(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41108, "已升级数据库 @"), "ESUpg"));
                }

                // The error dialog appears only when an upgrade error was reported and the
                // ShowErrorOnUpgradeDB value read earlier is set.
                if (blnUpgErr)
                {
                    if (bShowErrorOnUpgradeDB)
                    {
                        ErrorControl.EchoError(null, -1,
                            "250 升级过程中有错，找开发检查一下日志文件 " + sTargetLog + "。\n   注：此消息仅 250 升级时能看见，由 ESSystem..ES_HomeInfo.ShowErrorOnUpgradeDB 字段值为1决定，客户不会看见，因为客户执行升级时，出现的报错应该都是可以忽略的，所以仅在这里给出提示，以免漏过真正错误，2022.06.17");
                    }
                }
            }
            catch (Exception exp)
            {
                // Any exception, including bad arguments or a failed lookup, ends the run here,
                // and stages not yet reached are skipped.
                SaveLog("PackDB Error:" + exp.Message);
                ErrorControl.EchoError(null, -1, exp.Message);
            }
            finally
            {
                // Runs on every exit path, including the early returns, so the collected lines are
                // written.
                WriteLog();
                m_fPackDB = null;
            }
            // Shown last, after logs are written; errMsg is non-empty only when alert text was
            // collected.
            if (!string.IsNullOrEmpty(errMsg))
            {
                ErrorControl.EchoMsg(errMsg);
            }
        }

        /// <summary>
        /// 初始化日志信息
        /// </summary>
        /// <param name="dbs">升级数据库,用逗号分隔</param>
        private static void InitLog(string dbs)
        {
            // The cstAll list is always created first. A name repeated in dbs makes Add throw on
            // the duplicate key.
            m_oLogInfo.Add(cstAll, new List<string>());
            if (string.IsNullOrEmpty(dbs))
            {
                return;
            }
            string[] tempArr = dbs.Split(',');
            foreach (var item in tempArr)
            {
                m_oLogInfo.Add(item, new List<string>());
            }
        }

        /// <summary>
        /// 保存升级过程信息
        /// </summary>
        /// <param name="s"></param>
        /// <param name="db">升级数据库</param>
        private static void SaveLog(string s, string db = "")
        {
            // With a database name, the line goes to cstAll plus that database's list if it has
            // one. Without a name, it goes to every list, so shared steps appear in each
            // database's log.
            if (!string.IsNullOrEmpty(db))
            {
                m_oLogInfo[cstAll].Add(s);
                if (m_oLogInfo.ContainsKey(db))
                {
                    m_oLogInfo[db].Add(s);
                }
            }
            else
            {
                foreach (var key in m_oLogInfo.Keys)
                {
                    m_oLogInfo[key].Add(s);
                }
            }
        }

        /// <summary>
        /// 将日志信息写到dblog目录下面
        /// </summary>
        private static void WriteLog()
        {
            if (m_oLogInfo == null || m_oLogInfo.Count == 0)
            {
                return;
            }
            StreamWriter sw = null;
            string targetLogDir = m_sTargetDir + @"\dblog";
            // {0} is replaced by each log key, so key A with version 9.1 gives ESPackDB_A_9.1.log.
            // CreateText overwrites any existing file.
            string targetLogFile = targetLogDir + @"\ESPackDB_{0}_" + m_sVersion + ".log";
            foreach (var key in m_oLogInfo.Keys)
            {
                //当只有一个的时候，只写ESSystem的日志，否则会有两个日志，从而导致升级结果报告呈现出来两个日志
                if (key == cstAll && m_oLogInfo.Count > 1)
                {
                    continue;
                }
                try
                {
                    sw = File.CreateText(string.Format(targetLogFile, key));
                    foreach (var item in m_oLogInfo[key])
                    {
                        sw.WriteLine(item);
                    }
                }
                catch (Exception err)
                {
                    // A failure on one file is shown, and the loop moves on to the next key.
                    ErrorControl.EchoError(null, -1,
                        err.Message);
                }
                finally
                {
                    if (sw != null)
                    {
                        sw.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Reads server.ini from the install folder into m_oSt. Any exception makes it return false
        /// and leaves m_oSt partly filled.
        /// </summary>
        private static bool ReadIni_()
        {
            try
            {
                m_oServerIni = new ServerIni();
                m_oServerIni.Read(m_sTargetDir + @"\server.ini");
                m_oSt.server = m_oServerIni.server;
                m_oSt.port = m_oServerIni.port;
                m_oSt.dtcHost = m_oServerIni.dtcHost;
                m_oSt.dbmsType = m_oServerIni.dbmsType;
                m_oSt.dbServer = m_oServerIni.dbServer;
                m_oSt.dbPort = m_oServerIni.dbPort;
                m_oSt.db = m_oServerIni.db;
                m_oSt.uid = m_oServerIni.dbUid;
                m_oSt.pwd = DBHelper.DecryptDbPwd_(m_oServerIni.dbPwd);
                m_oSt.pwdPlain = 1;   // 这里读出来的 m_oServerIni.dbPwd 已经是 SM4 加密的。
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Shows the text and advances the progress bar one step; m_fPackDB must already exist.
        /// </summary>
        public static void showMsg(string msg)
        {
            m_fPackDB.ShowMessage(msg);
        }

        private static void InitProgress(int maxStep)
        {
            m_fPackDB.InitProgress(maxStep);
        }
    }
}
