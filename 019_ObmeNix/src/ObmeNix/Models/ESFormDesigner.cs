/*
 * Loads a stored designer scenario (pages of ranges and charts) for one function and link,
 * rebuilds and saves its page list from posted JSON, and copies its pages onto another scenario.
 * The constructor must run first: it sets the connection state, the scenario repository, the
 * loaded scenario and m_iScenarioId, which SaveLayoutInfo and CopyFromDesigner depend on. GetOne
 * then loads either the link's tables or its query. SaveLayoutInfo turns the JSON into MbPage,
 * MbRange, MbChart and MbList objects. While parsing lists it rewrites placeholders in custom
 * content using the table list that GetOne filled, so GetOne has to run before SaveLayoutInfo for
 * those rewrites to take place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ObmeNix.Models
{
    public class ESFormDesigner : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        private int m_iFuncId;
        private string m_sFuncName;
        private string m_sLinkId;
        /// <summary>
        /// Chooses which source GetOne loads: Table loads the table list, and any other value loads
        /// a query.
        /// </summary>
        private Enum_MbLinkType m_iListType;
        private Enum_ScenarioType m_iScenarioType;
        private int m_iTId;
        private int m_iScenarioId;
        /// <summary>
        /// Copied from the constructor and written onto the scenario in SaveLayoutInfo; the public
        /// ScenarioShowType getter does not read this field.
        /// </summary>
        private Enum_ScenarioShowType m_iScenarioShowType;
        private Enum_ScenarioLayout m_iScenarioLayout;

        /// <summary>
        /// Filled by GetOne only for Table links; the placeholder rewrites in parseMbList read it.
        /// </summary>
        private List<RtTable> m_listRtTable;
        private cESQry m_oQryList;

        /// <summary>
        /// Null when the constructor found no stored scenario; SaveLayoutInfo then creates a new
        /// one.
        /// </summary>
        private MbScenario m_oScenario;
        private MbScenarioRepository m_oScenarioRep;
        private CESTypeConnState m_oSt;

        //属性
        public List<RtTable> TableList
        {
            get { return m_listRtTable; }
        }
        public cESQry QryList
        {
            get { return m_oQryList; }

        }
        public int FuncId
        {
            get { return m_iFuncId; }
        }
        public string FuncName
        {
            get { return m_sFuncName; }
        }
        public string LinkId
        {
            get { return m_sLinkId; }
        }
        public Enum_MbLinkType ListType
        {
            get { return m_iListType; }
        }
        public Enum_ScenarioType ScenarioType
        {
            get { return m_iScenarioType; }
        }
        public int TId
        {
            get { return m_iTId; }
        }
        public int ScenarioId
        {
            get { return m_iScenarioId; }
        }
        /// <summary>
        /// Returns an empty string while no stored scenario is loaded (id 0); otherwise returns the
        /// loaded page list serialized by Json.NET.
        /// </summary>
        public string SJson
        {
            get
            {
                if (m_iScenarioId == 0)
                    return "";
                return JsonConvert.SerializeObject(m_oScenario.PageList);
            }
        }
        /// <summary>
        /// Reports the loaded scenario's value rather than the show type passed to the constructor,
        /// and falls back to FromTop when no scenario is loaded.
        /// </summary>
        public Enum_ScenarioShowType ScenarioShowType
        {
            get
            {
                if (m_oScenario != null)
                    return m_oScenario.ShowType;
                return Enum_ScenarioShowType.FromTop;
            }
        }
        /// <summary>
        /// Like ScenarioShowType, reads the loaded scenario and falls back to H when none is
        /// loaded.
        /// </summary>
        public Enum_ScenarioLayout ScenarioLayout
        {
            get
            {
                if (m_oScenario != null)
                    return m_oScenario.Layout;
                return Enum_ScenarioLayout.H;
            }
        }

        public ESFormDesigner() { }
        public ESFormDesigner(CESTypeConnState st, int funcId, string linkId, Enum_MbLinkType linkType, Enum_ScenarioType scenarioType
            , int tId = 0, Enum_ScenarioShowType showType = Enum_ScenarioShowType.FromTop, int sId = 0, Enum_ScenarioLayout layout = default(Enum_ScenarioLayout))
        {
            this.m_iFuncId = funcId;
            this.m_sLinkId = linkId;
            this.m_iListType = linkType;
            this.m_iScenarioType = scenarioType;
            this.m_iTId = tId;
            this.m_iScenarioShowType = showType;
            this.m_iScenarioLayout = layout;

            this.m_oSt = st;
            this.m_oScenarioRep = new MbScenarioRepository(st);

            // A non-zero sId looks the scenario up directly by id. Otherwise the lookup uses the
            // link id, the scenario type and tId together.
            if (sId != 0)
            {
                this.m_oScenario = this.m_oScenarioRep.GetOne(sId);
            }
            else
            {
                this.m_oScenario = this.m_oScenarioRep.GetOne(this.m_sLinkId, this.m_iScenarioType, this.m_iTId);
            }
            // An id of 0 marks "nothing stored yet"; SaveLayoutInfo uses it to decide between
            // creating a scenario and replacing an existing one's pages.
            this.m_iScenarioId = (this.m_oScenario == null ? 0 : this.m_oScenario.ScenarioId);

            MbFuncInfoRepository funcRep = new MbFuncInfoRepository(st);
            MbFuncInfo fInfo = funcRep.GetOne(funcId);
            this.m_sFuncName = fInfo.FuncName;
        }

        /// <summary>
        /// Returns false and stores the full exception text in ErrInfo when loading fails, and true
        /// otherwise.
        /// </summary>
        public bool GetOne()
        {
            try
            {
                if (this.m_iListType == Enum_MbLinkType.Table)
                {
                    ESRtTableRepo rep = new ESRtTableRepo();
                    rep.Connect(this.m_oSt, "", "");
                    this.m_listRtTable = WebUtility.ToRtTableList(rep.GetAll(this.m_sLinkId, true,false,false));
                }
                else
                {
                    ESQryRepo rep = new ESQryRepo();
                    rep.Connect(this.m_oSt, "", "");
                    // For non-table links the link id must be an integer query id; a non-numeric
                    // id throws a FormatException, which is caught, so the method returns false.
                    this.m_oQryList = rep.GetOne(int.Parse(this.m_sLinkId), true ,0 ,false);
                }
            }
            catch (Exception ex)
            {
                this.ErrInfo.SetError(ex.ToString());
                return false;
            }
            return true;
        }

        /// <summary>
        /// Expects a top-level object whose property values are pages, each with pageTitle,
        /// pageOrder, ranges and charts; the property names themselves are ignored. A required key
        /// that is missing, or a value of the wrong type, throws, and the catch block records the
        /// message and returns false.
        /// </summary>
        public bool SaveLayoutInfo(string sJson)
        {
            try
            {
                JObject jObj = JObject.Parse(sJson);

                List<MbPage> pageList = new List<MbPage>();
                if (this.m_iScenarioId == 0)
                {
                    // A new scenario receives the function id, link id and scenario type from the
                    // constructor arguments.
                    this.m_oScenario = new MbScenario();
                    this.m_oScenario.FuncId = this.m_iFuncId;
                    this.m_oScenario.LinkId = this.m_sLinkId;
                    this.m_oScenario.ScenarioType = this.m_iScenarioType;
                    
                }
                // Show type and layout from the constructor overwrite whatever the loaded scenario
                // held.
                this.m_oScenario.ShowType = this.m_iScenarioShowType;
                this.m_oScenario.Layout = this.m_iScenarioLayout;

                foreach (KeyValuePair<string, JToken> p in jObj)
                {
                    MbPage page = new MbPage();
                    page.PageTitle = p.Value["pageTitle"].Value<string>();
                    page.PageOrder = p.Value["pageOrder"].Value<int>();
                    //遍历 Ranges
                    JObject jObjRanges = p.Value["ranges"].Value<JObject>();
                    List<MbRange> ranges = new List<MbRange>();
                    foreach (KeyValuePair<string, JToken> rangeItem in jObjRanges)
                    {
                        MbRange range = new MbRange();
                        range.RangeShowTitle = rangeItem.Value["showTitle"].Value<int>();
                        range.RangeTitle = rangeItem.Value["title"].Value<string>();
                        range.TabId = rangeItem.Value["tabId"].Value<int>();
                        range.ShowType = (Enum_RangeShowType)(rangeItem.Value["showType"].Value<int>());
                        range.RangeOrder = rangeItem.Value["order"].Value<int>();
                        // Only Grid and List ranges read detailList, parsed with the Range rewrite
                        // rules; every other show type gets a null DetailList, and the key is not
                        // read.
                        range.DetailList = (range.ShowType == Enum_RangeShowType.Grid || range.ShowType == Enum_RangeShowType.List ? this.parseMbList(rangeItem.Value["detailList"].Value<JObject>(), Enum_ListApplyTo.Range): null);
                        range.AutoExpend = rangeItem.Value["autoExpend"].Value<int>();
                        // Optional keys are read only when present, so an absent key leaves the
                        // property at its default.
                        if (rangeItem.Value["titleStyle"] != null)
                        {
                            range.TitleStyle = rangeItem.Value["titleStyle"].Value<string>();
                        }
                        //遍历 items
                        JObject jObjRangeItems = rangeItem.Value["items"].Value<JObject>();
                        List<MbRangeItem> items = new List<MbRangeItem>();
                        foreach (KeyValuePair<string, JToken> rangeSubItem in jObjRangeItems)
                        {
                            MbRangeItem subItem = new MbRangeItem();
                            // The first four characters of fldId are dropped and the rest is
                            // parsed as the field id. For example, a value whose text after those
                            // four characters is "57" gives RtfId 57. A value of four characters
                            // or fewer throws, which fails the whole save.
                            subItem.RtfId = int.Parse(rangeSubItem.Value["fldId"].Value<string>().Substring(4));
                            subItem.Title = rangeSubItem.Value["title"].Value<string>();
                            subItem.FldOrder = rangeSubItem.Value["fldOrder"].Value<int>();
                            subItem.Expand = rangeSubItem.Value["expand"].Value<int>();
                            subItem.Phone = rangeSubItem.Value["phone"].Value<int>();
                            // The standard list is parsed only when stdList exists and is an
                            // object. It is parsed in RangeItem mode with this item's RtfId, so
                            // its custom content is rewritten against that field's standard list.
                            if (rangeSubItem.Value["stdList"] != null && rangeSubItem.Value["stdList"].Value<JObject>() != null)
                            {
                                subItem.StdList = parseMbList(rangeSubItem.Value["stdList"].Value<JObject>(), Enum_ListApplyTo.RangeItem, subItem.RtfId);
                            }

                            if (rangeSubItem.Value["style"] != null)
                            {
                                subItem.Style = rangeSubItem.Value["style"].Value<string>();
                            }
                            if (rangeSubItem.Value["titleStyle"] != null)
                            {
                                subItem.TitleStyle = rangeSubItem.Value["titleStyle"].Value<string>();
                            }
                            if (rangeSubItem.Value["attrs"] != null)
                            {
                                subItem.Attrs = rangeSubItem.Value["attrs"].Value<string>();
                            }
                            items.Add(subItem);
                        }
                        range.Items = items;
                        ranges.Add(range);
                    }
                    page.Ranges = ranges;

                    //遍历 charts
                    JObject jObjCharts = p.Value["charts"].Value<JObject>();
                    List<MbChart> charts = new List<MbChart>();
                    foreach (KeyValuePair<string, JToken> chartItem in jObjCharts)
                    {
                        MbChart chart = new MbChart();
                        chart.TabId = chartItem.Value["tabId"].Value<int>();
                        chart.ShowTitle = chartItem.Value["showTitle"].Value<int>();
                        // The chart title comes from the titleShow key, not from title.
                        chart.Title = chartItem.Value["titleShow"].Value<string>();
                        chart.Type = chartItem.Value["type"].Value<string>();
                        chart.Exchange = chartItem.Value["exchange"].Value<int>();
                        chart.Style = chartItem.Value["style"].Value<string>();
                        chart.Ind = chartItem.Value["ind"].Value<int>();
                        //遍历 items
                        JObject jObjChartItems = chartItem.Value["items"].Value<JObject>();
                        List<MbChartItem> items = new List<MbChartItem>();
                        foreach (KeyValuePair<string, JToken> chartSubItem in jObjChartItems)
                        {
                            MbChartItem subItem = new MbChartItem();
                            // Chart item field ids follow the same drop-four-characters rule as
                            // range items.
                            subItem.RtfId = int.Parse(chartSubItem.Value["fldId"].Value<string>().Substring(4));
                            subItem.Title = chartSubItem.Value["titleShow"].Value<string>();
                            subItem.Type = chartSubItem.Value["type"].Value<string>();
                            items.Add(subItem);
                        }
                        chart.Items = items;
                        charts.Add(chart);
                    }
                    page.Charts = charts;

                    pageList.Add(page);
                }

                // With an existing scenario, its old pages are deleted once the posted JSON is read,
                // because the whole page list is rebuilt from it and saved in their place.
                if (this.m_iScenarioId != 0)
                {
                    m_oScenarioRep.DeletePages(this.m_oScenario.ScenarioId);
                }
                this.m_oScenario.PageList = pageList;
                if (!this.m_oScenarioRep.Save(this.m_oScenario))
                {
                    this.SetErr(this.m_oScenarioRep.ErrInfo.ErrDescription);
                    return false;
                }
            }
            catch (Exception ex)
            {
                this.SetErr(ex.Message);
                return false;
            }

            return true;
        }

        //Json到MbList 对象
        private MbList parseMbList(JObject oMbList, Enum_ListApplyTo applyTo = Enum_ListApplyTo.Range, int rtfId = 0)
        {
            MbList mbList = new MbList();
            mbList.ApplyTo = applyTo;
            mbList.ListItemMaxHeight = oMbList["maxSubRow"].Value<int>();
            MbListItem mbItem = null;
            List<MbListItem> items = new List<MbListItem>();
            foreach (var item in oMbList["items"])
            {
                mbItem = new MbListItem();
                mbItem.ListId = 0;
                mbItem.FldIndex = item.First().Value<int>("fldIndex");
                mbItem.Mode = (Enum_MbListItemMode)item.First().Value<int>("mode");
                mbItem.TabId = item.First().Value<int>("tabId");
                mbItem.FldId = item.First().Value<int>("fldId");
                mbItem.SysVar = item.First().Value<string>("sysVar");
                mbItem.ConstContent = item.First().Value<string>("constContent");
                mbItem.Color = item.First().Value<string>("color");
                mbItem.Title = item.First().Value<string>("title");
                mbItem.ShowTitle = item.First().Value<int>("showTitle") == 1;

                mbItem.FontSize = item.First().Value<int>("fontSize");
                mbItem.ShowType = (Enum_ListItemType)item.First().Value<int>("showType");
                mbItem.X = item.First().Value<int>("x");
                mbItem.Y = item.First().Value<int>("y");
                mbItem.W = item.First().Value<int>("w");
                mbItem.H = item.First().Value<int>("h");
                mbItem.PreviewContent = item.First().Value<string>("previewContent");
                mbItem.CustomContent = item.First().Value<string>("customContent");
                // Stays empty unless CustomContent has text, so an empty custom content skips both
                // rewrites.
                mbItem.CustomContentInnerSpec = "";
                if (!string.IsNullOrEmpty(mbItem.CustomContent))
                {
                    // Range-item lists rewrite placeholders against the field's standard list.
                    // Range lists rewrite them against the loaded tables.
                    if (applyTo == Enum_ListApplyTo.RangeItem)
                    {//如果是自定义Std表
                        mbItem.CustomContentInnerSpec = this.GetStdListCustomContentInnerSpec(mbItem.CustomContent, rtfId);
                    }
                    else
                    {
                        mbItem.CustomContentInnerSpec = this.GetCustomContentInnerSpec(mbItem.CustomContent);
                    }
                }

                //Grid 专用属性
                mbItem.GridTitleBold = item.First().Value<int>("gridTitleBold") == 1;
                mbItem.GridTitleColor = item.First().Value<string>("gridTitleColor");
                mbItem.GridTitleBgColor = item.First().Value<string>("gridTitleBgColor");
                mbItem.GridContentColor = item.First().Value<string>("gridContentColor");
                mbItem.GridContentBgColor = item.First().Value<string>("gridContentBgColor");
                mbItem.GridColsW = item.First().Value<string>("gridColsW");
                mbItem.AutoHeight = item.First().Value<int>("autoHeight") == 1;
                // Grid column definitions are read from gridCols only for Grid items; other show
                // types ignore that key.
                if (mbItem.ShowType == Enum_ListItemType.Grid)
                {
                    JObject jItemsGrid = item.First().Value<JObject>("gridCols");
                    foreach (KeyValuePair<string, JToken> i in jItemsGrid)
                    {
                        MbListItemGrid oMbListItemGrid = new MbListItemGrid();
                        oMbListItemGrid.FldId = i.Value["fldId"].Value<int>();
                        oMbListItemGrid.TabId = i.Value["tabId"].Value<int>();
                        oMbListItemGrid.FldIndex = i.Value["fldIndex"].Value<int>();
                        mbItem.GridCols.Add(oMbListItemGrid);
                    }
                }

                items.Add(mbItem);
            }

            mbList.Items = items;
            return mbList;
        }

        /// <summary>
        /// Replaces every ${TableName.FieldName} placeholder with ${RttId.RtfId} for each field of
        /// each table loaded by GetOne. For example, table Order with RttId 3 and field Qty with
        /// RtfId 17 turns "${Order.Qty}" into "${3.17}". With no tables loaded, the content is
        /// returned unchanged.
        /// </summary>
        private string GetCustomContentInnerSpec(string content)
        {
            if (m_listRtTable == null || m_listRtTable.Count == 0)
            {
                return content;
            }
            RtTable tbl = new RtTable();
            string tblName;
            string origin;
            
            string target;
            int rttId;
            foreach (var t in this.m_listRtTable)
            {
                tblName = t.Name;
                rttId = t.RttId;
                foreach (RtFld f in t.Flds())
                {
                    // The names are used as written, so a placeholder whose case or spacing
                    // differs from the table and field names is left as it is.
                    origin = "${" + tblName + "." + f.FldName + "}";
                    target = "${" + rttId + "." + f.RtfId + "}";
                    content = content.Replace(origin, target);
                }
            }
            return content;
        }

        /// <summary>
        /// Finds the first loaded table that has a field with the given rtfId and takes that field.
        /// It then loads the standard list named by the field's StdId and replaces each
        /// ${ListName.FieldName} with ${ListId.FldId}. When no loaded field matches, the content is
        /// returned unchanged.
        /// </summary>
        private string GetStdListCustomContentInnerSpec(string content, int rtfId)
        {
            RtFld rtf = m_listRtTable.Where(t => t.Flds().Count(f => f.RtfId == rtfId) > 0).Select(t => t.Flds().Where(f => f.RtfId == rtfId).FirstOrDefault()).FirstOrDefault();

            if (rtf == null)
            {
                return content;
            }

            ESStdListRepo sLstRep = new ESStdListRepo();
            sLstRep.Connect(this.m_oSt, "", "");
            ESStdList oSt = sLstRep.GetOne(rtf.StdId);

            
            // Walks the list's fields by index from 0 to CountListFld - 1, replacing one field's
            // placeholder per pass.
            for (int x = 0; x < oSt.CountListFld; x++)
            {
                CESType_ListFld fld = oSt.ListFld(x);
                string origin = "${" + oSt.Name + "." + fld.FldName + "}";
                content = content.Replace(origin, "${" + oSt.Id + "." + fld.FldId + "}");
            }

            return content;
        }

        /// <summary>
        /// Copies the loaded scenario's show type, layout and page list onto the scenario with id
        /// toSId, after deleting that target's existing pages. Returns false without setting an
        /// error when the target does not exist, and records the repository's error description and
        /// number when the save fails.
        /// </summary>
        public bool CopyFromDesigner(int toSId)
        {
            MbScenarioRepository rep = new MbScenarioRepository(this.m_oSt);
            MbScenario toScenario = rep.GetOne(toSId);
            if (toScenario == null)
            {
                return false;
            }
            rep.DeletePages(toScenario.ScenarioId);
            
            // Works on this designer's own scenario object: it is left with id 0 and type Copy,
            // while m_iScenarioId keeps the original id.
            ClearCopyObjectId(ref this.m_oScenario, Enum_ScenarioType.Copy);
            toScenario.ShowType = this.m_oScenario.ShowType;
            toScenario.Layout = this.m_oScenario.Layout;
            // The target keeps its own id and other settings; only show type, layout and the page
            // objects are taken from the source.
            toScenario.PageList = this.m_oScenario.PageList;

            rep = new MbScenarioRepository(this.m_oSt);
            if (!rep.Save(toScenario))
            {
                this.SetErr(rep.ErrInfo.ErrDescription, rep.ErrInfo.ErrNumber);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Sets the scenario id and tId, and the ids of every page, range, range item, standard
        /// list entry, detail list entry, chart and chart item, to 0. It also sets the scenario
        /// type to the given value. tId defaults to 0.
        /// </summary>
        private void ClearCopyObjectId(ref MbScenario scenario, Enum_ScenarioType type, int tId = 0)
        {
            scenario.ScenarioId = 0;
            scenario.ScenarioType = type;
            scenario.TId = tId;
            foreach (MbPage p in scenario.PageList)
            {
                p.PageId = 0;
                foreach (MbRange r in p.Ranges)
                {
                    r.RangeId = 0;
                    foreach (MbRangeItem i in r.Items)
                    {
                        i.ItemId = 0;
                        i.ListId = 0;
                        // Standard lists and detail lists are optional; each is null unless its
                        // range item or range defined one, so both are checked before their ids
                        // are cleared.
                        if (i.StdList != null)
                        {
                            i.StdList.ListId = 0;
                            foreach (MbInventoryItem li in i.StdList.Items)
                            {
                                li.ItemId = 0;
                            }
                        }
                    }
                    if (r.DetailList != null)
                    {
                        r.DetailList.ListId = 0;
                        foreach (MbListItem i in r.DetailList.Items)
                        {
                            i.ListItemId = 0;
                        }
                    }
                }
                foreach (MbChart c in p.Charts)
                {
                    c.ChartId = 0;
                    foreach (MbChartItem i in c.Items)
                    {
                        i.ItemId = 0;
                    }
                }
            }
        }
    }
}
