/*
 * Signs users in from Feishu links. Index and DoWi first check that the requested Feishu app is
 * configured, then hand off to Login. Login finds the user id in a cookie, or gets it from the
 * Feishu helper using the OAuth code after checking the state cookie. With neither an id nor a
 * code, it redirects to the authorize URL built by _OAuthUrl. It then reuses a still-valid token
 * or signs in through _Login, picks the mobile start page or a work-item form, and appends the
 * token as estoken. _GetRedirectUrl supplies the same callback address to both the authorize
 * request and the code exchange.
 */
using System;
using System.Web.Mvc;
using EsWeb.Models;
using System.Text;
using System.Web;
using System.Security.Cryptography;
using EsWeb.Utility;
using Newtonsoft.Json;

namespace EsWeb.Controllers
{
    [AllowAnonymous]
    public class FsLinkController : BaseApiController
    {
        public const string URL = "https://accounts.feishu.cn/";

        /// <summary>
        /// 进入工作台。
        /// （未登录的话，转去登录；已登录的话，跳转至主界面）
        /// 
        /// 这一个是飞书登录回调的地址。
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="code">To get UserId this Email</param>
        public ActionResult Index(string appId = "", string code = "")
        {
            // GetFsApp is called first so that AllFsApps is loaded before it is read; DoWi reads
            // AllFsApps without this call.
            StateManager.GetFsApp();
            FsApps apps = StateManager.AllFsApps;
            if (apps == null)
            {
                return Redirect("~/iesweb/error.html?msg=未设置飞书应用。");
            }
            else if (!apps.ContainsKey(appId))
            {
                return Redirect("~/iesweb/error.html?msg=未找到当前飞书应用。");
            }

            // Index passes an empty wiId, so Login skips the work-item branch and ends on a start
            // page.
            return Login(appId, "", code);
        }
        /// <summary>
        /// DoWi 消息发来的地址。
        /// （未登录的话，转去登录；已登录的话，OK 了）
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="code">To get UserId this Email</param>
        /// <param name="wiId"></param>
        /// <returns></returns>
        public ActionResult DoWi(string appId, string code = "", string wiId = "")
        {
            FsApps apps = StateManager.AllFsApps;
            if (apps == null)
            {
                return Redirect("~/iesweb/error.html?msg=未设置飞书应用。");
            }
            else if (!apps.ContainsKey(appId))
            {
                return Redirect("~/iesweb/error.html?msg=未找到当前飞书应用。");
            }

            return Login(appId, wiId, code);
        }

        /// <summary>
        /// 登录并跳转
        /// </summary>
        /// <param name="appId"></param>
        /// <param name="wiId">wiId中的id大小写敏感。所以wiid最好和WI保持一致，大写（WI830412172434227200）</param>
        /// <param name="code"></param>
        /// <returns></returns>
        public ActionResult Login(string appId, string wiId = "", string code = "")
        {
            string uid = _GetUid(appId, code);

            // Only the case with no cookie id and no code goes to Feishu; a code that yields no id
            // still continues, with an empty uid.
            if (uid == "" && code == "")
            {
                Response.ContentType = "application/x-www-form-urlencoded";
                return Redirect(_OAuthUrl(appId));
            }

            string host = "";
            string distLocation = null;
            string jwt = "";

            // When the previous token is still valid, the desk page is chosen because no user
            // object is loaded to read the first-page option from.
            if (_CheckSessionVallid(ref jwt, appId))
            {
                StateManager.log.log(string.Format("{0} 进入 m/main, 上次登录还有效", uid));
                host = "~/iesweb/m.html#/desk";
            }
            else // 上次登录的 jwt 无效了
            {
                StateManager.log.log(string.Format("{0} 进入 m/main, 上次登录失效了，自动登录，然后转去主界面", uid));

                string errMsg = "";
                bool loginResult = false;
                ESUser AccUser = null;

                loginResult = _Login(ref jwt, ref AccUser, appId, uid, out errMsg);
                if (!loginResult)
                {
                    StateManager.log.log("Error in FsLink.Login: " + errMsg);
                    // A failed login sends the user to the mobile index with the app id, the uid
                    // and from=3.
                    return Redirect(EsWeb.Models.WebUtility.GetAppRoot(Request) + "api/mb/index/?FsAppId=" + appId + "&uid=" + uid + "&from=3");
                }
                else
                {
                    if (AccUser.Options.MbFirstPage == CESEnum_MbFirstPage.Todo)
                        host = "~/iesweb/m.html#/todo";
                    else
                        host = "~/iesweb/m.html#/desk";
                }
            }

            // The prefix check ignores case, so "WI…" and "wi…" both enter, but wiId itself is
            // passed to DoWi unchanged.
            if (wiId.ToLower().StartsWith("wi"))
            {
                MbFormList list = new MbFormList("", thisConn);
                DoWiData data = list.DoWi(wiId, 2);
                if (list.ErrNumber != 0)
                {
                    return Redirect("~/iesweb/error.html?msg=" + HttpUtility.UrlEncode(list.ErrDescription) + "&ret=todo");
                }

                host = "~/iesweb/m.html#/form-fill?rtId=" + data.rtId +
                    "&rcId=" + data.rcId +
                    "&op=1&wiId=" + data.wiId +
                    "&canUntreadWi=" + data.canUntreadWi +
                    "&source=" + 3;
            }

            // The token is joined with "?" when the chosen path has no query yet (for example
            // "#/desk?estoken=…"), and with "&" after the form-fill parameters.
            string prefix = host;
            string pos;
            if (!host.Contains("?"))
            {
                pos = "?";
            }
            else
            {
                pos = "&";
            }

            host = prefix + pos + "estoken=" + jwt;

            return Redirect(host);
        }

