/*
 * Serves the mobile client's entry points: Index and Setup redirect to the mobile login page and
 * the app package, LoginFromApp signs a user in from request fields and answers with a
 * JSONP-wrapped landing URL, LoginInit puts a session id back into the session cookie, and
 * AppLogin sets the state of a login token. LoginFromApp and the base class's login share state
 * through m_err, st and thisConn, which the login call must fill before the success branch reads
 * them. When the app server is not HTTPS, the landing URL carries an appc value built by Encrypt3
 * of the session id with the token, and LoginInit runs the matching Decrypt3 with the estoken
 * header.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;
using Newtonsoft;
using Newtonsoft.Json;

using System.Collections;
using System.Dynamic;


using System.Net;
using System.Web.Http.Routing;
using EsWeb.Utility;

using System.Web.Util;
using System.Web.Security;
using System.Text.RegularExpressions;

namespace EsWeb.Controllers
{
    [AllowAnonymous]
    public class MController : BaseApiController
    {
        [HttpGet]
        public void Index(string db = "",
        long wxAgentId = 0,
        long dingAgentId = 0,
        string fromMenuId = "",
        string appServer = "",

        string newsUrl = "",
        string miniOpenId = "",
        string wxUid = "",
        string[] dbList = null
        )
        {
            string str = HttpContext.Request.AbsoluteUri();
            string s = "";

            if (str.IndexOf("/m/?") > 0)
            {
                s = str.Replace(Models.WebUtility.GetAppRoot(Request) + "m/", "~/iesweb/m/login.html");
            }
            // With no "/m/?" in the URL, the redirect goes to the relative login page and no query
            // is carried over.
            if (string.IsNullOrEmpty(s))
            {
                s = "iesweb/m/login.html";
            }
            Response.Redirect(s);
        }

        [HttpGet]
        public void Setup()
        {
            string s = HttpContext.Request.AbsoluteUri();
            s = "ESApp2.apk";
            Response.Redirect(s);
        }

        public void LoginFromApp(string callbackparam)
        {

            // Clearing m_err first means HasError below reflects only this request.
            m_err.Reset();

            ESServerInfo serverinfo = StateManager.ServerInfo;
            // An empty host sets the error, so the login block is skipped and the message is
            // returned in "ans".
            if (serverinfo.Host == "")
            {
                m_err.SetError("需要系统管理员先做初始设置，然后您才能在手机上操作。", CESEnum_ErrType.Customed);
            }

            StateManager.TLoginFrom from = StateManager.CheckLoginType(Request.UserAgent);

            CESEnum_LoginErrResult retloginresult = CESEnum_LoginErrResult.kLoginError;
            string strToken = "";

            bool bRedriectToHttps = false;

            if (!m_err.HasError())
            {
                bool mustUpdateProfit = false;
                string db = Request["db"];
                string uId = Request["uId"];
                string pwd = Request["pwd"];

                string appServer = Request["appServer"];
                string bremPwd = Request["rememberPwd"];
                string vercode = Request["verCode"];

                if (string.IsNullOrEmpty(bremPwd))
                {
                    bremPwd = "0";
                }
                // A missing flag counts as "0", and the password is remembered only when the flag
                // is "1" and a password was sent.
                short iToRememberPwd = (short)(bremPwd == "1" && !string.IsNullOrEmpty(pwd) ? 1 : 0);
                ESUser user = null;
                // The result, token and user come back through ref arguments; loginok only gates
                // saving the cookie, while the branch below is chosen by m_err.HasError().
                bool loginok = LoginFromMobile(ref strToken, ref user, serverinfo.Host, serverinfo.Port, db, uId, pwd, ref mustUpdateProfit, ref retloginresult, from.iLoginType, iToRememberPwd, 0, appServer, vercode);

                if (loginok)
                {
                    SaveAppServerToCookie(appServer, db);
                }


                if (!(appServer ?? "").ToLower().StartsWith("https://"))
                {
                    bRedriectToHttps = true;
                }
            }

            string strRet = "";
            var retObj = new Hashtable();

            if (!m_err.HasError())
            {
                string url = @"/iesweb/m.html#/desk";
                CESTypeConnState cs = st;
                ESUserRepo rmu = new ESUserRepo();
                rmu.Connect(cs);
                CESType_UserOption option = rmu.GetOption(cs.loginInfo.userId);

                if (option.MbFirstPage == CESEnum_MbFirstPage.Todo)
                {
                    url = @"/iesweb/m.html#/todo";
                }
                //单录入表单
                string dftRtId = thisConn.DftRtId;
                if (dftRtId != "" && MbFormHelper.HasFunc(dftRtId, cs))
                {
                    url = @"/iesweb/m.html#/form-fill?rtId=" + dftRtId + "&dftRtId=" + dftRtId;
                }
                // The separator depends on whether a query already exists: the form-fill URL
                // already has one, so it gets "&estoken=", while the desk URL gets "?estoken=".
                url = url + (url.Contains("?") ? "&" : "?") + "estoken=" + strToken;
                if (bRedriectToHttps)
                {
                    string sm = Session.Id();
                    string c = DBHelper.Encrypt3(sm, strToken);
                    url = url + "&appc=" + HttpUtility.UrlEncode(c);
                }
                retObj.Add("ans", "ok");
                retObj.Add("url", url);

                int pwExpireDay = rmu.GetPwExpireDay(cs.loginInfo.userId, 7);
                // A value of -1 leaves the pwExpireDay key out of the response.
                if (pwExpireDay != -1)
                {
                    retObj.Add("pwExpireDay", pwExpireDay);
                }
            }
            else
            {
                // On failure the client gets the error text and the login result code instead of a
                // URL.
                retObj.Add("ans", m_err.ToString());
                retObj.Add("loginerrresult", retloginresult);
            }

            strRet = retObj.ToJson();

            Response.ContentType = "application/json";
            // Only a dotted identifier path such as "cb" or "app.cb_1" is kept as the callback;
            // anything else is emptied, so the output is just the JSON in parentheses.
            if (!string.IsNullOrEmpty(callbackparam) &&
                !Regex.IsMatch(callbackparam, @"^[A-Za-z_$][A-Za-z0-9_$]*(\.[A-Za-z_$][A-Za-z0-9_$]*)*$"))
            {
                callbackparam = "";
            }
            string s = callbackparam + "(" + strRet + ")";
            Response.Write(s);
        }

        public ApiResult LoginInit(string key)
        {
            string skey = Request.Headers["estoken"];
            // The key is decrypted with the estoken header, mirroring the Encrypt3 of the session
            // id with the token that LoginFromApp used to build appc.
            string sSession = DBHelper.Decrypt3(key, skey);

            // The decrypted value becomes the session cookie, marked HttpOnly.
            HttpCookie ck = new HttpCookie("ASP.NET_SessionId", sSession);
            ck.HttpOnly = true;
            Response.Cookies.Add(ck);

            return Api();
        }

        public ApiResult AppLogin(string token, string db, string t, string hash, bool confirm = false)
        {
            // Without a token or db, the method returns an empty result and does no check.
            if (string.IsNullOrEmpty(token) || string.IsNullOrEmpty(db))
            {
                return Api();
            }

            ESTokenRepo rep = new ESTokenRepo();
            rep.Connect(GetConnBeforeLogin("", 0, db));
            ESToken tk = rep.GetOne(token);
            // The hash must equal the MD5 of the token, the token's UserLogin and t joined in that
            // order; any mismatch or an unknown token returns ret -1.
            if (tk == null || tk.Token != token ||
                hash != (token + tk.UserLogin + t).MD5_Str())
            {
                return Api(new { ret = -1 });
            }

            // Confirming marks the token used and records the user login; otherwise the token is
            // reset to unused with an empty login.
            if (confirm)
            {
                rep.UpdState(token, tk.UserLogin, ESEnum_TokenState.used);
            }
            else
            {
                rep.UpdState(token, "", ESEnum_TokenState.unused);
            }

            return Api();
        }
    }
}
