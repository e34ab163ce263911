/*
 * Handles the server side of a web session. After login, it loads the user, copies role flags and
 * the feature value from CacheHelper.GetAaInfo onto the connection state, and can write a log
 * entry. Each data access goes through a repository connected with the same state just before use.
 * On logout it can refill the state from a stored session for static connections, then ends the
 * session, deletes the work folder, clears the user cache and notifies the client, swallowing any
 * failure.
 */
using System;
using System.Web;
using System.IO;

namespace EsWeb.Utility.ESWebCore
{
    public class WebCore
    {
        /// <summary>
        /// Does nothing for static connections. Otherwise it ends the session on the server, drops
        /// the cached database accessor and sends a logout message; a failure silently skips the
        /// remaining steps, and localDba is closed in every case.
        /// </summary>
        private static void TerminateSession(CESTypeConnState st, CLDBCommon.IDBAccessor localDba, string mark = "")
        {
            if (cESM.IsStaticConn(st))
            {
                return;
            }
            try
            {
                cESM esm = new cESM();
                esm.Connect(st, "", "");
                esm.TerminateSession(st.loginInfo.sesId, mark);
                DBHelper.RemoveDba(st);
                Util.SendESMsg(st, CESEnum_IMesop.esopLogout);
            }
            catch { }
            finally
            {
                try
                {
                    if (localDba != null)
                    {
                        localDba.CloseConn();
                    }
                }
                catch { }
            }
        }
        /// <summary>
        /// Passes the filters straight to the repository and throws with the repository's error
        /// text when it returns null, so callers never receive null.
        /// </summary>
        public static ESUsers GetUsers(CESTypeConnState st, string roleName = "", int roleId = 0, int uType = -1, string deptIds = "",
    bool withSubDept = false, string inUserIds = "", bool validOnly = false, int mgrId = 0)
        {
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(st, "", "");
            var users = repo.GetList(roleName, roleId, uType, deptIds, withSubDept, inUserIds, validOnly, mgrId);
            if (users == null) throw new Exception(repo.ErrDescription);
            return users;
        }

        /// <summary>
        /// The outputs start as acctDay 0, un 5 and no options; un and the feature value change
        /// only when GetAaInfo returns data. Login is rejected with an exception when the resulting
        /// feature is zero or less, including when no data was found and the state had no positive
        /// feature already.
        /// </summary>
        public static void AfterLogin(ref CESTypeConnState st, ref ESUser user, ref ESHome home, 
            bool addLog, string clnVersion, out int acctDay, out int un, out CESType_UserOption userOpt)
        {
            acctDay = 0;
            un = 5;
            userOpt = null;
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(st, "", "");
            ESUser u = userRepo.GetOne(st.loginInfo.userId);
            if (u == null) throw new Exception(userRepo.ErrDescription);

            user = u;
            userOpt = u.Options;
            st.loginInfo.isAdmin = u.IsAdministrator;
            st.loginInfo.isDeptAdmin = u.IsDeptAdmin;
            st.loginInfo.isProcessAdmin = u.IsProcAdmin;
            st.loginInfo.isAuthAdmin = u.IsAuthAdmin;
            st.loginInfo.isDesigner = u.IsDesigner;
            st.loginInfo.isLogAdmin = u.IsLogAdmin;
            st.loginInfo.isNfsAdmin = u.IsNfsAdmin;
            st.loginInfo.isDeptNfsAdmin = u.IsDeptNfsAdmin;
            st.loginInfo.isAIUser = u.IsAIUser;
            st.loginInfo.userLinkId = u.LinkId;
            EsWeb.Models.aaInfo ai = CacheHelper.GetAaInfo(st, clnVersion);
            if (ai != null)
            {
                st.loginInfo.feature = ai.feature;
                un = ai.un;
            }
            if (st.loginInfo.feature <= 0)
            {
                throw new Exception(VBFuncs.GetString(Resources.res.ResourceManager, "R84015", "登录失败！") + "此版本不支持 web");
            }
            // Only SQL Server states record the server's major version.
            if (st.dbmsType == CLDBCommon.DBMSTypes.DBMS_SQLSERVER)
            {
                st.dbMajorVersion = DBHelper.GetSqlServerVer(st);
            }
            // Home settings are loaded after the feature check, so rejected logins never read
            // them.
            ESHomeRepo homeRepo = new ESHomeRepo();
            homeRepo.Connect(st, "", "");
            var h = homeRepo.GetOne();
            home = h;
            acctDay = h.AcctDay;

            if (!Directory.Exists(st.loginInfo.workDir))
            {
                Directory.CreateDirectory(st.loginInfo.workDir);
            }
            if (addLog)
            {
                var res = Resources.res.ResourceManager;
                AddLog(st, VBFuncs.GetString(res, "R84261", "Web 客户端") + " - " + VBFuncs.GetString(res, "R84261", "Web 客户端"), VBFuncs.GetString(res, "R84262", "登录"));
            }
        }

