/*
 * Serves the login page and the first-run server setup for an MVC site. GET Index turns the user
 * agent into view flags and either shows startup mode or prefills connection fields from
 * StateManager.ServerInfo. POST Index picks a login mode, calls the base Login, admits only admins
 * or designers, then sets the cookie and forms ticket and redirects to Admin or Monitor. StartUp
 * tests a server entry and stores it in StateManager, where Index reads it next. Exit ends both
 * the server session and forms authentication.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using System.Web.Security;
using ObmeNix.Models;




namespace ObmeNix.Controllers
{
    public class HomeController : _BaseController
    {
        public HomeController()
            : base(false)
        {
        }

        [HttpGet]
        public ViewResult Index()
        {
            ViewBag.isMonitor = false;
            ViewBag.blueStyle = Request.UserAgent != null && Request.UserAgent.Contains("Andriod");
            ViewBag.isAndriod = Request.UserAgent != null && Request.UserAgent.Contains("Andriod");
            ViewBag.isApple = Request.UserAgent != null && Request.UserAgent.Contains("iPhone");
            ViewBag.isLinux = Request.UserAgent != null && Request.UserAgent.Contains("Linux");
            ViewBag.isWindowsMobile = Request.UserAgent != null && Request.UserAgent.Contains("Windows Phone") && Request.UserAgent.Contains("Mobile");
            ViewBag.isMacintosh = Request.UserAgent != null && Request.UserAgent.Contains("Macintosh");

            var serverInfo = StateManager.ServerInfo;
            // An empty host counts as unconfigured, so the view is rendered with startUp set and
            // no model.
            if (serverInfo.Host == "")
            {
                ViewBag.startUp = true;
                return View();
            }
            // Only the connection fields are prefilled; the user id and password stay empty.
            var login = new LoginInfo
            {
                Server = serverInfo.Server, Port = serverInfo.Port, Db = serverInfo.Db,
            };
            return View(login);
        }

        [HttpPost]
        public ActionResult Index(LoginInfo login)
        {
            var isAndriod = false;
            var isLinux = false;
            var isWindows = false;
            var isApple = false;
            var isMobile = false;
            var isMonitor = false;
            if (Request.UserAgent != null)
            {
                isWindows = Request.UserAgent.Contains("Windows");
                isLinux = Request.UserAgent.Contains("Linux");
                // Mobile counts only alongside Linux, so an agent with "Mobile" but no "Linux"
                // leaves isMobile false.
                isMobile = isLinux && Request.UserAgent.Contains("Mobile");
                isMonitor = Request.UserAgent.Contains("iESMonitor");
                isAndriod = Request.UserAgent.Contains("Andriod");
                isApple = Request.UserAgent.Contains("iPhone");
            }
            ViewBag.isMonitor = false;
            ViewBag.blueStyle = isWindows;
            ViewBag.isAndriod = isAndriod;
            ViewBag.isApple = isApple;
            ViewBag.isLinux = isLinux;
            ViewBag.isWindowsMobile = isMobile;
            ViewBag.isMonitor = isMonitor;

            // Windows wins over Andriod and iPhone, and a Linux match then resets the mode to
            // iPortalWeb. IESMonitor applies only without Linux: an agent with "Windows" and
            // "iESMonitor" first gets PlatformWeb and ends as IESMonitor.
            var loginMode = CESEnum_LoginType.iPortalWeb;
            if (isWindows) loginMode = CESEnum_LoginType.PlatformWeb;
            else if (isAndriod) loginMode = CESEnum_LoginType.iPortalWebAndriod;
            else if (isApple) loginMode = CESEnum_LoginType.iPortalWebApple;
            if (isLinux) loginMode = CESEnum_LoginType.iPortalWeb;
            else if (isMonitor) loginMode = CESEnum_LoginType.IESMonitor;

            if (ModelState.IsValid)
            {
                var expired = false;
                CESEnum_LoginErrResult loginErr = default(CESEnum_LoginErrResult);
                // On failure, Login fills loginErr through its ref parameter, and the value is
                // copied onto the model for the view.
                if (!Login(login.Server, login.Port, login.Db, login.Uid, login.Pwd, ref expired, ref loginErr, loginMode, 0, 0, "", login.VerCode, 0))
                {
                    login.LoginErr = loginErr;

                    // An expired login gets no error text, so the model's LoginErr alone carries
                    // that case.
                    if (loginErr != CESEnum_LoginErrResult.l_errExpired)
                        ViewBag.Error = m_err.ToString();
                    return View(login);
                }
                var connState = CurrentConnState();
                // Accounts that are neither admin nor designer are logged out at once, so no
                // server session is left open.
                if (!connState.loginInfo.isAdmin && !connState.loginInfo.isDesigner)
                {
                    Logout();
                    ViewBag.Error = "非管理员不允许从WEB端登录！";
                    return View(login);
                }

                WebUtility.SetUserCookie(this, login.Uid);
                // Issues a persistent forms-authentication ticket for the login name the server
                // returned.
                FormsAuthentication.RedirectFromLoginPage(connState.loginInfo.userLogin, true);

                if (connState.loginInfo.isAdmin)
                {
                    ViewBag.isMonitor = false;
                    return RedirectToAction("Index", "Admin");
                }
                else
                {
                    // This branch is reached only by designers who are not admins.
                    ViewBag.isMonitor = true;
                    return RedirectToAction("Index", "Monitor");
                } 
            }

            // Invalid input re-renders the view without a model.
            return View();
        }

        [HttpGet]
        public ViewResult StartUp()
        {
            var serverInfo = StateManager.ServerInfo;
            return View(serverInfo);
        }

        [HttpPost]
        public ViewResult StartUp(ESServerInfo serverInfo)
        {
            if (ModelState.IsValid)
            {
                // Settings are recorded and made current only when the connection test passes. A
                // failed test leaves the previous ServerInfo in place.
                if (serverInfo.TestConnect())
                {
                    serverInfo.RecordSettings();
                    StateManager.ServerInfo = serverInfo;
                    ViewBag.startUpOK = true;
                }
                else
                {
                    ViewBag.startUpOK = false;
                }
                return View();
            }
            else
            {
                return View();
            }
        }

        public ActionResult Exit()
        {
            // The server session is closed before the forms cookie is cleared, and then the user
            // returns to the login page.
            Logout();
            FormsAuthentication.SignOut();
            return RedirectToAction("Index");
        }

        public ActionResult NoPermission()
        {
            return View();
        } 
    }
}
