/*
 * Maintains ES_BILinkage rows keyed by CId through static methods that send SQL with @-named
 * placeholders, together with a model or anonymous object holding the values, to DBWrapper for the
 * database named by dbName. Update always rewrites RelationPath and conditionally Desc and
 * DesRelationPath. Lookups can filter by CId and by DesRelationPath, and GetListByObjId searches
 * by DesRelationPath alone. Each DBWrapper call is caught, logged through LogHelper, and converted
 * to 0 or null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.DAL
{
    /// <summary>
    /// 联动规则
    /// </summary>
    public class ES_BILinkageDAL
    {
        /// <summary>
        ///新增联动规则
        /// </summary>
        /// <param name="model">联动规则实体</param>
        /// <param name="dbName">dbname</param> 
        /// <returns>新增量</returns>
        public static int Add(MiviBex.Model.ES_BILinkageModel model, string dbName)
        {
            // Returned unchanged (0) if the insert throws.
            int resultCount = 0;
            // Backticks quote Desc because DESC is an SQL keyword; without them the column list
            // would not parse.
            StringBuilder strSql = new StringBuilder("INSERT INTO `ES_BILinkage` (CId,`Desc`,RelationPath,DesCId,DesRelationPath) VALUES (@CId,@Desc,@RelationPath,@DesCId,@DesRelationPath)");
            try
            {
                resultCount = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The exception is logged with the model as JSON and not rethrown.
                LogHelper.Error("新增异常联动规则Id：" + model.CId + "联动规则json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return resultCount;
        }

        /// <summary>
        /// 更新数据
        /// </summary>
        /// <param name="model">联动规则实体</param>
        /// <param name="dbName">dbname</param> 
        /// <returns>更新数量</returns>
        public static int Update(MiviBex.Model.ES_BILinkageModel model, string dbName)
        {
            int resultCount = 0;
            // Throws instead of logging, since the checks below read properties of model.
            if (model == null)
            {
                throw new ArgumentNullException("更新对象传入null", "area");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("UPDATE `ES_BILinkage` SET ");
            // Desc is written only when CId is non-zero, and DesRelationPath only when DesCId is
            // non-zero; each depends on a different id field, not on its own value.
            if (model.CId != 0)
            {
                strSql.Append("`Desc`=@Desc, ");
            }
            if (model.DesCId != 0)
            {
                strSql.Append("DesRelationPath=@DesRelationPath, ");
            }
            // RelationPath is appended unconditionally, so the SET list always has at least one
            // assignment for the trim below to work on.
            strSql.Append("RelationPath=@RelationPath, ");

            // Strips the trailing ", " from the last assignment; with only RelationPath set, "SET
            // RelationPath=@RelationPath, " becomes "SET RelationPath=@RelationPath".
            strSql.Remove(strSql.Length - 2, 2);

            // CId selects the rows and is never itself changed by Update.
            strSql.Append(" WHERE CId=@CId");
            try
            {
                resultCount = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("更新异常联动规则Id：" + model.CId + "联动规则json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return resultCount;
        }

        /// <summary>
        /// 根据主键删除数据
        /// </summary>
        /// <param name="CId">主键ID</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>删除数量</returns>
        public static int Delete(int CId, string dbName)
        {
            // Every row whose CId matches is removed.
            string strSql = "DELETE FROM `ES_BILinkage` WHERE CId = @CId";

            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { CId = CId });

            }
            catch (Exception ex)
            {
                // Logs the key, then returns 0 below.
                LogHelper.Error("删除主键为：" + CId, ex);
            }

            return 0;
        }

        /// <summary>
        /// 根据联动规则ID获取联动规则实体
        /// </summary>
        /// <param name="CId">主键id</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>联动规则实体</returns>
        public static MiviBex.Model.ES_BILinkageModel Get(int CId, string dbName)
        {
            // Delegates to the model-based Get with only CId set; a CId of 0 or less leaves the
            // query without a CId filter.
            return Get(new MiviBex.Model.ES_BILinkageModel() { CId = CId }, dbName);
        }

        /// <summary>
        /// 获取联动规则实体
        /// </summary>
        /// <param name="model">查询条件</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>联动规则实体</returns>
        public static MiviBex.Model.ES_BILinkageModel Get(MiviBex.Model.ES_BILinkageModel model, string dbName)
        {
            // "WHERE 1=1" lets the optional filters below be appended with " AND".
            StringBuilder strSql = new StringBuilder("SELECT * FROM ES_BILinkage WHERE 1=1");
            if (model != null)
            {
                if (model.CId > 0)
                {
                    strSql.Append(" AND CId=@CId");
                }
                // A positive DesCId switches on a filter on DesRelationPath, whose value is taken
                // from model.DesRelationPath, not from DesCId.
                if (model.DesCId > 0)
                {
                    strSql.Append(" AND DesRelationPath=@DesRelationPath");
                }
            }
            try
            {
                return DBWrapper.GetModel<MiviBex.Model.ES_BILinkageModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // model may be null in this method, so CId is read with ?.
                LogHelper.Error("获取异常联动规则Id：" + model?.CId + "联动规则json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 根据条件获取联动规则LIST
        /// </summary>
        /// <param name="model">查询条件</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>联动规则实体LIST</returns>
        public static List<MiviBex.Model.ES_BILinkageModel> GetList(MiviBex.Model.ES_BILinkageModel model, string dbName)
        {
            // Same filters as Get, but every matching row is returned; a null model selects the
            // whole table.
            StringBuilder strSql = new StringBuilder("SELECT * FROM ES_BILinkage WHERE 1=1");
            if (model != null)
            {
                if (model.CId > 0)
                {
                    strSql.Append(" AND CId=@CId");
                }
                if (model.DesCId > 0)
                {
                    strSql.Append(" AND DesRelationPath=@DesRelationPath");
                }
            }
            try
            {
                return DBWrapper.GetList<MiviBex.Model.ES_BILinkageModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("查询列表异常联动规则Id：" + model?.CId + "联动规则json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Null, not an empty list, signals a failed query.
            return null;
        }

        /// <summary>
        /// 根据条件获取联动规则LIST
        /// </summary>
        /// <param name="objId">查询条件</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>联动规则实体LIST</returns>
        public static List<MiviBex.Model.ES_BILinkageModel> GetListByObjId(int objId, string dbName)
        {
            // Unlike GetList, the DesRelationPath filter is fixed, so this always queries by that
            // column and never falls back to the whole table.
            StringBuilder strSql = new StringBuilder("SELECT * FROM ES_BILinkage WHERE DesRelationPath=@DesRelationPath");
            try
            {
                // objId is bound to the @DesRelationPath placeholder through an anonymous object;
                // for example, objId 7 returns rows whose DesRelationPath equals 7.
                return DBWrapper.GetList<MiviBex.Model.ES_BILinkageModel>(strSql.ToString(), dbName, new { DesRelationPath = objId });
            }
            catch (Exception ex)
            {
                // Only objId is logged, since no model exists here; the method then returns null.
                LogHelper.Error("查询列表异常联动规则Id：" + objId, ex);
            }
            return null;
        }
    }
}
