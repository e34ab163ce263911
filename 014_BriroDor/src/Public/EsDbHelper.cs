/*
 * Keeps the SQL Server connection string from the connStrEsMp config entry in one shared static
 * field and opens connections with it. Call InitConnStr before opening connections if the
 * configured defaults are to be replaced: it decrypts the password through NativeCipher and swaps
 * in the server, user and password. GetWxUser treats the same string as a format template for a
 * database name and reads one key from it.
 */
using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Security.Cryptography;
using Crypto;

/*-----------------------------------------
 * 函数功能：数据库操作
 *-----------------------------------------*/
namespace BriroDor.Public
{
    public class EsDbHelper
    {
        public static readonly string connProviderName = ConfigurationManager.ConnectionStrings["connStrEsMp"].ProviderName;

        public static string connStr = ConfigurationManager.ConnectionStrings["connStrEsMp"].ConnectionString;

        /// <summary>
        /// 初始化数据库连接串
        /// </summary>
        public static void InitConnStr(string dbServer, string userId, string pwd)
        {
            string decPwd = NativeCipher.Decrypt(pwd, NativeCipher.BuildCipherKey());

            // Each Replace matches only the exact default text, so a part the config string lacks
            // stays unchanged. dbServer and userId replace whole key=value pairs and must carry
            // their own keywords, while the password keyword is added here.
            connStr = connStr.Replace("Data Source=(local)", dbServer)
                .Replace("User ID=sa", userId)
                .Replace("Password=12345678", "Password=" + decPwd);
        }

        /// <summary>
        /// 获取SqlConnection
        /// </summary>
        public static SqlConnection SqlConnection()
        {
            // Returns an already opened connection, which the caller owns and must dispose.
            SqlConnection conn = new SqlConnection(connStr);
            conn.Open();

            return conn;
        }


        public static string GetWxUser(string db)
        {
            string connStr = EsDbHelper.connStr;
            // {0} in the template takes the database name. A string without a placeholder is
            // returned unchanged, and stray braces make Format throw.
            connStr = string.Format(connStr,db);
            using (SqlConnection conn = new SqlConnection(connStr))
            {
                conn.Open();
                string sql = "select Top 1 WxAPPKey ";

                sql += " From dbo.ESWxMp Order By Id ";
                SqlCommand cmd = new SqlCommand(sql, conn);
                // Picks the row with the lowest Id. With no rows ExecuteScalar gives null, which
                // the cast passes through; a DBNull column value would make the cast throw.
                string result = (string)cmd.ExecuteScalar();

                conn.Close();

                return result;
            }

        }

    }

}
