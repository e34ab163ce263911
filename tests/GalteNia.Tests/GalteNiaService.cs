using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using CLDBCommon;
using Xunit;

namespace GalteNia_Tests
{
    /// <summary>
    /// GalteNia's tables made afresh (DBScripts/GalteNia.sql) with the IM server on a free port, a work item
    /// waiting for the to-do system and one it refuses, an application database (its users and the to-do source
    /// gx_cldb), a
    /// stand-in on 127.0.0.1:8090 for the to-do system and the mobile open interface, and then the service
    /// started as the README starts it: mono-service GalteNia.exe.
    /// </summary>
    public class GalteNiaService : IDisposable
    {
        public const string AppDb = "galtenia_app";
        public readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
        public readonly int ImPort = FreePort();
        public readonly List<string> Requests = new List<string>();
        private readonly HttpListener m_http = new HttpListener();
        private readonly Process m_service;

        public GalteNiaService()
        {
            IDBAccessor im = Im();
            string script = File.ReadAllText(Path.Combine(Dir, "DBScripts", "GalteNia.sql"));
            Exec(im, script + "; truncate tbl_imserver, tbl_imq, tbl_imq_bak, tbl_fwsetting, FW, FWBAK, tbl_wxddapp");
            Exec(im, "insert into tbl_imserver values (1, 7777, " + ImPort + ")");
            Exec(im, "insert into tbl_fwsetting values ('ES', 'http://127.0.0.1:8090/fw/', 1)");
            Exec(im, "insert into FW (FNOTIFYID, FDB, FTODOWIS) values (100, '" + AppDb + "', 'WI100'), (101, '" + AppDb + "', 'WI101')");
            Exec(im, "insert into tbl_wxddapp values (5)");

            IDBAccessor server = new cDBAccessorCreator().CreateAccessor("127.0.0.1", 7777, null, "postgres", "", DBMSTypes.PostgreSQL, true, false, "", null);
            if (server.ExecQuery("select 1 from pg_database where datname = 'esmasterdb'").rowCount == 0)
                Exec(server, "create database ESMasterDB");
            IDBAccessor app = App();
            Exec(app, "drop schema if exists " + AppDb + " cascade; drop schema if exists gx_cldb cascade; create schema " + AppDb
                + "; create schema gx_cldb; create table " + AppDb + ".tbl_user (UserId int, userlogin varchar(64)); insert into "
                + AppDb + ".tbl_user values (7, 'u7'), (8, 'u8')");
            Exec(app, "create table gx_cldb.t_qynb (jsmc varchar, psmc varchar, zsr int, yhid int, sj timestamp, jzsj timestamp,"
                + " szkh varchar, lcid int, lclc varchar, blnr varchar); insert into gx_cldb.t_qynb values"
                + " ('Approve order 12', 'Sales', 8, 7, localtimestamp, localtimestamp, 'ACME', 3, 'WI100', 'order'),"
                + " ('Approve order 13', 'Sales', 8, 7, localtimestamp, localtimestamp, 'ACME', 3, 'WI101', 'refused')");

            m_http.Prefixes.Add("http://127.0.0.1:8090/");
            m_http.Start();
            new Thread(Serve) { IsBackground = true }.Start();

            File.Delete(Path.Combine(Dir, "GalteNia.db"));
            m_service = Process.Start(new ProcessStartInfo("mono-service", "--no-daemon -l:" + Path.Combine(Dir, "GalteNia.lock") + " GalteNia.exe")
            {
                WorkingDirectory = Dir,
                UseShellExecute = false
            });
        }

        /// <summary>The accessor of GalteNia's own tables, as its DBAgent opens it (the DB proxy's default database).</summary>
        public IDBAccessor Im()
        {
            return new cDBAccessorCreator().CreateAccessor("127.0.0.1", 7777, null, "", "", DBMSTypes.PostgreSQL, true, false, "", null);
        }

        public IDBAccessor App()
        {
            return new cDBAccessorCreator().CreateAccessor("127.0.0.1", 7777, null, AppDb, "", DBMSTypes.PostgreSQL, true, false, "", null);
        }

        public static void Exec(IDBAccessor dba, string sql)
        {
            Assert.True(dba.ExecSql(ref sql), dba.errDescription);
            dba.CommitTrans();
        }

        /// <summary>Waits up to a minute for the condition.</summary>
        public static void WaitFor(Func<bool> done, string what)
        {
            for (DateTime end = DateTime.Now.AddMinutes(1); DateTime.Now < end; Thread.Sleep(300))
                if (done()) return;
            Assert.True(false, "timed out: " + what);
        }

        /// <summary>The stand-in: records each request (path and body) and answers 200 with an empty body, or 500 to an item of business "refused".</summary>
        private void Serve()
        {
            while (m_http.IsListening)
            {
                try
                {
                    HttpListenerContext c = m_http.GetContext();
                    string body = new StreamReader(c.Request.InputStream).ReadToEnd();
                    lock (Requests) Requests.Add(c.Request.Url.AbsolutePath + " " + body);
                    if (body.Contains("\"bizid\": \"refused\"")) c.Response.StatusCode = 500;
                    c.Response.Close();
                }
                catch (Exception) { }
            }
        }

        public bool Received(string path, string text)
        {
            lock (Requests) return Requests.Exists(r => r.StartsWith(path) && r.Contains(text));
        }

        private static int FreePort()
        {
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Dispose()
        {
            Process.Start("kill", m_service.Id.ToString()).WaitForExit();
            if (!m_service.WaitForExit(10000)) m_service.Kill();
            m_http.Stop();
        }
    }
}
