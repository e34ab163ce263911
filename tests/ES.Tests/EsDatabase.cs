using System;
using System.IO;
using System.Linq;
using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Newtonsoft.Json;
using Lorsario.Zenvaro.Core;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// ESSystem and one application database, made afresh as the database tools make them: ESMasterDB on the
    /// PostgreSQL that server.ini names, each ES database a schema of it (IDBMOpenGauss.CreateDB), filled with the
    /// scripts that DBScripts/ESSystem.ini and ESApp.ini list, run by IDBM20.ExecScriptFile; the application is
    /// registered in ESSystem's ES_Application, where DBHelper looks the login database up.
    /// </summary>
    public class EsDatabase
    {
        public const string AppDb = "ES_Tests_App";
        public const int AppId = 901;
        public readonly string IniFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini");
        public readonly CESTypeConnState Sys;
        public readonly CESTypeConnState App;
        private int m_seq;

        public EsDatabase()
        {
            Sys = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, "ESSystem", IniFile);
            IDBAccessor server = Dba("postgres");
            if (server.ExecQuery("select 1 from pg_database where datname = 'esmasterdb'").rowCount == 0)
                Exec(server, "create database ESMasterDB");
            IDBM20 idbm = IDBMFactory.CreateIDBM(DBMSTypes.dmOpenGauss, Sys);
            Create(idbm, "ESSystem", "ESSystem.ini");
            Create(idbm, AppDb, "ESApp.ini");
            Exec(Dba("ESSystem"), string.Format("insert into ES_Application (Db, AppId, AppName, CreTime) values ('{0}', {1}, '{0}', localtimestamp)", AppDb, AppId));
            App = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, AppDb, IniFile);
        }

        private void Create(IDBM20 idbm, string db, string iniFile)
        {
            Exec(Dba("ESMasterDB"), "drop schema if exists " + db + " cascade");
            Assert.True(idbm.CreateDB(db, ""), idbm.ErrDescription);
            string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBScripts");
            foreach (string name in File.ReadAllLines(Path.Combine(dir, iniFile)).Select(l => l.Trim()).Where(l => l != ""))
                idbm.ExecScriptFile(db, Path.Combine(dir, "openGauss", name + ".sql"), Sys.uid, Sys.pwd);
        }

        /// <summary>An accessor of the ES database db, as the core makes one.</summary>
        public IDBAccessor Dba(string db = AppDb)
        {
            CESTypeConnState st = Sys;
            st.db = db;
            return DBHelper.CreateDba(st);
        }

        public static void Exec(IDBAccessor dba, string sql)
        {
            Assert.True(dba.ExecSql(ref sql), dba.errDescription);
            dba.CommitTrans();
        }

        /// <summary>A daily schedule from now for a year, as the task pages save one.</summary>
        public static void Daily(ESSchedule sche)
        {
            sche.Cycle = CESEnum_TimeUnit.tuDay;
            sche.StartTime = DateTime.Now;
            sche.EndTime = DateTime.Now.AddYears(1);
            sche.Wks = "1111111";
            sche.Months = "";
            sche.TimesOneDay = 1;
            sche.Interval = 1;
        }

        /// <summary>A name no earlier run of this fixture used.</summary>
        public string Unique(string prefix)
        {
            return prefix + DateTime.Now.ToString("HHmmss") + (++m_seq);
        }

        /// <summary>A user of the application database, saved as the user manager saves one.</summary>
        public ESUser NewUser(string pwd, int accState = 0, ES9CsV2.ESRole role = null)
        {
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(App, "", "");
            ESUser u = new ESUser();
            u.Login = Unique("u");
            u.Name = "User " + u.Login;
            u.Pwd = pwd;
            u.AccState = accState;
            if (role != null) u.Roles.Add(role.Name, new ESUserRole { RoleId = role.Id, RoleName = role.Name, DeptScope = 0 }, role.Id);
            Assert.True(repo.Save(ref u, false, false, role != null), repo.ErrDescription);
            return u;
        }

        /// <summary>A user of the application database in the role roleName (a built-in one: Administrators gives an
        /// administrator and designer), saved as the user pages save a user with roles.</summary>
        public ESUser NewUserInRole(string pwd, string roleName)
        {
            ESFramework.Core.ESRoleRepo roles = new ESFramework.Core.ESRoleRepo();
            roles.Connect(App, "", "");
            ES9CsV2.ESRole role = roles.GetOne(roleName);
            Assert.True(role != null, roles.ErrDescription);
            return NewUser(pwd, 0, role);
        }

        /// <summary>The application's connection state once user u has logged in.</summary>
        public CESTypeConnState As(ESUser u)
        {
            CESTypeConnState st = App;
            st.loginInfo.userId = u.Id;
            st.loginInfo.userLogin = u.Login;
            st.loginInfo.userName = u.Name;
            st.loginInfo.appId = AppId;
            return st;
        }

        /// <summary>The server settings as ESUserConnSvr1Repo.LoginOnServer takes them (DBHelper.GetConnOnServer).</summary>
        public string ServerIniInfo
        {
            get
            {
                return string.Join("||~||", Sys.dbServer, Sys.dbPort, (int)Sys.dbmsType, Sys.uid, Sys.pwd, "ESSystem", Sys.dbServer,
                    (int)Sys.dbDriverType);
            }
        }

        /// <summary>What a client hands to LoginOnServer (ESUserConnHelper.LoginInfoDeseria).</summary>
        public string LoginInfo(string login, string pwd)
        {
            CESTypeConnApplyInfo a = new CESTypeConnApplyInfo();
            a.db = AppDb;
            a.loginName = login;
            a.pwd = pwd;
            a.AppNo = CESEnum_AppNo.Web;
            a.loginType = CESEnum_LoginType.logESWeb;
            a.hostname = "tests";
            a.ipAddr = "127.0.0.1";
            a.clnVersion = "";
            return JsonConvert.SerializeObject(a);
        }

        /// <summary>A template with one created data table of one text field and the fields more, as the designer makes it.</summary>
        public cTmp NewTemplate(CESTypeConnState st, ref ESRtTable table, params ESRtField[] more)
        {
            cTmpRepo tr = new cTmpRepo();
            tr.Connect(st, "", "");
            cTmp t = new cTmp();
            t.Name = Unique("Orders");
            t.No = t.Name;
            Assert.True(tr.Add(ref t, ""), tr.ErrDescription);

            ESRtTableRepo rr = new ESRtTableRepo();
            rr.Connect(st, "", "");
            table = new ESRtTable();
            table.Name = Unique("es_tests_t");
            table.RtId = t.RtId;
            ESRtField f = new ESRtField();
            f.Name = "Item";
            f.RealName = f.Name;
            f.BaseType = CESEnum_BaseType.esBaseTypeString;
            f.L = 50;
            f.RtId = t.RtId;
            table.Fields.Add(f);
            foreach (ESRtField m in more)
            {
                m.RtId = t.RtId;
                table.Fields.Add(m);
            }
            Assert.True(rr.Add(ref table, true), rr.ErrDescription);
            return t;
        }
    }

    [CollectionDefinition("ES database")]
    public class EsDatabaseCollection : ICollectionFixture<EsDatabase> { }
}
