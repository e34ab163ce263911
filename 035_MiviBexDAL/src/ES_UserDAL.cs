/*
 * Loads users and their role links from the ESUser and ESUserRole tables in the database named by
 * dbName. GetUserById loads a user and then fills its Roles through GetRoles with a second query.
 * The list methods select only users whose State is neither null nor 0, and filter by IsDa,
 * department or role. Every method logs errors through LogHelper and returns null instead of
 * throwing.
 */
using System;
using System.Collections.Generic;
using MiviBex.Model;
using MiviBex.Common;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// 与ES_User相关的数据访问类.
	/// ES_User数据访问类
    /// </summary>
    public class ES_UserDAL
    {
        /// <summary>
        /// 根据主键获取.
        /// </summary>
        public static ES_UserModel GetUserById(int userId,string dbName)
        {
            string strSql = @"SELECT [UserId],[Account],[State],[RealName],[Sex],[BirDay],[ImageUrl],[RegDate],[DeptId],[Tel],[Email],[Description],[OrderNo],[OtpAuthConf],[OtpAuthInfo],[PwdAuthConf],[GroupId],[PwdAuthCount],[SoundFeatures],[SoundPlayText],[LastLogTime],[LastLogIp],[LastLogSes],[IsAdmin],[Pwd],[WinSkin],[Station] FROM [ESUser] WITH(NOLOCK) WHERE [UserId]=@UserId      ";
            try
            {
                // Roles are loaded only when a user row exists; a missing user returns null
                // without a role query.
                ES_UserModel model= DBWrapper.GetModel<ES_UserModel>(strSql, dbName, new { UserId = userId });
                if (model != null)
                {
                    // GetRoles takes dbName first, the reverse of this method's order. If the role
                    // query fails, Roles is set to null while the user is still returned.
                    model.Roles = GetRoles(dbName,userId);
                }
                return model;
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_UserDAL.GetUserById,UserID=" + userId, ex);
            }
            return null;
        }

        /// <summary>
        /// 根据主键获取.
        /// </summary>
        public static ESUserRoles GetRoles(string dbName, int userId)
        {
            string strSql = @"SELECT [UserId],[RoleId] FROM [ESUserRole] WITH(NOLOCK) WHERE [UserId]=@UserId      ";
            try
            {
                List<ESUserRole> roles= DBWrapper.GetList<ESUserRole>(strSql, dbName, new { UserId = userId });
                // A non-null but empty list still yields an empty ESUserRoles, so null here means
                // only that the list came back null or the query failed.
                if (roles != null)
                {
                    ESUserRoles rolesSIC = new ESUserRoles();
                    rolesSIC.AddRange(roles);

                    return rolesSIC;
                }
                
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_UserDAL.GetRoles,UserID=" + userId, ex);
            }
            return null;
        }

        /// <summary>
        /// 获取用户列表.
        /// 只选择工作人员.
        /// </summary>
        public static List<ES_UserModel> GetDAUserList(string dbName)
        {
            // ISNULL maps a null State to 0, so users with no State are excluded along with State
            // 0.
            string strSql = @"SELECT * FROM [ESUser] WITH(NOLOCK) WHERE ISNULL([State],0) <> 0 AND [IsDa] > 0 ";
            try
            {
                return DBWrapper.GetList<ES_UserModel>(strSql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_UserDAL.GetDAUserList", ex);
            }
            return null;
        }

        /// <summary>
        /// 获取用户列表.
        /// deptId=0,获取所有工作人员.
        /// </summary>
        public static List<ES_UserModel> GetUserListByDeptId( int deptId,string dbName)
        {
            // For deptId 5 the department condition is added between the State and IsDa checks.
            // For deptId 0 or less it is left out and all active IsDa users are returned; DeptId
            // is still passed as a parameter but is not used.
            string strSql = @"SELECT * FROM [ESUser] WITH(NOLOCK) WHERE ISNULL([State],0) <> 0 " + (deptId > 0 ? " AND [Deptid] = @DeptId " : "") + " AND [IsDa] > 0 ";
            try
            {
                return DBWrapper.GetList<ES_UserModel>(strSql, dbName, new { DeptId = deptId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_UserDAL.GetUserListByDeptId", ex);
            }
            return null;
        }

        /// <summary>
        /// 根据角色ID 获取用户列表.
        /// </summary>
        public static List<ES_UserModel> GetUserListByRoleId(int roleId, string dbName)
        {
            // Unlike the other list queries, this one has no IsDa condition and no NOLOCK hint.
            // The implicit join keeps only users that have an ESUserRole row with the given
            // RoleId.
            string strSql = @"SELECT * FROM [ESUser] U,ESUserRole R WHERE ISNULL(U.[State],0)<> 0 AND U.UserId=R.UserId AND RoleId=@RoleId";
            try
            {
                return DBWrapper.GetList<ES_UserModel>(strSql, dbName, new { RoleId = roleId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_UserDAL.GetUserListByRoleId", ex);
            }
            return null;
        }

    }
}
