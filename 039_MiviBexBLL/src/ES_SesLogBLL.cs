/*
 * Keeps the logged-in user's ES_SesLogModel in the ASP.NET session under "_dict" and decides what
 * that user may open. A record comes from the database by session id or auth token. When the
 * session entry is empty, it comes from an encrypted per-session file that GetByCache reads. A
 * record whose AuthTokenExpire has passed is logged off. CheckAuth is the gate: it resolves the
 * session, lets admins through, and otherwise runs the dashboard or table rights check. LogOff
 * terminates the repository session, closes the connection and abandons the ASP.NET session.
 */
using System;
using System.Web;
using MiviBex.Model;
using MiviBex.Common;
using MiviBex.DAL;
using System.Linq;


namespace MiviBex.BLL
{
	/// <summary>
	/// ES_SesLog
	/// </summary>
	public class ES_SesLogBLL
	{
        /// <summary>
        /// 保存用户登录信息到Session
        /// </summary>
        public static void SaveDict(ES_SesLogModel session)
        {
            HttpContext.Current.Session["_dict"] = session;
        }

        /// <summary>
        /// 获取Session中用户登录信息,从文件中自动获取(可用于Webapi)
        /// </summary>
        /// <returns>用户登录信息</returns>
        public static ES_SesLogModel GetByCache()
        {
            // The as cast gives null both when nothing is stored and when the entry holds another
            // type; either way the file lookup runs.
            var dict = HttpContext.Current.Session["_dict"] as ES_SesLogModel;
            if (dict == null)
            {
                // The file name is tied to the current SessionID, so for session id abc only
                // ~/UpFiles/Temp/user_abc is read.
                var spath = HttpContext.Current.Server.MapPath("~/UpFiles/Temp/") + "user_" + HttpContext.Current.Session.SessionID;
                if (FileHelper.IsExist(spath))
                {
                    var content = EncryptHelper.DecryptMessage(FileHelper.ReadFile(spath));
                    var model = ConvertHelper.ToJsonObj<ES_SesLogModel>(content);
                    if (model != null)
                    {
                        dict = model;
                        // dict is set before this test, so an expired file record still reaches
                        // the expiry check below and is logged off there. Only an unexpired record
                        // is put back into the session, which lets later calls skip the file.
                        if (model.AuthTokenExpire > DateTime.Now)
                        {
                            HttpContext.Current.Session["_dict"] = model;
                        }
                        else
                        {
                            FileHelper.DeleteFile(spath);
                        }
                    }
                    else
                    {
                        // A file that does not parse into a record is deleted, so it is not read
                        // again on the next call.
                        FileHelper.DeleteFile(spath);
                    }
                }
            }
            // This check also covers records that came straight from the session. A token expiring
            // at exactly now counts as expired, and the caller then gets null, as if there were no
            // login.
            if (dict != null && dict.AuthTokenExpire <= DateTime.Now)
            {
                LogOff(dict);
                dict = null;
            }
            return dict;
        }

        /// <summary>
        /// 根据授权Token号获取ES_SesLog对象
        /// </summary>
        /// <param name="authToken">授权Token</param>
        /// <returns>ES_SesLog对象</returns>
        public static ES_SesLogModel GetByAuthToken(string authToken)
        {
            return ES_SesLogDAL.GetByAuthToken(authToken);
        }

        /// <summary>
        /// 根据sesId获取repository关联Model对象
        /// </summary>
        /// <param name="conn">连接状态对象</param>
        /// <param name="errMsg">出错消息</param>
        /// <returns>ES_SesLog对象</returns>
        public static ES_SesLogModel GetBySesId(CESTypeConnState conn, ref string errMsg)
        {
            var ret = ES_SesLogDAL.GetBySesId(conn.loginInfo.sesId, ref errMsg);
            if (ret != null)
            {
                // The connection state is attached before saving, because LogOff later uses
                // session.Conn to terminate the repository session and close the connection.
                ret.Conn = conn;
                SaveDict(ret);
            }
            return ret;
        }

