using System;
using System.Collections.Generic;
using Npgsql;

namespace CLDBCommon
{
    /// <summary>
    /// Talks to the DB proxy: checks a database login, logs in to the proxy virtually, lists the
    /// database drivers. The proxy's part is done here with the settings of server.ini (see
    /// cDBAccessorCreator).
    /// </summary>
    public partial class DBAgent
    {
        private string m_server = "";
        private string m_errDesc = "";

        public string ErrDesc { get { return m_errDesc; } }
        public int ErrNum { get { return m_errDesc == "" ? 0 : -1; } }

        public void Init(string serverAndPort, object proxy = null, string s = "", bool b = false) { m_server = serverAndPort ?? ""; }

        /// <summary>Tries a login to the database db on server:port (the server of every DBMS type is PostgreSQL here).</summary>
        public bool CanConnect(DBMSTypes dbmsType, string server, int port, string db, string uid, string pwd, object option = null,
            EnumDriverType driverType = EnumDriverType.MSSQL, string driverName = "", string s1 = "", string s2 = "", string entryDb = "")
        {
            string cs = string.Format("Host={0};Port={1};Username={2};Password={3};Database={4};Timeout=15;Pooling=false",
                server, port > 0 ? port : 5432, uid, cDBAccessorCreator.DbPwd(pwd), string.IsNullOrEmpty(db) ? "postgres" : db.ToLowerInvariant());
            return Try(() => { using (NpgsqlConnection c = new NpgsqlConnection(cs)) c.Open(); });
        }

        /// <summary>Logs in to the proxy: gives a token and the DBMS and driver types of its settings.</summary>
        public bool VirLogin(string server, int port, object proxy, string pwd, ref string token, ref DBMSTypes dbmsType, ref EnumDriverType driverType)
        {
            string cs = cDBAccessorCreator.ConnString(server, port, "", null);
            if (!Try(() => { using (NpgsqlConnection c = new NpgsqlConnection(cs)) c.Open(); })) return false;
            token = Guid.NewGuid().ToString("N");
            dbmsType = (DBMSTypes)Convert.ToInt32(cDBAccessorCreator.Setting("dbmsType", "0"));
            driverType = (EnumDriverType)Convert.ToInt32(cDBAccessorCreator.Setting("driverType", "0"));
            return true;
        }

        public bool VirLogout(string server, int port, object proxy, string token) { return true; }

        /// <summary>The message service of the proxy is not here: nothing is sent.</summary>
        public bool SendMsg(string msgXml)
        {
            m_errDesc = "No message service at " + m_server;
            return false;
        }

        public List<string> GetSQLDriverList() { return new List<string> { "PostgreSQL (Npgsql)" }; }

        private bool Try(Action a)
        {
            m_errDesc = "";
            try { a(); return true; }
            catch (Exception ex) { m_errDesc = ex.Message; return false; }
        }

        private void reg_clean() { }
        private void reg_clean_supress() { }
    }
}
