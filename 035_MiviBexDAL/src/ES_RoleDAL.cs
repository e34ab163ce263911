/*
 * Reads application role definitions from ES_Role through Get and GetList, which share the same
 * filter logic. Starting from "where 1=1", each of eighteen template-model fields adds an equality
 * condition when it is above 0 or, for strings, not null or whitespace. The model then supplies
 * the parameter values to DBWrapper.GetModel or DBWrapper.GetList. The timestamps CreInTm and
 * UpdInTm are selected but never filtered on. Failures are caught, logged with the serialized
 * template and returned as null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;
using Dapper;


namespace MiviBex.DAL
{
    /// <summary>
    /// 应用角色定义访问类
    /// </summary>
    public class ES_RoleDAL
    {
        /// <summary>
        /// 得到一个模型
        /// </summary>
        /// <param name="model">模型对象</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>模型对象</returns>
        public static ES_RoleModel Get(ES_RoleModel model, string dbName)
        {
            // Twenty columns are selected, and only these reach the returned model. A column added
            // to the table must be added here and in GetList.
            StringBuilder strSql = new StringBuilder("select RoleId, RoleName, RoleDesc, BuiltIn, BuiltInId, CreInTm, CreUId, CreUName, UpdInTm, UpdUId, UpdUName, OtherCanUpd, CanAssign, HasSuper, SuperRoleId, SuperDeptType, SuperDeptId, RoleSpec, DeptScope, ClassId from ES_Role where 1=1 ");

            // A null template skips every filter and leaves the select unfiltered. Which row a
            // single-result lookup then yields depends on DBWrapper.GetModel.
            if (model != null)
            {
                if (model.RoleId > 0)
                {
                    strSql.Append(" and RoleId=@RoleId");
                }
                // RoleName is an exact match, so "Admin" finds a role named Admin but not one
                // named Admins.
                if (!string.IsNullOrWhiteSpace(model.RoleName))
                {
                    strSql.Append(" and RoleName=@RoleName");
                }
                if (!string.IsNullOrWhiteSpace(model.RoleDesc))
                {
                    strSql.Append(" and RoleDesc=@RoleDesc");
                }
                // Flags such as BuiltIn, OtherCanUpd, CanAssign and HasSuper filter only when
                // above 0. A search for rows where a flag is 0 cannot be expressed, because that
                // condition is simply dropped.
                if (model.BuiltIn > 0)
                {
                    strSql.Append(" and BuiltIn=@BuiltIn");
                }
                if (model.BuiltInId > 0)
                {
                    strSql.Append(" and BuiltInId=@BuiltInId");
                }
                // Conditions are joined with AND. For example, CreUId 3 plus ClassId 2 gives "...
                // and CreUId=@CreUId and ClassId=@ClassId", and only rows matching both qualify.
                if (model.CreUId > 0)
                {
                    strSql.Append(" and CreUId=@CreUId");
                }
                if (!string.IsNullOrWhiteSpace(model.CreUName))
                {
                    strSql.Append(" and CreUName=@CreUName");
                }
                if (model.UpdUId > 0)
                {
                    strSql.Append(" and UpdUId=@UpdUId");
                }
                if (!string.IsNullOrWhiteSpace(model.UpdUName))
                {
                    strSql.Append(" and UpdUName=@UpdUName");
                }
                if (model.OtherCanUpd > 0)
                {
                    strSql.Append(" and OtherCanUpd=@OtherCanUpd");
                }
                if (model.CanAssign > 0)
                {
                    strSql.Append(" and CanAssign=@CanAssign");
                }
                if (model.HasSuper > 0)
                {
                    strSql.Append(" and HasSuper=@HasSuper");
                }
                if (model.SuperRoleId > 0)
                {
                    strSql.Append(" and SuperRoleId=@SuperRoleId");
                }
                if (model.SuperDeptType > 0)
                {
                    strSql.Append(" and SuperDeptType=@SuperDeptType");
                }
                if (model.SuperDeptId > 0)
                {
                    strSql.Append(" and SuperDeptId=@SuperDeptId");
                }
                // RoleSpec is compared by equality, so the whole stored value must be given.
                if (!string.IsNullOrWhiteSpace(model.RoleSpec))
                {
                    strSql.Append(" and RoleSpec=@RoleSpec");
                }
                if (model.DeptScope > 0)
                {
                    strSql.Append(" and DeptScope=@DeptScope");
                }
                if (model.ClassId > 0)
                {
                    strSql.Append(" and ClassId=@ClassId");
                }
            }

            try
            {
                return DBWrapper.GetModel<ES_RoleModel>(strSql.ToString(), dbName, model);
            }
            catch (System.Exception err)
            {
                // The ?. guard keeps the message from throwing when the template was null, and the
                // JSON records every filter value.
                LogHelper.Error("查询 RoleId=" + model?.RoleId + " 时发生错误 " + Newtonsoft.Json.JsonConvert.SerializeObject(model), err);
            }

            return null;
        }

        /// <summary>
        /// 查询符合条件的记录
        /// </summary>
        /// <param name="model">模型对象，用以传入查询条件</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>数据实体集</returns>
        public static List<ES_RoleModel> GetList(ES_RoleModel model, string dbName)
        {
            // These are the same columns and conditions as in Get, kept as a separate copy, so any
            // change must be mirrored there.
            StringBuilder strSql = new StringBuilder("select RoleId, RoleName, RoleDesc, BuiltIn, BuiltInId, CreInTm, CreUId, CreUName, UpdInTm, UpdUId, UpdUName, OtherCanUpd, CanAssign, HasSuper, SuperRoleId, SuperDeptType, SuperDeptId, RoleSpec, DeptScope, ClassId from ES_Role where 1=1 ");

            if (model != null)
            {
                if (model.RoleId > 0)
                {
                    strSql.Append(" and RoleId=@RoleId");
                }
                if (!string.IsNullOrWhiteSpace(model.RoleName))
                {
                    strSql.Append(" and RoleName=@RoleName");
                }
                if (!string.IsNullOrWhiteSpace(model.RoleDesc))
                {
                    strSql.Append(" and RoleDesc=@RoleDesc");
                }
                if (model.BuiltIn > 0)
                {
                    strSql.Append(" and BuiltIn=@BuiltIn");
                }
                if (model.BuiltInId > 0)
                {
                    strSql.Append(" and BuiltInId=@BuiltInId");
                }
                if (model.CreUId > 0)
                {
                    strSql.Append(" and CreUId=@CreUId");
                }
                if (!string.IsNullOrWhiteSpace(model.CreUName))
                {
                    strSql.Append(" and CreUName=@CreUName");
                }
                if (model.UpdUId > 0)
                {
                    strSql.Append(" and UpdUId=@UpdUId");
                }
                if (!string.IsNullOrWhiteSpace(model.UpdUName))
                {
                    strSql.Append(" and UpdUName=@UpdUName");
                }
                if (model.OtherCanUpd > 0)
                {
                    strSql.Append(" and OtherCanUpd=@OtherCanUpd");
                }
                if (model.CanAssign > 0)
                {
                    strSql.Append(" and CanAssign=@CanAssign");
                }
                if (model.HasSuper > 0)
                {
                    strSql.Append(" and HasSuper=@HasSuper");
                }
                if (model.SuperRoleId > 0)
                {
                    strSql.Append(" and SuperRoleId=@SuperRoleId");
                }
                if (model.SuperDeptType > 0)
                {
                    strSql.Append(" and SuperDeptType=@SuperDeptType");
                }
                if (model.SuperDeptId > 0)
                {
                    strSql.Append(" and SuperDeptId=@SuperDeptId");
                }
                if (!string.IsNullOrWhiteSpace(model.RoleSpec))
                {
                    strSql.Append(" and RoleSpec=@RoleSpec");
                }
                if (model.DeptScope > 0)
                {
                    strSql.Append(" and DeptScope=@DeptScope");
                }
                if (model.ClassId > 0)
                {
                    strSql.Append(" and ClassId=@ClassId");
                }
            }

            try
            {
                // Returns every matching row. With a null template, that is every row in ES_Role.
                return DBWrapper.GetList<ES_RoleModel>(strSql.ToString(), dbName, model);
            }
            catch (System.Exception err)
            {
                // This message matches the one in Get, so the log text alone does not show which
                // of the two methods failed.
                LogHelper.Error("查询 RoleId=" + model?.RoleId + " 时发生错误 " + Newtonsoft.Json.JsonConvert.SerializeObject(model), err);
            }
            // null means the query threw and the error was logged.
            return null;
        }
    }
}
