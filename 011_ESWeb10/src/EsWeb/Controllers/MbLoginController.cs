/*
 * Handles the mobile login API: it sends a rate-limited SMS verification code to a user found by
 * phone number, logs a user in from a JSON payload and picks a landing page, ends a session given
 * as "sesId_db", and returns or saves login-page settings. Calls made before login open a
 * temporary connection with GetConnBeforeLogin and close it with CloseConnBeforeLogin in a finally
 * block. Calls made after login use thisConn instead. WebCache keeps the last send time for each
 * phone number across SMS requests, and a successful login stores the password in the session
 * under ChangeAppPwd.
 */
using System;
using System.Web;
using System.Web.Mvc;
using Newtonsoft.Json.Linq;
using System.Net.Sockets;
using EsWeb.Models;
using Fleck;
using ESBasic;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    public class MbLoginController : BaseApiController
    {
        //发送手机短信
        [AllowAnonymous]
        public ApiResult GetIESWebVerifyCode( string mobilePhone, string db)
        {
            // The last send time is keyed by phone number, so a request at time T+30s after a send
            // at T fails with -1, while one at T+61s goes through.
            DateTime lastTime = WebCache.Get<DateTime>("lastsendverifycode" + mobilePhone);
            if(lastTime.AddSeconds(60)>DateTime.Now)
            {
                return Api(-1, "少于间隔 60s");
            }
            // An empty db falls back to the ESSystem database.
            if (string.IsNullOrEmpty(db))
                db = "ESSystem";
            CESTypeConnState conn = GetConnBeforeLogin("", 0, db);
            conn.loginInfo.feature = 6;
            string userlogin = "";
            try
            {
                ESUserRepo repo = new ESUserRepo();
                repo.Connect(conn, "", "");
                string code = "";
                bool bSentEmail = false;
                // An unknown phone number returns kLoginUserNotExists as errType before the send
                // time is cached, so it does not start the 60 second wait.
                ESUser user = repo.GetOne(mobilePhone, CESEnum_UserFilterType.mobilePhone);
                if (user == null)
                {
                    return Api(new { errType = CESEnum_LoginErrResult.kLoginUserNotExists });
                }
                
                ESUser1Repo repo1 = new ESUser1Repo();
                repo1.Connect(conn, "", "");
                // SetVerCode fills code through ref for the user's login name, and that code is
                // then sent by SendVerCode below.
                if (!repo1.SetVerCode(user.Login, 5, ref code))
                {
                    EchoError(repo1);
                }
                // The header passed with the code is the name, id and phone joined by commas.
                string head = user.Name + "," + user.Id + "," + user.MobilePhone;
                repo.SendVerCode(head, code, 5);

                userlogin = user.Login;
            }
            finally
            {
                // The temporary connection is closed on every path, including the early return for
                // an unknown user.
                CloseConnBeforeLogin(conn);
            }
             WebCache.Set("lastsendverifycode" + mobilePhone, DateTime.Now, 1);
            // The response carries the matched user's login name, not the code.
            return Api(userlogin);
        }

        
        [HttpPost]
        [AllowAnonymous]
        public ApiResult IESWebLogin()
        {
            ESServerInfo server = StateManager.ServerInfo;
            // The login payload comes from the "login" form field, and host and port are always
            // overwritten with the server's values.
            LoginInfoParam p = ConvertHelper.ToJsonObj<LoginInfoParam>(Request["login"]);
            p.Host = server.Host;
            p.Port = server.Port;

            // The user agent decides the login type and whether the request comes from WeChat or
            // its mini program, which later steps check.
            var loginFrom = StateManager.CheckLoginType(Request.UserAgent);

            string appServer = p.AppServer;
            if (string.IsNullOrEmpty(appServer))
            {
                // With no AppServer given, the part of the URL up to and including the slash
                // before "/api/MbLogin/" is used; if that segment is absent, pos is -1 and the
                // result is an empty string.
                int pos = Request.Url.ToString().IndexOf("/api/MbLogin/");
                appServer = Request.Url.ToString().Substring(0, pos + 1);
            }

            // The cookie is written before the login attempt, so a failed login still stores it.
            SaveAppServerToCookie(appServer, p.Db);
            bool bCredentialExpire = false;
            CESEnum_LoginErrResult loginErr = CESEnum_LoginErrResult.kLoginNoError;
            ESUser user = null;
            string author = "";

            try
            {
                // LoginFromMobile reports through ref parameters: the user, the author string, the
                // credential-expiry flag and the error kind. RememberPwd is passed as 1 or 0.
                if (!LoginFromMobile(ref author, ref user, p.Host, p.Port, p.Db, p.Uid,
                    p.Pwd, ref bCredentialExpire, ref loginErr, loginFrom.iLoginType, (short)(p.RememberPwd ? 1 : 0),
                    p.WxAgentId, p.AppServer, p.VerCode, p.DingAgentId))
                {
                    // The error kind picks the reply: an expired password returns the repository
                    // error plus errType, a locked user or login error returns -4, and an unusable
                    // account returns -40. Any other kind returns the plain error.
                    p.LoginErr = loginErr;
                    if (loginErr == CESEnum_LoginErrResult.kLoginPwdExpired
                       || loginErr == CESEnum_LoginErrResult.kLoginPwdExpired)
                    {
                        return Api(m_err.ErrNumber, m_err.ErrDescription, new { errType = (int)p.LoginErr }); //导致客户端刷新
                    }
                    else if (loginErr == CESEnum_LoginErrResult.kLoginUserLocked
                        || loginErr == CESEnum_LoginErrResult.kLoginError||loginErr== CESEnum_LoginErrResult.kLoginError)
                    {
                        return Api(-4, "", new { errType = (int)loginErr }); //导致客户端刷新
                    }
                    else if (loginErr == CESEnum_LoginErrResult.kLoginAcctCanNotUse
                        || loginErr == CESEnum_LoginErrResult.kLoginAcctCanNotUse
                        ||  loginErr== CESEnum_LoginErrResult.kLoginAcctCanNotUse)
                    {
                        return Api(-40, "", new { errType = (int)loginErr }); //导致客户端刷新
                    }
                    return Api(m_err.ErrNumber, m_err.ErrDescription);

                }
            }
            catch (Exception ex)
            {
                // An exception is turned into -1 with resource text R84015 in front of its
                // message.
                return Api(-1, mRm.GetString("R84015") + ex.Message);
            }

            if (loginFrom.bFromWXmini)
            {
                  // A login from the mini program is refused after authentication when
                  // thisConn.feature is below 5.
                  if (thisConn.feature < 5)
                    return Api(-1, @"当前套餐不支持微信小程序");     //微信小程序提示
            }

            // If both binding flags are set, WxUid is saved and MiniOpenId is not. A save failure
            // is only logged and does not stop the login.
            if (p.BindWxUid || p.BindWxOpenId)
            {
                var repo = new ESUserRepo();
                repo.Connect(thisConn.m_stateForEsCore3, "", "");
                if (p.BindWxUid && p.WxUid != "")
                {
                    if (!repo.SaveWxUserId(p.Uid, p.WxUid))
                    {
                        StateManager.log.log("ESUserRepo.SaveWxUserId() Error:(" + repo.ErrNumber + ")," + repo.ErrDescription);   //关键日志先记录下来
                    }
                }
                else if (p.BindWxOpenId && p.MiniOpenId != "")
                {
                    if (!repo.SaveOpenId(p.Uid, p.MiniOpenId))
                        StateManager.log.log("ESUserRepo.SaveOpenId() Error:(" + repo.ErrNumber + ")," + repo.ErrDescription);
                }
            }

            Session.Set("ChangeAppPwd", p.Pwd);

            // The "sesId_db" form built here is the one Terminate splits on '_'.
            string sesIdwithDb = thisConn.m_stateForEsCore3.loginInfo.sesId + "_" + thisConn.m_stateForEsCore3.db;
            //登录成功返回的值

            string startMenuId = user.Options.DftRtId;


            //返回 pwdexpire
            string pwdMsg = "";
            ESUserRepo repoUser = new ESUserRepo();

            repoUser.Connect(st, "", "");

            // The days left before the password expires are returned to the client as restDay.
            int restDay = repoUser.GetPwExpireDay(st.loginInfo.userId, 7);

            string redirectUrl = "";
            if (startMenuId != "" && MbFormHelper.HasFunc(startMenuId, thisConn.m_stateForEsCore3))
            {
                redirectUrl = "/form-fill?op=1&rtId=" + startMenuId;
            }
            else if (p.FromMenuId == "todo")
            {
                redirectUrl = "/todo";
            }
            else if (p.FromMenuId == "done")
            {
                redirectUrl = "/done";
            }
            else
            {
                if (!loginFrom.bFromWX && user.Options.MbFirstPage == CESEnum_MbFirstPage.Todo)
                {
                    redirectUrl = "/todo";
                }
                else
                {
                    redirectUrl = "/desk";
                }
            }

            return Api(new
            {
                redirectUrl = redirectUrl,
                sesIdWithDb = sesIdwithDb,
                restDay
            });
        }

        #region Terminate

        //10.37.3 Terminate
        [HttpPost]
        [AllowAnonymous]
        public ApiResult Terminate()
        {
            // p[0] is the session id and p[1] the database. A value with no '_' has no p[1] and
            // throws when it is indexed.
            string sesIdwithDb = Request["sesId_Db"];//返回链接参数

            string[] p = sesIdwithDb.Split('_');

            CESTypeConnState conn = GetConnBeforeLogin("", 0, p[1]);
            try
            {
                var login = StateManager.CheckLoginType(Request.UserAgent);
                // The login type from the user agent is set on the temporary connection before the
                // repository connects with it.
                conn.loginInfo.loginType = login.iLoginType;

                cESM repoM = new cESM();
                repoM.Connect(conn, "", "");

                // The termination reason is resource R84684, or the given Chinese text if that
                // resource is absent.
                repoM.TerminateSession(p[0], Util.GetString(mRm, "R84684", "登录前释放失效链接"));
            }
            finally
            {
                CloseConnBeforeLogin(conn);
            }

            return Api();
        }
        #endregion


        [AllowAnonymous]
        //10.37.5 GetPlatformInfo
        public ApiResult GetConfig(string app)
        {
            string db = "";            
            MbSettingRepository repo = new MbSettingRepository();
            CESTypeConnState conn = default;
            // Without a logged-in connection, a temporary one is opened for the app, which falls
            // back to the "App" setting and then to "ESApp1".
            bool connBeforeLogin = thisConn == null;
            if (connBeforeLogin)
            {
                if(string.IsNullOrWhiteSpace(app))
                {
                    app = Util.GetSetting("App", "ESApp1");
                }
                conn = GetConnBeforeLogin("", 0, app);
                repo.Connect(conn, "", "");
                db = conn.db;
            }
            else
            {
                repo.Connect(st, "", "");
                db = st.db;
            }
            try
            {

            //取得设置库对应db
            ESApplicationRepo oRepoApp = new ESApplicationRepo();
            // The application record is read from ESSystem over the same connection state as the
            // settings repository.
            oRepoApp.Connect(repo.st, "ESSystem", "");

            //先按id取
            cESApplication oApp = oRepoApp.GetOne(app);
            if(oRepoApp.ErrNumber!=0)
            {
                EchoError(oRepoApp);
            }
            //如果没取到，按名字取
            if (oApp == null || oApp.AppId == 0)
            {
                // The lookup is first by id, then by name when nothing is found or AppId is 0.
                oApp = oRepoApp.GetOne(CESEnum_KeyName.esbyname, app);
                if (oRepoApp.ErrNumber != 0)
                {
                    EchoError(oRepoApp);
                }
            }
            if (oApp != null && oApp.AppId != 0)            
            {
                // The settings repository moves to the application's own database only when its
                // name differs from app, ignoring case.
                if (!oApp.Db.Equals(app, StringComparison.CurrentCultureIgnoreCase))
                    repo.Connect(repo.st, oApp.Db, "");
            }

            bool bDefault = false;
            var m = repo.GetMbSetting();
            // Missing mobile settings are replaced by a default MbSetting and reported as
            // isDefault. An error is logged only when ErrNumber is non-zero.
            if(m==null)
            {                
                if(repo.ErrNumber !=0)
                {
                    StateManager.log.log("MbLoing::GetConfigt()出错：" + repo.ErrDescription);
                }

                m = new MbSetting();
                bDefault = true;
            }
            
            if (!string.IsNullOrWhiteSpace(m.LoginBgImg))
            {
                // The background image is copied under a name made from db, so db "Sales" gives
                // "LoginBgImg_Sales.jpg", and the setting then holds the copy's location.
                m.LoginBgImg = CopyToStaticFolder(m.LoginBgImg, "LoginBgImg_" + db + ".jpg");
            }

            //取设置
            bool bResetPwd = false;
            bool bRegUserEnabled = false;
            bool bRegEmailRequired = false;
            ESSysSettingRepo repoSys = new ESSysSettingRepo();
            repoSys.Connect(repo.st, "ESSystem", "");
            // If no system option record comes back, the reset and registration flags stay false.
            cESSysSetting sys = repoSys.GetOption(false);
            if (sys != null)
            {
                bResetPwd = sys.ResetPwd;
                bRegUserEnabled = sys.RegUserEnabled;
                bRegEmailRequired = sys.RegEmailRequired;
            }

            //取得自定义功能组织
            JObject joStyle = null;
            // Bad Style JSON is ignored. joStyle then stays null, giving funcOrg 0 and false for
            // scan and doingInTodo.
            try
            {
                joStyle = string.IsNullOrEmpty(m.Style) ? null : ConvertHelper.ToJsonObj<JObject>(m.Style);
            }
            catch
            {

            }
            int funOrgType = joStyle!=null?ConvertHelper.ToInt32(joStyle["FuncOrg"]):0;
            //取待办移动设备上扫描开关配置
            bool bStartScan = (joStyle != null && joStyle["scan"] != null) ? joStyle["scan"].Value<bool>() : false;
            bool bdoingInTodo = (joStyle != null && joStyle["doingInTodo"] != null) ? joStyle["doingInTodo"].Value<bool>() : false;
            // Mixin merges the stored settings with the computed flags. pwdTip uses the
            // application's database when an application was found.
            return Api(Util.Mixin(m,
                new
                {
                    appName = db,
                    resetPwd = bResetPwd,
                    regUserEnabled = bRegUserEnabled,
                    regEmailRequired = bRegEmailRequired,
                    isDefault = bDefault,
                    funcOrg = funOrgType,
                    startScan = bStartScan,
                    bDoingInTodo = bdoingInTodo,
                    pwdTip = Util.GetPwdTip(repo.st, oApp != null ? oApp.Db : db)
                }));
            }
            finally
            {
                // Only the temporary connection is closed, and a logged-in thisConn stays open.
                if (connBeforeLogin)
                    CloseConnBeforeLogin(conn);
            }
        }


        [AllowAnonymous]
        //10.37.4 SaveGlobalConfig
        public ApiResult SaveGlobalConfig()
        {
            // The method carries AllowAnonymous but still requires a logged-in connection before
            // it writes the six web and proxy settings from form fields.
            if (thisConn == null)
                return Api(-1, "未登录");
            Util.WriteSetting("WebUrl", Request["WebUrl"]);
            Util.WriteSetting("ProxyServer", Request["ProxyServer"]);
            Util.WriteSetting("ProxyPort", Request["ProxyPort"]);
            Util.WriteSetting("ProxyUser", Request["ProxyUser"]);
            Util.WriteSetting("ProxyPwd", Request["ProxyPwd"]);
            Util.WriteSetting("ProxyDomain", Request["ProxyDomain"]);

            return Api();
        }

    
        public ApiResult SaveMapConfig()
        {
            // ConvertHelper.ToString turns the form values into strings before they are written as
            // map settings.
            Util.WriteSetting("TxMapAppName", ConvertHelper.ToString(Request["TxMapAppName"]));
            Util.WriteSetting("TxMapKey", ConvertHelper.ToString(Request["TxMapKey"]));
            return Api();
        }
    }
}
