/*
 * Builds SQL Server connection strings from configuration and hands out connections that are
 * already open. The static constructor assembles QZConnStr once, pointing at the ESSystem catalog,
 * with server, account and password read through ConfigHelper. The password passes through
 * EncryptHelper.DecryptMessage first. CreateConnection reuses that string for other catalogs by
 * swapping the catalog name, while CreateConnectionConn takes a caller-supplied string and picks
 * the provider from a number. Callers own each returned connection and must dispose it.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Data.OleDb;

namespace MiviBex.Common
{
    /// <summary>
    /// 数据库类型工厂
    /// </summary>
    public class DBFactory
    {
        /// <summary>
        /// 数据库连接(只含ESSystem数据库)
        /// </summary>
        public static string QZConnStr = "";
        /// <summary>
        /// 数据库访问工厂方法类
        /// </summary>
        static DBFactory()
        {
            // The literal text "Initial Catalog=ESSystem" built here is exactly what
            // CreateConnection later searches for when switching catalogs.
            QZConnStr = @"Data Source=" + ConfigHelper.GetValue("qzServer") + ";Initial Catalog=" + "ESSystem" + ";Persist Security Info=True;User ID=" + ConfigHelper.GetValue("qzAccount") + ";Password=" + EncryptHelper.DecryptMessage(ConfigHelper.GetValue("qzPwd")) + "";
        }

        /// <summary>
        /// 创建数据库连接
        /// </summary>
        /// <param name="dbName">数据库名，如MetadataDb、ESMBDB、ESSystem等，默认为存储相关配置的库ESSystem</param>
        public static IDbConnection CreateConnection(string dbName = "ESSystem")
        {
            string connstr = QZConnStr;
            // The match ignores case and surrounding spaces, so " essystem " keeps the default
            // string; a null dbName throws at Trim.
            if (dbName.Trim().ToUpper() != "ESSYSTEM")
            {
                // Example: dbName "MetadataDb" turns the fragment into "Initial
                // Catalog=MetadataDb"; dbName is inserted untrimmed.
                connstr = connstr.Replace("Initial Catalog=ESSystem", "Initial Catalog=" + dbName + "");
            }
            IDbConnection conn = new SqlConnection(connstr);
            conn.Open();
            return conn;
        }

        public static IDbConnection CreateConnectionConn(string connStr, int dbmsType)
        {
            IDbConnection conn = null;
            switch (dbmsType)
            {
                // Only dbmsType 1 selects OleDb; every other value, including 0, falls through to
                // SqlConnection.
                case 1:
                    conn = new OleDbConnection(connStr);
                    break;
                default:
                    conn = new SqlConnection(connStr);
                    break;
            }
            conn.Open();
            return conn;
        }
    }
}
