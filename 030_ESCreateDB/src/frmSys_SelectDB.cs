/*
 * Runs a modal WinForms dialog where the user picks a database product, driver, server and login,
 * tests the connection, and then creates or upgrades the ESSystem, ESModel, ESUpg and application
 * databases. Picking a product runs getDBDriver, checkDBState, CheckDBIsLocal and checkSampleDB,
 * which fill the driver list and show or hide controls; the two location radio buttons and leaving
 * the server box run the same checks again. OK goes through btnOK_Click into Deal, which validates
 * the input, writes server.ini, builds m_oIDBM via InitDBM, and then either keeps and upgrades the
 * existing databases or drops and recreates them. Later steps read fields set earlier, such as
 * m_iDBType, m_bDbServerIsLocal and m_oSt, and m_sNewDbs records the databases created so far so
 * that Cancel can drop them. A result line goes to InstallDBResult.txt, which is opened on Load
 * and closed when the form closes.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using CoESDBWrapperLib_x64;

public partial class frmSys_SelectDB : baseForm
{
    /// <summary>
    /// Database-management object built by InitDBM from m_oSt. It stays null until Deal runs, and
    /// Deal rebuilds it through IDBMFactory each time it switches the main database for KingbaseES
    /// or OpenGauss.
    /// </summary>
    private IDBM20 m_oIDBM = null;
    /// <summary>
    /// Set only by CheckDBIsLocal: true when the "local" radio button is checked or the server part
    /// of the name resolves to this machine. It decides whether SQL Server names get the "." form,
    /// whether folders are created locally and which controls ControlEnable turns back on.
    /// </summary>
    private bool m_bDbServerIsLocal = false;
    /// <summary>
    /// Folder of the install log, set by OpenLogFile to the target path plus "\dblog".
    /// </summary>
    private string m_sLogPath;
    /// <summary>
    /// Folder for the data files, copied from txtPath in Deal before SelectKeepDB reads it for the
    /// suggested backup path; CreateDB_1 and RegApp also use it.
    /// </summary>
    private string m_sDBPath;
    /// <summary>
    /// Set by ShowAndReturn before the dialog opens, because InitForm and CreateFlagFile read it
    /// during Load.
    /// </summary>
    private string m_sTargetPath;
    /// <summary>
    /// Version string used in the log file name and passed to the upgrade routines and
    /// WriteVersion2DB_.
    /// </summary>
    private string m_sVersion;
    /// <summary>
    /// Open only between OpenLogFile and CloseLogFile inside one Deal run; WriteLog_ does nothing
    /// while it is null.
    /// </summary>
    private StreamWriter m_oLogFile = null;
    /// <summary>
    /// Result file that stays open from Load until the form closes; stays null if creating it
    /// failed.
    /// </summary>
    private StreamWriter m_oFlagFile = null;
    /// <summary>
    /// Comma-separated names of the application databases. CreateNewDB and CreateSampleDB fill it,
    /// or it is read lazily from ES_Application through GetAppDbNames before a backup, drop or
    /// version write.
    /// </summary>
    private string m_sAppDbs = "";
    /// <summary>
    /// Databases created during this run. Each name is appended before its create call, so a create
    /// that fails halfway is still listed for Rollback to drop.
    /// </summary>
    private string m_sNewDbs = "";
    /// <summary>
    /// Major server version from GetVersion, filled only for SQLServer and otherwise left at 0.
    /// UpgApps picks the 2005 ini when it is above 8, and CreateSampleDB needs at least 9.
    /// </summary>
    private long m_lVer = 0;
    /// <summary>
    /// Connection description that InitDBM fills and that IDBMFactory, DBHelper.CreateDba and the
    /// modInitDBFunc helpers receive.
    /// </summary>
    private CESTypeConnState m_oSt = new CESTypeConnState();
    /// <summary>
    /// Machine name, filled lazily by TestConnect_ or InitDBServer. It is replaced by "." in local
    /// SQL Server names and saved as dtcHost in server.ini.
    /// </summary>
    private string m_sComputer = "";
    /// <summary>
    /// Same order as cboDB.Items as InitDBServer fills them, which GetSelectedDB relies on when it
    /// maps a selected index back to an instance name.
    /// </summary>
    private List<string> m_oDBInstance = new List<string>(); //数据库实例名称（服务名）列表
    /// <summary>
    /// Stays 0 until cboDBProduct raises SelectedIndexChanged, which happens as soon as InitForm
    /// binds the product list.
    /// </summary>
    private CLDBCommon.DBMSTypes m_iDBType = 0;
    /// <summary>
    /// Passed unchanged to CanConnect and written to server.ini as connStrTemplate.
    /// </summary>
    private string m_sConnStrTemplate = "";

    /// <summary>
    /// Loaded once on Load; getDBDriver filters it again on every product change.
    /// </summary>
    private List<string> m_arrODBCDriver;//64位系统上安装的ODBC驱动列表

    /// <summary>
    /// Static, so alerts collected from modPackDBResaveDataWithSM4 during UpgradeDB persist for the
    /// life of the process. Entries are joined with CRLF and shown once near the end of Deal.
    /// </summary>
    private static string m_sAlertMsg = "";

    /// <summary>
    /// The designer gives lblMsg a single border; it is removed here so the message area shows no
    /// frame.
    /// </summary>
    public frmSys_SelectDB()
    {
        InitializeComponent();
        lblMsg.BorderStyle = BorderStyle.None;
    }

    /// <summary>
    /// Stores the target folder and version before ShowDialog because the Load handler already
    /// needs them, then returns whatever DialogResult the form ends with.
    /// </summary>
    public DialogResult ShowAndReturn(string targetPath, string version)
    {
        m_sTargetPath = targetPath;
        m_sVersion = version;
        StartPosition = FormStartPosition.CenterParent;
        this.ShowDialog();
        return this.DialogResult;
    }

    /// <summary>
    /// The driver list has to be loaded before InitForm. Binding the product list there selects the
    /// first product and runs getDBDriver, which loops over m_arrODBCDriver. CreateFlagFile comes
    /// after InitForm because InitForm creates the target folder the flag file is written into.
    /// </summary>
    private void frmSys_DBSetting_Load(object sender, EventArgs e)
    {
        DBAgent oDba = new DBAgent();
        m_arrODBCDriver = oDba.GetSQLDriverList();

        InitForm();
        CreateFlagFile();
    }

    /// <summary>
    /// Closes both writers. The log is usually closed already by Deal's finally block, and closing
    /// a StreamWriter a second time has no effect.
    /// </summary>
    private void frmSys_DBSetting_FormClosed(object sender, FormClosedEventArgs e)
    {
        CloseFlagFile();
        CloseLogFile();
    }

    private void btnTestConn_Click(object sender, EventArgs e)
    {
        TestConnect();
    }

    /// <summary>
    /// Wraps TestConnect_ with UI feedback. The button is disabled and a wait message shown, and
    /// any exception, such as an OverflowException from int.Parse on a very long port number, is
    /// turned into a red message and a false result.
    /// </summary>
    private bool TestConnect()
    {
        try
        {
            btnTestConn.Enabled = false;
            Cursor.Current = Cursors.WaitCursor;
            this.ShowMessage(ResourceControl.LoadResString(
               StringIdsESCreateDB._39214, "正在尝试连接数据库，请稍候......"));
            // Lets the label repaint before the blocking connection attempt.
            Application.DoEvents();
            // These receive the resolved server name and encrypted password, which this button
            // path does not use; Deal calls TestConnect_ directly to keep them.
            string dbServer = "";
            string pwdEnc = "";

            return TestConnect_(ref dbServer, ref pwdEnc);
        }
        catch (Exception ex)
        {
            this.ShowError(ResourceControl.LoadResString(
                StringIdsESCreateDB._39215, "连接不成功。") + ex.Message);
            return false;
        }
        finally
        {
            btnTestConn.Enabled = true;
            Cursor.Current = Cursors.Default;
            Application.DoEvents();
        }
    }

    private string getDBServer()
    {
        return (m_iDBType == DBMSTypes.SQLServer && optDbIsLocal.Checked) ? cboDB.Text : txtDBServer.Text.Trim();
    }

    /// <summary>
    /// Checks that a driver is selected, resolves the server name, encrypts the password and tries
    /// a connection through DBAgent.CanConnect, reporting the outcome on lblMsg. The resolved
    /// server name and encrypted password are returned through the ref parameters so Deal can write
    /// them to server.ini.
    /// </summary>
    private bool TestConnect_(ref string sDBServer, ref string pwd)
    {
        // With no driver, SQLServer users are told to install one (its driver group is hidden),
        // while other products ask the user to pick one from the visible list.
        if (cboDriver.SelectedItem == null || string.IsNullOrEmpty(cboDriver.SelectedItem.ToString()))
        {
            if (m_iDBType == DBMSTypes.SQLServer)
            {
                this.ShowError(ResourceControl.LoadResString(
                "39279", "请先安装数据库驱动。"));
            }
            else
            {
                this.ShowError(ResourceControl.LoadResString(
                "39276", "请选择数据库驱动"));
            }
            return false;
        }

        // The machine name is needed just below for the "." substitution.
        if (m_sComputer == "")
        {
            m_sComputer = modInstallPub.ComputerName();
        }

        // Only the encrypted form leaves this method; Deal stores it in both password fields of
        // server.ini.
        pwd = DBHelper.EncryptDbPwd_(txtPwd.Text.Trim());
        // An empty port becomes 0. txtPort_KeyPress only lets digits through, so the text is
        // normally numeric.
        int port = string.IsNullOrEmpty(txtPort.Text.Trim()) ? 0 : int.Parse(txtPort.Text.Trim());
        DBAgent oDba = new DBAgent();
        sDBServer = this.getDBServer();

        // For a local SQL Server the machine name inside the server string is replaced by ".":
        // "PC1\SQLEXPRESS" becomes ".\SQLEXPRESS" and "PC1" becomes ".". Replace is case-sensitive
        // and replaces every occurrence.
        if (m_bDbServerIsLocal && m_iDBType == DBMSTypes.SQLServer)
        {
            sDBServer = sDBServer.Replace(m_sComputer, ".");
        }
        // SQLServer connects through ODBC and every other product through OLEDB; the same choice
        // is written to server.ini as driverType. The entry database text is passed last.
        bool bRet = oDba.CanConnect(m_iDBType, sDBServer, port, "", txtUid.Text.Trim(), pwd,
            true, m_iDBType == DBMSTypes.SQLServer ? EnumDriverType.ODBC : EnumDriverType.OLEDB, cboDriver.SelectedItem.ToString(), m_sConnStrTemplate, "",
            txtDatabase.Text);
        if (!bRet)
        {
            this.ShowError(ResourceControl.LoadResString(
                    StringIdsESCreateDB._39215, "连接不成功。") + oDba.ErrDesc);
        }
        else
        {
            this.ShowMessage(ResourceControl.LoadResString(
                    StringIdsESCreateDB._39216, "连接成功！"));
        }
        return bRet;
    }

    /// <summary>
    /// Makes sure the target folder exists, proposes target\Data as the data folder, and binds the
    /// four products through a BindingSource over a dictionary. Because of that binding each item
    /// is a KeyValuePair&lt;DBMSTypes, string&gt;, which the casts in
    /// cboDBProduct_SelectedIndexChanged and ShowlblManageTool rely on.
    /// </summary>
    private void InitForm()
    {
        // CreateFlagFile writes into this folder right after InitForm returns.
        if (!Directory.Exists(m_sTargetPath)) Directory.CreateDirectory(m_sTargetPath);
        txtPath.Text = m_sTargetPath + "\\Data";

        Dictionary<CLDBCommon.DBMSTypes, string> dictDBMSTypes = new Dictionary<CLDBCommon.DBMSTypes, string>();
        dictDBMSTypes.Add(CLDBCommon.DBMSTypes.SQLServer, "Sql Server");
        dictDBMSTypes.Add(CLDBCommon.DBMSTypes.KingbaseES, "人大金仓");
        dictDBMSTypes.Add(CLDBCommon.DBMSTypes.DM, "达梦");
        dictDBMSTypes.Add(CLDBCommon.DBMSTypes.OpenGauss, "openGauss");

        // Binding selects the first entry and raises SelectedIndexChanged, so the form is set up
        // for that product before it is shown.
        cboDBProduct.DataSource = new BindingSource(dictDBMSTypes, null);
        cboDBProduct.DisplayMember = "Value";
        cboDBProduct.ValueMember = "Key";
    }

    // MSSQLServer数据库时，如果发现程序目录下有示例数据库的备份文件，则自动勾选示例安装
    private void checkSampleDB()
    {
        chkSample.Checked = false;
        chkSample.Visible = false;
        if (m_iDBType == CLDBCommon.DBMSTypes.SQLServer)
        {
            string strSampleFile = Application.StartupPath + "\\sample_2005.bak";
            if (File.Exists(strSampleFile))
            {
                chkSample.Checked = true;
                chkSample.Visible = true;
            }
        }
    }

    /// <summary>
    /// Fills the instance combo for a local SQL Server. The default instance MSSQLSERVER shows as
    /// the cluster name when one is registered, otherwise as the machine name; any other instance
    /// shows as machine\instance. Example: instances MSSQLSERVER and SQLEXPRESS on PC1 with no
    /// cluster give "PC1" and "PC1\SQLEXPRESS", and the "." placeholder from GetDBInstances gives
    /// "PC1\.".
    /// </summary>
    private void InitDBServer()
    {
        // Runs once per form: switching products back and forth keeps the list already built.
        if (this.cboDB.Items.Count > 0)
        {
            return;
        }

        m_sComputer = modInstallPub.ComputerName();
        string sDBServerName = "";

        // GetDBInstances has already shown the error, so the combo is left empty.
        if (!GetDBInstances())
        {
            return;
        }

        // 如果MSSQLServer有集群，则取集群数据库服务器名
        string strClusterServerName = modReg.GetCluster();

        for (int i = 0; i < m_oDBInstance.Count; i++)
        {
            if (m_oDBInstance[i].ToUpper().Equals("MSSQLSERVER"))
            {
                //如果存在集群配置，则数据库服务器名称使用集群名
                if (!string.IsNullOrEmpty(strClusterServerName))
                {
                    sDBServerName = strClusterServerName;
                }
                else
                {
                    sDBServerName = m_sComputer;
                }
            }
            else
            {
                sDBServerName = m_sComputer + "\\" + m_oDBInstance[i];
            }

            this.cboDB.Items.Add(sDBServerName);
        }

        this.cboDB.SelectedIndex = 0;
    }

    /// <summary>
    /// Reads the instance names from the registry into m_oDBInstance. With no registry entry, a
    /// present MSSQLServer service gives a single "." entry, while a missing service shows an error
    /// and returns false.
    /// </summary>
    private bool GetDBInstances()
    {
        string[] arrInstances = modReg.GetDBInstances_();
        if (arrInstances == null)
        {
            if (!modService.CheckServiceExists("MSSQLServer"))
            {
                ErrorControl.EchoError(this, (int)StringIdsESCreateDB._39418,
                    ResourceControl.LoadResString(StringIdsESCreateDB._39418,
                   "本计算机上没有安装 SQL Server 数据库服务, 请指定其它计算机作为数据库服务器。"),
                   this.Text);
                return false;
            }
            m_oDBInstance = new List<string>();
            //注册信息中没有实例名称
            m_oDBInstance.Add(".");
        }
        else
        {
            MultiArrToList(arrInstances, ref m_oDBInstance);
        }
        return true;
    }

    /// <summary>
    /// Replaces the list through ref with a new one holding the array items in the same order, so
    /// the caller's field points at a fresh list.
    /// </summary>
    private void MultiArrToList(string[] arr, ref List<string> list)
    {
        list = new List<string>();
        for (int i = 0; i < arr.Length; i++)
        {
            list.Add(arr[i]);
        }
    }

    /// <summary>
    /// Deletes any earlier InstallDBResult.txt and opens a new one. Any failure is swallowed and
    /// m_oFlagFile stays null, so WriteInstallDBResult then writes nothing.
    /// </summary>
    private void CreateFlagFile()
    {
        try
        {
            string sFile = m_sTargetPath + "\\InstallDBResult.txt";
            if (File.Exists(sFile))
            {
                File.Delete(sFile);
            }
            m_oFlagFile = File.CreateText(sFile);
        }
        catch (Exception)
        {
        }
    }

    private void CloseFlagFile()
    {
        if (m_oFlagFile != null) m_oFlagFile.Close();
    }

    /// <summary>
    /// Lines follow a "status|text" shape: "OK|..." on success, "error|..." on cancel.
    /// </summary>
    private void WriteInstallDBResult(string msg)
    {
        if (m_oFlagFile != null) m_oFlagFile.WriteLine(msg);
    }

    private void OpenLogFile()
    {
        // Example: with version "3.0" the log is target\dblog\ESPackDB_3.0.log. File.CreateText
        // overwrites the log of an earlier run with the same version.
        m_sLogPath = m_sTargetPath + "\\dblog";
        if (!Directory.Exists(m_sLogPath)) Directory.CreateDirectory(m_sLogPath);
        m_oLogFile = File.CreateText(m_sLogPath + "\\ESPackDB_" + m_sVersion + ".log");
    }

    private void CloseLogFile()
    {
        if (m_oLogFile != null) m_oLogFile.Close();
    }

    private void WriteLog_(string msg)
    {
        if (m_oLogFile != null) m_oLogFile.WriteLine(msg);
    }

    /// <summary>
    /// The browser opens at the current path when there is one, and the text box changes only when
    /// the dialog returns OK.
    /// </summary>
    private void btnPath_Click(object sender, EventArgs e)
    {
        ESFolderBrowserDialog oFolderDialog = new ESFolderBrowserDialog();

        if (!string.IsNullOrEmpty(this.txtPath.Text.Trim()))
        {
            oFolderDialog.DirectoryPath = this.txtPath.Text.Trim();
        }

        if (oFolderDialog.ShowDialog(null) == DialogResult.OK)
        {
            txtPath.Text = oFolderDialog.DirectoryPath;
        }
    }

    /// <summary>
    /// Swallows every key press except digits and backspace (character 8); typing "a" changes
    /// nothing.
    /// </summary>
    private void txtPort_KeyPress(object sender, KeyPressEventArgs e)
    {
        e.Handled = true;
        if ((e.KeyChar >= '0' && e.KeyChar <= '9') || e.KeyChar == 8)
        {
            e.Handled = false;
        }
    }

    /// <summary>
    /// Takes the server part before the first backslash ("PC1\SQLEXPRESS" gives "PC1") and decides
    /// whether the database is local. A local database gets the folder browser, the default path
    /// label and the sample option. A remote one must have its path typed as it exists on that
    /// server, so the browser is disabled, the path is cleared and the sample option is turned off.
    /// </summary>
    private void CheckDBIsLocal(string dbServer)
    {
        string server;
        int i = dbServer.IndexOf("\\");
        if (i >= 0)
        {
            server = dbServer.Substring(0, i);
        }
        else
        {
            server = dbServer;
        }

        //实例在本机或服务器名称为 "." 或 本机名称一律认为实例在本机
        m_bDbServerIsLocal = optDbIsLocal.Checked || IsLocalHost_(server);

        if (m_bDbServerIsLocal)
        {
            this.btnPath.Enabled = true;
            this.lblPath.Text = ResourceControl.LoadResString(
                StringIdsESCreateDB._39405, "选择数据库安装目录:");
            this.chkSample.Enabled = true;

            // The management tool folder is only checked by InputValid for remote KingbaseES or
            // DM, so a local choice clears it.
            this.txtManageTool.Text = "";
        }
        else
        {
            this.txtPath.Enabled = true;

            this.txtPath.Text = "";
            this.btnPath.Enabled = false;
            // The @ in the resource text is replaced by the server name so the label names the
            // machine the path must exist on.
            this.lblPath.Text =
                ResourceControl.GetErrMsg(ResourceControl.LoadResString( StringIdsESCreateDB._39421,"请输入数据库的安装目录（要求在目标机 @ 上确实存在）"), server);

            this.chkSample.Checked = false;
            this.chkSample.Enabled = false;
        }
    }

    /// <summary>
    /// Runs before any connection attempt. A data path is required except for OpenGauss, whose path
    /// controls are hidden. A server name comes from cboDB for a local SQL Server and from
    /// txtDBServer otherwise. Remote KingbaseES and DM need a tool folder that contains their dump
    /// program: for DM with "D:\db\bin", the file D:\db\bin\dexp.exe must exist.
    /// </summary>
    private bool InputValid()
    {
        if (string.IsNullOrEmpty(this.txtPath.Text) && m_iDBType != DBMSTypes.OpenGauss)
        {
            ErrorControl.EchoError(this, (int)StringIdsESCreateDB._39419,
                  ResourceControl.LoadResString(StringIdsESCreateDB._39419,
                    "请指定数据库安装目录。"),
                  this.Text);
            return false;
        }
        if (m_iDBType == CLDBCommon.DBMSTypes.SQLServer && optDbIsLocal.Checked)
        {
            if (string.IsNullOrEmpty(this.cboDB.Text))
            {
                ErrorControl.EchoError(this, (int)StringIdsESCreateDB._39420,
                      ResourceControl.LoadResString(StringIdsESCreateDB._39420,
                        "请选择数据库服务器名称"),
                      this.Text);
                return false;
            }
        }
        else
        {
            if (string.IsNullOrEmpty(this.txtDBServer.Text.Trim()))
            {
                ErrorControl.EchoError(this, (int)StringIdsESCreateDB._39420,
                      ResourceControl.LoadResString(StringIdsESCreateDB._39420,
                        "请选择数据库服务器名称"),
                      this.Text);
                return false;
            }
        }

        if (optDbIsNotLocal.Checked && (this.m_iDBType == DBMSTypes.KingbaseES || m_iDBType == DBMSTypes.DM))
        {
            string sManageToolName = GetDumpexeName();
            if (this.txtManageTool.Text == "" || !File.Exists(this.txtManageTool.Text + "\\" + sManageToolName))
            {
                ErrorControl.EchoError(this, -1, ResourceControl.GetErrMsg(ResourceControl.LoadResString(
                    "R39430", "请正确选择数据库管理工具@在本机的安装目录"), sManageToolName), this.Text);
                return false;
            }
        }

        return true;
    }

    /// <summary>
    /// For a local database it first checks that the chosen product is installed. A missing SQL
    /// Server can be installed here after a password prompt, while the other products only show a
    /// message and stop. A remote database needs at least one matching driver. The form closes only
    /// when Deal succeeds, so after a failure the user can correct the input and retry.
    /// </summary>
    private void btnOK_Click(object sender, EventArgs e)
    {
        if (m_bDbServerIsLocal)
        {
            //服务器的数据库在本机可能需要安装
            bool bExists = modInstallPub.CheckDBExists_(m_iDBType);
            if (!bExists)
            {
                if (m_iDBType == DBMSTypes.SQLServer)
                {
                    string sPassword = "";
                    frmSys_SetDBPwd form = new frmSys_SetDBPwd();
                    if (form.ShowAndReturn(ref sPassword) == DialogResult.OK)
                    {
                        if (!modInstallPub.PreInstallSQLExpress(sPassword)) { return; }
                    }
                    else
                    {
                        return;
                    }
                }
                else
                {
                    if (m_iDBType == DBMSTypes.DM)
                    {
                        ErrorControl.EchoMsg(ResourceControl.LoadResString(
                                "39277", "请先安装达梦数据库。"), false, "");
                        return;
                    }
                    else if (m_iDBType == DBMSTypes.KingbaseES)
                    {
                        ErrorControl.EchoMsg(ResourceControl.LoadResString(
                                "39278", "请先安装人大金仓V9或以上版本的数据库。"), false, "");
                        return;
                    }
                    else if (m_iDBType == DBMSTypes.OpenGauss)
                    {
                        ErrorControl.EchoMsg(ResourceControl.LoadResString(
                                "39432", "请先安装openGauss数据库。"), false, "");
                        return;
                    }
                }
            }
        }
        // 不在本机则至少要有一种数据库驱动
        else
        {
            if (cboDriver.Items.Count == 0)
            {
                ErrorControl.EchoMsg(ResourceControl.LoadResString(
                                "39279", "请先安装数据库驱动。"), false, "");
                return;
            }
        }

        // Resets the progress bar; each ShowProgressMessage inside Deal then moves it one step.
        InitProgress();
        if (Deal()) { this.Close(); }
    }

    /// <summary>
    /// Performs the install in order: validate, test the connection, write server.ini, connect,
    /// check server settings, find existing databases, ask whether to keep them, then either back
    /// up and upgrade or drop and create, create ESUpg, and write the version and tool path. Any
    /// exception is shown and turns into false. The finally block restores the controls and closes
    /// the log whichever way the run ends.
    /// </summary>
    private bool Deal()
    {
        int port;
        string sDBServer = "";
        string sPassword = "";
        try
        {
            ClearProgressMessage();

            //输入数据校验
            if (!this.InputValid()) { return false; }

            Cursor.Current = Cursors.WaitCursor;
            // ShowProgressMessage pumps messages through DoEvents during the long run, so OK and
            // Cancel are disabled to keep clicks from starting a second run or a rollback midway.
            ControlUnable();
            Application.DoEvents();

            //写服务配置文件
            port = string.IsNullOrEmpty(this.txtPort.Text) ? 0 : int.Parse(this.txtPort.Text);

            // Fills sDBServer (with the "." form for a local SQL Server) and sPassword in
            // encrypted form for the settings below.
            if (!TestConnect_(ref sDBServer, ref sPassword)) { return false; }

            //更新配置信息
            ServerIni oSI = new ServerIni();
            oSI.dbmsType = m_iDBType;
            oSI.server = "127.0.0.1";
            oSI.dbUid = this.txtUid.Text;
            // Both password fields get the encrypted password from TestConnect_, marked with
            // dbPwdType "1".
            oSI.dbPwd = sPassword;
            oSI.dbPwd2 = sPassword;
            oSI.dbPwdType = "1";
            // Both branches store the name TestConnect_ resolved.
            if (m_bDbServerIsLocal)
            {
                oSI.dbServer = sDBServer;
            }
            else
            {
                oSI.dbServer = sDBServer;
            }
            // The port is only written when the box has text; otherwise ServerIni keeps its own
            // value.
            if (!string.IsNullOrEmpty(this.txtPort.Text.Trim())) oSI.dbPort = int.Parse(this.txtPort.Text.Trim());
            oSI.dtcHost = m_sComputer;
            oSI.driverType = m_iDBType == DBMSTypes.SQLServer ? EnumDriverType.ODBC : EnumDriverType.OLEDB;
            oSI.driverName = cboDriver.SelectedItem.ToString();
            oSI.connStrTemplate = m_sConnStrTemplate;
            // SQLServer gets an empty encoding and every other product "GBK".
            oSI.encoding = m_iDBType == DBMSTypes.SQLServer ? "" : "GBK";
            // Both start as the entry database; for KingbaseES and OpenGauss, mainDatabase is
            // switched to "esmasterdb" later once that database exists.
            oSI.mainDatabase = txtDatabase.Text;
            oSI.entryDb = txtDatabase.Text;

            // Written first to the target folder; the copy in the current directory follows.
            oSI.Write(m_sTargetPath + "\\server.ini");

            //由于数据库初始化放在ESCreateDb中，因此需要在当前路径写入server.ini
            string sCurrServerIni = Directory.GetCurrentDirectory() + "\\server.ini";
            if (!File.Exists(sCurrServerIni))
            {
                File.Create(sCurrServerIni).Close();
            }
            oSI.Write(sCurrServerIni);


            // The management connection receives the plain password from the text box (InitDBM
            // sets pwdPlain), unlike the encrypted copy in server.ini.
            this.InitDBM(sDBServer, port, this.txtUid.Text, this.txtPwd.Text);

            // Checks server settings for DM and KingbaseES before anything is created. A non-zero
            // ErrNumber means the check itself failed; otherwise the setting is wrong and a
            // resource message says what to change. Either way the exception ends Deal through the
            // catch below.
            if (m_iDBType == CLDBCommon.DBMSTypes.DM || m_iDBType == CLDBCommon.DBMSTypes.KingbaseES)
            {
                //检查字符串比较大小写敏感是否为否
                if (!m_oIDBM.CheckCaseSensitive())
                {
                    if (m_oIDBM.ErrNumber != 0)
                    {
                        throw new Exception(m_oIDBM.ErrDescription);
                    }
                    else
                    {
                        throw new Exception(ResourceControl.LoadResString("R39281",
                            "请重新初始化数据库，将字符串比较大小写敏感设置为否"));
                    }
                }

                if (m_iDBType == CLDBCommon.DBMSTypes.KingbaseES)
                {
                    //检查空串和NULL是否等价
                    if (!m_oIDBM.EmptystrIsNull())
                    {
                        if (m_oIDBM.ErrNumber != 0)
                        {
                            throw new Exception(m_oIDBM.ErrDescription);
                        }
                        else
                        {
                            throw new Exception(ResourceControl.LoadResString("R39282",
                                "请修改配置文件kingbase.conf中的选项ora_input_emptystr_isnull=off，然后重启数据库服务后再继续安装"));
                        }
                    }
                }
            }

            // If the current directory ends in "source", that suffix is cut off and the parent
            // becomes current: "D:\app\source" becomes "D:\app\". This happens after server.ini
            // was written to the old current directory. A missing folder is only written to the
            // console.
            try
            {
                string currDir = Directory.GetCurrentDirectory();

                if (currDir.EndsWith("source"))
                {
                    currDir = currDir.Substring(0, currDir.Length - "source".Length);
                    Directory.SetCurrentDirectory(currDir);
                }
            }
            catch (DirectoryNotFoundException dirEx)
            {
                Console.WriteLine("The specified directory does not exist. {0}", dirEx);
            }

            // Only SQLServer reads its version, so m_lVer stays 0 for the other products.
            string sVer = "";
            if (m_iDBType == CLDBCommon.DBMSTypes.SQLServer)
            {
                m_oIDBM.GetVersion(ref sVer, ref m_lVer);
            }

            // For a local server the data folder is created when missing. The "will be created"
            // notice appears only when the path differs from the default target\Data, so the
            // default is created silently.
            m_sDBPath = this.txtPath.Text;
            if (m_bDbServerIsLocal)
            {
                if (!System.IO.Directory.Exists(m_sDBPath))
                {
                    if (m_sTargetPath + @"\Data" != m_sDBPath) ErrorControl.EchoError(this, (int)StringIdsESCreateDB._39427,
                                            ResourceControl.LoadResString(StringIdsESCreateDB._39427, "此目录不存在将新建"), this.Text);
                    System.IO.Directory.CreateDirectory(m_sDBPath);
                }
            }

            // The log opens only here, after validation and connection, so runs that stop earlier
            // leave no log file.
            OpenLogFile();

            // Starts as true, so SQLServer and DM go straight to the ESSystem check. For
            // KingbaseES and OpenGauss the ESSystem check waits until ESMasterDB is found; when it
            // is, server.ini is switched to it, cached connections are cleared and m_oIDBM is
            // rebuilt from m_oSt.
            bool bMainDbExists = true;
            bool bRegularDbExists = false; //是否存在常规数据库，不含空数据库
            if (m_iDBType == DBMSTypes.KingbaseES || m_iDBType == DBMSTypes.OpenGauss)
            {
                bMainDbExists = m_oIDBM.CheckMainDBExists("ESMasterDB");
                if (m_oIDBM.ErrNumber != 0) throw new Exception(m_oIDBM.ErrDescription);
                if (bMainDbExists)
                {
                    oSI.mainDatabase = "ESMasterDB".ToLower();
                    oSI.Write(m_sTargetPath + "\\server.ini");
                    oSI.Write(sCurrServerIni);

                    new cDBAccessorCreator().ClearSqlServerConns();
                    m_oIDBM = IDBMFactory.CreateIDBM(m_iDBType, m_oSt);
                }
            }
            if (bMainDbExists)
            {
                // For KingbaseES and OpenGauss without ESMasterDB this stays false, so no
                // keep/backup prompt follows.
                bRegularDbExists = m_oIDBM.CheckDbExists("ESSystem");
            }
            if (m_oIDBM.ErrNumber != 0) throw new Exception(m_oIDBM.ErrDescription);
            // An ESSystem that ExistsNullDB reports as empty counts as absent, so no prompt
            // appears and DropDB is skipped before the new databases are created.
            if (bRegularDbExists)
            {
                bool bNull = m_oIDBM.ExistsNullDB("ESSystem");
                bRegularDbExists = bRegularDbExists && !bNull;
            }

            // Defaults when nothing regular exists: no keep and no backup, which leads to a fresh
            // create.
            bool bKeepDB = false;
            bool bBackDB = false;
            string bakPath = "";
            if (bRegularDbExists)
            {
                // Cancelling the keep/backup dialog ends Deal with false; the finally block
                // re-enables the form.
                bool bRet = SelectKeepDB(ref bKeepDB, ref bBackDB, ref bakPath, m_bDbServerIsLocal);
                if (!bRet) { return false; }
            }

            // The waiting window runs its own message loop on a background thread. The 100 ms
            // pause gives it time to publish frm_WaitingMessage.Instance; if that has not happened
            // yet, the ShowForm call is skipped.
            Thread m_oThread = new Thread(() =>
            {
                Application.Run(new frm_WaitingMessage());
            });
            m_oThread.IsBackground = true;
            m_oThread.Start();
            Thread.Sleep(100);
            if (frm_WaitingMessage.Instance != null) frm_WaitingMessage.Instance.ShowForm(); 

            //临时备份
            if (bBackDB && m_iDBType != DBMSTypes.OpenGauss)
            {
                // No backup runs for OpenGauss even when one was requested. For a remote server
                // the backup path is used as typed and no folder is created locally.
                if (m_bDbServerIsLocal)
                {
                    if (!Directory.Exists(bakPath)) Directory.CreateDirectory(bakPath);
                }
                this.BackupDB(bakPath);
            }
            // Keeping the data upgrades ESSystem and the application databases; otherwise existing
            // databases are removed and new ones created.
            if (bKeepDB)
            {
                this.UpgradeDB();
            }
            else
            {
                // When ESMasterDB already exists, server.ini and m_oIDBM are first pointed back at
                // the entry database, so the drop runs from that connection rather than from
                // ESMasterDB itself.
                if (bMainDbExists && (m_iDBType == DBMSTypes.KingbaseES || m_iDBType == DBMSTypes.OpenGauss))
                {
                    oSI.mainDatabase = txtDatabase.Text;
                    oSI.Write(m_sTargetPath + "\\server.ini");
                    oSI.Write(sCurrServerIni);

                    new cDBAccessorCreator().ClearSqlServerConns();
                    m_oIDBM = IDBMFactory.CreateIDBM(m_iDBType, m_oSt);
                    if (!m_oIDBM.DropMainDB("ESMasterDB"))
                    {
                        throw new Exception(m_oIDBM.ErrDescription);
                    }
                }

                // KingbaseES and OpenGauss get a new ESMasterDB and are switched onto it before
                // CreateNewDB. The other products drop ESSystem, ESModel, ESUpg and the
                // application databases through DropDB, and only when a regular ESSystem was
                // found.
                if (m_iDBType == DBMSTypes.KingbaseES || m_iDBType == DBMSTypes.OpenGauss)
                {
                    if (!m_oIDBM.CreateMainDB("ESMasterDB"))
                    {
                        throw new Exception(m_oIDBM.ErrDescription);
                    }

                    oSI.mainDatabase = "ESMasterDB".ToLower();
                    oSI.Write(m_sTargetPath + "\\server.ini");
                    oSI.Write(sCurrServerIni);

                    new cDBAccessorCreator().ClearSqlServerConns();
                    m_oIDBM = IDBMFactory.CreateIDBM(m_iDBType, m_oSt);
                }
                else if (bRegularDbExists)
                {
                    this.DropDB();
                }

                if (!this.CreateNewDB()) { return false; }
            }

            bool bChange = false;

            ShowProgressMessage(ResourceControl.GetErrMsg(
                ResourceControl.LoadResString(StringIdsESCreateDB._41105, "升级 @ 数据库 ......"),
                "ESUpg"));

            bool b = false;
            new cDBAccessorCreator().ClearSqlServerConns();
            // b comes back true when ESUpg was created in this run, and only then is it added to
            // m_sNewDbs for Rollback.
            if (!modInitDBFunc.CreateESUpg_(m_oSt, m_sDBPath, ref b))
            {
                return false;
            }

            if (b) Pubfunc.f_appItemToList("ESUpg", ref m_sNewDbs, ",");
            // On the keep path the list has not been filled yet, so it is read from ES_Application
            // before the version is written with it.
            if (string.IsNullOrEmpty(m_sAppDbs)) m_sAppDbs = GetAppDbNames();
            modInitDBFunc.WriteVersion2DB_(m_oSt, m_sVersion, m_sAppDbs);

            modInitDBFunc.WriteDBManageTool_(m_oSt, txtManageTool.Text.Trim());
            
            ShowProgressMessage(ResourceControl.LoadResString(StringIdsESCreateDB._39410, "安装数据库成功！"));


            // The waiting window is hidden before the collected alerts are shown in a message box,
            // then HideForm(false) is called.
            if (frm_WaitingMessage.Instance != null) frm_WaitingMessage.Instance.HideForm(true);
            if (!string.IsNullOrEmpty(m_sAlertMsg))
            {
                ErrorControl.EchoMsg(m_sAlertMsg, false, "");
            }



            if (frm_WaitingMessage.Instance != null) frm_WaitingMessage.Instance.HideForm(false);
            // Written only after every step above succeeded.
            this.WriteInstallDBResult("OK|InstallDB is OK");
            return true;
        }
        catch (Exception ex)
        {
            // The failure message is shown and false is returned, so btnOK_Click leaves the form
            // open.
            if (frm_WaitingMessage.Instance != null) frm_WaitingMessage.Instance.CloseForm();
            ErrorControl.EchoError(this, -1, ex.Message, this.Text);
            return false;
        }
        finally
        {
            // Cleanup errors are swallowed so that nothing thrown here replaces Deal's return
            // value; the controls are re-enabled on success and failure alike.
            try
            {
                if (frm_WaitingMessage.Instance != null && !frm_WaitingMessage.Instance.IsDisposed)  frm_WaitingMessage.Instance.CloseForm();
                CloseLogFile();
                ControlEnable();
                Cursor.Current = Cursors.Default;
                Application.DoEvents();
            }
            catch
            {
            }
        }
    }

    /// <summary>
    /// Upgrades ESSystem through modPackDB_1 and then every application database, and commits
    /// ESSystem only after both. Alerts from the SM4 resave step are appended to m_sAlertMsg, which
    /// Deal shows at the end.
    /// </summary>
    private void UpgradeDB()
    {
        IDBAccessor ESSys = DBHelper.CreateDba(m_oSt); //创建目标ESSystem 的数据访问引擎

        string sLog = "";

        ShowProgressMessage(ResourceControl.GetErrMsg(
                   ResourceControl.LoadResString(StringIdsESCreateDB._41105, "升级 @ 数据库 ......"),
                   "ESSystem"));

        bool bChange = false;
        // Receives the plain password from the text box and m_lVer, which is 0 unless the product
        // is SQLServer.
        modPackDB_1.UpgESSystem_(m_sVersion, ESSys, m_oIDBM, txtUid.Text, txtPwd.Text, ref sLog, ref bChange, m_lVer);

        WriteLog_(sLog);

        //升级各业务数据库
        UpgApps(ESSys, m_oIDBM, txtUid.Text, txtPwd.Text);

        ESSys.CommitTrans();

        if (!string.IsNullOrEmpty(modPackDBResaveDataWithSM4.AlertMsg))
        {
            Pubfunc.f_appItemToList(modPackDBResaveDataWithSM4.AlertMsg, ref m_sAlertMsg, "\r\n");
        }
    }

    /// <summary>
    /// Reads PackAppDB.ini from the product's folder under StartupPath (KingbaseES, DM, MsSql or
    /// openGauss) and upgrades each database listed by GetAppDBs_, logging each result. A missing
    /// or empty ini is logged and no application database is upgraded. Any exception is only
    /// logged, so it stops the remaining databases without failing Deal.
    /// </summary>
    private void UpgApps(IDBAccessor dba, IDBM20 dbm, string dbUid, string dbPwd)
    {
        try
        {
            //依次升级每个业务数据库并输出升级结果
            string strDBType = "";
            if (dba.DBMSType == CLDBCommon.DBMSTypes.KingbaseES)
            {
                strDBType = Application.StartupPath + "\\KingbaseES";
            }
            else if (dba.DBMSType == CLDBCommon.DBMSTypes.DM)
            {
                strDBType = Application.StartupPath + "\\DM";
            }
            else if (dba.DBMSType == CLDBCommon.DBMSTypes.SQLServer)
            {
                strDBType = Application.StartupPath + "\\MsSql";
            }
            else if (dba.DBMSType == CLDBCommon.DBMSTypes.OpenGauss)
            {
                strDBType = Application.StartupPath + "\\openGauss";
            }

            string iniPath = strDBType + "\\PackAppDB.ini";
            string iniContent = "";
            string sErrInfo = "";
            if (!modPackDB_1.ReadIni2Str(iniPath, ref iniContent, ref sErrInfo))
            {
                WriteLog_("error in opening ini file [" + iniPath + "], cannot upgrade application database. " + sErrInfo);
            }
            else if (string.IsNullOrEmpty(iniContent))
            {
                WriteLog_("the file [" + iniPath + "] is empty.");
            }
            else
            {
                if (dba.DBMSType == CLDBCommon.DBMSTypes.SQLServer)
                {
                    // SQLServer also appends a version-specific ini after a comma: m_lVer 9 or
                    // more selects PackAppDB_2005.ini, 8 or less PackAppDB_2000.ini. If that read
                    // fails, only the base content is used.
                    if (m_lVer > 8)
                    {
                        iniPath = Application.StartupPath + "\\PackAppDB_2005.ini";
                    }
                    else
                    {
                        iniPath = Application.StartupPath + "\\PackAppDB_2000.ini";
                    }

                    string extraIniContent = "";
                    if (modPackDB_1.ReadIni2Str(iniPath, ref extraIniContent, ref sErrInfo))
                    {
                        if (!string.IsNullOrEmpty(extraIniContent))
                        {
                            iniContent += "," + extraIniContent;
                        }
                    }
                }

                string appDBs = "";
                appDBs = modPackDB_1.GetAppDBs_(dba);
                // Names are split on commas, so "ESApp1,ESSample" gives two upgrades in that
                // order.
                string[] arrAppNames = appDBs.Split(',');
                string sLog = "";
                bool bChange = false;
                for (int j = 0; j < arrAppNames.Length; j++)
                {
                    ShowProgressMessage(ResourceControl.GetErrMsg(
                              ResourceControl.LoadResString(StringIdsESCreateDB._41105, "升级 @ 数据库 ......"),
                              arrAppNames[j]));
                    modPackDB_1.UpgAppDB_(m_sVersion, arrAppNames[j], dba, dbm, dbUid, dbPwd, iniContent, ref sLog, ref bChange);
                    WriteLog_(sLog);
                }

            }
        }
        catch (System.Exception ex)
        {
            WriteLog_(ex.Message);
        }
    }

    /// <summary>
    /// Creates ESSystem, ESModel and ESApp1 in that order, stopping at the first false. Each name
    /// is added to m_sNewDbs before its create so Rollback can remove partial work. ESApp1 is then
    /// registered as application 1 and initialised. m_sAppDbs is reset to just "ESApp1" before the
    /// optional sample adds "ESSample".
    /// </summary>
    private bool CreateNewDB()
    {
        try
        {
            Pubfunc.f_appItemToList("ESSystem", ref m_sNewDbs);
            // ESSystem is created with the fixed version argument 8, while ESModel and ESApp1
            // receive m_lVer.
            if (!modInitDBFunc.CreateDB_1(m_oIDBM, "ESSystem", m_sDBPath, "ESSystem.ini", txtUid.Text, txtPwd.Text, 8))
            {
                return false;
            }
            Pubfunc.f_appItemToList("ESModel", ref m_sNewDbs);
            if (!modInitDBFunc.CreateDB_1(m_oIDBM, "ESModel", m_sDBPath, "ESApp.ini", txtUid.Text, txtPwd.Text, this.m_lVer))
            {
                return false;
            }
            Pubfunc.f_appItemToList("ESApp1", ref m_sNewDbs);
            if (!modInitDBFunc.CreateDB_1(m_oIDBM, "ESApp1", m_sDBPath, "ESApp.ini", txtUid.Text, txtPwd.Text, this.m_lVer))
            {
                return false;
            }

            // Application id 1 matches the appId stored for ESApp1 in ES_Application and ES_ImUser
            // by RegApp.
            RegApp(ResourceControl.LoadResString(StringIdsESCreateDB._39417, "默认系统"), "ESApp1", "ESApp1", 1);

            InitX("ESApp1");

            this.m_sAppDbs = "ESApp1";

            if (this.chkSample.Checked)
            {
                this.CreateSampleDB(this.m_lVer);
            }

            return true;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Restores the sample application from sample_2005.bak into ESSample. A dbVersion of 0 asks
    /// the server for its version. Version 9 or above is required: for example 8 throws the "not
    /// supported" message, while 9 proceeds. A missing backup file only unchecks the box and
    /// returns. After the restore, ESSample is registered as application 2 and added to m_sAppDbs.
    /// </summary>
    private void CreateSampleDB(long dbVersion = 0)
    {
        string sVer = "";
        long lVer = 0;
        if (dbVersion == 0)
        {
            m_oIDBM.GetVersion(ref sVer, ref lVer);
        }
        else
        {
            lVer = dbVersion;
        }

        string sSampleFile;
        if (lVer >= 9)
        {
            sSampleFile = Application.StartupPath + "\\sample_2005.bak";
        }
        else
        {
            throw new Exception(ResourceControl.LoadResString(
                StringIdsESCreateDB._39428, "不支持 Sql Server 2000 数据库， 请先升级数据库。"));
        }

        if (!File.Exists(sSampleFile))
        {
            chkSample.Checked = false;
            Application.DoEvents();
            return;
        }

        // ESSample is created and tracked for Rollback only when it does not already exist.
        if (!m_oIDBM.CheckDbExists("ESSample"))
        {
            Pubfunc.f_appItemToList("ESSample", ref m_sNewDbs);
            if (!modInitDBFunc.CreateDB_1(m_oIDBM, "ESSample", m_sDBPath, "ESApp.ini", txtUid.Text, txtPwd.Text, this.m_lVer))
            {
                return;
            }
        }

        // Cacls with /E edits the file's access list instead of replacing it, and /P EVERYONE:F
        // gives Everyone full control, before RestoreDB reads the file.
        string sCmd = "Cacls.exe \"" + sSampleFile + "\" /E /P EVERYONE:F ";
        string sOut = "";
        modCmd.runCmd(sCmd, ref sOut, true);

        if (!m_oIDBM.RestoreDB("ESSample", Application.StartupPath, "sample_2005.bak", this.m_oSt,
            this.txtManageTool.Text.Trim(), true))
        {
            throw new Exception(m_oIDBM.ErrDescription);
        }

        RegApp("Sample", "Sample", "ESSample", 2);

        this.InitX("ESSample");
        Pubfunc.f_appItemToList("ESSample", ref m_sAppDbs);

        //用外部打包的初始化sql更新新建业务数据库中的数据
        if (File.Exists("ESSample" + ".ini"))
        {
            modInitDBFunc.ExecDbScripts_(m_oIDBM, "ESSample", "ESSample" + ".ini", txtUid.Text, txtPwd.Text, false);
        }
    }

    /// <summary>
    /// Runs the wrapper check A1F34FD and throws ESCustomedException with its description and
    /// number when it fails. It then clears roleSpec for the Administrators role in the given
    /// database and stores a new encrypted tmpProtectPwd in ES_GlobalSafe row id 1, committing both
    /// updates together.
    /// </summary>
    private void InitX(string db)
    {
        cESDBWrapperReg oRegWrap = new cESDBWrapperRegClass();
        if (!oRegWrap.A1F34FD())
        {
            throw new ESCustomedException(oRegWrap.errDescription + "(" + oRegWrap.errNumber.ToString() + ")", -1);
        }
        string pwdPlain = "";

        CESTypeConnState st = m_oSt;
        st.db = db;

        IDBAccessor ESXDb = DBHelper.CreateDba(st);

        cESParams oParams = new cESParams();
        cESParams oParams1 = new cESParams();
        oParams1.SetText(0, "roleName", "Administrators");
        // pwdPlain is still an empty string here, so roleSpec is set to empty text.
        oParams.SetText(0, "roleSpec", pwdPlain);
        ESXDb.UpdateTable("ES_Role", oParams, oParams1, null, null);


        //随机字符串
        string sStrTemp = Pubfunc.RandomString(10);

        //取当前日期
        DateTime StartDayDate = new DateTime(1900, 1, 1);
        DateTime dtToday = System.DateTime.Now;
        TimeSpan DateDiff = dtToday.Subtract(StartDayDate);
        // The plain value is the number of whole days since StartDayDate, a "#" and 10 random
        // characters; with 45000 days it looks like "45000#" followed by the random part.
        pwdPlain = ((int)DateDiff.TotalDays).ToString() + "#" + sStrTemp;

        pwdPlain = DBHelper.Encrypt3(pwdPlain, "YOUR_ENCRYPTION_KEY");
        oParams = new cESParams();
        oParams1 = new cESParams();
        oParams1.SetInt(0, "id", 1);
        oParams.SetText(0, "tmpProtectPwd", pwdPlain);
        ESXDb.UpdateTable("ES_GlobalSafe", oParams, oParams1, null, null);

        //保存
        ESXDb.CommitTrans();
    }

    /// <summary>
    /// Registers an application database in ESSystem. It increments maxId of the es_sysId row with
    /// idName 1, inserts the ES_Application row with the data path, sets appId in ES_HomeInfo of
    /// the application database, rebuilds its messaging users and commits once at the end.
    /// </summary>
    private void RegApp(string appName, string appAlias, string appDb, int appId)
    {
        CESTypeConnState st = m_oSt;
        st.db = "ESSystem";

        IDBAccessor ESSys = DBHelper.CreateDba(st);

        //修改应用系统ID号
        cESParams oParams = new cESParams();
        string strSql = "update es_sysId Set maxId = maxId + 1 Where idName = 1";
        ESSys.ExecSql(ref strSql, oParams);

        //插入应用系统数据
        cESParams ESSysParams = new cESParams();
        ESSysParams.SetInt(0, "appId", appId);
        ESSysParams.SetText(1, "appName", appName);
        ESSysParams.SetText(2, "Alias", appAlias);
        ESSysParams.SetText(3, "db", appDb);
        ESSysParams.SetText(4, "dbPath", this.m_sDBPath);
        ESSys.InsertTable("ES_Application", ESSysParams);

        //首页页面关联到当前应用系统
        cESParams oVal = new cESParams();
        cESParams oCon = new cESParams();
        oVal.SetInt(0, "appId", appId);
        // The condition set is empty, and appDb is passed as the database argument of the update.
        ESSys.UpdateTable("ES_HomeInfo", oVal, oCon, appDb, null);

        //即时通讯用户
        InitImUserOfApp_(appDb, appId, ESSys);

        ESSys.CommitTrans();
    }

    private bool InitImUserOfApp_(string db, int appId, IDBAccessor dba)
    {
        IESRecordset oDs = null;
        try
        {
            //删除业务数据库原有的即时通讯用户
            cESParams oParams = new cESParams();
            string strSql = "delete from ES_IMUser where imId like ?";
            oParams.SetText(0, "imId", "%@" + db);
            dba.ExecSql(ref strSql, oParams);

            //默认App即时通讯用户
            cESParams oParams1 = new cESParams();
            oParams1.SetInt(0, "appId", appId);
            oParams1.SetInt(1, "uType", 1);
            oParams1.SetText(2, "imId", "__@" + db);
            oParams1.SetInt(3, "esUserId", 0);
            oParams1.SetText(4, "pwd", "");
            dba.InsertTable("ES_ImUser", oParams1);

            //业务数据库中的系统用户
            cESParams oParamsDB = new cESParams();
            oDs = dba.SelectTable("ES_User", "userId,userLogin,userPwd",
                    oParamsDB, "", db);
            while (!oDs.eof)
            {
                cESParams oParamsUser = new cESParams();
                oParamsUser.SetInt(0, "appId", appId);
                oParamsUser.SetInt(1, "uType", 0);
                oParamsUser.SetText(2, "imId", oDs.get_fieldsText("userLogin", "") + "@" + db);
                oParamsUser.SetInt(3, "esUserId", oDs.get_fieldsInt("userId", 0));
                oParamsUser.SetText(4, "pwd", oDs.get_fieldsText("userPwd", ""));
                dba.InsertTable("ES_ImUser", oParamsUser);

                //更新ESS.es_user中的imId
                cESParams oSetParams = new cESParams() ;
                oSetParams.SetText(0, "imId", oDs.get_fieldsText("userLogin", "") + "@" + db);
                cESParams oWhereParams = new cESParams() ;
                oWhereParams.SetInt(0, "userId", oDs.get_fieldsInt("userId", 0));
                dba.UpdateTable("ES_User", oSetParams, oWhereParams, db);

                oDs.MoveNext();
            }

            return dba.CommitTrans();
        }
        catch (Exception ex)
        {
            throw ex;
        }
        finally
        {
            // using on a null variable is allowed, so the recordset is closed only when the select
            // returned one.
            using (oDs)
            {
                if (oDs != null)
                {
                    oDs.Close();
                }
            }
        }
    }

    /// <summary>
    /// The application names are read from ESSystem before ESSystem itself is dropped, because
    /// GetAppDbNames queries it. The drop results are not checked, so a database that cannot be
    /// dropped does not stop the later drops.
    /// </summary>
    private void DropDB()
    {
        if (string.IsNullOrEmpty(this.m_sAppDbs)) m_sAppDbs = this.GetAppDbNames();
        if (!string.IsNullOrEmpty(this.m_sAppDbs))
        {
            string[] arrAppNames = this.m_sAppDbs.Split(new char[] { ',' });
            for (int i = 0; i < arrAppNames.Length; i++)
            {
                ShowProgressMessage(ResourceControl.GetErrMsg(
                    ResourceControl.LoadResString(StringIdsESCreateDB._39413, "删除数据库 @ ......"),
                    arrAppNames[i]));
                this.m_oIDBM.DropDB(arrAppNames[i]);
            }
        }

        ShowProgressMessage(ResourceControl.GetErrMsg(
            ResourceControl.LoadResString(StringIdsESCreateDB._39413, "删除数据库 @ ......"),
             "ESSystem"));
        this.m_oIDBM.DropDB("ESSystem");

        ShowProgressMessage(ResourceControl.GetErrMsg(
            ResourceControl.LoadResString(StringIdsESCreateDB._39413, "删除数据库 @ ......"),
            "ESModel"));
        this.m_oIDBM.DropDB("ESModel");

        ShowProgressMessage(ResourceControl.GetErrMsg(
            ResourceControl.LoadResString(StringIdsESCreateDB._39413, "删除数据库 @ ......"),
            "ESUpg"));
        this.m_oIDBM.DropDB("ESUpg");
    }

    /// <summary>
    /// Backs up each application database and then ESSystem into bakPath, logging one line per
    /// file. SQLServer files get ".bak" and every other product ".dmp": "ESApp1" becomes ESApp1.bak
    /// or ESApp1.dmp. The BackupDB results are not checked.
    /// </summary>
    private void BackupDB(string bakPath)
    {
        string sBakFile;
        if (string.IsNullOrEmpty(this.m_sAppDbs)) m_sAppDbs = this.GetAppDbNames();
        if (!string.IsNullOrEmpty(this.m_sAppDbs))
        {
            string[] arrAppNames = this.m_sAppDbs.Split(new char[] { ',' });
            for (int i = 0; i < arrAppNames.Length; i++)
            {
                ShowProgressMessage(ResourceControl.GetErrMsg(
                    ResourceControl.LoadResString(StringIdsESCreateDB._39412, "备份数据库 @ ......"),
                    arrAppNames[i]));
                if (m_iDBType == DBMSTypes.SQLServer)
                {
                    sBakFile = arrAppNames[i] + ".bak";
                }
                else if (m_iDBType == DBMSTypes.DM || m_iDBType == DBMSTypes.KingbaseES)
                {
                    sBakFile = arrAppNames[i] + ".dmp";
                }
                else
                {
                    sBakFile = arrAppNames[i] + ".dmp";
                }
                this.m_oIDBM.BackupDB(arrAppNames[i], bakPath, sBakFile, this.m_oSt, this.txtManageTool.Text.Trim(), true);
                WriteLog_("backup " + arrAppNames[i] + " to " + Pubfunc.FileSpec(bakPath, sBakFile));
            }
        }

        ShowProgressMessage(ResourceControl.GetErrMsg(
            ResourceControl.LoadResString(StringIdsESCreateDB._39412, "备份数据库 @ ......"),
             "ESSystem"));
        if (m_iDBType == DBMSTypes.SQLServer)
        {
            sBakFile = "ESSystem" + ".bak";
        }
        else if (m_iDBType == DBMSTypes.DM || m_iDBType == DBMSTypes.KingbaseES)
        {
            sBakFile = "ESSystem" + ".dmp";
        }
        else
        {
            sBakFile = "ESSystem" + ".dmp";
        }
        this.m_oIDBM.BackupDB("ESSystem", bakPath, sBakFile, this.m_oSt, this.txtManageTool.Text.Trim(), true);
        WriteLog_("backup " + "ESSystem" + " to " + Pubfunc.FileSpec(bakPath, sBakFile));
    }

    /// <summary>
    /// Reads the Db column of every ES_Application row in ESSystem and joins the values with
    /// Pubfunc.f_appItemToList, for example "ESApp1,ESSample". The connection is closed before
    /// returning.
    /// </summary>
    private string GetAppDbNames()
    {
        try
        {
            string sDbNames = "";
            CESTypeConnState st = m_oSt;
            st.db = "ESSystem";


            IDBAccessor ESSys = DBHelper.CreateDba(st);

            string strSql = "select Db from ES_Application";
            cESParams sParam = new cESParams();
            IESRecordset ds = ESSys.ExecQuery(strSql, sParam, null);
            while (!ds.eof)
            {
                Pubfunc.f_appItemToList(ds.get_fieldsText("Db", null), ref sDbNames);
                ds.MoveNext();
            }

            using (ds)
            {
                if (ds != null)
                {
                    ds.Close();
                }
            }

            ESSys.CloseConn();

            return sDbNames;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Suggests m_sDBPath\bak for a local server and m_sDBPath itself for a remote one, and lets
    /// frmSys_DBChoice fill the keep, backup and path choices. Only OK returns true.
    /// </summary>
    private bool SelectKeepDB(ref bool keepDb, ref bool backupDb, ref string bakPath, bool dbServerIsLocal = false)
    {
        string suggestedBakPath;

        if (dbServerIsLocal)
        {
            suggestedBakPath = m_sDBPath + @"\bak";
        }
        else
        {
            suggestedBakPath = m_sDBPath;
        }

        frmSys_DBChoice form = new frmSys_DBChoice();
        if (form.ShowAndReturn(suggestedBakPath, m_iDBType, ref keepDb, ref backupDb, ref bakPath) == DialogResult.OK)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    /// <summary>
    /// Works out the SQL Server instance and Windows service name. From a selected index, the
    /// default instance gives "MSSQLSERVER" and a named one gives "MSSQL$" plus the name, so
    /// "SQLEXPRESS" gives "MSSQL$SQLEXPRESS". For typed text, "PC1\X" gives "MSSQL$X" and "PC1"
    /// gives "MSSQLSERVER". For a remote server only the instance is set, and for other products
    /// both refs stay unchanged.
    /// </summary>
    private void GetSelectedDB(ref string dbInstance, ref string dbService)
    {

        if (m_iDBType == CLDBCommon.DBMSTypes.SQLServer)
        {
            if (optDbIsLocal.Checked)
            {
                dbInstance = cboDB.Text;
                int i = this.cboDB.SelectedIndex;
                if (i >= 0)
                {
                    // This comparison is case-sensitive, unlike the ToUpper comparison in
                    // InitDBServer.
                    if (this.m_oDBInstance[i] == "MSSQLSERVER")
                    {
                        dbService = this.m_oDBInstance[i];
                    }
                    else
                    {
                        dbService = "MSSQL$" + this.m_oDBInstance[i];
                    }
                }
                else
                {
                    i = this.cboDB.Text.IndexOf("\\");
                    if (i == -1)
                    {
                        dbService = "MSSQLSERVER";
                    }
                    else
                    {
                        dbService = "MSSQL$" + this.cboDB.Text.Substring(i + 1);
                    }
                }
            }
            else
            {
                dbInstance = txtDBServer.Text;
            }
        }
    }

    /// <summary>
    /// Drops whatever this run created, records the cancel in the result file and closes the form.
    /// </summary>
    private void btnCancel_Click(object sender, EventArgs e)
    {
        this.Rollback();
        this.WriteInstallDBResult("error|Close ESCreateDB3.exe by click Cancel button."); 
        this.Close();
    }

    /// <summary>
    /// Drops the databases listed in m_sNewDbs in creation order and stops at the first failed
    /// drop. Every exception is swallowed so that Cancel still closes. Before Deal has created
    /// anything the list is empty and m_oIDBM is never touched.
    /// </summary>
    private void Rollback()
    {
        try
        {
            if (string.IsNullOrEmpty(this.m_sNewDbs)) return;
            string[] arrNewDbs = this.m_sNewDbs.Split(new char[] { ',' });
            for (int i = 0; i < arrNewDbs.Length; i++)
            {
                if (!this.m_oIDBM.DropDB(arrNewDbs[i]))
                {
                    throw new Exception(m_oIDBM.ErrInfo.ErrDescription);
                }
            }
        }
        catch (Exception)
        {
        }
    }

    private void InitDBM(string dbServer, int port, string uid, string pwd)
    {

        m_oSt.server = "127.0.0.1";
        m_oSt.port = 0;
        m_oSt.isLocal = 1;
        m_oSt.dtcHost = "";

        m_oSt.dbmsType = m_iDBType;
        m_oSt.dbServer = dbServer;
        m_oSt.dbPort = port;
        m_oSt.uid = uid;
        m_oSt.pwd = pwd;
        m_oSt.pwdPlain = 1;

        if (m_iDBType == CLDBCommon.DBMSTypes.SQLServer)
        {
            m_oSt.db = "master";
        }
        else if (m_iDBType == CLDBCommon.DBMSTypes.DM)
        {
            m_oSt.db = "SYSDBA";
        }
        else if (m_iDBType == CLDBCommon.DBMSTypes.KingbaseES)
        {
            m_oSt.db = "";
        }
        else
        {
            m_oSt.db = "";
        }

        m_oSt.assigned = 1;
        m_oIDBM = IDBMFactory.CreateIDBM(m_iDBType, m_oSt);
    }

    private bool IsLocalHost_(string server)
    {
        return ComputerHelper.IsLocalHost(server);
    }


    #region process bar
    /// <summary>
    /// Step 10 against the bar's Maximum gives ten progress messages per full sweep.
    /// </summary>
    private void InitProgress()
    {
        this.prg.Value = 0;
        this.prg.Step = 10;
    }
    /// <summary>
    /// Wraps around instead of stopping at the end. With the default Maximum of 100: 90 plus 10
    /// gives 100, but 95 plus 10 would pass 100, so the value restarts at 10.
    /// </summary>
    private void RefreshProgress()
    {
        if (this.prg.Value + this.prg.Step > this.prg.Maximum)
        {
            this.prg.Value = this.prg.Step;
        }
        else
        {
            this.prg.Value = this.prg.Value + this.prg.Step;
        }
    }

    private void ClearProgressMessage()
    {
        this.lblMsg.Text = "";
        this.prg.Value = 0;
        Application.DoEvents();
    }

    /// <summary>
    /// Each progress message also advances the bar and pumps messages so the label repaints during
    /// long database work.
    /// </summary>
    public void ShowProgressMessage(string txt)
    {
        this.lblMsg.Text = txt;
        this.RefreshProgress();
        Application.DoEvents();
    }

    /// <summary>
    /// Messages are shown in blue and ShowError uses red; ShowProgressMessage keeps whichever
    /// colour was set last.
    /// </summary>
    public void ShowMessage(string txt)
    {
        this.lblMsg.Text = txt;
        this.lblMsg.ForeColor = Color.Blue;
    }

    public void ShowError(string txt)
    {
        this.lblMsg.Text = txt;
        this.lblMsg.ForeColor = Color.Red;
    }

    /// <summary>
    /// Undoes ControlUnable according to where the database is: locally the path is chosen only
    /// through the browser and the sample box is enabled; remotely the path is typed and the sample
    /// box stays disabled.
    /// </summary>
    private void ControlEnable()
    {
        this.btnOK.Enabled = true;
        this.btnCancel.Enabled = true;
        if (this.m_bDbServerIsLocal)
        {
            this.btnPath.Enabled = true;
            this.txtPath.Enabled = false;
            this.chkSample.Enabled = true;
        }
        else
        {
            this.btnPath.Enabled = false;
            this.txtPath.Enabled = true;
            this.chkSample.Enabled = false;
        }
        this.grpLogin.Enabled = true;
    }

    private void ControlUnable()
    {
        this.btnOK.Enabled = false;
        this.btnCancel.Enabled = false;
        this.btnPath.Enabled = false;
        this.chkSample.Enabled = false;
        this.grpLogin.Enabled = false;
    }


    /// <summary>
    /// Keeps only the drivers whose name contains the product keyword, ignoring case; OpenGauss,
    /// for example, matches drivers containing "postgresql". An empty keyword keeps every driver.
    /// The first match is selected so TestConnect_ has a driver without user action.
    /// </summary>
    private void getDBDriver()
    {
        string keyWord = "";
        if (m_iDBType == CLDBCommon.DBMSTypes.SQLServer)
        {
            keyWord = "sql server";
        }
        else if (m_iDBType == CLDBCommon.DBMSTypes.KingbaseES)
        {
            keyWord = "kingbase";
        }
        else if (m_iDBType == CLDBCommon.DBMSTypes.DM)
        {
            keyWord = "dm";
        }
        else if (m_iDBType == CLDBCommon.DBMSTypes.OpenGauss)
        {
            keyWord = "postgresql";
        }

        cboDriver.Items.Clear();
        foreach (string driver in m_arrODBCDriver)
        {
            if (string.IsNullOrEmpty(keyWord) || StringUtils.Contains(driver, keyWord, StringComparison.OrdinalIgnoreCase))
            {
                cboDriver.Items.Add(driver);
            }
        }

        if (cboDriver.Items.Count > 0)
        {
            cboDriver.SelectedIndex = 0;
        }
    }

    /// <summary>
    /// The order matters. getDBDriver refills the drivers, and checkDBState sets visibility and the
    /// server text before getDBServer reads it for CheckDBIsLocal. checkSampleDB runs last, so its
    /// checkbox state replaces the one CheckDBIsLocal set.
    /// </summary>
    private void cboDBProduct_SelectedIndexChanged(object sender, EventArgs e)
    {
        m_iDBType = ((KeyValuePair<DBMSTypes, string>)cboDBProduct.SelectedItem).Key;
        getDBDriver();
        checkDBState();
        CheckDBIsLocal(getDBServer());
        checkSampleDB();
    }

    /// <summary>
    /// Resets the controls to a common default, then adjusts them for the chosen product and
    /// location. SQLServer hides the driver group, uses the instance combo with port 0 and user
    /// "sa", and locally either offers installation or fills the instance list. The other products
    /// show the driver and tool controls and get default port and user: KingbaseES 54321/system, DM
    /// 5236/SYSDBA, OpenGauss 5432/gaussdb. OpenGauss also hides the path and tool controls.
    /// </summary>
    private void checkDBState()
    {
        cboDB.Visible = false;
        txtDBServer.Visible = true;
        // The entry database box is shown only for OpenGauss and KingbaseES; its default is
        // "postgres" for OpenGauss and "security" for every other product.
        lblDatabase.Visible = m_iDBType == CLDBCommon.DBMSTypes.OpenGauss || m_iDBType == CLDBCommon.DBMSTypes.KingbaseES;
        txtDatabase.Visible = m_iDBType == CLDBCommon.DBMSTypes.OpenGauss || m_iDBType == CLDBCommon.DBMSTypes.KingbaseES;
        txtDatabase.Text = m_iDBType == CLDBCommon.DBMSTypes.OpenGauss ? "postgres" : "security";
        grpInstall.Visible = false;
        btnOK.Enabled = true;
        grpLogin.Enabled = true;
        txtPath.Visible = true;
        btnPath.Visible = true;
        lblPath.Visible = true;
        if (m_iDBType == CLDBCommon.DBMSTypes.SQLServer)
        {
            grpDriver.Visible = false;

            cboDB.Visible = true;
            txtDBServer.Visible = false;
            txtPort.Text = "0";
            txtUid.Text = "sa";

            if (optDbIsLocal.Checked)
            {
                cboDB.Visible = true;
                txtDBServer.Visible = false;

                //服务器的数据库在本机可能需要安装
                bool bExists = !modMain.CheckDBExists_();
                // bExists is true when CheckDBExists_ returns false; in that case the install
                // group replaces the login and OK stays disabled until installation.
                if (bExists)
                {
                    grpInstall.Visible = true;
                    btnOK.Enabled = false;
                    grpLogin.Enabled = false;
                }
                else
                {
                    InitDBServer();
                }
            }
            else
            {
                cboDB.Visible = false;
                txtDBServer.Visible = true;
            }
        }
        else
        {
            grpDriver.Visible = true;
            ShowlblManageTool();
            if (optDbIsLocal.Checked)
            {
                // A local non-SQLServer database is reached through the loopback address, and the
                // tool folder is not needed, so its browse button is disabled.
                this.txtDBServer.Text = "127.0.0.1";
                this.btnManageTool.Enabled = false;
            }
            else
            {
                this.txtDBServer.Text = "";
                this.btnManageTool.Enabled = true;
            }
            lblManageTool.Visible = !(m_iDBType == CLDBCommon.DBMSTypes.OpenGauss);
            txtManageTool.Visible = !(m_iDBType == CLDBCommon.DBMSTypes.OpenGauss);
            btnManageTool.Visible = !(m_iDBType == CLDBCommon.DBMSTypes.OpenGauss);

            if (m_iDBType == CLDBCommon.DBMSTypes.KingbaseES)
            {
                txtPort.Text = "54321";
                txtUid.Text = "system";
            }
            else if (m_iDBType == CLDBCommon.DBMSTypes.DM)
            {
                txtPort.Text = "5236";
                txtUid.Text = "SYSDBA";
            }
            else if (m_iDBType == CLDBCommon.DBMSTypes.OpenGauss)
            {
                txtPath.Visible = false;
                btnPath.Visible = false;
                lblPath.Visible = false;
                txtPort.Text = "5432";
                txtUid.Text = "gaussdb";
            }
        }
    }
    #endregion

    /// <summary>
    /// Fills the two @ placeholders with the product's display text and its dump program, for
    /// example dexp.exe for DM.
    /// </summary>
    private void ShowlblManageTool()
    {
        lblManageTool.Text = ResourceControl.GetErrMsg(ResourceControl.LoadResString(
           "R39431", "请选择@数据库的管理工具@在本机的安装目录：")
            , ((KeyValuePair<DBMSTypes, string>)cboDBProduct.SelectedItem).Value, GetDumpexeName());
    }

    /// <summary>
    /// Only KingbaseES and DM have a dump program; other products get an empty name, and InputValid
    /// checks the file only for those two.
    /// </summary>
    private string GetDumpexeName()
    {
        string sTempText;
        switch (m_iDBType)
        {
            case DBMSTypes.KingbaseES:
                sTempText = "sys_dump.exe";
                break;
            case DBMSTypes.DM:
                sTempText = "dexp.exe";
                break;
            default:
                sTempText = "";
                break;
        }
        return sTempText;
    }

    /// <summary>
    /// Installs a local SQL Server with the password the user enters, then fixes the login to "sa"
    /// with that password and locks both boxes. checkDBState runs again so the newly installed
    /// instances can fill cboDB and the login group is enabled.
    /// </summary>
    private void btnInstall_Click(object sender, EventArgs e)
    {
        string sPassword = "";
        string sUid = "";
        frmSys_SetDBPwd passwordForm = new frmSys_SetDBPwd();
        if (passwordForm.ShowAndReturn(ref sPassword) == DialogResult.OK)
        {
            sUid = "sa";
            if (!modMain.PreInstallSQLExpress(sPassword))
            {
                return;
            }

            txtUid.Text = sUid;
            txtUid.Enabled = false;

            txtPwd.Text = sPassword;
            txtPwd.Enabled = false;

            checkDBState();
        }
    }

    private void optDbIsLocal_CheckedChanged(object sender, EventArgs e)
    {
        // A switch raises CheckedChanged on both radio buttons, and both handlers do the same
        // work, so it runs twice per switch.
        checkDBState();
        CheckDBIsLocal(getDBServer());
    }

    private void optDbIsNotLocal_CheckedChanged(object sender, EventArgs e)
    {
        checkDBState();
        CheckDBIsLocal(getDBServer());
    }

    private void txtDBServer_Leave(object sender, EventArgs e)
    {
        // Re-evaluates locality after the server name is edited: typing this machine's name while
        // "other machine" is selected still makes m_bDbServerIsLocal true through IsLocalHost_.
        CheckDBIsLocal(getDBServer());
    }

    /// <summary>
    /// Same pattern as btnPath_Click, for the folder that InputValid checks for the dump program.
    /// </summary>
    private void btnManageTool_Click(object sender, EventArgs e)
    {
        ESFolderBrowserDialog oFolderDialog = new ESFolderBrowserDialog();

        if (!string.IsNullOrEmpty(this.txtManageTool.Text.Trim()))
        {
            oFolderDialog.DirectoryPath = this.txtManageTool.Text.Trim();
        }

        if (oFolderDialog.ShowDialog(null) == DialogResult.OK)
        {
            txtManageTool.Text = oFolderDialog.DirectoryPath;
        }
    }
}
