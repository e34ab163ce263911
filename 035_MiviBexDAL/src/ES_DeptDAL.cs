/*
 * Reads organizational unit rows from ES_Dept. Get returns a single model and GetList returns a
 * list, and both build their query from the same eleven optional equality filters taken from a
 * template model. Each populated field adds one " and Column=@Column" condition, where populated
 * means an integer above 0 or a string that is not null or whitespace. The template model also
 * supplies the parameter values to DBWrapper. The two filter blocks are identical copies, so a
 * column added to one must also be added to the other to keep them consistent.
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
    /// 组织机构
    /// </summary>
    public class ES_DeptDAL
    {
        /// <summary>
        /// 得到一个模型
        /// </summary>
        /// <param name="model">模型对象</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>模型对象</returns>
        public static ES_DeptModel Get(ES_DeptModel model, string dbName)
        {
            // The 1=1 base lets each optional condition start with " and". With a null or empty
            // template, no condition is added and every department row qualifies.
            StringBuilder strSql = new StringBuilder("select DeptId, DeptNo, DeptName, SuperId, Path, DispName, FullName, IsOrg, IsOuter, AdminName, OrdNum from ES_Dept where 1=1 ");

            if (model != null)
            {
                if (model.DeptId > 0)
                {
                    strSql.Append(" and DeptId=@DeptId");
                }
                if (!string.IsNullOrWhiteSpace(model.DeptNo))
                {
                    strSql.Append(" and DeptNo=@DeptNo");
                }
                if (!string.IsNullOrWhiteSpace(model.DeptName))
                {
                    // DeptName is compared with =, unlike the LIKE match on ES_AclDept, so a
                    // partial name matches no row here.
                    strSql.Append(" and DeptName=@DeptName");
                }
                if (model.SuperId > 0)
                {
                    strSql.Append(" and SuperId=@SuperId");
                }
                if (!string.IsNullOrWhiteSpace(model.Path))
                {
                    strSql.Append(" and Path=@Path");
                }
                if (!string.IsNullOrWhiteSpace(model.DispName))
                {
                    strSql.Append(" and DispName=@DispName");
                }
                if (!string.IsNullOrWhiteSpace(model.FullName))
                {
                    strSql.Append(" and FullName=@FullName");
                }
                // Since 0 means unset, departments whose SuperId, IsOrg, IsOuter or OrdNum is 0
                // cannot be targeted by that value.
                if (model.IsOrg > 0)
                {
                    strSql.Append(" and IsOrg=@IsOrg");
                }
                if (model.IsOuter > 0)
                {
                    strSql.Append(" and IsOuter=@IsOuter");
                }
                if (!string.IsNullOrWhiteSpace(model.AdminName))
                {
                    strSql.Append(" and AdminName=@AdminName");
                }
                if (model.OrdNum > 0)
                {
                    strSql.Append(" and OrdNum=@OrdNum");
                }
            }

            try
            {
                return DBWrapper.GetModel<ES_DeptModel>(strSql.ToString(), dbName, model);
            }
            catch (System.Exception err)
            {
                // The ?. guard lets the log message be built even when the template was null.
                LogHelper.Error("查询 DeptId=" + model?.DeptId + " 时发生错误 " + Newtonsoft.Json.JsonConvert.SerializeObject(model), err);
            }

            return null;
        }

        /// <summary>
        /// 查询符合条件的记录
        /// </summary>
        /// <param name="model">模型对象，用以传入查询条件</param>
        /// <param name="dbName">数据库串名</param>
        /// <returns>数据实体集</returns>
        public static List<ES_DeptModel> GetList(ES_DeptModel model, string dbName)
        {
            // This uses the same column list as Get, so both lists must change together or the two
            // methods will return differently filled models.
            StringBuilder strSql = new StringBuilder("select DeptId, DeptNo, DeptName, SuperId, Path, DispName, FullName, IsOrg, IsOuter, AdminName, OrdNum from ES_Dept where 1=1 ");

            if (model != null)
            {
                if (model.DeptId > 0)
                {
                    strSql.Append(" and DeptId=@DeptId");
                }
                if (!string.IsNullOrWhiteSpace(model.DeptNo))
                {
                    strSql.Append(" and DeptNo=@DeptNo");
                }
                if (!string.IsNullOrWhiteSpace(model.DeptName))
                {
                    strSql.Append(" and DeptName=@DeptName");
                }
                if (model.SuperId > 0)
                {
                    strSql.Append(" and SuperId=@SuperId");
                }
                if (!string.IsNullOrWhiteSpace(model.Path))
                {
                    strSql.Append(" and Path=@Path");
                }
                if (!string.IsNullOrWhiteSpace(model.DispName))
                {
                    strSql.Append(" and DispName=@DispName");
                }
                if (!string.IsNullOrWhiteSpace(model.FullName))
                {
                    strSql.Append(" and FullName=@FullName");
                }
                if (model.IsOrg > 0)
                {
                    strSql.Append(" and IsOrg=@IsOrg");
                }
                if (model.IsOuter > 0)
                {
                    strSql.Append(" and IsOuter=@IsOuter");
                }
                if (!string.IsNullOrWhiteSpace(model.AdminName))
                {
                    strSql.Append(" and AdminName=@AdminName");
                }
                if (model.OrdNum > 0)
                {
                    strSql.Append(" and OrdNum=@OrdNum");
                }
            }

            try
            {
                // Conditions are joined with AND. For example, SuperId 5 with IsOrg 1 returns only
                // rows that match both values.
                return DBWrapper.GetList<ES_DeptModel>(strSql.ToString(), dbName, model);
            }
            catch (System.Exception err)
            {
                // null tells the caller the query threw. The logged JSON shows which filter values
                // were in play.
                LogHelper.Error("查询记录列表时发生错误 " + Newtonsoft.Json.JsonConvert.SerializeObject(model), err);
            }
            return null;
        }
    }
}