        /// <summary>
        /// 从cache和reqquest中获取获取model对象
        /// </summary>
        public static ES_SesLogModel GetBySesId()
        {
            ES_SesLogModel ret = null;
            var authToken = ConvertHelper.ToString(HttpContext.Current.Request["toptoken"]);
            // The value of the request field "toptoken" is used; the literal text "null" counts as
            // no token. The database lookup comes first, and the cache is only a fallback.
            if (!string.IsNullOrWhiteSpace(authToken) && authToken != "null")
            {
                ret = GetByAuthToken(authToken);
            }
            if (ret == null)
            {
                ret = GetByCache();
            }
            return ret;
        }

        /// <summary>
        /// 注销登录，删除DICT Session状态
        /// </summary>
        public static CESError LogOff(ES_SesLogModel session = null)
        {
            if (session == null && System.Web.HttpContext.Current != null)
            {
                session=(ES_SesLogModel)System.Web.HttpContext.Current.Session["_dict"];
            }
            if (session != null)
            {
                var repo = new ESSessionRepo();
                repo.Connect(session.Conn);
                // If termination fails, the repository's error is returned at once, leaving the
                // connection open and "_dict" still set. A null return from LogOff means success.
                if (!repo.Terminate(session.Conn.loginInfo.sesId, "_dict_logoff"))
                {
                    return repo.ErrInfo;
                }
                DBHelper.CloseConnBeforeLogin(session.Conn);
            }
            // "_dict" is cleared before Abandon, so code later in the same request already sees no
            // login.
            if (System.Web.HttpContext.Current != null && System.Web.HttpContext.Current.Session != null)
            {
                System.Web.HttpContext.Current.Session["_dict"] = null;
                System.Web.HttpContext.Current.Session.Abandon();
            }
            return null;
        }

        /// <summary>
        /// 检查数据表或维度最终权限，200-可继续操作，其他为错误
        /// </summary>
        public static ErrCode CheckDashBoardRights(ES_SesLogModel session, int objId)
        {
            var acls = ES_AclBLL.GetList(new ES_AclModel { ObjId= objId }, false);
            // A direct user grant (AuthBy 1 with this UserId) passes before the user record is
            // even loaded.
            if (acls != null && acls.FirstOrDefault(n => n.AuthBy == 1 && n.UserId == session.UserId) != null)
            {
                return ErrCode.ok200;
            }
            var model = ES_UserBLL.GetUserById(session.UserId);
            if (model == null)
            {
                return ErrCode.invalidUser108;
            }

            // Role grants (AuthBy 0) are matched to the user's roles by RoleId. The first match
            // that meets a department rule returns ok200.
            foreach (var item in acls.Where(n => n.AuthBy == 0))
            {
                foreach (var role in model.Roles.Where(o => o.RoleId == item.RoleId))
                {
                    if (item.DeptScope == 0)
                    {
                        return ErrCode.ok200;
                    }
                    else if (item.DeptScope == 1 && !string.IsNullOrWhiteSpace(item.DeptIds))
                    {
                        // For DeptScope 1, both id lists are split on commas and compared as
                        // strings. Grant "3,7" and role "7" match on "7", but "07" would not match
                        // "7".
                        foreach (var deptId in role.DeptIds.Split(','))
                        {
                            if (item.DeptIds.Split(',').Contains(deptId))
                            {
                                return ErrCode.ok200;
                            }
                        }
                    }
                    // This runs even after a DeptScope 1 miss. The grant's DeptIds are parsed to
                    // ints and must contain the role's UserDeptId; for example, grant "4,9" with
                    // UserDeptId 9 gives ok200.
                    if (role.DeptScope == 2 && item.DeptIds.ToIntArray(',').Contains(role.UserDeptId))
                    {
                        return ErrCode.ok200;
                    }
                }
            }
            return ErrCode.invalidUser108;
        }

        /// <summary>
        /// 检查数据表或维度最终权限，200-可继续操作，其他为错误
        /// </summary>
        public static ErrCode CheckTableRights(string url, ES_SesLogModel session, int tableId)
        {          
            var model = ES_UserBLL.GetUserById(session.UserId);
            if (model == null)
            {
                return ErrCode.invalidUser108;
            }
            // The role is found by BuiltIn 1 and BuiltInId 13 rather than by a RoleId, so its
            // database id does not matter. A missing role gives invalidData117, and a user without
            // it gets invalidData118.
            var dataAnalysis = ES_RoleBLL.Get(new ES_RoleModel { BuiltIn=1, BuiltInId=13 });
            if (dataAnalysis == null)
            {
                return ErrCode.invalidData117;
            }
            if (model.Roles.FirstOrDefault(o => o.RoleId == dataAnalysis.RoleId)==null)
            {
                return ErrCode.invalidData118;
            }
            // The URL is lower-cased before the path test. A URL containing both "/analysis/" and
            // "/dgn/" must pass both design ACL checks.
            if (url.ToLower().Contains("/analysis/") && !ES_DtDesignAclBLL.AclOfAnalysis(tableId, session))
            {
                return ErrCode.invalidData121;
            }
            if (url.ToLower().Contains("/dgn/") && !ES_DtDesignAclBLL.AclOfDgn(tableId, session))
            {
                return ErrCode.invalidData122;
            }
            return ErrCode.ok200;
        }

