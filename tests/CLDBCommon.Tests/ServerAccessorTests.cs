using System;
using System.IO;
using System.Linq;
using CLDBCommon;
using Xunit;

namespace CLDBCommon.Tests
{
    /// <summary>
    /// A fresh ES database (a schema of ESMasterDB) on the PostgreSQL that server.ini names, reached as the callers reach it:
    /// through the DB proxy address of server.ini's [server] section.
    /// </summary>
    public class ServerDb
    {
        public const string Name = "CLDBCommon_Tests";
        public readonly string Server, DbServer;
        public readonly int Port, DbPort;

        public ServerDb()
        {
            string[] ini = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini"));
            Func<string, string> key = k => ini.First(l => l.StartsWith(k + "=")).Substring(k.Length + 1);
            Server = key("server");
            Port = int.Parse(key("port"));
            DbServer = key("dbServer");
            DbPort = int.Parse(key("dbPort"));
            // Each ES database is a schema of ESMasterDB.
            IDBAccessor server = Open("postgres");
            string sql = "CREATE DATABASE ESMasterDB";
            if (server.ExecQuery("SELECT 1 FROM pg_database WHERE datname = 'esmasterdb'").rowCount == 0 && !server.ExecSql(ref sql))
                Assert.Contains("already exists", server.errDescription);
            IDBAccessor master = Open("ESMasterDB");
            sql = "DROP SCHEMA IF EXISTS " + Name + " CASCADE";
            Assert.True(master.ExecSql(ref sql), master.errDescription);
            sql = "CREATE SCHEMA " + Name;
            Assert.True(master.ExecSql(ref sql), master.errDescription);
        }

        public IDBAccessor Open(string db = Name)
        {
            return new cDBAccessorCreator().CreateAccessor(Server, Port, null, db, "", DBMSTypes.SQLServer,
                EnumDriverType.MSSQL, true, false, "", null);
        }
    }

    public class ServerAccessorTests : IClassFixture<ServerDb>
    {
        private readonly ServerDb m_db;
        private readonly IDBAccessor dba;

        public ServerAccessorTests(ServerDb db)
        {
            m_db = db;
            dba = db.Open();
        }

        private void Exec(string sql)
        {
            Assert.True(dba.ExecSql(ref sql), dba.errDescription);
        }

        private void Person(string table)
        {
            Exec("CREATE TABLE dbo.[" + table + "] ([Id] int primary key, [Name] nvarchar(50), [Born] datetime, [Score] float, [Photo] bytea)");
        }

        [Fact]
        public void TableMembersWriteAndReadRowsWithParams()
        {
            Person("People");
            cESParams ps = new cESParams();
            ps.SetInt(0, "Id", 1);
            ps.SetText(1, "Name", "Ann");
            ps.SetDate(2, "Born", new DateTime(1990, 5, 6, 7, 8, 9));
            ps.SetDouble(3, "Score", 2.5);
            ps.SetInt(0, "Id", 2);
            ps.SetText(1, "Name", "Bob", false, true);
            ps.SetDate(2, "Born", new DateTime(2001, 1, 2));
            ps.SetDouble(3, "Score", 4);
            Assert.True(dba.InsertTable("People", ps), dba.errDescription);
            Assert.Equal(2, dba.affectedRows);

            cESParams where = new cESParams();
            where.SetDouble(0, "Score", 3, false, ">");
            IESRecordset rs = dba.SelectTable("People", "Id,Name,Born,Score", where);
            Assert.Equal(1, rs.rowCount);
            Assert.Equal(2, rs.get_fieldsInt("id"));
            Assert.Equal("", rs.get_fieldsText("NAME"));
            Assert.Equal("-", rs.fieldsText(1, "-"));
            Assert.Equal(new DateTime(2001, 1, 2), rs.get_fieldsDate("Born"));
            Assert.Equal(4d, rs.fieldsDouble(3));
            Assert.Equal(ESDataTypes.esString, rs.get_fieldType(1));
            Assert.Equal(ESDataTypes.esDateTime, rs.fieldType("born"));

            cESParams set = new cESParams();
            set.SetText(0, "Name", "Ben");
            where = new cESParams();
            where.SetInt(0, "Id", 2);
            Assert.True(dba.UpdateTable("People", set, where), dba.errDescription);
            ps = new cESParams();
            ps.SetText(0, "", "B%");
            rs = dba.ExecQuery("SELECT Id, Name FROM People WHERE Name LIKE ? ORDER BY Id", ps);
            Assert.Equal("Ben", rs.fields(1));
            Assert.Equal("Ben", rs[1]);

            where = new cESParams();
            where.SetInt(0, "Id", 1);
            Assert.True(dba.DeleteTable("People", where), dba.errDescription);
            Assert.Equal("postgres", dba.ExecQuery("SELECT current_database()", null, "postgres").get_fieldsText(0));
            rs = dba.ExecQuery("SELECT Id FROM People");
            object[,] rows = (object[,])rs.GetRows();
            Assert.Equal(new object[,] { { 2 } }, rows);
            Assert.False(rs.eof);
            rs.MoveNext();
            Assert.True(rs.eof);
        }

