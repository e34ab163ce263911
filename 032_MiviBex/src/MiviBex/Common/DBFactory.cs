/*
 * Builds one connection string from configuration when the type loads, and hands out opened
 * connections for DM, a PostgreSQL-family server through the Kdbndp provider, MariaDB over ODBC,
 * or SQL Server. The static constructor sets DBMSType and QZConnStr before any member is used.
 * CreateConnection copies that string, swaps in another database name for DM and SQL Server, and
 * picks the provider class from the same DBMSType. DBWrapper reads DBMSType to rewrite SQL for the
 * same product.
 */
using System;
using System.Data;
using Odbc = System.Data.Odbc;
using Kdbndp;
using Dm;
using CLDBCommon;

namespace MiviBex.Common
{
    /// <summary>
    /// 根据DB类型，返回数据库连接对象实例
    /// </summary>
    public class DBFactory
    {
        /// <summary>
        /// Filled once by the static constructor, with the decrypted DBUserPwd setting as the
        /// password.
        /// </summary>
        public static string QZConnStr = "";
        public static CLDBCommon.DBMSTypes DBMSType;
        public static int GetDBMSType()
        {
            // Returns the enum's underlying integer, whatever member the DBProduct setting
            // selected.
            return (int)DBMSType;
        }
        /// <summary>
        /// 静态构造函数
        /// </summary>
        static DBFactory()
        {
            string dbProduct = ConfigHelper.GetValue("DBProduct");
            if (string.IsNullOrEmpty(dbProduct))
                dbProduct = "0";
            // A missing or empty DBProduct setting counts as 0. Any other text must parse as an
            // integer, or int.Parse throws and the type fails to initialize.
            DBMSType = (DBMSTypes)int.Parse(dbProduct);

            // for 达梦DM
            if (DBMSType == DBMSTypes.DM)
            {
                // The database name goes into appname as "ESSystem" followed by ';', which is the
                // exact text CreateConnection replaces to reach another database.
                QZConnStr = string.Format("Server={0};appname={1}; User Id={2};PWD = {3}",
                    ConfigHelper.GetValue("DBServer"),
                    "ESSystem",
                    ConfigHelper.GetValue("DBUser"),
                    EncryptHelper.DecryptMessage(ConfigHelper.GetValue("DBUserPwd"))
                    );
            }
            // for postgreSQL
            else if (DBMSType == DBMSTypes.PostgreSQL)
            {
                // The database name is fixed at ESMasterDB here, which PostgreSQL folds to lower case
                // when the database tools create it. The target schema is chosen per command by
                // DBWrapper.TransSql.
                QZConnStr = string.Format("Server={0};Database={1};User ID={2};Password={3};Port={4}",
                ConfigHelper.GetValue("DBServer"),
                "ESMasterDB".ToLower(),
                ConfigHelper.GetValue("DBUser"),
                EncryptHelper.DecryptMessage(ConfigHelper.GetValue("DBUserPwd")),
                ConfigHelper.GetValue("DBPort")
                );
            }
            // for MariaDB
            else if (DBMSType == DBMSTypes.MariaDB)
            {
                // MariaDB goes through ODBC with the driver named by DBDriver. As with PostgreSQL,
                // the database name is fixed and DBWrapper sets the schema before each command.
                QZConnStr = string.Format("Driver={0};Servername={1};Database={2};Username={3};Password={4}",
                    ConfigHelper.GetValue("DBDriver"),
                    ConfigHelper.GetValue("DBServer"),
                    "ESMasterDB".ToLower(),
                    ConfigHelper.GetValue("DBUser"),
                    EncryptHelper.DecryptMessage(ConfigHelper.GetValue("DBUserPwd"))
                    );
            }
            else
                QZConnStr = "server=" + ConfigHelper.GetValue("DBServer") + ";database=ESSystem" + ";uid=" + ConfigHelper.GetValue("DBUser") + ";pwd=" + EncryptHelper.DecryptMessage(ConfigHelper.GetValue("DBUserPwd")) +
                 ";pooling=true;min pool size=5;max pool size=512;connect timeout=30;";
        }

        /// <summary>
        /// 创建数据库连接
        /// </summary>
        /// <param name="dbName">数据库名</param>
        /// <returns>连接对象</returns>
        public static IDbConnection CreateConnection(string dbName = "ESSystem")
        {
            string connStr = QZConnStr;
            // 改变数据库名
            if (dbName.Trim().ToUpper() != "ESSYSTEM")
            {
                // Only the DM and SQL Server strings carry the name. For example, dbName "Shop1"
                // on SQL Server turns "database=ESSystem;" into "database=Shop1;". The comparison
                // ignores case and surrounding spaces, so " essystem" keeps the default.
                if (DBMSType == DBMSTypes.DM)
                    connStr = connStr.Replace("appname=ESSystem;", "appname=" + dbName + ";");
                else if (DBMSType == DBMSTypes.SQLServer)
                    connStr = connStr.Replace("database=ESSystem;", "database=" + dbName + ";");
            }
            // 推荐使用using包住连接局部变量，手动DbConnection.Close()
            IDbConnection conn = null;
            if (DBMSType == DBMSTypes.DM)
                conn = new DmConnection(connStr);
            else if (DBMSType == DBMSTypes.PostgreSQL)
                conn = new KdbndpConnection(connStr);
            else if (DBMSType == DBMSTypes.MariaDB)
                conn = new Odbc.OdbcConnection(connStr);
            else
                conn = new System.Data.SqlClient.SqlConnection(connStr);
            // The connection is returned already open, and the caller owns and disposes it.
            conn.Open();
            return conn;
        }
    }
}
