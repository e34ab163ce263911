/*
 * Manages ES_BITableLogic rows, each linking a TableId, SrcTableId and DesTableId under a LogicId,
 * plus their field pairs, which are read through a joined query. Add and the selects use SQL
 * fetched from sqlMap by key; update and the deletes build their SQL here, and DBWrapper binds the
 * @-named placeholders from the model or from an anonymous object. GetList is the one method that
 * assembles a graph: it merges each joined logic/field row into a per-call dictionary so that
 * every LogicId yields one model carrying its FldList. Failures are logged and come back as 0 or
 * null.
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
    /// 描述：ETL数据表逻辑表 数据访问类
    /// </summary>
    public class ES_BITableLogicDAL
    {
        /// <summary>
        ///  新增ETL数据表逻辑表
        /// </summary>
        /// <param name="model">ETL数据表逻辑表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>是否成功</returns>
        public static int Add(ES_BITableLogicModel model, string dbName)
        {
            // 0 is both the initial value and the failure result, since the catch below does not
            // rethrow.
            int isSucceed = 0;

            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableLogic_Add"));

            try
            {
                isSucceed = DBWrapper.AddModel(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicDAL.Add执行异常，LogicId=" + model.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return isSucceed;
        }

        /// <summary>
        ///  更新ETL数据表逻辑表
        /// </summary>
        /// <param name="model">ETL数据表逻辑表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>是否成功</returns>
        public static int Update(ES_BITableLogicModel model, string dbName)
        {
            int isSucceed = 0;

            if (model == null)
                throw new ArgumentNullException("model", "更新对象不能为null");

            StringBuilder sbSql = new StringBuilder();
            sbSql.Append("update ES_BITableLogic set ");
            // Zero ids mean not set and are left out of the SET list; e.g. TableId=3 with
            // DesTableId=9 gives ' TableId=@TableId ,  DesTableId=@DesTableId , ' before the
            // trailing comma is cut.
            if (model.TableId != 0) sbSql.Append(" TableId=@TableId , ");
            if (model.SrcTableId != 0) sbSql.Append(" SrcTableId=@SrcTableId , ");
            if (model.DesTableId != 0) sbSql.Append(" DesTableId=@DesTableId , ");
            // Cuts the ', ' left by the last assignment appended above.
            sbSql.Remove(sbSql.Length - 2, 2);
            sbSql.Append(" WHERE 1=1 ");

            sbSql.Append(" and LogicId=@LogicId");

            try
            {
                isSucceed = DBWrapper.UpdateModel(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicDAL.Update执行异常，LogicId=" + model.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return isSucceed;
        }

        /// <summary>
        /// 根据ETL数据表逻辑表对象删除ETL数据表逻辑表
        /// </summary>
        /// <param name="LogicId"></param>
        /// <param name="dbName"></param>
        /// <returns>是否成功</returns>
        public static int Delete(int LogicId, string dbName)
        {
            string sql = "delete from ES_BITableLogic where LogicId=@LogicId";
            try
            {
                // An anonymous object supplies the single @LogicId parameter; this statement
                // touches only ES_BITableLogic, and field rows sharing the LogicId are removed by
                // ES_BITableLogicFldDAL.Delete.
                return DBWrapper.DeleteModel(sql, dbName, new { LogicId = LogicId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicDAL.Delete执行异常：LogicId=" + LogicId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 根据ETL数据表逻辑表对象删除ETL数据表逻辑表
        /// </summary>
        /// <param name="dbName"></param>
        /// <returns>是否成功</returns>
        public static int DeleteALL(string dbName)
        {
            // There is no WHERE clause, so every row in the table is deleted and no parameters are
            // passed.
            string sql = "delete from ES_BITableLogic";
            try
            {
                return DBWrapper.DeleteModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicDAL.DeleteALL执行异常：", ex);
            }
            return 0;
        }

        /// <summary>
        /// 根据ETL数据表逻辑表对象删除ETL数据表逻辑表
        /// </summary>
        /// <param name="TableId"></param>
        /// <param name="dbName"></param>
        /// <returns>是否成功</returns>
        public static int DeleteByTableId(int TableId, string dbName)
        {
            // Removes every logic row for one TableId, however many LogicIds that spans.
            string sql = "delete from ES_BITableLogic where TableId=@TableId";
            try
            {
                return DBWrapper.DeleteModel(sql, dbName, new { TableId = TableId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicDAL.Delete执行异常：TableId=" + TableId, ex);
            }
            return 0;
        }

        /// <summary>
        ///  获取ETL数据表逻辑表实体对象
        /// </summary>
        /// <param name="LogicId">this.LogicId</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>ETL数据表逻辑表实体</returns>
        public static ES_BITableLogicModel Get(int LogicId, string dbName)
        {
            // A LogicId of 0 or less adds no filter in the overload below, so the query then runs
            // unfiltered.
            return Get(new ES_BITableLogicModel { LogicId = LogicId }, dbName);
        }

        /// <summary>
        ///  获取ETL数据表逻辑表实体对象
        /// </summary>
        /// <param name="model">ETL数据表逻辑表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>ETL数据表逻辑表实体</returns>
        public static ES_BITableLogicModel Get(ES_BITableLogicModel model, string dbName)
        {
            // Filters are ANDed onto the mapped query and apply only for positive ids; with
            // several set, a row must match all of them.
            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableLogic_Get"));
            if (model != null)
            {
                if (model.LogicId > 0) sbSql.Append(" and LogicId=@LogicId ");
                if (model.TableId > 0) sbSql.Append(" and TableId=@TableId ");
                if (model.SrcTableId > 0) sbSql.Append(" and SrcTableId=@SrcTableId ");
                if (model.DesTableId > 0) sbSql.Append(" and DesTableId=@DesTableId ");
            }

            try
            {
                return DBWrapper.GetModel<ES_BITableLogicModel>(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicDAL.Get执行异常，LogicId=" + model?.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        ///  获取ETL数据表逻辑表实体对象列表
        /// </summary>
        /// <param name="model">ETL数据表逻辑表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>ETL数据表逻辑表实体列表</returns>
        public static List<ES_BITableLogicModel> GetList(ES_BITableLogicModel model, string dbName)
        {
            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableLogic_Get"));
            if (model != null)
            {
                if (model.LogicId > 0) sbSql.Append(" and LogicId=@LogicId ");
                if (model.TableId > 0) sbSql.Append(" and TableId=@TableId ");
                if (model.SrcTableId > 0) sbSql.Append(" and SrcTableId=@SrcTableId ");
                if (model.DesTableId > 0) sbSql.Append(" and DesTableId=@DesTableId ");
            }

            try
            {
                // Local to this call; it keys each logic model by LogicId so that joined rows
                // repeating a logic collapse into one model.
                Dictionary<int, ES_BITableLogicModel> lookUp = new Dictionary<int, ES_BITableLogicModel>();
                var result = DBWrapper.Query<ES_BITableLogicModel, ES_BITableLogicFldModel, ES_BITableLogicModel>(
                     sbSql.ToString(),
                     dbName,
                     (l, lf) =>
                     {
                         // The logic id is copied from the field part of the joined row when that
                         // part is present, so it supplies the grouping key.
                         if (lf != null) l.LogicId = lf.LogicId;
                         ES_BITableLogicModel cachedLogicModel;
                         // The first row seen for a LogicId becomes the kept model; later rows for
                         // that id only add their field part to its FldList, and only when both
                         // SrcTableFldId and DesTableFldId are positive, so FldList must already
                         // be non-null.
                         if (!lookUp.TryGetValue(l.LogicId, out cachedLogicModel))
                             lookUp.Add(l.LogicId, cachedLogicModel = l);

                        //其他 子 关系列表数据
                        if (lf != null && lf.SrcTableFldId > 0 && lf.DesTableFldId > 0) cachedLogicModel.FldList.Add(lf);

                         // The mapper gets back the row's own object, not the cached one, so the
                         // mapped result holds duplicates and is not what the method returns.
                         return l;
                     },
                     model
                     ).AsList();
                // Returns the merged models; e.g. rows (L1,F1), (L1,F2), (L2,no field) give two
                // models, L1 with F1 and F2 in FldList and L2 with nothing added.
                return lookUp.Values.AsList();
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableLogicDAL.Get执行异常，LogicId=" + model?.LogicId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // null on failure, distinct from an empty list when nothing matches.
            return null;
        }
    }
}
