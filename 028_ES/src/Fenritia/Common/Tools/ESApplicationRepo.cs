/*
 * Keeps the catalog of application databases in the ESSystem database and creates, attaches, backs
 * up, restores and deletes those databases. Init_ declares the ES_Application main table and the
 * sub-tables that the methods later filter, read and write. Connect must run before any other
 * call, because it binds the base set, the database manager, the three helper repos and the icon
 * folder. Read methods turn main-table rows into cESApplication objects through ToApplication. The
 * lifecycle methods chain row changes, database operations, per-database fix-ups (SetAppId,
 * InitImUserOfApp, RestoreDataState) and a system log entry. Most methods report failure through
 * SetErr and a false, null or empty result.
 */
using System;

using System.Diagnostics;

namespace Fenritia.Common.Tools
{
    /// <summary>
    /// One instance keeps the values and filters left on its tables between calls, so most public
    /// methods start with ClearValuesAndFilter before setting their own filter or values.
    /// </summary>
    public class ESApplicationRepo : BOSet
    {

        /// <summary>
        /// Key that CreateSafePwd passes to DBHelper.Encrypt3 when it builds the protection
        /// password written to ES_GlobalSafe.
        /// </summary>
        internal const string SafePwdKey = "<ENCRYPTION_KEY>";
        /// <summary>
        /// Created in Connect from the DBMS type of the connection state. It stays null until then,
        /// so CreateDB, BackupDB, RestoreDB and DropDB calls need Connect first.
        /// </summary>
        private IDBM20 dbManager;
        /// <summary>
        /// Used by CheckDataSources to load and validate an application's data sources after a
        /// restore. It is connected to the same state in Connect.
        /// </summary>
        ESDataSourceRepo dataSourceRepo = new ESDataSourceRepo();
        /// <summary>
        /// Receives the log entries written after create, delete, attach, rename, backup and
        /// restore.
        /// </summary>
        ESSysLogRepo sysLogRepo = new ESSysLogRepo();
        /// <summary>
        /// Supplies GetDBManageTool, whose result is passed to every backup and restore call on the
        /// database manager.
        /// </summary>
        ESSysSettingRepo sysSettingRepo = new ESSysSettingRepo();
        /// <summary>
        /// The schema has to be declared here, before Connect, because every later call addresses
        /// tables and fields by the names registered in Init_.
        /// </summary>
        public ESApplicationRepo()
        {
            Init_();
        }

