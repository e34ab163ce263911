/*
 * Login and logoff pages; both first delete the current session's temporary upload path and end
 * the session through ES_SesLogBLL.LogOff.
 */
using MiviBex.BLL;
using MiviBex.Common;
using System;
using System.Web;
using System.Web.Mvc;

namespace MiviBex.Web.Controllers
{
    public class AccountController : _Controller
    {
        [HttpGet]
        public ActionResult Login()
        {
            // Each session has its own temp path, keyed by its session ID.
            String tmpPath = GetHttpContext().ServerMapPath("~/UpFiles/Temp/user_" + Session.GetSessionID());
            FileHelper.DeleteFile(tmpPath);
            
            ES_SesLogBLL.LogOff(null);

            return View();
        }

        [HttpGet]
        public ActionResult LogOff()
        {
            String tmpPath = GetHttpContext().ServerMapPath("~/UpFiles/Temp/user_" + Session.GetSessionID());
            FileHelper.DeleteFile(tmpPath);

            CESError result = ES_SesLogBLL.LogOff(null);
            // A returned CESError is shown on the login view; with none, the help message page
            // shows a localized notice and links back to login.
            if (result != null)
            {
                ViewBag.Msg = result;
                return View("Login");
            }
            else
            {
                return Redirect("../Help/Msg?code=none&msg=" + HttpUtility.UrlEncode(LangHelper.GetString("R65276", "")) + "&url=" + HttpUtility.UrlEncode("../Account/Login"));
            }
        }

        public ActionResult JQTable()
        {
            return View();
        }
    }
}
