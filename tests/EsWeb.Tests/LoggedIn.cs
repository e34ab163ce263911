using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using System.Web.SessionState;
using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using ESBasic.BO;
using Galriro;
using EsWeb.Models;
using EsWeb.Utility.ESWebCore;
using ES_Tests;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>
    /// The site in this process behind the licence check, which refuses every login here: the ASP.NET session holds
    /// the connection that BaseApiController._ESWebLogin leaves after the check (the ES session opened as the
    /// server opens one, the user's flags, the edition values the check would hand back, set here, the work folder,
    /// the local database and the user's options; a mobile login's type, as LoginFromMobile marks it), and each
    /// request goes through the site's routes and global filters (RouteConfig, FilterConfig) to its controller.
    /// </summary>
    public class LoggedIn
    {
        static readonly object s_start = new object();
        static bool s_started;
        readonly HttpSessionStateContainer m_session;
        public readonly ConnInfo Conn;
        /// <summary>The estoken header each request carries (the login's JWT of this session).</summary>
        public string Token;
        /// <summary>The page the browser is on, sent as each request's Referer when set.</summary>
        public string Referrer;

        public LoggedIn(EsDatabase db, ESUser user, int feature = 8, CESEnum_LoginType loginType = CESEnum_LoginType.logESWeb)
        {
            lock (s_start)
                if (!s_started)
                {
                    // What the hosting tells ASP.NET of the application: its virtual and physical root.
                    AppDomain.CurrentDomain.SetData(".appVPath", "/");
                    AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory);
                    System.Web.Compilation.BuildManager.AddReferencedAssembly(typeof(MvcApplication).Assembly);
                    RouteConfig.RegisterRoutes(RouteTable.Routes);
                    FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters);
                    s_started = true;
                }
            var ses = new CESType_Session { Computer = "127.0.0.1", Ip = "127.0.0.1", Db = EsDatabase.AppDb, UserId = user.Id,
                LoginType = loginType, AuthToken = Guid.NewGuid().ToString(), AuthTokenExpire = DateTime.Now.AddHours(2) };
            var sessions = new ESSessionRepo();
            sessions.Connect(db.App);
            CESTypeConnState st = db.As(user);
            st.loginInfo.sesId = sessions.BeginOne(ses);
            Assert.False(string.IsNullOrEmpty(st.loginInfo.sesId), sessions.ErrDescription);
            st.loginInfo.authToken = ses.AuthToken;
            st.loginInfo.loginOk = true;
            st.loginInfo.loginType = loginType;
            st.clientInfo.computerName = ses.Computer;
            st.clientInfo.ip = ses.Ip;
            st.isWeb = true;

            var users = new ESUserRepo();
            users.Connect(st);
            ESUser u = users.GetOne(user.Id, null, true, true, true);
            Assert.True(u != null, users.ErrDescription);
            st.loginInfo.appNo = (int)CESEnum_AppNo.Service;
            st.loginInfo.isAdmin = u.IsAdministrator;
            st.loginInfo.isDeptAdmin = u.IsDeptAdmin;
            st.loginInfo.isProcessAdmin = u.IsProcAdmin;
            st.loginInfo.isAuthAdmin = u.IsAuthAdmin;
            st.loginInfo.isDesigner = u.IsDesigner;
            st.loginInfo.isLogAdmin = u.IsLogAdmin;
            st.loginInfo.isNfsAdmin = u.IsNfsAdmin;
            st.loginInfo.deptName = u.DeptName;
            st.loginInfo.feature = feature;
            st.loginInfo.workDir = Util.MapPath("~/chart") + Path.DirectorySeparatorChar + st.loginInfo.sesId;
            Directory.CreateDirectory(st.loginInfo.workDir);
            Conn = new ConnInfo { m_stateForEsCore3 = st, loginAppName = EsDatabase.AppDb, UserLoginName = u.Login, connCount = 1,
                addLogOnLogout = true, feature = feature, un = 100, licType = 1, HasWorkFlow = true };
            Conn.localDBKey = Conn.SesId + " " + st.db;
            // The session ids start again with each new test database: a local database an earlier run left under this key goes.
            File.Delete(Path.Combine(Path.GetTempPath(), Conn.localDBKey + ".db"));
            Conn.m_stateForEsCore3.webLocalDBKey = Conn.localDBKey;
            Conn.localDba = localDB.NewDB(Conn.m_stateForEsCore3);
            Conn.m_oUserOption = users.GetOption(u.Id);
            Conn.DftRtId = Conn.m_oUserOption.DftRtId;

            var items = new SessionStateItemCollection();
            items["thisConn"] = Conn;
            m_session = new HttpSessionStateContainer(Guid.NewGuid().ToString("N"), items,
                new HttpStaticObjectsCollection(), 60, true, HttpCookieMode.UseCookies, SessionStateMode.InProc, false);
            Token = JwtHelper.CreateToken(new JwtUser { jti = u.Id, ses = st.loginInfo.sesId });
        }

        /// <summary>A request of the signed-in browser (form fields, or a JSON body, and uploaded files); the site's answer.</summary>
        public Answer Send(string method, string url, object form = null, string json = null, params Upload[] files)
        {
            var w = new Worker(method, url, Token, form, json, files);
            if (Referrer != null) w.Headers["Referer"] = Referrer;
            var ctx = new HttpContext(w);
            SessionStateUtility.AddHttpSessionStateToContext(ctx, m_session);
            HttpContext.Current = ctx;
            try
            {
                var wrapper = new HttpContextWrapper(ctx);
                RouteData rd = RouteTable.Routes.GetRouteData(wrapper);
                Assert.True(rd != null, "no route for " + url);
                IHttpHandler h = rd.RouteHandler.GetHttpHandler(new RequestContext(wrapper, rd));
                h.ProcessRequest(ctx);
                ctx.Response.Flush();
            }
            finally
            {
                HttpContext.Current = null;
            }
            return new Answer { Status = w.Status, Body = w.Output.ToArray(), Headers = w.ResponseHeaders };
        }

        public JObject Post(string url, object form = null, params Upload[] files)
        {
            return Send("POST", url, form, null, files).Json();
        }

        public JObject PostJson(string url, object body)
        {
            return Send("POST", url, null, JsonConvert.SerializeObject(body)).Json();
        }

        public JObject Get(string url)
        {
            return Send("GET", url).Json();
        }

        /// <summary>An answer's data, after asserting that the action succeeded (ret 0).</summary>
        public static JToken Ok(JObject r, [System.Runtime.CompilerServices.CallerLineNumber] int line = 0)
        {
            Assert.True((int?)r["ret"] == 0, "line " + line + ": " + r);
            return r["data"];
        }

        public class Upload
        {
            public string Field = "file", Name, ContentType = "application/octet-stream";
            public byte[] Data;
        }

        public class Answer
        {
            public int Status;
            public byte[] Body;
            public Dictionary<string, string> Headers;
            public string Text { get { return Encoding.UTF8.GetString(Body); } }
            public JObject Json()
            {
                try { return JObject.Parse(Text); }
                catch (Newtonsoft.Json.JsonException) { throw new Xunit.Sdk.XunitException(Status + ": " + Text); }
            }
        }

        /// <summary>The web server's side of one request, as the hosting hands it to ASP.NET.</summary>
        class Worker : HttpWorkerRequest
        {
            readonly string m_method, m_path, m_query;
            readonly byte[] m_body;
            readonly Dictionary<string, string> m_headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public Dictionary<string, string> Headers { get { return m_headers; } }
            public readonly MemoryStream Output = new MemoryStream();
            public readonly Dictionary<string, string> ResponseHeaders = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public int Status = 200;

            public Worker(string method, string url, string token, object form, string json, Upload[] files)
            {
                m_method = method;
                int q = url.IndexOf('?');
                m_path = "/" + (q < 0 ? url : url.Substring(0, q)).TrimStart('/');
                m_query = q < 0 ? "" : url.Substring(q + 1);
                m_headers["estoken"] = token;
                m_headers["Host"] = "127.0.0.1";
                var fields = form == null ? new Dictionary<string, string>() : JObject.FromObject(form).Properties()
                    .ToDictionary(p => p.Name, p => p.Value.Type == JTokenType.String ? (string)p.Value : p.Value.ToString(Formatting.None));
                if (json != null)
                {
                    m_headers["Content-Type"] = "application/json";
                    m_body = Encoding.UTF8.GetBytes(json);
                }
                else if (files.Length > 0)
                {
                    string b = "----tests" + Guid.NewGuid().ToString("N");
                    m_headers["Content-Type"] = "multipart/form-data; boundary=" + b;
                    var s = new MemoryStream();
                    Action<string> put = t => { var x = Encoding.UTF8.GetBytes(t); s.Write(x, 0, x.Length); };
                    foreach (var f in fields) put("--" + b + "\r\nContent-Disposition: form-data; name=\"" + f.Key + "\"\r\n\r\n" + f.Value + "\r\n");
                    foreach (var f in files)
                    {
                        put("--" + b + "\r\nContent-Disposition: form-data; name=\"" + f.Field + "\"; filename=\"" + f.Name + "\"\r\nContent-Type: " + f.ContentType + "\r\n\r\n");
                        s.Write(f.Data, 0, f.Data.Length);
                        put("\r\n");
                    }
                    put("--" + b + "--\r\n");
                    m_body = s.ToArray();
                }
                else
                {
                    m_headers["Content-Type"] = "application/x-www-form-urlencoded";
                    m_body = Encoding.UTF8.GetBytes(string.Join("&", fields.Select(f => f.Key + "=" + HttpUtility.UrlEncode(f.Value))));
                }
                m_headers["Content-Length"] = m_body.Length.ToString();
            }

            public override string GetUriPath() { return m_path; }
            public override string GetQueryString() { return m_query; }
            public override string GetRawUrl() { return m_query == "" ? m_path : m_path + "?" + m_query; }
            public override string GetHttpVerbName() { return m_method; }
            public override string GetHttpVersion() { return "HTTP/1.0"; }
            public override string GetRemoteAddress() { return "127.0.0.1"; }
            public override int GetRemotePort() { return 50000; }
            public override string GetLocalAddress() { return "127.0.0.1"; }
            public override int GetLocalPort() { return 80; }
            public override string GetAppPath() { return "/"; }
            public override string GetFilePath() { return m_path; }
            public override string GetAppPathTranslated() { return AppDomain.CurrentDomain.BaseDirectory; }
            public override string MapPath(string virtualPath) { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart('~', '/')); }
            public override string GetKnownRequestHeader(int index)
            {
                string v;
                return m_headers.TryGetValue(GetKnownRequestHeaderName(index), out v) ? v : null;
            }
            public override string GetUnknownRequestHeader(string name)
            {
                string v;
                return m_headers.TryGetValue(name, out v) ? v : null;
            }
            public override string[][] GetUnknownRequestHeaders()
            {
                return m_headers.Where(h => GetKnownRequestHeaderIndex(h.Key) < 0).Select(h => new[] { h.Key, h.Value }).ToArray();
            }
            public override byte[] GetPreloadedEntityBody() { return m_body; }
            public override bool IsEntireEntityBodyIsPreloaded() { return true; }
            public override void SendStatus(int statusCode, string statusDescription) { Status = statusCode; }
            public override void SendKnownResponseHeader(int index, string value) { ResponseHeaders[GetKnownResponseHeaderName(index)] = value; }
            public override void SendUnknownResponseHeader(string name, string value) { ResponseHeaders[name] = value; }
            public override void SendResponseFromMemory(byte[] data, int length) { Output.Write(data, 0, length); }
            public override void SendResponseFromFile(string filename, long offset, long length)
            {
                using (var f = File.OpenRead(filename))
                {
                    f.Seek(offset, SeekOrigin.Begin);
                    var buf = new byte[length < 0 ? f.Length - offset : length];
                    f.Read(buf, 0, buf.Length);
                    Output.Write(buf, 0, buf.Length);
                }
            }
            public override void SendResponseFromFile(IntPtr handle, long offset, long length) { throw new NotSupportedException(); }
            public override void FlushResponse(bool finalFlush) { }
            public override void EndOfRequest() { }
        }
    }
}
