/*
 * Builds the drill-down filter for a BI component from the user's accumulated drill steps, then
 * rewrites the component's SQL to apply it. GetDrillFilter parses the new step from a JSON string
 * and appends it to the step list cached per session user and component id. It writes that list
 * back to the cache before using it. Each step's field/value pairs then become SQL equality
 * conditions plus readable filter text, with one branch per drill type, stored as a single
 * ES_BIAnalyseFilterModel in DrillFilter. Afterwards each drilled analysis field is pointed at the
 * drill field for its depth, and GenSQLTxt is called last.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using ESBasic;
namespace MiviBex.BLL
{
    public partial class ES_BIComponentBLL
    {
        #region 获取下钻过滤条件
        /// <summary>
        /// 获取下钻过滤条件
        /// </summary>
        /// <param name="component"></param>
        /// <param name="drillWhere"></param>
        public static void GetDrillFilter(ES_BIComponentModel component, string drillWhere = "")
        {
            // The session's user id together with the component's CId keys the cached drill
            // history, so each user keeps a separate history per component.
            ES_SesLogModel sess = ES_SesLogBLL.GetBySesId();
            var drillData = GetCacheDrillData(sess.UserId, component.CId);

            // A null drillWhere is replaced with an empty string before parsing. If parsing yields
            // null, no new step is added and only the cached history is applied.
            ES_BIAnalyseUserDrillDataModel drillParams = (drillWhere ?? "").ToJsonObj<ES_BIAnalyseUserDrillDataModel>();
            if (drillData == null)
            {
                // With no cached history the list starts with just this step, or stays empty, and
                // the step's Level is kept as sent.
                drillData = new List<ES_BIAnalyseUserDrillDataModel>();
                if (drillParams != null)
                    drillData.Add(drillParams);
            }
            else
            {
                if (drillParams != null)
                {
                    // Counts earlier steps with the same DrillId. The first step of a drill is
                    // forced to Level 1, while later ones keep the Level the caller sent. Steps
                    // are only appended here, never removed.
                    int drillId = drillData.Count(p => p.DrillId == drillParams.DrillId); //看下是否下钻过
                    drillParams.Level = drillId == 0 ? 1 : drillParams.Level;
                    drillData.Add(drillParams);
                }
            }
            // The history is stored back even when it is empty, so the next call builds on this
            // step.
            SetCacheDrillData(sess.UserId, component.CId, drillData);
            if (drillData != null && drillData.Count > 0)
            {
                // DrillFilter is reset on each call. ruleSpec collects SQL conditions and
                // filterCond the matching display text, and neither list takes an exact duplicate.
                component.DrillFilter = new List<ES_BIAnalyseFilterModel>();
                List<string> ruleSpec = new List<string>();
                List<string> filterCond = new List<string>();

                foreach (var filter in drillData)
                {
                    // Steps with a DrillId below 1 add no condition.
                    if (filter.DrillId >= 1)
                    {
                        ES_BIAnalyseDrillModel curDrill = component.AnalyseDrillList.FirstOrDefault(p => p.DrillId == filter.DrillId);
                        // Ordinary drills add a condition for every field/value pair of every such
                        // step. The two same-field drill types are handled in the else branch.
                        if (curDrill.Type != (int)ES_BIAnalyseDrillType.DrillDownSameFld && curDrill.Type != (int)ES_BIAnalyseDrillType.DrillDownSameEn)
                        {
                            foreach (var param in filter.DrillParams)
                            {
                                // A parameter is matched by its TFName against table field codes,
                                // and parameters with no matching table field are skipped.
                                ES_BITableFieldModel bifld = component.Table.FieldList.FirstOrDefault(p => p.DataField.FldCode == param.TFName);
                                if (bifld != null)
                                {
                                    string sRule = "";
                                    string sfilter = "";
                                    ES_BIAnalyseFldModel baFld = component.AnalyseFldList.FirstOrDefault(p => p.BITableField.DataField.FldCode == param.TFName);
                                    if (baFld != null)
                                    {
                                        // When the field is also an analysis field, a date-part
                                        // suffix in its code selects a MySQL expression. The
                                        // suffix is the uniform field expression, then the
                                        // localized Month, Year, Season, Quarter, Week or Day
                                        // name, then a quote. For example, a Year code on field d
                                        // gives YEAR(d)='2020'.
                                        if (param.TFName.Contains(ESBasic.Helpers.StringHelper.UniformFieldExpression + LangHelper.GetString("langcomponent.Month") + "\""))
                                        {
                                            sRule = "DATE_FORMAT(" + baFld.BITableField.DataField.FldName + ",'%Y-%m')";
                                            sfilter = LangHelper.GetString("langcomponent.Month") + ":DATE_FORMAT(" + baFld.BITableField.DataField.FldName + ",'%Y-%m')";
                                        }
                                        else if (param.TFName.Contains(ESBasic.Helpers.StringHelper.UniformFieldExpression + LangHelper.GetString("langcomponent.Year") + "\""))
                                        {
                                            sRule = "YEAR(" + baFld.BITableField.DataField.FldName + ")";
                                            sfilter = LangHelper.GetString("langcomponent.Year") + ":YEAR(" + baFld.BITableField.DataField.FldName + ")";
                                        }
                                        else if (param.TFName.Contains(ESBasic.Helpers.StringHelper.UniformFieldExpression+ LangHelper.GetString("langcomponent.Season") + "\""))
                                        {
                                            // Season yields year and quarter joined by a dash,
                                            // e.g. '2020-3', while the Quarter branch below yields
                                            // the quarter number alone.
                                            sRule = "concat(YEAR(" + baFld.BITableField.DataField.FldName + "),'-',QUARTER(" + baFld.BITableField.DataField.FldName + "))";
                                            sfilter = LangHelper.GetString("langcomponent.Season") + "(" + baFld.BITableField.DataField.FldName + ")";
                                        }
                                        else if (param.TFName.Contains(ESBasic.Helpers.StringHelper.UniformFieldExpression + LangHelper.GetString("langcomponent.Quarter") + "\""))
                                        {
                                            sRule = "QUARTER(" + baFld.BITableField.DataField.FldName + ")";
                                            sfilter = LangHelper.GetString("langcomponent.Quarter") + ":QUARTER(" + baFld.BITableField.DataField.FldName + ")";
                                        }
                                        else if (param.TFName.Contains(ESBasic.Helpers.StringHelper.UniformFieldExpression + LangHelper.GetString("langcomponent.Week") + "\""))
                                        {
                                            // %x-%v is MySQL's week-based year and Monday-based
                                            // week number, e.g. '2021-01', so weeks spanning New
                                            // Year keep one year.
                                            sRule = "date_format(" + baFld.BITableField.DataField.FldName + ",'%x-%v')";
                                            sfilter = LangHelper.GetString("langcomponent.Week") + "(" + baFld.BITableField.DataField.FldName + ")";
                                        }
                                        else if (param.TFName.Contains(ESBasic.Helpers.StringHelper.UniformFieldExpression + LangHelper.GetString("langcomponent.Day") + "\""))
                                        {
                                            sRule = "DATE_FORMAT(" + baFld.BITableField.DataField.FldName + ",'%Y-%m-%d')";
                                            sfilter = LangHelper.GetString("langcomponent.Day") + ":DATE_FORMAT(" + baFld.BITableField.DataField.FldName + ",'%Y-%m-%d')";
                                        }
                                        else
                                        {
                                            // Without a date-part suffix the plain field name is
                                            // compared with the value.
                                            sRule = "" + baFld.BITableField.DataField.FldName + "";
                                            sfilter = baFld.BITableField.DataField.FldName;
                                        }
                                    }
                                    else if (string.IsNullOrWhiteSpace(sRule))
                                    {
                                        // Fields not in the analysis list fall back to the table
                                        // field's name for the rule and to the raw TFName for the
                                        // text.
                                        if (bifld.DataField != null)
                                        {
                                            sRule = bifld.DataField.FldName;
                                            sfilter = param.TFName;
                                        }
                                    }
                                    // A parameter whose field name could not be resolved
                                    // contributes nothing.
                                    if (!string.IsNullOrWhiteSpace(sRule))
                                    {
                                        // The value is escaped in the SQL rule, but the display
                                        // text keeps the raw value. Duplicates are detected on the
                                        // full condition string, so the same field with a
                                        // different value is still added.
                                        if (!ruleSpec.Contains(" and " + sRule + "='" + EscapeDrillValue(param.TFValue) + "'"))
                                        {
                                            ruleSpec.Add(" and " + sRule + "='" + EscapeDrillValue(param.TFValue) + "'");
                                        }
                                        if (!filterCond.Contains(sfilter + "='" + param.TFValue))
                                        {
                                            filterCond.Add(sfilter + "='" + param.TFValue);
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            #region 同字段下钻
                            // In a same-field drill the depth is the total number of steps, and
                            // the comma-separated CodeRange gives one truncation length per depth.
                            if (curDrill.Type == (int)ES_BIAnalyseDrillType.DrillDownSameFld)
                            {
                                //当前下钻编码的单个区间
                                int index = drillData.Count;
                                int[] intIds = curDrill.CodeRange.ToIntArray(',');
                                // Example: with 2 steps and CodeRange "2,4,6", index 2 picks 6.
                                // The last step's values are then compared against
                                // left(f,char_length(f)-6). Only the last step's parameters are
                                // used.
                                if (intIds.Length > index)
                                {
                                    int id = intIds[index];
                                    foreach (var param in drillData.Last().DrillParams)
                                    {
                                        ES_BITableFieldModel bifld = component.Table.FieldList.FirstOrDefault(p => p.DataField.FldCode == param.TFName);
                                        if (bifld != null)
                                        {
                                            ES_BIAnalyseFldModel baFld = component.AnalyseFldList.FirstOrDefault(p => p.BITableField.DataField.FldCode == param.TFName);
                                            if (baFld != null)
                                            {
                                                string ruletxt = "left(" + ES_BITableBLL.GetFldName(bifld) + ",char_length(" + ES_BITableBLL.GetFldName(bifld) + ")-" + id + ")";
                                                string filterTxt = LangHelper.GetString("lang.DrillTrunc") + " " + ES_BITableBLL.GetFldName(bifld) + " "
                                                    + LangHelper.GetString("lang.Expression") + ":left(" + ES_BITableBLL.GetFldName(bifld) + ")-" + id + ")";
                                                if (!ruleSpec.Contains(" and " + ruletxt + "='" + EscapeDrillValue(param.TFValue) + "'"))
                                                {
                                                    ruleSpec.Add(" and " + ruletxt + "='" + EscapeDrillValue(param.TFValue) + "'");
                                                }
                                                if (!filterCond.Contains(filterTxt + "='" + param.TFValue))
                                                {
                                                    filterCond.Add(filterTxt + "='" + param.TFValue);
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Past the end of CodeRange, e.g. 3 steps with 3 codes, no
                                    // condition is made. An empty rule is added once so the filter
                                    // still gets built, and the text reports a return to level
                                    // index+1.
                                    if (!ruleSpec.Contains(""))
                                    {
                                        ruleSpec.Add("");
                                    }
                                    filterCond.Add("返回到第" + (index + 1) + "层");
                                }
                                // Leaves the loop over steps after the first same-field step,
                                // since this branch already read the whole history through its
                                // count and its last entry.
                                break;
                            }
                            #endregion
                            else if (curDrill.Type == (int)ES_BIAnalyseDrillType.DrillDownSameEn)
                            {
                                //只有一个，最后下钻的
                                foreach (var param in drillData.Last().DrillParams)
                                {
                                    // In a same-entity drill only the first parameter of the last
                                    // step that is an analysis field is used. The loop stops after
                                    // it, or when its table field is missing.
                                    if (component.AnalyseFldList.FirstOrDefault(p => p.BITableField.DataField.FldCode == param.TFName) != null)
                                    {
                                        ES_BITableFieldModel bifld = component.Table.FieldList.FirstOrDefault(p => p.DataField.FldCode == param.TFName);
                                        if (bifld == null)
                                        {
                                            break;
                                        }
                                        // Compares the name returned by GetFldName directly with
                                        // the value, with no truncation.
                                        string ruletxt = ES_BITableBLL.GetFldName(bifld);
                                        if (!ruleSpec.Contains(" and " + ruletxt + "='" + EscapeDrillValue(param.TFValue) + "'"))
                                        {
                                            ruleSpec.Add(" and " + ruletxt + "='" + EscapeDrillValue(param.TFValue) + "'");
                                        }
                                        if (filterCond.Contains(param.TFName + "='" + param.TFValue)) //比如，第一次是中文，第二次下钻是原字段，导致第二次下钻没有生成filter
                                        {
                                            break;
                                        }
                                        else
                                        {
                                            filterCond.Add(param.TFName + "='" + param.TFValue);
                                        }
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                // ruleSpec may hold only the empty rule from the same-field branch, which gives a
                // filter with an empty RuleSpec.
                if (ruleSpec.Count > 0)
                {
                    // Rules each start with " and ", so they are concatenated with nothing between
                    // them; the first " and " is dropped, as GenSQLTxt joins the filter to its condition.
                    string rule = ruleSpec.Aggregate((m, n) => m + n);
                    // Display entries are joined by commas. For example, d='2020 and r='N give
                    // d='2020,r='N.
                    string filters = filterCond.Aggregate((m, n) => m + "," + n);
                    component.DrillFilter.Add(new ES_BIAnalyseFilterModel()
                    {
                        CId = component.CId,
                        Title = component.Title,
                        FilterCond = filters,
                        RuleSpec = rule.StartsWith(" and ") ? rule.Substring(5) : rule
                    });
                }

                //DrillId>0过滤字段的原字段设置值
                var drillIds = drillData.Select(p => p.DrillId).Distinct();
                foreach (var drillId in drillIds)
                {
                    if (drillId >= 1)
                    {
                        ES_BIAnalyseDrillModel drillModel = component.AnalyseDrillList.FirstOrDefault(p => p.DrillId == drillId);
                        // For ordinary drills, the step with the highest Level for this DrillId
                        // decides how deep the drill has gone.
                        if (drillModel.Type != (int)ES_BIAnalyseDrillType.DrillDownSameFld && drillModel.Type != (int)ES_BIAnalyseDrillType.DrillDownSameEn)
                        {
                            //找到此次为最后一次下钻事件
                            var lastDrill = drillData.Where(p => p.DrillId == drillId).OrderByDescending(p => p.Level).FirstOrDefault();
                            if (lastDrill != null && lastDrill.DrillParams.Count() > 0)
                            {
                                var bifld = component.AnalyseFldList.FirstOrDefault(p => p.DrillId == drillId); //找到过滤字段
                                //下钻字段
                                if (bifld != null && bifld.DrillId > 0)
                                {
                                    var bifldDrillId = component.AnalyseDrillList.FirstOrDefault(p => p.DrillId == drillId);
                                    var drillFld = bifldDrillId.DrillFldList; //找到下钻字段对应的原字段
                                    // Example: with DrillFldList [year, month, day] and a last
                                    // Level of 1, the analysis field switches to month. At Level 3
                                    // the list is too short and the field is left unchanged.
                                    if (drillFld.Count > lastDrill.Level)
                                    {
                                        bifld.BITableField = component.AnalyseDrillList.FirstOrDefault(p => p.DrillId == drillId).DrillFldList[lastDrill.Level];
                                    }
                                }
                            }
                        }
                        else if (drillModel.Type == (int)ES_BIAnalyseDrillType.DrillDownSameFld || drillModel.Type == (int)ES_BIAnalyseDrillType.DrillDownSameEn)
                        {
                            var bifld = component.AnalyseFldList.FirstOrDefault(p => p.DrillId == drillId); //找到过滤字段
                            var bifldDrillId = component.AnalyseDrillList.FirstOrDefault(p => p.DrillId == drillId);
                            // Same-field and same-entity drills always reset the field to the
                            // first drill field, whatever the depth.
                            if (bifld != null && bifldDrillId != null)
                                bifld.BITableField = bifldDrillId.DrillFldList[0];
                        }
                    }
                }

                // Runs after the fields above are swapped, so GenSQLTxt receives the component
                // already pointed at the drilled fields. Without a filter, SQLTxt is left as it
                // was.
                if (component.DrillFilter.Count > 0)
                {
                    component.SQLTxt = ES_BIComponentBLL.GenSQLTxt(component);
                }
            }
        }

        /// <summary>
        /// Prepares a drill value for use inside a single-quoted SQL literal, and null becomes an
        /// empty string.
        /// </summary>
        private static string EscapeDrillValue(object value)
        {
            if (value == null)
                return "";
            // Backslashes are doubled before quotes are doubled. For example, the text a'b\
            // becomes a''b\\.
            return value.ToString().Replace("\\", "\\\\").Replace("'", "''");
        }
        #endregion
    }
}
