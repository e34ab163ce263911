/*
 * Builds the client-side description of report charts and form layouts from stored definitions.
 * GetChartList reads a stored chart XML and maps each chart's row or column range to report fields
 * through GetRtFlds, giving one anonymous object per chart. MbRanges2LayoutParts turns each form
 * range into a Layout.Part: MbRangItem2PartItem converts every item, and MbRange2LayoutPart fills
 * in the range settings on top of the defaults from NewLayoutPart. One trigger list from the
 * caller is shared by all items and collects their dynamic-layout triggers for the given workflow
 * id. Small helpers turn an XML range node, a color or a field's dropdown source into plain
 * values.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.Web.Mvc;
using ESBasic;
using System.Web;
using EsWeb.Models;
using System.Xml;
using System.Collections;

namespace EsWeb.Controllers
{
    public partial class MbFuncController : MbFormBaseController
    {
        #region 图表

        /// <summary>
        /// Picks the fields of every given table that fall inside the range on an XML node, adding
        /// them table by table in table order.
        /// </summary>
        public ESRtFields GetRtFlds(XmlNode node, ESRtTables rtts)
        {
            // A missing attribute counts as 0, so a node without r1 and r2 falls through to the
            // column test.
            var r1 = Util.GetAttributeInt(node, "r1", 0);
            var r2 = Util.GetAttributeInt(node, "r2", 0);
            var c1 = Util.GetAttributeInt(node, "c1", 0);
            var c2 = Util.GetAttributeInt(node, "c2", 0);
            var flds = new ESRtFields();
            foreach (var rtt in rtts)
            {
                // A proper row span means a row range, matched on Rf; otherwise the range is read
                // as columns and matched on Cf. Both bounds are inclusive. For example, r1=2 and
                // r2=5 keeps fields with Rf 2, 3, 4 or 5, while r1=r2=0 with c1=1 and c2=3 keeps
                // fields with Cf 1 to 3.
                if (r1 < r2)
                {
                    flds.AddRange(rtt.Fields.Where(fld => fld.Rf >= r1 && fld.Rf <= r2));
                }
                else
                {
                    flds.AddRange(rtt.Fields.Where(fld => fld.Cf >= c1 && fld.Cf <= c2));
                }
            }
            return flds;
        }

        /// <summary>
        /// Returns an empty list when the report has no stored CSS text or no charts under
        /// WebContent/charts; otherwise it returns one entry per chart element, numbered from 1.
        /// </summary>
        public List<object> GetChartList(string rtId, ESRtTables rtts)
        {
            var charts = new List<object>();
            var repoCss = new cTmpRepo();
            repoCss.Connect(st);
            var css = repoCss.GetCss(rtId, false);
            if (string.IsNullOrWhiteSpace(css))
            {
                return charts;
            }
            var doc = new XmlDocument();
            // Malformed CSS text makes LoadXml throw an XmlException, which is not caught here.
            doc.LoadXml(css);
            XmlNode chartsNode = (XmlElement)doc.SelectSingleNode("WebContent/charts");
            if (chartsNode == null || chartsNode.ChildNodes.Count == 0)
            {
                return charts;
            }
            var chartNo = 1;
            foreach (XmlElement chartNode in chartsNode)
            {
                // The category and value lists are rebuilt for each chart, so fields never leak
                // from one chart into the next.
                var catagory = new List<ChartItem>();
                var values = new List<ChartItem>();
                var tabId = 0;//单图表对应的TabID是一致的
                if (chartNode.SelectNodes("datasource/series").Count > 0)
                {
                    foreach (XmlNode sNode in chartNode.SelectNodes("datasource/series"))
                    {
                        if (sNode.SelectNodes("catagory/item").Count > 0)
                        {
                            foreach (XmlNode node in sNode.SelectNodes("catagory/item"))
                            {
                                foreach (var fld in GetRtFlds(node, rtts))
                                {
                                    // Duplicates are dropped by field name across all series of
                                    // the chart, so a field named in two series appears once,
                                    // keeping the first RtfId seen.
                                    if (catagory.FirstOrDefault(x => x.Name == fld.Name) == null)
                                    {
                                        catagory.Add(new ChartItem() { Name = fld.Name, RtfId = fld.Id, Type = "namefield" });
                                    }
                                    // Each matched field overwrites tabId, so the chart keeps the
                                    // table of the last field visited, values included.
                                    tabId = fld.RttId;
                                }
                            }
                        }
                        if (sNode.SelectNodes("values/item").Count > 0)
                        {
                            foreach (XmlNode node in sNode.SelectNodes("values/item"))
                            {
                                foreach (var fld in GetRtFlds(node, rtts))
                                {
                                    if (values.FirstOrDefault(x => x.Name == fld.Name) == null)
                                    {
                                        values.Add(new ChartItem() { Name = fld.Name, RtfId = fld.Id, Type = "valuefield" });
                                    }
                                    tabId = fld.RttId;
                                }
                            }
                        }
                    }
                }
                // The ChartType attribute is read as the integer value of XlChartType; chart types
                // not found in ChartTypeDic are sent as "bar".
                var chartType = (EsWeb.Utility.ESWebCore.XlChartType)Convert.ToInt32(chartNode.GetAttribute("ChartType"));
                var titleNode = chartNode.SelectNodes("chartOption/title")[0];
                // Default titles follow the chart's position, for example the third chart gets
                // "图表3" unless it has a title node with a caption.
                var title = "图表" + chartNo;
                var align = "";
                var color = "";
                if (titleNode != null)
                {
                    title = Util.GetAttribute(titleNode, "caption");
                    color = Util.GetAttribute(titleNode.SelectNodes("Font")[0], "ForeColor");
                    align = Util.GetAttribute(titleNode.SelectNodes("Font")[0], "Align");
                }
                // tOpt holds dotted option paths in a query-string form, for example
                // "title.left=center&title.textStyle.color=#ff0000"; either value is empty when
                // there is no title node.
                charts.Add(new { type = ChartTypeDic.ContainsKey(chartType) ? ChartTypeDic[chartType] : "bar", title = title, number = chartNo, value = values, catagory = catagory, tabId = tabId, tOpt = "title.left=" + align + "&title.textStyle.color=" + color });
                chartNo++;
            }
            return charts;
        }

        #endregion

        /// <summary>
        /// Reads the four range bounds of a node as integers, or returns null when there is no
        /// node.
        /// </summary>
        private object GetRng(XmlNode node)
        {
            if (node == null)
            {
                return null;
            }
            return new
            {
                r1 = Convert.ToInt32(Util.GetAttribute(node, "r1")),
                r2 = Convert.ToInt32(Util.GetAttribute(node, "r2")),
                c1 = Convert.ToInt32(Util.GetAttribute(node, "c1")),
                c2 = Convert.ToInt32(Util.GetAttribute(node, "c2"))
            };
        }

        /// <summary>
        /// Turns a color into an HTML hex string that ignores the source alpha.
        /// </summary>
        private string getHTMLColor(System.Drawing.Color color)
        {
            // Rebuilding from R, G and B alone makes the color fully opaque, so ToArgb yields a
            // negative int whose hex form is always eight digits starting with "ff".
            System.Drawing.Color colorChange = System.Drawing.Color.FromArgb(
                ConvertHelper.ToInt32(color.R),
                ConvertHelper.ToInt32(color.G),
                ConvertHelper.ToInt32(color.B));
            string colorString = "#{0}";
            int convertColor = colorChange.ToArgb();
            // For example, pure red gives ARGB "ffff0000"; dropping the first two characters
            // leaves "#ff0000".
            return string.Format(colorString, Convert.ToString(Convert.ToInt32(convertColor.ToString()), 16).Substring(2));//16进制整型为Fx，需要截取后6位
        }

        /// <summary>
        /// Returns the form's dropdown data for the field's input data source when the field uses a
        /// dropdown or tree input and the form has that source loaded; in every other case the
        /// result is a bare object.
        /// </summary>
        private object GetOptions(MbForm fm, RtFld fld)
        {
            object op = new object();
            string dt = Util.GetInputDsName(fld);
            if (!string.IsNullOrEmpty(dt))
            {
                if (fld.UiProp.InputDsType == CESEnum_InputDsType.dropdown && fm.MbFormData.Dropdowns.ContainsKey(dt))
                    op = fm.MbFormData.Dropdowns[dt];
                if (fld.UiProp.InputDsType == CESEnum_InputDsType.tree && fm.MbFormData.Dropdowns.ContainsKey(dt))
                {
                    op = fm.MbFormData.Dropdowns[dt];
                }
            }
            return op;
        }

        /// <summary>
        /// Converts one range item into the PartItem the page renders. Triggers found in the item's
        /// DynamicLayout are appended to the caller's list, which is how MbRanges2LayoutParts
        /// gathers them for a whole form.
        /// </summary>
        public PartItem MbRangItem2PartItem(MbRangeItem ri,
            Dictionary<int, ArrayList> stdOps = null,
            Dictionary<int, Boolean> stdCheckType = null,
            List<Trigger> triggers = null, int tabId = 0,
            ESRtField rtf = null, string wftid = "_fill")
        {
            // Items that are not fields keep an id built from their own ItemId twice.
            var id = ri.ItemId + "." + ri.ItemId;
            if (ri.ShowType == Enum_MbInventoryItemAdvShowType.isField)
            {
                // Field items use "table.field"; a non-zero tabId from the caller replaces the
                // item's own table. For example, RttId=3, RtfId=17 gives "3.17" with tabId 0, and
                // "8.17" with tabId 8.
                if (tabId == 0)
                    id = ri.RttId + "." + ri.RtfId;
                else
                    id = tabId + "." + ri.RtfId;
            }
            else if (ri.ShowType == Enum_MbInventoryItemAdvShowType.isField || ri.ShowType == Enum_MbInventoryItemAdvShowType.isField)
            {
                id = "typ-" + (int)ri.ShowType + "." + ri.ItemId;
            }
            var bt = ri.BaseType;
            var sty = "";
            var stdId = 0;
            var lbl = "";
            if (ri.ShowType == Enum_MbInventoryItemAdvShowType.isField)
            {
                // Only field items get their base type, style, label and standard id worked out
                // from the input style and field; other items keep BaseType and empty values.
                GetFldBaseTypeAndStyle(ref bt, ref sty, ref lbl, ref stdId, ri.InputStyle, rtf, ri.StyleFactor);
            }

            // Triggers are parsed only when the caller passed a list to receive them, and only
            // those whose wftid matches the requested one ("_fill" by default) are kept.
            if (!string.IsNullOrWhiteSpace(ri.DynamicLayout) && triggers != null)
            {
                List<Trigger> triggs = ConvertHelper.ToJsonObj<List<Trigger>>(ri.DynamicLayout);
                foreach (var t in triggs)
                {
                    if (t.wftid == wftid)
                    {
                        triggers.Add(t);
                    }
                }
            }
            MbChart chart = null;
            // Each item with a chart loads its chart from the database on its own.
            if (ri.ChartId > 0)
            {
                var repoChart = new MbChartRepository(st);
                chart = repoChart.GetOne(ri.ChartId);
            }
            ListSpec listSpec = null;
            // A list spec is built only for standard-list items that name a list; if the list is
            // not found, listSpec stays null.
            if (ri.StdType == CESEnum_StdType.stdList && ri.ListId != 0)
            {
                MbInventoryListRepository mbInventoryListRepository = new MbInventoryListRepository(st, true);
                var mbInventoryList = mbInventoryListRepository.GetOne(ri.ListId, null);
                if (mbInventoryList != null)
                {
                    listSpec = new ListSpec()
                    {
                        titleFld = mbInventoryList.TitleFldId <= 0 ? mbInventoryList.SysVar : mbInventoryList.TitleFldId.ToString(),
                        multiFldArrange = (int)mbInventoryList.MultiFldArrange,
                        containTitle = mbInventoryList.ContainTitle
                    };
                    // Items used as Default become filter fields; all other items become
                    // description fields.
                    foreach (var item in mbInventoryList.Items)
                    {
                        if (item.UseType == Enum_MbFldUseType.Default)
                        {
                            listSpec.filterFlds.Add(new FilterFld() { FldId = item.FldId.ToString() });
                        }
                        else if (item.UseType == Enum_MbFldUseType.Default)
                        {
                            listSpec.filterFlds.Add(new FilterFld() { FldId = item.FldId.ToString(), UseText = true }); ;
                        }
                        else
                        {
                            listSpec.descFlds.Add(item.FldId.ToString());
                        }
                    }
                }


            }
            var pt = new PartItem()
            {
                bt = bt,
                colSpan = ri.ColSpan,
                dynamicHidden = false,
                dynamicLayout = "",
                hidden = ri.Hidden == 1,
                hideLabel = ri.HideLabel == 1,
                id = id,
                label = string.IsNullOrWhiteSpace(ri.Title) ? ri.fldAliasOrName : ri.Title,//2014-02-24 修改为“字段别名”取值
                fldAliasOrName = lbl,//2014-02-24 添加“字段别名”（如：产品.月销售额，这里只取"月销售额"）
                mark = ri.HeadMark,
                notNull = ri.NotNull,
                options = (stdId > 0 && stdOps != null && stdOps.ContainsKey(stdId) && stdOps[stdId].Count > 0) ? stdOps[stdId] : new System.Collections.ArrayList() { Util.GetString(mRm, "R35012", "选项") + "1", Util.GetString(mRm, "R35012", "选项") + "2" },
                stdId = stdId,
                stdType = (int)ri.StdType,
                sty = sty,
                typ = ri.ShowType,
                v = "",
                txt = "",
                chartId = ri.ChartId,
                chart = chart,
                attrs = ri.Attrs,
                multi = (ri.RtfId > 0 && stdCheckType != null && stdCheckType.ContainsKey(ri.RtfId)) ? stdCheckType[ri.RtfId] : false,
                switchOpt = !string.IsNullOrEmpty(ri.SwitchOpt) ? ConvertHelper.ToJsonObj<SwitchOpt>(ri.SwitchOpt) : new SwitchOpt(),
                taOpt = !string.IsNullOrEmpty(ri.TAOpt) ? ConvertHelper.ToJsonObj<TAOpt>(ri.TAOpt) : new TAOpt(1, 10),
                onlyCamera = ri.OnlyCamera,
                style = ri.Style,
                listSpec = listSpec
            };
            return pt;
        }


        /// <summary>
        /// Creates a part with empty lists and neutral defaults so every member is set;
        /// MbRange2LayoutPart then overrides the ones a range defines.
        /// </summary>
        private Layout.Part NewLayoutPart(List<PartItem> items, int sty, int rttId, string name,
            string listTitleFldName, int tabId, int id)
        {
            // The part id gets a "p_" prefix, so range 12 becomes "p_12".
            return new Layout.Part()
            {
                coln = 1,
                dftState = 0,
                fldNamesInGrid = new string[] { },
                fldsInGrid = new string[] { },
                fldNamesInList = new string[] { },
                fldsInList = new string[] { },
                fstRowLabel = false,
                hideLabel = false,
                title = false,
                id = "p_" + id,
                listIconFld = new List<string>(),
                listTitleFld = "",
                listTitleFldName = listTitleFldName,
                name = name,
                partLayout = "",
                recLayout = 0,
                rttId = rttId,
                sty = sty,
                items = items,
                itemsInGrid = new List<List<LabelV>>(),
                itemsInList = new List<List<LabelV>>(),
                showType = 0,
                tabId = tabId,
                leftFixColNum = 0,
                mark = 0,
                totalFlds = new string[] { },
                style = ""
            };
        }

        /// <summary>
        /// An empty name marks an ordinary range; a given name marks a standard query, and then qry
        /// must be supplied because its data source is read.
        /// </summary>
        private Layout.Part MbRange2LayoutPart(List<PartItem> items, int rttId, string name, string listTitleFldName,
            int id, MbRange r, ESRtTable rtt, cESQry qry = null)
        {
            var isStdQry = false;
            if (string.IsNullOrEmpty(name))
            {
                // The title falls back from RangeTitle to the table's name, and to an empty string
                // when there is no table.
                name = string.IsNullOrWhiteSpace(r.RangeTitle) ? (rtt == null ? "" : rtt.Name) : r.RangeTitle;
            }
            else
            {
                isStdQry = true;//标准查询
            }
            // For a standard query the style is 1 when the range's table is the query's main data
            // table and 2 otherwise; ordinary ranges use the table's style, or 1 with no table.
            var sty = isStdQry ? (qry.Ds.DtId == r.TabId ? 1 : 2) : ((rtt == null) ? 1 : (int)rtt.Style);
            var tabId = isStdQry ? r.TabId : ((rtt == null) ? 0 : rtt.Id);
            // A list title name is looked up only for ordinary ranges when the caller gave none;
            // an id not found in the table leaves it empty.
            if (!isStdQry && string.IsNullOrEmpty(listTitleFldName) && r.ListTitleFldId > 0 && rtt != null)
            {
                var fld = rtt.Fields.ItemById(r.ListTitleFldId);
                if (fld != null)
                    listTitleFldName = fld.Name;
            }
            var part = NewLayoutPart(items, sty, rttId, name, listTitleFldName, tabId, id);
            part.coln = r.ColNumEachNum;
            part.dftState = r.DftState;
            part.fstRowLabel = r.FstRowLabel == 1;
            part.hideLabel = r.HideLabel == 1;
            part.title = r.RangeShowTitle == 1;
            part.listTitleFld = "" + r.ListTitleFldId;
            part.partLayout = FromLayoutUtils.GetPartLayout(r.FldTitlePos);
            part.recLayout = r.RecLayout;
            part.showType = (int)r.ShowType;
            part.leftFixColNum = r.LeftFixColNum;
            part.mark = r.CrossMark;
            part.style = r.Style;
            part.multiFldArrange = (int)r.MultiFldArrange;
            part.containTitle = r.ContainTitle;
            part.pageId = r.PageId;//2014-02-05 添加pageid属性
            // Grid columns are stored as JSON holding comma-separated lists; leading and trailing
            // commas and empty entries are dropped, so ",12,15," becomes ["12","15"]. Names,
            // totals and widths are read only when ids are present.
            if (!string.IsNullOrEmpty(r.FldsInGrid))
            {
                var repList = ConvertHelper.ToJsonObj<FldIdNames>(r.FldsInGrid);
                if (!string.IsNullOrEmpty(repList.FldIds))
                {
                    part.fldsInGrid = repList.FldIds.Trim(',').Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    part.fldNamesInGrid = repList.FldNames.Trim(',').Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    if (!string.IsNullOrEmpty(repList.Totals))
                    {
                        part.totalFlds = repList.Totals.Trim(',').Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    }
                    if (!string.IsNullOrEmpty(repList.Widths))
                    {
                        part.colWidthsInGrid = repList.Widths.Trim(',').Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    }
                }
            }
            // List columns are parsed the same way, without totals or widths.
            if (!string.IsNullOrEmpty(r.FldsInList))
            {
                var repList = ConvertHelper.ToJsonObj<FldIdNames>(r.FldsInList);
                if (!string.IsNullOrEmpty(repList.FldIds))
                {
                    part.fldsInList = repList.FldIds.Trim(',').Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    part.fldNamesInList = repList.FldNames.Trim(',').Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                }
            }
            return part;
        }

        /// <summary>
        /// Builds one layout part per range that has items; a range with no items produces no part,
        /// so the result can be shorter than the input.
        /// </summary>
        private List<Layout.Part> MbRanges2LayoutParts(List<MbRange> oMbRanges, ESRtTables oESRtTables, Dictionary<int, ArrayList> stdOps = null, Dictionary<int, Boolean> stdCheckType = null, List<Trigger> triggers = null, string wftid = "_fill")
        {
            var parts = new List<Layout.Part>();
            foreach (var mbrng in oMbRanges)
            {
                var items = new List<PartItem>();
                if (mbrng.Items != null && mbrng.Items.Count > 0)
                {
                    //明细页签为0时，联动过去的页签为0时，取第一行的page值
                    if (mbrng.TabId == 0)
                        mbrng.TabId = mbrng.Items.Where(m => m.RttId != 0).Select(m => m.RttId).FirstOrDefault();
                    var rtt = oESRtTables.FirstOrDefault(x => x.Id == mbrng.TabId);
                    foreach (var ri in mbrng.Items)
                    {
                        var rtf = ri.RtfId <= 0 ? null : oESRtTables.FindFld(ri.RtfId);
                        // Field items whose field is not found in the given tables are left out;
                        // items of other show types are always kept.
                        if (ri.ShowType != Enum_MbInventoryItemAdvShowType.isField || rtf != null)
                        {
                            // A tabId of 0 makes each field item's id use its own table.
                            items.Add(MbRangItem2PartItem(ri, stdOps, stdCheckType,
                                triggers, 0, rtf, wftid));
                        }
                    }
                    // The part's table comes from the first item, and the empty name sends it down
                    // the ordinary, non-query path.
                    parts.Add(MbRange2LayoutPart(items, mbrng.Items[0].RttId, "", "", mbrng.RangeId, mbrng, rtt));
                }
            }
            return parts;
        }
    }
}
