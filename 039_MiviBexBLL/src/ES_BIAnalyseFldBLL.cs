/*
 * Business logic for analysis fields, which sits on top of the ES_BIAnalyseFldDAL data layer. Each
 * data method passes the model or id to the matching ES_BIAnalyseFldDAL call, with the database
 * name from ES_ApplicationBLL.GetDBName(). Reads then attach the table field and drill objects.
 * GetFldName chooses a field's name from Rename or from its table field, and GetFinalFldName adds
 * a date-group or aggregation suffix to it. Both name helpers read BITableField, so fields should
 * come from GetList with a table-field list, or be filled in the same way. NumberTitleFMT builds a
 * Razor title expression, and NumberFMT formats a cell value by unit, percent, decimal places and
 * thousands separators.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;

namespace MiviBex.BLL
{
    public class ES_BIAnalyseFldBLL
    {
        /// <summary>Axis codes: the row axis and the calculated (table-only) axis.</summary>
        public const int AXIS_R = (int)AnalyseAxisType.Row;
        public const int AXIS_CAL = 4;
        #region ES_BIAnalyseFldBLL成员方法

        /// <summary>
        /// 增加一条数据
        /// </summary>
        public static int Add(ES_BIAnalyseFldModel model)
        {
            //格式化
            model.Rename = model.Rename ?? string.Empty;
            // The unit, prefix and suffix are stored as empty strings instead of null, and so is
            // Rename.
            model.FormatUnit = model.FormatUnit ?? string.Empty;
            model.FormatPrefix = model.FormatPrefix ?? string.Empty;
            model.FormatSuffix = model.FormatSuffix ?? string.Empty;

            //旧数据兼容
            if (model.SumMode == (int)ComponentSumMode.NoSum && model.Axis == (int)AnalyseAxisType.Value)
            {
                // A value-axis field that arrives with NoSum is saved as CountD. Only Add does
                // this; Update saves the model as given.
                model.SumMode = (int)ComponentSumMode.CountD;
            }

            return ES_BIAnalyseFldDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        public static int Update(ES_BIAnalyseFldModel model)
        {
            // Update does none of the null-to-empty changes or SumMode adjustment that Add makes.
            return ES_BIAnalyseFldDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        public static int UpdateStatus(ES_BIAnalyseFldModel model)
        {
            return ES_BIAnalyseFldDAL.UpdateStatus(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int id)
        {

            return ES_BIAnalyseFldDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int DeleteByCId(int CId)
        {

            return ES_BIAnalyseFldDAL.DeleteByCId(CId, ES_ApplicationBLL.GetDBName());
        }

        public static int DeleteStatus(int cid)
        {
            return ES_BIAnalyseFldDAL.DeleteStatus(cid, ES_ApplicationBLL.GetDBName());
        }

        public static ES_BIAnalyseFldModel Get(ES_BIAnalyseFldModel model)
        {
            var m = ES_BIAnalyseFldDAL.Get(model, ES_ApplicationBLL.GetDBName());
            // The drill is loaded only when DrillId is positive, which costs one extra lookup.
            if (m.DrillId > 0) { m.BIAnalyseDrill = ES_BIAnalyseDrillBLL.Get(new ES_BIAnalyseDrillModel() { DrillId = m.DrillId }); }
            return m;
        }

        public static List<ES_BIAnalyseFldModel> GetList(ES_BIAnalyseFldModel model, List<ES_BITableFieldModel> tfList)
        {
            List<ES_BIAnalyseFldModel> list = ES_BIAnalyseFldDAL.GetList(model, ES_ApplicationBLL.GetDBName());

            //构造
            foreach (ES_BIAnalyseFldModel fld in list)
            {
                // The table field is matched by TableFldId in the caller's list, and becomes null
                // if nothing matches. If tfList is null, BITableField is left as the data layer
                // returned it.
                if (fld.TableFldId > 0 && tfList != null)
                {
                    fld.BITableField = tfList.FirstOrDefault(o => o.TableFldId == fld.TableFldId);
                }

                //钻取
                if (fld.DrillId > 0)
                {
                    // Each field with a drill makes its own ES_BIAnalyseDrillBLL.Get call, so a
                    // list with n drilled fields makes n extra lookups.
                    fld.BIAnalyseDrill = ES_BIAnalyseDrillBLL.Get(new ES_BIAnalyseDrillModel() { DrillId = fld.DrillId });
                }
            }

            return list;
        }

        /// <summary>
        /// 获取字段Razor名（别名优先）
        /// </summary>
        /// <param name="fld"></param>
        /// <returns></returns>
        public static string GetFldName(ES_BIAnalyseFldModel fld)
        {
            // A null field gives an empty name instead of throwing.
            if (fld == null) { return ""; }

            string fldName = fld.Rename;
            if (string.IsNullOrWhiteSpace(fldName))
            {
                // Rename wins unless it is blank or whitespace. For example, Rename "Sales" gives
                // "Sales", while Rename " " falls back to the table field's name, or "" when there
                // is no table field.
                fldName = fld.BITableField != null ? ES_BITableBLL.GetFldName(fld.BITableField) : "";
            }

            return fldName;
        }

        /// <summary>
        /// 获取最终字段Razor名
        /// </summary>
        /// <param name="fld"></param>
        /// <returns></returns>
        public static string GetFinalFldName(ES_BIAnalyseFldModel fld)
        {
            string fldName = GetFldName(fld);
            // The overload below adds a suffix only when Rename is blank, so a renamed field keeps
            // its rename exactly.
            fldName = GetFinalFldName(fldName, fld);
            return fldName;
        }

        /// <summary>
        /// 获取最终字段名
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="fld"></param>
        /// <returns></returns>
        public static string GetFinalFldName(string fldName, ES_BIAnalyseFldModel fld)
        {
            // Row-axis date fields get the date-group suffix and value-axis fields the aggregation
            // suffix, but only when no Rename is set, since a rename replaces the generated name.
            // A field with no BITableField is treated as a non-date field.
            if (fld.Axis == (int)AnalyseAxisType.Row && fld.BITableField != null && fld.BITableField.DataField != null && fld.BITableField.DataField.BaseType == (int)ColType.SQLDate)
            {
                // A DateGroupType of zero or less adds no suffix.
                if (fld.DateGroupType > 0)
                {//日期组名
                    fldName += string.IsNullOrWhiteSpace(fld.Rename) ? ES_BIComponentBLL.GetDateGroupTypeRazorName(fld.DateGroupType) : "";
                }
            }
            else if (fld.Axis == (int)AnalyseAxisType.Value)
            {//聚合名
                // Fields on any other axis, and row fields that are not dates, get no suffix.
                fldName += string.IsNullOrWhiteSpace(fld.Rename) ? ES_BIComponentBLL.GetSumModeRazorName(fld) : "";
            }
            return fldName;
        }

        public static string GetFinalFldName2(string fldName, ES_BIAnalyseFldModel fld)
        {
            // Unlike GetFinalFldName, the date-group suffix here applies to a date field on any
            // axis except Value, not just Row.
            if ((fld.Axis != (int)AnalyseAxisType.Value) && fld.BITableField != null && fld.BITableField.DataField != null && fld.BITableField.DataField.BaseType == (int)ColType.SQLDate)
            {
                if (fld.DateGroupType > 0)
                {//日期组名
                    fldName += string.IsNullOrWhiteSpace(fld.Rename) ? ES_BIComponentBLL.GetDateGroupTypeRazorName(fld.DateGroupType) : "";
                }
            }
            else if (fld.Axis == (int)AnalyseAxisType.Value)
            {//聚合名
                fldName += string.IsNullOrWhiteSpace(fld.Rename) ? ES_BIComponentBLL.GetSumModeRazorName(fld) : "";
            }
            return fldName;
        }

        /// <summary>
        /// ”数字“ 列格式化输出 带Razor表达式
        /// </summary>
        /// <param name="fldName"> m[sidx].[Col] </param>
        /// <returns></returns>
        public static string NumberTitleFMT(string fldName, ES_BIAnalyseFldModel afld)
        {
            // Default format returns fldName unchanged, through the empty branch.
            if (afld.FormatType == (int)FormatType.Default)
            {
            }
            else if (afld.FormatType == (int)FormatType.Percent)
            {
                // For Percent the prefix is ignored and the suffix goes inside a quoted literal
                // with spaces around it. For example, "m[0].A" with suffix "%" becomes m[0].A + "
                // % " .
                return fldName + " + \" " + afld.FormatSuffix + " \" ";
            }
            else
            {
                //标题是否要加 单位(无Razor，后台输出)，默认不加
                if (!string.IsNullOrWhiteSpace(afld.FormatPrefix))
                {
                    // The prefix and suffix become quoted string literals joined to the Razor
                    // expression. For example, "m[0].A" with prefix "$" and suffix "k" becomes "$"
                    // + m[0].A+ "k".
                    fldName = "\"" + afld.FormatPrefix + "\" + " + fldName;
                }
                if (!string.IsNullOrWhiteSpace(afld.FormatSuffix))
                {
                    fldName = fldName + "+ \"" + afld.FormatSuffix + "\"";
                }
            }

            return fldName;
        }

        public static object NumberFMT(object o, ES_BIAnalyseFldModel afld)
        {
            // Null, empty or whitespace values are shown as an empty string.
            if (o == null || string.IsNullOrWhiteSpace(ConvertHelper.ToString(o))) { return ""; }

            if (afld.FormatType == (int)FormatType.Default)
            {
                //判断是否数字突增
                if (afld.FastCalMode > (int)BIComponentFunc.FastGrass && afld.FastCalMode < (int)BIComponentFunc.Market)
                {
                    // FastCalMode values strictly between FastGrass and Market are returned
                    // untouched.
                    return o;
                }

                if (afld.BITableField != null && afld.BITableField.DataField != null && afld.BITableField.DataField.BaseType == (int)ColType.SQLNumber)
                {
                    decimal num = ConvertHelper.ToDecimal(o);
                    // Number columns get two decimals, so 3.14159 becomes "3.14". Other column
                    // types, or fields without a table field, are returned as they are.
                    o = num.ToString("0.00");
                }
                return o;
            }
            else
            {
                //统一单位
                //得到数字
                decimal num = ConvertHelper.ToDecimal(o);

                // Unit scaling applies only to the Number and Percent formats. Any other
                // non-default format only gets decimals, separators and no unit.
                if (afld.FormatType == (int)FormatType.Number || afld.FormatType==(int)FormatType.Percent)
                {
                    //转换单位
                    if (afld.FormatUnit == LangHelper.GetString("值格式化单位支持.万"))
                    {
                        num = num / 10000;
                    }
                    else if (afld.FormatUnit == LangHelper.GetString("值格式化单位支持.百万"))
                    {
                        num = num / 1000000;
                    }
                    else if (afld.FormatUnit == LangHelper.GetString("值格式化单位支持.亿"))
                    {
                        num = num / 100000000;
                    }
                }

                if (afld.FormatType == (int)FormatType.Percent)
                {
                    // Percent is multiplied after any unit scaling. For example, 0.1234 with
                    // FormatNum 1 becomes 12.3 and then "12.3%".
                    num = num * 100;
                }

                //千分位
                string str = "";
                if (afld.ThousandSymbol)
                {
                    // "N" adds group separators in the current culture. For example, 1234567.891
                    // with FormatNum 2 gives "1,234,567.89" in an English culture.
                    str = num.ToString("N" + afld.FormatNum);//"N2"
                }
                else
                {
                    // "F" gives fixed decimals with no separators, so the same value gives
                    // "1234567.89".
                    str = ConvertHelper.ToDecimal(num).ToString("F" + afld.FormatNum);
                }

                //比例
                if (afld.FormatType == (int)FormatType.Percent)
                {
                    str += "%";
                }

                return str;
            }
        }



        #endregion



    }
}
