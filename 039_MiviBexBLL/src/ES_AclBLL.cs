using System.Collections.Generic;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    /// <summary>
    /// 对象权限 (ES_Acl): who may read a board or other object, by user or by role.
    /// </summary>
    public class ES_AclBLL
    {
        public static int Add(ES_AclModel model)
        {
            return ES_AclDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        public static int DeleteByObjId(int objId)
        {
            return ES_AclDAL.DeleteByObjId(objId, ES_ApplicationBLL.GetDBName());
        }

        public static ES_AclModel Get(ES_AclModel model)
        {
            return ES_AclDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// The entries that fit the model; with withDetail, each entry carries its user or role.
        /// </summary>
        public static List<ES_AclModel> GetList(ES_AclModel model, bool withDetail)
        {
            var list = ES_AclDAL.GetList(model, ES_ApplicationBLL.GetDBName()) ?? new List<ES_AclModel>();
            if (withDetail)
            {
                foreach (var acl in list)
                {
                    if (acl.AuthBy == (int)CESEnum_AuthBy.AuthTo_user)
                        acl.User = ES_UserBLL.GetUserById(acl.UserId);
                    else
                        acl.Role = ES_RoleBLL.Get(new ES_RoleModel { RoleId = acl.RoleId });
                }
            }
            return list;
        }
    }
}
