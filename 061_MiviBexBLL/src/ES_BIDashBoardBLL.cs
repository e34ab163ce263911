/*
 * Builds and runs the query for the dashboard fields a user may edit, filling its operator filters
 * from ACL entries grouped by kind.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using System.Data;
using Newtonsoft.Json;

namespace MiviBex.BLL
{
    public class ES_BIDashBoardBLL
    {
        #region 栏目权限
        /// <summary>
        /// 获取可写栏目权限集合
        /// </summary>
        public static UpInfo GetEditFieldSql(List<ES_AclModel> listAcl)
        {
            // Entries with Acl_Auth 1 fill {OperateUID_IN} and entries with Acl_Auth 2 fill
            // {RoleID_IN}, each through BaseHelper.GetOpUidIn on ob.Data_Operator; entries with
            // any other Acl_Auth value are ignored.
            string dashBoardFieldSql = CSql_SERIA.GetEditField.Replace("{OperateUID_IN}", BaseHelper.GetOpUidIn("ob.Data_Operator", listAcl.Where(acl => acl.Acl_Auth == 1).Select(acl => acl.Data_Operator).ToList()))
                .Replace("{RoleID_IN}", BaseHelper.GetOpUidIn("ob.Data_Operator", listAcl.Where(acl => acl.Acl_Auth == 2).Select(acl => acl.Data_Operator).ToList()));
            return CDAL.Query(dashBoardFieldSql);
        }
        #endregion
    }
}
