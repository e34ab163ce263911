using System;
using System.Configuration;
using System.IO;
using Npgsql;

namespace MiviBex.DAL.Tests
{
    /// <summary>
    /// One application database of the BI tables for the tests: a schema of its own in the
    /// ESMasterDB database that DBFactory connects to, made from the schema script that ships
    /// with MiviBex.DAL, and dropped at the end.
    /// </summary>
    public class BIDatabase : IDisposable
    {
        public readonly string DbName = "mivibex_test_" + Guid.NewGuid().ToString("N").Substring(0, 8);

        static string ConnStr(string db)
        {
            var s = ConfigurationManager.AppSettings;
            return string.Format("Server={0};Port={1};User ID={2};Password={3};Database={4}",
                s["DBServer"], s["DBPort"], s["DBUser"], s["DBUserPwd"], db);
        }

        public BIDatabase()
        {
            using (var conn = new NpgsqlConnection(ConnStr("postgres")))
            {
                conn.Open();
                try { new NpgsqlCommand("create database ESMasterDB", conn).ExecuteNonQuery(); }
                catch (PostgresException) { }
            }
            string script = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "MiviBex.PostgreSQL.sql"));
            Exec("create schema " + DbName + "; set search_path to " + DbName + ";" + script);
        }

        public void Exec(string sql)
        {
            using (var conn = new NpgsqlConnection(ConnStr("esmasterdb")))
            {
                conn.Open();
                new NpgsqlCommand("set search_path to " + DbName + ";" + sql, conn).ExecuteNonQuery();
            }
        }

        public void Dispose()
        {
            Exec("drop schema " + DbName + " cascade");
        }
    }
}
