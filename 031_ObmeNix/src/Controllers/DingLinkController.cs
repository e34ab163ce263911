/*
 * Signs a DingTalk user into the application when they arrive from the DingTalk client. Index
 * looks up the configured DingApp for an agentId in StateManager.AllDingApps and renders it. Login
 * and DoWi share one flow. _GetUid takes the uid from the user cookie or from an OAuth code, and a
 * request with neither is sent to the DingTalk authorize URL from _OAuthUrl. A session that is
 * already valid for the agent skips sign-in; otherwise _Login signs in through the base Login.
 * Login ends at Home, and DoWi ends at the Wi controller with wiId.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Web;
using System.Web.Mvc;
using System.Web.UI;
using ObmeNix.Models;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// 代替钉钉的IdentityController。目的是在登录之前，能先跳转到钉钉登录
    /// https://forum.dingtalk.com/forum/topic/topicview/865008700014
    /// </summary>
    public class DingLinkController : _BaseController
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public DingLinkController() : base(false) { }

        /// <summary>
        /// 支持业务平台应用（微应用）在钉钉中使用免登功能。
        /// 通过钉钉客户端免登录服务端，业务系统可以用钉钉账户直接无缝登录，不用再输入帐号密码重新登录，避免给员工造成困扰。
        /// </summary>
        /// <param name="agentId"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActionResult Index(Int32 agentId)
        {
            //select apps by agentId
            DingApps allApps = StateManager.AllDingApps;
            // A null collection means no DingTalk app is configured at all; the error goes into
            // the ViewBag and is shown through m_err.
            if (allApps == null)
            {
                SetErrorIntoViewBag(-1, "Dingding APP does not setup");
                return ShowError(m_err);
            }

            // Apps are keyed by agentId, so an unknown id gets its own error message instead of a
            // failed lookup.
            if (!allApps.ContainsKey(agentId))
            {
                SetErrorIntoViewBag(-1, "Agent " + agentId.ToString() + " not exist");
                return ShowError(m_err);
            }

            DingApp thisApp = allApps[agentId];
            DingHelper helper = new DingHelper();
            helper.Init(thisApp.CorpId, thisApp.Secret, agentId, thisApp.AppKey);

            ViewBag.AppRoot = WebUtility.GetAppRoot(Request);

            return View("Index", thisApp);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActionResult Login(Int32 agentId, string code)
        {
            string uid = _GetUid(agentId, code);
            // No cookie and no code means the user has not been through OAuth yet, so the browser
            // is sent to the authorize URL. Its redirect_uri is this same URL, so the callback
            // runs this action again with code set.
            if (uid == "" && code == "") 
            {
                //redirect to login.dingtalk.com oauth
                Response.Redirect(_OAuthUrl());
            }
            if (_CheckSessionVallid(agentId))
            {
                StateManager.log.log($"uid {uid}, has loggon");
                return RedirectToAction("Index", "Home");
            }
            StateManager.log.log($"uid {uid}, doing logon prepare");
            //need to do login
            string errMsg = "";
            bool success = false;
            // A failed sign-in redirects to Home/NotifyDingLogonErr with the agent, the uid and
            // error code 2.
            success = _Login(agentId, uid, out errMsg);
            if (!success) 
            {
                return RedirectToAction("NotifyDingLogonErr", "Home", new { agentId = agentId, uid = uid, errCode = 2 }); 
            }
            return RedirectToAction("Index", "Home"); 
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActionResult DoWi(Int32 agentId, string wiId, string code = "")
        {
            // Same flow as Login, but a valid session goes to Wi/DoWi and a fresh sign-in goes to
            // Wi/Index with force set to 1.
            string uid = _GetUid(agentId, code);
            if (uid == "" && code == "")
            {
                //redirect to login.dingtalk.com oauth
                Response.Redirect(_OAuthUrl());
            }
            if (_CheckSessionVallid(agentId))
            {
                return RedirectToAction("DoWi", "Wi", new { wiId = wiId });
            }
            string errMsg = "";
            bool success = false;
            success = _Login(agentId, uid, out errMsg);
            if (!success)
            {
                // Here a failed sign-in renders the Err view with m_err instead of redirecting.
                return View("Err", m_err);
            }
            return RedirectToAction("Index", "Wi", new { wiId = wiId, force = 1});
        }

        #region private functions

        /// <summary>
        /// The cookie wins over the code: the code is exchanged through the agent's DingHelper only
        /// when the cookie is empty, and a non-empty result is written back to the cookie for later
        /// requests. Returns an empty string when neither source gives an id; a missing helper also
        /// records its error in m_err.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string _GetUid(Int32 agentId, string code = "")
        {
            string cookieUid = "";
            //try to get uid from cookie
            cookieUid = WebUtility.GetUserCookie(this);

            if (cookieUid == "" && code != "")
            {
                string errMsg = "";
                var dingHelper = StateManager.GetDingHelper(agentId, ref errMsg);
                if (dingHelper == null)
                {
                    m_err.SetError(errMsg);
                    return "";
                }
                //if no, use the code to get a userId
                cookieUid = dingHelper.GetUserId(code);
                //store it into cookie
                if (!string.IsNullOrEmpty(cookieUid))
                {
                    WebUtility.SetUserCookie(this, cookieUid);
                }
            }
            return cookieUid;
        }

        /// <summary>
        /// Signs in with the agent's DingApp database, the server and port from
        /// StateManager.ServerInfo, the uid, an empty password and the DingTalk login type. An
        /// unknown agentId fails before Login is tried; a failed Login leaves its reason in m_err,
        /// which is copied to errMsg and logged.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool _Login(Int32 agentId, string uid, out string errMsg)
        {
            if (!StateManager.AllDingApps.ContainsKey(agentId))
            {
                errMsg = "No this agentId:" + agentId.ToString();
                return false;
            }
            var dingApp = StateManager.AllDingApps[agentId];
            string db = dingApp.Db;
            errMsg = "";
            bool isPasswordExpired = false;
            bool success = false;

            string server = StateManager.ServerInfo.Server;
            CESEnum_LoginErrResult errResult = default(CESEnum_LoginErrResult);
            success = Login(StateManager.ServerInfo.Server, StateManager.ServerInfo.Port, db, uid, "", ref isPasswordExpired, ref errResult, CESEnum_LoginType.DingTalk, 2, 0, "", "", agentId);
            if (!success)
            {
                errMsg = m_err.ToString();
                StateManager.log.log("Exception:DingLink/Login error:" + errMsg);
            }
            return success;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string _OAuthUrl()
        {
            // client_id is the CorpId of the first configured app whatever the agentId.
            // redirect_uri is the current request URL, encoded for the query string, and state is
            // a 10-character random string.
            return string.Format("https://login.dingtalk.com/oauth2/auth?redirect_uri={1}&response_type=code&client_id={0}&scope=openid&state={2}",
                StateManager.AllDingApps.FirstItem().CorpId, HttpUtility.UrlEncode(HttpContext.Request.Url.ToString()), Pubfunc.RandomString(10));
        }
        #endregion

    }
}
