/*
 * Serves as the common base for the site's MVC controllers: it restores the per-session connection
 * state, picks the request culture, and guards anonymous "visitor" actions. Initialize runs first
 * and loads the session's ConnInfo, from which every other member reads through st.
 * OnActionExecuting then lets a request without a login reach a VisitorAttribute action only when
 * the database's visitor mode is on. Visitor checks are memoised in a static dictionary shared by
 * every request and locked on itself. Helpers cover role checks, JWT headers, ACL rules, and
 * rewriting expression text between display names and T/F identifiers.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using System.Resources;
using System.Threading;
using EsWeb.Models;
using EsWeb.Utility;
using ESCore;
using CLDBCommon;
using System.Text;

namespace EsWeb.Controllers
{
    public class BaseController : Controller
    {
        /// <summary>
        /// Maps the culture names accepted from the "lang" request header to display labels;
        /// SetLang matches the header exactly against these keys with the default case-sensitive
        /// comparer.
        /// </summary>
        public Dictionary<string, string> supports_langs = new Dictionary<string, string>(){
            {"zh-cn","中文(简体)"},
            {"en","English"},
            {"zh-tw","中文(繁體)"},
            {"ja","日语にほんご"},
            {"ko","韩语한국어"},
            {"th","泰语ภาษาไทย"},
            {"vi","越南语Tiếng Việt"},
            {"ar","阿拉伯语 Arabisht"},
            {"da","丹麦语 Danish"},
            {"de","德语 Deutsch"},
            {"fr","法语 Français"},
            {"id","印尼语 Indonesian"},
            {"it","意大利语 Italiano"},
            {"pt","葡萄牙语 Português"},
            {"es","西班牙语 Español"},
            {"sv","瑞典语 Svenska"},
            {"ru","俄语 Русский"},
            {"km","柬埔寨语 ភាសាខ្មែរ"},
            {"ms","马来语 Bahasa Melayu"},
        };
        /// <summary>
        /// Session-held connection; null until Initialize finds one, or until OnActionExecuting
        /// builds a visitor connection.
        /// </summary>
        protected ConnInfo thisConn;
        protected System.Resources.ResourceManager mRm;
        /// <summary>
        /// Per-user cache keyed by database, user id and session id, created in Initialize; AclRule
        /// reads through it.
        /// </summary>
        protected UserCache Cache;
        /// <summary>
        /// Process-wide cache shared by all controllers and only cleared by ClrVisitorCache. Keys
        /// are "db:id" for visitor flags, "db:id_fill" for outer-link user ids, and "db|_" for the
        /// database's visitor-mode setting.
        /// </summary>
        protected static Dictionary<string, Tuple<bool, int>> visitorCache = new Dictionary<string, Tuple<bool, int>>();

        public BaseController()
        {
            mRm = Resources.res.ResourceManager;
        }

        protected FileResult PhysicalFile(string path, string contentType, string fileDownloadName)
        {
            return File(path, contentType, fileDownloadName);
        }

        /// <summary>
        /// Throws FileNotFoundException instead of returning a result, so the caller never receives
        /// a FileResult.
        /// </summary>
        protected FileResult NotFound()
        {
            throw new FileNotFoundException();
        }


        /// <summary>
        /// After each action, a logged-in user's last-activity time is refreshed; IsLogin here may
        /// also run the session-termination check.
        /// </summary>
        protected override void OnActionExecuted(ActionExecutedContext filterContext)
        {
            base.OnActionExecuted(filterContext);
            if (IsLogin)
                SessionState.UpdLastActTime(st);
        }


        /// <summary>
        /// Without a connection this returns a fresh empty state on every read, so values written
        /// through it are not kept.
        /// </summary>
        protected CESTypeConnState st
        { get { return (thisConn != null ? thisConn.m_stateForEsCore3 : new CESTypeConnState()); } }

        /// <summary>The file on the server of a site-relative url ("/upload/a.png").</summary>
        protected string UrlToServerFilePath(string url) { return Util.MapPath("~/" + url.TrimStart('/')); }

        protected string WorkDir
        { get { return st.loginInfo.workDir; } }

        /// <summary>
        /// Returns the shared static connection and fills it through StateManager the first time,
        /// when assigned is 0. A non-empty db overrides the database name.
        /// </summary>
        protected CESTypeConnState GetConnBeforeLogin(string host = "", int port = 0, string db = "")
        {
            var conn = StateManager.StaticConn;
            if (conn.assigned == 0)
            {
                StateManager.GetStaticConn();
                conn = StateManager.StaticConn;
            }
            if (!string.IsNullOrEmpty(db))
            {
                conn.db = db;
            }
            return conn;
        }

        /// <summary>
        /// Visitor database comes from the "__VisitorDB" cookie, falling back to the "ESApp1"
        /// setting in the "App" section.
        /// </summary>
        protected string VisitorDB { get { return (Request.GetCookie("__VisitorDB") != null ? Request.GetCookie("__VisitorDB") : Util.GetSetting("App", "ESApp1")); } }
        protected void ClrVisitorCache() { lock (visitorCache) { visitorCache.Clear(); } }
        /// <summary>
        /// Returns false without caching when no function info matches the link id. Otherwise the
        /// result is cached under the database-qualified key (e.g. "demo:12_fill"), so later calls
        /// skip the repository. A plain check caches the Visitor flag. A fill check caches
        /// IsOuterLink together with the link user id.
        /// </summary>
        protected bool VisitorAuth(string rtIdOrQryId, bool fill = false)
        {
            var cacheKey = st.db + ":" + rtIdOrQryId + (fill ? "_fill" : "");
            Tuple<bool, int> entry;
            lock (visitorCache) { visitorCache.TryGetValue(cacheKey, out entry); }
            if (entry == null)
            {
                MbFuncInfoRepository mbFuncInfoRepo = new MbFuncInfoRepository();
                mbFuncInfoRepo.Connect(st);
                var funcInfo = mbFuncInfoRepo.GetFuncInfoByLinkId(rtIdOrQryId, false);
                if (funcInfo == null) return false;
                if (funcInfo.LinkUserId == 0)
                {
                    ESUserRepo userRepo = new ESUserRepo();
                    // A link without its own user borrows the id of the "WxUser" account, found by
                    // the esbylogin key.
                    userRepo.Connect(st);
                    var appUser = userRepo.GetOne("WxUser", CESEnum_KeyName.esbylogin, null, false, false, false, false, "");
                    if (appUser != null)
                    {
                        funcInfo.LinkUserId = appUser.Id;
                    }
                }
                if (!fill)
                    entry = Tuple.Create(funcInfo.Visitor, 0);
                if (fill)
                    entry = Tuple.Create(funcInfo.IsOuterLink, funcInfo.LinkUserId);
                lock (visitorCache) { visitorCache[cacheKey] = entry; }
            }
            // For an allowed fill check, the cached user id is written into the live connection's
            // login info, so later reads of UserId and IsLogin in this request see that user.
            if (fill && entry.Item1)
            {
                thisConn.m_stateForEsCore3.loginInfo.userId = entry.Item2;
            }
            return entry.Item1;
        }

        /// <summary>
        /// Only requests without a login that target an action marked with VisitorAttribute go
        /// through the visitor checks; other requests pass straight to the action.
        /// </summary>
        protected override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            base.OnActionExecuting(filterContext);

            if (!IsLogin && filterContext.ActionDescriptor.GetCustomAttributes(typeof(VisitorAttribute), true).Length > 0)
            {
                // Builds the visitor connection once per controller instance and records its local
                // database key.
                if (thisConn == null)
                {
                    thisConn = new ConnInfo()
                    {
                        m_stateForEsCore3 = InitVisitorSt()
                    };
                    thisConn.localDBKey = Util.localDbKey(st);
                }
                bool isvisitorMode = false;

                var settingKey = st.db + "|_";
                Tuple<bool, int> setting;
                lock (visitorCache) { visitorCache.TryGetValue(settingKey, out setting); }
                // Visitor mode is read from MbSetting only on a cache miss. If no setting row
                // exists nothing is cached and visitor mode stays false.
                if (setting == null)
                {
                    var mbSettingRepo = new MbSettingRepository();
                    mbSettingRepo.Connect(st);
                    var mbsetting = mbSettingRepo.GetMbSetting();
                    if (mbsetting != null)
                    {
                        isvisitorMode = mbsetting.Visitor;
                        // The key is checked again under the lock because another request may have
                        // added it after the lookup above.
                        lock (visitorCache)
                        {
                            if (!visitorCache.ContainsKey(settingKey))
                                visitorCache.Add(settingKey, Tuple.Create(isvisitorMode, 0));
                        }

                    }
                }
                else
                {
                    isvisitorMode = setting.Item1;
                }
                var actionName = filterContext.ActionDescriptor.ActionName;
                // With visitor mode off, every action except "Valid" is answered with an ApiResult
                // of ret -2403 and code 403; setting Result here stops the action from running.
                if (!isvisitorMode && !actionName.Equals("Valid", StringComparison.CurrentCultureIgnoreCase))
                    filterContext.Result = new ApiResult() { ret = -2403, code = 403 };

                // When the form posts a "kk" value, the matching form's RtId goes through a fill
                // check, which can assign the link user to this connection.
                if (!string.IsNullOrEmpty(Request.Form["kk"]))
                {
                    var fm = MbFormHelper._GetCurrentFm(Request.Form["kk"], base.HttpContext, Session, false);
                    if (fm != null)
                    {
                        VisitorAuth(fm.MbFormProp.RtId, true);
                    }
                }
            }
        }
        /// <summary>
        /// Initialises the local database only when the connection has no webLocalDBKey yet, so
        /// later calls reuse the key already set.
        /// </summary>
        protected CESTypeConnState InitVisitorSt()
        {
            var conn = GetConnBeforeLogin(db: VisitorDB);
            if (string.IsNullOrEmpty(conn.webLocalDBKey))
            {
                conn.webLocalDBKey = Util.localDbKey(conn);
                ESWebCore.localDB.InitLocalDB(conn);
            }
            return conn;
        }

        protected void CloseConnBeforeLogin(CESTypeConnState st)
        {

        }
        /// <summary>
        /// Loads the session connection before base.Initialize; Cache is built from st even when no
        /// connection exists, in which case st is an empty state.
        /// </summary>
        protected override void Initialize(RequestContext requestContext)
        {
            if (thisConn == null)
            {
                thisConn = requestContext.HttpContext.Session.GetConnInfo(false);
                Cache = new UserCache(st.db, st.loginInfo.userId, st.loginInfo.sesId);
                if (App.UseRedis && thisConn != null && !string.IsNullOrEmpty(st.webLocalDBKey))
                {
                    var localDBKey = thisConn.localDBKey;

                }
            }
            SetLang(requestContext.HttpContext.Request.GetHeader("lang"), requestContext.HttpContext.Request.UserLanguages);
            base.Initialize(requestContext);
        }

        /// <summary>
        /// A supported "lang" header wins outright. Next, the browser languages are tried in order,
        /// and the DefaultCulture setting (default "zh-cn") is the fallback.
        /// </summary>
        private void SetLang(string lang, string[] userLanguages)
        {
            var defaultCulture = Util.GetSetting("DefaultCulture", "zh-cn");
            if (!string.IsNullOrEmpty(lang) && supports_langs.ContainsKey(lang))
            {
                Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(lang);
                Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture;
                return;
            }
            if (userLanguages != null && userLanguages.Length > 0)
            {
                foreach (var l in userLanguages)
                {
                    try
                    {
                        // Strips the quality suffix, e.g. "en-GB;q=0.8" becomes "en-GB".
                        var lang2 = Regex.Replace(l, ";q=.*?$", "");
                        var cultrueInfo = System.Globalization.CultureInfo.CreateSpecificCulture(lang2);

                        // Only English, Chinese and zh-TW entries are used: any en-* maps to
                        // en-us, any other zh-* maps to zh-cn, and every other language is
                        // skipped. Entries that fail to parse are ignored by the catch.
                        if (cultrueInfo.Name.StartsWith("en-"))   //en-us,en-hk,en-gb等统一用en-us
                        {
                            cultrueInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-us");
                        }
                        else if (cultrueInfo.Name.ToLower() != "zh-tw" && (cultrueInfo.Name.StartsWith("zh-")))
                        {
                            cultrueInfo = System.Globalization.CultureInfo.CreateSpecificCulture("zh-cn");
                        }
                        else if (cultrueInfo.Name.ToLower() != "zh-tw")
                        {
                            continue;
                        }
                        Thread.CurrentThread.CurrentCulture = cultrueInfo;
                        Thread.CurrentThread.CurrentUICulture = cultrueInfo;
                        return;
                    }
                    catch
                    {
                    }
                }
            }
            Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(defaultCulture);
            Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture;
        }
        /// <summary>
        /// A login needs a connection and a non-zero user id, and the session must not be
        /// terminated; reading this can clear the session.
        /// </summary>
        public bool IsLogin
        {
            get { return (thisConn != null ? ((st.loginInfo.userId != 0) && !IsSesTerminated) : false); }
        }
        public bool IsAdmin
        {
            get { return IsLogin ? st.loginInfo.isAdmin : false; }
        }
        public bool IsAuthAdmin
        {
            get { return IsLogin ? st.loginInfo.isAuthAdmin : false; }
        }
        public int UserId
        {
            get { return st.loginInfo.userId; }
        }
        /// <summary>The signed-in user's id; -1 without a login.</summary>
        public int EmpId
        {
            get { return IsLogin ? UserId : -1; }
        }
        public string UserName
        {
            get { return st.loginInfo.userName; }
        }
        public bool IsWps
        {
            get { return st.loginInfo.loginType == CESEnum_LoginType.logIESWeb; }
        }
        /// <summary>
        /// The database is consulted only when the session's work directory is missing. The session
        /// is then cleared and treated as terminated if the operator lookup returns user id 0 or
        /// throws.
        /// </summary>
        internal bool IsSesTerminated
        {
            get
            {
                if (!System.IO.Directory.Exists(Util.SesWorkDir(st)))
                {
                    var dba = DBHelper.CreateDba(st);
                    try
                    {
                        var op = DBHelper.GetOperator(dba, st.loginInfo.sesId);
                        if (op.UserId == 0)
                        {
                            Session.Clear();
                            return true;
                        }
                    }
                    catch
                    {
                        Session.Clear();
                        return true;
                    }

                }
                return false;
            }
        }

        /// <summary>
        /// Without a token argument, signs a new token from the current user id (jti) and session
        /// id. Either way the token is sent in the "estoken" response header.
        /// </summary>
        protected string MakeJWT(string jwtToken = "")
        {
            if (string.IsNullOrEmpty(jwtToken))
            {
                var jwtUser = new JwtUser() { jti = st.loginInfo.userId, ses = st.loginInfo.sesId };
                jwtToken = JwtHelper.CreateToken(jwtUser);
            }
            if (Response != null)
            {
                Response.Headers.Add("estoken", jwtToken);
            }
            return jwtToken;
        }

        /// <summary>
        /// Takes a comma-separated role list; empty entries are dropped. A null or empty list
        /// allows everyone, and any other list requires a login. One matching flag is enough: for a
        /// designer, "Designer,LogAdmin" returns true. "EveryOne" allows any logged-in user.
        /// </summary>
        internal bool HasAuth(string roles)
        {
            if (string.IsNullOrEmpty(roles)) return true;
            if (!IsLogin) return false;
            foreach (var role in roles.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (role == "Admin" && st.loginInfo.isAdmin)
                    return true;
                if (role == "AuthAdmin" && st.loginInfo.isAuthAdmin)
                    return true;
                if (role == "DeptAdmin" && st.loginInfo.isDeptAdmin)
                    return true;
                if (role == "Designer" && st.loginInfo.isDesigner)
                    return true;
                if (role == "ProcessAdmin" && st.loginInfo.isProcessAdmin)
                    return true;
                if (role == "NoticeAdmin" && st.loginInfo.isNoticeAdmin)
                    return true;
                if (role == "LogAdmin" && st.loginInfo.isLogAdmin)
                    return true;
                if (role == "NfsAdmin" && st.loginInfo.isNfsAdmin)
                    return true;
                if (role == "DeptNfsAdmin" && st.loginInfo.isDeptNfsAdmin)
                    return true;
                if (role == "EveryOne")
                    return true;
            }
            return false;
        }
        protected void SaveConn2Session()
        {
            Session.SetConnInfo(thisConn);
        }
        /// <summary>
        /// Loaded once per user cache. When the user has a link id above zero, the design and
        /// read-write scope fields are taken from the "ESSystem" database's rule.
        /// </summary>
        protected CESType_AclRule AclRule
        {
            get
            {
                var ret = Cache.Get<CESType_AclRule>();
                if (ret == null)
                {
                    var GlobalService = new ESGlobalSafeRepo();
                    GlobalService.Connect(st);
                    ret = GlobalService.GetAclRule();
                    if (st.loginInfo.userLinkId > 0)
                    {
                        GlobalService.Connect(st, "ESSystem");
                        var esroot = GlobalService.GetAclRule();
                        ret.DgnDeptSet = esroot.DgnDeptSet;
                        ret.DgnRoleSet = esroot.DgnRoleSet;
                        ret.DgnScope = esroot.DgnScope;
                        ret.ExcludeAdmin = esroot.ExcludeAdmin;
                        ret.RWDeptSet = esroot.RWDeptSet;
                        ret.RWHasDesignAuth = esroot.RWHasDesignAuth;
                        ret.RWRoleSet = esroot.RWRoleSet;
                        ret.RWScope = esroot.RWScope;
                    }
                    if (ret == null)
                        throw new Exception(GlobalService.ErrNumber + ":" + GlobalService.ErrDescription);
                }
                return ret;
            }
        }
        protected string GetHostUrl()
        {
            var hostUrl = Request.Url.ToString().Substring(0, Request.Url.ToString().IndexOf("/api"));
            return hostUrl.TrimEnd(new char[] { '/' });
        }

        /// <summary>
        /// Rewrites angle-bracket references in an expression in either direction. With desc2Spec
        /// true, readable names become identifiers; with it false, identifiers become names. Text
        /// without both '&lt;' and '&gt;' is returned unchanged.
        /// </summary>
        protected string Desc2Spec_(int linkType, string linkId, string desc, bool desc2Spec)
        {
            if (!desc.Contains("<") || !desc.Contains(">"))
                return desc;
            string sVars = "";
            string sDescVars = "";
            cExpressionWrapper expWrapper = new cExpressionWrapper();
            // System variable names and their descriptions come back as two comma-separated lists
            // that are paired by position, so both must have the same count.
            expWrapper.GetSysVar(ref sVars, ref sDescVars, true);
            var aVars = sVars.Split(new char[] { ',' });
            var aDescVars = sDescVars.Split(new char[] { ',' });

            foreach (var v in new string[] { Util.GetString(mRm, "R589", "系统变量") })
            {
                for (int i = 0; i < aDescVars.Length; i++)
                {
                    string v2, v3;
                    if (desc2Spec)
                    {
                        v2 = aVars[i];
                        v3 = aDescVars[i];
                    }
                    else
                    {
                        v2 = aDescVars[i];
                        v3 = aVars[i];
                    }
                    v2 = "<" + v2 + ">";
                    v3 = "<" + v3 + ">";
                    desc = desc.Replace(v2, v3);
                }

            }
            // Link type 0 means a runtime table id: with desc2Spec, table "Order" (id 3) field
            // "Qty" (id 7) turns "<Order.Qty>" into "<T3.F7>", and a field alias is used in place
            // of its name when set.
            if (linkType == 0)
            {
                ESRtTableRepo esRtTableRepo = new ESRtTableRepo();
                esRtTableRepo.Connect(st);
                var filter = new CESType_FilterRtTable()
                {
                    RtId = linkId,
                    Style = 1
                };
                var rtTables = esRtTableRepo.GetAll(filter);
                foreach (var table in rtTables)
                {
                    foreach (var f in table.Fields)
                    {
                        string v2, v3;
                        if (desc2Spec)
                        {
                            v2 = table.Name + "." + (string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias);
                            v3 = "T" + table.Id + ".F" + f.Id;
                        }
                        else
                        {
                            v2 = "T" + table.Id + ".F" + f.Id;
                            v3 = table.Name + "." + (string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias);
                        }
                        v2 = "<" + v2 + ">";
                        v3 = "<" + v3 + ">";
                        desc = desc.Replace(v2, v3);
                    }

                }
            }
            else
            {
                // Any other link type treats linkId as an integer query id, and int.Parse throws
                // if it is not one. Query fields map "<QueryName.FldName>" to
                // "<T{DtId}.F{FldId}>".
                ESQryRepo esQryRepo = new ESQryRepo();
                esQryRepo.Connect(thisConn.m_stateForEsCore3);
                var qry = esQryRepo.GetOne(int.Parse(linkId), true, thisConn.m_stateForEsCore3.loginInfo.userId, false);
                for (int i = 0; i < qry.FldCount(); i++)
                {
                    var f = qry.Fld(i);
                    string v2, v3;
                    if (desc2Spec)
                    {
                        v2 = qry.Name + "." + f.FldName;
                        v3 = "T" + f.DtId + ".F" + f.FldId;
                    }
                    else
                    {
                        v2 = "T" + f.DtId + ".F" + f.FldId;
                        v3 = qry.Name + "." + f.FldName;
                    }
                    v2 = "<" + v2 + ">";
                    v3 = "<" + v3 + ">";
                    desc = desc.Replace(v2, v3);
                }
            }
            return desc;
        }
    }
}