        /// <summary>
        /// 检查授权后是否可以进行数据处理,
        /// 返回100,则继续处理，否则返回错误码
        /// </summary>
        public static ErrCode CheckAuth(string url,
            string token, int objId = 0, int tableId = 0, int cId = 0, int srcCId = 0)
        {
            // A blank token or the text "null" uses the session/file cache; otherwise only the
            // token lookup is tried, with no cache fallback.
            var session = string.IsNullOrWhiteSpace(token) || token == "null" 
                ? GetByCache() : GetByAuthToken(token);
            if (session == null || session.UserId == 0)
            {
                return ErrCode.unAuth107;
            }

            if (!ES_DtDesignAclBLL.IsAdmin(session))
            {
                // objId takes precedence over tableId. Ids of 0 or 1 skip their check, so with
                // both at the default 0 any logged-in user gets ok200.
                if (objId > 1)
                {
                    return ES_SesLogBLL.CheckDashBoardRights(session, objId);
                }
                else if (tableId > 1)
                {
                    return ES_SesLogBLL.CheckTableRights(url, session, tableId);
                }
            }
            return ErrCode.ok200;
        }
        /// <summary>
        /// 判断是否用户有系统数据分析角色，这是必不可少的。
        /// </summary>
        public static bool CheckDataAnalysis(ES_SesLogModel session)
        {
            var model = ES_UserBLL.GetUserById(session.UserId);
            if (model == null)
            {
                return false;
            }
            var dataAnalysis = ES_RoleBLL.Get(new ES_RoleModel { BuiltIn = 1, BuiltInId = 13 });
            if (dataAnalysis == null)
            {
                return false;
            }
            return model.Roles.FirstOrDefault(o => o.RoleId == dataAnalysis.RoleId) != null;
        }
        /// <summary>
        /// 测试数据库连接，连接参数为空，则根据配置读取设置
        /// </summary>
        /// <param name="server">服务器名</param>
        /// <param name="uid">用户名</param>
        /// <param name="pwd">密码</param>
        /// <returns>连接成功返回空字符，失败则返回错误信息</returns>
        public static string TestConnect(CLDBCommon.DBMSTypes dbmsType, string server = "", int port = 0, string uid = "", string pwd = "", string driver = "")
        {
            // The PostgreSQL family is tried on ESMasterDB, the database DBFactory connects to.
            if (dbmsType == CLDBCommon.DBMSTypes.PostgreSQL && !string.IsNullOrWhiteSpace(server))
            {
                try
                {
                    // The connection is opened and disposed at once. An empty string means
                    // success; otherwise the exception message is returned.
                    using (var conn = new Kdbndp.KdbndpConnection(string.Format("Server={0};Port={1};Database=esmasterdb;User ID={2};Password={3}", server, port, uid, pwd)))
                        conn.Open();
                    return "";
                }
                catch (Exception ex)
                {
                    return ex.Message;
                }
            }
            // Other DBMS types, or PostgreSQL with a blank server, go to ES_SesLogDAL.TestConnect;
            // port and driver are not passed on.
            return ES_SesLogDAL.TestConnect(server, uid, pwd);
        }

        /// <summary>
        /// 重新计算token过期时间: the login of this session lasts two more hours.
        /// </summary>
        public static void ResetTokenExpire()
        {
            var session = GetByCache();
            if (session != null)
            {
                // The expiry is reset from the current time rather than extended from the old
                // value, then written back through SaveDict. With no login, nothing changes.
                session.AuthTokenExpire = DateTime.Now.AddHours(2);
                SaveDict(session);
            }
        }
	}
}
