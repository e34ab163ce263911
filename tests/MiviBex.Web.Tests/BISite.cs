using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using CLDBCommon;
using ES_Pub_Functions;
using Lorsario.Zenvaro.Core;
using Npgsql;
using Xunit;

namespace MiviBex.Web.Tests
{
    /// <summary>
    /// The site as its users run it: ESSystem and one application database made by the core's database tools
    /// (schemas of ESMasterDB), the BI tables of MiviBex.DAL's script in the application's schema, and a copy of
    /// 027_MiviBexWeb/src started by 027_MiviBexWeb/start.sh (fastcgi-mono-server4 behind nginx).
    /// </summary>
    public class BISite : IDisposable
    {
        public const string AppDb = "mivibex_app";
        public const int AppId = 902;
        public const int Port = 8097;
        public readonly string Root, Site;
        public readonly CESTypeConnState Sys, App;

        public BISite()
        {
            Root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(Root, "Backend.sln"))) Root = Path.GetDirectoryName(Root);
            Sys = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, "ESSystem", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini"));
            IDBAccessor server = Dba("postgres");
            if (server.ExecQuery("select 1 from pg_database where datname = 'esmasterdb'").rowCount == 0)
                Exec(server, "create database ESMasterDB");
            IDBM20 idbm = IDBMFactory.CreateIDBM(DBMSTypes.dmOpenGauss, Sys);
            if (Sql("select to_regclass('essystem.es_application')::text") is DBNull)
                Create(idbm, "ESSystem", "ESSystem.ini");
            Create(idbm, AppDb, "ESApp.ini");
            Sql("delete from ESSystem.ES_Application where AppId = " + AppId);
            Sql("insert into ESSystem.ES_Application (Db, AppId, AppName, CreTime) values ('" + AppDb + "', " + AppId + ", 'BI', localtimestamp)");
            App = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, AppDb, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini"));
            App.loginInfo.userId = 1;
            App.loginInfo.appId = AppId;
            Sql("set search_path to " + AppDb + ";" + File.ReadAllText(Path.Combine(Root, "035_MiviBexDAL", "src", "Sql", "MiviBex.PostgreSQL.sql")));

            Site = Path.Combine(Path.GetTempPath(), "mivibex-site-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            string src = Path.Combine(Root, "027_MiviBexWeb", "src");
            foreach (string f in new[] { "Global.asax", "Web.config", "AppSettings.config", "log4net.config" }) Copy(Path.Combine(src, f), Path.Combine(Site, f));
            foreach (string d in new[] { "Views", "bin" })
                foreach (string f in Directory.GetFiles(Path.Combine(src, d), "*", SearchOption.AllDirectories))
                    Copy(f, Path.Combine(Site, d, f.Substring(Path.Combine(src, d).Length + 1)));
            Start("8097 9097");
            for (int i = 0; i < 120 && !Ready(); i++) Thread.Sleep(1000);
        }

        static void Copy(string from, string to)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(to));
            File.Copy(from, to, true);
        }

        void Start(string args)
        {
            var psi = new ProcessStartInfo("/bin/sh", Path.Combine(Root, "027_MiviBexWeb", "start.sh") + " " + args) { UseShellExecute = false, RedirectStandardOutput = true };
            psi.EnvironmentVariables["SITE"] = Site;
            using (var p = Process.Start(psi)) { p.StandardOutput.ReadToEnd(); p.WaitForExit(); }
        }

        bool Ready()
        {
            try { using (var c = Client()) return c.GetAsync("api/VCode/GetVCode").Result.StatusCode == HttpStatusCode.OK; }
            catch (Exception) { return false; }
        }

        void Create(IDBM20 idbm, string db, string iniFile)
        {
            Exec(Dba("ESMasterDB"), "drop schema if exists " + db + " cascade");
            Assert.True(idbm.CreateDB(db, ""), idbm.ErrDescription);
            string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBScripts");
            foreach (string name in File.ReadAllLines(Path.Combine(dir, iniFile)).Select(l => l.Trim()).Where(l => l != ""))
                idbm.ExecScriptFile(db, Path.Combine(dir, "openGauss", name + ".sql"), Sys.uid, Sys.pwd);
        }

        public IDBAccessor Dba(string db)
        {
            CESTypeConnState st = Sys;
            st.db = db;
            return DBHelper.CreateDba(st);
        }

        static void Exec(IDBAccessor dba, string sql)
        {
            Assert.True(dba.ExecSql(ref sql), dba.errDescription);
            dba.CommitTrans();
        }

        /// <summary>Runs PostgreSQL text in ESMasterDB as it stands; returns the first value.</summary>
        public object Sql(string sql)
        {
            using (var conn = new NpgsqlConnection("Server=127.0.0.1;Port=5432;User ID=postgres;Password=postgres;Database=esmasterdb"))
            {
                conn.Open();
                return new NpgsqlCommand(sql, conn).ExecuteScalar();
            }
        }

        /// <summary>A client of the site with its own cookies (its own ASP.NET session).</summary>
        public HttpClient Client(CookieContainer cookies = null)
        {
            var c = new HttpClient(new HttpClientHandler { CookieContainer = cookies ?? new CookieContainer(), AllowAutoRedirect = false });
            c.BaseAddress = new Uri("http://127.0.0.1:" + Port + "/");
            c.Timeout = TimeSpan.FromMinutes(3);
            c.DefaultRequestHeaders.Referrer = c.BaseAddress;
            c.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1)");
            return c;
        }

        public void Dispose()
        {
            Start("stop " + Port);
            Directory.Delete(Site, true);
        }
    }

    [CollectionDefinition("BI site")]
    public class BISiteCollection : ICollectionFixture<BISite> { }
}
