using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using CoESOakLib;
using CLDBCommon;

namespace ESCreateDB
{
    public partial class frmSys_CreateDB : baseForm
    {
        private CESTypeConnState mTheConnStr;
        /// <summary>
        /// Replaced by a new instance on every InitAllPara call, so the old manager's connection is
        /// dropped each time the settings are reapplied.
        /// </summary>
        private DatabaseManager mDBObj = new DatabaseManager();
        private string mDBServer;
        /// <summary>
        /// flag for local
        /// </summary>
        private bool mIsLocal;
        /// <summary>
        /// the sql script path
        /// </summary>
        private string mSqlPath;
        /// <summary>
        /// the data save path
        /// </summary>
        private string mSavePath;
        /// <summary>
        /// the targetpath
        /// </summary>
        private string mPath;
        /// <summary>
        /// the version of the package
        /// </summary>
        private string mPackVer;
        /// <summary>
        /// the user id
        /// </summary>
        private string mUid;
        /// <summary>
        /// the password
        /// </summary>
        private string mPwd;
        /// <summary>
        /// [mutli] the server.
        /// </summary>
        private string mMutliServer;
        /// <summary>
        /// The dbs.
        /// </summary>
        private List<string> mDbs = new List<string>();
        /// <summary>
        /// the sql log writer
        /// </summary>
        private System.IO.StreamWriter mLogSqlWriter;
        /// <summary>
        /// the log writer
        /// </summary>
        private System.IO.StreamWriter mLogWriter;
        /// <summary>
        /// the dbs selected to release
        /// </summary>
        private string mSelectedDbToRelease;
        /// <summary>
        /// the dbs created in this run
        /// </summary>
        private string mDbsToDel;
        /// <summary>
        /// the version str
        /// </summary>
        private string mVersionStr;
        /// <summary>
        /// The version.
        /// </summary>
        private long mVersion;


        public frmSys_CreateDB()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Entry point: callers pass the install folder, the package version and optional
        /// credentials. When a user id is given, the login fields are filled in and locked.
        /// </summary>
        public DialogResult ShowAndReturn(string targetPath, string version, string uid, string pwd)
        {
            mPath = targetPath;
            mPackVer = version;
            mUid = uid;
            mPwd = pwd;
            this.StartPosition = FormStartPosition.CenterParent;
            this.ShowDialog();
            return this.DialogResult;
        }

        /// <summary>
        /// Closing the form in any way releases both log writers, so no file handle stays open
        /// after the dialog ends.
        /// </summary>
        private void frmSys_CreateDB_FormClosed(object sender, FormClosedEventArgs e)
        {
            ClearLogFile();
            ClearSqlFile();
        }

        private void frmSys_CreateDB_Load(object sender, EventArgs e)
        {
            // Order matters: SetPath sets the default save path and the credentials, GetMServerIns
            // fills and selects an instance (which fires SetServer), and only then is the log file
            // opened under mPath.
            SetPath();
            GetMServerIns();
            NewLogFile();
        }


