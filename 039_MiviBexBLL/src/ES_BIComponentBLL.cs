/*
 * Business-layer logic for BI components. The create, update, delete and read methods call
 * ES_BIComponentDAL with the database name from ES_ApplicationBLL.GetDBName(0) and handle the
 * related records around that call. Add blanks out null strings before inserting. Update rewrites
 * jump entries only after the update succeeds. Delete clears the analysis, filter, drill, linkage
 * and jump rows before the component row. Get and GetList add the bound table, analysis fields,
 * drills, jump list and remote picture copies to the loaded models. The rest build display labels
 * from two static mode maps and SQL Server text expressions that bucket a date column into
 * periods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MiviBex.DAL;
using MiviBex.Model;
using CLDBCommon;

namespace MiviBex.BLL
{
    public partial class ES_BIComponentBLL
    {
        /// <summary>
        /// 添加BI组件
        /// </summary>
        /// <param name="model">BI组件信息</param>
        /// <returns>添加记录ID，-1则表示失败</returns>
        public static int Add(ES_BIComponentModel model)
        {
            // All seventeen string properties are coalesced to empty before the insert, so the DAL
            // never receives null for them. The caller's model object is modified in place.
            model.Title = model.Title ?? String.Empty;
            model.TitleHtml = model.TitleHtml ?? String.Empty;
            model.BGColor = model.BGColor ?? String.Empty;
            model.HintStyle = model.HintStyle ?? String.Empty;
            model.SQLTxt = model.SQLTxt ?? String.Empty;
            model.StaticTxt = model.StaticTxt ?? String.Empty;
            model.StaticPic = model.StaticPic ?? String.Empty;
            model.StaticPicJump = model.StaticPicJump ?? String.Empty;
            model.StaticPageURL = model.StaticPageURL ?? String.Empty;
            model.StaticButtonPic = model.StaticButtonPic ?? String.Empty;
            model.StaticButtonJumpUrl = model.StaticButtonJumpUrl ?? String.Empty;
            model.FilterTableFldIds = model.FilterTableFldIds ?? String.Empty;
            model.FilterCond = model.FilterCond ?? String.Empty;
            model.ChartColor = model.ChartColor ?? String.Empty;
            model.ChartSize = model.ChartSize ?? String.Empty;
            model.ChartFontColor = model.ChartFontColor ?? String.Empty;
            model.Margin = model.Margin ?? String.Empty;

            // Every DAL call in this class uses database name index 0.
            return ES_BIComponentDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 修改BI组件
        /// </summary>
        /// <param name="model">BI组件信息</param>
        /// <returns>修改记录ID，-1则表示失败</returns>
        public static int Update(ES_BIComponentModel model)
        {
            // The DAL result is treated as a row count here.
            var updated = ES_BIComponentDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
            if (updated > 0)
            {
                // A positive count is replaced by the component ID, so callers get the ID rather
                // than the count. Zero or negative results are returned unchanged.
                updated = model.CId;
                // Jumps are rewritten only for Type 1 components whose StaticButtonClick is 3 and
                // whose JumpList was supplied. A null JumpList leaves stored jumps as they were.
                // An empty list deletes them all and adds none.
                if (model.Type == 1 && model.StaticButtonClick == 3 && model.JumpList != null)
                {
                    // Deleting everything for the CId before re-adding replaces the whole set
                    // instead of merging, so entries missing from JumpList disappear.
                    ES_BIComponentJumpBLL.Delete(model.CId);
                    foreach (var jumpModel in model.JumpList)
                    {
                        ES_BIComponentJumpBLL.Add(jumpModel);
                    }
                }
            }
            return updated;
        }

        /// <summary>
        /// 删除BI组件
        /// </summary>
        /// <param name="CId">BI组件Id</param>
        /// <returns>受影响行数,-1则表示无记录或失败</returns>
        public static int Delete(int CId)
        {
            // Dependent rows keyed by the component ID are deleted first and the component row
            // last. Only the final DAL delete decides the return value; the results of these
            // earlier calls are not checked.
            ES_BIAnalyseFldBLL.DeleteByCId(CId);
            ES_BIAnalyseFilterBLL.DeleteByCId(CId);
            ES_BIAnalyseDrillBLL.DeleteByCId(CId);
            ES_BILinkageBLL.Delete(CId);
            ES_BIComponentJumpBLL.Delete(CId);
            return ES_BIComponentDAL.Delete(CId, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 获取BI组件的详情
        /// </summary>
        public static ES_BIComponentModel Get(ES_BIComponentModel model)
        {
            // The passed model serves only as lookup criteria. The result is a separate object,
            // and the detail lookups below filter by the caller's model.CId.
            var mdl = ES_BIComponentDAL.Get(model, ES_ApplicationBLL.GetDBName(0));
            if (mdl != null)
            {
                // Table-bound details are loaded only when TableId is positive. Otherwise only the
                // jump list and picture copies below apply.
                if (mdl.TableId > 0)
                {
                    // The table is fetched by TableId with ClassId -1, and only the first match is
                    // kept.
                    mdl.Table = ES_BITableBLL.GetList(new ES_BITableModel() { TableId = mdl.TableId, ClassId = -1 }).FirstOrDefault();
                    // With no table, SQLTxt is blanked, so GetTable sees whitespace and returns
                    // null instead of running the stored query.
                    if (mdl.Table == null)
                    {
                        //数据集被删了
                        mdl.SQLTxt = "";
                    }
                    else
                    {
                        // Only Status 1 analysis fields are fetched. They are resolved against the
                        // table's FieldList and sorted by OrderNum.
                        mdl.AnalyseFldList = ES_BIAnalyseFldBLL.GetList(new ES_BIAnalyseFldModel() { CId = model.CId, Status = 1 }, mdl.Table.FieldList).OrderBy(item => item.OrderNum).ToList();

                        mdl.AnalyseFilter = ES_BIAnalyseFilterBLL.Get(new ES_BIAnalyseFilterModel() { CId = model.CId });

                        // Each drill's level fields are filled below.
                        mdl.AnalyseDrillList = ES_BIAnalyseDrillBLL.GetList(new ES_BIAnalyseDrillModel() { CId = model.CId });
                        foreach (var drill in mdl.AnalyseDrillList)//下钻层级字段
                        {
                            // The four level IDs are mapped to table fields in level order, and
                            // IDs with no matching field are dropped. For example, levels (5, 0,
                            // 9, 0) with only fields 5 and 9 present give a two-item list.
                            drill.DrillFldList.AddRange(new[] { drill.Level1TableFldId, drill.Level2TableFldId, drill.Level3TableFldId, drill.Level4TableFldId }
                                .Select(id => mdl.Table.FieldList.FirstOrDefault(f => f.TableFldId == id)).Where(f => f != null));
                        }
                        // Type 3 components run SyncDrill on the loaded model first. Their drills
                        // then get extra fields according to MobanType.
                        if (mdl.Type == 3)
                        {
                            ES_BIAnalyseDrillBLL.SyncDrill(mdl);
                            //重新排列下钻的组织机构字段
                            foreach (var drill in mdl.AnalyseDrillList.Where(item => item.MobanType == 1))
                            {
                                // For MobanType 1, fields are appended in the fixed IsIdField
                                // order 7, 6, 2, 1. Each takes the first matching field and is
                                // skipped if the table has none. They follow any level fields
                                // already added above.
                                var fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 7);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                                fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 6);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                                fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 2);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                                fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 1);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                            }
                            foreach (var drill in mdl.AnalyseDrillList.Where(item => item.MobanType == 2))
                            {
                                // MobanType 2 appends the IsIdField 2001 field, then the 2002
                                // field, each only if present.
                                var fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 2001);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                                fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 2002);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                            }
                            foreach (var drill in mdl.AnalyseDrillList.Where(item => item.MobanType == 3))
                            {
                                // MobanType 3 appends the IsIdField 3001, 3002 and 3003 fields in
                                // that order. A missing one is skipped without affecting the
                                // others.
                                var fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 3001);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                                fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 3002);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                                fld = mdl.Table.FieldList.FirstOrDefault(item => item.IsIdField == 3003);
                                if (fld != null)
                                {
                                    drill.DrillFldList.Add(fld);
                                }
                            }
                        }

                        // The current session's user, together with this component's ID, selects
                        // the drill data attached from GetCacheDrillData.
                        var sesModel = ES_SesLogBLL.GetBySesId();
                        mdl.UserDrillData = GetCacheDrillData(sesModel.UserId, mdl.CId);
                    }
                }

                // The jump list is loaded whenever StaticButtonClick is 3, even when no table is
                // bound.
                if (mdl.StaticButtonClick == 3)
                {
                    mdl.JumpList = ES_BIComponentJumpBLL.GetList(new ES_BIComponentJumpModel { CId = mdl.CId });
                }

                // StaticType 2 copies StaticPic into RemoteStaticPic. Otherwise, StaticType 4 with
                // StaticButtonType 2 copies the button picture instead. Any other combination
                // leaves both remote fields untouched.
                if (mdl.StaticType == 2)
                {
                    mdl.RemoteStaticPic = mdl.StaticPic;
                }
                else if (mdl.StaticType == 4 && mdl.StaticButtonType == 2)
                {
                    mdl.RemoteStaticButtonPic = mdl.StaticButtonPic;
                }
            }


            // Null when the DAL finds no component; none of the enrichment above runs in that
            // case.
            return mdl;
        }

        /// <summary>
		/// 获取BI组件列表
		/// </summary>
		/// <param name="model">BI组件列表</param>
        /// <param name="bindBITable">是否绑定BI数据集信息</param>
		/// <returns>BI组件列表</returns>
        public static List<ES_BIComponentModel> GetList(ES_BIComponentModel model, bool bindBITable = false)
        {
            // A null list from the DAL is returned as is, with no enrichment.
            var models = ES_BIComponentDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
            if (models != null)
            {
                foreach (var mdl in models)
                {
                    // Remote picture fields follow the same StaticType rules as Get.
                    if (mdl.StaticType == 2)
                    {
                        mdl.RemoteStaticPic = mdl.StaticPic;
                    }
                    else if (mdl.StaticType == 4 && mdl.StaticButtonType == 2)
                    {
                        mdl.RemoteStaticButtonPic = mdl.StaticButtonPic;
                    }
                    // The table and analysis fields are attached only when bindBITable is true. A
                    // default call therefore issues no table queries, only jump lookups where
                    // needed.
                    if (bindBITable && mdl.TableId > 0)
                    {
                        mdl.Table = ES_BITableBLL.GetList(new ES_BITableModel() { TableId = mdl.TableId, ClassId = -1 }).FirstOrDefault();
                        if (mdl.Table != null)
                        {
                            mdl.AnalyseFldList = ES_BIAnalyseFldBLL.GetList(new ES_BIAnalyseFldModel() { CId = model.CId, Status = 1 }, mdl.Table.FieldList).OrderBy(item => item.OrderNum).ToList();
                        }
                    }
                    // As in Get, the jump list depends only on StaticButtonClick being 3.
                    if (mdl.StaticButtonClick == 3)
                    {
                        mdl.JumpList = ES_BIComponentJumpBLL.GetList(new ES_BIComponentJumpModel { CId = mdl.CId });
                    }
                }
            }
            return models;
        }

        /// <summary>
        /// 使用BI集查询表格
        /// </summary>
        /// <param name="model">BI组件</param>
        /// <param name="user">当前用户</param>
        /// <param name="errMsg">提示信息</param>
        /// <returns>表格数据</returns>
        public static System.Data.DataTable GetTable(ES_BIComponentModel model, ES_SesLogModel user, ref string errMsg)
        {
            // Blank or whitespace SQLTxt returns null without touching the database.
            if (!string.IsNullOrWhiteSpace(model.SQLTxt))
            {
                // ProcSystemVar substitutes system variables into the stored SQL for the given
                // user before the query runs.
                var sqlSentence = ES_BITableBLL.ProcSystemVar(model.SQLTxt, user);
                // The first argument combines Title and CId. errMsg is passed through by
                // reference.
                return ES_BIComponentDAL.GetTable(model.Title + "(CId:" + model.CId, sqlSentence, ES_ApplicationBLL.GetDBName(0), user, ref errMsg);
            }
            return null;
        }

        /// <summary>
        /// Static maps from a calculation or summary mode number to its text, shared by every
        /// caller of this class.
        /// </summary>
        private static Dictionary<int, String> fastCalMode_dict;
        private static Dictionary<int, String> sumMode_dict;
        /// <summary>
        /// 获取快捷计算方式名称
        /// </summary>
        public static String GetFastCalModeName(ES_BIAnalyseFldModel afld)
        {
            // An unknown FastCalMode yields an empty string. A known one yields its text after an
            // opening parenthesis.
            if (!FastCalModeDict.ContainsKey(afld.FastCalMode))
            {
                return "";
            }
            return "(" + FastCalModeDict[afld.FastCalMode];
        }
        /// <summary>
        /// 取得汇总方式字段名称
        /// </summary>
        public static String GetSumModeName(ES_BIAnalyseFldModel afld)
        {
            // A non-whitespace Rename takes precedence. Otherwise the name comes from GetFldName
            // on the field's BITableField.
            var asFieldName = afld.Rename;
            asFieldName = string.IsNullOrWhiteSpace(asFieldName) ? ES_BITableBLL.GetFldName(afld.BITableField) : asFieldName;
            // The markers are always added, so an unknown SumMode still gives name followed by
            // "><".
            return asFieldName + ">" + (SumModeDict.ContainsKey(afld.SumMode) ? SumModeDict[afld.SumMode] : "") + "<";
        }

        public static String GetSumModeName(ES_BITableFieldModel tfld)
        {
            var asFieldName = tfld.Rename;
            asFieldName = string.IsNullOrWhiteSpace(asFieldName) ? ES_BITableBLL.GetFldName(tfld) : asFieldName;
            // Unlike the analysis-field overload, ">" and "<" appear only when SumMode is known,
            // so an unknown mode returns the bare name.
            return asFieldName + (SumModeDict.ContainsKey(tfld.SumMode) ? ">" + SumModeDict[tfld.SumMode] + "<" : "");
        }
        /// <summary>
        /// 取得汇总方式字段名称
        /// </summary>
        /// <param name="asFieldName">字段名称</param>
        /// <param name="sumMode">汇总方式</param>
        public static String GetSumModeName(string asFieldName, int sumMode)
        {
            // Only ">" and the mode text are appended, with no closing marker. An unknown mode
            // gives the name followed by ">".
            return asFieldName + ">" + (SumModeDict.ContainsKey(sumMode) ? SumModeDict[sumMode] : "");
        }

        /// <summary>
        /// 根据日期分组类型取得对应的SQL代码
        /// </summary>
        /// <param name="fldName">原字段名</param>
        /// <param name="dateGroupType">日期分组类型</param>
        /// <param name="suffix">添加的后缀</param>
        public static string GetDataGroupTypeClause(string fldName, int dateGroupType, ref string suffix)
        {
            // The column is bracketed inside a SQL Server expression that yields one text label
            // per period. Any dateGroupType that matches no case falls through to the DateTime
            // branch, and suffix is set to empty in every branch.
            switch (dateGroupType)
            {
                case ES_DictionaryBLL.GlobalDict_DateGroupType_DateTime:
                default:
                    // Hour bucket: the time in style 108 (hh:mi:ss) is followed by the time one
                    // hour later, for example 09:15:00 - 10:15:00.
                    fldName = "CONVERT(nvarchar(16),[" + fldName + "],108)+' - '+CONVERT(nvarchar(16),DATEADD(HOUR,1,[" + fldName + "]),108) ";
                    suffix = "";
                    break;
                case ES_DictionaryBLL.GlobalDict_DateGroupType_Week:
                    // Week bucket: DATEDIFF counts weeks from a fixed reference day, plus one. The
                    // first four characters of that count and its last two digits, zero-padded,
                    // are joined by a dash; a count of 7 gives 7-07.
                    fldName = "SUBSTRING(CAST(DATEDIFF(week,'2001-12-31',[" + fldName + "])+1 AS nvarchar(10)),1,4)+'-'+RIGHT('00'+CAST(DATEDIFF(week,'2001-12-31',[" + fldName + "])+1 AS nvarchar(10)),2)";
                    suffix = "";
                    break;
                case ES_DictionaryBLL.GlobalDict_DateGroupType_Day:
                    // Day bucket: style 25 is yyyy-mm-dd hh:mi:ss.mmm, which nvarchar(10) cuts
                    // down to the date part.
                    fldName = "CONVERT(nvarchar(10),[" + fldName + "], 25) ";
                    suffix = "";
                    break;
                case ES_DictionaryBLL.GlobalDict_DateGroupType_Month:
                    // Month bucket: the date in style 23 is followed by the day before the same
                    // date one month later. A value on the 15th therefore ends on the 14th of the
                    // next month.
                    fldName = "CONVERT(nvarchar(10),[" + fldName + "], 23)+' - '+CONVERT(nvarchar(10),DATEADD(DAY,-1,DATEADD(MONTH,1,[" + fldName + "])),23)";
                    suffix = "";
                    break;
                case ES_DictionaryBLL.GlobalDict_DateGroupType_Quarter:
                    fldName = "CASE WHEN MONTH([" + fldName + "]) BETWEEN 1 AND 3 THEN CAST(YEAR([" + fldName + "])-1 AS NVARCHAR(10))+' - '+CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-09-30' WHEN MONTH([" + fldName + "]) BETWEEN 4 AND 6 THEN CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-01-01 - '+CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-12-31' WHEN MONTH([" + fldName + "]) BETWEEN 7 AND 9 THEN CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-03-31 - '+CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-01-01' WHEN MONTH([" + fldName + "]) BETWEEN 10 AND 12 THEN CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-06-30 - '+CAST(YEAR([" + fldName + "])+1 AS NVARCHAR(10))+'-03-31' END";
                    suffix = "";
                    break;
                case ES_DictionaryBLL.GlobalDict_DateGroupType_HalfYear:
                    // Half-year bucket: months 1 to 6 map to the January 1 to June 30 range of
                    // that year, and months 7 to 12 to July 1 to December 31.
                    fldName = "CASE WHEN MONTH([" + fldName + "]) BETWEEN 1 AND 6 THEN CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-01-01 - '+CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-06-30' WHEN MONTH([" + fldName + "]) BETWEEN 7 AND 12 THEN CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-07-01 - '+CAST(YEAR([" + fldName + "]) AS NVARCHAR(10))+'-12-31' END";
                    suffix = "";
                    break;
                case ES_DictionaryBLL.GlobalDict_DateGroupType_Year:
                    // Year bucket: the year is rendered as the range from its January 1 to its
                    // December 31.
                    fldName = "CAST(YEAR([" + fldName + "]) AS NVARCHAR(4)) + '-01-01 - '+CAST(YEAR([" + fldName + "]) AS NVARCHAR(4)) +'-12-31'";
                    suffix = "";
                    break;
            }
            return fldName;
        }

        /// <summary>
        /// 根据日期分组类型取得对应的SQL代码
        /// </summary>
        /// <param name="fldName">原字段名</param>
        /// <param name="dateGroupType">日期分组类型</param>
        public static string GetDataGroupTypeClause(string fldName, int dateGroupType)
        {
            // Convenience overload that discards the suffix.
            string suffix = "";
            return GetDataGroupTypeClause(fldName, dateGroupType, ref suffix);
        }
    }
}
