/*
 * Builds one SQL SELECT string for a BI chart component from its analysis fields, its filters and
 * its chart type. It first merges the static, dynamic, drill and linkage filter rule specs into
 * one condition. It then walks the analysis fields to fill the select list and the group by and
 * order by clauses, aggregating value-axis fields by their sum mode. If CondHasSumMode finds
 * aggregation in the condition, the condition is moved into a HAVING clause. Value fields with a
 * fast-calculation mode add fragments keyed by field id; when any exist, the base query becomes
 * subquery "a" under an outer select that uses those fragments and joins.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;

namespace MiviBex.BLL
{
    public partial class ES_BIComponentBLL
    {
        /// <summary>
        /// 根据图表分析指标参数生成sql
        /// </summary>
        /// <param name="component"></param>
        /// <returns></returns>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string GenSQLTxt(ES_BIComponentModel component)
        {
            // A null or empty field list returns an empty string rather than null, and no other
            // part of the component is read.
            if (component.AnalyseFldList == null || component.AnalyseFldList.Count == 0)
            {
                return "";
            }

            string fields = "";
            string orderbys = "";
            List<string> partitionbys = new List<string>();
            List<string> csqlgroup = new List<string>();
            string groupbys = "";

            // The component table's data view becomes a derived table aliased dt, so every column
            // below is written as "dt." plus the column name; the same text is passed to
            // GenMedianSql for median subqueries.
            string view = " from (" + component.Table.DataView + ") dt" ;
            // The static analysis filter's RuleSpec seeds the condition; a null filter starts it
            // empty.
            string condition = component.AnalyseFilter == null ? "" : component.AnalyseFilter.RuleSpec;
            if (component.DynamicFilter != null)
            {
                // Each dynamic filter is ANDed onto the condition, e.g. "a=1" with a dynamic rule
                // "b=2" gives "a=1 and b=2 "; when the condition is still blank the rule simply
                // replaces it.
                foreach (ES_BIAnalyseFilterModel r in component.DynamicFilter)
                {
                    if (!string.IsNullOrWhiteSpace(condition))
                    {
                        condition += " and " + r.RuleSpec + " ";
                    }
                    else
                    {
                        condition = r.RuleSpec;
                    }
                }
            }
            // A DrillFilter list, even an empty one, replaces the per-field drill settings: its
            // rules are ANDed in and the else branch, which reads each field's BIAnalyseDrill, is
            // skipped.
            if (component.DrillFilter != null)//钻取
            {
                foreach (ES_BIAnalyseFilterModel r in component.DrillFilter)
                {
                    if (!string.IsNullOrWhiteSpace(condition))
                    {
                        condition += " and " + r.RuleSpec + "";
                    }
                    else
                    {
                        condition = r.RuleSpec;
                    }
                }
            }
            else
            {
                // Only fields whose BIAnalyseDrill has Type 2 or 3 add a condition here; every
                // other field and drill type leaves the condition unchanged.
                foreach (ES_BIAnalyseFldModel fld in component.AnalyseFldList)
                {
                    string fldName = "dt." + ES_BITableBLL.GetFldName(fld.BITableField) + "";
                    if (fld.BIAnalyseDrill != null)
                    {
                        if (fld.BIAnalyseDrill.Type == 2)
                        {
                            // Type 2 compares the field to only the first integer in CodeRange,
                            // e.g. CodeRange "5,7" gives "dt.X=5".
                            int codeIndex = fld.BIAnalyseDrill.CodeRange.ToIntArray(',')[0];
                            if (!string.IsNullOrWhiteSpace(condition))
                            {
                                condition = condition + " and " + fldName + "=" + codeIndex;
                            }
                            else
                            {
                                condition = " " + fldName + "=" + codeIndex;
                            }
                        }
                        else if (fld.BIAnalyseDrill.Type == 3)
                        {
                            // Type 3 switches to the table field flagged IsMapDim whose
                            // MapDimFldId equals the drill's DimDetailId; when no such field
                            // exists, no condition is added.
                            ES_BITableFieldModel mapFld = component.Table.FieldList.FirstOrDefault(item => item.IsMapDim == true && item.MapDimFldId == fld.BIAnalyseDrill.DimDetailId);
                            if (mapFld != null)
                            {
                                fldName = "dt." + ES_BITableBLL.GetFldName(mapFld) + "";
                                // CodeRange is parsed to integers and joined again, so "3,4"
                                // yields "(dt.M in (3,4) or dt.M='')", which also keeps rows whose
                                // mapped value is an empty string.
                                string codeRange = string.Join(",", fld.BIAnalyseDrill.CodeRange.ToIntArray(','));
                                if (!string.IsNullOrWhiteSpace(condition))
                                {
                                    condition = condition + " and (" + fldName + " in (" + codeRange + ") or " + fldName + "='')";
                                }
                                else
                                {
                                    condition = " (" + fldName + " in (" + codeRange + ") or " + fldName + "='')";
                                }
                            }
                        }
                    }

                }
            }

            //联动
            if (component.LinkageFilter != null)
            {
                // Linkage rules with a blank RuleSpec are skipped; the rest are ANDed after any
                // drill conditions.
                foreach (ES_BIAnalyseFilterModel r in component.LinkageFilter)
                {
                    if (!string.IsNullOrWhiteSpace(r.RuleSpec))
                    {
                        if (!string.IsNullOrWhiteSpace(condition))
                        {
                            condition = condition + " and " + r.RuleSpec + "";
                        }
                        else
                        {
                            condition = r.RuleSpec;
                        }
                    }
                }
            }
            if (!string.IsNullOrWhiteSpace(condition))
            {
                // The prefix " where " is exactly six characters, and the HAVING rewrite further
                // down depends on that when it strips the prefix with Substring(6).
                condition = " where " + condition + " ";
            }
            // tsqls maps a value field's AFId to its fast-calculation fragment; Dictionary.Add
            // throws on a repeated key, so fast-calculated value fields must have distinct AFIds.
            Dictionary<int, string> tsqls = new Dictionary<int, string>();
            // fastFld, the first field with any fast-calculation mode, serves as the reference
            // field for modes 1 to 4 and is left out of the fastCal column and join lists.
            ES_BIAnalyseFldModel fastFld = component.AnalyseFldList.FirstOrDefault(item1 => item1.FastCalMode > 0 );
            FastCalModel fastCal = new FastCalModel();
            // A positive result means the condition contains an aggregate, so the filter must go
            // into HAVING and, for chart type 3, grouping must be added.
            int HasSumMode = ES_BITableBLL.CondHasSumMode(condition.ToUpper(), 0);
            // Chart type 3 uses only non-value-axis fields, sorted by Axis, as select columns and
            // sort keys; value fields and fast modes are not handled here, so tsqls stays empty
            // and ordering goes straight onto the base query.
            if (component.ChartType == 3)//速度表
            {
                foreach (var fld in component.AnalyseFldList.Where(r1 => r1.Axis != (int)AnalyseAxisType.Value).OrderBy(item => item.Axis))
                {
                    var fldName = ES_BIAnalyseFldBLL.GetFldName(fld);
                    string orderField = "dt." + ES_BITableBLL.GetFldName(fld.BITableField) + "";
                    // A date-typed column (BaseType 3) with a DateGroupType is replaced by the
                    // grouping expression from GetDataGroupTypeClause before use.
                    if (fld.DateGroupType > 0 && fld.BITableField.DataField.BaseType == 3)
                    {
                        orderField = GetDataGroupTypeClause(orderField, fld.DateGroupType);
                    }
                    if (fld.BITableField != null)
                    {
                        fields = fields + orderField + " " + fldName + ",";
                        if (fld.OrderType == 1 || fld.OrderType == 2)
                        {
                            // OrderType 1 sorts descending and 2 ascending; any other value adds
                            // no sort key.
                            orderbys = orderbys + orderField + (fld.OrderType == 1 ? " desc," : " asc,");
                        }
                        // In this branch columns are grouped only when the condition holds an
                        // aggregate, because HAVING needs a GROUP BY.
                        if (HasSumMode > 0)
                        {
                            groupbys = groupbys + orderField + ",";
                            csqlgroup.Add(orderField);
                        }
                    }
                }
            }
            else
            {
                List<ES_BIAnalyseFldModel> AnalyseFld = component.AnalyseFldList;
                // Chart type 2 keeps the field list in its own order; all other types sort by
                // Axis, and LINQ OrderBy is stable, so fields sharing an Axis keep their list
                // order.
                if(component.ChartType != 2){
                  AnalyseFld = component.AnalyseFldList.OrderBy(item => item.Axis).ToList();
                }
                
                foreach (ES_BIAnalyseFldModel fld in AnalyseFld)
                {
                    var fldName = ES_BIAnalyseFldBLL.GetFldName(fld);
                    string orderField = "dt."+ES_BITableBLL.GetFldName(fld.BITableField)+"";
                    string groupExpStr = orderField;
                    string groupName = fldName;
                    // Date grouping returns an expression plus a time suffix through the ref
                    // argument; the suffix is appended to the alias, and the combined alias is
                    // recorded in partitionbys for the window-style fast modes.
                    if (fld.DateGroupType > 0 && fld.BITableField != null && fld.BITableField.DataField.BaseType == 3)
                    {
                        //按时间分组，要加其他时间分量
                        string timeGroupName = "";
                        groupExpStr = GetDataGroupTypeClause(orderField, fld.DateGroupType, ref timeGroupName);
                        groupName = fldName + timeGroupName;
                        // orderField now carries "expression alias" for the select list, while the
                        // sort key uses the bare expression.
                        orderField = groupExpStr+" " + groupName + "";
                        partitionbys.Add(groupName.Trim());
                        if (fld.OrderType == 1 || fld.OrderType == 2)
                        {
                            orderbys = orderbys + groupExpStr + (fld.OrderType == 1 ? " desc," : " asc,");
                        }
                        
                    }
                    else
                    {
                        if (fld.OrderType == 1 || fld.OrderType == 2)
                        {
                            if (fld.Axis != (int)AnalyseAxisType.Value)
                            {
                                orderbys = orderbys + orderField + (fld.OrderType == 1 ? " desc," : " asc,");
                            }
                        }
                        
                        // A plain dimension column is recorded in partitionbys without its "dt."
                        // prefix and then gets its alias appended for the select list.
                        if (fld.Axis != (int)AnalyseAxisType.Value)
                        {
                            partitionbys.Add(orderField.Replace("dt.", "").Trim());
                            orderField = orderField + " " + groupName + "";
                        }
                    }

                    if (fld.Axis != (int)AnalyseAxisType.Value && fld.BITableField != null)
                    {
                        // A select item already present, by substring match, gets "-1" up to "-99"
                        // inserted before its closing quote, e.g. "dt.a 'X'" becomes "dt.a 'X-1'";
                        // this assumes the alias ends in a single quote, and if all 99 suffixes
                        // are taken the item is used unchanged.
                        if (fields.Contains(orderField))
                        {
                            for (int l = 1; l < 100; l++)
                            {
                                if (!fields.Contains(orderField.TrimEnd('\'') + "-" + l + "'"))
                                {
                                    orderField = orderField.TrimEnd('\'') + "-" + l + "'";
                                    break;
                                }
                            }
                        }
                        fields = fields + orderField + ",";
                        // Outside chart type 3 every dimension is grouped regardless of
                        // HasSumMode; csqlgroup gets the same expression so later median
                        // subqueries can group by it.
                        groupbys = groupbys + groupExpStr + ",";
                        csqlgroup.Add(groupExpStr);
                        // When a reference field exists, the other dimensions are copied into
                        // fastCal without the "dt." prefix; the join text is filled in with each
                        // value field's AFId when it is used.
                        if (fastFld != null && fastFld.AFId != fld.AFId)
                        {
                            fastCal.Fields = fastCal.Fields + orderField.Replace("dt.", "") + ",";
                            fastCal.Groupbys = fastCal.Groupbys + groupExpStr.Replace("dt.", "") + ",";
                            fastCal.Joins = fastCal.Joins + "left join (select " + groupName.Replace("dt.", "")
                               + "," + orderField.CutString(" as v1").Replace("dt.", "")
                               .Trim('\'').Replace("`", "")
                               + "";
                        }
                    }


                    // Value-axis fields with a negative SumMode are left out; the rest need a
                    // table field unless SumMode is 8, which can run on "*".
                    if (fld.Axis == (int)AnalyseAxisType.Value && fld.SumMode >= 0)
                    {
                        if (fld.BITableField != null||fld.SumMode == 8)
                        {
                            string sumfns = "";
                            string exp = "";
                            if (fastFld == null && fld.FastCalMode > 0 && fld.FastCalMode < 5)
                            {
                                exp = " " + GetSumModeName(fldName, fld.SumMode) + "";
                            }
                            else
                            {
                                // Sum modes map to SQL as follows: 2 count, 3 sum, 4 avg, 5
                                // median, 6 max, 7 min, 8 rule(), anything else sum. sumfns is the
                                // aggregate text later passed as argument {2} to the
                                // fast-calculation template.
                                switch (fld.SumMode)
                                {
                                    case 2:
                                        exp = "count(" + orderField + ") " + GetSumModeName(fldName, 2) + "";
                                        sumfns = ",sum({0})";
                                        break;
                                    case 3:
                                        exp = "sum(" + orderField + ") " + GetSumModeName(fldName, 3) + "";
                                        sumfns = ",sum({0})";
                                        break;
                                    case 4:
                                        exp = "avg(" + orderField + ") " + GetSumModeName(fldName, 4) + "";
                                        sumfns = ",sum({0})";
                                        break;
                                    case 5:
                                        {
                                            // The median subquery is grouped by csqlgroup as it
                                            // stands now, so only dimensions processed before this
                                            // field are included; the Axis sort usually puts
                                            // dimensions first.
                                            exp = ES_BITableBLL.GenMedianSql(csqlgroup, orderField, view) + " " + GetSumModeName(fldName, 5) + "";
                                            sumfns = "";
                                            break;

                                        }
                                    case 6:
                                        exp = "max(" + orderField + ") " + GetSumModeName(fldName, 6) + "";
                                        break;
                                    case 7:
                                        exp = "min(" + orderField + ") " + GetSumModeName(fldName, 7) + "";
                                        break;
                                    case 8:
                                        exp = "rule(" + (fld.TableFldId == -1 ? "*" : orderField) + ",'" + fldName + "')";
                                        sumfns = "";
                                        break;
                                    default:
                                        exp = "sum(" + orderField + ") " + GetSumModeName(fldName, 1) + "";
                                        sumfns = ",sum({0})";
                                        break;
                                }
                            }
                            // Aggregate columns get the same "-n" alias suffixing as dimensions so
                            // that repeated measures do not clash.
                            if (fields.Contains(exp))
                            {
                                for (int l = 1; l < 100; l++)
                                {
                                    if (!fields.Contains(exp.TrimEnd('\'') + "-" + l + "'"))
                                    {
                                        exp = exp.TrimEnd('\'') + "-" + l + "'";
                                        break;
                                    }
                                }
                            }
                            fields = fields + exp + ",";
                            // Modes 1 to 4 depend on a date-typed reference field, modes 5 to 8
                            // build a fragment from partitionbys, and modes 9 and 10 build a
                            // simpler fragment; any other mode adds nothing to tsqls.
                            if (fld.FastCalMode > 0)
                            {
                                if (fld.FastCalMode > 0 && fld.FastCalMode < 5 && fastFld != null)
                                {
                                    if (fastFld.BITableField.DataField.BaseType == 3)
                                    {
                                        string fastSql = "";
                                        if (fld.SumMode == 8)
                                        {
                                            if (fld.TableFldId == -1)
                                            {
                                                fastSql = fastSql.Replace("{3}", "*");
                                            }
                                            else
                                            {
                                                fastSql = fastSql.Replace("{2}", "");
                                            }
                                        }
                                        string fastFld1 = "";
                                        var fldfName = fastFld.BITableField.DataField.FldName;
                                        // For modes 1 and 2 the reference column is formatted with
                                        // MySQL date_format by its DateGroupType: 6 and 5 to
                                        // minutes, 4 to hours, 2 to days, 1 to months, and 3 uses
                                        // the raw column.
                                        if (fld.FastCalMode == 1 || fld.FastCalMode == 2)
                                        {
                                            var fldgName = @" 
                                    case when {0}=16 then date_format({1},'%Y-%m-%d %H:%i')
                                            when {0}=13 then date_format({1},'%Y-%m-%d %H:%i')
                                            when {0}=4 then date_format({1},'%Y-%m-%d %H')
                                            when {0}=7 then date_format({1},'%Y-%m-%d')
                                            when {0}=10 then date_format({1},'%Y-%m')
                                    end ";
                                            if (fastFld.DateGroupType == 6)
                                            {
                                                fastFld1 = string.Format(fldgName, 16, fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 5)
                                            {
                                                fastFld1 = string.Format(fldgName, 13, fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 4)
                                            {
                                                fastFld1 = string.Format(fldgName, 4, fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 3)
                                            {
                                                fastFld1 = string.Format("{0}", fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 2)
                                            {
                                                fastFld1 = string.Format(fldgName, 7, fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 1)
                                            {
                                                fastFld1 = string.Format(fldgName, 10, fldfName);
                                            }
                                        }
                                        else if (fld.FastCalMode == 3 || fld.FastCalMode == 4)
                                        {
                                            // Modes 3 and 4 take the max of the formatted
                                            // reference column instead, with 6 and 4 formatted to
                                            // hours, 5 to minutes, 2 to days and 1 to months; type
                                            // 3 is max of the raw column.
                                            var fldgNamee = @" 
                                    case when {0}=16 or {0}=13 or {0}=4 or {0}=7 or {0}=10 then max(date_format({2}, '{1}'))
                                    end ";
                                            if (fastFld.DateGroupType == 6)
                                            {
                                                fastFld1 = string.Format(fldgNamee, 16, "%Y-%m-%d %H", fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 5)
                                            {
                                                fastFld1 = string.Format(fldgNamee, 13, "%Y-%m-%d %H:%i", fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 4)
                                            {
                                                fastFld1 = string.Format(fldgNamee, 4, "%Y-%m-%d %H", fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 3)
                                            {
                                                fastFld1 = string.Format("max({0})", fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 2)
                                            {
                                                fastFld1 = string.Format(fldgNamee, 7, "%Y-%m-%d", fldfName);
                                            }
                                            else if (fastFld.DateGroupType == 1)
                                            {
                                                fastFld1 = string.Format(fldgNamee, 10, "%Y-%m", fldfName);
                                            }
                                        }
                                        // Template arguments are {0} other dimension columns, {1}
                                        // reference expression, {2} sumfns, {3} the measure
                                        // without "dt.", {4} the data view, {5} dimension
                                        // groupings, {6} AFId, {7} the reference date-group name
                                        // and {8} the joins formatted with AFId.
                                        tsqls.Add(fld.AFId, string.Format(fastSql, fastCal.Fields, fastFld1, sumfns, orderField.Replace("dt.", ""), component.Table.DataView, fastCal.Groupbys, fld.AFId, GetDateGroupTypeName(fastFld), String.Format(fastCal.Joins, fld.AFId)));
                                    }
                                }
                                else if (fld.FastCalMode > 4 && fld.FastCalMode < 9)
                                {
                                    // The fragment starts with a case on the measure's alias and
                                    // keeps a {0} placeholder, which receives the whole base query
                                    // when the outer select is built.
                                    string sumname = fld.SumMode == 8 ? fldName : GetSumModeName(fldName, fld.SumMode);
                                    string sumfld = @"(case when " + sumname + ">{0}";
                                    string fastFlds = "";
                                    List<string> part = new List<string>();
                                    part = partitionbys.ToList();
                                    // Modes 5 and 6 drop the last partition column, so with
                                    // partitions [region, month] they use only "region,"; modes 7
                                    // and 8 use no partition list at all.
                                    if (fld.FastCalMode == 5 || fld.FastCalMode == 6)
                                    {
                                        if (part.Count > 0)
                                        {
                                            part.RemoveAt(part.Count - 1);
                                        }
                                    }
                                    fastFlds = part.Aggregate(fastFlds, (current, item) => current + item + ",");
                                    switch (fld.FastCalMode)
                                    {
                                        case 5:
                                            sumfld = sumfld + fastFlds + "" + sumname + "" + sumname + "" + sumname + GetFastCalModeName(fld) + "";
                                            break;
                                        case 6:
                                            sumfld = sumfld + fastFlds + "" + sumname + "" + sumname + "" + sumname + GetFastCalModeName(fld) + "";
                                            break;
                                        case 7:
                                            sumfld = sumfld + "" + sumname + "" + sumname + "" + sumname + GetFastCalModeName(fld) + "";
                                            break;
                                        case 8:
                                            sumfld = sumfld + "" + sumname + "" + sumname + "" + sumname + GetFastCalModeName(fld) + "";
                                            break;
                                    }

                                    tsqls.Add(fld.AFId, sumfld);

                                }
                                else if (fld.FastCalMode == 9 || fld.FastCalMode == 10)
                                {
                                    // Modes 9 and 10 work on the measure's alias; mode 10 drops
                                    // the innermost partition column and appends a where clause
                                    // made of the rest followed by "1=1".
                                    string sumfld = fld.SumMode == 8 ? fldName : GetSumModeName(fldName, fld.SumMode);
                                    string fastSql = "" + sumfld + "" + sumfld + "" + sumfld + "";
                                    if (fld.FastCalMode == 10)
                                    {
                                        string fastFlds = "";
                                        List<string> part = new List<string>();
                                        part = partitionbys.ToList();
                                        if (part.Count > 0)
                                        {
                                            part.RemoveAt(part.Count - 1);
                                        }
                                        fastFlds = part.Aggregate(fastFlds, (current, item) => current + item + ",");
                                        fastSql = fastSql + "where " + fastFlds + " 1=1 ";
                                    }
                                    fastSql = fastSql + "" + sumfld + GetFastCalModeName(fld) + "";
                                    tsqls.Add(fld.AFId, fastSql);
                                }
                            }
                        }
                    }
                }
            }
            // Keywords are added only when the clauses are non-blank, and the trailing comma left
            // by the concatenation loops is trimmed.
            if (!string.IsNullOrWhiteSpace(groupbys)) groupbys = " group by " + groupbys.TrimEnd(',');
            if (!string.IsNullOrWhiteSpace(orderbys)) orderbys = " order by " + orderbys.TrimEnd(',');
            string sql = "select " + fields.TrimEnd(',') + "" + view + condition + groupbys;
            if (HasSumMode > 0)
            {
                // The condition is " where X ", so Substring(6) removes " where" and keeps the
                // leading space, e.g. " where sum(a)>1 " becomes " having sum(a)>1 ".
                string csqlCondition = string.IsNullOrWhiteSpace(condition) ? "" : " having" + condition.Substring(6);
                sql = "select " + fields.TrimEnd(',') + "" + view + groupbys + csqlCondition;
            }
            // Without fast fragments the base query carries the sort; otherwise sorting moves to
            // the outer query, because ordering inside the subquery would not decide the final
            // order.
            if (tsqls.Count == 0)
            {
                sql += orderbys;
            }
            if (tsqls.Count > 0)
            {
                // Columns and sort keys are rebuilt for the outer query, which refers to the inner
                // query's aliases and not to dt columns.
                fields = "";
                orderbys = "";
                string fastJoins = "";
                // Fields are ordered by AFId and, except for chart type 2, then reordered by Axis;
                // OrderBy is stable, so AFId order survives within each Axis.
                IOrderedEnumerable<ES_BIAnalyseFldModel> AnalyseFlds = component.AnalyseFldList.OrderBy(item => item.AFId);
                if (component.ChartType != 2)
                {
                    AnalyseFlds = AnalyseFlds.OrderBy(item => item.Axis);
                }
                foreach (ES_BIAnalyseFldModel fld in AnalyseFlds)
                {
                    string fldName = ES_BIAnalyseFldBLL.GetFldName(fld);
                    // Date-grouped dimensions are referenced by GetDateGroupTypeName, which must
                    // match the alias the inner query gave them.
                    string groupName = fld.DateGroupType > 0 && fld.BITableField != null && fld.BITableField.DataField.BaseType == 3 ? GetDateGroupTypeName(fld) : fldName;
                    if (fld.Axis != (int)AnalyseAxisType.Value && fld.BITableField != null)
                    {
                        // Dimension aliases are wrapped in single quotes unless they already start
                        // with one.
                        if (!groupName.Trim().StartsWith("'"))
                        {
                            groupName = "'" + groupName.Trim() + "'";
                        }
                        fields = fields + groupName + ",";
                        if (fld.OrderType == 1 || fld.OrderType == 2)
                        {
                            orderbys = orderbys + groupName + (fld.OrderType == 1 ? " desc," : " asc,");
                        }
                    }
                    if (fld.Axis == (int)AnalyseAxisType.Value && fld.SumMode >= 0)
                    {
                        if (fld.BITableField != null || fld.SumMode == 8)
                        {
                            if (tsqls.ContainsKey(fld.AFId))
                            {
                                // Modes 1 to 4 select the joined fast-calculation value, and their
                                // fragment is added to the join list placed after subquery "a".
                                if (fld.FastCalMode > 0 && fld.FastCalMode < 5)
                                {
                                    fldName = fld.SumMode == 8 ? fldName : GetSumModeName(fldName, fld.SumMode);
                                    if (fld.FastCalMode == 2 || fld.FastCalMode == 4)
                                    {
                                        fields = fields + "" + fldName + "" + fld.AFId + "" + fld.AFId + "" + fldName + GetFastCalModeName(fld) + ",";
                                    }
                                    else
                                    {
                                        fields = fields + "" + fld.AFId + "" + fldName + GetFastCalModeName(fld) + ",";
                                    }
                                    fastJoins += tsqls[fld.AFId];
                                }
                                else if (fld.FastCalMode > 4 || fld.FastCalMode < 11)
                                {
                                    // The fragment's {0} placeholder receives the whole base query
                                    // text, so it can compare against or aggregate over that
                                    // result.
                                    fields = fields + string.Format(tsqls[fld.AFId], sql) + ",";
                                    // Modes 5 and 7 force descending order and 6 and 8 ascending
                                    // order by writing OrderType on the caller's field object, and
                                    // that change remains after the method returns.
                                    if (fld.FastCalMode == 5 || fld.FastCalMode == 7)
                                    {
                                        fld.OrderType = 1;
                                    }
                                    if (fld.FastCalMode == 6 || fld.FastCalMode == 8)
                                    {
                                        fld.OrderType = 2;
                                    }
                                    if (fld.OrderType == 1 || fld.OrderType == 2)
                                    {
                                        // The sort key is the text after the last " as " in the
                                        // fragment, which is taken to be its alias.
                                        int aliasIndex = tsqls[fld.AFId].LastIndexOf(" as ") + 4;
                                        orderbys = orderbys + tsqls[fld.AFId].Substring(aliasIndex, tsqls[fld.AFId].Length - aliasIndex) + (fld.OrderType == 1 ? " desc," : " asc,");
                                    }
                                }
                            }
                            else
                            {
                                // Value fields without a fragment are selected by the aggregate
                                // alias the inner query gave them.
                                fields = fields + "" + (fld.SumMode == 8 ? fldName : GetSumModeName(fldName, fld.SumMode)) + ",";
                            }
                        }
                    }
                }
                fields = fields.TrimEnd(',');
                if (!string.IsNullOrWhiteSpace(orderbys))
                {
                    orderbys = " order by " + orderbys.TrimEnd(',');
                }
                // The final form is "select outer columns from (base query) a", followed by any
                // fast-calculation joins and then the outer order by.
                sql = "select " + fields + " from (" + sql + ") a " + fastJoins + orderbys;
            }
            // The result is either the base query or the wrapped outer query; an empty string
            // comes only from the early exit.
            return sql;
        }
    }
}