        public static void AddLog(CESTypeConnState st, string funcName, string desc)
        {
            // Every entry made through this overload is recorded as a user operation of the
            // ExcelClient app.
            ESLogItem item = new ESLogItem(funcName, desc, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            AddLog(st, item);
        }
        public static void AddLog(CESTypeConnState st, ESLogItem log)
        {
            ESLogRepo repo = new ESLogRepo();
            repo.Connect(st, "", "");
            repo.Add(log);
        }

        /// <summary>
        /// With no accessor and a static connection, the state is refilled from session, with appNo
        /// Web and an unknown login type, or the method returns if session is null. Without a
        /// session id there is nothing to end, so it returns.
        /// </summary>
        public static void Logout(CESTypeConnState st, CLDBCommon.IDBAccessor localDba, CESType_Session session, string mark = "")
        {
            if (localDba == null)
            {
                if (cESM.IsStaticConn(st))
                {
                    if (session == null)
                        return;
                    st.loginInfo.sesId = session.Id;
                    st.loginInfo.appNo = (int)CESEnum_AppNo.Web;
                    st.loginInfo.loginType = CESEnum_LoginType.logUnknow;
                    st.db = session.Db;
                    st.loginInfo.userId = session.UserId;
                    st.loginInfo.userName = session.UserName;
                    st.loginInfo.workDir = Util.GetChartPath(st.loginInfo.sesId);
                }
            }
            if (string.IsNullOrEmpty(st.loginInfo.sesId))
            {
                return;
            }
            try
            {
                if (localDba == null)
                {
                    // The local accessor is keyed by the session id and the database name joined
                    // by a space.
                    string sourceID = st.loginInfo.sesId + " " + st.db;
                    localDba = DBHelper.CreateDba2Local(sourceID);
                }
                TerminateSession(st, localDba, mark);
                if (Directory.Exists(st.loginInfo.workDir))
                {
                    // Folders whose name ends in chart after lower-casing and trimming slashes are
                    // kept. Example: D:\Work\Chart\ becomes d:\work\chart and is not deleted.
                    var dirName = st.loginInfo.workDir.ToLower().Trim('\\', '/');
                    if (!dirName.EndsWith("chart"))
                    {
                        try
                        {
                            Directory.Delete(st.loginInfo.workDir, true);
                        }
                        catch { }
                    }
                }

                UserCache uc = new UserCache(st.db, st.loginInfo.userId, st.loginInfo.sesId);
                uc.Clear();

                EsWeb.Models.SessionState.CloseIm(st.loginInfo.sesId);
                // Notifies the client over WebSocket with {"eSop":6}; every error in this block is
                // swallowed, so logout always reaches the end.
                WebSocketConfig.SendMsg2Client(st.loginInfo.sesId, "{\"eSop\":" + 6 + "}");
            }
            catch { }
            // Forces a garbage collection after every logout that had a session id.
            GC.Collect();
        }
    }
}
