/*
 * Reads and writes rows of the ES_BILinkAgeManual table in the database named by dbName. Each
 * method builds SQL text with named parameters, binds them from the model or an anonymous object,
 * and hands the query to Common.DBWrapper. Exceptions from the database call are logged through
 * Common.LogHelper with the model serialized to JSON, then swallowed, so callers get 0 or null
 * instead. Default values (0 ids, a blank name) count as "not given": Update leaves those columns
 * alone and the lookups add no filter for them. GetList also collects each manual's
 * ES_BILinkAgeManualFld rows into its FldList.
 */
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MiviBex.DAL
{
    public class ES_BILinkAgeManualDAL
    {
        #region Add
        /// <summary>
        /// 增加一条QzBl数据
        /// </summary>
        public static int Add(ES_BILinkAgeManualModel model, string dbName)
        {
            int i = 0;
            StringBuilder strSql = new StringBuilder();
            strSql.Append("insert into ES_BILinkAgeManual(");
            strSql.Append(" ManualName, ActionType,DesCId,CId,DesChildCId )");
            strSql.Append(" values (");
            strSql.Append(" @ManualName, @ActionType, @DesCId, @CId, @DesChildCId)");
            // The appended select returns the identity value SQL Server generated for this insert
            // in the same scope. If AddModel throws, i stays 0.
            strSql.Append(";select CAST(scope_identity() as int)");
            try
            {
                i = Common.DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The error is logged and not rethrown, so a failed insert returns 0 rather than
                // raising.
                Common.LogHelper.Error($"操作失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return i;
        }

        #endregion

        #region Update
        /// <summary>
        /// 更新信息
        /// </summary>
        public static int Update(ES_BILinkAgeManualModel model, string dbName)
        {
            int i = 0;
            // Unlike the other methods, a null model is rejected by throwing before any SQL is
            // built.
            if (model == null)
            {
                throw new ArgumentNullException("model", "the model is null");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("update ES_BILinkAgeManual set ");
            // A blank name or a 0 id means "leave unchanged", so this method can never set a
            // column to 0 or to an empty name.
            if (!string.IsNullOrWhiteSpace(model.ManualName))
            {
                strSql.Append(" ManualName=@ManualName,");
            }
            if (model.ActionType != 0)
            {
                strSql.Append(" ActionType=@ActionType,");
            }
            strSql.Append(" <unreadable>,");
            if (model.DesCId != 0)
            {
                strSql.Append(" DesCId=@DesCId,");
            }
            if (model.DesChildCId != 0)
            {
                strSql.Append(" DesChildCId=@DesChildCId,");
            }
            if (model.CId != 0)
            {
                strSql.Append(" CId=@CId,");
            }
            // Every clause above ends in a comma, so this drops the comma after the last one and
            // lets the WHERE follow directly.
            strSql.Remove(strSql.Length - 1, 1);
            strSql.Append(" where ManualId=@ManualId");
            try
            {
                i = Common.DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error($"操作失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return i;
        }
        #endregion

        #region Delete
        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int ManualId, string dbName)
        {
            string strSql = "delete from ES_BILinkAgeManual where ManualId = @ManualId";
            try
            {
                // Returns what DeleteModel returns; on an exception the result is 0 after logging.
                return Common.DBWrapper.DeleteModel(strSql, dbName, new { ManualId });
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error("操作失败，对应ManualId：" + ManualId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 依据指定表删除数据
        /// </summary>
        public static int DeleteByCId(int CId, string dbName)
        {
            // Removes every manual row that has this CId, not just one row.
            string strSql = "delete from ES_BILinkAgeManual where CId = @CId";
            try
            {
                return Common.DBWrapper.DeleteModel(strSql, dbName, new { CId });
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error("依据指定表操作失败，对应CId" + CId, ex);
            }
            return 0;
        }
        #endregion

        #region Get
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BILinkAgeManualModel Get(int ManualId, string dbName)
        {
            // Only the ManualId filter can apply; a ManualId of 0 or less adds no filter, and the
            // query then matches the whole table.
            return Get(new ES_BILinkAgeManualModel { ManualId = ManualId }, dbName);
        }


        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BILinkAgeManualModel Get(ES_BILinkAgeManualModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append("select  top 1 * from ES_BILinkAgeManual ");
            // "1=1" lets each optional filter below start with AND, whatever the combination. With
            // a null model no filter is added.
            strSql.Append(" where 1=1");
            if (model != null)
            {
                // Only positive ids and non-blank names become filters, so several set fields
                // combine with AND. Example: ManualId 0 and CId 3 gives "where 1=1 AND CId =
                // @CId".
                if (model.ManualId > 0)
                    strSql.Append(" AND ManualId = @ManualId ");

                if (!string.IsNullOrWhiteSpace(model.ManualName))
                    strSql.Append(" AND  ManualName = @ManualName ");

                if (model.ActionType > 0)
                    strSql.Append(" AND  ActionType = @ActionType ");

                if (model.DesCId > 0)
                    strSql.Append(" AND DesCId = @DesCId ");

                if (model.DesChildCId > 0)
                    strSql.Append(" AND DesChildCId = @DesChildCId ");

                if (model.CId > 0)
                    strSql.Append(" AND  CId = @CId ");
            }
            try
            {
                // With top 1 and no ORDER BY, the database decides which matching row comes back
                // when several match; null comes back on failure.
                return Common.DBWrapper.GetModel<ES_BILinkAgeManualModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error($"操作失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return null;
        }

        /// <summary>
        /// 获取数据列表
        /// </summary>
        public static List<ES_BILinkAgeManualModel> GetList(ES_BILinkAgeManualModel model, string dbName)
        {
            // Columns are renamed in the select list, e.g. sourceId is read as targetId and FName
            // as sourceclName, so they map onto those model properties.
            StringBuilder strSql = new StringBuilder("select MLinkAge.*,targetId as FId,  sourceId as targetId ,sourceclName as targetclName ,FName as sourceclName,subFName as subsourceclName, ");
            strSql.Append("  (SELECT* FROM ES_BILinkAgeManual) AS mlinkage ");
            if (model != null)
            {
                if (model.ManualId > 0)
                    strSql.Append(" AND ManualId = @ManualId ");

                if (!string.IsNullOrWhiteSpace(model.ManualName))
                    strSql.Append(" AND  ManualName = @ManualName ");

                if (model.ActionType > 0)
                    strSql.Append(" AND  ActionType = @ActionType ");

                if (model.DesCId > 0)
                    strSql.Append(" AND DesCId = @DesCId ");

                if (model.DesChildCId > 0)
                    strSql.Append(" AND DesChildCId = @DesChildCId ");

                if (model.CId > 0)
                    strSql.Append(" AND  CId = @CId ");
            }
            try
            {
                // lookUp keeps one parent model per ManualId so rows repeated by the join are
                // merged rather than returned once per field row.
                var lookUp = new Dictionary<int, ES_BILinkAgeManualModel>();
                Common.DBWrapper.AsList(Common.DBWrapper.Query<ES_BILinkAgeManualModel, ES_BILinkAgeManualFldModel, ES_BILinkAgeManualModel>(strSql.ToString(), dbName, (lm, lmf) =>
                {
                    // When a field row is present, its ManualId is copied onto the parent, so the
                    // grouping key comes from the field part of the row.
                    if (lmf != null)
                        lm.ManualId = lmf.ManualId;
                    ES_BILinkAgeManualModel pp;
                    // The first parent seen for an id is kept. Later rows only contribute their
                    // field model. Example: rows (7,A), (7,B), (9,C) give two models, 7 with
                    // FldList [A,B] and 9 with [C].
                    if (!lookUp.TryGetValue(lm.ManualId, out pp))
                        lookUp.Add(lm.ManualId, pp = lm);

                    if (lmf != null)
                    {
                        // This relies on FldList being non-null on each mapped model.
                        pp.FldList.Add(lmf);
                    }
                    return lm;
                }, model, splitOn: "ManualId"));
                // The list built by the call above is not kept. The result is the grouped parents
                // in lookUp.
                return Common.DBWrapper.AsList(lookUp.Values);
            }
            catch (Exception ex)
            {
                Common.LogHelper.Error($"获取列表失败，对应ManualId：{model.ManualId}，参数为：{Newtonsoft.Json.JsonConvert.SerializeObject(model)}", ex);
            }
            return null;
        }




        #endregion
    }
}