        /// <summary>
        /// the file dir set
        /// </summary>
        private void SetPath()
        {
            try
            {
                //set the save path
                if (!System.IO.Directory.Exists(mPath))
                {
                    System.IO.Directory.CreateDirectory(mPath);
                }
                // The default data folder is "<install folder>\DB". BeginCreate compares against
                // this exact string later.
                txtSavePath.Text = mPath + "\\DB";

                //set the uid and pwd
                if (!string.IsNullOrEmpty(mUid))
                {
                    txtUId.Text = mUid;
                    txtUId.Enabled = false;

                    txtPwd.Text = mPwd;
                    txtPwd.Enabled = false;
                }

                //backup .xml
                string savedPath = Application.StartupPath + @"\packUpg.xml";
                // packUpg.xml is looked for next to the executable first, then one folder up. If
                // neither file exists, the script checkbox is unchecked and hidden for the whole
                // session.
                if (!System.IO.File.Exists(savedPath))
                {
                    savedPath = Application.StartupPath + @"\..\packUpg.xml";
                    if (!System.IO.File.Exists(savedPath))
                    {
                        chkGenScriptFile.Checked = false;
                        chkGenScriptFile.Visible = false;
                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Gets the m server ins.
        /// </summary>
        private void GetMServerIns()
        {
            //set the local computer information
            mMutliServer = modInstallPub.ComputerName();

            // If no instance is found, the combo stays empty and no index is selected;
            // ValidateFields later rejects the empty text.
            if (!CheckDBInstance())
            {
                return;
            }

            //add the instance with machine name
            //the cluster
            string clusters = modReg.GetCluster();
            for (int i = 0; i < mDbs.Count; i++)
            {
                string item;

                // The default Express instance is matched case-insensitively. It is listed as the
                // cluster name when one exists, otherwise as the bare machine name.
                if (mDbs[i].ToUpper().Equals(@".\SQLExpress".ToUpper()))
                {
                    if (!string.IsNullOrEmpty(clusters)) { item = clusters; }

                    else { item = mMutliServer; }

                }
                else
                {
                    // A named instance is shown as "MACHINE\INSTANCE", so item i always lines up
                    // with mDbs[i]. GetBaseInfo depends on this one-to-one order.
                    item = mMutliServer + @"\" + mDbs[i];
                }
                cmbDBInstance.Items.Add(item);
            }
            //select the first item default
            cmbDBInstance.SelectedIndex = 0;
        }


        /// <summary>
        /// Checks the DataBase instance.
        /// </summary>
        /// <returns>true/false</returns>
        private bool CheckDBInstance()
        {
            string[] instances = modReg.GetDBInstances_();
            // When the registry returns no instance list, the default Express service must exist.
            // In that case it becomes the only entry; otherwise the user gets an error and nothing
            // is listed.
            if (instances == null)
            {
                if (!modService.CheckServiceExists(@"MSSQL$SQLEXPRESS"))
                {
                    ErrorControl.EchoError(this, 39418, ResourceControl.LoadResString(39418, @"notifyIcon1.ContextMenuStrip = this.contextMenuStrip1"), this.Text);
                    return false;
                }
                mDbs = new List<string>();
                mDbs.Add(@".\SQLExpress");
            }
            else
            {
                GetDBInstances(instances, ref mDbs);
            }
            return true;
        }


        /// <summary>
        /// Gets the DataBase instances.
        /// </summary>
        /// <param name="dbs">The dbs.</param>
        private void GetDBInstances(string[] dbs, ref List<string> dbIns)
        {
            // The list is rebuilt from scratch, so instances from an earlier call never
            // accumulate.
            dbIns = new List<string>();
            for (int j = 0; j < dbs.Length; j++)
            {
                dbIns.Add(dbs[j]);
            }
        }


        /// <summary>
        /// this method is for the creation of the log file for some process information
        /// </summary>
        private void NewLogFile()
        {
            try
            {
                string file = mPath + "\\ESInit.txt";
                // The process log is recreated on each load, which discards the previous run's
                // log. Any failure here is swallowed, and WriteLog then does nothing because the
                // writer stays null.
                if (System.IO.File.Exists(file))
                {
                    System.IO.File.Delete(file);
                }
                mLogWriter = System.IO.File.CreateText(file);
            }
            catch (Exception) { }
        }


        /// <summary>
        /// this method is to release the opened log file
        /// </summary>
        private void ClearLogFile()
        {
            if (mLogWriter != null)
            {
                mLogWriter.Close();
            }
        }

        /// <summary>
        /// this method is for writing the process message into the log file
        /// </summary>
        /// <param name="log"> the log message that to write </param>
        private void WriteLog(string log)
        {
            if (mLogWriter != null)
            {
                mLogWriter.WriteLine(log);
            }
        }

        /// <summary>
        /// this file is for the creation of the sql log file for current sql scripts that executed
        /// </summary>
        private void NewSqlFile()
        {
            // Executed SQL is logged to "<install folder>\sql\Sql_<package version>.txt". A later
            // run with the same version overwrites that file.
            mSqlPath = mPath + @"\sql\";
            if (!System.IO.Directory.Exists(mSqlPath))
            {
                System.IO.Directory.CreateDirectory(mSqlPath);
            }
            mLogSqlWriter = System.IO.File.CreateText(mSqlPath + @"\Sql_" + mPackVer + ".txt");
        }

        /// <summary>
        /// this method is to release the opened sql log file
        /// </summary>
        private void ClearSqlFile()
        {
            if (mLogSqlWriter != null)
            {
                mLogSqlWriter.Close();
            }
        }

        /// <summary>
        /// this method is for writing the process message into the sql log file
        /// </summary>
        /// <param name="log"> the sql log message </param>
        private void WriteSqlLog(string log)
        {
            if (mLogSqlWriter != null)
            {
                mLogSqlWriter.WriteLine(log);
            }
        }

        /// <summary>
        /// Selects the savePath.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void txtSavePath_Click(object sender, EventArgs e)
        {
            ESFileBrowserDialog.ESFolderBrowserDialog f = new ESFileBrowserDialog.ESFolderBrowserDialog();
            // The browser opens at the current path only when the box holds one.
            if (!string.IsNullOrEmpty(txtSavePath.Text.Trim()))
            {
                f.DirectoryPath = txtSavePath.Text.Trim();
            }

            if (f.ShowDialog() == DialogResult.OK)
            {
                txtSavePath.Text = f.DirectoryPath;
            }
        }

        private void Server_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Only the digits 0-9 (0x30-0x39) and backspace (8) are accepted. All other keys are
            // swallowed so the port can be parsed as an integer.
            e.Handled = true;
            if ((e.KeyChar >= 0x30 && e.KeyChar <= 0x39) || e.KeyChar == 8)
            {
                e.Handled = false;
            }
        }

        private void cmbDBInstance_Click(object sender, EventArgs e)
        {
            SetServer(cmbDBInstance.Text);
        }

        /// <summary>
        /// Sets the specified item.
        /// </summary>
        /// <param name="item">The item.</param>
        private void SetServer(string item)
        {
            // Only the host part before the first backslash decides local or remote. For example,
            // "PC1\SQL2" checks "PC1".
            int n = item.IndexOf(@"\");
            string result;
            if (n >= 0)
            {
                result = item.Substring(0, n);
            }
            else
            {
                result = item;
            }
            if (IsLocalHost(result))
            {
                // A local server uses no port and lets the user browse for the data folder.
                txtPort.Text = "";
                txtPort.Enabled = false;
                btnSearch.Enabled = true;
                lblText.Text = ResourceControl.LoadResString(39405, @"EsBase.RemoveReportResk");
                chkGenScriptFile.Enabled = true;
                mIsLocal = true;
            }
            else
            {
                txtPort.Enabled = true;
                // For a remote server the save path is cleared and must be typed in, because the
                // folder is on the server, not on this machine. Script generation is turned off.
                txtSavePath.Enabled = true;
                txtSavePath.Text = "";
                btnSearch.Enabled = false;
                lblText.Text = ResourceControl.GetErrMsg(ResourceControl.LoadResString(39421, @"EsBase.GetLDPath"), result);
                chkGenScriptFile.Checked = false;
                chkGenScriptFile.Enabled = false;
                mIsLocal = false;
            }
        }

        /// <summary>
        /// this method is to validate all fields.
        /// </summary>
        /// <returns> true: all fields validated pass; false: validation failed.</returns>
        private bool ValidateFields()
        {
            // Both the save path and the instance text must be non-empty before anything connects.
            if (string.IsNullOrEmpty(txtSavePath.Text))
            {
                ErrorControl.EchoError(this, 39419, ResourceControl.LoadResString(39419, @"EsBase.MarketDefInterror"), this.Text);
                return false;
            }

            if (string.IsNullOrEmpty(cmbDBInstance.Text))
            {
                ErrorControl.EchoError(this, 39420, ResourceControl.LoadResString(39420, @"EsBase.MarketDefCalleeAGrvParam"), this.Text);
                return false;
            }
            return true;
        }


        /// <summary>
        /// btn start click.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnStart_Click(object sender, EventArgs e)
        {
            // The progress bar is reset before each attempt. The dialog closes only on full
            // success, so after a failure the user can change settings and retry.
            InitProcess();
            if (BeginCreate())
            {
                this.Close();
            }
        }

        /// <summary>
        /// btn exit click, drops the dbs created in this run.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void btnExit_Click(object sender, EventArgs e)
        {
            // Databases created in this run are dropped before leaving. A failed drop is
            // reported, and the form is then not closed.
            try
            {
                DropCreatedDbs();
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(this, -1, ex.Message, this.Text);
                return;
            }
            WriteLog(StringLookup.rOB5xc19N7(33588));
            this.Close();
        }

        /// <summary>
        /// this method is for dropping the dbs that were created in this run
        /// </summary>
        private void DropCreatedDbs()
        {
            // mDBsToDel is a comma-separated list built during this run. If it is empty, nothing
            // was created and there is nothing to drop.
            if (string.IsNullOrEmpty(mDbsToDel))
            {
                return;
            }

            string[] aryDbs = mDbsToDel.Split(',');
            for (int j = 0; j < aryDbs.Length; j++)
            {
                // The loop stops at the first database that cannot be dropped and reports the
                // manager's error.
                if (!mDBObj.DropDB(aryDbs[j]))
                {
                    throw new Exception(mDBObj.ErrInfo.ErrDescription);
                }
            }
        }


        /// <summary>
        /// if progress bar create then close and release the precess file
        /// </summary>
        /// <returns>true/false</returns>
        private bool BeginCreate()
        {
            try
            {

                //validate all fields
                if (!ValidateFields())
                {
                    return false;
                }
                // This is filled by GetBaseInfo with the service name used to start the local
                // server.
                string clusters = "";
                //fetch the target the type and the server
                GetBaseInfo(ref mDBServer, ref clusters);

                //convert the port
                int port = string.IsNullOrEmpty(txtPort.Text) ? 0 : int.Parse(txtPort.Text);

                //init the conn state
                InitAllPara(mDBServer, port, txtUId.Text, txtPwd.Text);

                DBAgent dbAgent = new DBAgent();
                //without the database and table

                //convert the uid and pwd to the wbod8rqbt
                string pwd = DBHelper.WBOD8Rqbt(txtPwd.Text.Trim());
                //check the connect
                bool bret = dbAgent.CanConnect(0, mDBServer, port, "", txtUId.Text, pwd, true);
                if (!bret)
                {
                    ErrorControl.EchoError(this, 39215, ResourceControl.LoadResString(39215, @"Bridg.SendCommTranerr") + dbAgent.ErrDesc, this.Text);
                    return false;
                }

                //save xml auth
                ServerIni catalog = new ServerIni();
                catalog.server = mMutliServer;
                catalog.dbUid = txtUId.Text;
                catalog.dbPwd = DBHelper.WBOD8Rqbt(txtPwd.Text);

                if (mIsLocal)
                {
                    // For a local server the machine name is replaced by "(local)", so "PC1\SQL2"
                    // is saved as "(local)\SQL2".
                    catalog.dbServer = mDBServer.Replace(mMutliServer, @"(local)");
                }
                else
                {
                    catalog.dbServer = mDBServer;
                }

                if (!string.IsNullOrEmpty(txtPort.Text.Trim()))
                {
                    catalog.dbPort = int.Parse(txtPort.Text.Trim());
                }

                catalog.dtcHost = mMutliServer;
                // The same settings are written twice: to EsAuth.xml in the install folder and to
                // data\serverIni.xml under the current directory.
                catalog.Write(mPath + @"\EsAuth.xml");

                string localDirPath = System.IO.Directory.GetCurrentDirectory() + @"\data\serverIni.xml";

                if (!System.IO.File.Exists(localDirPath))
                {
                    // An empty file is created first so that Write always has an existing target.
                    System.IO.File.Create(localDirPath).Close();
                }
                catalog.Write(localDirPath);

                //rechecking whether the database can be connected
                InitAllPara(mDBServer, port, txtUId.Text, txtPwd.Text);

                //change to the bin path
                try
                {
                    string curDir2 = System.IO.Directory.GetCurrentDirectory();
                    // The last 5 characters ("\data") are cut off the current directory. For
                    // example, "C:\App\data" becomes "C:\App". This assumes the directory ends
                    // that way; a missing result folder is only written to the console.
                    curDir2 = curDir2.Substring(0, curDir2.Length - @"\data".Length);
                    System.IO.Directory.SetCurrentDirectory(curDir2);
                }
                catch (System.IO.DirectoryNotFoundException dnfe)
                {
                    System.Console.WriteLine("Directory not exist: {0}", dnfe);
                }

                //set the cursor state as the downloading
                Cursor.Current = Cursors.WaitCursor;

                //disable the other controls
                DisableControls();

                // Pumps messages so the disabled controls and the wait cursor appear before the
                // long work starts.
                Application.DoEvents();

                if (mIsLocal)
                {
                    //start the database service
                    if (!modService.CheckServiceRunning(clusters))
                    {
                        ShowMessage(ResourceControl.LoadResString(39411, @"EsBase.Err1280"));

                        if (!modService.StartSvc(clusters))
                        {
                            ErrorControl.EchoError(this, 39409, ResourceControl.GetErrMsg(ResourceControl.LoadResString(39409, @"tlbSort.ExecuteBool"), clusters), this.Text);
                            return false;
                        }
                    }
                }
                else
                {
                    //connect the server 
                    bret = dbAgent.CanConnect(0, mDBServer, port, @"master", txtUId.Text, txtPwd.Text, null);
                    if (!bret)
                    {
                        ErrorControl.EchoError(this, 39422, ResourceControl.LoadResString(39422, @"EsBase.GetPublicTableError"), this.Text);
                        return false;
                    }
                }

                //get the version
                mDBObj.GetVersion(ref mVersionStr, ref mVersion);

                mSavePath = txtSavePath.Text;

                //local server, create the save path if not exists
                if (mIsLocal && !System.IO.Directory.Exists(mSavePath))
                {
                    // A missing custom folder produces a message, but the folder is still created
                    // and the run continues.
                    if (mPath + @"\DB" != mSavePath)
                    {
                        ErrorControl.EchoError(this, 39427, ResourceControl.LoadResString(39427, @"EsBase.InstanceNameTooShort"), this.Text);
                    }
                    System.IO.Directory.CreateDirectory(mSavePath);
                }

                //new SQL Log file
                NewSqlFile();

                //check the database whether exists and decide how to process
                bool bExists = mDBObj.CheckDbExists(@"est");
                // CheckDbExists reports failure through ErrNumber rather than its return value, so
                // the check is needed to tell "absent" from "error".
                if (mDBObj.ErrNumber != 0) { throw new Exception(mDBObj.ErrDescription); }

                //the flag that to decide the upgrading or installation
                bool isUpg = false;

                //the flag that decide whether to replace the dbs or all
                bool bReplaceAllDbs = false;

                //the path for backup db
                string backUppath = "";
                // The upgrade or replace dialog appears only when est already exists. Cancelling
                // it aborts the run, and nothing is changed yet.
                if (bExists)
                {
                    //decide to upgrading or installation
                    bret = GetESDBChoice(ref isUpg, ref bReplaceAllDbs, ref backUppath, mIsLocal);

                    if (!bret)
                    {
                        return false;
                    }
                }

                //replace all and just backup
                if (bReplaceAllDbs)
                {
                    if (mIsLocal && !System.IO.Directory.Exists(backUppath))
                    {
                        System.IO.Directory.CreateDirectory(backUppath);
                    }

                    //backup the db to target path
                    BackUpAllDbsToTarget(backUppath);
                }

                // An upgrade keeps the existing databases. A fresh install drops any old ones and
                // then creates new ones.
                if (isUpg)
                {
                    //execute the upgrading
                    UpgradeEsSysDbs();
                }
                else
                {
                    //not upgading, delete the odl db 
                    if (bExists)
                    {
                        DelOlddbs();
                    }

                    //create the dbs
                    bret = CreateEssysDbs();
                    if (!bret)
                    {
                        return false;
                    }
                }

                ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41105, @"EsBase.NoAvailKeyAdd"), StringLookup.rOB5xc19N7(30784)));

                bool bIniExport = false;

                //Create the DB after esAppDB(such as ESUpg)
                if (!modInitDBFunc.CreateESUpg_(mTheConnStr, mSavePath, ref bIniExport, ""))
                {
                    return false;
                }

                // ESUpg goes into the cleanup list only when this run actually created it, so Exit
                // never drops an ESUpg that already existed.
                if (bIniExport)
                {
                    Pubfunc.f_appItemToList("ESUpg", ref mDbsToDel, StringLookup.rOB5xc19N7(30812), false);
                }

                // If no fresh create set the selection (for example after an upgrade), the
                // databases recorded in est are used.
                if (string.IsNullOrEmpty(mSelectedDbToRelease))
                {
                    mSelectedDbToRelease = GetInstalledDbs();
                }

                modInitDBFunc.WriteVersion2DB_(mTheConnStr, mPackVer, mSelectedDbToRelease);
                ShowMessage(ResourceControl.LoadResString(39410, @"EsBase.ArrayHasNotBeenInit"));
                // Closes the block comment in the process log.
                WriteLog(@"
*/");
                return true;
            }
            catch (Exception ex)
            {

                ErrorControl.EchoError(this, -1, ex.Message, this.Text);
                return false;
            }
            finally
            {

                // Runs on success, failure and exception alike: it closes the SQL log, resets the
                // progress bar and re-enables the controls.
                ClearSqlFile();
                ClearProcess();
                EablePages();
                //recover the cursor state
                Cursor.Current = Cursors.Default;
                Application.DoEvents();
            }
        }



        /// <summary>
        /// this method is for upgrading the es system database as the old db already exists on the machine
        /// </summary>
        private void UpgradeEsSysDbs()
        {
            IDBAccessor db = DBHelper.CreateDba(mTheConnStr);

            string strHist = "";
            string strNoAvailKeyAdd = ResourceControl.LoadResString(41105, @"EsBase.NoAvailKeyAdd");
            ShowMessage(ResourceControl.GetErrMsg(strNoAvailKeyAdd, @"Upgrading ESSystem..."));
            // strHist collects the executed script text, which is then copied to the SQL log.
            modPackDB_1.UpgESSystem_(mPackVer, db, mDBObj, txtUId.Text, txtPwd.Text, ref strHist, mSqlPath, mVersion);

            WriteSqlLog(strHist);
            ExecOldDbsScript(db, mDBObj, txtUId.Text, txtPwd.Text);
            // The upgrade work is committed only after both the system and the application
            // database scripts have run.
            db.CommitTrans();
        }


        /// <summary>
        /// Execs the open DBS script.
        /// </summary>
        /// <param name="adoConnection">The ado connection.</param>
        /// <param name="objDBs">The object DBS.</param>
        /// <param name="uid">The uid.</param>
        /// <param name="pwd">The PWD.</param>
        private void ExecOldDbsScript(IDBAccessor adoConnection, DatabaseManager objDBs, string uid, string pwd)
        {
            try
            {
                //find out the version of es system
                string strXmlFile = Application.StartupPath + @"\packUpg.xml";
                string filter = "";
                string XmlAppDB = "";

                // Without packUpg.xml or with an empty filter, the application databases are left
                // untouched and the reason is written to the SQL log.
                if (!modPackDB_1.ReadIni2Str(strXmlFile, ref filter, ref XmlAppDB))
                {
                    WriteSqlLog(@"/* Execute the created OldDBs scripts...
                                    The Application XML File <" + strXmlFile + @"> is not found; */");
                    return;
                }

                //when the app db is empty in packUpg.xml file

                if (string.IsNullOrEmpty(filter))
                {
                    WriteSqlLog(@"/* Execute the created AppDB scripts...
                                    The AppDBs configuration do not exist in the file packUpg.xml <" + strXmlFile +
                        @">;*/");
                    return;
                }
                string strXmlFile2;
                // The extra filter file depends on the server version. Versions above 8 use
                // packUpgEx.xml, and 8 and below use packUpgEx9.xml. Its entries are appended to
                // the filter with a comma.
                if (mVersion > 8)
                {
                    strXmlFile2 = Application.StartupPath + @"\packUpgEx.xml";
                }
                else
                {
                    strXmlFile2 = Application.StartupPath + @"\packUpgEx9.xml";
                }

                string filter2 = "";
                if (modPackDB_1.ReadIni2Str(strXmlFile2, ref filter2, ref XmlAppDB))
                {
                    {
                        if (!string.IsNullOrEmpty(filter2))
                        {
                            filter = filter + "," + filter2;
                        }
                    }
                }

                //get the appDBs that exists on the machine
                string upgxDBs = modPackDB_1.GetAppDBs_(adoConnection);
                // Each application database found on the server is upgraded in turn with the
                // combined filter.
                var aryDbs = (upgxDBs.Split(','));

                string strHist = "";
                for (int j = 0; j <= aryDbs.Length - 1; j++)
                {
                    ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(41105, @"EsBase.NoAvailKeyAdd"), aryDbs[j]));

                    modPackDB_1.UpgAppDB_(mPackVer, aryDbs[j], adoConnection, objDBs, uid, pwd, filter, ref strHist, mSqlPath);
                    WriteSqlLog(strHist);
                }
            }
            catch (Exception ex)
            {
                // Errors here are only logged, so a failed application database upgrade does not
                // stop the outer upgrade or its commit.
                WriteSqlLog(ex.Message);
            }
        }

        /// <summary>
        /// this method is for all es dbs
        /// </summary>
        /// <returns>true/false</returns>
        private bool CreateEssysDbs()
        {
            try
            {
                // Each name is added to the cleanup list before its create call. This way, a
                // partly created database is still dropped on Exit.
                Pubfunc.f_appItemToList("est", ref mDbsToDel, StringLookup.rOB5xc19N7(31296), false);

                // est is always created with version 8. ESADM and OMDQ use the detected server
                // version.
                if (!modInitDBFunc.CreateDB_1(mDBObj, @"est", mSavePath, "est.mdf", txtUId.Text, txtPwd.Text,
                    8))
                {
                    return false;
                }

                Pubfunc.f_appItemToList("ESADM", ref mDbsToDel, StringLookup.rOB5xc19N7(31368), false);
                if (!modInitDBFunc.CreateDB_1(mDBObj, @"ESADM", mSavePath, "ESADM_data.mdf", txtUId.Text, txtPwd.Text,
                    mVersion))
                {
                    return false;
                }

                Pubfunc.f_appItemToList("OMDQ", ref mDbsToDel, StringLookup.rOB5xc19N7(31430), false);
                if (!modInitDBFunc.CreateDB_1(mDBObj, @"OMDQ", mSavePath, "OMDQ_data.mdf", txtUId.Text, txtPwd.Text,
                    mVersion))
                {
                    return false;
                }

                CheckPublicTables(ResourceControl.LoadResString(39417, @"EsBase.EMSDisplayComException"), "PubTables", StringLookup.rOB5xc19N7(31502), 1);
                WriteRegisterKey(StringLookup.rOB5xc19N7(31518));
                // After a fresh create, only est is selected for the version record.
                // BakupPubTablesForUpgrade may append more.
                mSelectedDbToRelease = @"est";

                if (chkGenScriptFile.Checked)
                {
                    BakupPubTablesForUpgrade(mVersion);
                }
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Restores the public tables package for upgrade.
        /// </summary>
        /// <param name="version">The version.</param>
        private void BakupPubTablesForUpgrade(long version = 0)
        {
            string versionStr = "";
            long curVersion = 0;
            // A version of 0 means "not given", and the server is asked for it instead.
            if (version == 0)
            {
                mDBObj.GetVersion(ref versionStr, ref curVersion);
            }
            else
            {
                curVersion = version;
            }

            string strPath;
            // Servers above version 10 use one backup file and the others use a second one. If the
            // file is missing, the step is skipped and the checkbox is cleared.
            if (curVersion > 10)
            {
                strPath = Application.StartupPath + StringLookup.rOB5xc19N7(31550);
            }
            else
            {
                strPath = Application.StartupPath + StringLookup.rOB5xc19N7(31586);
            }

            if (!System.IO.File.Exists(strPath))
            {
                chkGenScriptFile.Checked = false;
                Application.DoEvents();
                return;
            }

            // The target database is created only if it is absent, and it is added to the cleanup
            // list first. If creation fails, the restore is skipped without error.
            if (!mDBObj.CheckDbExists(StringLookup.rOB5xc19N7(31612)))
            {
                Pubfunc.f_appItemToList(StringLookup.rOB5xc19N7(31632), ref mDbsToDel, StringLookup.rOB5xc19N7(31652), false);
                if (!modInitDBFunc.CreateDB_1(mDBObj, StringLookup.rOB5xc19N7(31658), mSavePath, StringLookup.rOB5xc19N7(31678), txtUId.Text, txtPwd.Text, mVersion))
                {
                    return;
                }
            }

            if (!mDBObj.RestoreDB(StringLookup.rOB5xc19N7(31700), strPath))
            {
                throw new Exception(mDBObj.ErrDescription);
            }

            CheckPublicTables(StringLookup.rOB5xc19N7(31720), StringLookup.rOB5xc19N7(31736), StringLookup.rOB5xc19N7(31752), 2);
            WriteRegisterKey(StringLookup.rOB5xc19N7(31772));
            Pubfunc.f_appItemToList(StringLookup.rOB5xc19N7(31792), ref mSelectedDbToRelease, StringLookup.rOB5xc19N7(31812), false);

            if (System.IO.File.Exists(StringLookup.rOB5xc19N7(31818)))
            {
                modInitDBFunc.ExecDbScripts_(mDBObj, StringLookup.rOB5xc19N7(31846), StringLookup.rOB5xc19N7(31866), txtUId.Text, txtPwd.Text, false);
            }
        }

        /// <summary>
        /// this method is for writing a new registration key into the specified database
        /// </summary>
        /// <param name="dbName">the database name</param>
        private void WriteRegisterKey(string dbName)
        {
            cESOakReg oakReg = new cESOakRegClass();
            // The registration component must initialise first. Otherwise the run fails with its
            // error text and number.
            if (!oakReg.s7())
            {
                throw new ESCustomedException(oakReg.errDescription + StringLookup.rOB5xc19N7(31894) + oakReg.errNumber.ToString() + StringLookup.rOB5xc19N7(31900), -1);
            }

            string regKey = "";
            CESTypeConnState connState = mTheConnStr;
            connState.db = dbName;
            IDBAccessor db = DBHelper.CreateDba(connState);

            //clear the old key
            cESParams setPars = new cESParams();
            cESParams wherePars = new cESParams();
            // The old key is cleared first, then the new one is written to the row selected by
            // value 1.
            wherePars.SetText(0, StringLookup.rOB5xc19N7(31906), StringLookup.rOB5xc19N7(31926));
            setPars.SetText(0, StringLookup.rOB5xc19N7(31958), regKey);
            db.UpdateTable(StringLookup.rOB5xc19N7(31978), setPars, wherePars, null);

            //build the new key from the day count and a random text
            string randomStr = Pubfunc.RandomString(10);
            // The whole days since 1900-01-01 are combined with 10 random characters before the
            // transform.
            TimeSpan span = DateTime.Now.Subtract(new DateTime(1900, 1, 1));
            regKey = string.Concat(span.Days, StringLookup.rOB5xc19N7(31996), randomStr);
            regKey = DBHelper.uXDiuKbAT(regKey, StringLookup.rOB5xc19N7(32002));

            setPars = new cESParams();
            wherePars = new cESParams();
            wherePars.SetInt(0, StringLookup.rOB5xc19N7(32026), 1);
            setPars.SetText(0, StringLookup.rOB5xc19N7(32034), regKey);
            db.UpdateTable(StringLookup.rOB5xc19N7(32064), setPars, wherePars, null);
            db.CommitTrans();
        }

        /// <summary>
        /// this method is for creation of the public tables and initial data
        /// </summary>
        /// <param name="strComment">the comment</param>
        /// <param name="strFile">the sql scripts path</param>
        /// <param name="subDir">the sub folder name if any</param>
        /// <param name="isNew">the flag for new public or changed public</param>
        private void CheckPublicTables(string strComment, string strFile, string subDir, int isNew)
        {
            CESTypeConnState TheESTConnState = mTheConnStr;
            TheESTConnState.db = @"est";
            IDBAccessor db = DBHelper.CreateDba(TheESTConnState);
            cESParams par = new cESParams();

            //delete the public talbes
            string strSql = @"DELETE FROM PUBLICTABLES";
            // The table is emptied first, so exactly one public-table record exists after each
            // call.
            db.ExecSql(ref strSql, par);

            //insert the public table record
            cESParams pars = new cESParams();
            pars.SetInt(0, @"filegroup", isNew);
            pars.SetText(1, StringLookup.rOB5xc19N7(32240), strComment);
            pars.SetText(2, StringLookup.rOB5xc19N7(32258), strFile);
            pars.SetText(3, StringLookup.rOB5xc19N7(32272), subDir);
            pars.SetText(4, @"owndb", mSavePath);
            db.InsertTable(@"PUBLICTABLES", pars);


            //update the file group of the public table record
            cESParams par2 = new cESParams();
            pars = new cESParams();
            pars.SetInt(0, @"filegroup", isNew);
            // isNew is 1 for the main public tables and 2 for the restored upgrade set.
            db.UpdateTable(@"PUBLICTABLES", pars, par2, subDir);

            //export all the public table data to the current fetch database
            AddDBInfo(subDir, isNew, db);
            db.CommitTrans();
        }

        /// <summary>
        /// this method is for according to the public talbes that defined in the est dbs to required the talbe info of the appDBs
        /// </summary>
        /// <param name="strFName">the sql script path</param>
        /// <param name="isNew">the flag for new public talbe or old talbe</param>
        /// <param name="adoConnection">the adoconnection</param>
        private bool AddDBInfo(string strFName, int isNew, IDBAccessor adoConnection)
        {
            IESRecordset rs = null;
            try
            {
                cESParams pars = new cESParams();
                string strSql = StringLookup.rOB5xc19N7(32368);
                pars.SetText(0, StringLookup.rOB5xc19N7(32450), StringLookup.rOB5xc19N7(32462) + strFName);
                adoConnection.ExecSql(ref strSql, pars);

                cESParams par2 = new cESParams();
                par2.SetInt(0, @"FILEGROUP", isNew);
                par2.SetInt(1, StringLookup.rOB5xc19N7(32484), 1);
                par2.SetText(2, StringLookup.rOB5xc19N7(32498), StringLookup.rOB5xc19N7(32510) + strFName);
                par2.SetInt(3, @"OBJTYPE", 0);
                par2.SetText(4, @"OWNDB", "");
                adoConnection.InsertTable(@"FILECLASS_CUSTOMEDB", par2);


                //select all the fields of the table
                pars = new cESParams();
                rs = adoConnection.SelectTable(@"FIELDNAMES", @"FIELDNAMES", pars, "", strFName, null);
                // For each table listed in FIELDNAMES, one FILECLASS_CUSTOMEDB row is inserted and
                // then updated using the table's objtype.
                while (!rs.eof)
                {
                    par2 = new cESParams();
                    par2.SetInt(0, @"filegroup", isNew);
                    par2.SetInt(1, StringLookup.rOB5xc19N7(32656), 0);
                    par2.SetText(2, StringLookup.rOB5xc19N7(32670), rs.get_fieldsText(StringLookup.rOB5xc19N7(32682), "") + StringLookup.rOB5xc19N7(32704) + strFName);
                    par2.SetInt(3, @"objtype", rs.get_fieldsInt(@"objtype", 0));
                    par2.SetText(4, @"owndb", rs.get_fieldsText(@"ownerdb", ""));
                    adoConnection.InsertTable(@"FILECLASS_CUSTOMEDB", par2);

                    pars = new cESParams();
                    pars.SetInt(0, @"fix", rs.get_fieldsInt(@"objtype", 0));

                    par2 = new cESParams();
                    par2.SetText(0, @"FILENAME", rs.get_fieldsText(@"tablename", "") + StringLookup.rOB5xc19N7(32862) + strFName);
                    adoConnection.UpdateTable(@"FILECLASS_CUSTOMEDB", par2, pars, strFName);
                    rs.MoveNext();
                }
                // Returns the commit result. CheckPublicTables commits again afterwards.
                return adoConnection.CommitTrans();
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                using (rs) { if (rs != null) rs.Close(); }
            }
        }

        /// <summary>
        /// this method is for backup the data to the specified esdbs
        /// </summary>
        /// <param name="extractDir"></param>

        private void BackUpAllDbsToTarget(string extractDir)
        {
            if (string.IsNullOrEmpty(mSelectedDbToRelease))
            {
                mSelectedDbToRelease = GetInstalledDbs();
            }
            // With no recorded databases, only ESUpg is backed up. Each backup is written as
            // "<folder>\<db>.bak".
            if (!string.IsNullOrEmpty(mSelectedDbToRelease))
            {
                string[] aryDbs = mSelectedDbToRelease.Split(',');
                for (int j = 0; j < aryDbs.Length; j++)
                {
                    ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39412, @"EsBase.InstanceNameTooShort"), aryDbs[j]));
                    if (!mDBObj.BackupDB(aryDbs[j], extractDir + "\\" + aryDbs[j] + ".bak"))
                    {
                        throw new Exception(mDBObj.ErrDescription);
                    }

                    WriteSqlLog(@"/*--------" + @"BackUp " + aryDbs[j] + @" to " + extractDir + "\\" + aryDbs[j] + @".bak" + @"-----------*/");
                }
            }

            ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39412, @"EsBase.InstanceNameTooShort"), "ESUpg.bak"));
            mDBObj.BackupDB("ESUpg", extractDir + "\\ESUPg.bak");

            WriteSqlLog(@"/*--------" + @"BackUp ESUpg to " + extractDir + "\\ESUPg.bak" + @"------*/");
        }

        /// <summary>
        /// this method is for deleting the previous esdbs
        /// </summary>
        private void DelOlddbs()
        {
            if (string.IsNullOrEmpty(mSelectedDbToRelease))
            {
                mSelectedDbToRelease = GetInstalledDbs();
            }

            if (!string.IsNullOrEmpty(mSelectedDbToRelease))
            {
                string[] aryDbs = mSelectedDbToRelease.Split(',');
                for (int j = 0; j < aryDbs.Length; j++)
                {
                    ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39413, @"EsBase.B_N_URR_SPC_ONLY"), aryDbs[j]));
                    // The drop result is not checked here, so the loop continues with the
                    // remaining databases even if one drop fails.
                    mDBObj.DropDB(aryDbs[j]);
                }
            }

            ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39413, @"EsBase.B_N_URR_SPC_ONLY"), StringLookup.rOB5xc19N7(32950)));
            mDBObj.DropDB(StringLookup.rOB5xc19N7(32970));

            ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39413, @"EsBase.B_N_URR_SPC_ONLY"), StringLookup.rOB5xc19N7(33022)));
            mDBObj.DropDB(StringLookup.rOB5xc19N7(33040));

            ShowMessage(ResourceControl.GetErrMsg(ResourceControl.LoadResString(39413, @"EsBase.B_N_URR_SPC_ONLY"), StringLookup.rOB5xc19N7(33090)));
            mDBObj.DropDB(StringLookup.rOB5xc19N7(33104));
        }

        private string GetInstalledDbs()
        {
            try
            {
                string aryDbs = "";
                CESTypeConnState TheESTConnState = mTheConnStr;
                TheESTConnState.db = @"est";
                IDBAccessor db = DBHelper.CreateDba(TheESTConnState);
                // Lists each non-empty owner database from sysschema in est once, joined into a
                // comma-separated string.
                string strSql = @"select ownerdb from sysschema where (ownerdb <>'')  group by  ownerdb";
                cESParams par = new cESParams();
                IESRecordset rs = db.ExecQuery(strSql, par);
                while (!rs.eof)
                {
                    Pubfunc.f_appItemToList(rs.get_fieldsText(@"ownerdb", null), ref aryDbs, StringLookup.rOB5xc19N7(33480), false);
                    rs.MoveNext();
                }
                using (rs) { if (rs != null) rs.Close(); }
                db.CloseConn();
                return aryDbs;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        private bool GetESDBChoice(ref bool bUpg, ref bool bReplaceAllDbs, ref string backUppath, bool bIsLocal = false)
        {
            string sPath;
            if (bIsLocal)
            {
                // For a local server the choice dialog proposes the "IC" subfolder of the save
                // path.
                sPath = mSavePath + @"\IC";
            }
            else
            {
                sPath = mSavePath;
            }
            frmSys_DBChoice frmSys_DBChoice = new frmSys_DBChoice();
            if (frmSys_DBChoice.ShowAndReturn(sPath, ref bUpg, ref bReplaceAllDbs, ref backUppath) != DialogResult.OK)
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// this method is for selecting the target for database type, the server name, and local machine
        /// </summary>
        /// <param name="serverName"> specified server name </param>
        /// <param name="serviceName"> the service name </param>
        private void GetBaseInfo(ref string serverName, ref string serviceName)
        {
            serverName = cmbDBInstance.Text;

            // A selected entry maps to mDbs by index. The default Express instance maps to its
            // fixed service name, and other instances get a prefix.
            int n = cmbDBInstance.SelectedIndex;
            if (n >= 0)
            {
                if (mDbs[n] == @".\SQLExpress")
                {
                    serviceName = @"MSSQL$SQLEXPRESS";
                }
                else
                {
                    serviceName = StringLookup.rOB5xc19N7(33524) + mDbs[n];
                }

            }
            else
            {
                // Typed text without a backslash uses the default service name. Otherwise the part
                // after the backslash becomes the instance in the service name.
                n = cmbDBInstance.Text.IndexOf(@"\");
                if (n == -1)
                {
                    serviceName = StringLookup.rOB5xc19N7(33546);
                }
                else
                {
                    serviceName = StringLookup.rOB5xc19N7(33572) + cmbDBInstance.Text.Substring(n + 1);
                }
            }
        }


        /// <summary>
        /// this method is for constructing the necessary client conn str
        /// </summary>
        /// <param name="dbSvr"> db server </param>
        /// <param name="port"> port </param>
        /// <param name="uid"> userid </param>
        /// <param name="pwd"> password </param>
        private void InitAllPara(string dbSvr, int port, string uid, string pwd)
        {

            // Only dbServer, dbPort, uid and pwd come from the form; the other fields are fixed.
            // The password is marked as plain text.
            mTheConnStr.server = "(local)";
            mTheConnStr.port = 0;
            mTheConnStr.isLocal = 1;
            mTheConnStr.dtcHost = "";

            mTheConnStr.dbmsType = 0;
            mTheConnStr.dbServer = dbSvr;
            mTheConnStr.dbPort = port;

            mTheConnStr.uid = uid;
            mTheConnStr.pwd = pwd;
            mTheConnStr.pwdPlain = 1;
            mTheConnStr.db = "test";
            mTheConnStr.assigned = 1;

            mDBObj = new DatabaseManager();
            mDBObj.Connect(mTheConnStr, "", "");
        }

        private bool IsLocalHost(string server)
        {
            return ComputerHelper.IsLocalHost(server);
        }


        /// <summary>
        /// this method is for initiate the process progress
        /// </summary>
        private void InitProcess()
        {
            progData.Value = 0;
            progData.Step = 10;
        }


        /// <summary>
        /// process step gradually.
        /// </summary>
        private void StepProcess()
        {
            // At the end of the bar, the value wraps back to one step. For example, with Maximum
            // 100 and Step 10, the value goes from 100 to 10.
            if (progData.Value + progData.Step > progData.Maximum)
            {
                progData.Value = progData.Step;
            }
            else
            {
                progData.Value = progData.Value + progData.Step;
            }
        }


        /// <summary>
        /// clear the process principle text
        /// </summary>
        private void ClearProcess()
        {
            lblMsg.Text = "";
            progData.Value = 0;
            Application.DoEvents();
        }


        public void ShowMessage(string txt)
        {
            lblMsg.Text = txt;
            StepProcess();
            Application.DoEvents();
        }

        /// <summary>
        /// this method is for enabled control refreshing
        /// </summary>
        private void EablePages()
        {
            btnStart.Enabled = true;
            btnExit.Enabled = true;
            // Reapplies the local or remote control state that SetServer set before
            // DisableControls ran.
            if (mIsLocal)
            {
                btnSearch.Enabled = true;
                txtSavePath.Enabled = false;
                chkGenScriptFile.Enabled = true;
            }
            else
            {
                btnSearch.Enabled = false;
                txtSavePath.Enabled = true;
                chkGenScriptFile.Enabled = false;
            }
            gpbAuthInfo.Enabled = true;
        }

        /// <summary>
        /// this method is for disable control refreshing
        /// </summary>
        private void DisableControls()
        {
            btnStart.Enabled = false;
            btnExit.Enabled = false;
            btnSearch.Enabled = false;
            chkGenScriptFile.Enabled = false;
            gpbAuthInfo.Enabled = false;
        }
    }
}
