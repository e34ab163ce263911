/*
 * Declares a serializable BOSet subclass with a SQL timeout constant of 1100. A private enum
 * assigns numeric error codes to user lookup failures and forbidden deletions.
 */
using System;
using System.Web;

using IxbeNix;
using IxbeNix.Services;
using IxbeNix.BusObj;
using IxbeNix.DAL;
using CLDBCommon;
using Newtonsoft.Json;

namespace IxbeNix.BusObj
{
    #region Out-BO 用户
    [Serializable]
    public class ESUser1Repo : BOSet
    {
        const int DEFAULT_SQL_TIMEOUT = 1100;

        private enum ErrCode
        {
            Undefined = -1,
            user_not_found = 1131,          //没找到人员记录
            user_found_error = 1109,        //找到多个人员记录
            can_not_delete_super_of_other_user = 1107,//不能删除其他超级用户 
            can_not_delete_logon_user = 1185,//不能删除自己
        }

    }
    #endregion
}
