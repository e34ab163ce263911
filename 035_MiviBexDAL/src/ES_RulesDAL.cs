/*
 * Reads ES_RulesModel records by example. Get and GetList check twenty properties of a sample
 * model. For each one that is set, they append an " AND column=@column" clause, then pass the
 * clause string and the model to DBWrapper for one record or a list. Strings count as set when
 * they have non-whitespace text, numbers when they are above zero. RuleId, RtId and Op are strings
 * in this model. GetListByObjId passes an empty clause string with an anonymous ID object. Each
 * method logs a caught exception and returns null.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.DAL
{
    /// <summary>
    /// Stateless static methods; nothing needs to be called first.
    /// </summary>
    public class ES_RulesDAL
    {
        /// <summary>
        /// 查询一个记录
        /// </summary>
        public static ES_RulesModel Get(ES_RulesModel model, string dbName)
        {
            // A null or all-default model leaves this empty, so DBWrapper.GetModel gets no clause
            // from here.
            var strSql = new StringBuilder("");
            if (model != null)
            {
                // RuleId and RtId are strings in this model, so they are tested for non-whitespace
                // text instead of being compared with zero.
                if (!string.IsNullOrWhiteSpace(model.RuleId))
                {
                    strSql.Append(" AND RuleId=@RuleId");
                }
                if (!string.IsNullOrWhiteSpace(model.RtId))
                {
                    strSql.Append(" AND RtId=@RtId");
                }
                if (!string.IsNullOrWhiteSpace(model.RuleName))
                {
                    strSql.Append(" AND RuleName=@RuleName");
                }
                // Text columns such as RuleDesc, RuleSpec and FilterCond get an equality clause on
                // the whole value, not a LIKE, so a partial value in the sample does not widen the
                // search.
                if (!string.IsNullOrWhiteSpace(model.RuleDesc))
                {
                    strSql.Append(" AND RuleDesc=@RuleDesc");
                }
                if (model.RuleType > 0)
                {
                    strSql.Append(" AND RuleType=@RuleType");
                }
                if (!string.IsNullOrWhiteSpace(model.RuleSpec))
                {
                    strSql.Append(" AND RuleSpec=@RuleSpec");
                }
                if (model.AppOrder > 0)
                {
                    strSql.Append(" AND AppOrder=@AppOrder");
                }
                // Op is a string here, unlike the numeric Op of ES_RuleFillModel, so it uses the
                // whitespace test.
                if (!string.IsNullOrWhiteSpace(model.Op))
                {
                    strSql.Append(" AND Op=@Op");
                }
                if (!string.IsNullOrWhiteSpace(model.FilterCond))
                {
                    strSql.Append(" AND FilterCond=@FilterCond");
                }
                if (model.DbType > 0)
                {
                    strSql.Append(" AND DbType=@DbType");
                }
                if (!string.IsNullOrWhiteSpace(model.TIds))
                {
                    strSql.Append(" AND TIds=@TIds");
                }
                // CreUId, CreUName, UpdUId and UpdUName are independent filters. Setting both
                // members of a pair adds two clauses that must both hold.
                if (model.CreUId > 0)
                {
                    strSql.Append(" AND CreUId=@CreUId");
                }
                if (!string.IsNullOrWhiteSpace(model.CreUName))
                {
                    strSql.Append(" AND CreUName=@CreUName");
                }
                if (model.UpdUId > 0)
                {
                    strSql.Append(" AND UpdUId=@UpdUId");
                }
                if (!string.IsNullOrWhiteSpace(model.UpdUName))
                {
                    strSql.Append(" AND UpdUName=@UpdUName");
                }
                // Ver filters only from 1 up, so a Ver of 0 cannot be searched for.
                if (model.Ver > 0)
                {
                    strSql.Append(" AND Ver=@Ver");
                }
                // UseIsNull, NotAddRcIdRel, AppHide and AppMenu filter only when above zero. A
                // search for rows where one of them is 0 therefore gives the same clause string as
                // leaving it out.
                if (model.UseIsNull > 0)
                {
                    strSql.Append(" AND UseIsNull=@UseIsNull");
                }
                if (model.NotAddRcIdRel > 0)
                {
                    strSql.Append(" AND NotAddRcIdRel=@NotAddRcIdRel");
                }
                if (model.AppHide > 0)
                {
                    strSql.Append(" AND AppHide=@AppHide");
                }
                if (model.AppMenu > 0)
                {
                    strSql.Append(" AND AppMenu=@AppMenu");
                }
            }

            try
            {
                // Example: RtId="R1", RuleType=2 and AppHide=0 produce " AND RtId=@RtId AND
                // RuleType=@RuleType". AppHide stays on the model but has no clause.
                return DBWrapper.GetModel<ES_RulesModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // RuleId and the JSON form of the sample are logged so the failing search can be
                // rebuilt. model?. keeps a null model from throwing inside the catch.
                LogHelper.Error("[MiviBex.DAL.ES_RulesDAL.Get]ruleId=" + model?.RuleId + ",model=" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Reached only after a caught exception.
            return null;
        }


        /// <summary>
        /// 查询多个记录
        /// </summary>
        public static List<ES_RulesModel> GetList(ES_RulesModel model, string dbName)
        {
            // Repeats Get's twenty checks in the same order. Keep the two lists in step when a
            // column is added or removed.
            var strSql = new StringBuilder("");
            if (model != null)
            {
                if (!string.IsNullOrWhiteSpace(model.RuleId))
                {
                    strSql.Append(" AND RuleId=@RuleId");
                }
                if (!string.IsNullOrWhiteSpace(model.RtId))
                {
                    strSql.Append(" AND RtId=@RtId");
                }
                if (!string.IsNullOrWhiteSpace(model.RuleName))
                {
                    strSql.Append(" AND RuleName=@RuleName");
                }
                if (!string.IsNullOrWhiteSpace(model.RuleDesc))
                {
                    strSql.Append(" AND RuleDesc=@RuleDesc");
                }
                if (model.RuleType > 0)
                {
                    strSql.Append(" AND RuleType=@RuleType");
                }
                if (!string.IsNullOrWhiteSpace(model.RuleSpec))
                {
                    strSql.Append(" AND RuleSpec=@RuleSpec");
                }
                if (model.AppOrder > 0)
                {
                    strSql.Append(" AND AppOrder=@AppOrder");
                }
                if (!string.IsNullOrWhiteSpace(model.Op))
                {
                    strSql.Append(" AND Op=@Op");
                }
                if (!string.IsNullOrWhiteSpace(model.FilterCond))
                {
                    strSql.Append(" AND FilterCond=@FilterCond");
                }
                if (model.DbType > 0)
                {
                    strSql.Append(" AND DbType=@DbType");
                }
                if (!string.IsNullOrWhiteSpace(model.TIds))
                {
                    strSql.Append(" AND TIds=@TIds");
                }
                if (model.CreUId > 0)
                {
                    strSql.Append(" AND CreUId=@CreUId");
                }
                if (!string.IsNullOrWhiteSpace(model.CreUName))
                {
                    strSql.Append(" AND CreUName=@CreUName");
                }
                if (model.UpdUId > 0)
                {
                    strSql.Append(" AND UpdUId=@UpdUId");
                }
                if (!string.IsNullOrWhiteSpace(model.UpdUName))
                {
                    strSql.Append(" AND UpdUName=@UpdUName");
                }
                if (model.Ver > 0)
                {
                    strSql.Append(" AND Ver=@Ver");
                }
                if (model.UseIsNull > 0)
                {
                    strSql.Append(" AND UseIsNull=@UseIsNull");
                }
                if (model.NotAddRcIdRel > 0)
                {
                    strSql.Append(" AND NotAddRcIdRel=@NotAddRcIdRel");
                }
                if (model.AppHide > 0)
                {
                    strSql.Append(" AND AppHide=@AppHide");
                }
                if (model.AppMenu > 0)
                {
                    strSql.Append(" AND AppMenu=@AppMenu");
                }
            }

            try
            {
                // The same fragment and model go to DBWrapper.GetList, so the result is a list
                // rather than a single model.
                return DBWrapper.GetList<ES_RulesModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("[MiviBex.DAL.ES_RulesDAL.GetList]ruleId=" + model?.RuleId + ",model=" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Null here, not an empty list, means the wrapper threw.
            return null;
        }

        /// <summary>
        /// 获取相关xxx对象的多个记录
        /// </summary>
        public static List<ES_RulesModel> GetListByObjId(int objId, string dbName)
        {
            var strSql = new StringBuilder("");
            try
            {
                // objId is passed as ID in an anonymous object together with an empty clause
                // string.
                return DBWrapper.GetList<ES_RulesModel>(strSql.ToString(), dbName, new { ID = objId });
            }
            catch (Exception ex)
            {
                // Only objId is logged, since there is no sample model here.
                LogHelper.Error("[MiviBex.DAL.ES_RulesDAL.GetListByObjId]" + objId, ex);
            }
            return null;
        }

    }
}
