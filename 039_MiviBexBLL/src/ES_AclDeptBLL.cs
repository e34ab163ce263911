/*
 * Thin pass-through layer for department permission records: each method forwards its argument to
 * ES_AclDeptDAL together with the database name that ES_ApplicationBLL.GetDBName resolves for the
 * current session's application.
 */
using System.Collections.Generic;
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.BLL
{
    public class ES_AclDeptBLL
    {
        /// <summary>
        /// 添加权限到部门
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        public static int Add(ES_AclDeptModel model )
        {
            // GetDBName is called with no argument, so the target database follows the current
            // session's application id; with no session the name resolves to an empty string.
            return ES_AclDeptDAL.Add(model, ES_ApplicationBLL.GetDBName()); 
        }

        /// <summary>
        /// 从部门中删除权限
        /// </summary>
        /// <param name="authId"></param>
        /// <returns></returns>
        public static int Delete(int authId)
        {
            return ES_AclDeptDAL.Delete(authId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        ///  获取权限
        /// </summary>
        /// <returns></returns>
        public static ES_AclDeptModel Get(ES_AclDeptModel model)
        {
            return ES_AclDeptDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

         
        /// <summary>
        ///  获取权限
        /// </summary>
        /// <returns></returns>
        public static List<ES_AclDeptModel> GetList(ES_AclDeptModel model)
        {
            return ES_AclDeptDAL.GetList(model, ES_ApplicationBLL.GetDBName()); 
        }

    }
}