        [Fact]
        public void SqlServerDialectRunsOnPostgreSql()
        {
            Person("Dialect");
            Exec("INSERT INTO [Dialect] ([Id], [Name]) VALUES (1, N'Ann'), (2, NULL), (3, N'Cy')");
            IESRecordset rs = dba.ExecQuery("SELECT TOP 2 Id, isnull(Name, 'none') + '!' AS n, len(N'abc') AS l, getdate() AS d " +
                "FROM dbo.Dialect WITH (NOLOCK) WHERE Id IN (SELECT TOP (2) Id FROM [Dialect] (nolock) ORDER BY Id DESC) ORDER BY Id");
            Assert.Equal("", dba.errDescription);
            Assert.Equal(2, rs.rowCount);
            Assert.Equal("none!", rs.get_fieldsText("n"));
            Assert.Equal(3, rs.get_fieldsInt("l"));
            Assert.True(Math.Abs((rs.get_fieldsDate("d") - DateTime.Now).TotalMinutes) < 5);
            // Another ES database's table, as SQL Server names it across databases.
            IDBAccessor other = m_db.Open("ESMasterDB");
            Assert.Equal(3, other.ExecQuery("SELECT count(*) FROM " + ServerDb.Name + "..Dialect").get_fieldsInt(0));
            Assert.Equal(3, other.ExecQuery("SELECT count(*) FROM [" + ServerDb.Name + "].[dbo].[Dialect]").get_fieldsInt(0));
        }

        [Fact]
        public void ProcedureCallsOfEachDbmsBranchRunAsFunctions()
        {
            Exec("CREATE OR REPLACE FUNCTION NextIds(a int, b int) RETURNS TABLE (id int) AS $$ SELECT a + b $$ LANGUAGE sql");
            cESParams ps = new cESParams();
            ps.SetInt(0, "a", 2);
            ps.SetInt(1, "b", 3);
            foreach (string sql in new[] { "NextIds ?,?", "exec NextIds ?, ?", "{call NextIds (?,?)}", "call NextIds (?,?)" })
                Assert.Equal(5, dba.ExecQuery(sql, ps).get_fieldsInt(0));
            string bad = "SELECT nosuchcolumn FROM NextIds(1, 1)";
            Assert.False(dba.ExecSql(ref bad));
        }

