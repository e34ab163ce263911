/*
 * Entry point of the client auto-upgrade launcher. It reads the server, port, target version,
 * state and an optional file-id list from the command line. It refuses to run on a server machine
 * or across version boundaries that need a patch or a reinstall. Otherwise it stops a fixed set of
 * processes, downloads changed files from the sysFile table into TempUpg while writing upg.ini,
 * copies ESAutoUpg_1.exe and its culture resource files next to this program, and launches it. All
 * state lives in static fields set once in Start.
 */
using System;
using System.Linq;
using CLDBCommon;
using System.IO;
using System.Windows.Forms;

internal static class modMain
{
    /// <summary>
    /// Raw arguments, stored by Main so the STA thread can read them.
    /// </summary>
    private static string[] m_oParam;
    private static string m_sServer = "";
    private static int m_iPort = 0;
    private static string m_sVersion = "";
    /// <summary>
    /// Passed through unchanged as the last argument to ESAutoUpg_1.exe.
    /// </summary>
    private static int m_iState = 0;
    /// <summary>
    /// Comma-separated fileId values; when set, only those rows, and only those with content, are
    /// downloaded.
    /// </summary>
    private static string m_sIdList = "";

    private static string m_sLogPath;
    private static StreamWriter m_oLogFile;

    /// <summary>
    /// Progress window shared by Start and ReadFile2Local. It must exist before ReadFile2Local
    /// runs, because that method calls ShowMsg, InitProgress and Progress on it.
    /// </summary>
    private static frmAu_download m_fAuDownload;

    /// <summary>
    /// 主函数放到一个单独的STA线程中运行
    /// </summary>
    /// <param name="param"></param>
    static void Main(params string[] param)
    {

        m_oParam = param;
        // Start runs on its own thread so its apartment state can be set, and Join keeps the
        // process alive until that thread ends.
        System.Threading.Thread t = new System.Threading.Thread(Start);

        //设置其组件模型, 否则不支持COM组件.
        t.SetApartmentState(System.Threading.ApartmentState.STA);

        t.Start();

        t.Join();
    }

    private static void Start(object sender)
    {

        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);


