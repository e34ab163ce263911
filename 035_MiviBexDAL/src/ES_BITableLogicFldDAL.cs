/*
 * Reads and writes ES_BITableLogicFld rows, each pairing a SrcTableFldId with a DesTableFldId
 * under a LogicId. Rows are updated by LogicFldId but deleted and filtered by LogicId, so a delete
 * clears all field pairs of one logic at once. SQL for insert and select comes from sqlMap by key,
 * and the rest is composed here. DBWrapper executes it with placeholders bound from the model or
 * an anonymous object, and any exception is logged and returned as 0 or null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;

using MiviBex.Model;

namespace MiviBex.DAL
{
    /// <summary>
    /// 描述：ETL数据表逻辑表字段表 数据访问类
    /// </summary>
    public class ES_BITableLogicFldDAL
    {
        /// <summary>
        ///  新增ETL数据表逻辑表字段表
        /// </summary>
        /// <param name="model">ETL数据表逻辑表字段表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>是否成功</returns>
        public static int Add(ES_BITableLogicFldModel model, string dbName)
        {
            // Ends as 0 when the insert throws, since the exception is logged and not rethrown.
            int isSucceed = 0;

            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableLogicFld_Add"));

            try
            {
                isSucceed = DBWrapper.AddModel(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicFldDAL.Add执行异常，LogicId=" + model.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return isSucceed;
        }

        /// <summary>
        ///  更新ETL数据表逻辑表字段表
        /// </summary>
        /// <param name="model">ETL数据表逻辑表字段表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>是否成功</returns>
        public static int Update(ES_BITableLogicFldModel model, string dbName)
        {
            int isSucceed = 0;

            if (model == null)
                throw new ArgumentNullException("model", "更新对象不能为null");

            StringBuilder sbSql = new StringBuilder();
            sbSql.Append("update ES_BITableLogicFld set ");
            // Each id is written only when non-zero, so a model with just DesTableFldId set
            // (besides its key) changes that column alone.
            if (model.LogicId != 0) sbSql.Append(" LogicId=@LogicId , ");
            if (model.SrcTableFldId != 0) sbSql.Append(" SrcTableFldId=@SrcTableFldId , ");
            if (model.DesTableFldId != 0) sbSql.Append(" DesTableFldId=@DesTableFldId , ");
            // Strips the trailing ', ' after the last assignment appended above.
            sbSql.Remove(sbSql.Length - 2, 2);
            sbSql.Append(" WHERE 1=1 ");

            // The row is chosen by LogicFldId, a key that none of the select filters in this class
            // can use.
            sbSql.Append(" and LogicFldId=@LogicFldId");

            try
            {
                // The SQL binds @LogicFldId alongside the changed columns, so the model must carry
                // LogicFldId as well as the new values.
                isSucceed = DBWrapper.UpdateModel(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicFldDAL.Update执行异常，LogicId=" + model.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return isSucceed;
        }

        /// <summary>
        /// 根据ETL数据表逻辑表字段表对象删除ETL数据表逻辑表字段表
        /// </summary>
        /// <param name="LogicId"></param>
        /// <param name="dbName"></param>
        /// <returns>是否成功</returns>
        public static int Delete(int LogicId, string dbName)
        {
            // Deletes every field pair of the given LogicId, not a single row.
            string sql = "delete from ES_BITableLogicFld where LogicId=@LogicId";
            try
            {
                return DBWrapper.DeleteModel(sql, dbName, new { LogicId = LogicId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicFldDAL.Delete执行异常：LogicId=" + LogicId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 根据ETL数据表逻辑表字段表对象删除ETL数据表逻辑表字段表
        /// </summary>
        /// <param name="dbName"></param>
        /// <returns>是否成功</returns>
        public static int DeleteALL(string dbName)
        {
            // Unconditional delete of the whole table; null is passed because the statement has no
            // placeholders.
            string sql = "delete from ES_BITableLogicFld";
            try
            {
                return DBWrapper.DeleteModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicFldDAL.DeleteALL执行异常：", ex);
            }
            return 0;
        }

        /// <summary>
        ///  获取ETL数据表逻辑表字段表实体对象
        /// </summary>
        /// <param name="LogicId">this.LogicId</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>ETL数据表逻辑表字段表实体</returns>
        public static ES_BITableLogicFldModel Get(int LogicId, string dbName)
        {
            // An id of 0 or less adds no filter in the overload below.
            return Get(new ES_BITableLogicFldModel { LogicId = LogicId }, dbName);
        }

        /// <summary>
        ///  获取ETL数据表逻辑表字段表实体对象
        /// </summary>
        /// <param name="model">ETL数据表逻辑表字段表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>ETL数据表逻辑表字段表实体</returns>
        public static ES_BITableLogicFldModel Get(ES_BITableLogicFldModel model, string dbName)
        {
            // Filters are appended with 'and', so the mapped text must already end in a WHERE
            // condition; e.g. LogicId=4 with SrcTableFldId=10 adds ' and LogicId=@LogicId  and
            // SrcTableFldId=@SrcTableFldId '.
            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableLogicFld_Get"));
            if (model != null)
            {
                // Only positive values filter; a null model leaves the query unfiltered and is
                // passed as a null parameter object.
                if (model.LogicId > 0) sbSql.Append(" and LogicId=@LogicId ");
                if (model.SrcTableFldId > 0) sbSql.Append(" and SrcTableFldId=@SrcTableFldId ");
                if (model.DesTableFldId > 0) sbSql.Append(" and DesTableFldId=@DesTableFldId ");
            }

            try
            {
                return DBWrapper.GetModel<ES_BITableLogicFldModel>(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicFldDAL.Get执行异常，LogicId=" + model?.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        ///  获取ETL数据表逻辑表字段表实体对象列表
        /// </summary>
        /// <param name="model">ETL数据表逻辑表字段表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>ETL数据表逻辑表字段表实体列表</returns>
        public static List<ES_BITableLogicFldModel> GetList(ES_BITableLogicFldModel model, string dbName)
        {
            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableLogicFld_Get"));
            if (model != null)
            {
                if (model.LogicId > 0) sbSql.Append(" and LogicId=@LogicId ");
                if (model.SrcTableFldId > 0) sbSql.Append(" and SrcTableFldId=@SrcTableFldId ");
                if (model.DesTableFldId > 0) sbSql.Append(" and DesTableFldId=@DesTableFldId ");
            }

            try
            {
                // Same query and filters as Get, returning all matching rows as a flat list
                // without the grouping used by ES_BITableLogicDAL.GetList.
                return DBWrapper.GetList<ES_BITableLogicFldModel>(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicFldDAL.Get执行异常，LogicId=" + model?.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // null signals a failed read, not an empty result.
            return null;
        }
    }
}
