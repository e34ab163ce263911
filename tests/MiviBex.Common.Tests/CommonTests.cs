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
    }
}
