/*
 * Turns a component's query result and field definitions into what the BI front end renders.
 * GetPivotJSON builds one dictionary per table row, with HTML cells carrying drill handlers.
 * InitEChartData writes the row data and series definitions for an ECharts chart as script text.
 * GetESTemplateList turns a clicked row's values into per-table WHERE clauses and finds the
 * template records they match. All three assume that table column j and AnalyseFldList[j] describe
 * the same field, and GetPivotJSON relies on EncodeJsString for every drill id it puts into an
 * onclick handler.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Text;
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public partial class ES_BIComponentBLL
    {
        /// <summary>
        /// 转换图表表格数据为JSON格式
        /// </summary>
        public static List<Dictionary<string, object>> GetPivotJSON(DataTable table, ES_BIComponentModel component)
        {
             List<Dictionary<string, object>> listRows = new List<Dictionary<string, object>>();
             // A null table gives an empty list rather than an exception.
             if (table == null) { return listRows;}

            Dictionary<string, object> result = null;
            //循环行
            for (int i = 0; i < table.Rows.Count; i++)
            {
                // Each table row becomes one dictionary, keyed per field, whose values are HTML
                // fragments.
                result = new Dictionary<string, object>();
                // The axis value lists are rebuilt for every row and grow as the columns are read.
                // Each header cell's id therefore holds the path of values from the first row or
                // column field up to itself.
                Dictionary<int, List<string>> dicAsixName = new Dictionary<int, List<string>>();
                dicAsixName.Add((int)AnalyseAxisType.Row, new List<string>());
                dicAsixName.Add((int)AnalyseAxisType.Column, new List<string>());
                // The number of row-axis fields is used as the offset that column-axis ids carry
                // in place of 0.
                int rCount = component.AnalyseFldList.Count(push => push.Axis == ES_BIAnalyseFldBLL.AXIS_R);
                //循环字段
                for (int j = 0; j < component.AnalyseFldList.Count(); j++)
                {
                    // The field is taken by position, so the field list must be in the same order
                    // as the table's columns.
                    ES_BIAnalyseFldModel fld = component.AnalyseFldList[j];
                    //查看是否可以复用曾经的下钻信息 预生成
                    int analyseDrillId = 1;
                    if (fld.DrillId > 0 && component.UserDrillData != null)
                    {
                        IEnumerable<ES_BIAnalyseUserDrillDataModel> dms = component.UserDrillData.Where(p => p.DrillId == fld.DrillId);
                        if (dms.Count() > 0)
                        {
                            // For example, stored levels 1 and 2 for this DrillId give
                            // analyseDrillId 3.
                            analyseDrillId = dms.Max(p => p.Level) + 1;
                        }
                        ES_BIAnalyseDrillModel drill = component.AnalyseDrillList.FirstOrDefault(p => p.DrillId == fld.DrillId);
                        // && binds tighter than ||. The level becomes -1 when the drill definition
                        // is missing, or when the drill is neither type 2 nor type 3 and has no
                        // field at that level.
                        if (drill == null || drill.Type != 2 && drill.Type != 3 && drill.DrillFldList.Count <= analyseDrillId)
                        {
                            analyseDrillId = -1;
                        }
                    }

                    // DateTime columns are formatted as yyyy-MM-dd. Other values use the default
                    // conversion.
                    string cellText = table.Columns[j].DataType == typeof(DateTime) ? ConvertHelper.ToString(table.Rows[i][j], "yyyy-MM-dd") : ConvertHelper.ToString(table.Rows[i][j]);
                    string tdName = WebUtility.HtmlEncode(cellText);
                    // A level of -1 selects the "drillable" class, and any other level selects
                    // "drilled".
                    string drillClassName = analyseDrillId == -1 ? "drillable" : "drilled";

                    string finalAlias = ES_BIAnalyseFldBLL.GetFldName(component.AnalyseFldList[j]);

                    if (fld.Axis == (int)AnalyseAxisType.Row || fld.Axis == (int)AnalyseAxisType.Column)
                    {
                        // The raw, unencoded text is recorded here, so the id built below holds
                        // the actual values.
                        dicAsixName[fld.Axis].Add(cellText);//可以把横坐标或者 纬度上的 组合起来 使用
                        // For example, CId 5 with row values "East" then "Q1" gives
                        // "#table_5-for-5_East_Q1_0". A column field would end in rCount instead
                        // of 0.
                        string idjQStr = "#table_"+ component.CId +"-for-" + component.CId + "_"+  string.Join("_", dicAsixName[fld.Axis]) + "_" + (fld.Axis == (int)AnalyseAxisType.Row ? 0 : rCount)+"";

                        string titleWithId = finalAlias + "｜" + table.Rows[i][j] + " " + LangHelper.GetString("刷新数据");

                        // The id is first escaped for the JavaScript string literal and then
                        // HTML-encoded for the single-quoted attribute, so quotes and angle
                        // brackets in cell values cannot end either one.
                        tdName = "<td class='xaOther' data-tree='" + WebUtility.HtmlEncode(string.Join("_", dicAsixName[fld.Axis])) + "' onclick='drill(\"" + WebUtility.HtmlEncode(EncodeJsString(idjQStr)) + "\")' title='" + WebUtility.HtmlEncode(titleWithId) + "' data-class='" + drillClassName + "' >" + tdName + "</td>";
                        // The date-group suffix is added after the cell is built, so it changes
                        // only the dictionary key, not the cell's title.
                        if (fld.BITableField.DataField != null && fld.BITableField.DataField.BaseType == (int)EnumBI.BaseType.BaseDateTime && fld.DateGroupType > 0)
                        {
                            finalAlias += GetDateGroupTypeRazorName(fld.DateGroupType);
                        }
                    }
                    if (fld.DrillId > 0)
                    {
                        // The drill id extends the header id with the drill and level, e.g.
                        // "#table_5-for-5_East_0-for-12_1-3" for DrillId 12 at level 3.
                        string idjQStr = "#table_" + component.CId + "-for-" + component.CId + "_" + string.Join("_", dicAsixName[fld.Axis]) + "_" + (fld.Axis == (int)AnalyseAxisType.Row ? 0 : rCount) +
                            "-for-" + fld.DrillId + "_1-" + analyseDrillId + "";
                        string titleWithId = finalAlias + "｜" + table.Rows[i][j] + " " + LangHelper.GetString("向下钻取");

                        // The anchor is appended after the cell markup, and its drill call passes
                        // -1000 as a second argument.
                        tdName += "<a href='javascript:void(0);' onfocus='this.blur();' onclick='drill(\"" + WebUtility.HtmlEncode(EncodeJsString(idjQStr)) + "\" ,-1000)' title='" + WebUtility.HtmlEncode(titleWithId) + "' class='" + drillClassName + "'></a>";
                    }

                    // Value-axis cells are keyed by the table's column name. Dictionary.Add throws
                    // if two fields in a row produce the same key.
                    if (fld.Axis == (int)AnalyseAxisType.Value)
                    {
                        result.Add(table.Columns[j].ColumnName, tdName);
                    }
                    else
                    {
                        // Non-value fields are keyed by their field id and display alias, e.g.
                        // "f_7_Region_aliasf".
                        result.Add("f_" + fld.AFId +"_"+ finalAlias + "_aliasf", tdName);
                    }
                }
                listRows.Add(result);

            }

            return listRows;
        }

        private static string EncodeJsString(string value)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in value ?? "")
            {
                if (c < ' ' || c == '\\' || c == '"' || c == '\'' || c == '<' || c == '>' || c == '&' || c == '\u2028' || c == '\u2029')
                {
                    sb.Append("\\u").Append(((int)c).ToString("x4"));
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// 初始化echarts 数据
        /// </summary>
        /// <param name="component"></param>
        /// <param name="table"></param>
        /// <param name="echart"></param>
        public static void InitEChartData(ES_BIComponentModel component, DataTable table, ref ES_BIEChartModel echart)
        {
            // Any chart type not listed falls back to "bar", the same as type 4.
            string seriesType = "";
            switch (component.ChartType)
            {
                case 4:
                default:
                    seriesType = "bar";
                    break;
                case 5:
                    seriesType = "line";
                    break;
                case 6:
                    seriesType = "pie";
                    break;
                case 7:
                    seriesType = "scatter";//散点图
                    break;
                case 9:
                    seriesType = "radar";//雷达图
                    break;
                case 16:
                    seriesType = "candlestick";//k 线图
                    break;
                case 17:
                    seriesType = "bubble";//气泡图 本质上 解析 还是 scatter
                    break;
            }

            // The style value is raw script text inserted into each series object literal below,
            // so each non-empty option ends in a comma.
            string smooth = "";
            switch (component.ChartStyle)
            {
                case 1:
                    smooth = "";
                    break;
                case 2:
                    smooth = "smooth: true,";
                    break;
                case 3:
                    smooth = "";
                    break;
                case 4:
                    smooth = "areaStyle: {normal: {}},";
                    break;
                default:
                    smooth = "";
                    break;
            }

            StringBuilder sbData = new StringBuilder();
            if (component.Table != null && table != null)
            {
                // The number of leading columns that form the x axis is the column count minus the
                // calculated fields.
                int tableCount = table.Columns.Count;
                //标段
                int axisLen = tableCount - component.AnalyseFldList.Where(push => push.Axis == ES_BIAnalyseFldBLL.AXIS_CAL).Count();
                // Chart rows are written only when the non-calculated fields, sorted by OrderNum,
                // match the table's columns one for one. Otherwise Data is written without rows.
                List<ES_BIAnalyseFldModel> naseFldList = component.AnalyseFldList.Where(push => push.Axis != ES_BIAnalyseFldBLL.AXIS_CAL).OrderBy(push => push.OrderNum).ToList();
                // For example, 4 fields with 1 calculated, and 3 columns, gives axisLen 2: two
                // axis columns and one series column.
                if (naseFldList.Count == table.Columns.Count)
                {
                    for (int i = 0; i < table.Rows.Count; i++)
                    {
                        //x轴 和series的处理
                        if (i == 0)
                        {
                            // Before the first data row, a header row is written whose entries
                            // after 'data' and '__pivot_' are the series names.
                            string series = "['data','__pivot_'";

                            for (int j = 0; j < table.Columns.Count; j++)
                            {
                                string fieldName = ES_BIAnalyseFldBLL.GetFinalFldName(naseFldList[j]);

                                if (j < axisLen)
                                {
                                    // Each axis field name is appended with a "';" terminator.
                                    // Existing AsixName text is kept, so a model reused across
                                    // calls keeps earlier names.
                                    echart.AsixName =  echart.AsixName+ fieldName+"';";
                                }
                                else
                                {
                                    series += ",'" + fieldName + "'";
                                    // One series object is emitted per value column, and all of
                                    // them lay out by row.
                                    echart.Series += "{type: '" + seriesType + "',seriesLayoutBy: 'row'," + smooth + "markLine:{}},";
                                }
                            }
                            
                            sbData.AppendFormat("{0}],", series);
                        }

                        string xField = "";
                        string nsfss = "";
                        for (int j = 0; j < table.Columns.Count; j++)
                        {
                            bool isDate = table.Columns[j].DataType == typeof(DateTime);
                            string fldValue = StringHelper.ReplaceString(ConvertHelper.ToString(table.Rows[i][j], isDate ? "yyyy-MM-dd" : ""));
                            // Backslashes are doubled so the value stays intact inside the quoted
                            // script literal.
                            fldValue = fldValue.Replace("\\", "\\\\");
                            //x 轴 处理
                            if (j < axisLen)
                            {
                                // Scatter-style types (7, 9, 11, 12, 17) join axis values with
                                // "_". The others join them with "|", which the row's quoted label
                                // keeps.
                                if (component.ChartType != 7 && component.ChartType != 9 && component.ChartType != 11 && component.ChartType != 12 && component.ChartType != 17)
                                {
                                    xField += fldValue + "|";
                                }
                                else
                                {
                                    xField += fldValue + "_";
                                }
                            }
                            //seires的处理
                            else
                            {
                                // For the scatter-style types, only the first value column (j ==
                                // axisLen) is collected. Other chart types collect every value
                                // column.
                                if (component.ChartType != 7 && component.ChartType != 9 && component.ChartType != 11 && component.ChartType != 12 && component.ChartType != 17 || j <= axisLen)
                                {
                                    nsfss += "|" + fldValue;//主要是区分数值 在series 里面作为散点图的点 需要分片段
                                }
                            }
                        }

                        if (component.ChartType == 7)
                        {
                            // If the chart has no value column, the point value falls back to 0.
                            string values = nsfss.Trim(',') != "" ? nsfss.Trim(',') : "0";
                            sbData.Append("[" + string.Format("'{0}',{1}", xField.TrimEnd('-').TrimEnd('-'), values) + "],\n");
                        }
                        else
                        {
                            // For example, the values East, Q1, 12 and 30 with axisLen 2 give
                            // "['East|Q1',12,30],". Numbers are left unquoted.
                            sbData.AppendFormat("['{0}'{1}],\n", xField.TrimEnd('|'), nsfss.Replace("|", ","));//--可能数据不止一个x字段维度
                        }
                    }
                }
            }

            echart.Data = "[" + sbData.ToString().TrimEnd(',') + "]";
            // Series, like AsixName, is appended to rather than reset before it is wrapped in
            // brackets.
            echart.Series = "[" + echart.Series.TrimEnd(',') + "]";

        }
        /// <summary>
        /// 模板相关数据获取
        /// </summary>
        /// <param name="component"></param>
        /// <param name="rowData"></param>
        /// <param name="user"></param>
        /// <returns></returns>
        public static List<ES_BITemplateModel> GetESTemplateList(ES_BIComponentModel component, List<string> rowData, ES_SesLogModel user)
        {
            List<ES_BITemplateModel> result = new List<ES_BITemplateModel>();
            string errMsg = "";

            // Maps a data table id to the WHERE text built from the clicked row's values for that
            // table.
            Dictionary<int, string> tableWhereStr = new Dictionary<int, string>();
            ES_BIAnalyseFldModel fld;
            string fieldValue;

            #region 条件

            for (int i = 0; i < component.AnalyseFldList.Count(); i++)
            {
                fld = component.AnalyseFldList[i];
                // Only plain dimension fields qualify: no summing, quick calculation, formatting
                // or formula. rowData must be aligned with the field list by position, and values
                // past its end are ignored.
                if (fld.SumMode == 0
                    && fld.FastCalMode == 0
                    && fld.FormatNum == 0
                    && fld.BITableField.DataField != null
                    && fld.BITableField.SumMode == 0
                     && string.IsNullOrWhiteSpace(fld.BITableField.CalFormula)//只支持基本维度，避免表格显示的多列结果和服务器有出入
                    && i < rowData.Count
                    )
                {
                    // Single quotes are doubled so the value stays inside its SQL literal. For
                    // example, a'b becomes 'a''b'.
                    fieldValue = (rowData[i] ?? "").Replace("'", "''");
                    if (tableWhereStr.ContainsKey(fld.BITableField.DataField.DtId))
                    {
                        // Later conditions on the same table are joined with AND and use the bare
                        // field name.
                        tableWhereStr[fld.BITableField.DataField.DtId] += " AND " + fld.BITableField.DataField.FldName +
                        " = '" + fieldValue + "' ";
                    }
                    else
                    {
                        ES_DataTableModel dataTable = ES_DataTableBLL.GetList(new ES_DataTableModel() { DtId = fld.BITableField.DataField.DtId, DsId = -1 }).FirstOrDefault();
                        if (dataTable != null)
                        {
                            // The first condition for a table is qualified with the table name. If
                            // the table lookup fails, the condition is dropped, and the lookup is
                            // retried for the next field on that table.
                            tableWhereStr.Add(fld.BITableField.DataField.DtId, " " + dataTable.DtName + "." + fld.BITableField.DataField.FldName
                                +" = '" + fieldValue + "' ");
                        }
                    }
                }
            }
            #endregion

            // Templates are looked up only for matrix-type table components. Every other component
            // gets an empty list.
            if (component.Type == 3 && component.ChartType == (int)EnumBI.TableChartType.Matrix)
            {

                List<ES_BITableReNodeModel> reNodeList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel() { TableId = component.TableId });
                List<int> tmpIdList = new List<int>();
                if (reNodeList == null || reNodeList.Count == 0)
                {//没有子模板 就使用自身
                    // With no child nodes, the component's own template is used, provided it has a
                    // positive id.
                    if (component.Table.ObjId > 0)
                    {
                        tmpIdList.Add(component.Table.ObjId);
                    }
                }
                else
                {
                    // Otherwise every child node with a positive template id is used, in node
                    // order.
                    tmpIdList = reNodeList.Where(p => p.TmpId > 0).Select(p => p.TmpId).ToList();
                }

                foreach (int tmpId in tmpIdList)
                {
                    ES_TmpModel tmp = ES_TmpBLL.Get(new ES_TmpModel() { ObjId = tmpId });
                    if (tmp == null)
                        continue;
                    //设计节点存放模板DATATABLE
                    List<ES_DataTableModel> dataTableList = ES_DataTableBLL.GetList(tmpId)
                        .Where(p => p.DsId == (int)EnumBS.DsType.Design).ToList();
                    // Templates without design-type data tables are skipped.
                    if (dataTableList.Count() == 0)
                        continue;
                    foreach (ES_DataTableModel dataTable in dataTableList)
                    {
                        // Only data tables that received a condition from the clicked row are
                        // queried.
                        if (tableWhereStr.ContainsKey(dataTable.DtId))
                        {
                            string whereSql = "SELECT * FROM " + dataTable.DtName + " WHERE " + tableWhereStr[dataTable.DtId];
                            // System variables in the SQL are resolved for the current user before
                            // the query runs.
                            string sql = ES_BITableBLL.ProcSystemVar(whereSql, user);
                            DataTable records = ES_BIComponentDAL.GetTable(component.Title + component.CId, sql, ES_ApplicationBLL.GetDBName(0), user, ref errMsg);
                            //默认取第一个 准确来说 应该是最后一个 按照 英文模板
                            if (string.IsNullOrWhiteSpace(errMsg))
                            {
                                // Each template is added once, from the first of its data tables
                                // that queries without error. The first matching record supplies
                                // the ids, and they are empty when no rows match.
                                if (result.FirstOrDefault(push => push.Template.ObjId == tmp.ObjId) == null)
                                {
                                    result.Add(new ES_BITemplateModel()
                                    {
                                        ExcelServerRCID = records.Rows.Count > 0 ? ConvertHelper.ToString(records.Rows[0]["_RecID"]) : "",
                                        ExcelServerWIID = records.Rows.Count > 0 ? ConvertHelper.ToString(records.Rows[0]["_WorkITemID"]) : "",
                                        ExcelServerRTID = tmp.RtId,
                                        Template = tmp
                                    });
                                }
                            }
                        }
                    }
                }
            }

            // The list is empty when the component is not a matrix table or no template record was
            // found.
            return result;
        }
    }
}
