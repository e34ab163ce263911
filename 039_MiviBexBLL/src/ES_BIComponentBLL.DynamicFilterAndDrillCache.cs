/*
 * Turns a component's dynamic filter JSON into SQL conditions plus readable rule texts, rebuilds
 * the component's SQL from them, and keeps per-user drill-down lists keyed by user and component.
 * GetDynamicFilter parses the JSON into FilterWhere items, loads each referenced filter component,
 * and uses it only when that filter points at the component's own table. The filter type then
 * decides how the value string becomes a condition: numeric parts go through ToSqlNumber, and text
 * parts have single quotes doubled before being placed in quotes. The three drill-data helpers
 * share one key format, and SkipDrillFilter uses them to trim the current user's stored list and
 * write it back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using System.Text.RegularExpressions;
using System.Data.SqlClient;
using System.Globalization;

namespace MiviBex.BLL
{
    /// <summary>
    /// 组件表操作业务逻辑
    /// </summary>
    public partial class ES_BIComponentBLL
    {
        /// <summary>
        /// 获取动态筛选条件
        /// </summary>
        /// <param name="component"></param>
        /// <param name="dynamicWhere"></param>
        public static void GetDynamicFilter(ES_BIComponentModel component, string dynamicWhere)
        {
            // A null dynamicWhere is parsed as an empty string; when parsing yields null or no
            // items, DynamicFilter and SQLTxt are left as they were.
            var dfs = (dynamicWhere ?? "").ToJsonObj<List<FilterWhere>>();
            if (dfs != null && dfs.Count > 0)
            {
                // DynamicFilter is replaced as soon as at least one item is parsed, even if no
                // item produces a condition, so filters set earlier are dropped.
                component.DynamicFilter = new List<ES_BIAnalyseFilterModel>();
                // Items with a CId of zero or less are skipped.
                foreach (var d in dfs.Where(a => a.CId > 0))
                {
                    // The filter component is loaded by id and skipped when it is missing or
                    // filters a table other than this component's table.
                    ES_BIComponentModel subComp = ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = d.CId });
                    if (subComp != null && subComp.FilterTableId == component.TableId)
                    {
                        ES_BITableFieldModel field = null;
                        // Only the last id in the comma list is used; for "5,9" the condition
                        // targets field 9 of component.Table.
                        var tableFldid = subComp.FilterTableFldIds.Split(',').Last();
                        if (!string.IsNullOrWhiteSpace(tableFldid) && component.Table != null)
                        {
                            field = component.Table.FieldList.FirstOrDefault(a => a.TableFldId == tableFldid.ToInt32());
                            if (field != null)
                            {
                                var fldName = ES_BITableBLL.GetFldName(field);
                                if (!string.IsNullOrWhiteSpace(fldName))
                                {
                                    // An empty or whitespace value adds no filter for this item.
                                    if (!string.IsNullOrWhiteSpace(d.Value))
                                    {
                                        // The brackets quote the name as a SQL Server identifier;
                                        // the rule texts below add another pair, so they show e.g.
                                        // [[Amount]].
                                        fldName = '[' + fldName + ']';
                                        var ruleMsg = "";
                                        var filterCond = "";

                                        switch (subComp.FilterType)
                                        {
                                            case (int)FilterTypeEnum.Numeric:
                                                // Value "12.5" gives "[Amount] = 12.5"; a value that
                                                // does not parse as a number adds no condition.
                                                var numValue = ToSqlNumber(d.Value);
                                                if (numValue != null)
                                                {
                                                    filterCond = fldName + " = " + numValue;
                                                    ruleMsg = "[" + fldName + "] 等于 " + d.Value;
                                                }
                                                break;
                                            case (int)FilterTypeEnum.Numeric2:
                                                // Value "10,20" gives "[Amount] between 10 and 20",
                                                // which keeps rows equal to either bound.
                                                var ss = d.Value.Split(',');
                                                var numFrom2 = ToSqlNumber(ss[0]);
                                                var numTo2 = ToSqlNumber(ss[1]);
                                                if (numFrom2 != null && numTo2 != null)
                                                {
                                                    filterCond = fldName + " between " + numFrom2 + " and " + numTo2;
                                                    ruleMsg = "[" + fldName + "] 大于等于 " + ss[0] + " 且 [" + fldName + "] 小于等于 " + ss[1];
                                                }
                                                break;
                                            // The SQL uses strict greater and less comparisons, so
                                            // rows equal to either bound are excluded, as the rule
                                            // text says.
                                            case (int)FilterTypeEnum.Numeric3:
                                                var sss = d.Value.Split(',');
                                                var numFrom3 = ToSqlNumber(sss[0]);
                                                var numTo3 = ToSqlNumber(sss[1]);
                                                if (numFrom3 != null && numTo3 != null)
                                                {
                                                    filterCond = fldName + " > " + numFrom3 + " and " + fldName + " < " + numTo3;
                                                    ruleMsg = "[" + fldName + "] 大于 " + sss[0] + " 且 [" + fldName + "] 小于 " + sss[1];
                                                }
                                                break;
                                            case (int)FilterTypeEnum.Date:
                                                // Style 23 renders the column as yyyy-mm-dd and
                                                // char(10) keeps exactly that part, so the bounds
                                                // are compared as text and must be given in the same
                                                // form; both bounds are required.
                                                var dtStr = d.Value.Split(',');
                                                if(!string.IsNullOrWhiteSpace(dtStr[0]) && !string.IsNullOrWhiteSpace(dtStr[1]))
                                                {
                                                    filterCond = string.Format(" convert(char(10), {1}, 23) >= '{0}' and convert(char(10), {1}, 23) <= '{2}'", dtStr[0].Replace("'", "''"), fldName, dtStr[1].Replace("'", "''"));
                                                    ruleMsg = "'" + dtStr[0] + "' <= " + fldName + " 且 " + fldName + " <= '" + dtStr[1] + "'";
                                                }
                                                break;
                                            case (int)FilterTypeEnum.DateFromTo:
                                                var dtFromToStr = d.Value.Split(',');
                                                // The value holds year, month, year, month; each
                                                // month is padded to two digits, so "2024,3" becomes
                                                // "2024-03", matching the yyyy-mm text that char(7)
                                                // with style 23 yields. Unlike the other cases, no
                                                // part is checked for emptiness here.
                                                filterCond = string.Format(" (convert(char(7), {1}, 23) >= '{0}' and convert(char(7), {1}, 23) <= '{2}')", (dtFromToStr[0] + "-" + dtFromToStr[1].PadLeft(2, '0')).Replace("'", "''"), fldName, (dtFromToStr[2] + "-" + dtFromToStr[3].PadLeft(2, '0')).Replace("'", "''"));
                                                ruleMsg = string.Format("[{1}] 在 [{0}] 与 [{2}] 之间", dtFromToStr[0] + "-" + dtFromToStr[1].PadLeft(2, '0'), fldName, dtFromToStr[2] + "-" + dtFromToStr[3].PadLeft(2, '0'));
                                                break;
                                            case (int)FilterTypeEnum.Radio:
                                            case (int)FilterTypeEnum.Check:
                                                var subFieldList = new List<string>();
                                                // All fields listed in FilterTableFldIds are
                                                // collected in order from the filter table; ids not
                                                // found there are skipped, which shortens
                                                // subFieldList.
                                                var tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = subComp.FilterTableId });
                                                foreach (int tblFldId in subComp.FilterTableFldIds.ToInt32Array(','))
                                                {
                                                    var subField = tableModel.FieldList.FirstOrDefault(a => a.TableFldId == tblFldId);
                                                    if (subField != null)
                                                    {
                                                        subFieldList.Add(ES_BITableBLL.GetFldName(subField));
                                                    }
                                                }

                                                // Finds each bracketed group such as "[North,Town1]"
                                                // in the value; a group is one selected option whose
                                                // comma-separated parts line up with subFieldList by
                                                // position.
                                                var regex = new System.Text.RegularExpressions.Regex(@"\[(([^,\]]\w*,?)+)\]");
                                                foreach (System.Text.RegularExpressions.Match match in regex.Matches(d.Value))
                                                {
                                                    var str = match.Groups[0].ToString().TrimStart('[');
                                                    var resultStr = str.TrimEnd(']');
                                                    var fldValues = resultStr.Split(',');
                                                    var condStr = "";
                                                    // Groups whose part count differs from the field
                                                    // count are ignored. With fields Region and City,
                                                    // "[North,Town1]" becomes " [Region] = 'North' and
                                                    // [City] = 'Town1'".
                                                    if (fldValues.Length == subFieldList.Count)
                                                    {
                                                        for (int i = 0; i < fldValues.Length; i++)
                                                        {
                                                            if (string.IsNullOrWhiteSpace(condStr))
                                                            {
                                                                condStr = string.Format(" [{0}] = '{1}'", subFieldList[i], fldValues[i].Replace("'", "''"));
                                                            }
                                                            else
                                                            {
                                                                condStr += string.Format(" and [{0}] = '{1}'", subFieldList[i], fldValues[i].Replace("'", "''"));
                                                            }
                                                        }

                                                        if (string.IsNullOrWhiteSpace(filterCond))
                                                        {
                                                            // The first matched group opens the condition in
                                                            // parentheses; later groups at 139 are appended with
                                                            // the text LangHelper returns for its key between
                                                            // them.
                                                            filterCond = " (" + condStr.Replace(",", LangHelper.GetString("/当/然/或/")) + ")";
                                                            ruleMsg = "[" + condStr + "]";
                                                        }
                                                        else
                                                        {
                                                            filterCond += " " + LangHelper.GetString("/或/") + " (" + condStr.Replace(",", LangHelper.GetString("/当/然/或/")) + ")";
                                                            ruleMsg += " " + "[" + condStr + "]";
                                                        }
                                                    }

                                                }
                                                break;
                                            // The value holds four parts forming two year-month
                                            // ranges checked on char(7); either pair may be empty,
                                            // and when both are filled they are joined with "and",
                                            // so a row must fall inside both ranges.
                                            case (int)FilterTypeEnum.Combox:
                                                var ss3 = d.Value.Split(',');
                                                if (!string.IsNullOrWhiteSpace(ss3[0]) && !string.IsNullOrWhiteSpace(ss3[1]))
                                                {
                                                    filterCond = string.Format(" '{0}' <= convert(char(7), {2}, 23) and convert(char(7), {2}, 23) <= '{1}'", ss3[0].Replace("'", "''"), ss3[1].Replace("'", "''"), fldName);
                                                    ruleMsg = string.Format(" '{0}' <= [{2}] 且  [{2}] <= '{1}'", ss3[0], ss3[1], fldName);
                                                }

                                                if (!string.IsNullOrWhiteSpace(ss3[2]) && !string.IsNullOrWhiteSpace(ss3[3]))
                                                {
                                                    if (string.IsNullOrWhiteSpace(filterCond))
                                                    {
                                                        filterCond = string.Format(" '{1}' <= convert(char(7), {0}, 23) and convert(char(7), {0}, 23) <= '{2}'", fldName, ss3[2].Replace("'", "''"), ss3[3].Replace("'", "''"));
                                                        ruleMsg = string.Format(" '{1}' <= [{0}] 且  [{0}] <= '{2}'", fldName, ss3[2], ss3[3]);
                                                    }
                                                    else
                                                    {
                                                        filterCond += string.Format(" and '{1}' <= convert(char(7), {0}, 23) and convert(char(7), {0}, 23) <= '{2}'", fldName, ss3[2].Replace("'", "''"), ss3[3].Replace("'", "''"));
                                                        ruleMsg +=  string.Format(" 且 '{1}' <= [{0}] 且  [{0}] <= '{2}'", fldName, ss3[2], ss3[3]);
                                                    }
                                                }

                                                break;
                                            default:
                                                // Continue here moves on to the next filter item
                                                // rather than leaving the switch.
                                                if(string.IsNullOrWhiteSpace(d.Value))
                                                {
                                                    continue;
                                                }
                                                // Matches rows whose field contains the value
                                                // anywhere, with the operator word taken from
                                                // LangHelper.
                                                filterCond = fldName + " " + LangHelper.GetString("like") + " '%" + d.Value.Replace("'", "''") + "%'";
                                                ruleMsg = fldName + " like '%" + d.Value.Replace("'", "''") + "%'";
                                                break;
                                        }

                                        // A filter is added only when both texts were produced.
                                        // FilterCond receives the readable rule text and RuleSpec
                                        // the SQL condition.
                                        if(!string.IsNullOrWhiteSpace(filterCond) && !string.IsNullOrWhiteSpace(ruleMsg))
                                        {
                                            component.DynamicFilter.Add(new ES_BIAnalyseFilterModel
                                            {
                                                CId = d.CId,
                                                Title = subComp.Title,
                                                FilterCond = ruleMsg,
                                                RuleSpec = filterCond
                                            });
                                        }
                                        
                                    }

                                }
                            }
                        }
                    }
                }
                
                // SQLTxt is regenerated only when at least one filter was added, so GenSQLTxt sees
                // the new DynamicFilter list.
                if (component.DynamicFilter.Count > 0)
                {
                    component.SQLTxt = GenSQLTxt(component);
                }
            }
        }

        /// <summary>
        /// Parses with NumberStyles.Float and the invariant culture, so "1e3" yields "1000" and
        /// "1,5" is rejected; the result is written back in invariant form, always with a dot as
        /// decimal separator, and null is returned when parsing fails.
        /// </summary>
        private static string ToSqlNumber(string value)
        {
            decimal number;
            if (value != null && decimal.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out number))
            {
                return number.ToString(CultureInfo.InvariantCulture);
            }
            return null;
        }

        /// <summary>
        /// 从缓存中获取用户钻取数据
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="cId"></param>
        /// <returns></returns>
        public static List<ES_BIAnalyseUserDrillDataModel> GetCacheDrillData(int userId, int cId)
        {
            // The key joins the model name, user id and component id, e.g. user 7 and component 12
            // give "ES_BIAnalyseUserDrillDataModel7-12"; the as-cast returns null when the stored
            // value is absent or of another type.
            return MiviBex.Common.PelleLio.Get("ES_BIAnalyseUserDrillDataModel" + userId + "-" + cId) as List<ES_BIAnalyseUserDrillDataModel>;
        }

        /// <summary>
        /// 缓存用户钻取数据
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="cId"></param>
        /// <param name="drillData"></param>
        public static void SetCacheDrillData(int userId, int cId, List<ES_BIAnalyseUserDrillDataModel> drillData)
        {
            // Uses the same key as GetCacheDrillData, so a later read for this user and component
            // returns this list.
            MiviBex.Common.PelleLio.Set("ES_BIAnalyseUserDrillDataModel" + userId + "-" + cId, drillData);
        }

        /// <summary>
        /// 移除缓存中的用户钻取数据
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="cId"></param>
        public static void RemoveCacheDrillData(int userId, int cId)
        {
            // Removes the entry under the same key used by the get and set helpers.
            MiviBex.Common.PelleLio.Remove("ES_BIAnalyseUserDrillDataModel" + userId + "-" + cId);
        }

        /// <summary>
        /// Keeps only the first skip drill levels: with five stored levels and skip 2, two remain;
        /// a skip of zero or less leaves an empty list.
        /// </summary>
        public static void SkipDrillFilter(ES_BIComponentModel component, int skip)
        {
            // The user id comes from the current session log, so the trim applies to that user's
            // stored list for this component.
            var sesLog = ES_SesLogBLL.GetBySesId();
            var list = GetCacheDrillData(sesLog.UserId, component.CId);
            if (list != null)
            {
                // The trimmed list is stored back so later reads return it; when nothing was
                // stored, UserDrillData is set to null.
                list = list.Take(skip).ToList();
                SetCacheDrillData(sesLog.UserId, component.CId, list);
            }

            component.UserDrillData = list;
        }
    }
}