        try
        {


            // No arguments means there is nothing to do. One to three arguments make the indexing
            // below throw, and the catch at the end reports that.
            if (m_oParam == null || m_oParam.Length == 0)
                return;

            m_sServer = m_oParam[0];
            m_iPort = int.Parse(m_oParam[1]);
            m_sVersion = m_oParam[2];
            // int.Parse throws on a non-numeric port or state, which also ends in that catch.
            m_iState = int.Parse(m_oParam[3]);
            if (m_oParam.Length > 4)
                m_sIdList = m_oParam[4];

             //是否为服务端.
            if (CheckIsServer())
            {
                ErrorControl.EchoError(null, -1, ResourceControl.LoadResString(28503, "这台机器安装的是服务端，请用升级补丁升级，或卸载重新安装。"), "");
                return;
            }

            //是否能在线升级.
            if (CanNotUpg_())
            {
                // The '@' in the template becomes the version in brackets, e.g. "[14.1.3]".
                ErrorControl.EchoError(null, -1, ResourceControl.GetErrMsg(ResourceControl.LoadResString(28505, "从当前版本到版本 @ 不能自动升级，请运行补丁程序。"), m_sVersion), "");
                return;
            }

            if (HavetoReInstall_())
            {
                ErrorControl.EchoError(null, -1, ResourceControl.GetErrMsg(ResourceControl.LoadResString(28513, "从当前版本到版本 @ 不能直接升级，必须卸掉当前版本，重新安装新版本。"), m_sVersion), "");
                return;
            }


            m_fAuDownload = new frmAu_download();
            m_fAuDownload.ShowAndReturn();


            DateTime TimeBegin = System.DateTime.Now;

            DateTime TimeEnd;
            TimeSpan mySpan;
            bool bWait = true;
            // Pumps messages for about two seconds. TimeSpan.Seconds is the whole-seconds part of
            // the elapsed time, so the loop exits once it reaches 2.
            while (bWait)
            {
                TimeEnd = System.DateTime.Now;

                mySpan = TimeEnd.Subtract(TimeBegin);

                if (mySpan.Seconds > 1)
                    bWait = false;

                Application.DoEvents();
            }

            string strKillProcess = @"ESAutoUpg_1.exe,ESClientAuto.exe,ESAdmin.exe,ESIMC.exe,ESSvcMgr.exe,ESSysAdmin.exe,PelleVia.exe,ES2012.exe,ES_Server.exe,ES_Server_Sec.exe,ES_SMCServer.exe,NFS_Server.exe,IM_Server.exe,EXCEL.exe,et.exe,aspnet_wp.exe,w3wp.exe,ESEnvironMonitorTool.exe,ESWindowsSecurity.exe";

            
            //关闭进程
            string[] strKillProcessArr = strKillProcess.Split(new char[] { ',' });
            // The same status text is shown once for each process in the list.
            for (int i = 0; i < strKillProcessArr.Length; i++)
            {
                //杀进程.
                m_fAuDownload.ShowMsg(ResourceControl.LoadResString(28504, "停止进程"));
                // Each name loses ".exe" before being passed to modCmd.TerminateTask. The replace
                // is case-sensitive, so "EXCEL.exe" becomes "EXCEL".
                modCmd.TerminateTask(strKillProcessArr[i].Replace(".exe", "")); 
            }
            m_fAuDownload.ShowMsg(ResourceControl.LoadResString(28500, "从服务器下载需要更新的文件...."));

            int iCount;
            string sTmpDir = "";

            // Returns the number of files written to the temp folder and sets sTmpDir. On error it
            // returns 0 after showing the error itself.
            iCount = ReadFile2Local(ref sTmpDir);

            m_fAuDownload.Close();

            // Files are copied and the upgrader launched only when at least one file was
            // downloaded.
            if (iCount > 0)
            {
                //file move, e.g. move content in temp dir to application dir
                File.Copy(sTmpDir + "\\" + "ESAutoUpg_1.exe", Application.StartupPath + "\\" + "ESAutoUpg_1.exe", true);
                // These copies expect the download to include ESAutoUpg_1.exe and all five culture
                // folders. File.Copy throws for a missing source, and the catch below then skips
                // the launch.
                File.Copy(sTmpDir + "\\" + @"en\ESAutoUpg_1.resources.dll", Application.StartupPath + @"\en\ESAutoUpg_1.resources.dll", true);
                File.Copy(sTmpDir + "\\" + @"zh-chs\ESAutoUpg_1.resources.dll", Application.StartupPath + @"\zh-chs\ESAutoUpg_1.resources.dll", true);
                File.Copy(sTmpDir + "\\" + @"zh-cht\ESAutoUpg_1.resources.dll", Application.StartupPath + @"\zh-cht\ESAutoUpg_1.resources.dll", true);
                File.Copy(sTmpDir + "\\" + @"zh-hans\ESAutoUpg_1.resources.dll", Application.StartupPath + @"\zh-hans\ESAutoUpg_1.resources.dll", true);
                File.Copy(sTmpDir + "\\" + @"zh-hant\ESAutoUpg_1.resources.dll", Application.StartupPath + @"\zh-hant\ESAutoUpg_1.resources.dll", true);


                // Quotes are stripped from the version so it stays a single quoted argument. With
                // version 14.1.3 and state 2 the line is "<startup>\ESAutoUpg_1.exe" "14.1.3" 2.
                string cmd = "\"" + Application.StartupPath + "\\" + "ESAutoUpg_1.exe\" \"" + m_sVersion.Replace("\"", "") + "\" " + m_iState;

                modCmd.runCmd1(cmd, true);

            }
        }
        catch (Exception myErr)
        {
            ErrorControl.EchoError(null, -1, "Error in getting files from server:" + myErr.Message, "");
        }
        finally
        { 
            //关闭日志文件
            CloseLogFile();
            m_fAuDownload = null;
        }


    }

    //关闭日志文件
    private static void CloseLogFile()
    {
        if (m_oLogFile != null)
            m_oLogFile.Close();

    }

    private static void WriteLog_(string msg)
    {
        if (m_oLogFile != null)
            m_oLogFile.WriteLine(msg);
    }



    private static bool CanNotUpg_()
    {
        //实际测下来,应该是放在更前面.
        //因为第一次安装时, ESAutoUpg被拷到服务器上, 因为不会实际重启升级机服务, 导致连接没有失效.
        //这样就不会再次获取连接，然后访问服务器，所以最好是在访问服务器之前就要先判断好从客户端应用程序到服务端版本
        //是否可以自动升级，或者需要重新安装；

        string localVersion = modCustomSetting.GetLocalVersion();


        // True when Pubfunc.verle holds for the local version against 9.2.5 and Pubfunc.verge
        // holds for the target against 9.2.6. The same applies with Pubfunc.verlt and
        // Pubfunc.verge around 14.1.3.
        if (Pubfunc.verle(localVersion,"9.2.5") && Pubfunc.verge(m_sVersion,"9.2.6"))
        {
            return true;
        }

        if (Pubfunc.verlt(localVersion, "14.1.3") && Pubfunc.verge(m_sVersion, "14.1.3"))
        {
            return true;
        }

        return false;


    }

    //升级 检查是否是服务端.如果是服务端话,提示用户使用补丁.
    private static bool CheckIsServer()
    {

        // Any one of the three services, or a module registry value containing "ESWeb", marks the
        // machine as a server.
        bool bOk = modService.CheckServiceExists("ES_Server");
        if (bOk)
            return true;

        bOk = modService.CheckServiceExists("ES_NFS_Service");
        if (bOk)
            return true;

        bOk = modService.CheckServiceExists("IMService");
        if (bOk)
            return true;


        string module = modReg.GetRegKeyValue(@"Software\Cynoren\ES2016", "module");
        if (module.IndexOf("ESWeb") > -1)
            return true;

        return false;
    }

    private static bool IsPathUnderDir(string baseDir, string fileName)
    {
        // The trailing separator stops a sibling such as TempUpg2 from matching the TempUpg
        // prefix. With baseDir C:\App\TempUpg, "en\a.dll" resolves inside and passes, while
        // "..\a.dll" resolves to C:\App\a.dll and fails.
        string root = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
        string full = Path.GetFullPath(baseDir + "\\" + fileName);
        return full.StartsWith(root, StringComparison.OrdinalIgnoreCase);
    }

    private static bool HavetoReInstall_()
    {
        string localVersion = modCustomSetting.GetLocalVersion();

        // Crossing 10.0, judged by Pubfunc.verlt on the local version and Pubfunc.verge on the
        // target, requires a fresh install instead of an upgrade.
        if (Pubfunc.verlt(localVersion, "10.0") && Pubfunc.verge(m_sVersion, "10.0"))
        {
            return true;
        }



        return false;
    }


    /// <summary>
    /// 将修改过的文件，从SQL SERVER中读出来，放到本地
    /// </summary>
    /// <returns></returns>
    private static int ReadFile2Local(ref string tmpDir)
    {
        try
        {
            
            // Connects under the name "ESUpg" before any login; the same accessor serves both
            // queries below.
            CESTypeConnState oConnState = DBHelper.GetConnBeforeLogin(m_sServer, m_iPort, "ESUpg", "");
            IDBAccessor oDbAccessor = DBHelper.CreateDba(oConnState,"");

            string sWhere = "";

            //根据客户机使用excel/wps,过滤用excel/wps编写的dll.
            int iClientHost = modCheckClient.GetClientHost_();
            // Each host value excludes the other host's dll, and any other value leaves sWhere
            // empty.
            if (iClientHost == 1)
                sWhere = "fileName<>'ESClient_wps.dll'";
            if (iClientHost == 2)
                sWhere = "fileName<>'JalbeLia.dll'";

            //file id 列表
            if (!string.IsNullOrEmpty(m_sIdList))
                Pubfunc.f_appItemToList("fileId in (" + string.Join(",", m_sIdList.Split(',').Select(s => s.Trim()).Where(s => { int id; return int.TryParse(s, out id); })) + ")", ref sWhere, " and ");

            // Entries in the id list are trimmed and non-integers are dropped, so "3, 7,x" yields
            // fileId in (3,7). Rows with null content are then excluded, but only when a list was
            // given.
            if (!string.IsNullOrEmpty(m_sIdList))
                Pubfunc.f_appItemToList("content is not null", ref sWhere, " and ");


            if (!string.IsNullOrEmpty(sWhere))
            {
                sWhere = " where " + sWhere;
            }

            string sql = "select fileId,fileName,ifNeedReg,folder,coverExists from sysFile";
            sql = sql + sWhere + " order by fileId";

            CLDBCommon.cESParams oParams = new cESParams();

            
            CLDBCommon.IESRecordset oRst = oDbAccessor.ExecQuery(sql, oParams);
            // Returning here leaves the temp folder and upg.ini untouched.
            if (oRst.rowCount == 0) return 0;


            tmpDir = Application.StartupPath + "\\TempUpg";

            string sysDir = modFileSystem.SysDirectory();


            if (!Directory.Exists(tmpDir))
                Directory.CreateDirectory(tmpDir);

            //生成一个描述升级文件以及字段的文件
            string upgradeFilePath = Application.StartupPath + "\\" + "upg.ini";
            if (File.Exists(upgradeFilePath))
                File.Delete(upgradeFilePath);
            // upg.ini holds the target version, then the temp folder, then one line per file to
            // download as name,ifNeedReg,folder, e.g. "a.dll,1,0".
            StreamWriter sw = File.CreateText(upgradeFilePath);
            sw.WriteLine(m_sVersion);
            sw.WriteLine(tmpDir);

            string willUpgDir = "";
            string fName = "";
            string tmp = "";
            int iCount = 0;

            m_fAuDownload.ShowMsg(ResourceControl.LoadResString(28506, "确定需要下载的文件......"));

            string fileIds = "";
            string fileNames = "";


            while (!oRst.eof)
            {
                // A folder value of 1 targets the system directory; any other value targets the
                // program folder.
                if (oRst.get_fieldsInt("folder", 0) == 1)
                    willUpgDir = sysDir;
                else
                    willUpgDir = Application.StartupPath;

                fName = oRst.get_fieldsText("fileName", "");

                //文件名必须位于临时目录之内.
                if (!IsPathUnderDir(tmpDir, fName))
                {
                    // Names that would resolve outside TempUpg are skipped and never counted.
                    oRst.MoveNext();
                    continue;
                }

                //为了无条件的重新安装.
                if (oRst.get_fieldsInt("coverExists", 0) == 0)
                {
                    // With coverExists 0, a target file that already exists is kept and not
                    // downloaded; any other value downloads the file again.
                    if (File.Exists(willUpgDir + "\\" + fName))
                    {
                        oRst.MoveNext();
                        continue;
                    }
                }

                iCount += 1;


                int iFileId = oRst.get_fieldsInt("fileId", 0);

                // Ids and names are collected in matching order for the second pass, which splits
                // both lists on commas.
                Pubfunc.f_appItemToList(iFileId.ToString(), ref fileIds, ",", false);
                Pubfunc.f_appItemToList(oRst.get_fieldsText("fileName"), ref fileNames, ",");

                tmp = fName + "," + oRst.get_fieldsInt("ifNeedReg", 0) + "," + oRst.get_fieldsInt("folder", 0);
                sw.WriteLine(tmp);
                oRst.MoveNext();
            }


            sw.Close();

            oRst.Close();

            // When every row was skipped, upg.ini still holds its two header lines, but nothing is
            // downloaded.
            if (fileIds == "")
            {
                return 0;
            }


            bool overwrite = false;

            // The progress bar spans the selected files, and Progress is called once per file
            // actually written.
            m_fAuDownload.InitProgress(iCount);


            //fileId转换成文件名拆分,拆分成文件lob存储用.
            sql = "select fileName,content from sysfile where fileId = ?";
            string[] sFileIdArr = fileIds.Split(new char[] { ',' });
            string[] sFileNameArr = fileNames.Split(new char[] { ',' });
            string strTmp = "";

            int iSuccessLen = 0;
            for (int j = 0; j < sFileIdArr.Length; j++)
            {

                // Status before each fetch; the first '@' is filled with the name collected in the
                // first pass.
                m_fAuDownload.ShowMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(28507, "下载文件 @ ......") + "begin " + sFileIdArr[j], sFileNameArr[j]));

                oParams = new cESParams();
                oParams.SetInt(0, "", int.Parse(sFileIdArr[j]));

                oRst = oDbAccessor.ExecQuery(sql, oParams);

                //日志中记录每个已经下载的文件.
                if (!oRst.eof && IsPathUnderDir(tmpDir, oRst.get_fieldsText("fileName", "")))
                {
                    // The row is fetched again by id, and its name was re-checked against TempUpg
                    // just above. An empty result or a name outside the folder is skipped without
                    // being counted.
                    fName = oRst.get_fieldsText("fileName", "");
                    m_fAuDownload.ShowMsg(ResourceControl.GetErrMsg(ResourceControl.LoadResString(28507, "下载文件 @ ......"), fName));

                    //是否包含目录,若包含目录,创建目录,提高readblob file的成功率.
                    if (fName.IndexOf(@"\") > -1)
                    {
                        // For names containing a backslash, the folder obtained through
                        // Pubfunc.GetPureFileName is created first so ReadBlobToFile can write
                        // into it.
                        strTmp = "";
                        Pubfunc.GetPureFileName(tmpDir + "\\" + fName, ref strTmp);
                        if (!Directory.Exists(strTmp))
                        {
                            Directory.CreateDirectory(strTmp);
                        }
                    }

                    oRst.ReadBlobToFile("content", tmpDir + "\\" + fName, ref overwrite);
                    m_fAuDownload.Progress();
                    iSuccessLen += 1;
                }


            }

            oRst.Close();

            // Counts the files written, which can be fewer than iCount when a row is missing or
            // fails the path check.
            return iSuccessLen;


        }
        catch (Exception myErr)
        {
            // Errors are shown here and reported as 0, so Start neither copies files nor launches
            // the upgrader.
            ErrorControl.EchoError(null, -1, myErr.Message, "");
            return 0;
        }


    }


}
