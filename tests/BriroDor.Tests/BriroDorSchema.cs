using System;
using System.Data.Common;
using System.IO;
using CLDBCommon;

namespace ES_Tests
{
    /// <summary>
    /// BriroDor's tables and views (014_BriroDor/src/Sql, copied beside BriroDor.dll) run in ES databases through
    /// CLDBCommon's SQL Server dialect, as a host of BriroDor has them: in the application database and in ESSystem.
    /// </summary>
    public static class BriroDorSchema
    {
        public static void Load(params string[] dbNames)
        {
            foreach (string dbName in dbNames)
            {
                using (DbConnection conn = SqlServerDialectFactory.Instance.CreateConnection())
                {
                    conn.ConnectionString = "Initial Catalog=" + dbName;
                    conn.Open();
                    DbCommand cmd = conn.CreateCommand();
                    cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "BriroDor.PostgreSQL.sql"));
                    cmd.ExecuteNonQuery();
                }
            }
        }
    }
}
