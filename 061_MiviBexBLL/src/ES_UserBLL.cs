/*
 * Saves a user's database connection settings by filling a stored-procedure template with the
 * given values and running it as a query.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using Newtonsoft.Json;

namespace MiviBex.BLL
{
    public class ES_UserBLL
    {
        #region 保存用户ES_User
        public static void UserModel_SP(string UserID, int dbType, string dbCon, string dbServer,int usergroup)
        {
            // Runs when a connection string is given or dbType is not -1; when dbCon is empty and
            // dbType is -1, nothing happens.
            if (!string.IsNullOrEmpty(dbCon) || dbType != -1 ) {
               string sql= CSql_SERIA.User_sp_change_DbConn.Replace("{UserID}", (UserID ?? "").Replace("'", "''"));
               // usergroup and dbType are integers and go in as they are, while the three string
               // values have their quotes doubled and null becomes empty.
               sql=sql.Replace("{UserGroup}", usergroup.ToString());
               sql = sql.Replace("{dbType}", dbType.ToString());
                sql = sql.Replace("{dbCon}", (dbCon ?? "").Replace("'", "''"));
               sql = sql.Replace("{dbServer}", (dbServer ?? "").Replace("'", "''"));
                List<ES_UserModel> l=CDAL.Query<ES_UserModel>(sql);
            }
            
        }
        #endregion

    }
}
