using System;
using System.Configuration;
using System.Linq;
using MiviBex.Common;
using Npgsql;
using Xunit;

namespace MiviBex.Common.Tests
{
    public class CommonTests
    {
        static void Admin(string db, string sql)
        {
            var s = ConfigurationManager.AppSettings;
            using (var conn = new NpgsqlConnection(string.Format("Server={0};Port={1};User ID={2};Password={3};Database={4}",
                s["DBServer"], s["DBPort"], s["DBUser"], s["DBUserPwd"], db)))
            {
                conn.Open();
                new NpgsqlCommand(sql, conn).ExecuteNonQuery();
            }
        }

        /// <summary>
        /// On PostgreSQL each application database (dbName) is a schema of ESMasterDB that
        /// DBWrapper switches to per command, and SQL Server's "with (nolock)" is dropped.
        /// </summary>
        [Fact]
        public void EachApplicationDatabaseIsASchemaOfItsOwnOnPostgreSQL()
        {
            try { Admin("postgres", "create database ESMasterDB"); } catch (PostgresException) { }
            string a = "mivibex_common_a" + Guid.NewGuid().ToString("N").Substring(0, 6), b = a.Replace("_a", "_b");
            Admin("esmasterdb", string.Format("create schema {0}; create table {0}.Rec(Id serial, Name varchar(20)); create schema {1}; create table {1}.Rec(Id serial, Name varchar(20));", a, b));
            try
            {
                DBWrapper.Execute("insert into Rec(Name) values (@Name)", a, new { Name = "x" });
                DBWrapper.Execute("insert into Rec(Name) values (@Name)", a, new { Name = "y" });
                Assert.Equal(2L, DBWrapper.ExecuteScalar<long>("select count(*) from Rec with (nolock)", a));
                Assert.Empty(DBWrapper.GetList<string>("select Name from Rec with (nolock)", b));
                Assert.Equal(new[] { "x", "y" }, DBWrapper.GetList<string>("select Name from Rec order by Id", a).ToArray());
            }
            finally
            {
                Admin("esmasterdb", string.Format("drop schema {0} cascade; drop schema {1} cascade;", a, b));
            }
        }

        /// <summary>
        /// A caller's transaction is joined (a rolled-back insert leaves nothing), and an unbuffered
        /// query and a grid reader can still be read after DBWrapper returns.
        /// </summary>
        [Fact]
        public void DBWrapperJoinsTheCallersTransactionAndItsResultsCanBeRead()
        {
            try { Admin("postgres", "create database ESMasterDB"); } catch (PostgresException) { }
            string a = "mivibex_common_t" + Guid.NewGuid().ToString("N").Substring(0, 6);
            Admin("esmasterdb", string.Format("create schema {0}; create table {0}.Rec(Id serial, Name varchar(20)); insert into {0}.Rec(Name) values ('x');", a));
            try
            {
                using (var conn = DBFactory.CreateConnection(a))
                using (var tran = conn.BeginTransaction())
                {
                    DBWrapper.Execute("insert into Rec(Name) values (@Name)", a, new { Name = "y" }, tran);
                    Assert.Equal(2L, DBWrapper.ExecuteScalar<long>("select count(*) from Rec", a, null, tran));
                    tran.Rollback();
                }
                Assert.Equal(new[] { "x" }, DBWrapper.Query<string>("select Name from Rec", a, buffered: false).ToArray());
                var grid = DBWrapper.QueryMultiple("select Name from Rec; select count(*) from Rec", a);
                Assert.Equal("x", grid.ReadSingle<string>());
                Assert.Equal(1L, grid.ReadSingle<long>());
            }
            finally
            {
                Admin("esmasterdb", string.Format("drop schema {0} cascade;", a));
            }
        }
    }
}
