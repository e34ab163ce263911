/*
 * Reads ES_RtfStdModel records by example. Get and GetList turn each set property of a sample
 * model into an " AND column=@column" clause, then pass the joined clauses and the model to
 * DBWrapper, getting back one record or a list. Both methods use the same test for a set property:
 * a number above zero, or a string that is not null, empty or whitespace. GetListByObjId builds no
 * clauses and passes only an anonymous object carrying ID. Every method catches any exception,
 * logs it through LogHelper and returns null instead.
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
    /// Holds only static methods and no state, so calls need no instance and no particular order.
    /// </summary>
    public class ES_RtfStdDAL
    {
        /// <summary>
        /// 查询一个记录
        /// </summary>
        public static ES_RtfStdModel Get(ES_RtfStdModel model, string dbName)
        {
            // Starts empty. If model is null or no property qualifies, the empty string goes to
            // DBWrapper.GetModel and no condition is built here.
            var strSql = new StringBuilder("");
            if (model != null)
            {
                // A numeric property acts as a filter only when it is greater than zero. Zero and
                // negative values are read as "not set", so they cannot be searched for.
                if (model.StdId > 0)
                {
                    strSql.Append(" AND StdId=@StdId");
                }
                if (model.RtfId > 0)
                {
                    strSql.Append(" AND RtfId=@RtfId");
                }
                if (model.No > 0)
                {
                    strSql.Append(" AND No=@No");
                }
                // String properties filter only when they hold at least one non-whitespace
                // character, so "" and "   " count as not set.
                if (!string.IsNullOrWhiteSpace(model.OpCond))
                {
                    strSql.Append(" AND OpCond=@OpCond");
                }
                if (!string.IsNullOrWhiteSpace(model.Filter))
                {
                    strSql.Append(" AND Filter=@Filter");
                }
                if (!string.IsNullOrWhiteSpace(model.FilterSpec))
                {
                    strSql.Append(" AND FilterSpec=@FilterSpec");
                }
                if (!string.IsNullOrWhiteSpace(model.FilterSpecListGrp))
                {
                    strSql.Append(" AND FilterSpecListGrp=@FilterSpecListGrp");
                }
                // Flag-like columns such as TreeSeparateFill follow the same above-zero rule, so a
                // search for rows where the flag is 0 builds the same string as leaving it out.
                if (model.TreeSeparateFill > 0)
                {
                    strSql.Append(" AND TreeSeparateFill=@TreeSeparateFill");
                }
                if (model.ListMultiSel > 0)
                {
                    strSql.Append(" AND ListMultiSel=@ListMultiSel");
                }
                if (!string.IsNullOrWhiteSpace(model.ListFill))
                {
                    strSql.Append(" AND ListFill=@ListFill");
                }
                if (model.AutoIdGen > 0)
                {
                    strSql.Append(" AND AutoIdGen=@AutoIdGen");
                }
                if (model.NoBindNoId > 0)
                {
                    strSql.Append(" AND NoBindNoId=@NoBindNoId");
                }
                if (model.NewIdBindChg > 0)
                {
                    strSql.Append(" AND NewIdBindChg=@NewIdBindChg");
                }
                if (model.StdValRefresh > 0)
                {
                    strSql.Append(" AND StdValRefresh=@StdValRefresh");
                }
                if (model.FilterNoMatch > 0)
                {
                    strSql.Append(" AND FilterNoMatch=@FilterNoMatch");
                }
                if (model.TreeRtnType > 0)
                {
                    strSql.Append(" AND TreeRtnType=@TreeRtnType");
                }
                if (model.UseTypeOf2dBarcode > 0)
                {
                    strSql.Append(" AND UseTypeOf2dBarcode=@UseTypeOf2dBarcode");
                }
                if (model.BarcodeMia > 0)
                {
                    strSql.Append(" AND BarcodeMia=@BarcodeMia");
                }
                if (model.DistinctFromSelf > 0)
                {
                    strSql.Append(" AND DistinctFromSelf=@DistinctFromSelf");
                }
                if (model.CheckDescendant > 0)
                {
                    strSql.Append(" AND CheckDescendant=@CheckDescendant");
                }
                if (model.StdMia > 0)
                {
                    strSql.Append(" AND StdMia=@StdMia");
                }
            }

            try
            {
                // Example: with StdId=5, RtfId=0 and Filter="a", the string is " AND StdId=@StdId
                // AND Filter=@Filter". The model is passed alongside, and its property names match
                // the @ names. RtfId stays on the model but gets no clause.
                return DBWrapper.GetModel<ES_RtfStdModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // model may be null here, and model?.StdId turns that into an empty piece of text.
                // Json.NET writes a null object as "null", so the log call itself does not throw
                // on a null model.
                LogHelper.Error("[MiviBex.DAL.ES_RtfStdDAL.Get]StdId=" + model?.StdId + ",model=" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Reached only when the wrapper call threw. The exception is not rethrown, so the
            // caller sees just null.
            return null;
        }


        /// <summary>
        /// 查询多个记录
        /// </summary>
        public static List<ES_RtfStdModel> GetList(ES_RtfStdModel model, string dbName)
        {
            // Builds the same clause set as Get, in the same order and with the same above-zero
            // and non-whitespace rules. A column added to or removed from one method must be
            // changed in the other to keep both searches alike.
            var strSql = new StringBuilder("");
            if (model != null)
            {
                if (model.StdId > 0)
                {
                    strSql.Append(" AND StdId=@StdId");
                }
                if (model.RtfId > 0)
                {
                    strSql.Append(" AND RtfId=@RtfId");
                }
                if (model.No > 0)
                {
                    strSql.Append(" AND No=@No");
                }
                if (!string.IsNullOrWhiteSpace(model.OpCond))
                {
                    strSql.Append(" AND OpCond=@OpCond");
                }
                if (!string.IsNullOrWhiteSpace(model.Filter))
                {
                    strSql.Append(" AND Filter=@Filter");
                }
                if (!string.IsNullOrWhiteSpace(model.FilterSpec))
                {
                    strSql.Append(" AND FilterSpec=@FilterSpec");
                }
                if (!string.IsNullOrWhiteSpace(model.FilterSpecListGrp))
                {
                    strSql.Append(" AND FilterSpecListGrp=@FilterSpecListGrp");
                }
                if (model.TreeSeparateFill > 0)
                {
                    strSql.Append(" AND TreeSeparateFill=@TreeSeparateFill");
                }
                if (model.ListMultiSel > 0)
                {
                    strSql.Append(" AND ListMultiSel=@ListMultiSel");
                }
                if (!string.IsNullOrWhiteSpace(model.ListFill))
                {
                    strSql.Append(" AND ListFill=@ListFill");
                }
                if (model.AutoIdGen > 0)
                {
                    strSql.Append(" AND AutoIdGen=@AutoIdGen");
                }
                if (model.NoBindNoId > 0)
                {
                    strSql.Append(" AND NoBindNoId=@NoBindNoId");
                }
                if (model.NewIdBindChg > 0)
                {
                    strSql.Append(" AND NewIdBindChg=@NewIdBindChg");
                }
                if (model.StdValRefresh > 0)
                {
                    strSql.Append(" AND StdValRefresh=@StdValRefresh");
                }
                if (model.FilterNoMatch > 0)
                {
                    strSql.Append(" AND FilterNoMatch=@FilterNoMatch");
                }
                if (model.TreeRtnType > 0)
                {
                    strSql.Append(" AND TreeRtnType=@TreeRtnType");
                }
                if (model.UseTypeOf2dBarcode > 0)
                {
                    strSql.Append(" AND UseTypeOf2dBarcode=@UseTypeOf2dBarcode");
                }
                if (model.BarcodeMia > 0)
                {
                    strSql.Append(" AND BarcodeMia=@BarcodeMia");
                }
                if (model.DistinctFromSelf > 0)
                {
                    strSql.Append(" AND DistinctFromSelf=@DistinctFromSelf");
                }
                if (model.CheckDescendant > 0)
                {
                    strSql.Append(" AND CheckDescendant=@CheckDescendant");
                }
                if (model.StdMia > 0)
                {
                    strSql.Append(" AND StdMia=@StdMia");
                }
            }

            try
            {
                // Uses the same fragment and parameter object as Get, but calls DBWrapper.GetList,
                // so the result is a list of models rather than one.
                return DBWrapper.GetList<ES_RtfStdModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("[MiviBex.DAL.ES_RtfStdDAL.GetList]StdId=" + model?.StdId + ",model=" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Null, not an empty list, signals a caught exception, so callers that iterate the
            // result must check for null first.
            return null;
        }

        /// <summary>
        /// 获取相关xxx对象的多个记录
        /// </summary>
        public static List<ES_RtfStdModel> GetListByObjId(int objId, string dbName)
        {
            // The fragment stays empty. objId reaches DBWrapper.GetList only as the ID property of
            // an anonymous parameter object, and no @ID placeholder appears in any string built
            // here.
            var strSql = new StringBuilder("");
            try
            {
                return DBWrapper.GetList<ES_RtfStdModel>(strSql.ToString(), dbName, new { ID = objId });
            }
            catch (Exception ex)
            {
                // The log entry carries only objId, since there is no model to serialize.
                LogHelper.Error("[MiviBex.DAL.ES_RtfStdDAL.GetListByObjId]" + objId, ex);
            }
            return null;
        }
    }
}
