/*
 * Backs up the control database and each application database to dump files. When an application's
 * home record turns on NFS file storage, it also downloads that application's NFS folders and
 * writes an XML index of them. Connect must run first, because it connects the base set and the
 * application, log and setting repositories that the other methods use. BackupApps builds each
 * file name from the server time, a registry version value and a server tag from GetSqlServerInfo,
 * then calls BackupDB and, if needed, CopyNFSFile, which runs DownloadNFSFiles before
 * CreateNFSInfo. The download indexes it collects in a comma list can be polled through
 * GetDownloadState, and cESBKPlan and cESBKPlans hold backup plan items.
 */
using System;
using System.Linq;
using System.Xml;
using CLDBCommon;

using System.IO;
using ClESNfs;

/// <summary>
/// The main table ES_HomeInfo has no fixed database: it is reconnected to one application database
/// at a time. The one-to-many sub table ES_Application, read from ESSystem, lists application ids
/// with their database names.
/// </summary>
public class ESBackUpRepo:BOSet
    {
    /// <summary>
    /// Assigned only in Connect, so any call that needs it before Connect meets a null reference.
    /// </summary>
    private ESApplicationRepo appRepo;
    /// <summary>
    /// Optional progress callback; BackupApps checks for null before each call.
    /// </summary>
    private SendDBName sendDBName;

    /// <summary>
    /// The log repository gets one entry per successful BackupDB, and the setting repository
    /// supplies the dump tool path.
    /// </summary>
    private ESSysLogRepo sysLogRepo = new ESSysLogRepo();
    private ESSysSettingRepo sysSettingRepo = new ESSysSettingRepo();


    public ESBackUpRepo()
        {
        this.Init_();
        }

    protected override void Init_()
        {
        // Only the row with Id 1 of this table is ever filtered for.
        base.SetMainTable("ES_HomeInfo", "", "", "", "", "");
        base.AddFldInMain("Id", ESDataTypes.cdtInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        // UseNfs and SaveFileInNfs must both be nonzero for a database to count as storing files
        // on NFS.
        base.AddFldInMain("UseNfs", ESDataTypes.cdtInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        base.AddFldInMain("SaveFileInNfs", ESDataTypes.cdtInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        // Save action none: this class only reads the application list from ESSystem.
        base.AddSubTable("ES_Application", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "ESSystem", "");
        base.AddFldInSub("ES_Application", "AppId", ESDataTypes.cdtInteger, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // Db holds the application database name, up to 0x100 (256) characters.
        base.AddFldInSub("ES_Application", "Db", ESDataTypes.cdtText, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0x100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        }

    public SendDBName m_oSendName
        {
        get { return sendDBName; }
        set { sendDBName = value; }
        }

    /// <summary>
    /// otherDB and localDbKey are not used: the base set always connects to ESSystem, then the
    /// three repositories connect with the same state.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
        base.Connect(st, "ESSystem", "");
        appRepo = new ESApplicationRepo();
        appRepo.Connect(st, "", "");
        sysLogRepo.Connect(st, "", "");
        sysSettingRepo.Connect(st, "", "");
        }

    /// <summary>
    /// Rejects id 0, maps the id to a database name through appRepo and hands off to the string
    /// overload; an exception from the lookup is reported through SetErr with false.
    /// </summary>
    public bool FindNFSServer(int appId)
        {
        string db;
        try
            {
            if (appId == 0)
                {
                SetErr("parameter is null", CESEnum_ErrType.Customed, "ESBackup.FindNFSServer");
                return false;
                }
            db = this.appRepo.GetDBNameByAppId(appId);

            return FindNFSServer(db);
            
                     
            }
        catch (Exception ex)
            {
            base.SetErr("Error in ESBackUp.FindNFSServer:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
            }
        }
    /// <summary>
    /// Reconnects the shared MainTable to db, so it stays pointed there afterwards. True only if
    /// the Id 1 row exists and both flags are nonzero; an empty name, a missing row, a failed query
    /// or a zero flag give false. Example: UseNfs 1 and SaveFileInNfs 0 give false.
    /// </summary>
    public bool FindNFSServer(string db)
        {
        try
            {
            if (string.IsNullOrEmpty(db))
                {
                return false;
                }
            MainTable.Connect(this.st, db,"","");
            MainTable.SetFilter("Id", 1, "=", null, false);
           bool ret= MainTable.GetOne("UseNfs,SaveFileInNfs",false);
            // A failed read is raised here and caught below, so it ends as SetErr plus false.
            if (ret == false)
                { ThrowError(MainTable .ErrInfo );}
            if (MainTable.RecordNum == 0)
                {
                return false;
                }
            if (MainTable.GetFldValue<int>("UseNfs", 0, false) == 0)
                {
                return false;
                }
            if (MainTable.GetFldValue<int>("SaveFileInNfs", 0, false) == 0)
                {
                return false;
                }
            
            return true;
            }
        catch (Exception ex)
            {
            base.SetErr("Error in ESBackUp.FindNFSServer:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
            }
        }
    /// <summary>
    /// Walks every application database listed in ESSystem and returns true at the first whose row
    /// 0 has both flags nonzero; an empty list gives false.
    /// </summary>
    public bool FindNFSServer()
        {
        try
            {
            bool result = false;
            BOTable subTable= SubTable("ES_Application");
            bool brst = subTable.GetList(false, "", "", false, 0, false);

            if(brst==false)
            {
                 ThrowError(subTable.ErrInfo);
            }

            for (int i = 0; i < subTable.RecordNum; i++)
            {
                // MainTable is reconnected per row and stays on the last database checked.
                MainTable.Connect(this.st, subTable.GetFldValue<string>("Db", i, false), "", "");
               brst= MainTable.GetOne("UseNfs,SaveFileInNfs", false);
                if(brst==false )
                { ThrowError(MainTable.ErrInfo); }
                result = (MainTable.GetFldValue<int>("UseNfs", 0, false) != 0) && (MainTable.GetFldValue<int>("SaveFileInNfs", 0, false) != 0);
                if (result)
                {
                    return true;
                }
            }
            return result;
            }
        catch (Exception ex)
            {
            base.SetErr("Error in ESBackUpRepo.FindNFSServer:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
            }
        }
    /// <summary>
    /// backupType 0 backs up the one application whose id is ids; 1 backs up ESSystem and then each
    /// id in the comma list; any other value does nothing and returns true. A non-empty filePath
    /// turns on NFS copying, and indexList gathers download indexes.
    /// </summary>
    public bool BackupApps(int backupType, string ids, string dbPath, ref string indexList, string filePath = "")
        {
        string db = "";
        string dbname = "";
        string[] appIds;
        DateTime sysNowTime = DateTime.MinValue;
        DateTime sysNowDateTime = DateTime.MinValue;
        // The database server time is read once, so all names from one call share one timestamp.
        DBHelper.GetSysDate(this.m_oDba, ref sysNowTime, ref sysNowDateTime);
        string version = "";
        version = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Cynoren\ES2016", "version");
        string dbToolPath = this.sysSettingRepo.GetDBManageTool();
        if (backupType == 0)
            {
            appIds = ids.Split(',');
            int appId;
            // A list such as "5,7" is refused with error 6606. No try block surrounds this method,
            // so a non-numeric id or anything raised below reaches the caller.
            if (appIds.Length > 1)
                {
                base.SetErr(6606, new string[] { "ids is not single" });
                return false;
                }
            appId = int.Parse(ids);
            db = this.appRepo.GetDBNameByAppId(appId);
            if (string.IsNullOrEmpty(db))
                {
                ThrowError(this.appRepo.ErrInfo);
                }
            // Name form is yyyyMMddHHmmss_db_version; for database AppDb and version 3 it ends in
            // _AppDb_3.
            dbname = this.CreateBackupName(db, sysNowDateTime) +"_"+version;
            if (!this.BackupDB(db, dbname, dbPath, dbToolPath))
                {
                return false;
                }
            // Fails only when filePath is set, the application has NFS on and the copy fails; an
            // empty filePath or NFS off skips the copy.
            if (!((string.IsNullOrEmpty(filePath) || !this.FindNFSServer(appId)) || this.CopyNFSFile(db, dbname, filePath, ref indexList)))
                {
                return false;
                }
            
            
            }
        else if (backupType == 1)
            {
            // The callback gets index 1 for ESSystem and i + 2 for application i, so the first
            // application is 2.
            if (m_oSendName != null)
                {
                //总控先备份
                m_oSendName(1, "ESSystem");
                }
            appIds = ids.Split(',');
            dbname = this.CreateBackupName("ESSystem", sysNowDateTime) +"_"+version;
            if (!this.BackupDB("ESSystem", dbname, dbPath, dbToolPath))
                {
                return false;
                }
            string temp = "";
            // Each id must parse as an int; the loop stops at the first failed backup or copy, and
            // dumps made before it stay on disk.
            for (int i = 0; i < appIds.Length; i++)
                {
                temp = this.appRepo.GetDBNameByAppId(int.Parse(appIds[i]));
                dbname = this.CreateBackupName(temp, sysNowDateTime)+"_"+version;
                if (m_oSendName!=null)
                    {
                    //总控后续ES应用开始
                    m_oSendName(i + 2, temp);
                    }
                if (!this.BackupDB(temp, dbname, dbPath, dbToolPath))
                    {
                    return false;
                    }
                if (!(string.IsNullOrEmpty(filePath) || !this.FindNFSServer(int.Parse(appIds[i]))))
                    {
                    if (!this.CopyNFSFile(temp, dbname, filePath, ref indexList))
                        {
                        return false;
                        }
                    }
                
                }
            }
        return true;
        }
    /// <summary>
    /// The timestamp comes first in 24-hour form, so names sort by time.
    /// </summary>
    private string CreateBackupName(string db, DateTime sysNowTime)
        {
        return (sysNowTime.ToString("yyyyMMddHHmmss") + "_" + db);
        }

    private bool BackupDB(string db, string dbname, string path, string dbToolPath)
        {
        try
            {
            IDBM20 dbm = IDBMFactory.CreateIDBM(this.st.dbmsType, this.st);
            // The file is ESDBBak_ plus dbname and the server tag, ending .bak for SbMsSql and
            // .dmp for every other type; the log entry is added only after the dump succeeds.
            if (!dbm.BackupDB(db, path, "ESDBBak_" + dbname+"_"+this.GetSqlServerInfo() + ((this.st.dbmsType == CLDBCommon.DBMSTypes.SbMsSql) ? ".bak" : ".dmp"), this.st, dbToolPath, true))
                {
                this.ThrowError(dbm.ErrInfo);
                }
            ESLogItem item = new ESLogItem(ResourceExternal.Name(6615), ResourceExternal.ErrMsg(6616, new string[] { db }), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            this.sysLogRepo.Add(item);
            return true;
            }
        catch (Exception ex)
            {
            this.SetErr("Error in ESBackUpRepo.BackupDB:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
            }
        }

    private bool CopyNFSFile(string db, string dbname, string path, ref string indexList)
        {
        // The target folder is nfs_<dbname>_<server tag> under path. The shared NFS command object
        // is set up first, and a non-empty ErrDesc means setup failed.
        string folderPath = Pubfunc.FileSpec(path, "nfs_" + dbname + "_"+this.GetSqlServerInfo());
        NFSCmd.GetNFSCmd(this.m_oConnState);
        if (!string.IsNullOrEmpty(NFSCmd.g_oNFSCmd.ErrDesc))
            {
            base.SetErr(NFSCmd.g_oNFSCmd.ErrDesc, NFSCmd.g_oNFSCmd.ErrNumber, CESEnum_ErrType.Customed);
            return false;
            }
        if (!this.DownloadNFSFiles(db, folderPath, ref indexList))
            {
            return false;
            }
        if (!this.CreateNFSInfo(db, folderPath))
            {
            return false;
            }
        return true;
        }

    /// <summary>
    /// Builds root/server/folder XML from the folders with UseFor 1, one server element per
    /// distinct ServerName holding its ip and a folder element per path. No folders means no file
    /// and true; folders but none with UseFor 1 save an empty root.
    /// </summary>
    private bool CreateNFSInfo(string db, string sFolder)
        {
        CESType_FolderFilter filter = new CESType_FolderFilter();
        CESTypeConnState st = this.m_oConnState;
        st.db = db;
        NFSFolderRepo logic = new NFSFolderRepo();
        logic.Connect(st, "", "");
        cNFSFolders folders = logic.GetAll(filter);
        if (logic.ErrNumber != 0)
            {
            this.SetErr(logic.ErrInfo);
            return false;
            }
        if (folders.Count <= 0)
            {
            return true;
            }
        XmlDocument doc = new XmlDocument();
        XmlElement ele = doc.CreateElement("root");
        doc.AppendChild(ele);
        for (int i = 0; i < folders.Count; i++)
            {
            cNFSFolder folder = folders[i];
            if (folder.UseFor == 1)
                {
                XmlElement ele1 = null;
                foreach (XmlElement server in ele.ChildNodes)
                    {
                    // A null ServerName is compared as empty, so it joins a server element whose
                    // name is empty.
                    if (server.GetAttribute("name") == (folder.ServerName ?? ""))
                        {
                        ele1 = server;
                        break;
                        }
                    }
                if (ele1 == null)
                    {
                    ele1 = doc.CreateElement("server");
                    ele1.SetAttribute("name", folder.ServerName);
                    ele1.SetAttribute("ip", folder.Ip);
                    ele.AppendChild(ele1);
                    }
                XmlElement ele2 = doc.CreateElement("folder");
                ele2.SetAttribute("name", folder.FolderName);
                ele2.SetAttribute("phyPath", folder.Path);
                ele1.AppendChild(ele2);
                }
            }
        // An empty folder falls back to C:\, and the folder is created if missing.
        if (string.IsNullOrEmpty(sFolder))
            {
            sFolder = @"C:\";
            }
        string path = Path.Combine(sFolder, "NFSInfo.xml");
        if (!Directory.Exists(sFolder))
            {
            Directory.CreateDirectory(sFolder);
            }
        // Any NFSInfo.xml already in the folder is overwritten.
        doc.Save(path);
        return true;
        }


    /// <summary>
    /// Downloads each UseFor 1 folder into folderPath\ServerName and adds each download index to
    /// indexList. A folder list error goes through ThrowError with no catch in this method or in
    /// BackupApps.
    /// </summary>
    private bool DownloadNFSFiles(string db, string folderPath, ref string indexList)
        {
        NFSFolderRepo logic = new NFSFolderRepo();
        CESTypeConnState st = this.m_oConnState;
        st.db = db;
        logic.Connect(st, "", "");
        CESType_FolderFilter filter = new CESType_FolderFilter();
        cNFSFolders folders = logic.GetAll(filter);
        if (logic.ErrNumber != 0)
            {
            base.ThrowError(logic.ErrInfo);
            }

        for (int i = 0; i < folders.Count; i++)
            {
            cNFSFolder folder = folders[i];
            //主控机不需要下载磁盘与文件地,主控机不需要下载文件地
            if (folder.UseFor == 1)
                {
                // DownloadFolder fills index; it is the value later passed to GetDownloadState.
                int index = 0;
                if (!NFSCmd.g_oNFSCmd.DownloadFolder(folder.Ip, folder.Port, folder.WinUser, folder.WinUserPwd, folder.Path, Path.Combine(folderPath, folder.ServerName), true, 0, ref index))
                    {
                    SetErr(NFSCmd.g_oNFSCmd.ErrDesc, NFSCmd.g_oNFSCmd.ErrNumber, CESEnum_ErrType.Customed);
                    return false;
                    }
                Pubfunc.f_appItemToList(index.ToString(), ref indexList, ",", false);
                }
            }
        return true;
        }
    /// <summary>
    /// index is one of the values gathered in indexList; the state is returned even when an error
    /// was set.
    /// </summary>
    public ClCLSS GetDownloadState(int index)
        {
        ClCLSS state;
        NFSCmd.GetNFSCmd(this.m_oConnState);
        state = NFSCmd.g_oNFSCmd.GetLoadState(index);
        if (!string.IsNullOrEmpty(NFSCmd.g_oNFSCmd.ErrDesc))
            {
            base.SetErr(NFSCmd.g_oNFSCmd.ErrDesc, NFSCmd.g_oNFSCmd.ErrNumber, CESEnum_ErrType.Customed);
            }
        return state;
        }

    /// <summary>
    /// Builds the server tag used in file names: the SbMsSql11 branch gives DM plus the last
    /// space-separated token, SbMySql gives KB plus the second token, and any other type gives sql
    /// plus the fourth token. Each adds _86 if the text contains x86, else _64.
    /// </summary>
    public string GetSqlServerInfo()
        {

        string sql;


        if (m_oConnState.dbmsType ==DBMSTypes.SbMsSql11)
            {
            //达蒙数据库 
            sql = "select SVR_VERSION from v$instance";
            cESParams prams1 = new cESParams();
            IESRecordset rds1 = this.dba.ExecQuery(sql, prams1);
            // The last token has trailing newlines trimmed before DM is prefixed.
            string a1 = rds1.get_fieldsText(0).Split(' ')[rds1.get_fieldsText(0).Split(' ').Length - 1].Trim('\n');
            string sqlverson1 = "DM" + a1;
            using (rds1)
                {
                //SVR_VERSION
                if (rds1.get_fieldsText(0).ToLower().IndexOf("x86") > -1)
                    {
                    sqlverson1 = sqlverson1 + "_86";
                    }
                else
                    {
                    sqlverson1 = sqlverson1 + "_64";
                    }
                }

            return sqlverson1;
            }
        if (m_oConnState.dbmsType == DBMSTypes.SbMySql)
        {
            //金盘数据库 
            sql = "SELECT version()";
            cESParams prams2 = new cESParams();
            IESRecordset rds2 = this.dba.ExecQuery(sql, prams2);
            string a2 = rds2.get_fieldsText(0);
            using (rds2)
            {
                if (a2.ToLower().IndexOf("x86") > -1)
                {
                    a2 = "KB" + a2.Split(' ')[1] + "_86";
                }
                else
                {
                    a2 = "KB" + a2.Split(' ')[1] + "_64";
                }
            }
            return a2;
        }


        sql = "select @@version as version";
        cESParams prams = new cESParams();
        IESRecordset rds = this.dba.ExecQuery(sql, prams);
        // The version text needs at least four space-separated tokens; for "A B C 15.0 ..." this
        // gives sql15.0.
        string sqlverson = "sql" + rds.get_fieldsText(0).Split(' ')[3];
        string b = rds.get_fieldsText(0).Substring(0, rds.get_fieldsText(0).IndexOf("Copyright") - 1);
        if (b.ToLower().IndexOf("x86") > -1)
            {
            b = "86";
            }
        else
            {
            b = "64";
            }
        rds = dba.ExecQuery("select CAST(serverproperty('productversion') AS NVARCHAR) As productversion,CAST(serverproperty('productlevel') AS NVARCHAR) As productlevel,CAST(serverproperty('edition') AS NVARCHAR) as edition", prams);
        // Appends column 1, productlevel; for example sql15.0, 64 bit and RTM give sql15.0_64_RTM.
        sqlverson = sqlverson + "_" + b + "_" + rds.get_fieldsText(1);
        using (rds)
            {
            }
        return sqlverson;
        }

    /// <summary>
    /// The index is 1 for ESSystem and 2 or more for applications, in backup order.
    /// </summary>
    public delegate void SendDBName(int index, string db);

    }

/// <summary>
/// One backup plan: task name, target paths, schedule, application ids and database names, last run
/// time, and whether it is enabled, copies NFS files or deletes old backups.
/// </summary>
public class cESBKPlan:BOItem
    {
    public cESBKPlan()
        {
        }
    public string TaskName = "";
    public string Path = "";
    public ESSchedule Schedule = new ESSchedule();
    public string FilePath = "";
    public string AppIds = "";
    public string DbNames = "";
    public DateTime LastTime = new DateTime(1900,1,1);
    public bool Enable=true;

    /// <summary>
    /// Copies TaskId into origTaskId and marks the item as existing in the database after a load.
    /// </summary>
    internal override void RefreshByDB_()
    {
       origTaskId=TaskId;
       ExistsInDB=true;
    }
    public int TaskId;
    internal int origTaskId;
	public bool BkNFSFile;
    public bool DelOld;
    public int DelNum;
    public int DelUnit;
    }

/// <summary>
/// Typed list of backup plans; it adds nothing to BOList.
/// </summary>
public class cESBKPlans:BOList<cESBKPlan>
    {
    public cESBKPlans()
        {
        }
    }
