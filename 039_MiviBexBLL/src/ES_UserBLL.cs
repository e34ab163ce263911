using System.Collections.Generic;
using System.Linq;
using System.Web;
using MiviBex.Model;
using MiviBex.Common;
using System.Data.SqlClient;
using MiviBex.DAL;

namespace MiviBex.BLL
{
    /// <summary>
    /// 系统用户
    /// </summary>
    public class ES_UserBLL 
	{
		#region  成员方法

        /// <summary>
        /// 根据用户Id获取系统用户对象
        /// </summary>
        /// <param name="userId">用户ID</param>
        /// <returns>系统用户对象</returns>
        public static ES_UserModel GetUserById(int userId)
        {
            // A null result is treated by the rights checks as an invalid user.
            return MiviBex.DAL.ES_UserDAL.GetUserById(userId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取数据分析的用户列表
        /// </summary>
        /// <returns>系统用户列表</returns>
        public static List<ES_UserModel> GetDAUserList()
        {
            var users = ES_UserDAL.GetDAUserList(ES_ApplicationBLL.GetDBName());
            foreach (var item in users)
            {
                // Roles are loaded one user at a time, so this makes one extra query per user.
                item.Roles = ES_UserDAL.GetRoles(ES_ApplicationBLL.GetDBName(), item.UserId);
            }
            // Duplicate users from the list query are removed by UserId, and the first of each is
            // kept.
            return users.DistinctBy(n => n.UserId).AsList();
        }

        /// <summary>
        /// 根据部门Id获取用户列表
        /// </summary>
        /// <param name="roleId">部门ID</param>
        /// <returns>用户列表</returns>
        public static List<ES_UserModel> GetUserListByDeptId(int roleId)
        {
            // The parameter is named roleId, but it is passed as the department id.
            return MiviBex.DAL.ES_UserDAL.GetUserListByDeptId(roleId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据角色Id获取用户列表
        /// </summary>
        /// <param name="roleId">角色ID</param>
        /// <returns>用户列表</returns>
        public static List<ES_UserModel> GetUserListByRoleId(int roleId)
        {
            return MiviBex.DAL.ES_UserDAL.GetUserListByRoleId(roleId, ES_ApplicationBLL.GetDBName());
        }
		#endregion  成员方法
    }
}
