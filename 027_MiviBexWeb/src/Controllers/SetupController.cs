/*
 * Loads the stored settings into ViewBag for the setup view, filling in defaults where a setting
 * is missing.
 */
using System;
using System.Web;
using System.Web.Mvc;
using MiviBex.Web.Controllers;
using MiviBex.Common;


namespace MiviBex.Web.Controllers
{
    public class SetupController : _Controller
    {
        [HttpGet]
        public ActionResult Index()
        {
            ViewBag.Server = ConfigHelper.GetValue("Server");
            ViewBag.Port = ConfigHelper.GetValue("Port");
            ViewBag.DBServer = ConfigHelper.GetValue("DBServer");
            ViewBag.DBUser = ConfigHelper.GetValue("DBUser");
            // The database password is left blank rather than read from configuration.
            ViewBag.DBUserPwd = "";
            ViewBag.ESWEBUrl = ConfigHelper.GetValue("ESWEBUrl");
            ViewBag.PageSize = ConfigHelper.GetValue("PageSize");
            ViewBag.Upload = ConfigHelper.GetValue("Upload");
            // A missing or empty Upload setting falls back to the site's UpFiles folder, mapped to
            // a physical path.
            if (String.IsNullOrEmpty(ViewBag.Upload))
            {
                ViewBag.Upload = GetHttpContext().ServerMapPath("~/UpFiles");
            }
            ViewBag.DefaultCulture = ConfigHelper.GetValue("DefaultCulture");
            ViewBag.Cultures = ConfigHelper.GetValue("Cultures");
            // A missing value becomes an empty string, so only a case-insensitive "true" gives
            // true.
            ViewBag.AllCrossSitePost = (ConfigHelper.GetValue("AllCrossSitePost") ?? "").ToLower() == "true";
            ViewBag.DBProduct = ConfigHelper.GetValue("DBProduct");
            ViewBag.DBPort = ConfigHelper.GetValue("DBPort");
            // Only a missing port is replaced, and the view then gets the number 0 instead of a
            // string.
            if (ViewBag.DBPort == null) ViewBag.DBPort = 0;
            ViewBag.DBDriver = ConfigHelper.GetValue("DBDriver");
            ViewBag.DBDriverList = CommonHelper.GetDBDriver();

            return View();
        }

    }

}
