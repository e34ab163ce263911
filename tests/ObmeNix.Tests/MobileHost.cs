using System;
using System.IO;
using System.Web;
using System.Web.Hosting;
using System.Web.Mvc;
using System.Web.Routing;
using System.Web.SessionState;
using CLDBCommon;
using ES_Pub_Functions;
using ESWeb10.ESWeb10;

namespace ObmeNix.Tests
{
    /// <summary>
    /// The site's pages behind the login, which the licence check refuses here: an ASP.NET application domain of the
    /// site's copy (ApplicationHost) with the site's routes, whose session holds what a login past the check leaves. The
    /// user's connection state is made as the core's GetInitConn hands it, with the user's flags and the licence's
    /// answer (feature 6), and the site's own EsWebCore.AfterLogin stores the rest (the connection under "conn"), as a
    /// child login does: without the login's log line, whose text res.S00290 is a hidden string; then
    /// each request goes through the site's routes to its controller in that session.
    /// </summary>
    public class MobileHost : MarshalByRefObject
    {
        HttpSessionStateContainer m_session;
        System.Security.Principal.IPrincipal m_user;

        /// <summary>Starts the application domain of the site at root (its bin holds this assembly, see Site).</summary>
        public static MobileHost Start(string root)
        {
            var host = (MobileHost)ApplicationHost.CreateApplicationHost(typeof(MobileHost), "/", root);
            host.Routes();
            return host;
        }

        public override object InitializeLifetimeService() { return null; }

        void Routes()
        {
            WebApiConfig.Register(System.Web.Http.GlobalConfiguration.Configuration);
            FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters);
            RouteConfig.RegisterRoutes(RouteTable.Routes);
        }

        /// <summary>A new session, logged in as user userId of the application database db.</summary>
        public void LogIn(string db, int userId)
        {
            m_session = new HttpSessionStateContainer(Guid.NewGuid().ToString("N").Substring(0, 24), new SessionStateItemCollection(),
                new HttpStaticObjectsCollection(), 20, true, HttpCookieMode.UseCookies, SessionStateMode.InProc, false);
            HttpContext ctx = Context("M/Main", "", new StringWriter());
            CESTypeConnState st = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, db, Path.Combine(HttpRuntime.BinDirectory, "server.ini"));
            st.isWeb = true;
            var users = new ESUserRepo();
            users.Connect(st, "", "");
            ESUser u = users.GetOne(userId, null, true, false, true, false, null);
            if (u == null) throw new InvalidOperationException(users.ErrDescription);
            st.loginInfo.userId = u.Id;
            st.loginInfo.userLogin = u.Login;
            st.loginInfo.userName = u.Name;
            st.loginInfo.isAdmin = u.IsAdministrator;
            st.loginInfo.feature = 6;
            var conn = new connInfo { loginType = CESEnum_LoginType.web, m_stateForEsCore3 = st, clnVersion = "", feature = 6, un = -1 };
            ObmeNix.Models.LoginInfo.feature = 6;
            EsWebCore.AfterLogin(ref conn, false, ctx.Session, HttpRuntime.AppDomainAppPath + "pic/", false);
            ctx.Session["needChangePwd"] = false;
            // An administrator's or designer's web login also signs him in by forms (HomeController.Index), which the
            // administration pages ([Authorize]) ask for.
            m_user = u.IsAdministrator || u.IsDesigner ? new System.Security.Principal.GenericPrincipal(new System.Security.Principal.GenericIdentity(u.Login, "Forms"), new string[0]) : null;
        }

        /// <summary>A GET of url (path and query from the web root) in the session: the status code, a new line and the answer.</summary>
        public string Get(string url) { return Send(url, null); }

        /// <summary>A POST of a form (URL-encoded fields) to url in the session, answered as Get.</summary>
        public string Post(string url, string form) { return Send(url, form); }

        string Send(string url, string form)
        {
            string[] parts = url.Split(new[] { '?' }, 2);
            var output = new StringWriter();
            HttpContext ctx = Context(parts[0], parts.Length > 1 ? parts[1] : "", output, form);
            try
            {
                var wrapper = new HttpContextWrapper(ctx);
                RouteData rd = RouteTable.Routes.GetRouteData(wrapper);
                rd.RouteHandler.GetHttpHandler(new RequestContext(wrapper, rd)).ProcessRequest(ctx);
                ctx.Response.Flush();
                return ctx.Response.StatusCode + "\n" + output;
            }
            catch (Exception ex)
            {
                return "500\n" + ex;
            }
            finally
            {
                HttpContext.Current = null;
            }
        }

        HttpContext Context(string path, string query, TextWriter output, string form = null)
        {
            var ctx = new HttpContext(new Browser(path, query, output, form));
            // The application instance that hosts the request, as ASP.NET hands it (the controllers read its context).
            var app = new ObmeNix.MvcApplication();
            typeof(HttpApplication).GetField("context", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(app, ctx);
            ctx.ApplicationInstance = app;
            SessionStateUtility.AddHttpSessionStateToContext(ctx, m_session);
            if (m_user != null) ctx.User = m_user;
            HttpContext.Current = ctx;
            return ctx;
        }

        /// <summary>A request of a phone's browser (its User-Agent, which the mobile pages read), a POST where it sends a form.</summary>
        class Browser : SimpleWorkerRequest
        {
            readonly byte[] m_form;
            public Browser(string page, string query, TextWriter output, string form) : base(page, query, output)
            {
                m_form = form == null ? null : System.Text.Encoding.UTF8.GetBytes(form);
            }
            public override string GetHttpVerbName() { return m_form == null ? "GET" : "POST"; }
            public override byte[] GetPreloadedEntityBody() { return m_form; }
            public override bool IsEntireEntityBodyIsPreloaded() { return true; }
            public override string GetKnownRequestHeader(int index)
            {
                if (m_form != null && index == HeaderContentType) return "application/x-www-form-urlencoded; charset=utf-8";
                if (m_form != null && index == HeaderContentLength) return m_form.Length.ToString();
                return index == HeaderUserAgent ? "Mozilla/5.0 (Linux; Android 10) Mobile" : base.GetKnownRequestHeader(index);
            }
        }
    }
}
