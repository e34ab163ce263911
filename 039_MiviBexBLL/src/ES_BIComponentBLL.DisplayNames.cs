/*
 * Builds text names for date-grouped and aggregated analysis fields. GetDateGroupTypeName makes a
 * display label from a field's rename or column name plus a date-part suffix. The two Razor
 * methods instead return code fragments, built as strings, for a generated template to evaluate.
 * The sum-mode fragments refer to alldata and analysediv, which must exist where the text is used.
 */
using System.Text;
using System.Data.SqlClient;
using System.Data;
using System.Runtime.CompilerServices;
using CLDBCommon;
using System.Web;
using MiviBex.Model;
using MiviBex.BLL;
using MiviBex.DAL;
using MiviBex.Common;

namespace MiviBex.BLL
{
    public partial class ES_BIComponentBLL
    {
        /// <summary>
        /// 取得日期类型字段名称
        /// </summary>
        /// <param name="afld"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetDateGroupTypeName(ES_BIAnalyseFldModel afld)
        {
            // A null field yields an empty label rather than an exception.
            if (afld == null)
                return "";
            string _AsName = afld.Rename;
            // A non-blank Rename wins; an empty or whitespace Rename falls back to the column name
            // of BITableField.
            if (string.IsNullOrWhiteSpace(_AsName))
            {
                _AsName = ES_BITableBLL.GetFldName(afld.BITableField);
            }
            // This default applies only to DateGroupType values outside 1–7 and always uses the
            // column name, ignoring Rename; e.g. Rename "下单" with type 3 instead gives "下单_年月".
            string _Result = "日期_" + ES_BITableBLL.GetFldName(afld.BITableField);
            switch (afld.DateGroupType)
            {
                case 1://年
                    _Result = _AsName + "_年份";
                    break;
                case 2://年季
                    _Result = _AsName + "_年季";
                    break;
                case 3://年月
                    _Result = _AsName + "_年月";
                    break;
                case 4://月
                    _Result = _AsName + "_月";
                    break;
                case 5://年周
                    _Result = _AsName + "_周";
                    break;
                case 6://星期
                    _Result = _AsName + "_星期";
                    break;
                case 7://年月日
                    _Result = _AsName + "_年月日";
                    break;
            }
            return _Result;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetDateGroupTypeRazorName(int dateGroupType)
        {
            // Only codes 1–6 produce a fragment; 7 and any other value return an empty string.
            switch (dateGroupType)
            {
                case 1:
                    return "[str1918]" + LangHelper.GetString("[str1924]") + "[str1940]";
                case 2:
                    return "[str1946]" + LangHelper.GetString("[str1952]") + "[str1968]";
                case 3:
                    return "[str1974]" + LangHelper.GetString("[str1980]") + "[str1996]";
                case 4:
                    return "[str2002]" + LangHelper.GetString("[str2008]") + "[str2024]";
                case 5:
                    return "[str2030]" + LangHelper.GetString("[str2036]") + "[str2052]";
                case 6:
                    return "[str2058]" + LangHelper.GetString("[str2064]") + "[str2080]";
                default:
                    return "";
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetSumModeRazorName(ES_BIAnalyseFldModel fld)
        {
            // Mode 8 reads the value through ES_SqlExecutor.GetDouble, using the column name or,
            // with no bound table field, the localized NodeFx1 text.
            if (fld.SumMode == 8)
            {
                return "(ES_SqlExecutor.GetDouble($@\"" + (fld.BITableField != null ? ES_BITableBLL.GetFldName(fld.BITableField) : LangHelper.GetString("NodeFx1"))
                    + GetFastCalModeName(fld) + "\", alldata,true) / analysediv)";
            }
            else if (SumModeComputeDict.ContainsKey(fld.SumMode))
            {
                // Modes listed in SumModeComputeDict become a DataTable.Compute call: the
                // dictionary value opens the aggregate, GetFastCalModeName adds its text, then the
                // parenthesis closes it.
                return "((double?)alldata.Compute(\"" + SumModeComputeDict[fld.SumMode]
                    + GetFastCalModeName(fld) + ")\",\"\") / analysediv)";
            }
            // Any other mode returns fixed literal text around the GetFastCalModeName result.
            return "[str2126]" + GetFastCalModeName(fld) + "[str2132]";
        }
    }
}
