/*
 * Reads and writes rows of T_BI_ANALYSE_FILTER, keyed by CId, through static DBWrapper calls that
 * take hand-built SQL. The model object doubles as the parameter source for every @ placeholder.
 * Add and Update report through a RetInfo status, where 100 is success and 101 is failure.
 * DeleteByCId returns DBWrapper's integer, or 0 after an error. Get and GetList add a WHERE clause
 * for each model field that is set. Failures are logged and return 0 or null, except a null model
 * passed to Update.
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
    /// 数据访问类:ES_BIAnalyseFilter
    /// </summary>
    public class ES_BIAnalyseFilterDAL
    {
        /// <summary>
        /// 保存
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static RetInfo Add(ES_BIAnalyseFilterModel model, string dbName)
        {
            // Starts as success (100, empty message); only an exception below switches it to 101
            // and copies the exception message.
            RetInfo retVal = new RetInfo(100, "");
            StringBuilder strSql = new StringBuilder("INSERT INTO T_BI_ANALYSE_FILTER");
            strSql.Append("(CId,FilterCond,RuleSpec)");
            strSql.Append(" VALUES ");
            strSql.Append("(@CId,@FilterCond,@RuleSpec)");

            try
            {
                // The value AddModel returns is not inspected, so a call that does not throw is
                // reported as success.
                DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFilterDAL Update model:" + model.CId + ", model JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
                retVal.status = 101;//调用出现异常
                retVal.msg = ex.Message;
            }
            return retVal;
        }
        /// <summary>
        /// 更新
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static RetInfo Update(ES_BIAnalyseFilterModel model, string dbName)
        {
            RetInfo retVal = new RetInfo(100, "");
            // This check runs outside the try block, so a null model reaches the caller as an
            // exception rather than as status 101.
            if (model == null)
            {
                throw new ArgumentNullException("model", "为null.");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("UPDATE T_BI_ANALYSE_FILTER SET ");
            strSql.Append("FilterCond=@FilterCond,");
            strSql.Append("RuleSpec=@RuleSpec,");
            // Drops the trailing comma after RuleSpec=@RuleSpec before the WHERE clause is
            // appended.
            strSql.Remove(strSql.Length - 1, 1);
            // Both FilterCond and RuleSpec are always overwritten, so a null or blank value in the
            // model replaces the stored one.
            strSql.Append(" WHERE CId=@CId ");

            try
            {
                // A positive result from UpdateModel gives 100, and zero or less gives 101 with an
                // empty message. For example, a CId with no row yields 101 with no message.
                retVal.status = DBWrapper.UpdateModel(strSql.ToString(), dbName, model) > 0 ? 100 : 101;//调用出现异常;
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFilterDAL Update model:" + model.CId + ", model JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
                retVal.status = 101;//调用出现异常
                retVal.msg = ex.Message;
            }
            return retVal;
        }
        /// <summary>
        /// 删除一条数据
        /// </summary>
        /// <param name="CId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public static int DeleteByCId(int CId, string dbName)
        {
            // Removes the row outright; it does not set any status flag.
            string strSql = "DELETE FROM T_BI_ANALYSE_FILTER WHERE CId=@CId";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new {
                    CId = CId
                });
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFilterDAL DeleteModel CId:" + CId, ex);
            }
            // Reached only after a logged exception, so 0 also stands for a failed call.
            return 0;
        }
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BIAnalyseFilterModel Get(int CId, string dbName)
        {
            // A CId of 0 or less adds no filter in the overload below, so the lookup runs without
            // any condition.
            return Get(new ES_BIAnalyseFilterModel() { CId = CId }, dbName);
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BIAnalyseFilterModel Get(ES_BIAnalyseFilterModel model, string dbName)
        {
            // WHERE 1=1 lets every optional filter start with AND. For example, CId=5 with a
            // whitespace FilterCond gives "WHERE 1=1  AND CId=@CId".
            StringBuilder strSql = new StringBuilder("SELECT * FROM T_BI_ANALYSE_FILTER WHERE 1=1 ");

            if (model != null)
            {
                if (model.CId > 0)
                {
                    strSql.Append(" AND CId=@CId");
                }
                // Null, empty or whitespace-only strings are not used as filters, so the query
                // cannot match rows whose column is blank.
                if (!string.IsNullOrWhiteSpace(model.FilterCond))
                {
                    strSql.Append(" AND FilterCond=@FilterCond");
                }
                if (!string.IsNullOrWhiteSpace(model.RuleSpec))
                {
                    strSql.Append(" AND RuleSpec=@RuleSpec");
                }

            }

            try
            {
                // The same model, which may be null, supplies the values for whichever
                // placeholders were appended.
                return DBWrapper.GetModel<ES_BIAnalyseFilterModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFilterDAL Update model:" + model?.CId + ", model JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }
        /// <summary>
        /// 获得数据列表
        /// </summary>
        public static List<ES_BIAnalyseFilterModel> GetList(ES_BIAnalyseFilterModel model, string dbName)
        {
            // Applies the same filter rules as Get: CId only when positive, and the two text
            // columns only when not blank.
            StringBuilder strSql = new StringBuilder("SELECT * FROM T_BI_ANALYSE_FILTER WHERE 1=1 ");
            if (model != null)
            {
                if (model.CId > 0)
                {
                    strSql.Append(" AND CId=@CId");
                }
                if (!string.IsNullOrWhiteSpace(model.FilterCond))
                {
                    strSql.Append(" AND FilterCond=@FilterCond");
                }
                if (!string.IsNullOrWhiteSpace(model.RuleSpec))
                {
                    strSql.Append(" AND RuleSpec=@RuleSpec");
                }
            }

            try
            {
                return DBWrapper.GetList<ES_BIAnalyseFilterModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BIAnalyseFilterDAL Update model:" + model?.CId + ", model JSON:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // On failure the caller gets null, not an empty list, so callers should check for
            // null.
            return null;
        }
    }
}
