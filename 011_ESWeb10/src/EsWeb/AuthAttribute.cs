/*
 * Authorization filters for MVC actions and APIs. JwtAuthAttribute accepts a request only when the
 * "estoken" header verifies and its ses value equals the session id of the current login.
 * AuthAttribute checks the session login, the session work directory and the role list from the
 * action descriptor, and keeps the session connection in the per-request items. TmpDgnAttribute
 * and MobileDgnAttribute run that base check first and adjust its result. They then test whether
 * the requested rtId (or qryId) is in the user's cached design object list, reloading that list
 * once before refusing. A refusal is signalled by assigning an ApiResult to filterContext.Result;
 * leaving it null lets the action run.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Mvc;

using CLDBCommon;
using CoESDBWrapperLib_x64;


namespace EsWeb
{
    /// <summary>
    /// 用于WebApi的过滤 目前只用于权限检查
    /// </summary>
    public class JwtAuthAttribute : FilterAttribute, IAuthorizationFilter
    {
        //NOTE:登陆验证
        public void OnAuthorization(AuthorizationContext filterContext)
        {
            if (filterContext.ActionDescriptor.AllowAnonymous()) //由于AuthAttribute也用于控制器，这种情况的API可使用匿名
            {
                return;
            }

            // The token is read only from the custom "estoken" header; a missing or empty header
            // falls through to the 403 result at the end.
            string token = filterContext.HttpContext.Request.Headers["estoken"];
            if (!string.IsNullOrEmpty(token))
            {
                // A null result from the verification is treated the same as a missing token.
                var jwtUser = JwtHelper.VefifyToken<Models.JwtUser>(token);

                if (jwtUser != null)
                {
                    var connInfo = filterContext.HttpContext.Session.GetConnInfo(false);
                    // A token that verifies is still not enough: its ses value must equal the
                    // session id stored in the current ASP.NET session, so a token issued for a
                    // different session is refused.
                    if (connInfo != null && connInfo.m_stateForEsCore3.loginInfo.sesId == jwtUser.ses)
                    {
                        return;
                    }
                }
            }
           
            // This is the same ret -2403 / code 403 pair that AuthAttribute uses for a missing
            // login.
            filterContext.Result = new ApiResult() { ret = -2403, code = 403 };

        }
    }
    /// <summary>
    /// 用于控制器的过滤 目前只用于权限检查
    /// </summary>
    public class AuthAttribute : ActionFilterAttribute, IAuthorizationFilter
    {
        /// <summary>
        /// Ready-made comma lists for common admin combinations; passed as a single params argument
        /// they reach Roles unchanged after the join.
        /// </summary>
        public const string Role_Admin_DeptAdmin = "Admin,DeptAdmin", Role_Admin_DeptAdmin_AuthAdmin = "Admin,DeptAdmin,AuthAdmin";
        /// <summary>
        /// Joins the params into one comma list, e.g. ("Admin","Designer") gives "Admin,Designer";
        /// with no arguments Roles stays null.
        /// </summary>
        public AuthAttribute(params string[] roles)
        {
            if (roles != null && roles.Length > 0)
            {
                this.Roles = string.Join(",", roles);
            }
        }

        public bool Clear { get; set; }

        public string Roles { get; set; }

        /// <summary>
        /// Stored per request in HttpContext.Current.Items rather than in a field, so concurrent
        /// requests through the same attribute instance do not share it. OnAuthorization sets it,
        /// so GetDesignAllUserIds and GetDgnCbos must only be called after that has run.
        /// </summary>
        protected Models.ConnInfo thisConn
        {
            get { return HttpContext.Current.Items["AuthAttribute.thisConn"] as Models.ConnInfo; }
            set { HttpContext.Current.Items["AuthAttribute.thisConn"] = value; }
        }

        public void OnAuthorization(AuthorizationContext filterContext)
        {
            if (filterContext.ActionDescriptor.AllowAnonymous()) //由于AuthAttribute也用于控制器，这种情况的API可使用匿名
            {
                return;
            }  
            // The role list comes from the action descriptor's GetRoles helper, not directly from
            // the Roles property.
            string roles = filterContext.ActionDescriptor.GetRoles();

          
            thisConn = filterContext.HttpContext.Session.GetConnInfo(false);
            // 检查会话是否过期，或被挤掉线 
            if (thisConn == null || thisConn.m_stateForEsCore3.loginInfo.userId == 0)
            {
                filterContext.Result = new ApiResult() { ret = -2403, code = 403 };
                return;
            }

            // When the session's work directory is gone, the session is looked up in the database
            // by sesId. An operator with UserId 0 is refused with the same -2403 as an expired
            // login; otherwise checking continues without recreating the directory.
            if (!System.IO.Directory.Exists(thisConn.m_stateForEsCore3.SesWorkDir()))  //工作目录没了
            {
                var dba = DBHelper.CreateDba(thisConn.m_stateForEsCore3);
                CESType_Operator o = DBHelper.GetOperator(dba, thisConn.m_stateForEsCore3.loginInfo.sesId);
                if (o.UserId == 0)
                {
                    filterContext.Result = new ApiResult() { ret = -2403, code = 403 };
                    return;
                }
            }

            var info = thisConn.m_stateForEsCore3.loginInfo;

            if (!string.IsNullOrEmpty(roles))
            {
                bool hasRoleAuth = false;
                // Empty entries are dropped, so "Admin,,Designer" or a trailing comma adds
                // nothing. Names are compared case-sensitively, and an unknown name grants
                // nothing.
                string[] tStrArray = roles.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (string it in tStrArray)
                {
                    // One match is enough: later names can only set the flag, never clear it.
                    // Example: for roles "Admin,DeptAdmin", a user with isDeptAdmin true and
                    // isAdmin false passes on the second name. SysAdmin also requires the session
                    // database to be "ESSystem".
                    if (it == "SysAdmin" && thisConn.m_stateForEsCore3.db == "ESSystem" && info.isAdmin) hasRoleAuth = true;
                    if (it == "Admin" && info.isAdmin) hasRoleAuth = true;
                    if (it == "AuthAdmin" && info.isAuthAdmin) hasRoleAuth = true;
                    if (it == "DeptAdmin" && info.isDeptAdmin) hasRoleAuth = true;
                    if (it == "Designer" && info.isDesigner) hasRoleAuth = true;
                    if (it == "ProcessAdmin" && info.isProcessAdmin) hasRoleAuth = true;
                    if (it == "NoticeAdmin" && info.isNoticeAdmin) hasRoleAuth = true;
                    if (it == "LogAdmin" && info.isLogAdmin) hasRoleAuth = true;
                    if (it == "NfsAdmin" && info.isNfsAdmin) hasRoleAuth = true;
                    if (it == "DeptNfsAdmin" && info.isDeptNfsAdmin) hasRoleAuth = true;
                    // "EveryOne" lets any logged-in user through, but the login and work-directory
                    // checks above still apply.
                    if (it == "EveryOne") hasRoleAuth = true;
                }

                if (!hasRoleAuth)
                {
                    // ret -1 with a localized message separates a missing role from the -2403
                    // login failure.
                    filterContext.Result = new ApiResult() { ret = -1, code = 403, msg= Util.GetString(Resources.res.ResourceManager, "R80716", "当前用户没有权限") };
                }
            }

        }

        /// <summary>
        /// Returns DesignAllUserIds from the ACL rule; callers use it as a comma-separated list of
        /// user ids. The rule is cached for the default 20 minutes, under "_g" for linked users
        /// (userLinkId &gt; 0) and under an empty key otherwise. A failed first read throws with
        /// the repository's error number and description.
        /// </summary>
        protected string GetDesignAllUserIds()
        {
            return Utility.CacheHelper.Get<CESType_AclRule>(() =>
            {
                var rep = new ESGlobalSafeRepo();
                rep.Connect(thisConn.m_stateForEsCore3);
                var o = rep.GetAclRule();
                if (o == null)
                {
                    throw new Exception(rep.ErrNumber + ":" + rep.ErrDescription);
                }
                // For a linked user, the design and read/write scope settings are overwritten with
                // those from the "ESSystem" database, while DesignAllUserIds and the other fields
                // stay from the session's own database.
                if (thisConn.m_stateForEsCore3.loginInfo.userLinkId > 0)
                {
                    rep.Connect(thisConn.m_stateForEsCore3, "ESSystem");
                    var s = rep.GetAclRule();
                    o.DgnDeptSet = s.DgnDeptSet;
                    o.DgnRoleSet = s.DgnRoleSet;
                    o.DgnScope = s.DgnScope;
                    o.ExcludeAdmin = s.ExcludeAdmin;
                    o.RWDeptSet = s.RWDeptSet;
                    o.RWHasDesignAuth = s.RWHasDesignAuth;
                    o.RWRoleSet = s.RWRoleSet;
                    o.RWScope = s.RWScope;
                }
                return o;
            }, string.Empty + (thisConn.m_stateForEsCore3.loginInfo.userLinkId > 0 ? "_g" : string.Empty)).DesignAllUserIds;
        }
        /// <summary>
        /// Loads the design object list for userId and caches it under a key built from the
        /// session's db, login user id, session id and "cBoDgn"; upd true skips the cache read and
        /// stores a fresh list.
        /// </summary>
        protected cBOs GetDgnCbos(int userId, bool upd = false)
        {
            var st = thisConn.m_stateForEsCore3;
            string key3 = string.Format("{0}_{1}_{2}_{3}", st.db, st.loginInfo.userId, st.loginInfo.sesId, "cBoDgn");
            return Utility.CacheHelper.Get<cBOs>(() =>
            {
                var rep = new cBORepo();
                rep.Connect(thisConn.m_stateForEsCore3);
                CESType_FilterObj fo = new CESType_FilterObj()
                {
                    OpType = -1,
                    ObjTypes = "1,2,6",
                    UserId = userId,
                    rtClassId = 0,
                };
                var cbos =rep.GetAllForDesigner(fo);
                var rep2 = new ESQryRepo();
                rep2.Connect(st);
                var quries = rep2.GetAll(false, "", false);

                // 取出文件夹和查询型流程ESQryId
                foreach (var t in cbos)
                {
                    // Query objects get RtId set to the matching query's Id, so the RtId lookups
                    // in HasTmpDgnAuth and HasMobileDgnAuth also match a request's qryId; query
                    // objects with no matching query keep their RtId.
                    if (t.ObjType==CESEnum_objType.objQry)
                    {
                        var q = quries.FirstOrDefault(it => it.ObjId == t.ObjId);
                        if (q!=null)
                        {
                            t.RtId = q.Id.ToString();
                        }
                    }
                }
                return cbos;
            }, key3, upd: upd);

        }
    }
    /// <summary>
    /// 访客标志 可以匿名访问
    /// </summary>
    public class VisitorAttribute : Attribute
    {
    }



    /// <summary>
    /// Adds a per-template check on top of AuthAttribute; listing IAuthorizationFilter again makes
    /// interface calls reach the new OnAuthorization below instead of the base one.
    /// </summary>
    public class TmpDgnAttribute : AuthAttribute, IAuthorizationFilter
    {
        public TmpDgnAttribute(params string[] roles) : base(roles)
        {
        }
        public new void OnAuthorization(AuthorizationContext filterContext)
        {
            // The base check runs first and fills thisConn, which HasTmpDgnAuth needs.
            base.OnAuthorization(filterContext);
            if (filterContext.ActionDescriptor.AllowAnonymous())
            {
                return;
            }
            // A lost login from the base check reaches the client as ret -1 with an expiry message
            // instead of -2403.
            if (filterContext.Result != null && filterContext.Result is ApiResult
                && (filterContext.Result as ApiResult).ret == -2403)
            {
                filterContext.Result = new ApiResult() { ret = -1, code = 403, msg = Util.GetString(Resources.res.ResourceManager, "R84032", "超时已过期，请重新登录。") };
                return;
            }


            // Any other refusal from the base check, such as a missing role, is kept unchanged.
            if (filterContext.Result != null) return;

            if (!HasTmpDgnAuth(filterContext.HttpContext))
            {
                filterContext.Result = new ApiResult() { ret = -1, code = 403, msg = Util.GetString(Resources.res.ResourceManager, "R80716", "当前用户没有权限") };
            }
        }

        internal bool HasTmpDgnAuth(HttpContextBase context)
        {
            // Users in the design-all list are looked up with userId 0 instead of their own id.
            int userId = thisConn.m_stateForEsCore3.loginInfo.userId;
            if (Pubfunc.f_itemExists(userId.ToString(), GetDesignAllUserIds(), ","))
            {
                userId = 0;
            }

            var uri = context.Request.Url.AbsolutePath;
            // GetDataFlds requests, and requests with no rtId, pass without the list lookup.
            if (uri.Contains("/TmpDesign/GetDataFlds"))
            {
                return true;
            }
            var request = context.GetRequest();
            if (string.IsNullOrEmpty(request["rtId"]))
            {
                return true;
            }
            // Look in the cached list first. On a miss with a non-null list, reload once with upd
            // true, so an item created after the cache was filled is still found. Example: rtId
            // "42" missing from a cached list triggers one reload, and if it is still missing the
            // user is refused.
            var cbos = GetDgnCbos(userId);
            if (cbos != null && cbos.FirstOrDefault(o => o.RtId == request["rtId"]) != null)
            {
                return true;
            }
            if (cbos != null)
            {
                cbos = GetDgnCbos(userId, true);
                if (cbos != null && cbos.FirstOrDefault(o => o.RtId == request["rtId"]) != null)
                {
                    return true;
                }
            }
            return false;
        }
    }


    /// <summary>
    /// Same layout as TmpDgnAttribute, for mobile design requests, checking rtId or qryId.
    /// </summary>
    public class MobileDgnAttribute : AuthAttribute, IAuthorizationFilter
    {
        public MobileDgnAttribute(params string[] roles) : base(roles)
        {
        }
        public new void OnAuthorization(AuthorizationContext filterContext)
        {
            base.OnAuthorization(filterContext);

            // Preview requests skip the design check, but any refusal already set by the base
            // check stays in Result.
            if (filterContext.HttpContext.Request.Url.AbsolutePath.Contains("api/MbFunc/Preview"))
                return;

            if (filterContext.ActionDescriptor.AllowAnonymous() ) return;

            if (filterContext.Result != null && filterContext.Result is ApiResult
                && (filterContext.Result as ApiResult).ret == -2403)
            {
                // Unlike TmpDgnAttribute, a lost login keeps ret -2403 and only gains an expiry
                // message.
                filterContext.Result = new ApiResult() { ret = -2403, code = 403, msg = Util.GetString(Resources.res.ResourceManager, "R84032", "超时已过期，请重新登录。") };
                return;
            }

            if (filterContext.Result != null) return;

            if (!HasMobileDgnAuth(filterContext.HttpContext))
            {
                filterContext.Result = new ApiResult() { ret = -1, code = 403, msg = Util.GetString(Resources.res.ResourceManager, "R80716", "当前用户没有权限") };
            }
        }

        internal bool HasMobileDgnAuth(HttpContextBase context)
        {
            int userId = thisConn.m_stateForEsCore3.loginInfo.userId;
            var request = context.GetRequest();
            // With neither rtId nor qryId there is nothing to check, so the request passes.
            if (string.IsNullOrWhiteSpace(request["rtId"]) && string.IsNullOrWhiteSpace(request["qryId"]))
            {
                return true;
            }
            // Admins and users in the design-all list are looked up with userId 0.
            if (thisConn.m_stateForEsCore3.loginInfo.isAdmin|| Pubfunc.f_itemExists(thisConn.m_stateForEsCore3.loginInfo.userId.ToString(), GetDesignAllUserIds(), ","))
            {
                userId = 0;
            }
            var cbos = GetDgnCbos(userId);
            if (!(string.IsNullOrWhiteSpace(request["rtId"]) && string.IsNullOrWhiteSpace(request["qryId"])))
            {
                // rtId wins when both are given; qryId is used only when rtId is blank, and it
                // matches query objects thanks to the RtId rewrite in GetDgnCbos. A miss triggers
                // one reload, as in HasTmpDgnAuth.
                if (cbos != null && cbos.FirstOrDefault(o => o.RtId== (string.IsNullOrWhiteSpace(request["rtId"]) ? request["qryId"]: request["rtId"])) != null)
                {
                    return true;
                }
                if (cbos != null)
                {
                    cbos = GetDgnCbos(userId, true);
                    if (cbos != null && cbos.FirstOrDefault(o => o.RtId == (string.IsNullOrWhiteSpace(request["rtId"]) ? request["qryId"] : request["rtId"])) != null)
                    {
                        return true;
                    }
                }
                return false;
            }
            else
            {
                return false;
            }
        }
    }
}