        [Fact]
        public void RollbackUndoesAndCommitKeeps()
        {
            Person("Trans");
            bool already = false;
            Assert.True(dba.BeginTrans(ref already));
            Assert.False(already);
            Assert.True(dba.inTrans);
            Exec("INSERT INTO Trans (Id) VALUES (1)");
            string bad = "INSERT INTO Trans (Id) VALUES (1)";
            Assert.False(dba.ExecSql(ref bad));
            Exec("INSERT INTO Trans (Id) VALUES (2)");
            Assert.Equal(2, dba.ExecQuery("SELECT count(*) FROM Trans").get_fieldsInt(0));
            Assert.Equal(0, m_db.Open().ExecQuery("SELECT count(*) FROM Trans").get_fieldsInt(0));
            Assert.True(dba.RollbackTrans());
            Assert.False(dba.inTrans);
            Assert.Equal(0, dba.ExecQuery("SELECT count(*) FROM Trans").get_fieldsInt(0));

            dba.BeginTrans();
            Assert.True(dba.BeginTrans(ref already));
            Assert.True(already);
            Exec("INSERT INTO Trans (Id) VALUES (3)");
            Assert.True(dba.CommitTrans(ref already));
            Assert.True(dba.inTrans);
            Assert.True(dba.CommitTrans());
            Assert.Equal(3, m_db.Open().ExecQuery("SELECT Id FROM Trans").get_fieldsInt(0));
        }

        [Fact]
        public void ErrorsSetNumberAndDescription()
        {
            string sql = "SELECT * FROM NoSuchTable";
            Assert.False(dba.ExecSql(ref sql));
            Assert.NotEqual(0, dba.errNumber);
            Assert.Contains("nosuchtable", dba.errDescription);
            IESRecordset rs = dba.ExecQuery(sql);
            Assert.True(rs.eof);
            Assert.NotEqual(0, dba.errNumber);
            rs = dba.ExecQuery("SELECT 1");
            Assert.Equal(0, dba.errNumber);
            Assert.Equal("", dba.errDescription);
        }

        [Fact]
        public void QueryBatchKeepsEachRecordset()
        {
            dba.BeginQueryBatch();
            Assert.True(dba.inQryBatch);
            Assert.True(dba.ExecQuery("SELECT 1 AS a").eof);
            dba.CommitQuery("SELECT 2 AS a UNION SELECT 3", null);
            Assert.True(dba.ExecQueryBatch());
            Assert.False(dba.inQryBatch);
            Assert.Equal(2, dba.rsListLengh);
            Assert.Equal(1, dba.get_rsListItem(0).get_fieldsInt("a"));
            Assert.Equal(2, dba.rsListItem(1).rowCount);
            dba.ClearRsList();
            Assert.Equal(0, dba.rsListLengh);
        }

        [Fact]
        public void MakeSqlPutsValuesIntoTheText()
        {
            cESParams ps = new cESParams();
            ps.SetText(0, "", "O'Neil");
            ps.SetInt(1, "", 5);
            ps.SetText(2, "", "getdate()", true);
            ps.SetNull(3, "", ESDataTypes.esDateTime);
            string sql = "SELECT ?, '?', ?, ?, ?";
            dba.MakeSql(ref sql, ps);
            Assert.Equal("SELECT 'O''Neil', '?', 5, getdate(), NULL", sql);
        }

        [Fact]
        public void AgentChecksLoginAndLogsInVirtually()
        {
            DBAgent agent = new DBAgent();
            string token = "";
            DBMSTypes dbms = DBMSTypes.unknown;
            EnumDriverType driver = EnumDriverType.ODBC;
            Assert.True(agent.VirLogin(m_db.Server, m_db.Port, null, "", ref token, ref dbms, ref driver), agent.ErrDesc);
            Assert.NotEqual("", token);
            Assert.Equal(DBMSTypes.PostgreSQL, dbms);
            Assert.False(agent.CanConnect(DBMSTypes.PostgreSQL, m_db.DbServer, m_db.DbPort, ServerDb.Name, "postgres", "wrong", true));
            Assert.NotEqual("", agent.ErrDesc);
            Assert.Contains(agent.GetSQLDriverList(), d => d.ToLower().Contains("postgresql"));
        }
    }
}
