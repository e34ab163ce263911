using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using ES_Tests;
using Lorsario.Zenvaro.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>
    /// The ES database of ES.Tests (EsDatabase: ESSystem and the application database, registered in ES_Application)
    /// with a web API key in the application's ES_WebApiSetting, and a copy of the site started on them through
    /// start-esweb.sh.
    /// </summary>
    public class Site : EsDatabase, IDisposable
    {
        public const string AppKey = "esweb-tests", AppSecret = "secret";
        public const string Url = "http://127.0.0.1:8095/";
        public const string ServiceUser = "caller", ServicePassword = "pw";
        readonly string m_run, m_root, m_script;

        public Site()
        {
            Exec(Dba(), "insert into ES_WebApiSetting (Id, KeyName, Enable, AppKey, AppSecret, AllowObjIds, Names) values ("
                + DBHelper.GetSysId(Dba(), CESEnum_SysId.SysIdWebApiSetting) + ", 'tests', 1, '"
                + AppKey + "', '" + AppSecret + "', '', 'AddUser,UpdateUser,DeleteUser,DisableUser,EnableUser,GetToDoList,GetQryData,GetReportData,NewCase,DeleteCase,AccountVerify')");

            string repo = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(repo, "Backend.sln"))) repo = Path.GetDirectoryName(repo);
            m_run = Path.Combine(Path.GetTempPath(), "esweb-test-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            m_root = Path.Combine(m_run, "site");
            Directory.CreateDirectory(m_run);
            using (var p = Process.Start("cp", "-a \"" + Path.Combine(repo, "050_EsWeb", "src") + "\" \"" + m_root + "\"")) p.WaitForExit();
            File.WriteAllText(Path.Combine(m_root, "WebServiceConfig.config"), "<Config enableWebService=\"1\"><Security enableUserAuthentication=\"1\"><Users><User name=\""
                + ServiceUser + "\" password=\"" + ServicePassword + "\" /></Users></Security></Config>");
            // The site signs its tokens with the JWTSecret of this process's App.config, so the tokens minted here pass; read
            // here first, as LoggedIn's hosting later hides App.config's settings.
            JwtHelper.CreateToken(0);
            string config = Path.Combine(m_root, "Web.config");
            File.WriteAllText(config, File.ReadAllText(config).Replace("<appSettings>", "<appSettings><add key=\"JWTSecret\" value=\""
                + System.Configuration.ConfigurationManager.AppSettings["JWTSecret"] + "\" />"));
            m_script = Path.Combine(m_root, "start-esweb.sh");
            Run("");
        }

        /// <summary>
        /// A template (with one created data table of one text field) as the designer makes it, which the web API
        /// key may call.
        /// </summary>
        public cTmp NewTemplate(string name)
        {
            CESTypeConnState st = AdminSt();
            cTmpRepo tr = new cTmpRepo();
            tr.Connect(st, "", "");
            cTmp t = new cTmp();
            t.Name = name;
            t.No = name;
            Assert.True(tr.Add(ref t, ""), tr.ErrDescription);
            ESRtTableRepo rr = new ESRtTableRepo();
            rr.Connect(st, "", "");
            ESRtTable table = new ESRtTable();
            table.Name = name + "_t";
            table.RtId = t.RtId;
            ESRtField f = new ESRtField();
            f.Name = "Item";
            f.RealName = "Item";
            f.BaseType = CESEnum_BaseType.esBaseTypeString;
            f.L = 50;
            f.RtId = t.RtId;
            table.Fields.Add(f);
            Assert.True(rr.Add(ref table, true), rr.ErrDescription);
            Exec(Dba(), "update ES_WebApiSetting set AllowObjIds = AllowObjIds || '," + t.ObjId + "'");
            return t;
        }

        /// <summary>
        /// A template of user u with a workflow of one start task, and its process started for a new case as cESM.StartCase
        /// starts it (cProcInstRepo.Start, on the template copied into the session's local database): the first work item
        /// is open on u's list. Its id; rcId gets the case's id.
        /// </summary>
        public string StartProcess(ESUser u, out cTmp t, out string rcId)
        {
            ESRtTable table = null;
            t = NewTemplate(As(u), ref table);
            IDBAccessor dba = Dba();
            int pId = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdPid);
            var v = new cESParams();
            v.SetInt(0, "PId", pId);
            v.SetText(1, "RtId", t.RtId);
            v.SetText(2, "PName", "Orders");
            v.SetInt(3, "Enable", 1);
            Assert.True(dba.InsertTable("ES_WorkFlow", v), dba.errDescription);
            v = new cESParams();
            v.SetInt(0, "TId", DBHelper.GetSysId(dba, CESEnum_SysId.SysIdTId));
            v.SetText(1, "RtId", t.RtId);
            v.SetInt(2, "PId", pId);
            v.SetInt(3, "TType", (int)CESEnum_wfTaskType.startTask);
            v.SetText(4, "TName", "Fill in");
            Assert.True(dba.InsertTable("ES_WfTask", v), dba.errDescription);
            dba.CommitTrans();

            string key = Unique("local");
            var local = new LocalDB();
            local.AttachLocalDB(As(u), key);
            bool loaded = false;
            Assert.True(local.PrepareTemplates(t.RtId, ref loaded), local.ErrDescription);
            var procs = new cProcInstRepo();
            procs.Connect(As(u), "", key);
            var starter = new CESType_RcOperator();
            starter.RcId = rcId = DBHelper.GetSysId_s(Dba(), CESEnum_SysId.SysIdRcId, 1);
            starter.opUser = new CESType_Operator { UserId = u.Id, UserLogin = u.Login, UserName = u.Name };
            var starters = new cRcOperators();
            starters.Add(starter);
            string wiId = "", piId = "", wftName = "";
            int wftId = 0;
            Assert.True(procs.Start(t.RtId, starter.RcId, ref wiId, ref piId, ref wftId, ref wftName, starters), procs.ErrDescription);
            return wiId;
        }

        /// <summary>User u's grant on template t (ES_Acl): read, fill in, update, delete and export.</summary>
        public void Grant(cTmp t, ESUser u)
        {
            Exec(Dba(), "insert into ES_Acl (AuthId, ObjId, AuthBy, UserId, R, C, U, D, Export) select coalesce(max(AuthId), 0) + 1, "
                + t.ObjId + ", 0, " + u.Id + ", 1, 1, 1, 1, 1 from ES_Acl");
        }

        /// <summary>The application database as its administrator (user 1) works in it.</summary>
        public CESTypeConnState AdminSt()
        {
            return As(new ESUser { Id = 1, Login = "admin", Name = "admin" });
        }

        /// <summary>The first value of a query in the application database (null when there is no row).</summary>
        public object Scalar(string sql)
        {
            using (var rs = Dba().ExecQuery(sql))
                return rs.eof ? null : rs.get_fields(0);
        }

        void Run(string arg)
        {
            var psi = new ProcessStartInfo("/bin/sh", m_script + " " + arg) { UseShellExecute = false, RedirectStandardOutput = true };
            psi.EnvironmentVariables["ESWEB_PORT"] = "8095";
            psi.EnvironmentVariables["ESWEB_FCGI_PORT"] = "9095";
            psi.EnvironmentVariables["ESWEB_RUN"] = m_run;
            using (var p = Process.Start(psi))
            {
                p.StandardOutput.ReadToEnd();
                p.WaitForExit();
            }
        }

        public HttpClient Client()
        {
            return new HttpClient { BaseAddress = new Uri(Url), Timeout = TimeSpan.FromMinutes(3) };
        }

        public static string Md5(string s)
        {
            using (var md5 = MD5.Create())
                return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(s))).Replace("-", "");
        }

        public static string Now()
        {
            return DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString();
        }

        /// <summary>The web API's GetToken with the configured key and a signature of it (AppKey, timestamp, AppSecret).</summary>
        public JObject GetToken(string appKey = AppKey, string timestamp = null, string secret = AppSecret)
        {
            timestamp = timestamp ?? Now();
            using (var c = Client())
                return JObject.Parse(c.GetStringAsync("api/GetToken?AppKey=" + appKey + "&Timestamp=" + timestamp + "&Sign=" + Md5(appKey + timestamp + secret)).Result);
        }

        /// <summary>A web API call as a caller makes it: a fresh token, the signed headers, the request as JSON.</summary>
        public JObject Call(string action, object request, string token = null)
        {
            token = token ?? (string)GetToken()["access_token"];
            string ts = Now();
            using (var c = Client())
            {
                var req = new HttpRequestMessage(HttpMethod.Post, "api/" + action);
                req.Headers.Add("AppKey", AppKey);
                req.Headers.Add("ESServer_access_token", token);
                req.Headers.Add("Timestamp", ts);
                req.Headers.Add("Sign", Md5(AppKey + AppSecret + token + ts));
                req.Content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
                return JObject.Parse(c.SendAsync(req).Result.Content.ReadAsStringAsync().Result);
            }
        }

        public void Dispose()
        {
            Run("stop");
            Directory.Delete(m_run, true);
        }
    }

    /// <summary>One started site for all the tests.</summary>
    [CollectionDefinition("site")]
    public class SiteCollection : ICollectionFixture<Site> { }
}
