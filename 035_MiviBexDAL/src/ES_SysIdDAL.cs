/*
 * Runs the database function GetSysId with the enum's integer value and n, adding the dbo. prefix
 * only on SQL Server, and returns the scalar as an int without catching errors.
 */
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.DAL
{
    public class ES_SysIdDAL
    {
        /// <summary>
        /// 获取系统编号
        /// </summary>
        public static int GetSysId(CESEnum_SysId idName, int n, string dbName)
        {
            string strSql = "select " + (DBFactory.DBMSType == CLDBCommon.DBMSTypes.SQLServer ? "dbo." : "") + "GetSysId(@IdName, @N)";
            return DBWrapper.ExecuteScalar<int>(strSql, dbName, new { IdName = (int)idName, N = n });
        }
    }
}
