using System.Collections.Generic;
using System.Linq;
using System.Web;
using MiviBex.Model;
using MiviBex.Common;
namespace MiviBex.BLL
{
	/// <summary>
    /// 角色信息
	/// </summary>
	public class ES_RoleBLL 
	{
		#region  成员方法

        /// <summary>
        /// 根据模型获取角色信息对象
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>角色信息对象</returns>
        public static ES_RoleModel Get(ES_RoleModel model)
        {
            return MiviBex.DAL.ES_RoleDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }


        /// <summary>
        /// 按模型条件获取角色信息列表
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>角色信息列表</returns>
        public static List<ES_RoleModel> GetList(ES_RoleModel model)
        {
            return MiviBex.DAL.ES_RoleDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取角色Json树
        /// </summary>
        /// <returns>角色Json树</returns>
        public static string GetZNode()
        {
            // GetList(null) passes no filter, so every role becomes a node.
            var roles = GetList(null);
            // Every node gets pId 0 and isParent true. The result is a flat list of top-level
            // nodes with checkboxes enabled, and role ids become node ids.
            var nodes = roles.Select(n => new
            {
                id = n.RoleId,
                pId = 0,
                name = n.RoleName,
                isParent = true,
                nocheck = false
            });
            // The list is serialized with the ToJson extension from MiviBex.Common. An empty role
            // list gives an empty JSON array.
            return nodes.ToList().ToJson();
        }

        /// <summary>
        /// 角色Json树, the roles under their classes, the ones in selRoleIds checked.
        /// </summary>
        public static string GetRoleClassZNode(int[] selRoleIds)
        {
            var nodes = (GetList(null) ?? new List<ES_RoleModel>()).Select(n => new
            {
                id = n.RoleId,
                pId = n.ClassId,
                name = n.RoleName,
                @checked = selRoleIds != null && selRoleIds.Contains(n.RoleId)
            });
            return nodes.ToList().ToJson();
        }
		#endregion  成员方法
    }
}
