/*
 * Builds the model a form page is drawn from, using form properties, form data and a scenario. The
 * constructor runs _Init once: it copies the scenario's show type and layout onto the properties,
 * collects the hidden fields of single-record tables, then turns each scenario page into a
 * PageControl of ranges and charts. Ranges copy field values and UI flags from the data tables
 * into RtfControl objects, and grid ranges do so for each record. Charts copy a table into a
 * DataTable and serialize a chart option object to JSON. The properties object passed in is
 * changed in place, and the two JSON properties are read from the data object on every access.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Data;
using System.Data.Odbc;
using Newtonsoft.Json;

namespace ObmeNix.Models
{
    public class MbFormViewModel : ESBaseObj
    {
        /// <summary>
        /// Overridden auto-property; nothing in this class reads or sets it.
        /// </summary>
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        private MbFormProp m_oProp;
        private MbFormData m_oData;
        private MbScenario m_oScenario;
        /// <summary>
        /// Pages in scenario order; a page is kept only if at least one range or chart survived.
        /// </summary>
        private List<PageControl> m_oPageList;
        /// <summary>
        /// Hidden fields of single-record tables, filled by GetHiddenFlds before any page is built.
        /// </summary>
        private List<RtfControl> m_oMainFldHidden;
        /// <summary>
        /// All building happens here, so the lists must exist before _Init fills them. A failure in
        /// GetHiddenFlds leaves an object with no pages and an error set through SetErr.
        /// </summary>
        public MbFormViewModel(MbFormProp prop, MbFormData data, MbScenario scenario)
        {
            m_oPageList = new List<PageControl>();
            m_oMainFldHidden = new List<RtfControl>();
            m_oProp = prop;
            m_oData = data;
            m_oScenario = scenario;
            _Init();
        }
        public MbFormProp Prop
        {
            get { return m_oProp; }
        }
        public List<PageControl> PageList
        {
            get { return m_oPageList; }
        }
        public List<RtfControl> HiddenMainFlds
        {
            get { return m_oMainFldHidden; }
        }
        public string JsonStrEmptyRecs
        {
            get { return m_oData.JsonStrEmptyRecs(); }
        }
        public string JsonStrDtData
        {
            get { return m_oData.JsonStrDtData(); }
        }
        private void _Init()
        {
            // Scenario layout inherit falls back to the application-wide default layout.
            m_oProp.ScenarioShowType = m_oScenario.ShowType;
            // These assignments write into the caller's MbFormProp, so anyone holding that object
            // sees the scenario values.
            m_oProp.ScenarioLayout = m_oScenario.Layout;
            if (m_oProp.ScenarioLayout == Enum_ScenarioLayout.inherit)
            {
                m_oProp.ScenarioLayout = AppSetting.Current.Setting.ScenarioLayout;
            }

            // If collecting hidden fields fails, no pages are built and PageList stays empty.
            if (!GetHiddenFlds()) return;

            MakePageList();
        }

        /// <summary>
        /// Walks RtfIndex, whose key is the field id and whose value holds the table name at [0]
        /// and the field name at [1]. A field is added only if it is hidden and its table is not
        /// MultiRecords. Any exception, such as a missing table key, is passed to SetErr and gives
        /// false. Fields added before the exception stay in the list.
        /// </summary>
        private bool GetHiddenFlds()
        {
            int rtfId = 0;
            string tableName = "";
            string fldName = "";
            try
            {
                foreach (KeyValuePair<int, string[]> _item in m_oData.RtfIndex)
                {
                    rtfId = _item.Key;
                    tableName = _item.Value[0];
                    fldName = _item.Value[1];
                    if (m_oData.FormTables[tableName].GetFldUiProp(fldName).Hidden && !m_oData.FormTables[tableName].MultiRecords)
                    {
                        m_oMainFldHidden.Add(MakeHiddenFld(rtfId));
                    }
                }
            }
            catch (Exception ex)
            {
                SetErr(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds a control for record i from a field id. The table name comes from
        /// GetTableAndFldNameByRtfId, whose field name and index outputs are not used further. The
        /// name shown is the field alias, while MakeRtf uses the range item title. First throws if
        /// the table has no field with that id.
        /// </summary>
        private RtfControl MakeHiddenFld(int rtfId, int i = 0)
        {
            string fldName;
            string tableName;
            int index;
            m_oData.GetTableAndFldNameByRtfId(rtfId, out tableName, out fldName, out index);
            IESFormTable table = m_oData.FormTables[tableName];
            RtFld rtFld = table.Flds().Where(x => rtfId == x.RtfId).First();

            RtfControl oRtf = new RtfControl();
            oRtf.RtfId = rtFld.RtfId;
            oRtf.Name = rtFld.FldAlias;
            oRtf.BaseType = rtFld.BaseType;
            oRtf.SpecialBaseType = rtFld.SpecialBaseType;
            // UI properties are read for record i, so the same field can have different flags in
            // different records.
            oRtf.InputDsType = table.GetFldUiProp(rtFld.FldName, i).InputDsType;
            oRtf.Value = table.FldValue(rtFld.FldName, i);
            oRtf.Source = table.FldSource(rtFld.FldName, i);
            oRtf.TriggerAction = (table.GetFldUiProp(rtFld.FldName, i).Trigger != 0);
            oRtf.InputDsName = table.GetFldUiProp(rtFld.FldName, i).InputDsName;
            // Dropdown options are attached only for a dropdown input whose name has an entry in
            // Dropdowns; otherwise DdOptions keeps its default.
            if (!string.IsNullOrEmpty(oRtf.InputDsName) && oRtf.InputDsType == CESEnum_InputDsType.dropdown)
            {
                if (m_oData.Dropdowns.ContainsKey(oRtf.InputDsName))
                {
                    oRtf.DdOptions = m_oData.Dropdowns[oRtf.InputDsName];
                }
            }
            // Form-level ReadOnly makes every field read-only whatever the field's own setting.
            oRtf.Readonly = (m_oProp.ReadOnly || table.GetFldUiProp(rtFld.FldName, i).Readonly);
            oRtf.Required = rtFld.Required;
            oRtf.Length = rtFld.StrLen;
            oRtf.Locked = table.GetFldUiProp(rtFld.FldName, i).Locked;
            oRtf.Hidden = table.GetFldUiProp(rtFld.FldName, i).Hidden;
            oRtf.QryOnly = m_oProp.QryOnly;
            oRtf.openLinkParam = table.GetFldUiProp(rtFld.FldName, i).Link;
            return oRtf;
        }

        /// <summary>
        /// Returns false when the scenario has no pages; _Init ignores the result. PageOrder is the
        /// index in the scenario list, so dropped pages leave gaps. For example, pages 0, 1 and 2
        /// where page 1 is empty give orders 0 and 2.
        /// </summary>
        private bool MakePageList()
        {
            if (m_oScenario.PageList.Count == 0) return false;
            for (int i = 0; i < m_oScenario.PageList.Count; i++)
            {
                PageControl page = MakePage(m_oScenario.PageList[i]);
                if (page != null)
                {
                    page.PageOrder = i;
                    PageList.Add(page);
                }
            }
            return true;
        }

        /// <summary>
        /// Returns null when no range and no chart survived. Ranges are built before charts, each
        /// kept in scenario order.
        /// </summary>
        private PageControl MakePage(MbPage page)
        {
            PageControl oPage = new PageControl();
            oPage.PageTitle = page.PageTitle;
            for (int i = 0; i < page.Ranges.Count; i++)
            {
                RangeControl oRange = MakeRange(page.Ranges[i]);
                if (oRange != null)
                {
                    oPage.RangeList.Add(oRange);
                }
            }
            for (int i = 0; i < page.Charts.Count; i++)
            {
                ChartControl oChart = MakeChart(page.Charts[i]);
                if (oChart != null)
                {
                    oPage.ChartList.Add(oChart);
                }
            }
            if (oPage.RangeList.Count == 0 && oPage.ChartList.Count == 0) return null;
            return oPage;
        }

        /// <summary>
        /// Finds the chart's table through GetTableNameByRttId(chart.TabId). It creates one string
        /// column per field, named by field name, and one row per record. fieldsmap maps field id
        /// to column name; Add throws on a duplicate id.
        /// </summary>
        private ChartControl MakeChart(MbChart chart)
        {
            ChartControl oChart = new ChartControl();
            oChart.Id = chart.ChartId;
            oChart.ShowTitle = chart.ShowTitle == 1;
            oChart.Title = chart.Title;
            oChart.Type = chart.Type;
            oChart.Ind = chart.Ind;
            oChart.Style = chart.Style;
            var table = m_oData.FormTables[m_oData.GetTableNameByRttId(chart.TabId)];
            var dt = new DataTable();
            var fieldsmap = new Dictionary<int, string>();
            foreach (var f in table.Flds())
            {
                dt.Columns.Add(f.FldName);
                fieldsmap.Add(f.RtfId, f.FldName);
            }
            var list = new List<string>();
            for (int i = 0; i < table.RecordNum; i++)
            {
                // Each row's values are taken in fieldsmap.Values order, which must line up with
                // the column order added above.
                foreach (var s in fieldsmap.Values)
                {
                    list.Add(table.FldValue(s, i));
                }
                dt.Rows.Add(list.ToArray());
                list.Clear();
            }
            oChart.Option = MakeChartOption(chart, dt, fieldsmap);
            return oChart;
        }

        /// <summary>
        /// Builds the chart option JSON: a pie branch with title, legend and one pie series, and an
        /// axis branch for other types. All values are turned into strings before serializing. The
        /// title text is empty unless ShowTitle is 1.
        /// </summary>
        public static string MakeChartOption(MbChart chart, DataTable dt, Dictionary<int, string> fieldsmap)
        {
            if (chart.Type == "pie")
            {
                var series = new List<dynamic>();
                var legend = new
                {
                    data = new List<string>()
                };
                // Any Exchange other than 1 takes the per-item path below. With Exchange 1, each
                // table row becomes a slice: the name comes from the first NAME item's column and
                // the value from the first VALUE item's column. Rows (A,3) and (B,5) give slices
                // A:3 and B:5 and legend [A,B].
                if (chart.Exchange != 1)
                {
                    // With Exchange other than 1, each NAMEVALUE item becomes one slice read from
                    // the first row only; an empty table gives no slices.
                    if (dt.Rows.Count > 0)
                        series.AddRange(chart.Items.Where(t => t.Type == "NAMEVALUE").Select(t => new { name = t.Title, value = dt.Rows[0][fieldsmap[t.RtfId]].ToString() }).ToArray());
                    legend.data.AddRange(series.Select(n => (string)n.name).ToArray());
                }
                else
                {
                    var NameItem = chart.Items.Where(t => t.Type == "NAME").FirstOrDefault();
                    var ValueItem = chart.Items.Where(t => t.Type == "VALUE").FirstOrDefault();
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        var name = dt.Rows[i][fieldsmap[NameItem.RtfId]].ToString();
                        var value = dt.Rows[i][fieldsmap[ValueItem.RtfId]].ToString();
                        series.Add(new { name, value });
                        legend.data.Add(name);
                    }
                }

                var target = new
                {
                    title = new { text = chart.ShowTitle == 1 ? chart.Title : "" },
                    legend,
                    series = new List<dynamic> { new { type = "pie", data = series } }
                };
                return JsonConvert.SerializeObject(target);
            }

            var series2 = new List<dynamic>();
            var legend2 = new
            {
                data = new List<string>()
            };
            // Deferred query, run again on each enumeration. Looking up an item's id in fieldsmap
            // throws KeyNotFoundException if the field is not in the table. specialAxis is the
            // column of the first SPECIAL item, or null.
            var yAxisItems = chart.Items.Where(t => t.Type == "YAXIS").Select(t => new { title = t.Title, name = fieldsmap[t.RtfId] });
            var specialAxis = chart.Items.Where(t => t.Type == "SPECIAL").Select(t => fieldsmap[t.RtfId]).FirstOrDefault();
            // Type "line" becomes the series type "lineWarp"; every other type passes through
            // unchanged.
            var lineSingleType = chart.Type == "line" ? "lineWarp" : chart.Type;
            var xAxisData = new List<dynamic>();
            var specialAxisData = new List<string>();
            // Exchange 1 builds one series per YAXIS item, holding that column over all rows, and
            // the categories are the SPECIAL column per row. Rows Jan and Feb with items Sales and
            // Cost give series Sales [s1,s2] and Cost [c1,c2], with categories [Jan,Feb]. Without
            // a SPECIAL item the categories stay empty.
            if (chart.Exchange == 1)
            {
                foreach (var y in yAxisItems)
                {
                    legend2.data.Add(y.title);
                    var yAxisData = new List<string>();
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        yAxisData.Add(dt.Rows[i][y.name].ToString());
                    }
                    xAxisData.Add(new { name = y.title, type = lineSingleType, data = yAxisData.ToArray() });
                }
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    if (specialAxis != null)
                        specialAxisData.Add(dt.Rows[i][specialAxis].ToString());
                }
            }
            else
            {
                // Otherwise one series per row, named by its SPECIAL value or "", holding that
                // row's YAXIS values, and the categories are the YAXIS titles. The same data gives
                // series Jan [s1,c1] and Feb [s2,c2], with categories [Sales,Cost].
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    string iname = specialAxis != null ? dt.Rows[i][specialAxis].ToString() : "";
                    xAxisData.Add(new { name = iname, type = lineSingleType, data = yAxisItems.Select(t => dt.Rows[i][t.name].ToString()).ToArray() });
                    legend2.data.Add(iname);
                }
                specialAxisData.AddRange(yAxisItems.Select(t => t.title));
            }
            dynamic xAxis = new
            {
                type = "category",
                data = specialAxisData
            };
            dynamic yAxis = new
            {
                type = "value"
            };
            // For "column" the two axis objects swap, so the category axis is serialized as yAxis
            // and the value axis as xAxis.
            if (chart.Type == "column")
            {
                var temp = xAxis;
                xAxis = yAxis;
                yAxis = temp;
            }
            var target2 = new
            {
                title = new { text = chart.ShowTitle == 1 ? chart.Title : "" },
                legend = legend2,
                xAxis,
                yAxis,
                series = xAxisData.ToArray()
            };
            return JsonConvert.SerializeObject(target2);
        }

        /// <summary>
        /// Returns null for a range with nothing visible to show and for any show type not handled
        /// below. The list and simple types use TabId 0 and keep only item fields that are not
        /// hidden.
        /// </summary>
        private RangeControl MakeRange(MbRange range)
        {
            RangeControl oRange = new RangeControl();
            oRange.RangeId = range.RangeId;
            oRange.RangeShowTitle = range.RangeShowTitle == 1;
            oRange.RangeTitle = range.RangeTitle;
            oRange.ShowType = range.ShowType;
            oRange.TitleStyle = range.TitleStyle;
            switch (oRange.ShowType)
            {
                case Enum_RangeShowType.list:
                case Enum_RangeShowType.simple:
                    oRange.TabId = 0;
                    for (int i = 0; i < range.Items.Count; i++)
                    {
                        RtfControl oRtf = MakeRtf(range.Items[i]);
                        if (oRtf.Hidden) continue;
                        oRange.RtfList.Add(oRtf);
                    }
                    if (oRange.RtfList.Count == 0)
                        oRange = null;
                    break;

                // Single-detail ranges bind to the table given by TabId. They start with
                // ShowDelete from form permissions and give null when every field of the table is
                // hidden for record 0. Visible item fields come first, then every hidden field of
                // the table is appended as a hidden control.
                case Enum_RangeShowType.dtsingle:
                case Enum_RangeShowType.dtsingle2:
                    oRange.TabId = range.TabId;
                    oRange.ShowDelete = !m_oProp.ReadOnly && m_oProp.CanDeleteDetails;
                    oRange.Data = m_oData.FormTables[m_oData.GetTableNameByRttId(oRange.TabId)];
                    oRange.DtList = range.DetailList;
                    if (oRange.Data.Flds().Where(x => (!oRange.Data.GetFldUiProp(x.FldName).Hidden)).Count() == 0)
                    {
                        oRange = null;
                        break;
                    }
                    for (int i = 0; i < range.Items.Count; i++)
                    {
                        RtfControl oRtf = MakeRtf(range.Items[i]);
                        if (oRtf.Hidden) continue;
                        oRange.RtfList.Add(oRtf);
                    }
                    foreach (var item in oRange.Data.Flds().Where(x => oRange.Data.GetFldUiProp(x.FldName).Hidden))
                    {
                        oRange.RtfList.Add(MakeHiddenFld(item.RtfId));
                    }
                    // Delete stays enabled only if at least one control is both visible and
                    // unlocked.
                    oRange.ShowDelete = oRange.ShowDelete && (oRange.RtfList.Where(x => !x.Locked && !x.Hidden).Count() != 0);
                    if (oRange.RtfList.Count == 0)
                        oRange = null;
                    break;

                // Grid ranges build RtfList the same way from record 0, then build one control
                // list per record in ArrRtfList. Unlike the single-detail branch, a grid range is
                // not nulled for an empty RtfList.
                case Enum_RangeShowType.dtgrid:
                    oRange.TabId = range.TabId;
                    oRange.ShowDelete = !m_oProp.ReadOnly && m_oProp.CanDeleteDetails;
                    oRange.Data = m_oData.FormTables[m_oData.GetTableNameByRttId(oRange.TabId)];
                    oRange.AutoExpend = range.AutoExpend;
                    if (oRange.Data.Flds().Where(x => (!oRange.Data.GetFldUiProp(x.FldName).Hidden)).Count() == 0)
                    {
                        oRange = null;
                        break;
                    }
                    for (int i = 0; i < range.Items.Count; i++)
                    {
                        RtfControl oRtf = MakeRtf(range.Items[i]);
                        if (oRtf.Hidden) continue;
                        oRange.RtfList.Add(oRtf);
                    }
                    foreach (var item in oRange.Data.Flds().Where(x => oRange.Data.GetFldUiProp(x.FldName).Hidden))
                    {
                        oRange.RtfList.Add(MakeHiddenFld(item.RtfId));
                    }
                    // One slot per record; a table with zero records gives an empty array.
                    oRange.ArrRtfList = new List<RtfControl>[oRange.Data.RecordNum];
                    for (int i = 0; i < oRange.Data.RecordNum; i++)
                    {
                        List<RtfControl> list = new List<RtfControl>();
                        for (int j = 0; j < range.Items.Count; j++)
                        {
                            RtfControl oRtf = MakeRtf(range.Items[j], i);
                            if (oRtf.Hidden) continue;
                            list.Add(oRtf);
                        }
                        // Hidden checks here use record i's UI properties, so a field can be
                        // visible in one row and hidden in another.
                        foreach (var item in oRange.Data.Flds().Where(x => oRange.Data.GetFldUiProp(x.FldName, i).Hidden))
                        {
                            list.Add(MakeHiddenFld(item.RtfId, i));
                        }
                        oRange.ArrRtfList[i] = list;
                    }

                    oRange.ShowDelete = oRange.ShowDelete && (oRange.RtfList.Where(x => !x.Locked && !x.Hidden).Count() != 0);
                    break;

                default:
                    oRange = null;
                    break;
            }

            return oRange;
        }
        /// <summary>
        /// Finds the table whose RttId matches the item; First throws if none matches. The control
        /// uses the item's title and layout settings, and it adds fields that MakeHiddenFld leaves
        /// unset.
        /// </summary>
        private RtfControl MakeRtf(MbRangeItem item, int i = 0)
        {
            IESFormTable table = m_oData.FormTables.Values.Where(x => x.RttId == item.RttId).First();
            RtFld rtFld = table.Flds().Where(x => item.RtfId == x.RtfId).First();
            RtfControl oRtf = new RtfControl();
            oRtf.RtfId = rtFld.RtfId;
            oRtf.Name = item.Title;
            oRtf.BaseType = rtFld.BaseType;
            oRtf.SpecialBaseType = rtFld.SpecialBaseType;
            oRtf.InputDsType = table.GetFldUiProp(rtFld.FldName, i).InputDsType;
            oRtf.Value = table.FldValue(rtFld.FldName, i);
            oRtf.Source = table.FldSource(rtFld.FldName, i);
            oRtf.TriggerAction = (table.GetFldUiProp(rtFld.FldName, i).Trigger != 0);
            oRtf.InputDsName = table.GetFldUiProp(rtFld.FldName, i).InputDsName;
            oRtf.Style = item.Style;
            oRtf.TitleStyle = item.TitleStyle; oRtf.Attrs = item.Attrs;
            if (!string.IsNullOrEmpty(oRtf.InputDsName) && oRtf.InputDsType == CESEnum_InputDsType.dropdown)
            {
                if (m_oData.Dropdowns.ContainsKey(oRtf.InputDsName))
                {
                    oRtf.DdOptions = m_oData.Dropdowns[oRtf.InputDsName];
                }
            }
            oRtf.Readonly = (m_oProp.ReadOnly || table.GetFldUiProp(rtFld.FldName, i).Readonly);
            oRtf.Required = rtFld.Required;
            oRtf.Length = rtFld.StrLen;
            oRtf.Locked = table.GetFldUiProp(rtFld.FldName, i).Locked;
            oRtf.Hidden = table.GetFldUiProp(rtFld.FldName, i).Hidden;
            oRtf.QryOnly = m_oProp.QryOnly;
            oRtf.openLinkParam = table.GetFldUiProp(rtFld.FldName, i).Link;
            // Expand and Phone are true only when the item value is exactly 1.
            oRtf.Expand = item.Expand == 1;
            oRtf.RequiredPrompt = rtFld.RequiredPrompt;
            oRtf.MultiSelList = rtFld.MultiSelList;
            oRtf.Phone = item.Phone == 1;
            oRtf.Dvt = rtFld.UiProp.Dvt;
            oRtf.StdList = item.StdList;
            return oRtf;
        }
    }
}
