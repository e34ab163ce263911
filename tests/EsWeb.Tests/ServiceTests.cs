using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>The site's other doors: the SOAP UserManage.asmx, the MCP and OAuth2 endpoints, the WebSocket push and the users' login.</summary>
    [Collection("site")]
    public class ServiceTests
    {
        readonly Site m_site;

        public ServiceTests(Site site)
        {
            m_site = site;
        }

        /// <summary>UserManage.asmx's AddUser as a SOAP caller sends it: the header names a caller of WebServiceConfig.config.</summary>
        string SoapAddUser(string login, string user, string password)
        {
            string json = JsonConvert.SerializeObject(new { esbInfo = new { instId = "1" }, requestInfo = new { UserLogin = login, UserName = "Name " + login, Email = login + "@example.com" } });
            string soap = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\">"
                + "<soap:Header><header xmlns=\"http://www.dormero.com/\"><User>" + user + "</User><Password>" + password + "</Password></header></soap:Header>"
                + "<soap:Body><AddUser xmlns=\"http://www.dormero.com/\"><json>" + System.Security.SecurityElement.Escape(json) + "</json></AddUser></soap:Body></soap:Envelope>";
            using (var c = m_site.Client())
            {
                var req = new HttpRequestMessage(HttpMethod.Post, "WebService/UserManage.asmx");
                req.Content = new StringContent(soap, Encoding.UTF8, "text/xml");
                req.Headers.Add("SOAPAction", "\"http://www.dormero.com/AddUser\"");
                return c.SendAsync(req).Result.Content.ReadAsStringAsync().Result;
            }
        }

        [Fact]
        public void UserManageAddsTheUserToTheApplications()
        {
            string login = m_site.Unique("ws");
            string answer = SoapAddUser(login, Site.ServiceUser, Site.ServicePassword);
            Assert.Contains("AddUserResult", answer);
            Assert.Equal(login + "@example.com", m_site.Scalar("select Email from ES_User where UserLogin = '" + login + "'"));
        }

        [Fact]
        public void UserManageRefusesACallerNotInItsConfiguration()
        {
            string login = m_site.Unique("ws");
            SoapAddUser(login, Site.ServiceUser, "wrong");
            Assert.Null(m_site.Scalar("select UserId from ES_User where UserLogin = '" + login + "'"));
        }

        JObject Mcp(HttpMethod method, string action, string token = null, object body = null)
        {
            using (var c = m_site.Client())
            {
                var req = new HttpRequestMessage(method, "api/mcp/" + action);
                if (token != null) req.Headers.Add("Authorization", "Bearer " + token);
                if (method == HttpMethod.Post) req.Content = new StringContent(JsonConvert.SerializeObject(body ?? new { }), Encoding.UTF8, "application/json");
                return JObject.Parse(c.SendAsync(req).Result.Content.ReadAsStringAsync().Result);
            }
        }

        /// <summary>WhoAmI with a token the site signed (its own JwtHelper) answers the token's user from the application database.</summary>
        [Fact]
        public void McpWhoAmIAnswersTheTokensUser()
        {
            string token = JwtHelper.CreateToken(new Models.McpJwtUser { sub = "admin", es_uid = 1, es_db = Site.AppDb, es_name = "admin", es_roles = new[] { "Admin" } });
            JObject r = Mcp(HttpMethod.Get, "WhoAmI", token);
            Assert.True((int?)r["errcode"] == 0, r.ToString());
            Assert.Equal(Site.AppDb, (string)r["data"]["db"]);
            Assert.True((bool)r["data"]["isAdmin"]);
        }

        /// <summary>LoginBySes turns a session of the site's login into a token whose calls reach the session's application.</summary>
        [Fact]
        public void McpLoginBySesGivesATokenForTheSessionsApplication()
        {
            CLDBCommon.CESTypeConnState_LoginInfo li = new LoggedIn(m_site, m_site.NewUser("Pw-12345")).Conn.m_stateForEsCore3.loginInfo;
            JObject r = Mcp(HttpMethod.Post, "LoginBySes", body: new { ses = Site.AppDb + ":" + li.sesId + ":" + ES_Pub_Functions.DBHelper.SM3(li.authToken) });
            Assert.True((int?)r["errcode"] == 0, r.ToString());
            JObject me = Mcp(HttpMethod.Get, "WhoAmI", (string)r["access_token"]);
            Assert.True((int?)me["errcode"] == 0, me.ToString());
            Assert.Equal(Site.AppDb, (string)me["data"]["db"]);
        }

        /// <summary>The MCP endpoints refuse a call without a token, with a token the site didn't sign, and one of a user who doesn't exist.</summary>
        [Fact]
        public void McpRefusesMissingForgedAndUnknownUsersTokens()
        {
            Assert.Equal(200, (int)Mcp(HttpMethod.Get, "WhoAmI")["errcode"]);
            Assert.Equal(201, (int)Mcp(HttpMethod.Get, "WhoAmI", "a.b.c")["errcode"]);
            string stranger = JwtHelper.CreateToken(new Models.McpJwtUser { sub = "nobody", es_uid = 99999, es_db = Site.AppDb });
            Assert.Equal(201, (int)Mcp(HttpMethod.Get, "WhoAmI", stranger)["errcode"]);
        }

        /// <summary>A page behind a user's session (the global JwtAuth filter) answers 403 without a token and with a forged one.</summary>
        [Fact]
        public void PagesBehindTheSessionRefuseCallsWithoutAValidToken()
        {
            using (var c = m_site.Client())
            {
                var plain = c.GetAsync("api/MbMenu/GetMenus").Result;
                Assert.Equal(System.Net.HttpStatusCode.Forbidden, plain.StatusCode);
                Assert.Equal(-2403, (int)JObject.Parse(plain.Content.ReadAsStringAsync().Result)["ret"]);
                var req = new HttpRequestMessage(HttpMethod.Get, "api/MbMenu/GetMenus");
                req.Headers.Add("estoken", JwtHelper.CreateToken(new Models.JwtUser { jti = 1, ses = "no-such-session" }));
                Assert.Equal(System.Net.HttpStatusCode.Forbidden, c.SendAsync(req).Result.StatusCode);
            }
        }

        /// <summary>A master-data bus's sync (POST MDMUser, MDMDept) of the records given, its caller named by Basic authentication when a user is given.</summary>
        string MdmSync(string controller, object records, string user = null, string password = null)
        {
            string body = JsonConvert.SerializeObject(new { esbInfo = new { instId = "1" }, requestInfo = new { ESB = new { DATA = new { DATAINFOS = new { PUUID = "p1", NOTDELNOGIVE = 1, DATAINFO = records } } } } });
            using (var c = m_site.Client())
            {
                var req = new HttpRequestMessage(HttpMethod.Post, controller) { Content = new StringContent(body, Encoding.UTF8, "application/json") };
                if (user != null) req.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password)));
                return c.SendAsync(req).Result.Content.ReadAsStringAsync().Result;
            }
        }

        /// <summary>The master-data bus's user sync (POST MDMUser): a user that left (DESC9 LOFF) is disabled in each application.</summary>
        [Fact]
        public void MdmUserSyncDisablesAUserThatLeft()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            string answer = MdmSync("MDMUser", new[] { new { CODE = "c1", UUID = "u1", DESC6 = u.Login, DESC9 = "LOFF" } }, Site.ServiceUser, Site.ServicePassword);
            Assert.True(answer.Contains("\"SYNSTATUS\":\"0\""), answer);
            Assert.Equal(2, Convert.ToInt32(m_site.Scalar("select AccState from ES_User where UserLogin = '" + u.Login + "'")));
        }

        /// <summary>The master-data bus's department sync (POST MDMDept) adds a department to each application, for a caller of WebServiceConfig.config only.</summary>
        [Fact]
        public void MdmDeptSyncAddsTheDepartmentForItsConfiguredCallerOnly()
        {
            string no = m_site.Unique("mdm");
            var depts = new[] { new { CODE = "c1", UUID = "u1", DESC1 = no, DESC3 = "Dept " + no, DESC12 = "false" } };
            Assert.Contains("\"returnStatus\":\"E\"", MdmSync("MDMDept", depts));
            Assert.Null(m_site.Scalar("select DeptId from ES_Dept where DeptNo = '" + no + "'"));
            string answer = MdmSync("MDMDept", depts, Site.ServiceUser, Site.ServicePassword);
            Assert.True(answer.Contains("\"SYNSTATUS\":\"0\""), answer);
            Assert.Equal("Dept " + no, m_site.Scalar("select DeptName from ES_Dept where DeptNo = '" + no + "'"));
        }

        /// <summary>The mobile site's settings before a login (MbLoginController.GetConfig), for the application named.</summary>
        [Fact]
        public void GetConfigGivesTheMobileSettingsBeforeALogin()
        {
            using (var c = m_site.Client())
            {
                JObject r = JObject.Parse(c.GetStringAsync("api/MbLogin/GetConfig?app=" + Site.AppDb).Result);
                Assert.True((int?)r["ret"] == 0, r.ToString());
                Assert.NotNull(r["data"]);
            }
        }

        [Fact]
        public void OAuth2MetadataNamesItsEndpoints()
        {
            using (var c = m_site.Client())
            {
                JObject meta = JObject.Parse(c.GetStringAsync(".well-known/oauth-authorization-server").Result);
                Assert.EndsWith("/token", (string)meta["token_endpoint"]);
                Assert.EndsWith("/register", (string)meta["registration_endpoint"]);
            }
        }

        /// <summary>A client registers with a loopback redirect address and gets its client id; any other address is refused.</summary>
        [Fact]
        public void OAuth2RegistersALoopbackClient()
        {
            using (var c = m_site.Client())
            {
                var ok = JObject.Parse(c.PostAsync("register", new StringContent("{\"redirect_uris\":[\"http://127.0.0.1:3000/cb\"],\"client_name\":\"tests\"}", Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result);
                Assert.False(string.IsNullOrEmpty((string)ok["client_id"]), ok.ToString());
                var bad = JObject.Parse(c.PostAsync("register", new StringContent("{\"redirect_uris\":[\"http://example.com/cb\"]}", Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result);
                Assert.Equal("invalid_redirect_uri", (string)bad["error"]);
            }
        }

        /// <summary>The push channel (WebSocketConfig, port 5224): a client registers its session and is let go when it says it leaves.</summary>
        [Fact]
        public void WebSocketPushTakesASessionAndClosesOnLeave()
        {
            using (var ws = new ClientWebSocket())
            {
                ws.ConnectAsync(new Uri("ws://127.0.0.1:5224/"), CancellationToken.None).Wait(TimeSpan.FromSeconds(30));
                Assert.Equal(WebSocketState.Open, ws.State);
                ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes("0|ses1")), WebSocketMessageType.Text, true, CancellationToken.None).Wait();
                ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes("1|ses1")), WebSocketMessageType.Text, true, CancellationToken.None).Wait();
                var r = ws.ReceiveAsync(new ArraySegment<byte>(new byte[256]), CancellationToken.None);
                Assert.True(r.Wait(TimeSpan.FromSeconds(30)));
                Assert.Equal(WebSocketMessageType.Close, r.Result.MessageType);
            }
        }

        /// <summary>
        /// A user's login with the right password (the mobile site's, and the MCP login) reaches the licence check
        /// (ESUserConnRepo.GetInitConn), which refuses it as a failed login (kLoginError), before any password check; the app's
        /// login the same.
        /// </summary>
        [Fact]
        public void ALoginIsRefusedByTheLicenceCheck()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            using (var c = m_site.Client())
            {
                var form = new FormUrlEncodedContent(new Dictionary<string, string> { { "login", JsonConvert.SerializeObject(new { Db = Site.AppDb, Uid = u.Login, Pwd = "Pw-12345" }) } });
                JObject r = JObject.Parse(c.PostAsync("api/MbLogin/IESWebLogin", form).Result.Content.ReadAsStringAsync().Result);
                Assert.Equal(-4, (int)r["ret"]);
                Assert.Equal((int)CLDBCommon.CESEnum_LoginErrResult.kLoginError, (int)r["data"]["errType"]);
            }
            JObject m;
            using (var c = m_site.Client())
                m = JObject.Parse(c.PostAsync("api/mcp/GetToken", new StringContent(JsonConvert.SerializeObject(new { loginName = u.Login, pw = "Pw-12345", db = Site.AppDb }), Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result);
            Assert.Equal(((int)CLDBCommon.CESEnum_LoginErrResult.kLoginError).ToString(), (string)m["errmsg"]);
            // The app's login (M/LoginFromApp) from a request that names no appServer answers its refusal too.
            string a;
            using (var c = m_site.Client())
                a = c.GetStringAsync("m/loginfromapp?db=" + Site.AppDb + "&uId=" + u.Login + "&pwd=Pw-12345").Result;
            Assert.Equal((int)CLDBCommon.CESEnum_LoginErrResult.kLoginError, (int)JObject.Parse(a.Substring(1, a.Length - 2))["loginerrresult"]);
        }

        /// <summary>The mobile login's SMS code (MbLogin/GetIESWebVerifyCode) goes to a phone at most once a minute, whatever the session that asks.</summary>
        [Fact]
        public void AVerifyCodeGoesToAPhoneOnceAMinute()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            string phone = "139" + DateTime.Now.ToString("HHmmssff");
            Site.Exec(m_site.Dba(), "update ES_User set MobilePhone = '" + phone + "' where UserId = " + u.Id);
            string url = "api/MbLogin/GetIESWebVerifyCode?db=" + Site.AppDb + "&mobilePhone=" + phone;
            JObject first, second;
            using (var c = m_site.Client()) first = JObject.Parse(c.GetStringAsync(url).Result);
            using (var c = m_site.Client()) second = JObject.Parse(c.GetStringAsync(url).Result);
            Assert.True((int)first["ret"] == 0, first.ToString());
            Assert.EndsWith("60s", (string)second["msg"]);
        }

        /// <summary>
        /// The push channel taken by many clients at once (each on its socket's thread): each registers its session and is
        /// let go when it says it leaves.
        /// </summary>
        [Fact]
        public void WebSocketPushLetsGoEachOfManyClientsAtOnce()
        {
            using (var c = m_site.Client()) c.GetAsync("api/mcp/WhoAmI").Wait(); // the push channel starts with the application
            var leaves = new List<Task<WebSocketMessageType>>();
            for (int i = 0; i < 100; i++) leaves.Add(ConnectAndLeave("many" + i));
            Assert.All(Task.WhenAll(leaves).Result, t => Assert.Equal(WebSocketMessageType.Close, t));
        }

        async Task<WebSocketMessageType> ConnectAndLeave(string ses)
        {
            using (var ws = new ClientWebSocket())
            {
                await ws.ConnectAsync(new Uri("ws://127.0.0.1:5224/"), CancellationToken.None);
                await ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes("0|" + ses)), WebSocketMessageType.Text, true, CancellationToken.None);
                await ws.SendAsync(new ArraySegment<byte>(Encoding.UTF8.GetBytes("1|" + ses)), WebSocketMessageType.Text, true, CancellationToken.None);
                var r = ws.ReceiveAsync(new ArraySegment<byte>(new byte[256]), CancellationToken.None);
                return await Task.WhenAny(r, Task.Delay(30000)) == r ? r.Result.MessageType : WebSocketMessageType.Text;
            }
        }
    }
}
