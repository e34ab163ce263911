/*
 * Serves as the common base for the MVC controllers: it signs a user in against the back end,
 * keeps the resulting connection in the ASP.NET session, and gives later actions that connection
 * and its error state. Login builds the connection request, opens the connection, ends any session
 * id kept under "sp", records the new one and updates the db cookie. CurrentConnState then reads
 * the session on each request and asks for a relogin through m_err and ViewBag when the state is
 * unassigned. LoginWithOuterLink caches, per db and link, whether a link carries its own
 * credentials and, if it does, logs in with them. Most methods catch exceptions and record them in
 * m_err instead of throwing.
 */
using ESCore3;
using ObmeNix.Models;
using ESWeb10.ESWeb10;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.SessionState;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// 未登录狗、已登录狗、未绑定userId狗
    /// </summary>
    [UserAuthorize]
    public class _BaseController : Controller
    {
        protected const string cstNewsUrl = "http://www.dormero.com/chinese/mindex3.htm";
        protected const int cstMpAgentId = 9999999, cstMiniAgentId = 9999998;

        /// <summary>
        /// Holds the last error of this controller instance; Login, CurrentConnState and the form
        /// helpers write to it, and NeedRelogin marks a lost or missing login.
        /// </summary>
        protected CESError m_err;
        /// <summary>
        /// Set by CurrentConnState from the session, and IsAdmin reads it, so CurrentConnState must
        /// run earlier in the action.
        /// </summary>
        protected ESWeb10.ESWeb10.connInfo thisConn;
        public _BaseController(bool isHome = false)
        {
            m_err = new CESError();
            IsHome = isHome;
        }

        private bool isHome;
        protected bool IsHome { get { return isHome; } set { isHome = value; } }
        protected HttpSessionState MySession { get { return HttpContext.ApplicationInstance.Context.Session; } }

        protected void ReloginOnIESWeb3()
        {
        }

        protected void LoginOnIEsWeb3(string openId, string db)
        {
        }

        /// <summary>
        /// 从Cache中抽取此db此rtId对应的公共cn计算, 如果是外部链接, 还会自动完成主cn的登录
        /// </summary>
        protected CESTypeConnState LoginWithOuterLink(string db, string rtId) 
        {
            // The cached dictionary maps "db|rtId" to (is outer link, login, password) and is
            // shared by all requests, so every access below takes a lock on it.
            Dictionary<string, Tuple<bool, string, string>> dic = HttpContext.Cache.Get("dic") as Dictionary<string, Tuple<bool, string, string>>;
            if (dic == null)
            {
                dic = new Dictionary<string, Tuple<bool, string, string>>();
                // Cache.Add returns the already cached object when another request added "dic"
                // first, and null otherwise, so the ?? keeps whichever dictionary actually sits in
                // the cache; it expires after 20 minutes without access.
                dic = (HttpContext.Cache.Add("dic", dic, null, System.Web.Caching.Cache.NoAbsoluteExpiration, new TimeSpan(0, 20, 0), System.Web.Caching.CacheItemPriority.Normal, null) as Dictionary<string, Tuple<bool, string, string>>) ?? dic;
            }
            Tuple<bool, string, string> tuple;
            bool cached;
            lock (dic) { cached = dic.ContainsKey(db + "|" + rtId); }
            if (!cached)
            {
                // This default (false, "", "") is cached as well, so a link that is not an outer
                // link, or whose link user is missing, is not looked up again while the entry
                // lives.
                tuple = new Tuple<bool, string, string>(false, "", "");
                CESTypeConnState cn = ObmeNix.Models.StateManager.StaticConn;
                cn.db = db;

                MbFuncInfoRepository funcInfoRepo = new MbFuncInfoRepository(cn);
                MbFuncInfo info = funcInfoRepo.GetFuncInfoByLinkId(rtId);
                if (info.IsOuterLink)
                {
                    ESUserRepo userRepo = new ESUserRepo();
                    userRepo.Connect(cn, "", "");
                    // The link's configured user supplies the login and the password from
                    // GetPwdForOuterLogin; if that user is not found, the default tuple stays.
                    ESUser user = userRepo.GetOne(info.LinkUserId);
                    if (user != null)
                    {
                        tuple = new Tuple<bool, string, string>(true, user.Login, user.GetPwdForOuterLogin());
                    }
                }
                lock (dic) { dic[db + "|" + rtId] = tuple; }
            }
            // Read again under the lock, because the entry may have been written by this call or
            // by another request.
            lock (dic) { tuple = dic[db + "|" + rtId]; }
            if (tuple.Item1)
            {
                bool bExp = false;
                var loginType = CESEnum_LoginType.mobile;
                CESEnum_LoginErrResult loginResult = default(CESEnum_LoginErrResult);
                // A mobile-type login with the cached credentials; on success the new session
                // state is returned, otherwise the default state, which callers must treat as not
                // logged in.
                if (Login(ObmeNix.Models.StateManager.ServerInfo.Server, ObmeNix.Models.StateManager.ServerInfo.Port, db, tuple.Item2, tuple.Item3, ref bExp, ref loginResult, loginType))
                {
                    return this.CurrentConnState();
                }
            }
            return default(CESTypeConnState);
        }

        /// <summary>The current connection state under the name 019's controllers call.</summary>
        protected CESTypeConnState CurrentEsConnState()
        {
            return CurrentConnState();
        }

        protected bool IsAdmin()
        {
            return thisConn.m_stateForEsCore3.loginInfo.isAdmin;
        }

        /// <summary>
        /// 当页面不需要Login再次登录， 仅获取已登录的Conn
        /// </summary>
        /// <returns></returns>
        protected CESTypeConnState CurrentConnState()
        {
            try
            {
                // A missing session entry falls back to an empty connInfo instead of failing.
                if (HttpContext.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State] != null)
                {
                    thisConn = (ESWeb10.ESWeb10.connInfo)HttpContext.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State];
                }
                else {
                    thisConn = new connInfo();
                }

                CESTypeConnState state = thisConn.m_stateForEsCore3;

                // StateManager.AppRoot is shared, so once a request arrives over HTTPS the root
                // stays switched to https for every later request.
                if (Request.IsSecureConnection && !StateManager.AppRoot.Contains("https://"))
                {
                    StateManager.AppRoot = StateManager.AppRoot.Replace("http://", "https://");
                }

                // An assigned value of 0 means there is no logged-in state: the error is recorded
                // with NeedRelogin set, and the ViewBag flag is true only when IsHome is set.
                if (state.assigned == 0)
                {
                    m_err.SetError(101, "login consign expired!", "", CESEnum_ErrType.stage);
                    m_err.NeedRelogin = true;
                    ViewBag.ErrorConsignExpired = IsHome;
                }
                if (state.assigned == 0)
                {
                    m_err.SetError(102, "net invalid!", "", CESEnum_ErrType.stage);
                    m_err.NeedRelogin = true;
                    ViewBag.ErrorNetInvalid = IsHome;
                }
                return state;
            }
            catch (System.Exception ex)
            {
                // Any failure while reading the session gives a fresh empty state, error 103 and a
                // relogin request.
                StateManager.log.log(ex.ToString());
                m_err.SetError(103, "net invalid!", "", CESEnum_ErrType.stage);
                m_err.NeedRelogin = true;
                ViewBag.ErrorNetInvalid = IsHome;
                return new CESTypeConnState();
            }
        }
        protected ActionResult ShowError(CESError err)
        {
            return View("CpError", err);
        }
        /// <summary>
        /// 已经用cook中的uid loginWithOpenId()， 检查sesId， agentId 证实session正在活动中
        /// </summary>
        /// <param name="agentId"></param>
        /// <returns></returns>
        protected bool _CheckSessionVallid(int agentId = 0)
        {
            // Valid only when the session cookie is present, the state is assigned, its sesId
            // equals the cookie, and agentId equals the wx or ding agent id stored at login; the
            // default agentId of 0 matches a login made with neither id.
            string sesId = WebUtility.GetSessionCookie(this);
            if (sesId == "") return false;
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0) return false;
            if (sesId == conn.loginInfo.sesId && (agentId == conn.clientInfo.wxAgentId || agentId == conn.clientInfo.dingAgentId)) return true;
            return false;
        }

        // 有顺序： 微信ESWeb2->ESWeb1(getInitConn)->Web3( session是否已被terminate, 如没有,此次会话将被中断， 不能进行多次登录)
        protected bool Login(string server, int port, string db, string uid, string pwd, ref bool bExpired, 
            ref CESEnum_LoginErrResult loginErrResult, 
            CESEnum_LoginType loginType, short verifyLevel = 0, int wxagentId = 0, string appServer = "", string verCode="", int dingagentId=0)
        {
            try
            {
                ESUserConnRepo uRepo = new ESUserConnRepo();
                CESTypeConnApplyInfo aInfo = new CESTypeConnApplyInfo();
                CESTypeConnRet connApplyRet = new CESTypeConnRet();
                aInfo.AppNo = CESEnum_AppNo.ObmeNix;
                aInfo.changePwd = false;
                aInfo.db = db;
                aInfo.errTimes = 0;
                aInfo.hostname = Request.UserHostName;
                // GetIp replaces a loopback address with the machine's own addresses and sets
                // hostname to the machine name.
                aInfo.ipAddr = GetIp(Request.UserHostAddress, ref aInfo.hostname);
                aInfo.loginAddtional = "";
                aInfo.loginName = uid;
                aInfo.loginType = loginType;
                aInfo.mustUpgrade = false;
                aInfo.newPwd = "";
                aInfo.noAuthFromCmd = false;
                aInfo.openId = "";
                aInfo.port = port;
                aInfo.pwd = pwd;
                aInfo.server = server;
                aInfo.uidMatchedByFp = 0;
                aInfo.userVerifyLevel = verifyLevel;
                aInfo.verCode = verCode;

                CESTypeConnState stateNew = new CESTypeConnState ();
                // On failure the back end's login error kind is passed back through loginErrResult
                // and its message is kept in m_err.
                bool rlt = uRepo.GetInitConn(aInfo, ref connApplyRet, ref stateNew);
                if (!rlt)
                {
                    loginErrResult = connApplyRet.loginErrResult;
                    m_err.SetError(uRepo.ErrNumber, uRepo.ErrDescription, "", CESEnum_ErrType.stage);
                    return false;
                }

                stateNew.isWeb = true;
                // getLoginOtherInfo fills the static LoginInfo.feature, which is then copied into
                // the state; a value of 1 or less stops the login with error -101.
                ObmeNix.Models.LoginInfo.getLoginOtherInfo(ref stateNew, stateNew.clientInfo.version, ref ObmeNix.Models.LoginInfo.feature);
                stateNew.loginInfo.feature = ObmeNix.Models.LoginInfo.feature;
                if(ObmeNix.Models.LoginInfo.feature <= 1)
                {
                    m_err.SetError(-101, "license feature未授权，为保证并发数请刷新license文件。", "", CESEnum_ErrType.stage);
                    return false;
                }
                
                string sessionId = "";
                // A previous login in this session left its session id under "sp"; that id is
                // terminated before the new one is stored, and a failed termination is only
                // logged, so the login goes on.
                if (HttpContext.Session["sp"] != null)
                {
                    sessionId = HttpContext.Session["sp"].ToString();
                    ESSessionRepo irepo = new ESSessionRepo();
                    irepo.Connect(stateNew);
                    if (!irepo.Terminate(sessionId, ""))
                    {
                         ObmeNix.Models.StateManager.log.log(String.Format("ObmeNix Terminate sessionId Faild,  最有可能的原因是 license路数不足。 错误信息为: {0}", irepo.ErrDescription));
                    }
                }

                HttpContext.Session["sp"] = stateNew.loginInfo.sesId;
                stateNew.clientInfo.wxAgentId = wxagentId;
                stateNew.clientInfo.dingAgentId = dingagentId;
                stateNew.clientInfo.appServer = appServer;
                // loginFromApp is true only when neither agent id was given, e.g. wxagentId 0 and
                // dingagentId 0.
                stateNew.clientInfo.loginFromApp = wxagentId == 0 && dingagentId==0;
                // A static, so it holds the admin flag of the most recent login in the process,
                // not of this request's user.
                ObmeNix.Models.LoginInfo.IsAdmin = stateNew.loginInfo.isAdmin;
                ESWeb10.ESWeb10.connInfo tmpConn = new connInfo
                {
                    loginType = CESEnum_LoginType.web,
                    m_stateForEsCore3 = stateNew,
                    clnVersion = stateNew.clientInfo.version,
                    feature = ObmeNix.Models.LoginInfo.feature
                };
                HttpContext context = HttpContext.ApplicationInstance.Context;
                // AfterLogin gets this session and the pic folder under the site root; the
                // connInfo passed by ref is the one the user and home lookups below connect with.
                ESWeb10.ESWeb10.EsWebCore.AfterLogin(ref tmpConn, true, context.Session, context.Server.MapPath("\\") + "pic\\");
                ESUserRepo uRepo1 = new ESUserRepo();
                uRepo1.Connect(tmpConn.m_stateForEsCore3, "", "");
                ESUser uesUser = uRepo1.GetOne(stateNew.loginInfo.userId);
                // User and home settings are read once here and kept in the session for later
                // requests.
                HttpContext.Session["needChangePwd"] = uesUser.UType != CESEnum_UserType.viewer || uesUser.PwdNoChange;
                ESHomeRepo hrepo = new ESHomeRepo();
                hrepo.Connect(tmpConn.m_stateForEsCore3, "", "");
                ESHome hguart = hrepo.GetOne(true);
                HttpContext.Session["ConsolidatedAccount"] = hguart.ConsolidatedAccount;

                string dbCookie = WebUtility.GetDbCookie(this);
                if (string.IsNullOrEmpty(dbCookie))
                {
                    dbCookie = db;
                }
                else
                {
                    // Puts the current db first and removes earlier copies of it,
                    // case-insensitively; e.g. db "B" with cookie "a,b,c" splits and filters to
                    // "a,c", giving "B,a,c".
                    dbCookie = db + "," + string.Join(",", dbCookie.Split(',').Where(n => n.ToLower() != db.ToLower()).ToArray()).Trim(',');
                }
                WebUtility.SetDbCookie(this, dbCookie);
                return true;
            }
            catch (Exception ex)
            {
                // Any exception is recorded in m_err and logged, and the login is reported as
                // failed.
                m_err.SetError(ex, -1, CESEnum_ErrType.other);
                ObmeNix.Models.StateManager.log.log("ObmeNix Login failed: " + m_err.ErrDescription);
                return false;
            }
        }

        protected bool Logout()
        {
            try
            {
                HttpContext context = HttpContext.ApplicationInstance.Context;
                EsWebCore.logout(context.Session);
                // After the session logout, zip packages matching obmenix*.zip and then
                // ESWebSource*.zip in the application base folder are deleted; an IO failure
                // returns false with the error in m_err, although the session logout has already
                // run.
                string[] files = System.IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "obmenix*.zip"); //删除根目录下zip包
                if (files != null && files.Length > 0)
                {
                    foreach (string file in files)
                    {
                        if (System.IO.File.Exists(file))
                            System.IO.File.Delete(file);
                    }
                }
                files = System.IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "ESWebSource*.zip"); //删除根目录下zip包
                if (files != null && files.Length > 0)
                {
                    foreach (string file in files)
                    {
                        if (System.IO.File.Exists(file))
                            System.IO.File.Delete(file);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.sort);
                return false;
            }
        }
        /// <summary>
        /// 由于登录后conn会存入session, 故成功从服务器端取回session中的conn即完成服务器验证
        /// </summary>
        /// <returns></returns>
        protected ESWeb10.ESWeb10.connInfo GetConn()
        {
            try
            {
                ESWeb10.ESWeb10.connInfo conn = (ESWeb10.ESWeb10.connInfo)HttpContext.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State];
                return conn;
            }
            catch (Exception ex)
            {
                // Any failure while reading the session entry is recorded in m_err, and an empty
                // connInfo is returned.
                m_err.SetError(ex, -1, CESEnum_ErrType.other);
                return new ESWeb10.ESWeb10.connInfo();
            }
        }
        protected MbForm GetNewForm(string rtId)
        {
            try
            {
                ESWeb10.ESWeb10.connInfo conn = (ESWeb10.ESWeb10.connInfo)HttpContext.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State];
                HttpContext context = HttpContext.ApplicationInstance.Context;
                // CurrentConnState runs for its effects: it refreshes thisConn and asks for a
                // relogin in m_err and ViewBag when the session has no logged-in state. On any
                // exception the method returns null, so callers must check.
                CESTypeConnState state = this.CurrentConnState();
                return new MbForm(rtId, conn, context);
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.other);
                return null;
            }
        }
        protected IESFormList GetNewFormList(string rtId)
        {
            try
            {
                ESWeb10.ESWeb10.connInfo conn = (ESWeb10.ESWeb10.connInfo)HttpContext.Session[ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State];
                // Same sequence as GetNewForm, without the HttpContext; a failure also returns
                // null.
                CESTypeConnState state = this.CurrentConnState();
                return new MbFormList(rtId, conn);
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.other);
                return null;
            }
        }
        protected void SetErrorIntoViewBag(CESError err)
        {
            SetErrorIntoViewBag(err.ErrNumber, err.ErrDescription);
        }
        protected void SetErrorIntoViewBag(int errNumber, string errDesc)
        {
            // The error is stored in m_err as well, so m_err and ViewBag agree.
            m_err.SetError(errNumber, errDesc, "", CESEnum_ErrType.stage);
            ViewBag.ErrNumber = errNumber;
            // "\r\n" is replaced before "\n" so a Windows line break becomes a single <br> with no
            // stray carriage return; e.g. "a\r\nb" becomes "a<br>b".
            ViewBag.ErrDescription = errDesc.Replace("\r\n", "<br>").Replace("\n", "<br>");
        }
        protected void SetErrorIntoViewBag(System.Exception ex)
        {
            SetErrorIntoViewBag(-1, ex.Message);
        }
        private string GetIp(string sIps, ref string hostName)
        {
            // Only a loopback address is rewritten: "::1" becomes the machine's addresses that are
            // not IPv6 link-local, joined by commas, and Substring(1) drops the leading comma.
            if (sIps == "::1" || sIps == "127.0.0.1")
            {
                int i;
                sIps = "";
                System.Net.IPHostEntry ipHost = System.Net.Dns.GetHostEntry(Environment.MachineName);
                hostName = Environment.MachineName;
                for (i = 0; i <= ipHost.AddressList.Length - 1; i++)
                {
                    if (!ipHost.AddressList[i].IsIPv6LinkLocal)
                    {
                        sIps = sIps + "," + ipHost.AddressList[i].ToString();
                    }
                }
                sIps = sIps.Substring(1);
            }
            return sIps;
        }
    }
}