        /// <summary>
        /// Registers the ES_Application main table and the sub-tables this repo works on, with
        /// field types and string lengths. The field names here are the ones that SetFilter,
        /// SetFldValue and GetFldValue use in the rest of the class.
        /// </summary>
        protected override void Init_()
        {
            SetMainTable("ES_Application", "", "", "", "", "");
            AddFldInMain("AppId", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true);
            AddFldInMain("AppName", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            AddFldInMain("Alias", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256);
            AddFldInMain("Db", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256);
            AddFldInMain("DbPath", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256);
            AddFldInMain("CreTime", CLDBCommon.ESDataTypes.edtDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("MultiPwd", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("MaxUn", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("Icon", CLDBCommon.ESDataTypes.edtPic, "");
            AddFldInMain("IsPhone", CLDBCommon.ESDataTypes.edtNumber, "");
            AddFldInMain("NotAllowDel", CLDBCommon.ESDataTypes.edtNumber, "");
            // Alias and AppName are alternate keys. CheckUnique relies on these when it checks a
            // new or renamed application against the existing rows.
            MainTable.AddAk("Alias");
            MainTable.AddAk("AppName");
            // Several sub-tables registered below live in each application's own database rather
            // than in ESSystem. ES_HomeInfo, ES_User, ES_Tmp, ES_RepCase and ES_WorkItem are
            // reconnected with Connect(st, db) before each use.
            AddSubTable("ES_AutoTask");
            AddFldInSub("ES_AutoTask", "TaskId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_AutoTask", "TaskName", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_AutoTask", "TaskDesc", CLDBCommon.ESDataTypes.edtString, "", "", 500);
            AddFldInSub("ES_AutoTask", "TaskType", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "CTime", CLDBCommon.ESDataTypes.edtDateTime);
            AddFldInSub("ES_AutoTask", "SchType", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "Cycle", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "CycleNum", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "Wk", CLDBCommon.ESDataTypes.edtString, "", "", 7);
            AddFldInSub("ES_AutoTask", "Md", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "Tod", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "StartTime", CLDBCommon.ESDataTypes.edtDateTime);
            AddFldInSub("ES_AutoTask", "InterValUnit", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "HInterval", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AutoTask", "SchDesc", CLDBCommon.ESDataTypes.edtString, "", "", 500);
            AddSubTable("ES_TaskSche");
            AddFldInSub("ES_TaskSche", "TaskId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_TaskSche", "SchNo", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_TaskSche", "PTime", CLDBCommon.ESDataTypes.edtDateTime);
            AddFldInSub("ES_TaskSche", "ETime", CLDBCommon.ESDataTypes.edtDateTime);
            AddFldInSub("ES_TaskSche", "State", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_TaskSche", "Msg", CLDBCommon.ESDataTypes.edtString, "", "", 1000);
            // ES_TaskSche rows carry both AppId and Db. Delete removes them by Db, using the name
            // it reads before it deletes the main row.
            AddFldInSub("ES_TaskSche", "AppId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_TaskSche", "Db", CLDBCommon.ESDataTypes.edtString, "", "", 256);
            AddSubTable("ES_AfPlan");
            AddFldInSub("ES_AfPlan", "TaskId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_AfPlan", "UserId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_AfPlan", "RtIds", CLDBCommon.ESDataTypes.edtString, "", "", 200);
            AddFldInSub("ES_AfPlan", "RtNames", CLDBCommon.ESDataTypes.edtString, "", "", 500);
            AddSubTable("ES_DelStep");
            AddFldInSub("ES_DelStep", "TaskId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_DelStep", "StepNo", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_DelStep", "RtId", CLDBCommon.ESDataTypes.edtString, "", "", 20);
            AddFldInSub("ES_DelStep", "HasCond", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_DelStep", "CondExp", CLDBCommon.ESDataTypes.edtString, "", "", 1500);
            AddFldInSub("ES_DelStep", "CondSpec", CLDBCommon.ESDataTypes.edtString, "", "", 1500);
            // ES_TmpNotice and ES_SmCmd are keyed per application through AppId. Delete clears
            // both at the start of its sequence.
            AddSubTable("ES_TmpNotice");
            AddFldInSub("ES_TmpNotice", "AppId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_TmpNotice", "RtId", CLDBCommon.ESDataTypes.edtString, "", "", 0, true);
            AddFldInSub("ES_TmpNotice", "Expr", CLDBCommon.ESDataTypes.edtString);
            AddFldInSub("ES_TmpNotice", "Spec", CLDBCommon.ESDataTypes.edtString);
            AddFldInSub("ES_TmpNotice", "ExpHasDate", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_TmpNotice", "HasEndTime", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_TmpNotice", "ValidDays", CLDBCommon.ESDataTypes.edtNumber);
            AddSubTable("ES_SmCmd");
            AddFldInSub("ES_SmCmd", "CmdId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_SmCmd", "CmdName", CLDBCommon.ESDataTypes.edtString, "", "", 100);
            AddFldInSub("ES_SmCmd", "AppId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_SmCmd", "CmdType", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_SmCmd", "CmdDesc", CLDBCommon.ESDataTypes.edtString, "", "", 200);
            AddSubTable("ES_BkPlanApp");
            AddFldInSub("ES_BkPlanApp", "TaskId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_BkPlanApp", "AppId", CLDBCommon.ESDataTypes.edtNumber);
            // Session log rows keep AppId, and Delete removes them for the deleted application.
            AddSubTable("ES_SesLog");
            AddFldInSub("ES_SesLog", "SesId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_SesLog", "AppId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_SesLog", "Computer", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_SesLog", "Ip", CLDBCommon.ESDataTypes.edtString, "", "", 200);
            AddFldInSub("ES_SesLog", "BeginTime", CLDBCommon.ESDataTypes.edtDateTime);
            AddFldInSub("ES_SesLog", "UserLogin", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_SesLog", "UserId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_SesLog", "UserName", CLDBCommon.ESDataTypes.edtString, "", "", 300);
            AddFldInSub("ES_SesLog", "AgentId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_SesLog", "AgentName", CLDBCommon.ESDataTypes.edtString, "", "", 300);
            AddFldInSub("ES_SesLog", "LastActTime", CLDBCommon.ESDataTypes.edtDateTime);
            AddFldInSub("ES_SesLog", "ModublName", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_SesLog", "LoginType", CLDBCommon.ESDataTypes.edtNumber);
            // ES_ImUser holds one row per login in the form login@db. InitImUserOfApp rebuilds
            // these rows, and GetContainUserDbs and GetContainUserAppNames match against them.
            AddSubTable("ES_ImUser");
            AddFldInSub("ES_ImUser", "ImId", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, true);
            AddFldInSub("ES_ImUser", "AppId", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_ImUser", "UType", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_ImUser", "EsUserId", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_ImUser", "Pwd", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            AddFldInSub("ES_ImUser", "PwdType", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_ImUser", "UpdTime", CLDBCommon.ESDataTypes.edtDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // Cascade link from ES_ImUser.AppId to the main AppId. Delete still removes the
            // ES_ImUser rows explicitly before the main row goes.
            AddFk("ES_ImUser", "AppId", "AppId", BOSet.Enum_DelAction.cascade);
            AddSubTable("ES_BkPlan");
            AddFldInSub("ES_BkPlan", "TaskId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_BkPlan", "Path", CLDBCommon.ESDataTypes.edtString, "", "", 500);
            AddFldInSub("ES_BkPlan", "DelOld", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_BkPlan", "DelNum", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_BkPlan", "DelUnit", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_BkPlan", "BkNfsFile", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_BkPlan", "FilePath", CLDBCommon.ESDataTypes.edtString);
            // Read per application database by NFSExisted and written by SetAppId, which expects
            // the row with id 1.
            AddSubTable("ES_HomeInfo");
            AddFldInSub("ES_HomeInfo", "Id", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_HomeInfo", "AppId", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_HomeInfo", "UseNfs", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_HomeInfo", "SaveFileInNfs", CLDBCommon.ESDataTypes.edtNumber);
            // Read from the application database by InitImUserOfApp. The copied UserLogin, UserPwd
            // and PwdType values become the ES_ImUser entries.
            AddSubTable("ES_User");
            AddFldInSub("ES_User", "UserId", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_User", "UType", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_User_UType), "", 0);
            AddFldInSub("ES_User", "UserLogin", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_User_UserLogin), "", 50);
            AddFldInSub("ES_User", "UserPwd", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            AddFldInSub("ES_User", "ImId", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_User", "PwdType", CLDBCommon.ESDataTypes.edtNumber);
            // Declared One2One. FillSyncRole reads its DB and SyncRole pairs, and Delete removes
            // the row for a dropped database.
            AddSubTable("ES_SyncSetting", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
            AddFldInSub("ES_SyncSetting", "SyncId", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_SyncSetting", "DB", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInSub("ES_SyncSetting", "SyncRole", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // ES_Tmp, ES_RepCase and ES_WorkItem declare only the state and checkout fields that
            // RestoreDataState resets after a restore.
            AddSubTable("ES_Tmp");
            AddFldInSub("ES_Tmp", "IfCheckout", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_Tmp", "CheckoutBy", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_Tmp", "CheckoutByName", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_Tmp", "CheckoutBySesId", CLDBCommon.ESDataTypes.edtString, "", "", 20);
            AddSubTable("ES_RepCase");
            AddFldInSub("ES_RepCase", "State", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_RepCase", "OpenState", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_RepCase", "OpenBy", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_RepCase", "OpenByName", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_RepCase", "OpenBySesId", CLDBCommon.ESDataTypes.edtString, "", "", 20);
            AddSubTable("ES_WorkItem");
            AddFldInSub("ES_WorkItem", "State", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_WorkItem", "CheckoutBy", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_WorkItem", "CheckoutByName", CLDBCommon.ESDataTypes.edtString, "", "", 50);
            AddFldInSub("ES_WorkItem", "CheckoutBySesId", CLDBCommon.ESDataTypes.edtString, "", "", 20);
            // The log-backup plan tables mirror ES_BkPlanApp and ES_BkPlan, and Delete cleans them
            // up in the same way.
            AddSubTable("ES_LogBkPlanApp");
            AddFldInSub("ES_LogBkPlanApp", "TaskId", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_LogBkPlanApp", "AppId", CLDBCommon.ESDataTypes.edtNumber);
            AddSubTable("ES_LogBkPlan");
            AddFldInSub("ES_LogBkPlan", "TaskId", CLDBCommon.ESDataTypes.edtNumber, "", "", 0, true);
            AddFldInSub("ES_LogBkPlan", "Path", CLDBCommon.ESDataTypes.edtString, "", "", 500);
            AddFldInSub("ES_LogBkPlan", "DelOld", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_LogBkPlan", "DelNum", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_LogBkPlan", "DelUnit", CLDBCommon.ESDataTypes.edtNumber);
            AddFldInSub("ES_LogBkPlan", "ClearLog", CLDBCommon.ESDataTypes.edtNumber);
        }

        /// <summary>
        /// Copies row index of the main table into a new cESApplication. It also records AppId,
        /// AppName and Alias as their before-change values, which SetMainFields, Update and
        /// CheckUnique later pass back so the original row can be located.
        /// </summary>
        private cESApplication ToApplication(int index = 0)
        {
            cESApplication app = new cESApplication();
            app.AppId = MainTable.GetFldValue<int>("AppId", index);
            app._IdBeforeChange = app.AppId;
            app.AppName = MainTable.GetFldValue<string>("AppName", index);
            app._AppNameBeforeChange = app.AppName;
            app.Alias = MainTable.GetFldValue<string>("Alias", index);
            app._AliasBeforeChange = app.Alias;
            app.Db = MainTable.GetFldValue<string>("Db", index);
            app.DbPath = MainTable.GetFldValue<string>("DbPath", index);
            app.CreTime = MainTable.GetFldValue<DateTime>("CreTime", index);
            // MultiPwd is stored as a number. Any non-zero value reads as true, and SetMainFields
            // writes it back as 1 or 0.
            app.MultiPwd = (MainTable.GetFldValue<int>("MultiPwd", index) != 0);
            app.MaxUn = MainTable.GetFldValue<int>("MaxUn", index);
            app.IsPhone = MainTable.GetFldValue<int>("IsPhone", index);
            app.NotAllowDel = MainTable.GetFldValue<int>("NotAllowDel", index);
            // GetFldSource returns the file path behind the picture field. When that path exists
            // on disk, the file is moved into the work directory so its name depends only on the
            // application id.
            app.Icon = MainTable.GetFldSource("Icon", index);
            if (app.Icon != null && !string.IsNullOrEmpty(app.Icon) && System.IO.File.Exists(app.Icon))
            {
                // For AppId 12 this gives the work directory, a separator and "AppIcon_12". The
                // old file is deleted first because File.Move throws if the destination already
                // exists, and File.Delete does nothing when the file is missing.
                string iconPath = DBHelper.GetKKWkDir(this.st) + System.IO.Path.DirectorySeparatorChar + "AppIcon_" + app.AppId;
                System.IO.File.Delete(iconPath);
                System.IO.File.Move(app.Icon, iconPath);
                app.Icon = iconPath;
            }
            // No query is run here. FillSyncRole only matches against rows that ES_SyncSetting
            // already holds from an earlier read.
            FillSyncRole(ref app);
            return app;
        }
        /// <summary>
        /// Takes app by ref and sets SyncRole from the ES_SyncSetting row whose DB equals app.Db.
        /// If the sub-table is empty or nothing matches, SyncRole keeps its default.
        /// </summary>
        private void FillSyncRole(ref cESApplication app)
        {
            var syncTable = SubTable("ES_SyncSetting");
            if (syncTable.RecordNum == 0)
            {
                return;
            }
            // Every row is checked, so when two rows name the same database the last one wins. The
            // string comparison is exact and case-sensitive.
            for (int i = 0; i < syncTable.RecordNum; i++)
            {
                if (app.Db == syncTable.GetFldValue<string>("DB", i))
                {
                    app.SyncRole = (CESEnum_SyncRole)syncTable.GetFldValue<int>("SyncRole", i);
                }
            }
        }
        /// <summary>
        /// Writes every main field of app into row index, the reverse of ToApplication. AppId and
        /// Alias are passed with their before-change values so an existing row can be found by its
        /// old key.
        /// </summary>
        private void SetMainFields(cESApplication app, int index = 0)
        {
            MainTable.SetFldValue("AppId", app.AppId, app._IdBeforeChange, index, null);
            MainTable.SetFldValue("AppName", app.AppName, index, false, null);
            MainTable.SetFldValue("Alias", app.Alias, app._AliasBeforeChange, index, null);
            MainTable.SetFldValue("Db", app.Db, index, false, null);
            MainTable.SetFldValue("DbPath", app.DbPath, index, false, null);
            // A CreTime of DateTime.MinValue means the object never had a creation time, so the
            // table stamps the current time instead.
            if (app.CreTime == DateTime.MinValue)
            {
                MainTable.SetFldValueCurrentTime("CreTime", index);
            }
            else
            {
                MainTable.SetFldValue("CreTime", app.CreTime, index, false, null);
            }
            MainTable.SetFldValue("MultiPwd", app.MultiPwd ? 1 : 0, index);
            MainTable.SetFldValue("MaxUn", app.MaxUn, index);
            MainTable.SetFldValue("IsPhone", app.IsPhone, index);
            MainTable.SetFldValue("NotAllowDel", app.NotAllowDel, index);
            // The stored value is empty and app.Icon is passed as the source argument. The picture
            // content is taken from that path.
            MainTable.SetFldValue("Icon", "", index, false, app.Icon, Enum_FldValueState.normal, true, false, true);
        }
        /// <summary>
        /// Binds this set to the ESSystem database and connects the helper repos with the same
        /// state. The main table's SourceFilePath is set to the work directory, the same folder
        /// ToApplication moves icons into.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, "ESSystem");
            // The manager is chosen by st.dbmsType, so SQL Server, Oracle and PostgreSQL
            // connections each get a matching implementation from the factory.
            this.dbManager = IDBMFactory.CreateIDBM(st.dbmsType, st);
            this.sysLogRepo.Connect(st);
            this.dataSourceRepo.Connect(st);
            this.sysSettingRepo.Connect(st);
            string wkDir = DBHelper.GetKKWkDir(st);
            MainTable.SourceFilePath = wkDir;
        }
        /// <summary>
        /// Returns all applications keyed by AppId as a string, or null on failure with the error
        /// recorded. The base GetList is used here instead of MainTable.GetList, so its flags
        /// decide how far sub-tables are read along with the main rows.
        /// </summary>
        public cESApplications GetList(string orderBy = "")
        {
            cESApplications apps = new cESApplications();
            try
            {
                ClearValuesAndFilter();
                bool r1 = GetList(true, false, orderBy, false, "", "", false, false);
                if (r1 == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return null;
                }

                cESApplication item;
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    item = ToApplication(i);
                    // If the same AppId comes back more than once, only the first row is kept,
                    // since a collection key must be unique.
                    if (!apps.ContainsKey((item.AppId).ToString()))
                    {
                        apps.Add((item.AppId).ToString(), item);
                    }
                }

                return apps;
            }
            catch (Exception e)
            {
                SetErr(e);
                return null;
            }
        }

		/// <summary>
		/// 获取所有APPId的集合
		/// </summary>
		public string GetAllAppIds()
		{
			// Builds a comma-separated list of every AppId through Pubfunc.f_appItemToList. It
			// returns an empty string both on failure and when no application exists, so callers
			// must check the error state to tell these apart.
			try
			{
				string result = "";
				// Only the AppId column is fetched, which is all the loop reads.
				bool flag = MainTable.GetList(false, "AppId", "", false, 0, false);
				if (flag == false)
				{
					SetErr(MainTable.ErrInfo);
					return "";
				}
				for (int i = 0; i < MainTable.RecordNum; i++)
				{
					Pubfunc.f_appItemToList(MainTable.GetFldValue<int>("AppId", i).ToString(), ref result, ",");
				}
				return result;
			}
			catch (Exception exception)
			{
				SetErr("Error in ESApplicationRepo.GetAllAppIds:" + exception.Message, CESEnum_ErrType.Customed, "");
				return "";
			}
		}

		/// <summary>
		/// 获取所有数据库名称集合
		/// </summary>
		public string GetAllAppDb()
		{
			try
			{
				string result = "";
				// Same pattern as GetAllAppIds but over the Db column, giving one database name
				// per application in row order.
				bool flag = MainTable.GetList(false, "Db", "", false, 0, false);
				if (flag == false)
				{
					SetErr(MainTable.ErrInfo);
					return "";
				}
				for (int i = 0; i < MainTable.RecordNum; i++)
				{
					Pubfunc.f_appItemToList(MainTable.GetFldValue<string>("Db", i), ref result, ",");
				}
				return result;
			}
			catch (Exception exception)
			{
				SetErr("Error in ESApplicationRepo.GetAllAppDb:" + exception.Message, CESEnum_ErrType.Customed, "");
				return "";
			}
		}

		/// <summary>
		/// 获取当前包含的数据库集合
		/// </summary>
		public string GetContainUserDbs(string userLogin)
		{
			try
			{
				// Lists the databases in which userLogin has an ES_ImUser entry. It relies on
				// InitImUserOfApp writing ImId as login@db, so the filter value is the login
				// followed by "@".
				ClearErr();
				string result = "";
				MainTable.ClearValuesAndFilter();
				var sub = SubTable("ES_ImUser");
				sub.ClearValuesAndFilter();
				// The "like" operator is applied to the login plus "@"; how wildcards are added is
				// left to SetFilter.
				sub.SetFilter("ImId", userLogin + "@", "like");
				// Reads the main table joined to the filtered ES_ImUser sub-table and returns only
				// the Db column, so each matching application contributes its database name.
				bool flag = GetList(false, false, "", true, "Db", "ES_ImUser", true, true);
				if (flag == false)
				{
					SetErr(MainTable.ErrInfo);
					return "";
				}
				for (int i = 0; i < MainTable.RecordNum; i++)
				{
					Pubfunc.f_appItemToList(MainTable.GetFldValue<string>("Db", i), ref result, ",");
				}
				return result;
			}
			catch (Exception exception)
			{
				SetErr("Error in ESApplicationRepo.GetContainUserDbs:" + exception.Message, CESEnum_ErrType.Customed, "");
				return "";
			}
		}

		/// <summary>
		/// 获取当前包含的系统
		/// </summary>
		public string GetContainUserAppNames(string userLogin)
		{
			try
			{
				// Same join and filter as GetContainUserDbs, but it collects AppName instead of
				// Db.
				ClearErr();
				string result = "";
				MainTable.ClearValuesAndFilter();
				var sub = SubTable("ES_ImUser");
				sub.ClearValuesAndFilter();
				sub.SetFilter("ImId", userLogin + "@", "like");
				bool flag = GetList(false, false, "", true, "AppName", "ES_ImUser", true, true);
				if (flag == false)
				{
					SetErr(MainTable.ErrInfo);
					return "";
				}
				for (int i = 0; i < MainTable.RecordNum; i++)
				{
					Pubfunc.f_appItemToList(MainTable.GetFldValue<string>("AppName", i), ref result, ",");
				}
				return result;
			}
			catch (Exception exception)
			{
				SetErr("Error in ESApplicationRepo.GetContainUserAppNames:" + exception.Message, CESEnum_ErrType.Customed, "");
				return "";
			}
		}

        /// <summary>
        /// 检查是否存在nfs服务器
        /// </summary>
        /// <returns></returns>
        public bool NFSExisted()
        {
            try
            {
                // Loads all applications and asks each application database, in row order, whether
                // it uses NFS and stores files there.
                ClearValuesAndFilter();
                bool bl = MainTable.GetList();
                if (bl == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                bool found;
                var subHome = SubTable("ES_HomeInfo");
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    // ES_HomeInfo is reconnected to each application database in turn and stays
                    // connected to the last one visited. SetAppId and any later user reconnect it
                    // before use.
                    subHome.Connect(st, MainTable.GetFldValue<string>("Db", i));
                    bl = subHome.GetOne("UseNfs,SaveFileInNfs");
                    if (bl == false)
                    {
                        SetErr(subHome.ErrInfo);
                        return false;
                    }
                    // Both flags must be non-zero in the first row. An application that has only
                    // UseNfs set does not count, and the method returns true at the first database
                    // that has both.
                    found = subHome.GetFldValue<int>("UseNfs", 0) != 0 && subHome.GetFldValue<int>("SaveFileInNfs", 0) != 0;
                    if (found)
                    {
                        return true;
                    }
                }
                return false;
            }
            catch (Exception exception)
            {
                SetErr("Error in ESBackUpRepo.FindNFSServer:" + exception.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// Unlike GetList, the result is keyed by AppName and also carries AppId. Names are
        /// alternate keys, so one entry per row is expected.
        /// </summary>
        public cESApplications GetAll()
        {
            try
            {
                ClearValuesAndFilter();
                bool r1 = MainTable.GetList();
                if (r1 == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return null;
                }

                cESApplications apps = new cESApplications();
                cESApplication item;
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    item = ToApplication(i);
                    apps.Add(item.AppName, item, item.AppId);
                }

                return apps;
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.GetAll:" + e.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }

        /// <summary>
        /// Writes a new MaxUn for each application in one transaction. Row i of the main table
        /// receives apps[i], with the before-change id as the key.
        /// </summary>
        public bool SetAppMaxUn(cESApplications apps)
        {
            // isTrans records whether this call opened the transaction. The finally block hands it
            // to EndTrans so an early return or an exception still ends what was begun here.
            bool isTrans = false;
            try
            {
                ClearValuesAndFilter();
                BeginTrans(ref isTrans);
                for (int i = 0; i < apps.Count; i++)
                {
                    MainTable.SetFldValue("AppId", apps[i].AppId, apps[i]._IdBeforeChange, i, null);
                    MainTable.SetFldValue("MaxUn", apps[i].MaxUn, i);
                }

                // The update is keyed on AppId and writes only MaxUn, so the other fields set in
                // earlier rows or calls are not written.
                var r1 = MainTable.Update2DB(-1, "AppId", "MaxUn");
                if (r1 == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                return CommitTrans(ref isTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.SetAppMaxUn:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
        }

        /// <summary>
        /// Looks up one application by id and converts the first row returned. On a failed read it
        /// returns null with MainTable's error recorded.
        /// </summary>
        public cESApplication GetOne(int appId)
        {
            try
            {
                ClearValuesAndFilter();
                MainTable.SetFilter("AppId", appId);
                bool r1 = MainTable.GetOne();
                if (r1 == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return null;
                }

                return ToApplication(0);
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }

        /// <summary>
        /// Only esByAlias filters on Alias. Any other key name filters on AppName.
        /// </summary>
        public cESApplication GetOne(CESEnum_KeyName keyName, string nameOrAlias)
        {
            try
            {
                ClearValuesAndFilter();
                if (keyName == CESEnum_KeyName.esByAlias)
                {
                    MainTable.SetFilter("Alias", nameOrAlias);
                }
                else
                {
                    MainTable.SetFilter("AppName", nameOrAlias);
                }
                bool r1 = MainTable.GetOne();
                if (r1 == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return null;
                }

                return ToApplication(0);
            }
            catch (Exception e)
            {
                SetErr(e);
                return null;
            }
        }

        /// <summary>
        /// Finds the application whose Db column equals dbName. The value is matched as given.
        /// </summary>
        public cESApplication GetOne(string dbName)
        {
            try
            {
                ClearValuesAndFilter();
                MainTable.SetFilter("Db", dbName);
                bool r1 = MainTable.GetOne();
                if (r1 == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return null;
                }

                return ToApplication(0);
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }

        /// <summary>
        /// Fills a newly created database by backing up the ESModel template and restoring that
        /// backup under app.Db. Create calls it before CreateSafePwd, SetAppId and InitImUserOfApp,
        /// which all need the restored tables.
        /// </summary>
        bool InitDB(cESApplication app)
        {
            try
            {
                //备份系统数据库并还原到相应的数据库上
                string bakFile = "ESDBBak_00000000000000_ESModel_00.00.00." + (this.dbManager.DBMSType2 == CLDBCommon.DBMSTypes.SQLServer ? "bak" : "dmp");
                // The backup file name is fixed, with a .bak extension on SQL Server and .dmp
                // otherwise. For SQL Server it goes into app.DbPath; the branch below moves it to
                // the program folder for other DBMS types.
                string bakFilePath = app.DbPath;
                string filePath = bakFilePath + System.IO.Path.DirectorySeparatorChar + bakFile;
                if (this.st.dbmsType != CLDBCommon.DBMSTypes.SQLServer)
                {
                    // For a non-SQL Server DBMS the backup directory becomes the application's
                    // base directory with its trailing separator removed, so joining it with the
                    // file name does not double the separator.
                    bakFilePath = System.AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar);
                    filePath = bakFilePath + System.IO.Path.DirectorySeparatorChar + bakFile;
                }
                string tool = this.sysSettingRepo.GetDBManageTool();
                // The template must be backed up before the restore can run, since RestoreDB reads
                // the file just written. A failure at either step returns false with the manager's
                // error description.
                if (this.dbManager.BackupDB("ESModel", bakFilePath, bakFile, this.st, tool, false) == false)
                {
                    SetErr(this.dbManager.ErrDescription, CESEnum_ErrType.Customed, "");
                    return false;
                }


                if (this.dbManager.RestoreDB(app.Db, bakFilePath, bakFile, this.st, tool, false) == false)
                {
                    SetErr(this.dbManager.ErrDescription, CESEnum_ErrType.Customed, "");
                    return false;
                }

                // The file is removed only when the server is this machine or the DBMS is not SQL
                // Server. In those cases the backup was written to a path on this machine.
                if (ComputerHelper.IsLocalHost(this.st.dbServer) || this.st.dbmsType != CLDBCommon.DBMSTypes.SQLServer)
                {
                    //删除拷贝过来的ESDBBAK文件
                    if (System.IO.File.Exists(filePath))
                    {
                        System.IO.File.Delete(filePath);
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.InitDB:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// Adds the application row and creates its database inside one transaction. With needInit
        /// false it stops after InsertApp, leaving an empty database.
        /// </summary>
        public bool Create(cESApplication app, bool needInit = true)
        {
            bool isTrans = false;
            try
            {
                BeginTrans(ref isTrans);
                bool r1 = false;
                // InsertApp assigns app.AppId, which SetAppId and InitImUserOfApp then write into
                // the new database.
                bool isvalid = InsertApp(app);
                if (!isvalid)
                {
                    return false;
                }
                if (needInit)
                {
                    if (!InitDB(app))
                    {
                        return false;
                    }
                    // Writes the encrypted protection password into ES_GlobalSafe of the restored
                    // database. This needs the table from the ESModel template, so it runs after
                    // InitDB.
                    CreateSafePwd(app.Db);
                    // The application database must learn its own AppId before its users are
                    // registered under that id.
                    if (!SetAppId(app.Db, app.AppId))
                    {
                        return false;
                    }
                    if (!InitImUserOfApp(app.Db, app.AppId))
                    {
                        return false;
                    }


                    // The log entry names app.Db, and a failure to write it fails the whole call
                    // before the commit.
                    ESLogItem item = new ESLogItem(ResourceExternal.LoadResString("6609", "创建应用系统"), ResourceExternal.ErrMsg("6610", "应用系统 @ 创建完毕", app.Db)
                    , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                    r1 = this.sysLogRepo.Add(item);
                    if (r1 == false)
                    {
                        SetErr(this.sysLogRepo.ErrInfo);
                        return false;
                    }
                }
                return CommitTrans(ref isTrans);
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
        }

        /// <summary>
        /// Registers an existing database as an application. InsertApp is called with isInsertDB
        /// false so no database is created, and the database must already hold the expected tables.
        /// </summary>
        public bool CreateWithDB(cESApplication app)
        {
            bool isTrans = false;
            try
            {
                BeginTrans(ref isTrans);
                bool r1 = false;
                bool isvalid = InsertApp(app, false);
                if (!isvalid)
                {
                    return false;
                }
                // DBHelper.IsESdb is checked after the row is inserted. A false result returns
                // before CommitTrans, leaving EndTrans in the finally block to handle the open
                // transaction.
                if (DBHelper.IsESdb(dba, app.Db) == false)
                {
                    SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("6642", "数据库 @ 不是有效的Excel Server数据库"), app.Db),CESEnum_ErrType.Customed,"");
                    return false;
                }

                // Runs ESUpgradeDB.exe with the database name as its only argument and waits for
                // it to exit before the id and user steps below read the database.
                exeName("ESUpgradeDB.exe", true, app.Db);

                // Same follow-up as Create: stamp the AppId, rebuild the ES_ImUser rows, then log.
                // The template restore and the protection password are not part of this path.
                if (!SetAppId(app.Db, app.AppId))
                {
                    return false;
                }
                if (!InitImUserOfApp(app.Db, app.AppId))
                {
                    return false;
                }
                ESLogItem item = new ESLogItem(ResourceExternal.LoadResString("6609", "创建应用系统"), ResourceExternal.ErrMsg("6610", "应用系统 @ 创建完毕", app.Db)
                , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                r1 = this.sysLogRepo.Add(item);
                if (r1 == false)
                {
                    SetErr(this.sysLogRepo.ErrInfo);
                    return false;
                }
                return CommitTrans(ref isTrans);
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
        }

        /// <summary>
        /// 根据当前时间创建GlobalSafe表的密码
        /// </summary>
        /// <param name="pDB"></param>
        private void CreateSafePwd(string pDB)
        {
            // Takes its date from D6D7BD26 on the wrapper class. When that call returns false, the
            // date falls back to today minus 35 days.
            CoESDBWrapperLib_x64.cESDBWrapperReg s1 = new CoESDBWrapperLib_x64.cESDBWrapperRegClass();
            int year;
            int month;
            int day;
            if (!s1.D6D7BD26(out year, out month, out day))
            {
                DateTime dt = DateTime.Now;
                dt = dt.Date.AddDays(-35);
                year = dt.Year;
                month = dt.Month;
                day = dt.Day;
            }

            // The ad hoc table is joined to this repo's transaction and pointed at pDB, so the row
            // is written inside the application database.
            BOTable tbl = new BOTable();
            tbl.JoinTrans(this.m_oDba);
            tbl.SetTableName("ES_GlobalSafe", "", "", "", pDB);
            tbl.AddField("Id", CLDBCommon.ESDataTypes.edtNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), isPk: true);
            tbl.AddField("TmpProtectPwd", CLDBCommon.ESDataTypes.edtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            // The password is the whole number of days from 1 January 1900 to the chosen date, a
            // "#", and 10 random characters. For example, 1 February 1900 gives "31#" followed by
            // the random part, and that string is then encrypted with SafePwdKey.
            var guid = Pubfunc.RandomString(10);
            var newDateTime = new DateTime(year, month, day);
            var oldDateTime = new DateTime(1900, 1, 1);
            var sub = (newDateTime - oldDateTime).TotalDays.ToString();
            var pwd = sub + "#" + guid;
            pwd = DBHelper.Encrypt3(pwd, SafePwdKey);

            // Row 0 is keyed as Id 1, so the update targets the single ES_GlobalSafe row with that
            // id.
            tbl.SetFldValue("Id", 1, 1);
            tbl.SetFldValue("TmpProtectPwd", pwd);
            tbl.Update2DB();
        }


        /// <summary>
        /// 初始化新创建的数据库信息
        /// </summary>
        /// <param name="pDB"></param>
        /// <param name="pAppId"></param>
        /// <returns></returns>
        private bool InitImUserOfApp(string pDB, int pAppId)
        {
            // Rebuilds the ES_ImUser entries of one database in two transactions. The first
            // replaces every entry ending in "@" plus pDB with a single placeholder row, and the
            // second adds one entry per ES_User row.
            bool isTrans = false;
            try
            {
                BeginTrans(ref isTrans);

                ClearValuesAndFilter();
                var sub = SubTable("ES_ImUser");
                // Any ImId matched by "like" against "@" plus pDB is removed first, so running
                // this again after a restore does not leave stale or duplicate logins.
                sub.SetFilter("imId", "@" + pDB, "like");
                bool r1 = sub.Delete();
                if (r1 == false)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }

                sub.SetFldValue("AppId", pAppId);
                sub.SetFldValue("UType", 1);
                // The placeholder has UType 1, login "__", user id 0 and an empty password. Its
                // ImId follows the same login@db pattern as the user rows.
                sub.SetFldValue("imId", "__@" + pDB);
                sub.SetFldValue("esUserId", 0);
                sub.SetFldValue("pwd", "");
                sub.SetFldValue("pwdType", 0);
                // The field list limits the insert to these six columns.
                r1 = sub.Add2DB(-1, "AppId,UType,imId,esUserId,pwd,pwdType", false, -1, false, true);
                if (r1 == false)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                // The first phase is committed before the users are read, so the placeholder stays
                // even if the second phase fails.
                r1 = CommitTrans(ref isTrans);
                if (!r1)
                {
                    return false;
                }
                BeginTrans(ref isTrans);
                // Clears the placeholder values from sub, so row 0 of the next insert is the first
                // user and not the placeholder again.
                ClearValuesAndFilter();
                var subUser = SubTable("ES_User");
                // ES_User is read from the application database, not from ESSystem.
                subUser.Connect(st, pDB);
                r1 = subUser.GetList();
                if (r1 == false)
                {
                    SetErr(subUser.ErrInfo);
                    return false;
                }

                // For each user, ImId is the login, "@" and the database name; login "admin" in
                // database "App1" gives "admin@App1". The same value is written back to
                // ES_User.ImId so both tables agree.
                for (int i = 0; i < subUser.RecordNum; i++)
                {
                    sub.SetFldValue("AppId", pAppId, i);
                    sub.SetFldValue("UType", 0, i);
                    sub.SetFldValue("ImId", subUser.GetFldValue<string>("UserLogin", i) + "@" + pDB, i);
                    sub.SetFldValue("EsUserId", subUser.GetFldValue<int>("UserId", i), i);
                    sub.SetFldValue("Pwd", subUser.GetFldValue<string>("UserPwd", i), i);
                    sub.SetFldValue("PwdType", subUser.GetFldValue<int>("PwdType", i), i);
                    subUser.SetFldValue("ImId", subUser.GetFldValue<string>("UserLogin", i) + "@" + pDB, i);
                }
                // All user rows are inserted in one call, and then ES_User is updated by UserId,
                // changing only ImId.
                r1 = sub.Add2DB(-1, "", false, -1, false, true);
                if (r1 == false)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                r1 = subUser.Update2DB(-1, "UserId", "ImId");
                if (r1 == false)
                {
                    SetErr(subUser.ErrInfo);
                    return false;
                }
                return CommitTrans(ref isTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.InitImUserOfApp:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
        }
        /// <summary>
        /// 设置APPID
        /// </summary>
        /// <param name="pDB"></param>
        /// <param name="newAppId"></param>
        /// <returns></returns>
        private bool SetAppId(string pDB, int newAppId)
        {
            // Writes newAppId into the ES_HomeInfo row with id 1 of database pDB. The update is
            // keyed on id, so that row must already exist in the database.
            bool isTrans = false;
            try
            {
                BeginTrans(ref isTrans);
                var sub = SubTable("ES_HomeInfo");
                sub.Connect(st, pDB);
                // The id is set with 1 as both its value and its before-change value, so the
                // update locates the same row it writes.
                sub.SetFldValue("id", 1, 1);
                sub.SetFldValue("AppId", newAppId);

                var r1 = sub.Update2DB(-1, "id", "AppId");
                if (r1 == false)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                return CommitTrans(ref isTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.SetFldValue:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
        }

        /// <summary>
        /// 删除系统中关于该应用系统的所有配置
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="keepDB">是否保留数据库:true---保留;false---不保留</param>
        /// <returns></returns>
        public bool Delete(int appId, bool keepDB = false)
        {
            // Removes everything tied to appId: per-application rows in ESSystem, backup and
            // log-backup plans, schedules and sync settings for its database, optionally the
            // database itself, then the main row. The work is split across two transactions around
            // DropDB.
            bool isTrans = false;
            try
            {
                ClearValuesAndFilter();
                BeginTrans(ref isTrans);

                string taskIds = "";
                // The ESAutoTaskRepo is created and connected here but not called later in this
                // method.
                var taskRepo = new ESAutoTaskRepo();
                taskRepo.Connect(st);

                //删除手机相关
                var sub = SubTable("ES_TmpNotice");
                // These five deletions remove rows whose AppId matches. Each failure returns false
                // before the first commit.
                sub.SetFilter("AppId", appId);
                var r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                sub = SubTable("ES_SmCmd");
                sub.SetFilter("AppId", appId);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                sub = SubTable("ES_BkPlanApp");
                sub.SetFilter("AppId", appId);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                sub = SubTable("ES_SesLog");
                sub.SetFilter("AppId", appId);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }

                sub = SubTable("ES_ImUser");
                sub.SetFilter("AppId", appId);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                ClearValuesAndFilter();
                //删除备份计划
                sub = SubTable("ES_BkPlanApp");
                // This application's ES_BkPlanApp rows are already gone, so the remaining rows
                // list the backup tasks still linked to other applications. Their TaskIds are
                // collected into taskIds.
                sub.SetFilter("AppId", appId, "<>");
                r1 = sub.GetList(true, "TaskId", "", false, 0, false);
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                for (int i = 0; i < sub.RecordNum; i++)
                {
                    var taskId = sub.GetFldValue<int>("TaskId", i);
                    Pubfunc.f_appItemToList(taskId.ToString(), ref taskIds);
                }
                ClearValuesAndFilter();
                sub = SubTable("ES_BkPlan");
                // The collected list goes to SetFilterIn with the flag set, both for ES_BkPlan and
                // for ES_AutoTask rows of type BackupDB.
                sub.SetFilterIn("TaskId", taskIds, true);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                ClearValuesAndFilter();
                sub = SubTable("ES_AutoTask");
                sub.SetFilter("TaskType", CESEnum_AutoTaskType.BackupDB);
                sub.SetFilterIn("TaskId", taskIds, true);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                //删除备份日志计划
                ClearValuesAndFilter();
                // Repeats the backup-plan cleanup for log backups: remove this application's
                // links, collect the tasks still linked elsewhere, then filter ES_LogBkPlan and
                // BackupLog tasks with that list.
                sub = SubTable("ES_LogBkPlanApp");
                sub.SetFilter("AppId", appId);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                ClearValuesAndFilter();
                // Reset so the backup-database task ids collected above do not carry into the
                // log-backup list.
                taskIds = "";
                sub = SubTable("ES_LogBkPlanApp");
                sub.SetFilter("AppId", appId, "<>");
                r1 = sub.GetList(true, "TaskId", "", false, 0, false);
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                for (int i = 0; i < sub.RecordNum; i++)
                {
                    var taskId = sub.GetFldValue<int>("TaskId", i);
                    Pubfunc.f_appItemToList(taskId.ToString(), ref taskIds);
                }
                ClearValuesAndFilter();
                sub = SubTable("ES_LogBkPlan");
                sub.SetFilterIn("TaskId", taskIds, true);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                ClearValuesAndFilter();
                sub = SubTable("ES_AutoTask");
                sub.SetFilter("TaskType", CESEnum_AutoTaskType.BackupLog);
                sub.SetFilterIn("TaskId", taskIds, true);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }


                // Db and AppName are read now, while the main row still exists. The schedule and
                // sync deletions, DropDB and the log message all need them.
                ClearValuesAndFilter();
                MainTable.SetFilter("AppId", appId);
                r1 = MainTable.GetOne("Db,AppName");
                if (!r1)
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                var appName = MainTable.GetFldValue<string>("AppName", 0);
                var db = MainTable.GetFldValue<string>("Db", 0);
                sub = SubTable("ES_TaskSche");
                // SetFilterIn with a single name and a comma separator matches schedule rows for
                // exactly this database.
                sub.SetFilterIn("Db", db, false, ',');
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                sub = SubTable("ES_SyncSetting");
                sub.SetFilterIn("DB", db, false, ',');
                // The first matching sync row supplies SyncId before the rows are deleted, so the
                // related ES_SyncSche rows can be found afterwards.
                sub.GetList();
                int syncId = sub.GetFldValue<int>("SyncId", 0);
                r1 = sub.Delete();
                if (!r1)
                {
                    SetErr(sub.ErrInfo);
                    return false;
                }
                // ES_SyncSche is not registered in Init_, so a one-field table is built here and
                // joined to the open transaction for a delete by SyncId.
                sub = new BOTable();
                sub.SetTableName("ES_SyncSche", "", "", "");
                sub.AddField("SyncId", CLDBCommon.ESDataTypes.edtNumber);
                sub.SetFilter("SyncId", syncId);
                sub.JoinTrans(this);
                sub.Delete();

                // The related-row cleanup is committed before the database is dropped. If DropDB
                // then fails, the method returns false with those rows already removed and the
                // ES_Application row still present.
                CommitTrans(ref isTrans);
                if (!keepDB)
                {
                    if (this.dbManager.DropDB(db) == false)
                    {
                        SetErr(this.dbManager.ErrInfo);
                        return false;
                    }
                }


                // The main row is deleted in a new transaction, only after the database drop has
                // succeeded or keepDB was true.
                ClearValuesAndFilter();
                BeginTrans(ref isTrans);
                MainTable.SetFilter("AppId", appId);
                r1 = MainTable.Delete();
                if (!r1)
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
                CommitTrans(ref isTrans);


                // The log message is built from the AppName read earlier, because the row no
                // longer exists at this point.
                ESLogItem item = new ESLogItem(ResourceExternal.LoadResString("6611", "删除应用系统"), ResourceExternal.ErrMsg("R6643", "删除应用系统 @ - @", appName, ResourceExternal.LoadResString("R53161",
           "执行完毕"))
                    , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                this.sysLogRepo.Add(item);

                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.Delete:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {

                EndTrans(isTrans);
            }
        }


        /// <summary>
        /// Imports an application from a backup file. A row is inserted and an empty database
        /// created unless a row with the same AppName already exists, and then the backup is
        /// restored into app.Db.
        /// </summary>
        public bool Attach(cESApplication app, string bakFile)
        {
            bool isTrans = false;
            try
            {
                ClearValuesAndFilter();
                BeginTrans(ref isTrans);
                // All four inputs must be non-empty. Otherwise the call fails with resource
                // message 6602 before anything is read.
                if (string.IsNullOrEmpty(app.AppName) || string.IsNullOrEmpty(app.Db) || string.IsNullOrEmpty(app.DbPath) || string.IsNullOrEmpty(bakFile))
                {
                    SetErr(ResourceExternal.LoadResString("6602", "由于系统参数错误，不能完成规定的功能"), CESEnum_ErrType.Customed, "");
                    return false;
                }

                //添加记录
                MainTable.SetFilter("AppName", app.AppName);
                // ThrowError raises an exception, so a failed read goes straight to the catch
                // below, which prefixes the message.
                var r1 = MainTable.GetOne();
                if (!r1)
                {
                    ThrowError(MainTable.ErrInfo);
                }
                // An existing row with this name is reused as is, and the restore below then
                // targets app.Db as supplied by the caller.
                if (MainTable.RecordNum == 0)
                {
                    var r = this.InsertApp(app, true);
                    if (!r)
                    {
                        return false;
                    }
                }
                //提交
                if (!CommitTrans(ref isTrans))
                {
                    // The row is committed before the restore, so a restore failure leaves the
                    // registered row and its created database in place.
                    return false;
                }
                //附加数据库
                var tool = this.sysSettingRepo.GetDBManageTool();

                // The backup path is split into folder and file name, because RestoreDB takes them
                // separately.
                if (this.dbManager.RestoreDB(app.Db, System.IO.Path.GetDirectoryName(bakFile), System.IO.Path.GetFileName(bakFile), this.st, tool, true) == false)
                {
                    ThrowError(this.dbManager.ErrInfo);
                }

                ESLogItem item = new ESLogItem(ResourceExternal.LoadResString("6613", "导入应用系统"), ResourceExternal.ErrMsg("6614", "导入应用系统 @ 成功", app.AppName),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                r1 = this.sysLogRepo.Add(item);
                if (r1 == false)
                {
                    ThrowError(this.sysLogRepo.ErrInfo);
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.Attach:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
        }

        /// <summary>
        /// Validates the three required names, takes a new id from the system id sequence, inserts
        /// the main row and, when isInsertDB is true, creates the database. There is no try block
        /// here, so ThrowError exceptions reach the caller's catch.
        /// </summary>
        private bool InsertApp(cESApplication pApp, bool isInsertDB = true)
        {
            //检查合法性
            if (string.IsNullOrEmpty(pApp.AppName) || string.IsNullOrEmpty(pApp.Alias) || string.IsNullOrEmpty(pApp.Db))
            {
                // Error 6601 is recorded when AppName, Alias or Db is null or empty, and nothing
                // is written.
                SetErr(6601);
                return false;
            }
            var appId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdDsId, 1, "");
            // The new id is stored on pApp before the insert, so callers see it even when a later
            // step fails.
            pApp.AppId = appId;
            SetMainFields(pApp, 0);
            var r1 = MainTable.Add2DB(-1, "", true, -1, false, true);
            if (r1 == false)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // If database creation fails, the row just added is deleted again so no registered
            // application is left without a database. The manager's error is reported afterwards.
            if (isInsertDB && this.dbManager.CreateDB(pApp.Db, pApp.DbPath) == false)
            {
                MainTable.SetFilter("AppId", pApp.AppId);
                r1 = MainTable.Delete();
                if (r1 == false)
                {
                    ThrowError(MainTable.ErrInfo);
                }
                SetErr(this.dbManager.ErrInfo);
                return false;
            }

            // The application object is marked as stored only after both the row and, if requested,
            // the database exist.
            pApp.RefreshByDB_();
            return true;
        }

        /// <summary>
        /// Updates only AppName, MultiPwd and Icon for the row found by the before-change AppId.
        /// Alias, Db, DbPath and MaxUn are not written by this method.
        /// </summary>
        public bool Update(cESApplication app)
        {
            bool isTrans = false;
            try
            {
                ClearValuesAndFilter();
                BeginTrans(ref isTrans);
                MainTable.SetFldValue("AppId", app.AppId, app._IdBeforeChange);
                MainTable.SetFldValue("AppName", app.AppName);
                MainTable.SetFldValue("MultiPwd", app.MultiPwd ? 1 : 0);
                // Icon is passed the same way as in SetMainFields: an empty value with app.Icon as
                // the source path.
                MainTable.SetFldValue("Icon", "", 0, false, app.Icon, Enum_FldValueState.normal, true, false, true);
                var r1 = MainTable.Update2DB(-1, "AppId", "AppName,MultiPwd,Icon");
                if (r1 == false)
                {
                    ThrowError(MainTable.ErrInfo);
                }
                return CommitTrans(ref isTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.Update:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
        }

       /// <summary>
       /// Renames application id. The same id is passed as both the new and the before-change key,
       /// so only AppName changes.
       /// </summary>
       public bool ReName(int id,string appName)
        {
            bool isTrans = false;
            try
            {
                BeginTrans(ref isTrans);
                bool r1 = false;
                ClearValuesAndFilter();
                MainTable.SetFldValue("AppId", id, id);
                MainTable.SetFldValue("AppName", appName);

                r1 = MainTable.Update2DB(-1, "AppId", "AppName");
                if (r1 == false)
                {
                    ThrowError(MainTable.ErrInfo);
                }
                // The rename is committed before the log entry is written. If the log write fails,
                // the method returns false even though the new name is already stored.
                r1 = CommitTrans(ref isTrans);
                if (r1 == false)
                {
                    return false;
                }

                ESLogItem item = new ESLogItem(ResourceExternal.LoadResString("6619", "重命名应用系统"), ResourceExternal.ErrMsg("6620", "应用系统重命名为 @",appName)
                , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                r1 = this.sysLogRepo.Add(item);
                if (r1 == false)
                {
                    ThrowError(this.sysLogRepo.ErrInfo);
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplication.Rename:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }

            
        }

        /// <summary>
        /// Checks that the application's AppName and Alias would not clash with the alternate keys
        /// of other rows. The before-change values are supplied along with the new ones.
        /// </summary>
        public bool CheckUnique(ref string msg, cESApplication app)
        {
            try
            {
                ClearValuesAndFilter();
                MainTable.SetFldValue("AppName", app.AppName, app._AppNameBeforeChange);
                MainTable.SetFldValue("Alias", app.Alias, app._AliasBeforeChange);
                if (!MainTable.CheckUnique())
                {
                    // msg receives the table's error description for display, and the full error
                    // is also recorded on this repo.
                    msg = MainTable.ErrDescription;
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.CheckUnique:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// Backs up the application's database into path. For database "App1" the file is
        /// "ESDBBak_", a 14-digit local timestamp, "_App1" and .bak on SQL Server or .dmp
        /// otherwise.
        /// </summary>
        public bool Backup(int appId, string path)
        {
            try
            {
                var db = GetDBNameByAppId(appId);
                if (string.IsNullOrEmpty(db))
                {
                    // GetDBNameByAppId has already recorded why no name was found, so the method
                    // returns false with that error.
                    return false;
                }
                var tool = this.sysSettingRepo.GetDBManageTool();
                if (this.dbManager.BackupDB(db, path, "ESDBBak_" + System.DateTime.Now.ToString("yyyyMMddHHmmss") + "_" + db + (this.dbManager.DBMSType2 == CLDBCommon.DBMSTypes.SQLServer ? ".bak" : ".dmp"), this.st, tool, true) == false)
                {
                    ThrowError(this.dbManager.ErrInfo);
                }
                ESLogItem item = new ESLogItem(ResourceExternal.LoadResString("6615", "备份应用系统"), ResourceExternal.ErrMsg("6616", "应用系统 @ 备份成功", db)
                 , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                var r1 = this.sysLogRepo.Add(item);
                if (r1 == false)
                {
                    ThrowError(this.sysLogRepo.ErrInfo);
                }
                // r1 is true here, because a failed log write was thrown above.
                return r1;
            }
            catch (Exception e)
            {
                SetErr("Error in ESApplicationRepo.Backup:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// 恢复系统数据库
        /// </summary>
        /// <param name="path">系统数据库文件备份路径</param>
        /// <returns></returns>
        public bool RestoreSystemDB(string path)
        {
            // Restores the ESSystem catalog itself. A separate settings repo supplies the tool,
            // and a separate database manager is built on a connection state whose db names the
            // DBMS's administrative database.
            ESSysSettingRepo repo = new ESSysSettingRepo();
            repo.Connect(this.st);
            var tool = repo.GetDBManageTool();
            var logState = this.st;
            // SQL Server uses master, Oracle uses SYSDBA and PostgreSQL uses an empty name. Any
            // other DBMS keeps the current db value.
            if (logState.dbmsType == CLDBCommon.DBMSTypes.SQLServer)
            {
                logState.db = "master";
            }
            else
                if (logState.dbmsType == CLDBCommon.DBMSTypes.Oracle)
            {
                logState.db = "SYSDBA";
            }
            else if (logState.dbmsType == CLDBCommon.DBMSTypes.PostgreSQL)
            {
                logState.db = "";
            }

            var dbm = IDBMFactory.CreateIDBM(logState.dbmsType, logState);
            var r = dbm.RestoreDB("ESSystem", System.IO.Path.GetDirectoryName(path), System.IO.Path.GetFileName(path), logState, tool, true);
            if (r == false)
            {
                SetErr(dbm.ErrDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            // ESUpgradeDB.exe runs with no arguments after the catalog restore, and the call waits
            // for it to exit.
            exeName("ESUpgradeDB.exe", true);
            return true;
        }

        /// <summary>
        /// Restores an application database from bakFile and then repeats the set-up steps:
        /// upgrade, stamp the id, rebuild logins, refresh task schedules, log, and rebuild
        /// data-source references. There is no try block, so exceptions from the calls made
        /// directly here reach the caller.
        /// </summary>
        public bool Restore(int id, string bakFile)
        {
            var db = GetDBNameByAppId(id);

            var tool = this.sysSettingRepo.GetDBManageTool();
            // The restore uses this repo's manager and connection state, and the folder and file
            // name are split from bakFile.
            if (this.dbManager.RestoreDB(db, System.IO.Path.GetDirectoryName(bakFile), System.IO.Path.GetFileName(bakFile), this.st, tool, true) == false)
            {
                SetErr(this.dbManager.ErrDescription, CESEnum_ErrType.Customed, "");
                return false;
            }
            // 执行应用库升级
            exeName("ESUpgradeDB.exe", true, db);
            // A restored backup may carry a different id and login list, so both are rewritten for
            // this application.
            if (!SetAppId(db, id))
            {
                return false;
            }

            if (!InitImUserOfApp(db, id))
            {
                return false;
            }
            //恢复自动任务
           
           RestoreAutoTasks(db);

            // The log entry is written before RebuildDataSourceRef. The results of the log write
            // and of RebuildDataSourceRef do not change the true returned below.
            ESLogItem item = new ESLogItem(ResourceExternal.LoadResString("6617", "恢复应用系统"), ResourceExternal.ErrMsg("6618", "应用系统 @ 恢复成功", db)
                 , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            this.sysLogRepo.Add(item);


            //恢复数据引用
            this.RebuildDataSourceRef(db);

            return true;
        }

        /// <summary>
        /// Loads the auto tasks of database db and calls RefreshSche for each enabled one. If
        /// loading fails, the error is recorded and no schedule is refreshed.
        /// </summary>
        private void RestoreAutoTasks(string db)
        {
            var repo = new ESAutoTaskRepo();
            repo.Connect(this.st, db);
            var tasks = repo.GetAll();
            if (tasks == null)
            {
                SetErr(repo.ErrInfo);
                return;
            }
            foreach (var item in tasks)
            {
                if (item.Enable)
                {
                    repo.RefreshSche(item);
                }
            }
        }

        /// <summary>
        /// Starts filePath without the shell, with pars as its argument string, and blocks until it
        /// exits.
        /// </summary>
        private void exeName(string filePath, bool isHide = true, string pars = "")
        {
            Process proc = new Process();
            proc.StartInfo.FileName = filePath;
            proc.StartInfo.UseShellExecute = false;
            proc.StartInfo.RedirectStandardInput = true;//可能接受来自调用程序的输入信息  
            proc.StartInfo.RedirectStandardOutput = false;
            proc.StartInfo.RedirectStandardError = true;//重定向标准错误输出  
            proc.StartInfo.CreateNoWindow = isHide;//不显示程序窗口  
            proc.StartInfo.Arguments = pars;
            proc.Start();
            proc.StandardInput.AutoFlush = true;
            // All of standard error is read before WaitForExit, so a child that fills the
            // redirected error pipe cannot stall both processes. The text read is discarded.
            proc.StandardError.ReadToEnd();
            proc.WaitForExit();
            proc.Close();

        }

        /// <summary>
        /// Runs CheckDataSources and then RestoreDataState on pDB, and stops at the first one that
        /// returns false.
        /// </summary>
        private bool RebuildDataSourceRef(string pDB)
        {
            if (!CheckDataSources(pDB))
            {
                return false;
            }
            if (!RestoreDataState(pDB))
            {
                return false;
            }
            return true;
        }

        private bool CheckDataSources(string pDB)
        {
            try
            {
                // Loads the data sources of pDB. A non-zero ErrNumber on the data-source repo
                // counts as failure, even though the call returns a collection.
                cESDataSources dss = dataSourceRepo.GetAppFDS(pDB);
                if (this.dataSourceRepo.ErrNumber != 0)
                {
                    SetErr(dataSourceRepo.ErrInfo);
                    return false;
                }
                for (int i = 0; i != dss.Count; ++i)
                {
                    // Each data source is passed to CheckValid in turn; its result is not used
                    // here.
                    dataSourceRepo.CheckValid(dss[i]);
                }
                return true;
            }
            catch (Exception e)
            {
                SetErr("Error in ESAppliationRepo.CheckDS:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }

        /// <summary>
        /// Clears the open, checkout and pending state in the restored database so records are not
        /// left marked as in use by sessions from before the restore. All table changes run in one
        /// transaction.
        /// </summary>
        private bool RestoreDataState(string pDB)
        {
            bool isTrans = false;
            try
            {
                BeginTrans(ref isTrans);
                bool r1;
                var tmpTable = SubTable("ES_Tmp");
                // Each of these sub-tables is pointed at pDB before it is cleared and written.
                tmpTable.Connect(st, pDB);
                tmpTable.ClearValuesAndFilter();
                tmpTable.SetFldValue("IfCheckout", 0);
                tmpTable.SetFldValue("CheckoutBy", 0);
                tmpTable.SetFldValue("CheckoutByName", "");
                tmpTable.SetFldValue("CheckoutBySesId", "");
                // Update2DB is given no key field and the four checkout fields, resetting checkout
                // flags, owner id, owner name and session id.
                r1 = tmpTable.Update2DB(-1, "", "IfCheckout,CheckoutBy,CheckoutByName,CheckoutBySesId");
                if (r1 == false)
                {
                    ThrowError(tmpTable.ErrInfo);
                }
                tmpTable = SubTable("ES_RepCase");
                tmpTable.Connect(st, pDB);
                tmpTable.ClearValuesAndFilter();
                // ES_RepCase rows with State -1 are deleted, and the open fields of the remaining
                // rows are then cleared.
                tmpTable.SetFilter("State", -1);
                r1 = tmpTable.Delete();
                if (r1 == false)
                {
                    ThrowError(tmpTable.ErrInfo);
                }
                tmpTable.ClearValuesAndFilter();
                tmpTable.SetFldValue("OpenState", 0);
                tmpTable.SetFldValue("OpenBy", 0);
                tmpTable.SetFldValue("OpenByName", "");
                tmpTable.SetFldValue("OpenBySesId", "");

                r1 = tmpTable.Update2DB(-1, "", "OpenState,OpenBy,OpenByName,OpenBySesId");
                if (r1 == false)
                {
                    ThrowError(tmpTable.ErrInfo);
                }
                tmpTable = SubTable("ES_WorkItem");
                tmpTable.Connect(st, pDB);
                tmpTable.ClearValuesAndFilter();
                // ES_WorkItem rows with State -1 are deleted first. Then every row with State 1 is
                // set back to State 0 with its checkout owner cleared, through UpdateByFilter on
                // those four fields.
                tmpTable.SetFilter("State", -1);
                r1 = tmpTable.Delete();
                if (r1 == false)
                {
                    ThrowError(tmpTable.ErrInfo);
                }
                tmpTable.ClearValuesAndFilter();
                tmpTable.SetFilter("State", 1);
                tmpTable.SetFldValue("State", 0);
                tmpTable.SetFldValue("CheckoutBy", 0);
                tmpTable.SetFldValue("CheckoutByName", "");
                tmpTable.SetFldValue("CheckoutBySesId", "");
                r1 = tmpTable.UpdateByFilter("State,CheckoutBy,CheckoutByName,CheckoutBySesId");
                if (r1 == false)
                {
                    ThrowError(tmpTable.ErrInfo);
                }

                return CommitTrans(ref isTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in ESAppliationRepo.RestoreDataState:" + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isTrans);
            }
           
        }

        /// <summary>
        /// 根据AppId得到对应的数据库名
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public string GetDBNameByAppId(int appId)
        {
            // Returns the Db of application appId, or an empty string with an error recorded. An
            // appId of 0 is rejected before any query.
            string dbName = "";

            try
            {
                if (appId == 0)
                {
                    SetErr("parameter is null", CESEnum_ErrType.Customed, "ESApplication.GetDBNameByAppId");
                    return "";
                }
                ClearValuesAndFilter();
                MainTable.SetFilter("AppId", appId);
                bool bl = MainTable.GetOne("Db");
                if (!bl)
                {
                    ThrowError(MainTable.ErrInfo);
                }
                // A successful read can still return no row, and that case is reported as its own
                // error.
                if (MainTable.RecordNum == 0)
                {
                    SetErr("rs is null", CESEnum_ErrType.Customed, "ESApplication.GetDBNameByAppId");
                    return "";
                }

                dbName = MainTable.GetFldValue<string>("Db", 0);

                return dbName;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESApplicationRepo.GetDBNameByAppId:" + ex.Message, CESEnum_ErrType.Customed, "");
                return "";
            }
        }

	
	}
}
