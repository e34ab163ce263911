/*
 * Keeps the server-side session log (ES_SesLog) and the records that sessions hold in the app
 * database, and handles session start, lookup, token verification, impersonation and termination.
 * Connect must run first: it stores the app database name, connects the base object and only then
 * calls Init_, which registers the main session table and sub-tables bound to that database. Reads
 * go through MainTable filters and _SetInfo, which turns a result row into a CESType_Session.
 * Terminate releases everything a set of sessions holds in several separate transactions, writes
 * an action log, deletes the sessions and appends login statistics.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using ESBasic;
using System.Web;

namespace ESBasic.BO{
    /// <summary>
    /// ESSessionRepo 
    /// </summary>
    public class ESSessionRepo : BOSet
    {
        #region 构造函数

        public ESSessionRepo()
        {
        }

        #endregion
        #region --  Looges Labels --
        /// <summary>
        /// Base number for message and log ids used below: +1 is the BeginOne error, +2 the
        /// Terminate error, and +4, +9, +11, +15 and +26 are log actions chosen in Terminate (for
        /// example +15 gives 55515).
        /// </summary>
        private const int TheBigLabel = 55500;
        #endregion; // TheBigLabel = 55500

        #region --  Constant --

        private enum ErrCode
        {
            /// <summary>
            /// 未设置
            /// </summary>
            Undefined = -1
        };

        #endregion;

        #region --  Variables --
        private CESType_Session m_session = new CESType_Session();
        private string dbAppDb = "";
        /// <summary>
        /// Static map from login type to display text, built once when the type is first used;
        /// _SetInfo indexes it directly, so a LoginType value with no entry here makes the indexer
        /// throw KeyNotFoundException. The WPS entry uses literal text rather than a resource
        /// string.
        /// </summary>
        private static Dictionary<int, string> _dicLoginType = new Dictionary<int, string>
        {
            {(int)CESEnum_LoginType.logPC, ResourceExternal.LoadResString(55516, "客户端")},
            {(int)CESEnum_LoginType.logESWeb, ResourceExternal.LoadResString(55517, "网页")},
            {(int)CESEnum_LoginType.logIESWeb, ResourceExternal.LoadResString(55518, "旧版移动应用")},
            {(int)CESEnum_LoginType.logWx, ResourceExternal.LoadResString(55519, "企业微信")},
            {(int)CESEnum_LoginType.logIOS, ResourceExternal.LoadResString(55520, "IOS")},
            {(int)CESEnum_LoginType.logAndroid, ResourceExternal.LoadResString(55521, "安卓")},
            {(int)CESEnum_LoginType.logWxMp, ResourceExternal.LoadResString(55522, "微信公众号")},
            {(int)CESEnum_LoginType.logDing, ResourceExternal.LoadResString(55523, "钉钉应用")},
			{(int)CESEnum_LoginType.logWxMini, ResourceExternal.LoadResString(55524, "微信小程序")},
            {(int)CESEnum_LoginType.logESBI, ResourceExternal.LoadResString(55525, "勤哲BI")},
			{(int)CESEnum_LoginType.logWpsJsCln, "WPS Addin" },
			{(int)CESEnum_LoginType.logFs, ResourceExternal.LoadResString(55528, "飞书应用")},
        };


        #endregion;

        #region --  Properties --

        #endregion; // L:Properties

        #region --  Init And Connect Setup --

        /// <summary>
        /// Registers the schema: the main table ES_SesLog, read through the view ES_v_SesLog, plus
        /// the sub-tables that Terminate and the impersonation methods use. It depends on dbAppDb
        /// already holding the app database, because every sub-table is bound to that value when it
        /// is added.
        /// </summary>
        protected override void Init_()
        {
            this.SetMainTable("ES_SesLog", "ES_v_SesLog");

            // SesId is the key field, flagged true at the end, with a length of 20; every lookup
            // and update in this class filters on it.
            AddFldInMain("SesId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);

            AddFldInMain("AppId", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInMain("Computer", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("Ip", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            AddFldInMain("BeginTime", ESDataTypes.Date, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInMain("UserLogin", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("UserId", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInMain("UserName", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 300);
            AddFldInMain("AgentId", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInMain("AgentName", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 300);
            AddFldInMain("LastActTime", ESDataTypes.Date, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInMain("ModuName", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("LoginType", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInMain("ServerName", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            // AuthToken has no display name or length and is not copied by _SetInfo; VerifySes
            // reads it separately so that it does not travel inside ordinary session objects.
            AddFldInMain("AuthToken", ESDataTypes.String, "", "", 0);

            // AppName, AppAlias and Db take the extra trailing arguments, unlike the fields above;
            // _SetInfo reads AppName and Db from the result row, and GetList uses Db to reach the
            // user repository.
            AddFldInMain("AppName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("AppAlias", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("Db", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);


            // ES_User is read only to look up a user's name and login for OnBehalf and UnBehalf;
            // like every sub-table here it uses Enum_SaveAction.none and lives in dbAppDb.
            base.AddSubTable("ES_User", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);
            base.AddFldInSub("ES_User", "UserId", ESDataTypes.Int, "", "", 0, true);
            base.AddFldInSub("ES_User", "UserName", ESDataTypes.String);
            base.AddFldInSub("ES_User", "UserLogin", ESDataTypes.String);

            //ES_IdUsed
            base.AddSubTable("ES_IdUsed", "ES_v_IdUsed", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);

            // TheId and StdId are both flagged as key parts and form the alternate key added
            // below, so the same generated id may repeat across different StdId values.
            base.AddFldInSub("ES_IdUsed", "TheId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, true);
            base.AddFldInSub("ES_IdUsed", "StdId", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            base.AddFldInSub("ES_IdUsed", "SesId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            base.AddFldInSub("ES_IdUsed", "RcId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            base.AddFldInSub("ES_IdUsed", "WiId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            base.AddFldInSub("ES_IdUsed", "State", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdUsed", "Prefix", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            base.AddFldInSub("ES_IdUsed", "Prefix_1", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            base.AddFldInSub("ES_IdUsed", "Ymd", ESDataTypes.Date, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdUsed", "Yy", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdUsed", "Mm", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdUsed", "Dd", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

            // Declares TheId plus StdId as the alternate key of ES_IdUsed.
            base.AddAk("ES_IdUsed", "TheId,StdId");

            //ES_IdDel
            base.AddSubTable("ES_IdDel", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);
            // ES_IdDel takes the same id columns as ES_IdUsed; Terminate copies active used ids
            // into it before it deletes them from ES_IdUsed.
            base.AddFldInSub("ES_IdDel", "StdId", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            base.AddFldInSub("ES_IdDel", "TheId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, true);
            base.AddFldInSub("ES_IdDel", "Prefix", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            base.AddFldInSub("ES_IdDel", "Prefix_1", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            base.AddFldInSub("ES_IdDel", "Ymd", ESDataTypes.Date, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdDel", "Yy", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdDel", "Mm", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdDel", "Dd", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_IdDel", "RcId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);

            //ES_RepCase
            base.AddSubTable("ES_RepCase", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);
            base.AddFldInSub("ES_RepCase", "RcId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            base.AddFldInSub("ES_RepCase", "State", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_RepCase", "OpenBySesId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            base.AddFldInSub("ES_RepCase", "OpenState", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_RepCase", "OpenBy", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_RepCase", "OpenByName", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);

            //ES_WorkItem
            base.AddSubTable("ES_WorkItem", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);
            base.AddFldInSub("ES_WorkItem", "WiId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            base.AddFldInSub("ES_WorkItem", "PiId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            base.AddFldInSub("ES_WorkItem", "State", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_WorkItem", "CheckoutBySesId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            base.AddFldInSub("ES_WorkItem", "CheckoutBy", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_WorkItem", "CheckoutByName", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);

            //ES_Tmp
            base.AddSubTable("ES_Tmp", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);
            base.AddFldInSub("ES_Tmp", "RtId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            base.AddFldInSub("ES_Tmp", "IfCheckout", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_Tmp", "CheckOutBy", ESDataTypes.Int, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            base.AddFldInSub("ES_Tmp", "CheckOutByName", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            base.AddFldInSub("ES_Tmp", "CheckoutBySesId", ESDataTypes.String, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            base.AddFldInSub("ES_Tmp", "UpdTime", ESDataTypes.Date, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

            //ES_WfCase
            base.AddSubTable("ES_WfCase", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);
            base.AddFldInSub("ES_WfCase", "PiId", ESDataTypes.String, "", "", 20, true);

            //ES_WiTodo
            base.AddSubTable("ES_WiTodo", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, this.dbAppDb);
            base.AddFldInSub("ES_WiTodo", "WiId", ESDataTypes.String, "", "", 20, true);
        }

        #endregion;

        #region -- Read-Write Control --

        /// <summary>
        /// Maps one MainTable row at rowPos into a new session object and marks it as existing in
        /// the database. AuthToken and AppAlias are not copied. The LoginType integer is cast to
        /// the enum and its description is looked up in _dicLoginType.
        /// </summary>
        private CESType_Session _SetInfo(int rowPos = 0)
        {
            CESType_Session session = new CESType_Session();

            session.ExistsInDB = true;
            session.Id = this.MainTable.GetFldValue<string>("SesId", rowPos);
            session.AppId = this.MainTable.GetFldValue<int>("AppId", rowPos);
            session.Computer = this.MainTable.GetFldValue<string>("Computer", rowPos);
            session.Ip = this.MainTable.GetFldValue<string>("Ip", rowPos);
            session.BeginTime = this.MainTable.GetFldValue<DateTime>("BeginTime", rowPos);
            session.UserLogin = this.MainTable.GetFldValue<string>("UserLogin", rowPos);
            session.UserId = this.MainTable.GetFldValue<int>("UserId", rowPos);
            session.UserName = this.MainTable.GetFldValue<string>("UserName", rowPos);
            session.AgentId = this.MainTable.GetFldValue<int>("AgentId", rowPos);
            session.AgentName = this.MainTable.GetFldValue<string>("AgentName", rowPos);
            session.LastActTime = this.MainTable.GetFldValue<DateTime>("LastActTime", rowPos);
            session.ModuName = this.MainTable.GetFldValue<string>("ModuName", rowPos);
            session.LoginType = (CESEnum_LoginType)this.MainTable.GetFldValue<int>("LoginType", rowPos);
            // Direct dictionary indexing: a login type missing from the map throws here and aborts
            // the whole read for that row.
            session.LoginTypeDesc = _dicLoginType[(int)session.LoginType];
            session.AppName = this.MainTable.GetFldValue<string>("AppName", rowPos);
            session.Db = this.MainTable.GetFldValue<string>("Db", rowPos);
            session.ServerName = this.MainTable.GetFldValue<string>("ServerName", rowPos);
            return session;
        }

        /// <summary>
        /// No extra mapping happens here; session objects are built by _SetInfo instead.
        /// </summary>
        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }

        #endregion;

        #region;

        /// <summary>
        /// Sets up the object for use; call it before any other method, since Init_ only runs from
        /// here.
        /// </summary>
        public void Connect(CESTypeConnState st)
        {
            // Must be assigned before Init_ below, otherwise the sub-tables would be bound to the
            // field's initial value instead of st.db.
            dbAppDb = st.db;

            // The main session table is opened against the ESSystem database, separate from the
            // app database held in dbAppDb.
            this.Connect(st, "ESSystem", "");

            this.Init_();
            this._ConnectTablesToDba();
        }

        /// <summary>
        /// Returns the session whose id is sesId, or null both when the read fails and when no row
        /// matches.
        /// </summary>
        public CESType_Session GetOne(string sesId)
        {
            // Clears values and filters left behind by earlier calls, because MainTable is shared
            // by every method on this object.
            this.MainTable.ClearValuesAndFilter();
            this.MainTable.SetFilter("SesId", sesId);
            bool ok = this.GetOne();
            if (!ok)
            {
                return null;
            }
            if (this.MainTable.RecordNum == 0)
            {
                return null;
            }
            else
            {
                CESType_Session ses = this._SetInfo(0);
                return ses;
            }
        }

        /// <summary>
        /// Checks a session token string and fills login and permission data for it. The string
        /// must have at least three colon-separated parts: part 1 is the session id and part 2 is
        /// the SM3 hash of the stored AuthToken. loginOk is set true only at the very end, so every
        /// early return hands back an object without that flag set.
        /// </summary>
        public CESTypeConnState_LoginInfo VerifySes(string ses)
        {
            CESTypeConnState_LoginInfo loginInfo = new CESTypeConnState_LoginInfo();

            // With fewer than three parts, indexing the Split result throws
            // IndexOutOfRangeException before any database access.
            var sesId = ses.Split(':')[1];
            var tokenHash = ses.Split(':')[2];

            this.MainTable.ClearValuesAndFilter();
            this.MainTable.SetFilter("SesId", sesId);
            bool ok = this.GetOne();
            if (!ok)
            {
                return loginInfo;
            }
            if (this.MainTable.RecordNum == 0)
            {
                return loginInfo;
            }

            var session = this._SetInfo(0);
            session.AuthToken = this.MainTable.GetFldValue<string>("AuthToken", 0);
            // Verification fails when the stored token is empty or its SM3 hash differs from the
            // supplied hash; the error text does not say which of the two happened.
            if (string.IsNullOrEmpty(session.AuthToken) || tokenHash != DBHelper.SM3(session.AuthToken)) {
                base.m_err.SetError(-1, "ses not exists", "", CESEnum_ErrType.Customed);
                return loginInfo;
            }

            loginInfo.appId = session.AppId;
            loginInfo.sesId = session.Id;
            loginInfo.userId = session.UserId;
            loginInfo.userName = session.UserName;
            loginInfo.userLogin = session.UserLogin;
            loginInfo.appName = session.AppName;
            loginInfo.loginType = session.LoginType;

            
            // Loads the session's user from the app database to copy that user's administrative
            // flags and department data.
            var repoUser = new ESUserRepo();
            repoUser.Connect(this.st, dbAppDb);

            var u = repoUser.GetOne(session.UserId);
            if (u == null)
            {
                // On a missing user the repository's error is passed on, and loginInfo keeps the
                // session fields already filled above.
                base.m_err.SetError(repoUser.ErrInfo);
                return loginInfo;
            }

            // The app number is always set to Web here, whatever LoginType the session row holds.
            loginInfo.appNo = (int)CESEnum_AppNo.Web;
            loginInfo.isAdmin = u.IsAdministrator;
            loginInfo.isDeptAdmin = u.IsDeptAdmin;
            loginInfo.isProcessAdmin = u.IsProcAdmin;
            loginInfo.isAuthAdmin = u.IsAuthAdmin;
            loginInfo.isDesigner = u.IsDesigner;
            loginInfo.isNoticeAdmin = u.IsNoticeAdmin;
            loginInfo.isLogAdmin = u.IsLogAdmin;
            loginInfo.isNfsAdmin = u.IsNfsAdmin;
            loginInfo.isDeptNfsAdmin = u.IsDeptNfsAdmin;
            loginInfo.isAIUser = u.IsAIUser;
            loginInfo.chargeDeptId = u.ChargeDeptIds;
            loginInfo.deptName = u.DeptName;
            loginInfo.chargeUserName = u.Name;
            loginInfo.userLinkId = u.LinkId;
            loginInfo.loginOk = true;
            return loginInfo;
        }

        /// <summary>
        /// Lists sessions keyed by id, across all apps when appId is 0 or for one app otherwise.
        /// Returns null if the read fails. For one app it also adds each user's department path and
        /// role names.
        /// </summary>
        public ESSessions GetList(int appId = 0)
        {
            ESSessions sessions = new ESSessions();

            // Only the filter is cleared here, not the values, unlike GetOne.
            this.MainTable.ClearFilter();
            if (appId != 0)
            {
                this.MainTable.SetFilter("AppId", appId);
            }
            bool ok = base.GetList();
            if (!ok)
            {
                return null;
            }
            else
            {
                CESType_Session session;
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    session = this._SetInfo(i);
                    sessions.Add(session.Id, session);
                }
            }

            // Enrichment runs only for a single app, so every session shares one app database and
            // the first session's Db is used to connect the user repository.
            if (appId != 0 && sessions.Count > 0) {
                var st = this.st;
                st.db = sessions[0].Db;
                var repo = new ESUserRepo();
                repo.Connect(st);
                // Distinct user ids are joined with commas; for example sessions of users 3, 3 and
                // 8 request "3,8".
                var users = repo.GetUserInfos(string.Join(",", sessions.Select(s => s.UserId).Distinct()));

                for (int i = 0; i < sessions.Count; i++)
                {
                    // Sessions whose user is not found keep empty department and role fields
                    // instead of failing the list.
                    if (users.ContainsId(sessions[i].UserId)) {
                        sessions[i].DeptFullName = users.ItemById(sessions[i].UserId).DeptFullName;
                        sessions[i].RoleNames = users.ItemById(sessions[i].UserId).RoleNames;
                    }
                   
                }
            }

            return sessions;
        }

        /// <summary>
        /// True only when the read succeeds and exactly one row matches; zero or several matches
        /// give false.
        /// </summary>
        public bool CheckSesIdExists(string sesId)
        {
            this.MainTable.SetFilter("SesId", sesId);
            return this.GetOne(true, "", "", true, false) && MainTable.RecordNum == 1;
        }

        /// <summary>
        /// Switches session sesId to act as user clientId: the current user is kept in AgentId and
        /// AgentName, and the user fields take the client's identity. Returns false if the client
        /// is not in ES_User or the update fails.
        /// </summary>
        public bool OnBehalf(string sesId, int clientId)
        {
            // 找到要冒充的用户
            BOTable t0 = base.SubTable("ES_User");
            t0.ClearFilter();
            t0.SetFilter("UserId", clientId);
            // The client must exist in the app database's ES_User table; its name and login are
            // copied from the row found.
            if (!t0.GetOne(""))
            {
                base.SetErr(t0.ErrInfo);
                return false;
            }

            string clientName = t0.GetFldText("UserName", 0);
            string clientLogin = t0.GetFldText("UserLogin", 0);

            bool isLocalTrans = false;

            try
            {
                this.MainTable.ClearValues();
                this.MainTable.SetFldValue("SesId", sesId, sesId);
                // AgentId and AgentName receive the text UserId and UserName marked plainText
                // rather than literal values, so the session's own current user columns are meant
                // to move into the agent fields before UserId and UserName are overwritten below;
                // UnBehalf later reads AgentId back to restore that user.
                this.MainTable.SetFldValue("AgentId", "UserId", valueState: Enum_FldValueState.plainText);
                this.MainTable.SetFldValue("AgentName", "UserName", valueState: Enum_FldValueState.plainText);
                this.MainTable.SetFldValue("UserId", clientId);
                this.MainTable.SetFldValue("UserName", clientName);
                this.MainTable.SetFldValue("UserLogin", clientLogin);

                // The transaction is opened only after the values are staged; isLocalTrans records
                // whether this call owns it, so EndTrans in the finally block closes only a
                // transaction started here.
                this.BeginTrans(ref isLocalTrans);
                // Only the five listed columns are written, for the row whose key is sesId; other
                // session columns stay as they are.
                if (!this.MainTable.Update2DB(-1, "", "AgentId,AgentName,UserId,UserName,UserLogin"))
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }

                return this.CommitTrans(ref isLocalTrans);
            }
            finally
            {
                this.EndTrans(isLocalTrans);
            }
        }

        /// <summary>
        /// Reverses OnBehalf: reads AgentId from the session, looks that user up in ES_User,
        /// restores the user fields and clears both agent fields. Returns false if the session or
        /// the user cannot be read.
        /// </summary>
        public bool UnBehalf(string sesId)
        {
            this.MainTable.ClearValuesAndFilter();
            this.MainTable.SetFilter("SesId", sesId);
            // Only AgentId and AgentName are fetched; if no impersonation is active, AgentId is
            // read as whatever the row holds, and that value is looked up as the user.
            if (!this.MainTable.GetOne("AgentId,AgentName"))
            {
                return false;
            }

            int agUserId = this.MainTable.GetFldValue<int>("AgentId");

            // 找到本人
            BOTable t0 = base.SubTable("ES_User");
            t0.ClearFilter();
            t0.SetFilter("UserId", agUserId);
            if (!t0.GetOne(""))
            {
                base.SetErr(t0.ErrInfo);
                return false;
            }

            string clientName = t0.GetFldText("UserName", 0);
            string clientLogin = t0.GetFldText("UserLogin", 0);

            bool isLocalTrans = false;

            try
            {
                this.MainTable.ClearValues();
                this.MainTable.SetFldValue("SesId", sesId, sesId);
                // Null values clear the agent columns so that the session no longer counts as
                // impersonating.
                this.MainTable.SetFldValue("AgentId", null);
                this.MainTable.SetFldValue("AgentName", null);
                this.MainTable.SetFldValue("UserId", agUserId);
                this.MainTable.SetFldValue("UserName", clientName);
                this.MainTable.SetFldValue("UserLogin", clientLogin);

                this.BeginTrans(ref isLocalTrans);
                if (!this.MainTable.Update2DB(-1, "", "AgentId,AgentName,UserId,UserName,UserLogin"))
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }

                return this.CommitTrans(ref isLocalTrans);
            }
            finally
            {
                this.EndTrans(isLocalTrans);
            }
        }

        /// <summary>
        /// Ends the sessions in the comma-separated list sesIds, releasing everything they hold.
        /// Each stage commits on its own transaction, so if a later stage throws, only that stage
        /// is rolled back and earlier stages stay committed. The return value is the commit result
        /// of the session deletion; a failure sets error TheBigLabel+2 and returns false.
        /// </summary>
        public bool Terminate(string sesIds, string mark = "")
        {
            // An empty list is treated as success and changes nothing.
            if (string.IsNullOrEmpty(sesIds))
            {
                return true;
            }
            bool isLocalTrans = false;

            try
            {
                #region -- READ --

                // Shared-document handling is on only when a share-doc setting exists and enables
                // it; otherwise report cases are simply released.
                var useShareDoc = false;
                var svSetting = new ESSysSettingRepo();
                svSetting.Connect(st);
                var ssd = svSetting.GetShareDocSetting();
                if (ssd != null)
                {
                    useShareDoc = ssd.UseShareDoc;
                }

                BOTable t0 = null;
                string repIds = "";
                string repCheckinedIds = "";
                string repId = "";
                // Holds, per report case id, the state returned by a check-in that left the
                // document open to another holder; the final report-case update uses it to hand
                // the document over instead of closing it.
                var repCheckined = new Dictionary<string, ESShareDocState>();
                var repo = new ESShareDocRepo();
                repo.Connect(this.st, dbAppDb);

                #endregion;

                this.BeginTrans(ref isLocalTrans);

                #region delete repcase

                t0 = base.SubTable("ES_RepCase");
                // Selects report cases opened by any of the terminating sessions.
                t0.SetFilterIn("OpenBySesId", sesIds);
                if (!t0.GetList(false, "RcId,State,OpenState,OpenBySesId"))
                {
                    this.ThrowError(t0.ErrInfo);
                }
                if (t0.RecordNum > 0)
                {
                    for (int i = 0; i < t0.RecordNum; i++)
                    {
                        repId = t0.GetFldValue<string>("RcId", i);
                        // State -1 marks a case that is deleted outright; every other case is kept
                        // and only released later, in the report-case update stage.
                        if (t0.GetFldValue<int>("State", i) == -1)
                        {
                            Pubfunc.f_appItemToList(repId, ref repIds);
                        }
                        else
                        {
                            Pubfunc.f_appItemToList(repId, ref repCheckinedIds);
                            // A shared-editing document is checked in for this session; if the
                            // returned state still names a holder (OpenBy not 0), that holder is
                            // remembered so the case stays open for them.
                            if (useShareDoc && t0.GetFldValue<int>("OpenState", i) == (int)ESEnum.CESEnum_DocumentOpenState.ShareEditing)
                            {
                                var state = repo.CheckIn(repId, t0.GetFldValue<string>("OpenBySesId", i), sesIds);
                                if (state.OpenBy != 0)
                                {
                                    repCheckined.Add(repId, state);
                                }
                            }
                        }
                    }
                    // Cases to delete are removed one RcId at a time.
                    if (!string.IsNullOrEmpty(repIds))
                    {
                        foreach (string strRepId in repIds.Split(','))
                        {
                            t0 = base.SubTable("ES_RepCase");
                            t0.ClearValuesAndFilter();
                            t0.SetFilter("RcId", strRepId);
                            if (!t0.Delete())
                            {
                                this.ThrowError(t0.ErrInfo);
                            }
                        }
                    }
                }

                // Commits the report-case stage before the work-item stage opens its own
                // transaction.
                this.CommitTrans(ref isLocalTrans);

                #endregion;

                #region del wi

                this.BeginTrans(ref isLocalTrans);

                string wiIds = "";
                string wiCheckoutedIds = "";
                string piIds = "";
                string wiId = "";
                t0 = base.SubTable("ES_WorkItem");
                t0.ClearValuesAndFilter();
                // Work items checked out by the terminating sessions are handled in the same way:
                // State -1 items are deleted together with their to-do rows and workflow cases,
                // and the others are only released in a later stage.
                t0.SetFilterIn("CheckOutBySesId", sesIds);
                if (!t0.GetList(false, "WiId,PiId,State"))
                {
                    this.ThrowError(t0.ErrInfo);
                }
                if (t0.RecordNum > 0)
                {
                    for (int i = 0; i < t0.RecordNum; i++)
                    {
                        wiId = t0.GetFldValue<string>("WiId", i);
                        if (t0.GetFldValue<int>("State", i) == -1)
                        {
                            Pubfunc.f_appItemToList(wiId, ref wiIds);
                            Pubfunc.f_appItemToList(t0.GetFldValue<string>("PiId", i), ref piIds);
                        }
                        else
                        {
                            Pubfunc.f_appItemToList(wiId, ref wiCheckoutedIds);
                        }
                    }
                    // To-do rows are deleted before the work items that they reference.
                    if (!string.IsNullOrEmpty(wiIds))
                    {
                        t0 = base.SubTable("ES_WiTodo");
                        t0.ClearValuesAndFilter();
                        t0.SetFilterIn("WiId", wiIds);
                        if (!t0.Delete())
                        {
                            this.ThrowError(t0.ErrInfo);
                        }

                        t0 = base.SubTable("ES_WorkItem");
                        foreach (string strWiId in wiIds.Split(','))
                        {
                            t0.ClearValuesAndFilter();
                            t0.SetFilterIn("WiId", strWiId);
                            if (!t0.Delete())
                            {
                                this.ThrowError(t0.ErrInfo);
                            }
                        }
                    }
                    // Workflow cases of the deleted work items are removed by their PiId,
                    // collected in the loop above.
                    if (!string.IsNullOrEmpty(piIds))
                    {
                        t0 = base.SubTable("ES_WfCase");
                        t0.ClearValuesAndFilter();
                        t0.SetFilterIn("PiId", piIds);
                        if (!t0.Delete())
                        {
                            this.ThrowError(t0.ErrInfo);
                        }
                    }
                }

                this.CommitTrans(ref isLocalTrans);

                #endregion;

                #region del idUsed

                // Id reservations: active used ids of these sessions are copied into ES_IdDel and
                // then removed from ES_IdUsed.
                this.BeginTrans(ref isLocalTrans);

                this.ClearValuesAndFilter();
                BOTable t1 = base.SubTable("ES_IdUsed");
                t1.SetFilterIn("SesId", sesIds);
                t1.SetFilter("State", (int)ESEnum.CESEnum_IdUsedStates.Aactive);
                if (!t1.GetList(false))
                {
                    this.ThrowError(t1.ErrInfo);
                }
                if (t1.RecordNum > 0)
                {
                    // Each used-id row at position i fills row i of ES_IdDel, and a single Add2DB
                    // then inserts all of them.
                    t0 = base.SubTable("ES_IdDel");
                    for (int i = 0; i < t1.RecordNum; i++)
                    {
                        t0.SetFldValue("TheId", t1.GetFldValue<string>("TheId", i), i);
                        t0.SetFldValue("StdId", t1.GetFldValue<int>("StdId", i), i);
                        t0.SetFldValue("Prefix", t1.GetFldValue<string>("Prefix", i), i);
                        t0.SetFldValue("Prefix_1", t1.GetFldValue<string>("Prefix_1", i), i);
                        t0.SetFldValue("Ymd", t1.GetFldValue<DateTime>("Ymd", i), i);
                        t0.SetFldValue("yy", t1.GetFldValue<int>("yy", i), i);
                        t0.SetFldValue("mm", t1.GetFldValue<int>("mm", i), i);
                        t0.SetFldValue("dd", t1.GetFldValue<int>("dd", i), i);
                    }
                    if (!t0.Add2DB())
                    {
                        this.ThrowError(t0.ErrInfo);
                    }

                    int rCount = t1.RecordNum;
                    // Rows are deleted from the last position down, so a removal does not shift
                    // the positions of rows not yet deleted.
                    for (int i = rCount - 1; i >= 0; i--)
                    {
                        if (!t1.Delete(false, i))
                        {
                            this.ThrowError(t1.ErrInfo);
                        }
                    }
                }
                t1.ClearValuesAndFilter();
                t1.SetFilterIn("SesId", sesIds);
                t1.SetFilter("State", (int)ESEnum.CESEnum_IdUsedStates.RepCaseUsed);
                t1.SetFldValue("State", 2);

                #endregion;

                this.CommitTrans(ref isLocalTrans);

                // Runs outside any transaction: other open shared-editing documents of these
                // sessions are checked in, their report ids are merged into repCheckinedIds, and
                // states that leave a holder are added to repCheckined.
                if (useShareDoc)
                {
                    var sIds = repo.CheckInBySesIds(sesIds, ref repCheckined);
                    if (!string.IsNullOrEmpty(sIds))
                    {
                        Pubfunc.f_mergeSet(sIds, ref repCheckinedIds);
                    }
                    repo.ClearUpdStack();
                }

                #region upd repcase

                // Releases the kept report cases: a case with a remaining holder in repCheckined
                // stays ShareEditing under that holder; every other case is reset to NotOpen with
                // empty holder fields.
                this.BeginTrans(ref isLocalTrans);

                if (!string.IsNullOrEmpty(repCheckinedIds))
                {
                    t0 = base.SubTable("ES_RepCase");
                    foreach (string strRepId in repCheckinedIds.Split(','))
                    {
                        t0.ClearValuesAndFilter();
                        t0.SetFilter("RcId", strRepId);
                        if (useShareDoc && repCheckined.ContainsKey(strRepId))
                        {
                            var state = repCheckined[strRepId];
                            t0.SetFldValue("OpenState", (int)ESEnum.CESEnum_DocumentOpenState.ShareEditing);
                            t0.SetFldValue("OpenBy", state.OpenBy);
                            t0.SetFldValue("OpenByName", state.OpenByName);
                            t0.SetFldValue("OpenBySesId", state.SesId);
                        }
                        else
                        {
                            t0.SetFldValue("OpenState", (int)ESEnum.CESEnum_DocumentOpenState.NotOpen);
                            t0.SetFldValue("OpenBy", 0);
                            t0.SetFldValue("OpenByName", "");
                            t0.SetFldValue("OpenBySesId", "");
                        }
                        if (!t0.UpdateByFilter("OpenState,OpenBy,OpenByName,OpenBySesId"))
                        {
                            this.ThrowError(t0.ErrInfo);
                        }
                    }
                }

                this.CommitTrans(ref isLocalTrans);

                #endregion;

                #region upd workitem

                // Kept work items go back to the waiting state, and their checkout fields are
                // cleared.
                this.BeginTrans(ref isLocalTrans);

                if (!string.IsNullOrEmpty(wiCheckoutedIds))
                {
                    t0 = base.SubTable("ES_WorkItem");
                    foreach (string strWiId in wiCheckoutedIds.Split(','))
                    {
                        t0.ClearValuesAndFilter();
                        t0.SetFilterIn("WiId", strWiId);
                        t0.SetFldValue("state", (int)CESEnum_wiState.wiState_Wait);
                        t0.SetFldValue("checkOutBy", 0);
                        t0.SetFldValue("checkOutByName", "");
                        t0.SetFldValue("checkOutBySesId", "");
                        if (!t0.UpdateByFilter("state,checkOutBy,checkOutByName,checkOutBySesId"))
                        {
                            this.ThrowError(t0.ErrInfo);
                        }
                    }
                }

                this.CommitTrans(ref isLocalTrans);

                #endregion;

                #region upd tmp

                // Templates checked out by these sessions are released one RtId at a time. This
                // stage has no commit of its own; it is committed together with the log entry
                // below.
                this.BeginTrans(ref isLocalTrans);

                t0 = base.SubTable("ES_Tmp");
                t0.ClearValuesAndFilter();
                t0.SetFilter("IfCheckout", (int)ESEnum.CESEnum_YesOrNot.Yes);
                t0.SetFilterIn("checkoutBySesId", sesIds);
                t0.GetList(false, "RtId");
                if (t0.RecordNum > 0)
                {
                    // LinkFldValue joins the RtId values of every fetched row into one list, which
                    // is split again to update each template.
                    string rtIds = t0.LinkFldValue("RtId", "");
                    foreach (string rtId in rtIds.Split(','))
                    {
                        t0.ClearValuesAndFilter();
                        t0.SetFilterIn("RtId", rtId);
                        t0.SetFldValue("IfCheckout", (int)ESEnum.CESEnum_YesOrNot.No);
                        t0.SetFldValue("CheckoutBy", null, 0, false, null, Enum_FldValueState.isNull);
                        t0.SetFldValue("checkOutByName", "", 0, false, null, Enum_FldValueState.isNull);
                        t0.SetFldValue("checkOutBySesId", "");
                        if (!t0.UpdateByFilter("IfCheckout,checkOutBy,checkOutByName,checkOutBySesId"))
                        {
                            this.ThrowError(t0.ErrInfo);
                        }
                    }
                }

                #endregion;

                #region _LogAction

                // Chooses the log message id: the default is TheBigLabel+4 (55504) for a user
                // ending their own single session.
                int logId = TheBigLabel + 4;

                string[] sess = sesIds.Split(',');
                string detail = "";

                // Ending several sessions, or any session other than the caller's, logs
                // TheBigLabel+15 and lists each ended session ordered by LastActTime.
                if (sess.Length > 1 || sesIds != this.m_oConnState.loginInfo.sesId)
                {
                    logId = TheBigLabel + 15;
                    this.MainTable.ClearValuesAndFilter();
                    this.MainTable.SetFilterIn("SesId", sesIds);
                    if (!this.MainTable.GetList(false, "SesId,UserName,LoginType,LastActTime,BeginTime", "LastActTime"))
                    {
                        this.ThrowError(this.MainTable.ErrInfo);
                    }
                    string temp = "";
                    for (int i = 0; i < this.MainTable.RecordNum; i++)
                    {
                        var loginType = (CESEnum_LoginType)this.MainTable.GetFldValue<int>("LoginType", i);
                        // Each entry is "user, login type, last activity, session id, begin time";
                        // Substring(3) drops the first three characters of the enum name, so
                        // logAndroid is shown as Android.
                        temp = string.Format("{0}, {1}, {2}, {3}, {4}"
                            , this.MainTable.GetFldValue<string>("UserName", i)
                            , loginType.ToString().Substring(3)
                            , this.MainTable.GetFldValue<DateTime>("LastActTime", i)
                            , this.MainTable.GetFldValue<string>("SesId", i)
                            , this.MainTable.GetFldValue<DateTime>("BeginTime", i)
                            );
                        Pubfunc.f_appItemToList(temp, ref detail, ";\n", true);

                    }
                }
                else
                {
                    // For the caller's own session the id depends on the calling app: AdminConsole
                    // 55504, ExcelClient 55509, Web 55511, MiviBex 55526, and any other app keeps
                    // 55504.
                    switch ((CESEnum_AppNo)this.m_oConnState.loginInfo.appNo)
                    {
                        case CESEnum_AppNo.AdminConsole:
                            logId = TheBigLabel + 4;
                            break;
                        case CESEnum_AppNo.ExcelClient:
                            logId = TheBigLabel + 9;
                            break;
                        case CESEnum_AppNo.Web:
                            logId = TheBigLabel + 11;
                            break;
                        case CESEnum_AppNo.MiviBex:
                            logId = TheBigLabel + 26;
                            break;
                    }
                    detail = this.GetErrMsg(1706) + "[" + this.m_oConnState.loginInfo.userName + "]" 
                        + this.GetErrMsg(logId) + (logId == TheBigLabel + 15 ? "-" + this.m_oConnState.loginInfo.appNo.ToString() : "") ;
                }
                // An optional caller note is appended in brackets, for example " [timeout]".
                if (!string.IsNullOrEmpty(mark))
                {
                    detail += " [" + mark + "]";
                }
                // The entry is written to the app database in the same transaction as the template
                // stage, which commits next.
                this.LogAction(logId, detail, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, this.dbAppDb);

                this.CommitTrans(ref isLocalTrans);

                #endregion;

                #region del ses

                // Session rows are removed last, after everything that referenced them has been
                // released.
                this.BeginTrans(ref isLocalTrans);

                this.MainTable.ClearValuesAndFilter();
                this.MainTable.SetFilterIn("SesId", sesIds);
                if (!this.MainTable.Delete())
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }

                // This commit's outcome is what the method returns; the statistics stage below
                // does not change it.
                bool result = this.CommitTrans(ref isLocalTrans);

                #endregion;

                #region - add login stats -

                // Appends one statistics row with AppId 0 holding the total number of remaining
                // sessions, then one row per AppId. For example, 3 sessions in app 5 and 2 in app
                // 7 give rows (0, 5), (5, 3) and (7, 2).
                this.BeginTrans(ref isLocalTrans);
                // The SQL Server form is the default; Oracle, MySQL and Dameng get their own date
                // syntax, and the counting runs after the terminated sessions were deleted.
                var strSql = "INSERT ES_LoginStats(AppId, LogTime, LogDate, SesNumber) SELECT 0, getdate(), CONVERT(nvarchar(10),GETDATE(),120), COUNT(*) FROM ES_SesLog WITH(NOLOCK)";
                if (this.dba.DBMSType == DBMSTypes.Oracle)
                {
                    strSql = "INSERT ES_LoginStats(AppId, LogTime, LogDate, SesNumber) SELECT 0, getdate(), to_char(getdate(),'yyyy-mm-dd'), COUNT(*) FROM ES_SesLog";
                }
                else if (this.dba.DBMSType == DBMSTypes.MySql || this.dba.DBMSType == DBMSTypes.Dameng)
                {
                    strSql = "INSERT INTO ES_LoginStats(AppId, LogTime, LogDate, SesNumber) SELECT 0, now(), to_char(now(),'yyyy-mm-dd'), COUNT(*) FROM ES_SesLog";
                }
                this.dba.ExecSql(ref strSql);

                strSql = "INSERT ES_LoginStats(AppId, LogTime, LogDate, SesNumber) SELECT AppId, getdate(), CONVERT(nvarchar(10),GETDATE(),120), COUNT(*) FROM ES_SesLog WITH(NOLOCK) group by AppId";
                if (this.dba.DBMSType == DBMSTypes.Oracle)
                {
                    strSql = "INSERT ES_LoginStats(AppId, LogTime, LogDate, SesNumber) SELECT AppId, getdate(), to_char(getdate(),'yyyy-mm-dd'), COUNT(*) FROM ES_SesLog group by AppId";
                }
                else if (this.dba.DBMSType == DBMSTypes.MySql || this.dba.DBMSType == DBMSTypes.Dameng)
                {
                    strSql = "INSERT INTO ES_LoginStats(AppId, LogTime, LogDate, SesNumber) SELECT AppId, now(), to_char(now(),'yyyy-mm-dd'), COUNT(*) FROM ES_SesLog group by AppId";
                }
                this.dba.ExecSql(ref strSql);
                this.CommitTrans(ref isLocalTrans);

                #endregion;

                return result;

            }
            catch (Exception err)
            {
                // Records the message, then rolls back only the stage in progress; any stage
                // already committed stays in effect.
                this.SetErr(TheBigLabel + 2, err.Message);
                this.RollbackTrans(ref isLocalTrans);
            }
            finally
            {
                this.EndTrans(isLocalTrans);
            }

            return false;
        }

        /// <summary>
        /// Creates a session row through the ES_p_newSession stored procedure and returns the id
        /// that it produces, or an empty string on error (error id TheBigLabel+1).
        /// </summary>
        public string BeginOne(CESType_Session ses)
        {
            try
            {
                CLDBCommon.cESParams parsAdd = new CLDBCommon.cESParams();
                // The call syntax depends on the database: a plain procedure call by default,
                // parentheses for Oracle, ODBC call braces for MySQL, and explicit parameter casts
                // for Dameng.
                string s = "ES_p_newSession ?,?,?,?,?,?,?,?,?";
                if (this.dba.DBMSType == DBMSTypes.Oracle)
                {
                    s = "ES_p_newSession (?,?,?,?,?,?,?,?,?)";
                }
                else if (this.dba.DBMSType == DBMSTypes.MySql)
                {
                    s = "{call ES_p_newSession (?,?,?,?,?,?,?,?,?)}";
                }
                else if (this.dba.DBMSType == DBMSTypes.Dameng)
                {
                    s = $"call ES_p_newSession (?::nvarchar,?::nvarchar,?::nvarchar,?::int,?::int,?::nvarchar,?::nvarchar,?::datetime,?::nvarchar)";
                }
                // The nine parameters are positional and must stay in this order to match the nine
                // placeholders in the call text.
                parsAdd.SetText(0, "computer", ses.Computer, false, false);
                parsAdd.SetText(1, "ip", ses.Ip, false, false);
                parsAdd.SetText(2, "appDb", ses.Db, false, false);
                parsAdd.SetInt(3, "userId", ses.UserId, false);
                parsAdd.SetInt(4, "LoginType", (int)ses.LoginType, false);
                parsAdd.SetText(5, "OpenId", ses.OpenId, false, false);
                parsAdd.SetText(6, "AuthToken", ses.AuthToken, false, false);
                parsAdd.SetDate(7, "AuthTokenExpire", ses.AuthTokenExpire, false);
                parsAdd.SetText(8, "ServerName", ses.ServerName, false, false);
                // The new session id is read as the text of the first field returned by the
                // procedure.
                var ss = this.dba.ExecQuery(s, parsAdd);
                return ss.get_fieldsText(0);
            }
            catch (Exception err)
            {
                this.SetErr(TheBigLabel + 1, err.Message);
                return "";
            }
        }

        #endregion;
    }
}