        /// <summary>
        /// Returns the cookie id when there is one. Otherwise it exchanges the code only when the
        /// FsOAuthState cookie equals the state query value, and returns "" on a mismatch, a
        /// missing helper or an empty code.
        /// </summary>
        private string _GetUid(string FsAppId, string code = "")
        {
            string uid = WebUtility.GetUserCookie(this);

            if (uid == "" && code != "")
            {
                string errMsg = "";
                HttpCookie stateCookie = Request.Cookies["FsOAuthState"];
                string state = Request.QueryString["state"];
                if (stateCookie == null || string.IsNullOrEmpty(state) || stateCookie.Value != state)
                {
                    return "";
                }

                IFsHelper helper = StateManager.GetFsHelperByAppId(FsAppId, ref errMsg);
                if (helper == null)
                {
                    return "";
                }

                // The redirect address must match the one sent in the authorize request, which is
                // why both come from _GetRedirectUrl.
                uid = helper.GetUserId(code, _GetRedirectUrl());
                if (!string.IsNullOrEmpty(uid))
                {
                    // Storing the id in a cookie lets later requests skip the code exchange.
                    WebUtility.SetUserCookie(this, uid);
                }
            }

            return uid;
        }

        private bool _Login(ref string jwtToken, ref ESUser user, string FsAppId, string uid, out string errMsg)
        {
            // An unknown app id triggers one reload of the app list before the login is refused.
            if (!StateManager.AllFsApps.ContainsKey(FsAppId))
            {
                StateManager.GetFsApp();
                if (!StateManager.AllFsApps.ContainsKey(FsAppId))
                {
                    errMsg = "Can not find a FsApp with FsAppId: " + FsAppId;
                    return false;
                }
            }

            string db = StateManager.AllFsApps[FsAppId].Db;
            errMsg = "";
            bool IsLock = false;
            bool loginRet = false;
            CESEnum_LoginErrResult errFlag = CESEnum_LoginErrResult.kLoginNoError;
            try
            {
                loginRet = LoginFromMobile(ref jwtToken, ref user,
                    StateManager.ServerInfo.Host, StateManager.ServerInfo.Port, db,
                    uid, "", ref IsLock, ref errFlag, CESEnum_LoginType.logFs, 2,
                    0, "", "", 0L, "", "", FsAppId);

                if (!loginRet)
                {
                    StateManager.log.log("Error in FsLink._Login: " + errMsg);
                }
                else if (st.loginInfo.feature < 7)
                {
                    BaseLogOut();
                    Response.Write(Util.GetString(mRm, "R629", "此套餐不支持飞书应用"));
                    return false;
                }
            }
            catch (Exception ex)
            {
                // After an exception, loginRet keeps the value it had when the exception was
                // thrown.
                errMsg = ex.Message;
            }

            return loginRet;
        }

        private string _OAuthUrl(string appId)
        {
            // An empty or unknown app id falls back to the first configured app.
            if (string.IsNullOrEmpty(appId) || !StateManager.AllFsApps.ContainsKey(appId))
            {
                appId = StateManager.AllFsApps.FirstItem().FsAppId;
            }
            // A fresh 10-character state goes both into an HttpOnly cookie and into the URL, so
            // _GetUid can compare the two on the callback.
            string state = Pubfunc.RandomString(10);
            Response.Cookies.Add(new HttpCookie("FsOAuthState", state) { HttpOnly = true });
            string url = string.Format(
               "https://accounts.feishu.cn/open-apis/authen/v1/authorize?client_id={0}&response_type=code&redirect_uri={1}&state={2}",
               appId, HttpUtility.UrlEncode(_GetRedirectUrl(), Encoding.UTF8), state);
            StateManager.log.log(url);
            return url;
        }

        /// <summary>
        /// 获取回调页地址
        /// </summary>
        /// <returns></returns>
        private string _GetRedirectUrl()
        {
            string target = "";

            string strCurUrl = EsWeb.Utility.Extensions.Url(HttpContext.Request);
            // A current URL already under WxAppRoot is used as is.
            if (strCurUrl.Contains(StateManager.WxAppRoot))
            {
                target = strCurUrl;
            }
            else
            {
                StateManager.log.log("requestUrl:" + strCurUrl);

                // Otherwise the text after the last "/esweb/" (found case-insensitively) is
                // appended to WxAppRoot; for example, ".../ESWeb/fslink/index" becomes WxAppRoot +
                // "fslink/index".
                target = StateManager.WxAppRoot + strCurUrl.Substring(strCurUrl.ToLower().LastIndexOf("/esweb/") + "/ESWeb/".Length);
            }

            return target;
        }
    }
}
