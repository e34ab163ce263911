/*
 * Reads ES_RuleFillModel records by example through DBWrapper. Get and GetList add an " AND
 * column=@column" clause for each of RuleId, RtfIdDest, Expr, Op, Ord, Num and Locked that is set.
 * A string counts as set when it has non-whitespace text, a number when it is above zero. The
 * clauses are sent with the model as the parameter source. GetListByRuleId sends no clauses, only
 * an anonymous object holding RuleId. Any exception is logged and turned into a null result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.DAL
{
    public class ES_RuleFillDAL
    {
        /// <summary>
        /// 查询一个记录
        /// </summary>
        public static ES_RuleFillModel Get(ES_RuleFillModel model, string dbName)
        {
            var strSql = new StringBuilder("");
            if (model != null)
            {
                // RuleId is a string here, so it filters whenever it has non-whitespace text,
                // unlike the numeric ids, which must be above zero.
                if (!string.IsNullOrWhiteSpace(model.RuleId))
                {
                    strSql.Append(" AND RuleId=@RuleId");
                }
                if (model.RtfIdDest > 0)
                {
                    strSql.Append(" AND RtfIdDest=@RtfIdDest");
                }
                if (!string.IsNullOrWhiteSpace(model.Expr))
                {
                    strSql.Append(" AND Expr=@Expr");
                }
                // Op, Ord, Num and Locked at 0 mean "any". For example, a search for rows whose
                // Locked is 0 builds the same clauses as one with no Locked filter.
                if (model.Op > 0)
                {
                    strSql.Append(" AND Op=@Op");
                }
                if (model.Ord > 0)
                {
                    strSql.Append(" AND Ord=@Ord");
                }
                if (model.Num > 0)
                {
                    strSql.Append(" AND Num=@Num");
                }
                if (model.Locked > 0)
                {
                    strSql.Append(" AND Locked=@Locked");
                }
            }

            try
            {
                // Example: RuleId="R7" and Ord=3, with everything else unset, gives " AND
                // RuleId=@RuleId AND Ord=@Ord".
                return DBWrapper.GetModel<ES_RuleFillModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // RuleId is logged ahead of the JSON so the failing search is easy to spot. With a
                // null model, the id part is empty and the JSON reads "null".
                LogHelper.Error("[MiviBex.DAL.ES_RuleFillDAL.Get]ruleId=" + model?.RuleId + ",model=" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }


        /// <summary>
        /// 查询多个记录
        /// </summary>
        public static List<ES_RuleFillModel> GetList(ES_RuleFillModel model, string dbName)
        {
            // Same clause rules and order as Get; only the DBWrapper call differs.
            var strSql = new StringBuilder("");
            if (model != null)
            {
                if (!string.IsNullOrWhiteSpace(model.RuleId))
                {
                    strSql.Append(" AND RuleId=@RuleId");
                }
                if (model.RtfIdDest > 0)
                {
                    strSql.Append(" AND RtfIdDest=@RtfIdDest");
                }
                if (!string.IsNullOrWhiteSpace(model.Expr))
                {
                    strSql.Append(" AND Expr=@Expr");
                }
                if (model.Op > 0)
                {
                    strSql.Append(" AND Op=@Op");
                }
                if (model.Ord > 0)
                {
                    strSql.Append(" AND Ord=@Ord");
                }
                if (model.Num > 0)
                {
                    strSql.Append(" AND Num=@Num");
                }
                if (model.Locked > 0)
                {
                    strSql.Append(" AND Locked=@Locked");
                }
            }

            try
            {
                return DBWrapper.GetList<ES_RuleFillModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("[MiviBex.DAL.ES_RuleFillDAL.GetList]ruleId=" + model?.RuleId + ",model=" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Null here means the wrapper threw, not that no rows matched.
            return null;
        }

        /// <summary>
        /// 获取相关xxx对象的多个记录
        /// </summary>
        public static List<ES_RuleFillModel> GetListByRuleId(string ruleId, string dbName)
        {
            var strSql = new StringBuilder("");
            try
            {
                // The anonymous object's RuleId name matches the @RuleId used by Get and GetList,
                // but the fragment passed with it is empty.
                return DBWrapper.GetList<ES_RuleFillModel>(strSql.ToString(), dbName, new { RuleId = ruleId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("[MiviBex.DAL.ES_RuleFillDAL.GetListByRuleId]" + ruleId, ex);
            }
            return null;
        }
    }
}
