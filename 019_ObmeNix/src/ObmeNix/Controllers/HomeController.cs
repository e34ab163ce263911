/*
 * Serves the sign-in, sign-out and database setup pages, and all of them share the server settings
 * held in StateManager.ServerInfo. The Index GET action shows the login form, or only an error
 * flag when no host is configured. The Index POST action passes the form values to
 * EsConnHelper.Login, then either shows the failure again or reloads the application settings and
 * redirects. The StartUp actions show and save the database settings, keeping an encrypted copy of
 * the password, and set up the connection string once a test connection succeeds.
 */
using System;

using System.Web;
using System.Web.Security;
using System.Web.Mvc;
using System.Web.UI;
using System.Runtime.CompilerServices;
using System.Constant;
using System.ComponentModel.DataAnnotations;
using ObmeNix.Common;

using ESBasic.Communications;
using ESBasic.Security;
using ESBasic.Helpers;
using ESBasic.Data;
using ESBasic;
using ESBasic.Logger;
using ObmeNix.Models;
using ESBasic.CodeTemplate;

using CLDBCommon;
using ClESRule;
using BriroDor.Models;
using ESWebCore.Public;
using ESWebCore.CodeTemplate;
using ESWebCore.Models;

using WebServiceHelper;
using BriroDor;
using ObmeNix.Tools;

namespace ObmeNix.Controllers
{
    public class HomeController : _BaseController
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public HomeController() : base(false)
        {
        }

        #region Action

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActionResult Exit()
        {
            //对Form认证取消,必须位于调用Response方法之前.
            //否则Form认证不会将该票据失效.
            FormsAuthentication.SignOut();
            // Form sign-out runs first, as the comment above requires, and then the session-level
            // login held by EsConnHelper is cleared.
            EsConnHelper.Logout(HttpContext.ApplicationInstance.Context.Session);

            // The GET Index action also clears the session login, so landing there after sign-out
            // does no harm.
            return RedirectToAction("Index"); ;//注销完会话后，返回到主页。
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpGet]
        public ActionResult Index()
        {
            ViewBag.Title = false;

            ESServerInfo serverInfo = StateManager.ServerInfo;
            // With no host configured, the view gets only the error flag and no model, and no
            // login is attempted.
            if (serverInfo.Host == "")
            {
                ViewBag.ErrorMsg = true;
                return View();
            }

            // Any login still held in the session is dropped before the form is shown, so opening
            // the form always starts a fresh sign-in.
            EsConnHelper.Logout(HttpContext.ApplicationInstance.Context.Session);

            LoginInfo login = new LoginInfo { Server = serverInfo.Server, Port = serverInfo.Port, Db = serverInfo.Db };
            return View(login);
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="login"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpPost]
        public ActionResult Index(LoginInfo login)
        {
            ViewBag.Title = false;

            if (!this.ModelState.IsValid)
                return View();

            bool pSuccess = false;
            CESEnum_LoginErrResult loginErr = CESEnum_LoginErrResult.ES100_EmPublic_UnKnown;

            CESEnum_LoginType loginType = CESEnum_LoginType.ES102_Web;
            if (!EsConnHelper.Login(HttpContext.ApplicationInstance.Context, login.Server, login.Port, login.Db, login.Uid, login.Pwd, ref pSuccess, ref loginErr, loginType, "", 0, 0, "", login.VerCode, 0))
            {
                m_err = EsConnHelper.m_err;
                login.LoginErr = loginErr;

                // SQL execution failures still set LoginErr on the model, but they leave ErrorMsg
                // unset.
                if (loginErr != CESEnum_LoginErrResult.ES115_SQLExecute)
                    ViewBag.ErrorMsg = m_err + "";

                return View(login);
            }
            // Settings are reloaded only after a successful login, before the redirect back to the
            // GET Index action.
            AppSetting.Current.ReLoad();
  
            return RedirectToAction("Index", "Home");//登录成功，返回到主页
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpGet]
        public ViewResult StartUp()
        {
            ESServerInfo serverInfo = StateManager.ServerInfo;
            // The plain password is decrypted only when the plain field is empty, and it is
            // written back so later reads already have it.
            if (string.IsNullOrEmpty(serverInfo.DBUserPwd))
            {
                serverInfo.DBUserPwd = BriroDor.Public.EsSecurity.DecryptMessage(serverInfo.DBUserPwdEncryped, BriroDor.Public.EsSecurity.KeyDbPwd());
                StateManager.ServerInfo = serverInfo;
            }

            return View(serverInfo);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpPost]
        public ViewResult StartUp(ESServerInfo serverInfo)
        {
            if (this.ModelState.IsValid)
            {
                if (serverInfo.TestConnect())
                {
                    
                    // The password is encrypted again when no encrypted string is stored or when
                    // the plain field differs from the stored encrypted text.
                    if (string.IsNullOrEmpty(serverInfo.DBUserPwdEncryped) || string.Compare(serverInfo.DBUserPwd, serverInfo.DBUserPwdEncryped) != 0)//如果是解密变量，不必更新加密串
                    {
                        serverInfo.DBUserPwdEncryped = BriroDor.Public.EsSecurity.EncryptMessage(serverInfo.DBUserPwd, BriroDor.Public.EsSecurity.KeyDbPwd());
                    }

                    serverInfo.RecordSettings();
                    StateManager.ServerInfo = serverInfo;
                    // InitConnStr receives the encrypted password string, and it is skipped when
                    // that string is empty.
                    string pwd = serverInfo.DBUserPwdEncryped;
                    if(!string.IsNullOrEmpty(pwd))
                        BriroDor.Public.EsDbHelper.InitConnStr(serverInfo.DBServer, serverInfo.DBUser, pwd);
                    ViewBag.Saved = true;
                }
                else
                {
                    // A failed connection test saves nothing; an invalid model leaves Saved unset.
                    ViewBag.Saved = false;
                }
             
                return View();
            }

            return View();
        }
        #endregion
    }
}
