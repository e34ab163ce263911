/*
 * Provides a static business layer over the report table field records, plus rules that classify a
 * field's data type and summary mode. Every data call forwards to ES_BITableFieldDAL with the
 * database name from ES_ApplicationBLL.GetDBName(0), so all operations share that one database.
 * IsNumberFld, IsTxtFld and IsDateTimeFld read the bound DataField's BaseType, and IsNumberFld
 * also inspects the calculation formula. GetBaseType combines these checks into a single code.
 * GetSumModeByCalFormula picks the summary mode from the formula text, falling back to the stored
 * SumMode.
 */
using System.Collections.Generic;
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 报表数据表字段业务层
    /// </summary>
    public class ES_BITableFieldBLL
    {
        #region ES_BITableFields

        /// <summary>
        /// 增加记录
        /// </summary>
        /// <param name="model">报表数据表字段</param>
        /// <returns>插入是否成功</returns>
        public static int Add(ES_BITableFieldModel model)
        {
            // Null Rename and CalFormula are stored as empty strings, so a saved record never
            // carries a null formula into the Contains checks in IsNumberFld and
            // GetSumModeByCalFormula.
            model.Rename = model.Rename ?? string.Empty;
            model.CalFormula = model.CalFormula ?? string.Empty;
            return ES_BITableFieldDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">报表数据表字段</param>
        /// <returns>跟新是否成功</returns>
        public static int Update(ES_BITableFieldModel model)
        {
            return ES_BITableFieldDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除记录
        /// </summary>
        /// <param name="id">报表数据表字段编号</param>
        /// <returns>删除是否成功</returns>
        public static int Delete(int id)
        {
            return ES_BITableFieldDAL.Delete(id, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除记录
        /// </summary>
        /// <param name="tableId">报表数据表编号</param>
        /// <returns>删除是否成功</returns>
        public static int DeleteByTableId(int tableId)
        {
            return ES_BITableFieldDAL.DeleteByTableId(tableId, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除记录
        /// </summary>
        /// <param name="tableId">报表数据表编号</param>
        /// <param name="srcReNodeId">源数据报表数据表</param>
        /// <returns>删除是否成功</returns>
        public static int DeleteByTableId(int tableId, int srcReNodeId)
        {
            // This overload narrows the delete to the fields of the table that came from the given
            // source node.
            return ES_BITableFieldDAL.DeleteByTableId(tableId, srcReNodeId, ES_ApplicationBLL.GetDBName(0));
        }


        /// <summary>
        /// 删除所有记录
        /// </summary>
        /// <returns>删除是否成功</returns>
        public static int DeleteAll()
        {
            return ES_BITableFieldDAL.DeleteAll(ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 获取指定编号的记录
        /// </summary>
        /// <param name="model">查询模型</param>
        /// <returns>指定编号的报表数据表字段</returns>
        public static ES_BITableFieldModel Get(ES_BITableFieldModel model)
        {
            return ES_BITableFieldDAL.Get(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 获取全部记录
        /// </summary>
        /// <param name="model">查询模型</param>
        /// <returns>全部报表数据表字段列表</returns>
        public static List<ES_BITableFieldModel> GetList(ES_BITableFieldModel model)
        {
            return ES_BITableFieldDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// Forwards to the DAL's sync start step with the same database name as the other calls; it
        /// takes no arguments and returns the DAL's integer result.
        /// </summary>
        public static int SyncInit()
        {
            return ES_BITableFieldDAL.SyncInit(ES_ApplicationBLL.GetDBName(0));
        }

        public static int SyncEnd()
        {
            return ES_BITableFieldDAL.SyncEnd(ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 是否数值字段
        /// </summary>
        /// <param name="model">字段模型</param>
        /// <returns>是否数值字段</returns>
        public static bool IsNumberFld(ES_BITableFieldModel model)
        {
            // A field bound to a data field (FldId above zero, DataField present) is judged only
            // by BaseType. For example, BaseType 3 returns false here without looking at the
            // formula. A field with FldId above zero but no DataField falls through to the formula
            // check.
            if (model.FldId > 0 && model.DataField != null)
            {
                return model.DataField.BaseType == 1;
            }

            // Unbound or calculated fields count as numeric when CalFormula contains any of these
            // localized keywords or literal markers. CalFormula must not be null here, or Contains
            // throws.
            if (model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKO")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKF")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKG")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKH")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKI")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKJ")) ||
                model.CalFormula.Contains("LB_0CEFKK") ||
                model.CalFormula.Contains("LB_0CEFKL") ||
                model.CalFormula.Contains("LB_0CEFKM") ||
                model.CalFormula.Contains("LB_0CEFKN") ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKO")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKP")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKQ")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKR")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKS")) ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFKT"))
                )
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// 是否文本字段
        /// </summary>
        /// <param name="model">字段模型</param>
        /// <returns>是否文本字段</returns>
        public static bool IsTxtFld(ES_BITableFieldModel model)
        {
            // Only a bound field whose data field has BaseType 2 is text. A calculated field with
            // FldId 0 always returns false.
            return model.FldId > 0
                && model.DataField != null
                && model.DataField.BaseType == 2;
        }

        /// <summary>
        /// 是否时间字段
        /// </summary>
        /// <param name="model">字段模型</param>
        /// <returns>是否时间字段</returns>
        public static bool IsDateTimeFld(ES_BITableFieldModel model)
        {
            // Only a bound field whose data field has BaseType 3 is a date-time field.
            return model.FldId > 0
                && model.DataField != null
                && model.DataField.BaseType == 3;
        }

        /// <summary>
        /// 获取字段数据类型
        /// </summary>
        /// <param name="model">字段模型</param>
        /// <returns>字段数据类型</returns>
        public static int GetBaseType(ES_BITableFieldModel model)
        {
            // The number check comes first because it is the only check that can match calculated
            // fields.
            if (IsNumberFld(model))
            {
                return 1;
            }

            if (IsDateTimeFld(model))
            {
                return 3;
            }

            // Anything not numeric or date-time is reported as text (2). For example, a calculated
            // field with FldId 0 and a formula matching none of the numeric keywords gets 2, even
            // though IsTxtFld would return false for it.
            return 2;
        }

        public static int GetSumModeByCalFormula(ES_BITableFieldModel model)
        {
            // Each test joins a localized prefix with a literal marker. If the formula contains
            // any of the five joined strings, the field is summarized by string concatenation,
            // whatever SumMode holds.
            if (model.CalFormula.Contains(LangHelper.GetString("LB_0CEFLb") + "LB_0CEFLc") ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFLd") + "LB_0CEFLe") ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFLf") + "LB_0CEFLg") ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFLh") + "LB_0CEFLi") ||
                model.CalFormula.Contains(LangHelper.GetString("LB_0CEFLj") + "LB_0CEFLk"))
            {
                return (int)EnumESFldSum.StringConnect;
            }

            // Without such a formula, the stored SumMode is kept unless it is StringConnect.
            if (model.SumMode != (int)EnumESFldSum.StringConnect)
            {
                return model.SumMode;
            }

            // A stored StringConnect with no matching formula is replaced by ValueExchange. For
            // example, a field saved with StringConnect whose formula has none of the markers
            // returns ValueExchange.
            return (int)EnumESFldSum.ValueExchange;
        }

        #endregion
    }
}
