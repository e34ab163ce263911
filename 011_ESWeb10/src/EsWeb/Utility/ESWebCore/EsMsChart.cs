/*
 * Renders chart definitions held in XML as PNG images with the ASP.NET Chart control.
 * ExportChartImages walks each chart element and hands it to ExportOneChartImage, which builds a
 * Chart, adds one Series per datasource/series element through ExportOneSeries, applies the title,
 * axes and legend, and saves the picture to the element's fileName. Cell references in the XML are
 * 1-based sheet, row and column numbers, looked up in a nested list indexed by sheet, then row,
 * then column. getValues reads cell number formats and date detection through the thread-static
 * format object and template root that the entry methods store. Private helpers translate Excel
 * chart-type, marker, border, tick-mark, label-position and number-format codes into Chart-control
 * settings, and a shared dictionary converts OWC chart codes to Excel chart types.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Web.UI.DataVisualization.Charting;
using System.Web.Script.Serialization;
using EsWeb.Models;
using System.Web.Mvc.Html;
using System.Web.Mail;
using System.Net.Mime;
using Fleck;
using System.Web;
using Spire.Xls;
using System.Data;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.HSSF.UserModel;
using Spire.Pdf;
using Spire.Xls.Core;
using System.Security.Cryptography;
using EsWeb.Utility;
using Newtonsoft.Json.Linq;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// EsMsChart 的摘要说明
    /// </summary>
    public class EsMsChart
    {
        /// <summary>
        /// Maps each OWC chart code to an Excel chart type. InitOwCType fills it on first use, and
        /// after that it is shared by every thread and read by both conversion methods.
        /// </summary>
        private static Dictionary<owcChartType, XlChartType> m_hOwcChartTypes = new Dictionary<owcChartType, XlChartType>();
       
        /// <summary>
        /// Format source stored by the entry methods and read by getValues to get the number format
        /// of the first cell of a value range. Because the field is thread-static, each thread
        /// keeps its own.
        /// </summary>
        [ThreadStatic]
        private static ESFormat m_oEsFormat;
        /// <summary>
        /// Template root that getValues searches for the ts/t/f cell-format entry covering a range,
        /// to decide whether the range holds dates. It is thread-static, like the format source.
        /// </summary>
        [ThreadStatic]
        private static XmlElement m_oTpRoot;

        /// <summary>
        /// Last error text for this thread. A ThreadStatic field initializer runs only on the
        /// thread that runs the static initializer, so on other threads this starts as null until
        /// ExportChartImages assigns it.
        /// </summary>
        [ThreadStatic]
        public static string m_sErr = "";

        /// <summary>
        /// Localized resource strings. They supply the upgrade message and the pieces of the
        /// localized date and time patterns matched in XlFormat2MsChartFormat.
        /// </summary>
        private static System.Resources.ResourceManager mRm = Resources.res.ResourceManager;

      // 带数据接口: 导出图例资源到MsChart对象(跟Excel图例相对应),然后导出为图片
        public static bool ExportChartImages(XmlElement ChartsNode,
            List<List<List<cell>>> arrTotal, ESFormat esFormat, XmlElement tpRoot)
        {
            // The format and template root are kept in thread-static fields and reused by getValues. A
            // null argument keeps the values from the previous call on this thread instead of clearing them.
            if (esFormat != null)
            {
                m_oEsFormat = esFormat;
            }
            if (tpRoot != null)
            {
                m_oTpRoot = tpRoot;
            }

            // m_sErr is kept per thread, and it is reset before each batch. Callers read it only
            // after a false return.
            m_sErr = "";
            // An absent or empty chart list counts as success: nothing is drawn and m_sErr stays
            // empty.
            if (ChartsNode == null || ChartsNode.ChildNodes.Count == 0)
            {
                return true;
            }

            // The first exception from any chart, including the unsupported-type exception from
            // SetSerisPropByXlChartType, stops the whole batch. Images already saved stay on disk
            // and the remaining charts are not drawn.
            try
            {
                foreach (XmlElement oNode in ChartsNode)
                {
                    ExportOneChartImage(oNode, arrTotal);
                }

                return true;
            }
            catch (Exception ex)
            {
                m_sErr = ex.Message;
                // A type-load failure whose message names mscorlib and System.DateTimeOffset is
                // replaced by the localized message under resource key R84100. Any other exception
                // keeps its own message.
                if (m_sErr.IndexOf("System.TypeLoadException") >= 0 && m_sErr.IndexOf("mscorlib") >= 0 && m_sErr.IndexOf("System.DateTimeOffset") >= 0)
                {
                    m_sErr = mRm.GetString("R84100");//"该服务器需要升级.net才能正常使用，需要联系管理员操作。"
                }
            }
            return false;
        }


        /// <summary>
        /// Fills the OWC-to-Excel map on the first call. The Count check is inside the lock, so two
        /// threads racing here cannot both add entries and fail with duplicate keys. Later calls
        /// return as soon as they see a filled map.
        /// </summary>
        private static void InitOwCType()
        {
            // The map is filled once, under its lock, and then only read.
            lock (m_hOwcChartTypes)
            {
            if (m_hOwcChartTypes.Count > 0)
                return;
            m_hOwcChartTypes.Add(owcChartType.chChartTypeColumnClustered, XlChartType.xlColumnClustered);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeColumnStacked, XlChartType.xlColumnStacked);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeColumnStacked100, XlChartType.xlColumnStacked100);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeLine, XlChartType.xlLine);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeLineStacked, XlChartType.xlLineStacked);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeLineStacked100, XlChartType.xlLineStacked100);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeLineMarkers, XlChartType.xlLineMarkers);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeLineStackedMarkers, XlChartType.xlLineMarkersStacked);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeLineStacked100Markers, XlChartType.xlLIneMarkersStacked100);
            m_hOwcChartTypes.Add(owcChartType.chChartTypePie, XlChartType.xlPie);
            m_hOwcChartTypes.Add(owcChartType.chChartTypePieExploded, XlChartType.xlPieExploded);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeBarClustered, XlChartType.xlBarClustered);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeBarStacked, XlChartType.xlBarStacked);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeBarStacked100, XlChartType.xlBarStacked100);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeArea, XlChartType.xlArea);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeAreaStacked, XlChartType.xlAreaStacked);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeAreaStacked100, XlChartType.xlAreaStacked100);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeScatterMarkers, XlChartType.xlXYScatter);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeScatterLineMarkers, XlChartType.xlXYScatterLines);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeScatterLine, XlChartType.xlXYScatterLinesNoMarkers);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeScatterSmoothLineMarkers, XlChartType.xlXYScatterSmooth);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeScatterSmoothLine, XlChartType.xlXYScatterSmoothNoMarkers);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeStockHLC, XlChartType.xlStockHLC);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeStockOHLC, XlChartType.xlStockOHLC);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeDoughnut, XlChartType.xlDoughnut);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeDoughnutExploded, XlChartType.xlDoughnutExploded);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeBubble, XlChartType.xlBubble);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeRadarLine, XlChartType.xlRadar);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeRadarLineMarkers, XlChartType.xlRadarMarkers);
            m_hOwcChartTypes.Add(owcChartType.chChartTypeTree, XlChartType.xlTree);
            m_hOwcChartTypes.Add(owcChartType.chChartSunBurst, XlChartType.xlSunBurst);
            }
        }

        /// <summary>
        /// Converts an OWC chart code to its Excel type, e.g. chChartTypeColumnClustered to
        /// xlColumnClustered. A code that is not in the map throws KeyNotFoundException.
        /// </summary>
        public static XlChartType GetowCType2xlType(owcChartType owCType)
        {
            InitOwCType();
            return m_hOwcChartTypes[owCType];
        }

        /// <summary>
        /// Reverse lookup by a linear scan over the map. An Excel type with no entry, such as
        /// xl3DColumn, falls back to chChartTypeColumnClustered.
        /// </summary>
        public static owcChartType GetxlType2owCType(XlChartType xlCType)
        {
            InitOwCType();
            foreach (var i in m_hOwcChartTypes.Keys)
            {
                if (m_hOwcChartTypes[i] == xlCType)
                {
                    return i;
                }
            }
            return owcChartType.chChartTypeColumnClustered;
        }

        /// <summary>
        /// Callers use this to give pie and doughnut series their own chart areas, start angle,
        /// hole size and pie label style. Exploded pies and doughnuts also pass, because they keep
        /// the Pie and Doughnut series types.
        /// </summary>
        private static bool IsPieOrDoughnutChart(SeriesChartType ChartType)
        {
            
            return ChartType == SeriesChartType.Pie ||
                ChartType == SeriesChartType.Doughnut;
             
        }

        /// <summary>
        /// Only the plain Column type counts. 3D, cylinder, cone and pyramid column variants also
        /// map to Column, but StackedColumn and Bar do not, so ExportChartGroup sets point width
        /// only for Column series.
        /// </summary>
        private static bool IsColoumnChart(SeriesChartType ChartType)
        {

            return ChartType == SeriesChartType.Column;

        }

       //导出一张图表到EMasWeb服务器端的Chart控件，然后生成图片
        public static void ExportOneChartImage(XmlElement ChartNode,
            List<List<List<cell>>> mArrV, ESFormat esFormat = null, XmlElement tpRoot = null)
        {
            // The optional format and template root go into the same thread-static fields that
            // ExportChartImages uses. A null argument keeps whatever this thread stored last.
            if (esFormat != null)
            {
                m_oEsFormat = esFormat;
            }
            if (tpRoot != null)
            {
                m_oTpRoot = tpRoot;
            }
            // The using block disposes the control once the image is saved, so nothing built here
            // outlives the call.
            Chart ChartCtl = new Chart();
            using (ChartCtl)
            {
            // DefaultArea receives the plot background, the 3D flags and the axes. For
            // multi-series pie or doughnut charts, ExportOneSeries clears it and adds one area per
            // series.
            ChartArea ChartArea = ChartCtl.ChartAreas.Add("DefaultArea");

            // RoundedCorners takes precedence: the embossed skin is used and any Border child is
            // ignored. Otherwise a Border child sets the chart border, and without one a solid
            // grey line with alpha 64 of 255 is drawn.
            if (Util.GetXmlAttrBool(ChartNode, "RoundedCorners", false))
            {
                ChartCtl.BorderSkin.SkinStyle = BorderSkinStyle.Emboss;
            }
            else
            {
                if (!SetBorder(ref ChartNode, ref ChartCtl)) //没有边框，则设置为默认边框
                {
                    ChartCtl.BorderlineDashStyle = ChartDashStyle.Solid;
                    ChartCtl.BorderlineColor = System.Drawing.Color.FromArgb(64, 64, 64, 64);
                }
            }

            // Colours are HTML strings parsed by ColorTranslator.FromHtml, such as #RRGGBB or a
            // named colour. A value it cannot parse throws, which ends the batch in
            // ExportChartImages.
            string sBackColor = Util.GetXmlAttrStr(ChartNode, "bgColor", "");
            if(!string.IsNullOrEmpty(sBackColor))
            {
                ChartCtl.BackColor = System.Drawing.ColorTranslator.FromHtml(sBackColor);
            }

            
            // The plot area takes bgColorPlot when present and otherwise bgColor, so a chart with
            // only bgColor has the same colour inside and outside the plot.
            string sPlotBackColor = Util.GetXmlAttrStr(ChartNode, "bgColorPlot", "");
            if (!string.IsNullOrEmpty(sPlotBackColor) || !string.IsNullOrEmpty(sBackColor))
            {
                ChartArea.BackColor = System.Drawing.ColorTranslator.FromHtml(
                    !string.IsNullOrEmpty(sPlotBackColor) ? sPlotBackColor : sBackColor);
            }

            // Each datasource/series element becomes one Series, in document order. Its position
            // is the index that picks automatic markers, pie ring sizes and chart-area names.
            XmlNodeList oList = ChartNode.SelectNodes("datasource/series");

            bool is3D = false; //是否三维
            bool Area3DStyleIsClustered = false; //是否在一圈内显示

            // The chart-wide type is an Excel chart type number. It comes from the ChartType
            // attribute directly, or else from a chartType child holding an OWC code that is
            // converted through the map. Series without their own ChartType use it.
            int TotalChartType = 0;
            if (ChartNode.HasAttribute("ChartType"))
            {
                TotalChartType = Util.GetAttributeInt(ChartNode, "ChartType");
            }
            else
            {
                // Without a ChartType attribute the chartType child must exist. Text that is not
                // numeric leaves the chart-wide type at 0.
                XmlElement chartTypeNode = ChartNode.SelectSingleNode("chartType") as XmlElement;
                if (VBFuncs.IsNumeric(chartTypeNode.InnerText))
                {
                    TotalChartType = ConvertHelper.ToInt32(chartTypeNode.InnerText);
                    TotalChartType = (int)GetowCType2xlType((owcChartType)TotalChartType);
                }
            }
           
          
            int idx = 0;

            // DisplayBlanksAs decides how empty value cells are passed to the control (see
            // getValues), with 1 as the fallback. Categories always use the not-plotted rule.
            XlDisplayBlanksAs displayBlanksAs = (XlDisplayBlanksAs)Util.GetXmlAttrInt(ChartNode, "DisplayBlanksAs", 1);

           
            // is3D and Area3DStyleIsClustered are accumulated across the series. Any series can
            // switch a flag on for the area below, and no series switches it off.
            foreach (XmlElement oSeriesNode in oList)
            {
                ExportOneSeries(ChartCtl, oSeriesNode, mArrV, idx, oList.Count, TotalChartType, 
                    displayBlanksAs, ref is3D, ref Area3DStyleIsClustered);
                idx++;
            }

            

            if (is3D)
            { //为真，只要有一个序列是三维，则要把绘图区设置为三维
                ChartArea.Area3DStyle.Enable3D = true;
            }
            if (Area3DStyleIsClustered)
            { //为真，只要有一个柱形图序列采用了分圈前后显示，则要把绘图区设置为分圈显示
                ChartArea.Area3DStyle.IsClustered = true;
            }

            // These read only the chart element, not the cell data. ExportAxes works on the
            // DefaultArea object captured above.
            ExportTitle(ChartCtl, ChartNode);
            ExportAxes(ChartArea, ChartNode);
            ExportLegend(ChartCtl, ChartNode);

            // width and height are required attributes in points and are converted to pixels. A
            // missing attribute throws, while a value that parses to 0 or below (0 is the parse
            // fallback) becomes 100 px.
            int iWidth = Util.Pt2Px((float)Util.ParseDftDouble(ChartNode.Attributes["width"].Value, 0));
            int iHeight = Util.Pt2Px((float)Util.ParseDftDouble(ChartNode.Attributes["height"].Value, 0));
            if (iWidth <= 0) iWidth = 100;
            if (iHeight <= 0) iHeight = 100;
            ChartCtl.Width = iWidth;
            ChartCtl.Height = iHeight;
            // The PNG is written to the path held in the chart element's fileName attribute.
            string filePath = ChartNode.GetAttribute("fileName");
            ChartCtl.SaveImage(filePath, ChartImageFormat.Png);
            }

        }

        /// <summary>
        /// Builds one Series in a fixed order. It resolves the caption, maps the Excel type, places
        /// multi-series pies and doughnuts in nested areas, loads and binds categories and values,
        /// then applies data labels, leader lines, axis group, chart-group settings and border.
        /// Explosion, label fonts and pie legend text are set per point, so they must follow the
        /// data binding. The pie layout needs the chart type to be set first.
        /// </summary>
        private static void ExportOneSeries(Chart chartCtl, XmlElement seriesNode, List<List<List<cell>>> mArrV,
            int idx, int seriesCount, int totalChartType, XlDisplayBlanksAs displayBlanksAs, 
            ref bool is3D, ref bool Area3DStyleIsClustered)
        {

            //系列标题
            XmlElement oNode = seriesNode.SelectSingleNode("caption") as XmlElement;
            string scaption = "";
            // Caption type 0 is a cell reference (1-based sheet, r1, c1). Any other type,
            // including the fallback 1, uses the element text. A reference outside the data
            // returns before Series.Add, so that series is left out of the chart, although idx
            // still advances in the caller.
            if (Util.GetXmlAttrInt(oNode, "type", 1) == 0)
            {
                int sheetsId = Convert.ToInt32(oNode.GetAttribute("sheet")) - 1;
                int r1 = Convert.ToInt32(oNode.GetAttribute("r1")) - 1;
                int c1 = Convert.ToInt32(oNode.GetAttribute("c1")) - 1;

                if (sheetsId < mArrV.Count && r1 < mArrV[sheetsId].Count  && c1 < mArrV[sheetsId][r1].Count)
                {
                     
                    scaption = mArrV[sheetsId][r1][c1].v;

                }
                else
                {
                    return;
                }
            }
            else
            {
                scaption = oNode.InnerText;
            }

            if (!string.IsNullOrEmpty(scaption))
            {
                scaption = scaption.Trim();
            }
            // Series names must be unique in the collection. Two series with the same trimmed
            // caption make Add throw, which stops the batch.
            Series seri = chartCtl.Series.Add(scaption);
            // Indexed X values place points by position, so text or date categories are spaced
            // evenly and in data order rather than by X value.
            seri.IsXValueIndexed = true;
            
            // A series' own ChartType attribute overrides the chart-wide type, letting one chart
            // mix, say, clustered columns with a line.
            int iSeriesChartType = 0;
            if (seriesNode.HasAttribute("ChartType"))
            {
                iSeriesChartType = Convert.ToInt32(seriesNode.GetAttribute("ChartType")); //系列自己的图表类型
            }
            else
            {
                iSeriesChartType = totalChartType;
            }
            bool bSer3D = false;
            bool bClustered = false;
            bool isExploredPie = false, showMarker = false;
            // Throws for an Excel type with no mapping. The flags it returns here are only used to
            // switch the chart-level flags on.
            SetSerisPropByXlChartType((XlChartType)iSeriesChartType, ref bSer3D, seri, ref bClustered, ref isExploredPie, ref showMarker);
            if (bSer3D)
            {
                is3D = true;
            }
            if (bClustered)
            {
                Area3DStyleIsClustered = true;
            }
            // Marker series take their style from MarkerStyle, cycled by series index when
            // automatic. Their size comes from MarkerSize in points, with 7 as the fallback,
            // converted to pixels.
            if (showMarker)
            {
                seri["ShowMarkerLines"] = "true";
                seri.MarkerStyle = XlMarkerStyle2MarkerStyle(seriesNode, idx);
                seri.MarkerSize = Util.Pt2Px((float)Util.GetXmlAttrInt(seriesNode, "MarkerSize", 7));
            }
            // Line and spline series get a 2.25 pt stroke converted to pixels. A Border child
            // handled at the end can replace it, because SetBorder also writes BorderWidth.
            if (seri.ChartType == SeriesChartType.Line || seri.ChartType == SeriesChartType.Spline)
            {//线型图的“宽度”
                seri.BorderWidth = Util.Pt2Px(2.25f);
            }

            // With several pie or doughnut series, each series gets its own full-size chart area
            // whose inner plot shrinks with the series index, so the rings nest. The first series
            // clears all areas, DefaultArea included, before AREA0 is added.
            if (seriesCount > 1 && IsPieOrDoughnutChart(seri.ChartType))
            {//多系列饼图与环图
                if (idx == 0)
                {//重新定义绘图区
                    chartCtl.ChartAreas.Clear();

                }
                // Doughnut rings share the part of the radius outside the hole. For example, a
                // DoughnutHoleSize of 50 leaves 50 to divide, while pies divide the full 100.
                int allInnerPlotSize = 100;
                if (seri.ChartType == SeriesChartType.Doughnut)
                {
                    XmlNode chartGroupsRoot = seriesNode.ParentNode.ParentNode;
                    //环图中孔径大小
                    XmlElement eleChartGroup = chartGroupsRoot.SelectSingleNode(
                        "ChartGroups/ChartGroup[@type=" + ((seri.ChartType == SeriesChartType.Doughnut) ? (int)XlChartGroupsType.DoughnutGroups : (int)XlChartGroupsType.PieGroups) + "]")
                        as XmlElement;
                    allInnerPlotSize = 100 - Util.GetXmlAttrInt(eleChartGroup, "DoughnutHoleSize");
                }

                // The division is done in integers before the float conversion. With 3 series, 100
                // / 3 gives 33, so idx 0, 1 and 2 get inner plots of 100, 67 and 34 percent, each
                // centred by an offset of (100 - size) / 2, e.g. 16.5 for 67.
                float iInnerPlotSize = allInnerPlotSize / seriesCount; //某饼环图占总位置的百分比
                float sizeRemain = 100 - iInnerPlotSize * idx;

                // The names AREA0, AREA1 and so on tie each series to its area. All areas sit at
                // the same position, so the transparent background stops an area added later from
                // covering the rings drawn in earlier ones.
                ChartArea ca = new ChartArea("AREA" + idx);
                ca.Position = new ElementPosition(0, 0, 100, 100);
                ca.InnerPlotPosition = new ElementPosition((100 - sizeRemain) / 2, (100 - sizeRemain) / 2, sizeRemain, sizeRemain);
                ca.BackColor = System.Drawing.Color.Transparent; //和图表背景一致
                chartCtl.ChartAreas.Add(ca);
                seri.ChartArea = "AREA" + idx;

            }

            // Categories and values are filled from every item element in order. An item is either
            // a cell range expanded row by row or literal text. aValues is still null while
            // categories load, because getValues only touches it for values.
            List<object> aCatagory = new List<object>();
            List<object> aValues = null;
            string numberFormat = "";
            string numberFormatLocal = "";

            XmlNodeList xNodeList = seriesNode.SelectNodes("catagory/item");
            foreach (XmlElement oNodeC in xNodeList)
            {
                getValues(oNodeC, mArrV, "catagory", ref aCatagory, ref aValues, ref numberFormat, ref numberFormatLocal, XlDisplayBlanksAs.xlNotPlotted);
            }

            aValues = new List<object>();

            xNodeList = seriesNode.SelectNodes("values/item");
            foreach (XmlElement oNodeC in xNodeList)
            {
                // Each value item overwrites numberFormat and numberFormatLocal with the format of
                // its own first cell, so with several items the last one wins.
                getValues(oNodeC, mArrV, "value", ref aCatagory, ref aValues, ref numberFormat, ref numberFormatLocal, displayBlanksAs);
            }

            // Categories and values are paired by position, and the longer list is cut to the
            // length of the shorter. For example, 5 categories and 3 values bind the first 3
            // categories. With no categories the values are bound by Y only, and the points are
            // numbered by position.
            if (aCatagory.Count > 0)
            {
                if (aCatagory.Count > aValues.Count)
                {
                    seri.Points.DataBindXY(aCatagory.GetRange(0, aValues.Count), aValues);
                }
                else if (aCatagory.Count < aValues.Count)
                {
                    seri.Points.DataBindXY(aCatagory, aValues.GetRange(0, aCatagory.Count));
                }
                else
                {
                    seri.Points.DataBindXY(aCatagory, aValues);
                }

            }
            else if (aValues.Count > 0)
            {
                seri.Points.DataBindY(aValues);
            }

            // Every point of an exploded pie or doughnut is pulled out. This needs the bound
            // points, so it comes after the binding.
            if (isExploredPie)
            {
                foreach (DataPoint dataPoint in seri.Points)
                {//饼图部份分离
                    dataPoint["Exploded"] = "true";
                }
            }

            // Labels use the number formats collected above and are partly set per point, so this
            // call must follow the binding.
            XmlElement dataLabelNode = seriesNode.SelectSingleNode("dataLabel") as XmlElement;
            ExportDataLabel(dataLabelNode, seri, numberFormat, numberFormatLocal);

            // Leader lines get black, written as the ARGB integer of Color.Black in string form.
            if (Util.GetXmlAttrBool(seriesNode, "HasLeaderLines"))
            {
                seri[@"PieLineColor"] = System.Drawing.Color.Black.ToArgb().ToString();
            }
            // AxisGroup 2 (secondary) moves the series to the secondary Y axis. A value of 1,
            // which is also the fallback, keeps it on the primary axis.
            if (XlAxisGroup.xlSecondary == (XlAxisGroup)Util.GetXmlAttrInt(seriesNode, "AxisGroup", 1))
            {//第二套Y坐标  
                seri.YAxisType = AxisType.Secondary;
            }

            // ChartGroups is a sibling of datasource under the chart element, reached through the
            // series' grandparent. Without it the group settings are skipped.
            oNode = seriesNode.ParentNode.ParentNode.SelectSingleNode("ChartGroups") as XmlElement;
            if (oNode != null)
            {
                ExportChartGroup(seri, oNode, seriesNode.ParentNode as XmlElement, idx, seriesCount, totalChartType);
            }

            // A Border child replaces the series border, including the stroke width set above for
            // line types.
            SetBorder(ref seriesNode, ref seri);
        }


        /// <summary>
        /// Maps the Excel marker style to the nearest control style. Automatic picks from a
        /// 10-entry list by series index: idx 0 gives Diamond, 7 gives None, and 10 wraps back to
        /// Diamond. Dash and Diamond become Diamond; Picture, Plus and Square become Square; Dot
        /// and None become None. Any value with no case keeps Diamond.
        /// </summary>
        private static MarkerStyle XlMarkerStyle2MarkerStyle(XmlElement seriesNode, int idx)
        {
            MarkerStyle mstyle = MarkerStyle.Diamond;
            XlMarkerStyle iXlMarker = (XlMarkerStyle)Util.GetXmlAttrInt(seriesNode, "MarkerStyle", (int)XlMarkerStyle.xlMarkerStyleAutomatic); //"MarkerStyle"必须存在
            switch (iXlMarker)
            {
                case XlMarkerStyle.xlMarkerStyleAutomatic:
                    MarkerStyle[] ms = { MarkerStyle.Diamond,
                                           MarkerStyle.Square, MarkerStyle.Triangle,
                                           MarkerStyle.Cross, MarkerStyle.Star4,
                                           MarkerStyle.Circle, MarkerStyle.Cross, MarkerStyle.None, //MarkerStyle没有 star8,斜Cross,
                                           MarkerStyle.Star5, MarkerStyle.Star6};
                    mstyle = ms[idx % ms.Length];
                    break;
                case XlMarkerStyle.xlMarkerStyleCircle:
                    mstyle = MarkerStyle.Circle;
                    break;
                case XlMarkerStyle.xlMarkerStyleDash:
                case XlMarkerStyle.xlMarkerStyleDiamond:
                    mstyle = MarkerStyle.Diamond;
                    break;
                case XlMarkerStyle.xlMarkerStylePicture:
                case XlMarkerStyle.xlMarkerStylePlus:
                case XlMarkerStyle.xlMarkerStyleSquare:
                    mstyle = MarkerStyle.Square;
                    break;
                case XlMarkerStyle.xlMarkerStyleStar:
                    mstyle = MarkerStyle.Star4;
                    break;
                case XlMarkerStyle.xlMarkerStyleDot:
                case XlMarkerStyle.xlMarkerStyleNone:
                    mstyle = MarkerStyle.None;
                    break;
                case XlMarkerStyle.xlMarkerStyleTriangle:
                    mstyle = MarkerStyle.Triangle;
                    break;
                case XlMarkerStyle.xlMarkerStyleX:
                    mstyle = MarkerStyle.Cross;
                    break;

            }

            return mstyle;
        }

        /// <summary>
        /// 把Excel图表组件的值，映射到MsChart中
        /// </summary>
        /// <param name="seri"></param>
        /// <param name="chartGroupsRoot"></param>
        /// <param name="idx"></param>
        /// <param name="seriesCount"></param>
        private static void ExportChartGroup(Series seri, XmlElement chartGroupsRoot, XmlElement seriesParentNode, int idx, int seriesCount, int totalChartType)
        {
            // Only pie, doughnut and plain Column series take settings from the ChartGroup of the
            // matching type. Other types, and a missing group, return without changes.
            XmlElement eleChartGroup;
            if (IsPieOrDoughnutChart(seri.ChartType))
            {
                eleChartGroup = chartGroupsRoot.SelectSingleNode(
                    "ChartGroup[@type="
                    + ((seri.ChartType == SeriesChartType.Doughnut) ? (int)XlChartGroupsType.DoughnutGroups : (int)XlChartGroupsType.PieGroups)
                    + "]") as XmlElement;

                if (eleChartGroup == null)
                {
                    return;
                }

                //第一个切片起始角度（角度差90度）
                int iFirstSliceAngle = Util.GetXmlAttrInt(eleChartGroup, "FirstSliceAngle");
                // Adding 270 and taking the result mod 360 shifts the Excel angle by -90 degrees.
                // Excel 0 becomes 270, while Excel 90 becomes 0, which fails the range check
                // below, so PieStartAngle is left unset.
                iFirstSliceAngle = (iFirstSliceAngle + 270) % 360; //chart控件的逻辑与excel有出入。修正

                if (iFirstSliceAngle > 0 && iFirstSliceAngle < 360)
                {
                    seri[@"PieStartAngle"] = iFirstSliceAngle.ToString();
                }

                if (seri.ChartType != SeriesChartType.Doughnut)
                {//只在环图中支持，对饼图暂不支持
                    return;
                }

                //环图中孔径大小
                int iDoughnutHoleSize = 100 - Util.GetXmlAttrInt(eleChartGroup, "DoughnutHoleSize");
                // With several doughnut series, the ring width is divided by the series count and
                // scaled by the series' share of the remaining radius, all in integer arithmetic.
                // Hole size 40 leaves 60; over 2 series iHS is 30, so idx 0 gives 30 * (100 / 100)
                // = 30 and idx 1 gives 30 * (100 / 70) = 30 * 1 = 30.
                if (seriesCount > 1)
                {
                    int iHS = iDoughnutHoleSize / seriesCount;
                    iDoughnutHoleSize = iHS * (100 / (100 - iHS * idx));
                }
                // DoughnutRadius is written only for values strictly between 0 and 100. Otherwise
                // the control default stays.
                if (iDoughnutHoleSize > 0 && iDoughnutHoleSize < 100)
                {
                    seri[@"DoughnutRadius"] = iDoughnutHoleSize.ToString();
                }
            }
            else if (IsColoumnChart(seri.ChartType))
            {
                eleChartGroup = chartGroupsRoot.SelectSingleNode(
                    "ChartGroup[@type=" + (int)XlChartGroupsType.ColumnGroups + "]") as XmlElement;
                if (eleChartGroup == null)
                {
                    return;
                }

                int iOverlap = Util.GetXmlAttrInt(eleChartGroup, "Overlap");

                double columnWidth = 0.4;


                // Counts the sibling series drawn as clustered column or bar types. Series that
                // take a clustered chart-level type without their own ChartType attribute are counted too.
                int iSameTypeSeriesCount = seriesParentNode.SelectNodes(@"series[@ChartType="
                    + (int)XlChartType.xlColumnClustered + " or @ChartType="
                    + (int)XlChartType.xlCylinderColClustered + " or @ChartType="
                    + (int)XlChartType.xlConeColClustered + " or @ChartType="
                    + (int)XlChartType.xlPyramidColClustered + " or @ChartType="
                    + (int)XlChartType.xlBarClustered + " or @ChartType="
                    + (int)XlChartType.xl3DBarClustered + " or @ChartType="
                    + (int)XlChartType.xlCylinderBarClustered + " or @ChartType="
                    + (int)XlChartType.xlConeBarClustered + " or @ChartType="
                    + (int)XlChartType.xlPyramidBarClustered
                    + "]").Count;
                if (Array.IndexOf(new XlChartType[] { XlChartType.xlColumnClustered, XlChartType.xlCylinderColClustered,
                    XlChartType.xlConeColClustered, XlChartType.xlPyramidColClustered, XlChartType.xlBarClustered,
                    XlChartType.xl3DBarClustered, XlChartType.xlCylinderBarClustered, XlChartType.xlConeBarClustered,
                    XlChartType.xlPyramidBarClustered }, (XlChartType)totalChartType) >= 0)
                {
                    // When the chart-wide type is clustered, series without their own ChartType
                    // take that type, so they are added to the count.
                    iSameTypeSeriesCount += seriesParentNode.SelectNodes("series[not(@ChartType)]").Count;
                }
                // Each category slot holds the clustered series plus the gap, with the gap
                // measured in series widths. Two series with the fallback GapWidth of 150 give
                // columnWidth = 1 / (2 + 1.5) ≈ 0.286, so PointWidth ≈ 0.571 of the slot.
                columnWidth = 1 / (iSameTypeSeriesCount + Util.GetXmlAttrInt(eleChartGroup, "GapWidth", 150) / 100.0);
                seri["PointWidth"] = (columnWidth * iSameTypeSeriesCount).ToString();
            }
        }

        /// <summary>
        /// Builds the label text from the control's keywords (#SER, #VALX, #VAL, #PERCENT), joined
        /// with the node's Separator through Pubfunc.f_appItemToList, then sets position and font.
        /// A missing node, or ifHas false, leaves other series without labels and explicitly turns
        /// pie and doughnut labels off.
        /// </summary>
        private static void ExportDataLabel(XmlElement node, Series seri, string numberFormat, string numberFormatLocal)
        {
            if (node == null || !Util.GetXmlAttrBool(node, "ifHas"))
            {
                if (seri.ChartType == SeriesChartType.Pie
                    || seri.ChartType == SeriesChartType.Doughnut)
                {
                    seri["PieLabelStyle"] = "Disabled";
                }

                return;
            }


            seri.IsValueShownAsLabel = true;

            string sDataLabel = "";
            string strSeperator = Util.GetXmlAttrStr(node, "Separator", "");

            if (Util.GetXmlAttrBool(node, "ShowSeriesName"))
            {
                Pubfunc.f_appItemToList("#SER", ref sDataLabel, strSeperator);
            }
            if (Util.GetXmlAttrBool(node, "ShowCategoryName"))
            {
                Pubfunc.f_appItemToList("#VALX", ref sDataLabel, strSeperator);
            }

            // With NumberFormatLinked and a cell format found by getValues, the cell format is
            // kept; otherwise the node's own NumberFormat and NumberFormatLocal are used.
            // XlFormat2MsChartFormat returns nothing unless both strings are non-empty.
            if (Util.GetXmlAttrBool(node, "ShowValue"))
            {
                string valueFormat = "#VAL";
                //如果单元格数字格式与图表坐标轴数字格式链接，则使用单元格的数字格式
                if (Util.GetXmlAttrBool(node, "NumberFormatLinked") && (
                    !string.IsNullOrEmpty(numberFormat) || !string.IsNullOrEmpty(numberFormatLocal)))
                {
                    //已经在getValues函数中通过m_oEsFormat得到了第一个值的 numberFormat numberFormatLocal，
                    //如果坐标轴中有其它值而单元格的数字格式与图表坐标轴数字格式链接，则不需要再次处理到这里。
                }
                else
                {
                    numberFormat = Util.GetXmlAttrStr(node, "NumberFormat", "");
                    numberFormatLocal = Util.GetXmlAttrStr(node, "NumberFormatLocal", "");
                }

                // A converted format is appended in braces, e.g. #VAL{N2}, so the value is drawn
                // with two decimals and group separators.
                string strDataLabelNumberFormat = XlFormat2MsChartFormat(numberFormat, numberFormatLocal);

                if (!string.IsNullOrEmpty(strDataLabelNumberFormat))
                {
                    valueFormat += "{" + strDataLabelNumberFormat + "}";
                }

                Pubfunc.f_appItemToList(valueFormat, ref sDataLabel, strSeperator);
            }
            if (Util.GetXmlAttrBool(node, "ShowPercentage"))
            {
                Pubfunc.f_appItemToList("#PERCENT{P0}", ref sDataLabel, strSeperator);
                //{P0}代表显示0位小数百分比
            }

            // A label that is exactly #VAL is not assigned, because IsValueShownAsLabel already
            // shows the plain value. Any other combination replaces the default label, and for
            // pies and doughnuts each point's legend text is set to its axis label.
            if (!string.IsNullOrEmpty(sDataLabel) && sDataLabel != "#VAL")
            {
                seri.Label = sDataLabel;
                if (IsPieOrDoughnutChart(seri.ChartType))
                {
                    foreach (DataPoint dataPoint in seri.Points)
                    {
                        dataPoint.LegendText = dataPoint.AxisLabel;
                    }
                }
            }

            // Label position depends on the series type; see SetDataLabelPosition.
            SetDataLabelPosition(node, seri);


            // Without a Font child the points keep the control's default label font and colour.
            if (node.SelectSingleNode("Font") != null)
            {
                Color foreColor = Color.Black;
                Font dataLabelFont = ExportFont(node, out foreColor);
                // When ShowValue is off and no other label part is chosen, the label colour is set
                // to transparent, which hides value text that IsValueShownAsLabel would still draw.
                if (!Util.GetXmlAttrBool(node, "ShowValue") && string.IsNullOrEmpty(sDataLabel))
                {//不显示时，设置文字颜色为透明
                    foreColor = Color.Transparent;
                }
                foreach (DataPoint dataPoint in seri.Points)
                {
                    dataPoint.Font = dataLabelFont;
                    dataPoint.LabelForeColor = foreColor;
                }
            }

        }

        /// <summary>
        /// Translates the Excel label position into one custom property per type family:
        /// BarLabelStyle for bars, LabelStyle for point, line, column, area and radar-like types,
        /// and PieLabelStyle for pies and doughnuts. Position falls back to best fit, which gives
        /// Center on a line but matches no case on a bar or pie, so nothing is set there. Types
        /// outside these families, such as StackedColumn, get no position.
        /// </summary>
        private static void SetDataLabelPosition(XmlElement dlNode, Series seri)
        {
            XlDataLabelPosition position = (XlDataLabelPosition)Util.GetXmlAttrInt(dlNode, "Position", (int)XlDataLabelPosition.xlLabelPositionBestFit);
            string position_str = "";
            switch (seri.ChartType)
            {
                case SeriesChartType.Bar:
                    switch (position)
                    {
                        case XlDataLabelPosition.xlLabelPositionCenter:
                        case XlDataLabelPosition.xlLabelPositionCustom:
                            position_str = @"Center";
                            break;
                        case XlDataLabelPosition.xlLabelPositionLeft:
                        case XlDataLabelPosition.xlLabelPositionMixed:
                            position_str = @"Left";
                            break;
                        case XlDataLabelPosition.xlLabelPositionOutsideEnd:
                            position_str = @"Outside";
                            break;
                        case XlDataLabelPosition.xlLabelPositionRight:
                            position_str = @"Right";
                            break;
                        default:
                            break;
                    }
                    if (!string.IsNullOrEmpty(position_str))
                    {
                        seri[@"BarLabelStyle"] = position_str;
                    }
                    return;
                case SeriesChartType.Point:
                case SeriesChartType.Bubble:
                case SeriesChartType.Line:
                case SeriesChartType.Spline:
                case SeriesChartType.StepLine:
                case SeriesChartType.Column:
                case SeriesChartType.Area:
                case SeriesChartType.SplineArea:
                case SeriesChartType.Range:
                case SeriesChartType.SplineRange:
                case SeriesChartType.Radar:
                case SeriesChartType.Polar:
                    switch (position)
                    {
                        case XlDataLabelPosition.xlLabelPositionCenter:
                        case XlDataLabelPosition.xlLabelPositionBestFit:
                            position_str = @"Center";
                            break;
                        case XlDataLabelPosition.xlLabelPositionAbove:
                        case XlDataLabelPosition.xlLabelPositionLeft:
                        case XlDataLabelPosition.xlLabelPositionOutsideEnd:
                        case XlDataLabelPosition.xlLabelPositionMixed:
                        case XlDataLabelPosition.xlLabelPositionCustom:
                            position_str = @"Top";
                            break;
                        case XlDataLabelPosition.xlLabelPositionBelow:
                        case XlDataLabelPosition.xlLabelPositionInsideEnd:
                        case XlDataLabelPosition.xlLabelPositionInsideBase:
                            position_str = @"Bottom";
                            break;
                        default:
                            break;
                    }
                    if (!string.IsNullOrEmpty(position_str))
                    {
                        seri[@"LabelStyle"] = position_str;
                    }
                    return;
                default:
                    break;
            }

            if (IsPieOrDoughnutChart(seri.ChartType))
            {
                switch (position)
                {
                    case XlDataLabelPosition.xlLabelPositionCenter:
                    case XlDataLabelPosition.xlLabelPositionInsideEnd:
                    case XlDataLabelPosition.xlLabelPositionCustom:
                        position_str = @"Inside";
                        break;
                    case XlDataLabelPosition.xlLabelPositionOutsideEnd:
                        position_str = @"Outside";
                        break;
                    default:
                        break;
                }
                if (!string.IsNullOrEmpty(position_str))
                {
                    //字符串格式=”Inside”,”Outside”,”Disabled”
                    seri[@"PieLabelStyle"] = position_str;
                }
            }


        }

        /// <summary>
        /// Adds a title only when chartOption/title has a non-empty caption. Its font and colour
        /// come from the title's Font child, falling back to bold 14 pt Trebuchet MS in black.
        /// </summary>
        private static void ExportTitle(Chart chartCtl, XmlElement chartNode)
        {
            XmlElement titleroot = chartNode.SelectSingleNode("chartOption/title") as XmlElement;
            if (titleroot == null)
            {
                return;
            }
            if (titleroot.Attributes["caption"] == null || titleroot.Attributes["caption"].Value == "")
            {
                return;
            }

            Color foreColor = Color.Black;
            Font titleFont = ExportFont(titleroot, out foreColor, true);

            Title title = chartCtl.Titles.Add(titleroot.Attributes["caption"].Value);
            title.Font = titleFont;
            title.ForeColor = foreColor;

        }

        /// <summary>
        /// Reads Weight, LineStyle and Color from a Border element, starting from 1 px solid black
        /// for each one that is absent. Hairline and thin give 1 px, medium 2 px and thick 3 px,
        /// with 1 px for any other weight. Line styles with no case stay solid, and slant dash-dot
        /// is drawn as dash-dot.
        /// </summary>
        private static void ExportBorder(XmlElement oBorderNode, out ChartDashStyle lineStyle, out int lineWidth, out Color lineColor)
        {
            lineWidth = 1;
            lineStyle = ChartDashStyle.Solid;
            lineColor = System.Drawing.Color.Black;
            if (oBorderNode.HasAttribute("Weight"))
            {
                XlBorderWeight eWeight = (XlBorderWeight)ConvertHelper.ToInt32(oBorderNode.GetAttribute("Weight"));
                switch (eWeight)
                {
                    case XlBorderWeight.xlHairline:
                    case XlBorderWeight.xlThin:
                        lineWidth = 1;
                        break;
                    case XlBorderWeight.xlMedium:
                        lineWidth = 2;
                        break;
                    case XlBorderWeight.xlThick:
                        lineWidth = 3;
                        break;
                    default:
                        lineWidth = 1;
                        break;
                }
            }
            if (oBorderNode.HasAttribute("LineStyle"))
            {
                XlLineStyle eStyle = (XlLineStyle)ConvertHelper.ToInt32(oBorderNode.GetAttribute("LineStyle"));

                ChartDashStyle dsStyle = ChartDashStyle.Solid;
                switch (eStyle)
                {
                    case XlLineStyle.xlDash:
                        dsStyle = ChartDashStyle.Dash;
                        break;
                    case XlLineStyle.xlDashDot:
                    case XlLineStyle.xlSlantDashDot:
                        dsStyle = ChartDashStyle.DashDot;
                        break;
                    case XlLineStyle.xlDashDotDot:
                        dsStyle = ChartDashStyle.DashDotDot;
                        break;
                    case XlLineStyle.xlDot:
                        dsStyle = ChartDashStyle.Dot;
                        break;
                    default:
                        break;
                }
                lineStyle = dsStyle;
            }
            if (oBorderNode.HasAttribute("Color"))
            {
                lineColor = System.Drawing.ColorTranslator.FromHtml(oBorderNode.GetAttribute("Color"));
            }
        }

        /// <summary>
        /// Builds a font from the parent's Font child. FontName falls back to Trebuchet MS and
        /// FontSize to 14pt for titles or 10pt otherwise. A non-numeric size loses its last two
        /// characters, so "12pt" becomes 12. ForeColor stays black when absent. With no Font child,
        /// titles get bold 14 and other elements regular 10; with a Font child, boldness comes only
        /// from FontStyle.
        /// </summary>
        private static Font ExportFont(XmlElement parentNode, out Color foreColor, bool isTitle = false)
        {
            Font dataLabelFont;
            XmlElement oFontNodeDft = parentNode.SelectSingleNode("Font") as XmlElement;
            foreColor = Color.Black;
            if (oFontNodeDft != null)
            {
                string FontSize = Util.GetXmlAttrStr(oFontNodeDft, "FontSize", isTitle ? "14pt" : "10pt");
                FontStyle dataLabelFontStyle = FontStyle.Regular;
                dataLabelFontStyle = GetFontStyle(oFontNodeDft);
                if (!VBFuncs.IsNumeric(FontSize))
                {
                    FontSize = FontSize.Substring(0, FontSize.Length - 2);
                }
                dataLabelFont = new Font(Util.GetXmlAttrStr(oFontNodeDft, "FontName", "Trebuchet MS"),
                    (float)Convert.ToDouble(FontSize), dataLabelFontStyle);

                if (oFontNodeDft.HasAttribute("ForeColor"))
                {
                    foreColor = ColorTranslator.FromHtml(oFontNodeDft.GetAttribute("ForeColor"));
                }
            }
            else
            {
                if (isTitle)
                {
                    dataLabelFont = new Font("Trebuchet MS", 14, FontStyle.Bold);
                }
                else
                {
                    dataLabelFont = new Font("Trebuchet MS", 10, FontStyle.Regular); //不能设空，否则导致不显示                    
                }
            }
            return dataLabelFont;
        }

        /// <summary>
        /// Axis settings come from chartOption/axes elements, and only when there are none are
        /// axes/axis elements tried. Each element is applied on its own to the given area.
        /// </summary>
        private static void ExportAxes(ChartArea area, XmlElement chartNode)
        {
            XmlNodeList xNodeList = chartNode.SelectNodes("chartOption/axes");
            if (xNodeList == null || xNodeList.Count == 0)
            {
                xNodeList = chartNode.SelectNodes("axes/axis");
            }
            if (xNodeList == null || xNodeList.Count == 0)
            {
                return;
            }
            foreach (XmlElement oNode in xNodeList)
            {
                ExportAxis(oNode, area);
            }

        }


        /// <summary>
        /// The required type attribute (x, y or z, in any case) chooses the axis, and AxisGroup 2
        /// selects the secondary X or Y axis. Z axes and unknown types return without changes.
        /// </summary>
        private static void ExportAxis(XmlElement axisNode, ChartArea area)
        {
            Axis axis = null; //MSChart的坐标轴
            bool iscategory = false; // 分类轴
            bool valuecategory = false; // 数值轴

            switch (axisNode.Attributes["type"].Value.ToLower())
            {
                case "x":
                    if (XlAxisGroup.xlSecondary == (XlAxisGroup)(Util.GetXmlAttrInt(axisNode, "AxisGroup", 1)))
                    {
                        axis = area.AxisX2;
                    }
                    else
                    {
                        axis = area.AxisX;
                    }

                    iscategory = true;
                    break;
                case "y":
                    if (XlAxisGroup.xlSecondary == (XlAxisGroup)(Util.GetXmlAttrInt(axisNode, "AxisGroup", 1)))
                    {
                        axis = area.AxisY2;
                    }
                    else
                    {
                        axis = area.AxisY;
                    }

                    valuecategory = true;
                    break;
                case "z":
                    axis = null;
                    break;
            }

            if (axis == null)
            {
                return;
            }

            // The axis title font comes from the axis element's own Font child, not from the title
            // element.
            XmlElement oNodeTitle = axisNode.SelectSingleNode("title") as XmlElement;
            if (oNodeTitle != null && oNodeTitle.HasAttribute("caption"))
            {
                axis.Title = oNodeTitle.Attributes["caption"].Value;

                if (axisNode.SelectSingleNode("Font") != null)
                {

                    Color foreColor = Color.Black;
                    Font titleFont = ExportFont(axisNode, out foreColor);
                    axis.TitleFont = titleFont;
                    axis.TitleForeColor = foreColor;
                }
            }

            // Gridlines are shown only when requested, because NotSet hides them. Shown lines are
            // grey with alpha 64 of 255, the same colour as the default chart border.
            Grid axisMajorGrid = axis.MajorGrid;
            //是否显示網絡線, 實線
            axisMajorGrid.LineDashStyle = Util.GetXmlAttrBool(axisNode, "HasMajorGridlines", false) ? ChartDashStyle.Solid : ChartDashStyle.NotSet;

            Grid axisMinorGrid = axis.MinorGrid;

            axisMinorGrid.LineDashStyle = Util.GetXmlAttrBool(axisNode, "HasMinorGridlines", false) ? ChartDashStyle.Solid : ChartDashStyle.NotSet;

            if (axis.MajorGrid.LineDashStyle != ChartDashStyle.NotSet)
            {
                axis.MajorGrid.LineColor = System.Drawing.Color.FromArgb(64, 64, 64, 64);
            }
            if (axis.MinorGrid.LineDashStyle != ChartDashStyle.NotSet)
            {
                axis.MinorGrid.LineColor = System.Drawing.Color.FromArgb(64, 64, 64, 64);
            }


            // Tick mark codes are converted by XlTickMark2MsChartTickMark. Minor tick marks also
            // need Enabled, which is set only when their style is not None.
            if (axisNode.HasAttribute("MajorTickMark"))
            {
                axis.MajorTickMark.TickMarkStyle = XlTickMark2MsChartTickMark((XlTickMark)Convert.ToInt32(axisNode.GetAttribute("MajorTickMark")));
            }
            if (axisNode.HasAttribute("MinorTickMark"))
            {
                axis.MinorTickMark.TickMarkStyle = XlTickMark2MsChartTickMark((XlTickMark)Convert.ToInt32(axisNode.GetAttribute("MinorTickMark")));
                if (axis.MinorTickMark.TickMarkStyle != TickMarkStyle.None)
                {
                    axis.MinorTickMark.Enabled = true;
                }
            }


            // A fixed maximum or minimum is applied only when the matching IsAuto flag is false
            // and the value is above zero, so an explicit minimum of 0 or below leaves the
            // automatic scale.
            if (!Util.GetXmlAttrBool(axisNode, "MaximumScaleIsAuto", true)
                && Util.GetXmlAttrInt(axisNode, "MaximumScale") > 0)
            {
                axis.Maximum = Util.GetXmlAttrInt(axisNode, "MaximumScale");
            }
            if (!Util.GetXmlAttrBool(axisNode, "MinimumScaleIsAuto", true)
                && Util.GetXmlAttrInt(axisNode, "MinimumScale") > 0)
            {
                axis.Minimum = Util.GetXmlAttrInt(axisNode, "MinimumScale");
            }

            // On category axes the spacing values count categories: a TickLabelSpacing of 2 labels
            // every second category.
            if (iscategory)
            {
                if (Util.GetXmlAttrInt(axisNode, "TickLabelSpacing") > 0)
                {
                    axis.LabelStyle.Interval = Util.GetXmlAttrInt(axisNode, "TickLabelSpacing");
                }

                if (Util.GetXmlAttrInt(axisNode, "TickMarkSpacing") > 0)
                {
                    axis.MajorTickMark.Interval = Util.GetXmlAttrInt(axisNode, "TickMarkSpacing");
                }

            }
            else if (valuecategory)
            {
                // On value axes an explicit major unit sets the grid, tick and label intervals
                // together. HasAutoMajorUnit decides when it is present, with 0 meaning an
                // explicit unit. Otherwise MajorUnitIsAuto decides, with automatic as the
                // fallback.
                double iInterval = 0;
                bool hasAutoMajorUnit = false;
                if (axisNode.HasAttribute("HasAutoMajorUnit"))
                {
                    if (Convert.ToDouble(axisNode.GetAttribute("HasAutoMajorUnit")) == 0)
                    {
                        if (Util.GetXmlAttrInt(axisNode, "MajorUnit") > 0)
                        {
                            iInterval = Convert.ToDouble(axisNode.GetAttribute("MajorUnit"));
                        }
                    }
                }
                else if (!Util.GetXmlAttrBool(axisNode, "MajorUnitIsAuto", true)
                    && Util.GetXmlAttrInt(axisNode, "MajorUnit") > 0)
                {
                    iInterval = Convert.ToDouble(axisNode.GetAttribute("MajorUnit"));
                }

                if (iInterval > 0)
                {
                    axis.MajorGrid.Interval = iInterval;
                    axis.MajorTickMark.Interval = iInterval;
                    axis.LabelStyle.Interval = iInterval;
                }

                // The minor unit depends only on MinorUnitIsAuto and sets the minor grid and tick
                // intervals.
                iInterval = 0;
                if (!Util.GetXmlAttrBool(axisNode, "MinorUnitIsAuto", true) && Util.GetXmlAttrInt(axisNode, "MinorUnit", 0) > 0)
                {
                    iInterval = Convert.ToDouble(axisNode.GetAttribute("MinorUnit"));
                }
                if (iInterval > 0)
                {
                    axis.MinorGrid.Interval = iInterval;
                    axis.MinorTickMark.Interval = iInterval;
                }
            }

            //年月时间刻度单位


            if (iscategory && Util.GetXmlAttrInt(axisNode, "CategoryType", (int)XlCategoryType.xlCategoryScale) == (int)XlCategoryType.xlTimeScale)
            {
                axis.LabelStyle.IntervalType = XlUnitScale2IntervalType(Util.GetXmlAttrInt(axisNode, "BaseUnit", -1), axis.LabelStyle.IntervalType);
                axis.MajorGrid.IntervalType = XlUnitScale2IntervalType(Util.GetXmlAttrInt(axisNode, "MajorUnitScale", -1), axis.MajorGrid.IntervalType);
                axis.MajorTickMark.IntervalType = XlUnitScale2IntervalType(Util.GetXmlAttrInt(axisNode, "MajorUnitScale", -1), axis.MajorTickMark.IntervalType);
                axis.MinorGrid.IntervalType = XlUnitScale2IntervalType(Util.GetXmlAttrInt(axisNode, "MinorUnitScale", -1), axis.MinorGrid.IntervalType);
                axis.MinorTickMark.IntervalType = XlUnitScale2IntervalType(Util.GetXmlAttrInt(axisNode, "MinorUnitScale", -1), axis.MinorTickMark.IntervalType);
            }

            ExportTickLabels(axis, axisNode);

            axis.LabelStyle.IsEndLabelVisible = false;

        }

        /// <summary>
        /// Without a TickLabels child the axis keeps its label defaults. The format is applied only
        /// when XlFormat2MsChartFormat returns one, while font and colour are set either way
        /// through ExportFont's fallbacks. IsLabelAutoFit lets the control resize or angle labels
        /// to fit.
        /// </summary>
        private static void ExportTickLabels(Axis ax, XmlElement axisNode)
        {
            XmlElement TickLabelsNode = axisNode.SelectSingleNode("TickLabels") as XmlElement;
            if (TickLabelsNode == null)
            {
                return;
            }

            string NumberFormat = Util.GetXmlAttrStr(TickLabelsNode, "NumberFormat", "");
            string NumberFormatLocal = Util.GetXmlAttrStr(TickLabelsNode, "NumberFormatLocal", "");
            string msChartFormat = XlFormat2MsChartFormat(NumberFormat, NumberFormatLocal);
            if (!string.IsNullOrEmpty(msChartFormat)) { ax.LabelStyle.Format = msChartFormat; }

            Color foreColor = Color.Black;
            Font tickLabelFont = ExportFont(TickLabelsNode, out foreColor);
            ax.LabelStyle.Font = tickLabelFont;
            ax.LabelStyle.ForeColor = foreColor;
            ax.IsLabelAutoFit = true;
        }

        // 按Excel规则判断是否日期：
        //aaaa | 2005/3/17  |  2005年3月17日星期四
		//aaa | 2005/3/17  | 星期四
		//m/d/yyyy | 2007/10/17
		//yyyy年m月d日 h:mm AM/PM | 2007/10/17 1:59 | 2007年10月17日 1:59
		//m/d/yyyy h:mm | 2007/10/17 1:59
		//yyyy年m月d日 h:mm | 2007年10月17日 1:59
		//yy/m/d | 07/10/17  | 07年10月17日
		//yy年m月d日 | 07年10月17日
		//mm/dd/yy | 10/17/07 | 1917年10月17日
		//m/d/yy | 10/17/07  | 07年10月17日
		//m/d | 10/17 | 10月17日
		//m"月"d"日" | 10月17日
		//d-mmm | 17-Oct
		//d-mmm-yy | 17-Oct-07
		//dd/mmm/yy | 17/Oct/07
		//mmm-yy | 10-07  | 10年七月
		//mmmmm/yy | 10/07  | 十/98或十月98????
		//mmmmm | 10
		//yyyy/m/d h:mm | 2007/10/17 0:00 | 2007年10月17日 0:00
		//yyyy年m月d日 h:mm | 2007年10月17日 0:00
		//h:mm | 0:00
		//h"时"mm"分" | 0时00分
		//h:mm AM/PM | 12:00 AM | 上午12:00
		//h"时"mm"分" 上/下午 | 0时00分 上/下午 (# xlFormat2MsChartFormat(null,null) = t7)
		//h:mm:ss | 0:00:00
		//h"时"mm"分"ss"秒" | 0时00分00秒
		//h:mm:ss AM/PM | 12:00:00 AM | 上午12:00:00
		//h"时"mm"分"ss"秒" 上/下午 | 0时00分00秒 上/下午  (# xlFormat2MsChartFormat(null,null) = t8)
		//[DBNum1]h"时"mm"分" | 0时00分 # xlFormat2MsChartFormat(null,null) = t9
		//[DBNum1]上/下午" h"时"mm"分" | 上/下午0时00分 # xlFormat2MsChartFormat(null,null) = t10
		//yyyy/m/d | 2007/10/17  | 2007年10月17日
		//yyyy年m月d日 | 2007年10月17日


        private static string XlFormat2MsChartFormat(string sNumberFormat, string sNumberFormatLocal)
        {
            //Excel ==> MsChart
            if (string.IsNullOrEmpty(sNumberFormat) || string.IsNullOrEmpty(sNumberFormatLocal))
            {
                // If either format string is missing there is no conversion, and the chart uses
                // its default formatting.
                return "";
            }
            // General and the ;;; format also return an empty string, so the value is drawn
            // unformatted.
            if (sNumberFormat.ToLower() == @"general")
            {
                return "";
            }
            if (sNumberFormat.ToLower() == @";;;")
            {
                return "";
            }

            // Converts an Excel number format into a .NET format string: percent formats become P,
            // other numeric formats C, N or F plus a decimal count, and everything else is treated
            // as a date or time. The decimal count takes the dot position from the format and
            // counts the zeros that follow it in the local format.
            int iDecimalNum = 0;
            int DotPos = 0;
            string CurrencySymbol, strTemp;
            int Separator = 0;
            string msChartFormatString = "";

            // For example, 0.00% with local 0.00% finds the dot at 1, counts the zeros at 2 and 3,
            // and stops at %, giving P2. Without a dot, as in 0%, the result is P0.
            if (sNumberFormat.EndsWith("%"))
            {
                iDecimalNum = 0;
                DotPos = sNumberFormat.IndexOf(@".");
                if (DotPos != -1 && DotPos != sNumberFormatLocal.Length)
                {
                    for (int i = DotPos + 1; i < sNumberFormatLocal.Length; i++)
                    {
                        if (sNumberFormatLocal.Substring(i, 1) != @"0")
                        {
                            break;
                        }
                        iDecimalNum++;
                    }
                }
                msChartFormatString = "P" + iDecimalNum.ToString();
            }
            else if (sNumberFormat.IndexOf("0") > -1 ||
                       sNumberFormat.IndexOf(@"#") > -1)
            {
                // A format starting with $ is treated as currency, with the local format's first
                // character taken as the symbol. Only whether a symbol exists matters, because the
                // result is just C plus the decimal count.
                if (sNumberFormat.StartsWith(@"$")) { CurrencySymbol = sNumberFormatLocal.Substring(0, 1); }
                else { CurrencySymbol = ""; }

                iDecimalNum = 0;
                DotPos = sNumberFormat.IndexOf('.');
                if (DotPos != -1 && DotPos != sNumberFormatLocal.Length)
                {
                    for (int i = DotPos + 1; i < sNumberFormatLocal.Length; i++)
                    {
                        if (sNumberFormatLocal.Substring(i, 1) != @"0")
                        {
                            break;
                        }
                        iDecimalNum++;
                    }
                }

                // A comma after the first character means grouping. So #,##0.00 gives N2, 0.0
                // gives F1 and $#,##0 gives C0.
                if (sNumberFormat.IndexOf(@",") > 0) { Separator = 1; }
                else { Separator = 0; }

                if (CurrencySymbol != "") { msChartFormatString = "C"; }
                else if (Separator == 1) { msChartFormatString = "N"; }
                else { msChartFormatString = "F"; }
                msChartFormatString = msChartFormatString + iDecimalNum.ToString();
            }
            else
            { //日期格式
                // Any other format is handled as a date or time, and only the first section before
                // a semicolon is kept in both strings.
                strTemp = "";
                if (sNumberFormat.IndexOf(";") > 0) { sNumberFormat = sNumberFormat.Split(';')[0]; }
                if (sNumberFormatLocal.IndexOf(";") > 0) { sNumberFormatLocal = sNumberFormatLocal.Split(';')[0]; }
                // The switch sets a code in strTemp, but the value returned is the local format
                // itself. strTemp only decides, through a leading d, whether month letters are
                // raised to upper case. Time codes starting with t and unmatched formats return
                // the local format unchanged, e.g. h:mm.
                switch (sNumberFormat)
                {
                    case "aaaa":
                        strTemp = @"d7";
                        break;
                    case "aaa":
                        strTemp = @"d8";
                        break;
                    case "m/d/yyyy":
                        strTemp = @"d9";
                        break;
                    case "yyyy/m/d h:mm AM/PM":
                        strTemp = @"d10";
                        break;
                    case "m/d/yyyy h:mm":
                        strTemp = @"d11";
                        break;
                    case "yy/m/d":
                        strTemp = @"d12";
                        break;
                    case "m/d":
                        strTemp = @"d13";
                        break;
                    case "m/d/yy":
                        strTemp = @"d14";
                        break;
                    case "mm/dd/yy":
                        strTemp = @"d15";
                        break;
                    case "d-mmm":
                        strTemp = @"d16";
                        break;
                    case "d-mmm-yy":
                        strTemp = @"d17";
                        break;
                    case "dd/mmm/yy":
                        strTemp = @"d18";
                        break;
                    case "mmm-yy":
                        strTemp = @"d19";
                        break;
                    case "mmmmm/yy":
                        strTemp = @"d20";
                        break;
                    case "mmmmm":
                        strTemp = @"d21";
                        break;
                    case "yyyy/m/d h:mm":
                        strTemp = @"d23";
                        break;
                    case "h:mm":
                        strTemp = @"t1";
                        break;
                    case "h:mm AM/PM":
                        strTemp = @"t2";
                        break;
                    case "h:mm:ss":
                        strTemp = @"t3";
                        break;
                    case "h:mm:ss AM/PM":
                        strTemp = @"t4";
                        break;
                    case "yyyy/m/d":
                        strTemp = @"d";
                        break;
                    default:

                        // Localized patterns are built from resource strings and compared exactly
                        // with the format. A match only sets the code.
                        if (sNumberFormat == "[DBNum1]yyyy\"" + mRm.GetString("R84025") + "\"m\"" + mRm.GetString("R84026") + "\"d\"" + mRm.GetString("R84027") + "\"")
                        {//2012年8月2日
                            strTemp = @"d1";
                            break;
                        }
                        else if (sNumberFormat == "[DBNum1]yyyy\"" + mRm.GetString("R84025") + "\"m\"" + mRm.GetString("R84026") + "\"")
                        { //2012年8月
                            strTemp = @"d2";
                            break;
                        }
                        else if (sNumberFormat == "[DBNum1]m\"" + mRm.GetString("R84026") + "\"d\"" + mRm.GetString("R84027") + "\"")
                        { //7月8日
                            strTemp = @"d3";
                            break;
                        }
                        else if (sNumberFormat == "m\"" + mRm.GetString("R84026") + "\"d\"" + mRm.GetString("R84027") + "\"yyyy\"" + mRm.GetString("R84025") + "\"")
                        { //7月8日2006年
                            strTemp = @"d4";
                            break;
                        }
                        else if (sNumberFormat == "yyyy\"" + mRm.GetString("R84025") + "\"m\"" + mRm.GetString("R84026") + "\"")
                        {//2006年7月
                            strTemp = @"d5";
                            break;
                        }
                        else if (sNumberFormat == "m\"" + mRm.GetString("R84026") + "\"d\"" + mRm.GetString("R84027") + "\"")
                        {//7月8日
                            strTemp = @"d6";
                            break;
                        }
                        else if (sNumberFormat == "h\"" + mRm.GetString("R84028") + "\"mm\"" + mRm.GetString("R84029") + "\"")
                        {//8时8分
                            strTemp = @"t5";
                            break;
                        }
                        else if (sNumberFormat == "h\"" + mRm.GetString("R84028") + "\"mm\"" + mRm.GetString("R84029") + "\"ss\"" + mRm.GetString("R84030") + "\"")
                        { //8时8分8秒
                            strTemp = @"t6";
                            break;
                        }
                        else if (sNumberFormat == mRm.GetString("R84257") + "h\"" + mRm.GetString("R84028") + "\"mm\"" + mRm.GetString("R84029") + "\"")
                        { //上/下午8时8分
                            strTemp = @"t7";
                            break;
                        }
                        else if (sNumberFormat == mRm.GetString("R84257") + "h\"" + mRm.GetString("R84028") + "\"mm\"" + mRm.GetString("R84029") + "\"ss\"" + mRm.GetString("R84030") + "\"")
                        { //上/下午8时8分8秒
                            strTemp = @"t8";
                            break;
                        }
                        else if (sNumberFormat == "[DBNum1]h\"" + mRm.GetString("R84028") + "\"mm\"" + mRm.GetString("R84029") + "\"")
                        { //8时8分
                            strTemp = @"t9";
                            break;
                        }
                        else if (sNumberFormat == "[DBNum1]" + mRm.GetString("R84257") + "h\"" + mRm.GetString("R84028") + "\"mm\"" + mRm.GetString("R84029") + "\"")
                        {//上午8时8分
                            strTemp = @"t10";
                            break;
                        }

                        break;
                }

                if (string.IsNullOrEmpty(msChartFormatString))
                {
                    // In date formats, lower-case m means month in Excel but minutes in .NET, so
                    // it is raised to M. When the local format has a space, only the part before
                    // it is raised and h after it becomes H, so yyyy/m/d h:mm gives yyyy/M/d H:mm.
                    // Without a space every m is raised, so yyyy/m/d gives yyyy/M/d.
                    if (strTemp.StartsWith(@"d"))
                    {
                        if (sNumberFormatLocal.IndexOf(@" ") > 0)
                        {
                            string sTemp1 = sNumberFormatLocal.Substring(0, sNumberFormatLocal.IndexOf(@" "));
                            string sTemp2 = sNumberFormatLocal.Substring(sNumberFormatLocal.IndexOf(@" "));
                            sTemp1 = sTemp1.Replace("m", "M");
                            sTemp2 = sTemp2.Replace("h", "H");
                            sNumberFormatLocal = sTemp1 + sTemp2;
                        }
                        else
                        {
                            sNumberFormatLocal = sNumberFormatLocal.Replace("m", "M");
                        }
                    }

                    msChartFormatString = sNumberFormatLocal;
                }
            }

            return msChartFormatString;
        }

        /// <summary>
        /// 将Excel的时间刻度单位，转换为MsChart的DateTimeIntervalType
        /// </summary>
        /// <param name="XlUnitScale"></param>
        /// <returns></returns>
        private static DateTimeIntervalType XlUnitScale2IntervalType(int XlUnitScale, DateTimeIntervalType intervalType)
        {
            // Codes 0, 1 and 2 select days, months and years. Any other value, including the -1
            // fallback used by ExportAxis, returns the interval type passed in.
            int iMsChartIntervalType = -1;

            switch (XlUnitScale)
            {
                case 0:
                    iMsChartIntervalType = (int)DateTimeIntervalType.Days;
                    break;
                case 1:
                    iMsChartIntervalType = (int)DateTimeIntervalType.Months;
                    break;
                case 2:
                    iMsChartIntervalType = (int)DateTimeIntervalType.Years;
                    break;
                default:
                    break;
            }

            if (iMsChartIntervalType > -1)
            {
                intervalType = (DateTimeIntervalType)iMsChartIntervalType;
            }
            return intervalType;
        }



        /// <summary>
        /// 将Excel的XlTickMark，转换为MsChart的TickMark属性
        /// </summary>
        /// <param name="iMajorTickMark"></param>
        /// <returns></returns>
        private static TickMarkStyle XlTickMark2MsChartTickMark(XlTickMark iMajorTickMark)
        {
            // Tick mark codes with no case fall back to marks outside the plot area.
            TickMarkStyle tickMarkStyle = TickMarkStyle.OutsideArea;//输出到绘图之外
            switch (iMajorTickMark)
            {
                case XlTickMark.xlTickMarkNone:
                    tickMarkStyle = TickMarkStyle.None;
                    break;
                case XlTickMark.xlTickMarkInside:
                    tickMarkStyle = TickMarkStyle.InsideArea;
                    break;
                case XlTickMark.xlTickMarkOutside:
                    tickMarkStyle = TickMarkStyle.OutsideArea;
                    break;
                case XlTickMark.xlTickMarkCross:
                    tickMarkStyle = TickMarkStyle.AcrossAxis;
                    break;
                default:
                    break;
            }
            return tickMarkStyle;
        }

        private static void ExportLegend(Chart chartCtl, XmlElement chartNode)
        {
            XmlElement legendNode = chartNode.SelectSingleNode("chartOption/legend") as XmlElement;
            // The control draws a legend only if one is added, so a missing legend element or
            // ifHas 0 leaves the chart without one. When the element is present it must carry
            // ifHas.
            if (legendNode == null || Convert.ToInt32(legendNode.Attributes["ifHas"].Value) == 0)
            {
                return;
            }


            Legend legend = chartCtl.Legends.Add("Default");

            // A position of 1 to 4 docks the legend at the top, bottom, left or right. A position
            // of 0, an absent attribute or any other number keeps the default docking. Top and
            // bottom legends are centred along their edge.
            if (legendNode.Attributes["position"] != null && legendNode.GetAttribute("position") != "0")
            {//不显示
                int position = Convert.ToInt32(legendNode.Attributes["position"].Value);
                switch (position)
                {
                    case 1:
                        legend.Docking = Docking.Top;
                        break;
                    case 2:
                        legend.Docking = Docking.Bottom;
                        break;
                    case 3:
                        legend.Docking = Docking.Left;
                        break;
                    case 4:
                        legend.Docking = Docking.Right;
                        break;
                }

                if (legend.Docking == Docking.Top || legend.Docking == Docking.Bottom)
                {
                    legend.Alignment = StringAlignment.Center;
                }
            }

            // Font, background colour and border are each optional and applied independently.
            if (legendNode.SelectSingleNode("Font") != null)
            {
                Font font;
                Color foreColor;
                font = ExportFont(legendNode, out foreColor);
                legend.Font = font;
                legend.ForeColor = foreColor;
            }
            if (legendNode.HasAttribute("BGColor"))
            {
                legend.BackColor = System.Drawing.ColorTranslator.FromHtml(legendNode.GetAttribute("BGColor"));
            }

            SetBorder(ref legendNode, ref legend);
        }

        /// <summary>
        /// Copies a Border child's width, dash style and colour onto the chart. It returns false
        /// when there is no Border child and leaves the chart unchanged, which lets
        /// ExportOneChartImage apply its default border. The ref parameters are never reassigned.
        /// </summary>
        private static bool SetBorder(ref XmlElement borderParentNode, ref Chart oChartCtl)
        {
            XmlElement borderNode = borderParentNode.SelectSingleNode("Border") as XmlElement;
            if (borderNode == null)
            {
                return false;
            }
            int lineWidth = 1;
            ChartDashStyle lineStyle = ChartDashStyle.Solid;
            Color lineColor = System.Drawing.Color.Black;
            ExportBorder(borderNode, out lineStyle, out lineWidth, out lineColor);

            oChartCtl.BorderlineWidth = lineWidth;
            oChartCtl.BorderlineDashStyle = lineStyle;
            oChartCtl.BorderlineColor = lineColor;
            return true;
        }


        /// <summary>
        /// Same as the chart overload, writing to the legend's border properties.
        /// </summary>
        private static bool SetBorder(ref XmlElement borderParentNode, ref Legend oLegend)
        {
            XmlElement borderNode = borderParentNode.SelectSingleNode("Border") as XmlElement;
            if (borderNode == null)
            {
                return false;
            }
            int lineWidth = 1;
            ChartDashStyle lineStyle = ChartDashStyle.Solid;
            Color lineColor = System.Drawing.Color.Black;
            ExportBorder(borderNode, out lineStyle, out lineWidth, out lineColor);

            oLegend.BorderWidth = lineWidth;
            oLegend.BorderDashStyle = lineStyle;
            oLegend.BorderColor = lineColor;
            return true;
        }

        /// <summary>
        /// Same as the chart overload, for a series.
        /// </summary>
        private static bool SetBorder(ref XmlElement borderParentNode, ref Series oSeri)
        {
            XmlElement borderNode = borderParentNode.SelectSingleNode("Border") as XmlElement;
            if (borderNode == null)
            {
                return false;
            }
            int lineWidth = 1;
            ChartDashStyle lineStyle = ChartDashStyle.Solid;
            Color lineColor = System.Drawing.Color.Black;
            ExportBorder(borderNode, out lineStyle, out lineWidth, out lineColor);

            oSeri.BorderWidth = lineWidth;
            oSeri.BorderDashStyle = lineStyle;
            oSeri.BorderColor = lineColor;
            return true;
        }

        /// <summary>
        /// 按Excel图表类型设置MsChart序列的类型与绘制样式
        /// </summary>
        private static SeriesChartType SetSerisPropByXlChartType(XlChartType xlType, ref bool is3D, Series seri,
            ref bool Area3DStyleIsClustered, ref bool isExploredPie, ref bool showMarker)
        {
            // isExploredPie and showMarker are reset here and is3D is overwritten at the end.
            // Area3DStyleIsClustered is only ever set to true, so the caller must pass false.
            isExploredPie = false;
            showMarker = false;
            string drawingStyle = "";
            bool bShowMarker = false;
            bool bIs3D = false;
            SeriesChartType? chartType = null;
            string areaDrawingStyle = "";

            // Each Excel type sets the series type and style flags. 3D variants set bIs3D, and the
            // clustered 3D, cylinder, cone and pyramid types also set the clustered flag.
            // Cylinder, cone and pyramid shapes become the Cylinder, Emboss and Wedge drawing
            // styles. Stacked and 100% line types draw as plain lines, pie-of-pie and bar-of-pie
            // as plain pies, surface types as doughnuts, and stock types as Stock or Candlestick.
            switch (xlType)
            {
                case XlChartType.xlXYScatter:
                    chartType = SeriesChartType.Point;
                    bShowMarker = true;
                    break;
                // Plain radar draws lines on a polygon grid. Its AreaDrawingStyle is stored and
                // applied after the switch, while the marker and filled radar variants write it
                // directly.
                case XlChartType.xlRadar:
                    chartType = SeriesChartType.Radar;
                    areaDrawingStyle = "Polygon";
                    seri["RadarDrawingStyle"] = "Line";
                    break;
                case XlChartType.xlDoughnut:
                    chartType = SeriesChartType.Doughnut;
                    break;
                case XlChartType.xl3Dpie:
                    chartType = SeriesChartType.Pie;
                    bIs3D = true;
                    break;
                case XlChartType.xl3DLine:
                    chartType = SeriesChartType.Line;
                    bIs3D = true;
                    break;
                case XlChartType.xl3DColumn:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    break;
                case XlChartType.xl3DArea:
                    chartType = SeriesChartType.Area;
                    bIs3D = true;
                    break;
                case XlChartType.xlArea:
                    chartType = SeriesChartType.Area;
                    break;
                case XlChartType.xlLine:
                case XlChartType.xlLineStacked:
                case XlChartType.xlLineStacked100:
                    chartType = SeriesChartType.Line;
                    break;
                case XlChartType.xlLineMarkers:
                case XlChartType.xlLineMarkersStacked:
                case XlChartType.xlLIneMarkersStacked100:
                    chartType = SeriesChartType.Line;
                    bShowMarker = true;
                    break;
                case XlChartType.xlPie:
                case XlChartType.xlPieOfPie:
                case XlChartType.xlBarOfPie:
                    chartType = SeriesChartType.Pie;
                    break;
                case XlChartType.xlPieExploded:
                    chartType = SeriesChartType.Pie;
                    isExploredPie = true;
                    break;
                case XlChartType.xl3DPieExploded:
                    chartType = SeriesChartType.Pie;
                    bIs3D = true;
                    isExploredPie = true;
                    break;
                case XlChartType.xlBubble:
                    chartType = SeriesChartType.Bubble;
                    break;
                case XlChartType.xlBubble3DEffect:
                    chartType = SeriesChartType.Bubble;
                    bIs3D = true;
                    break;
                case XlChartType.xlColumnClustered:
                    chartType = SeriesChartType.Column;
                    break;
                case XlChartType.xlColumnStacked:
                    chartType = SeriesChartType.StackedColumn;
                    break;
                case XlChartType.xlColumnStacked100:
                    chartType = SeriesChartType.StackedColumn100;
                    break;
                case XlChartType.xl3DColumnClustered:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    Area3DStyleIsClustered = true;
                    break;
                case XlChartType.xl3DColumnStacked:
                    chartType = SeriesChartType.StackedColumn;
                    bIs3D = true;
                    break;
                case XlChartType.xl3DColumnStacked100:
                    chartType = SeriesChartType.StackedColumn100;
                    bIs3D = true;
                    break;
                case XlChartType.xlBarClustered:
                    chartType = SeriesChartType.Bar;
                    break;
                case XlChartType.xlBarStacked:
                    chartType = SeriesChartType.StackedBar;
                    break;
                case XlChartType.xlBarStacked100:
                    chartType = SeriesChartType.StackedBar100;
                    break;
                case XlChartType.xl3DBarClustered:
                    chartType = SeriesChartType.Bar;
                    bIs3D = true;
                    Area3DStyleIsClustered = true;
                    break;
                case XlChartType.xl3DBarStacked:
                    chartType = SeriesChartType.StackedBar;
                    bIs3D = true;
                    break;
                case XlChartType.xl3DBarStacked100:
                    chartType = SeriesChartType.StackedBar100;
                    bIs3D = true;
                    break;
                case XlChartType.xlXYScatterSmooth:
                    chartType = SeriesChartType.Spline;
                    bShowMarker = true;
                    break;
                case XlChartType.xlXYScatterLines:
                    chartType = SeriesChartType.Line;
                    bShowMarker = true;
                    break;
                case XlChartType.xlXYScatterSmoothNoMarkers:
                    chartType = SeriesChartType.Spline;
                    break;
                case XlChartType.xlXYScatterLinesNoMarkers:
                    chartType = SeriesChartType.Line;
                    break;
                case XlChartType.xlAreaStacked:
                    chartType = SeriesChartType.StackedArea;
                    break;
                case XlChartType.xlAreaStacked100:
                    chartType = SeriesChartType.StackedArea100;
                    break;
                case XlChartType.xl3DAreaStacked:
                    chartType = SeriesChartType.StackedArea;
                    bIs3D = true;
                    break;
                case XlChartType.xl3DAreaStacked100:
                    chartType = SeriesChartType.StackedArea100;
                    bIs3D = true;
                    break;
                case XlChartType.xlDoughnutExploded:
                    chartType = SeriesChartType.Doughnut;
                    isExploredPie = true;
                    break;
                case XlChartType.xlRadarMarkers:
                    chartType = SeriesChartType.Radar;
                    seri["AreaDrawingStyle"] = "Polygon";
                    seri["RadarDrawingStyle"] = "Line";
                    bShowMarker = true;
                    break;
                case XlChartType.xlRadarFilled:
                    chartType = SeriesChartType.Radar;
                    seri["AreaDrawingStyle"] = "Polygon";
                    seri["RadarDrawingStyle"] = "Area";
                    break;
                case XlChartType.xlSurface:
                case XlChartType.xlSurfaceWireframe:
                case XlChartType.xlSurfaceTopView:
                case XlChartType.xlSurfaceTopViewWireframe:
                    chartType = SeriesChartType.Doughnut;
                    break;
                case XlChartType.xlStockHLC:
                case XlChartType.xlStockVHLC:
                    chartType = SeriesChartType.Stock;
                    break;
                case XlChartType.xlStockOHLC:
                case XlChartType.xlStockVOHLC:
                    chartType = SeriesChartType.Candlestick;
                    break;
                case XlChartType.xlCylinderColClustered:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    drawingStyle = "Cylinder";
                    Area3DStyleIsClustered = true;
                    break;
                case XlChartType.xlCylinderColStacked:
                    chartType = SeriesChartType.StackedColumn;
                    bIs3D = true;
                    drawingStyle = "Cylinder";
                    break;
                case XlChartType.xlCylinderColStacked100:
                    chartType = SeriesChartType.StackedColumn100;
                    bIs3D = true;
                    drawingStyle = "Cylinder";
                    break;
                case XlChartType.xlCylinderBarClustered:
                    chartType = SeriesChartType.Bar;
                    bIs3D = true;
                    Area3DStyleIsClustered = true;
                    drawingStyle = "Cylinder";
                    break;
                case XlChartType.xlCylinderBarStacked:
                    chartType = SeriesChartType.StackedBar;
                    bIs3D = true;
                    drawingStyle = "Cylinder";
                    break;
                case XlChartType.xlCylinderBarStacked100:
                    chartType = SeriesChartType.StackedBar100;
                    bIs3D = true;
                    drawingStyle = "Cylinder";
                    break;
                case XlChartType.xlCylinderCol:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    drawingStyle = "Cylinder";
                    break;
                case XlChartType.xlConeColClustered:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    Area3DStyleIsClustered = true;
                    drawingStyle = "Emboss";
                    break;
                case XlChartType.xlConeColStacked:
                    chartType = SeriesChartType.StackedColumn;
                    bIs3D = true;
                    drawingStyle = "Emboss";
                    break;
                case XlChartType.xlConeColStacked100:
                    chartType = SeriesChartType.StackedColumn100;
                    bIs3D = true;
                    drawingStyle = "Emboss";
                    break;
                case XlChartType.xlConeBarClustered:
                    chartType = SeriesChartType.Bar;
                    bIs3D = true;
                    Area3DStyleIsClustered = true;
                    drawingStyle = "Emboss";
                    break;
                case XlChartType.xlConeBarStacked:
                    chartType = SeriesChartType.StackedBar;
                    bIs3D = true;
                    drawingStyle = "Emboss";
                    break;
                case XlChartType.xlConeBarStacked100:
                    chartType = SeriesChartType.StackedBar100;
                    bIs3D = true;
                    drawingStyle = "Emboss";
                    break;
                case XlChartType.xlConeCol:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    drawingStyle = "Emboss";
                    break;
                case XlChartType.xlPyramidColClustered:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    Area3DStyleIsClustered = true;
                    drawingStyle = "Wedge";
                    break;
                case XlChartType.xlPyramidColStacked:
                    chartType = SeriesChartType.StackedColumn;
                    bIs3D = true;
                    drawingStyle = "Wedge";
                    break;
                case XlChartType.xlPyramidColStacked100:
                    chartType = SeriesChartType.StackedColumn100;
                    bIs3D = true;
                    drawingStyle = "Wedge";
                    break;
                case XlChartType.xlPyramidBarClustered:
                    chartType = SeriesChartType.Bar;
                    bIs3D = true;
                    Area3DStyleIsClustered = true;
                    drawingStyle = "Wedge";
                    break;
                case XlChartType.xlPyramidBarStacked:
                    chartType = SeriesChartType.StackedBar;
                    bIs3D = true;
                    drawingStyle = "Wedge";
                    break;
                case XlChartType.xlPyramidBarStacked100:
                    chartType = SeriesChartType.StackedBar100;
                    bIs3D = true;
                    drawingStyle = "Wedge";
                    break;
                case XlChartType.xlPyramidCol:
                    chartType = SeriesChartType.Column;
                    bIs3D = true;
                    drawingStyle = "Wedge";
                    break;
                default:
                    break;
            }

            // Any Excel type without a case throws here. In a batch, the message reaches m_sErr
            // through ExportChartImages.
            if (chartType == null)
            {
                throw new Exception("类型 " + xlType + " 不支持。");
            }
            seri.ChartType = chartType.Value;
            if (!string.IsNullOrEmpty(drawingStyle))
            {
                seri["DrawingStyle"] = drawingStyle;
            }
            showMarker = bShowMarker;
            if (!string.IsNullOrEmpty(areaDrawingStyle))
            {
                seri["AreaDrawingStyle"] = areaDrawingStyle;
            }
            is3D = bIs3D;
            return chartType.Value;
        }

        /// <summary>
        /// Appends one item element's contents to the category or value list, as chosen by flag.
        /// Type 0 is a cell range (1-based sheet, r1..r2, c1..c2) read row by row and left to
        /// right. Any other type adds the element text as one string. For value ranges it also
        /// fetches the first cell's number format and checks, through the template root, whether
        /// that cell lies in a date-formatted block. The type attribute, and for ranges the sheet
        /// attribute, must be present.
        /// </summary>
        private static void getValues(XmlElement oNodeC, List<List<List<cell>>> mArrV, string flag,
            ref List<object> arrCatagory, ref List<object> arrValues, ref string numberFormat, ref string numberFormatLocal,
            XlDisplayBlanksAs displayBlanksAs = XlDisplayBlanksAs.xlNotPlotted)
        {
            object oValue;
            string sBlankCatagory = "";
            if (oNodeC.Attributes["type"].Value == "0")
            {
                int r1 = Util.GetAttributeInt(oNodeC, "r1", 0);
                int r2 = Util.GetAttributeInt(oNodeC, "r2", 0);
                int c1 = Util.GetAttributeInt(oNodeC, "c1", 0);
                int c2 = Util.GetAttributeInt(oNodeC, "c2", 0);
                int sheet = Convert.ToInt32(oNodeC.Attributes["sheet"].Value);
                // Only value ranges fetch a number format, and only for their first cell.
                // ExportDataLabel uses it when labels are linked to the cells.
                if (flag == "value" && m_oEsFormat != null)
                {
                    numberFormat = m_oEsFormat.getCellNumberFormat(m_oTpRoot, sheet, r1, c1, ref numberFormatLocal);
                }

                bool isDateFormat = false;
                // The date check looks for a template format entry on the same sheet whose
                // rectangle contains the first cell and whose bt is 3. The result applies to the
                // whole range.
                if (m_oTpRoot != null)
                {
                    XmlElement formatNode = m_oTpRoot.SelectSingleNode("ts/t/f[@sh='" + sheet + "' and @r1<=" + r1
                        + " and @r2>=" + r1 + " and @c1<=" + c1 + " and @c2>=" + c1 + "]") as XmlElement;
                    if (formatNode != null)
                    {
                        isDateFormat = formatNode.GetAttribute("bt") == "3";
                    }
                }

                // Cells beyond the end of the data are skipped silently, so a range longer than
                // the data adds fewer entries. This can leave categories and values with different
                // lengths, which ExportOneSeries trims to the shorter.
                for (int r = r1; r <= r2; r++)
                {
                    for (int c = c1; c <= c2; c++)
                    {
                        int sheetIdx = sheet - 1;
                        int rowIdx = r - 1;
                        int colIdx = c - 1;
                        if (sheetIdx < mArrV.Count && rowIdx < mArrV[sheetIdx].Count && colIdx < mArrV[sheetIdx][rowIdx].Count)
                        {
                            oValue = mArrV[sheetIdx][rowIdx][colIdx].v;
                            // In a date range, text that parses as a date becomes a DateTime, so
                            // the axis format can render it.
                            if (isDateFormat && oValue != null && Util.IsDate(oValue.ToString()))
                            {
                                oValue = Convert.ToDateTime(oValue);
                            }

                            if (flag == "catagory")
                            {
                                // Blank categories become one, two, three or more spaces, growing
                                // with each blank in this item, so they stay distinct labels. The
                                // count restarts for every item element.
                                if (oValue == null || oValue.ToString() == "")
                                {//空分类用不同个数的空格区分
                                    sBlankCatagory = sBlankCatagory + " ";
                                    oValue = sBlankCatagory;
                                }
                                arrCatagory.Add(oValue);
                            }
                            else if (flag == "value")
                            {
                                // Empty text values become null, a gap, when blanks are not
                                // plotted, and an empty string otherwise. A null cell value is
                                // added as null either way.
                                if (oValue != null && string.IsNullOrEmpty(oValue.ToString()))
                                {
                                    if (displayBlanksAs == XlDisplayBlanksAs.xlNotPlotted)
                                    {
                                        oValue = null;
                                    }
                                    else
                                    {
                                        oValue = "";
                                    }
                                }
                                arrValues.Add(oValue);
                            }
                        }
                    }
                }
                return;
            }

            // A literal item adds its whole text as a single category or value string.
            oValue = oNodeC.InnerText;
            if (flag == "catagory")
            {
                arrCatagory.Add(oValue);
                return;
            }
            if (flag == "value")
            {
                arrValues.Add(oValue);
            }
        }

        /// <summary>
        /// FontStyle is free text searched for lower-case bold, italic and underline, and matches
        /// combine, so "bold italic" gives Bold | Italic. The search is case-sensitive, so "Bold"
        /// does not match.
        /// </summary>
        private static FontStyle GetFontStyle(XmlElement fontNode)
        {
            FontStyle fontStyle = FontStyle.Regular;
            string sFontStyle = Util.GetXmlAttrStr(fontNode, "FontStyle", "");
            if (string.IsNullOrEmpty(sFontStyle))
            {
                return fontStyle;
            }
            if (sFontStyle.IndexOf("bold") >= 0)
            {
                fontStyle = fontStyle | FontStyle.Bold;
            }
            if (sFontStyle.IndexOf("italic") >= 0)
            {
                fontStyle = fontStyle | FontStyle.Italic;
            }
            if (sFontStyle.IndexOf("underline") >= 0)
            {
                fontStyle = fontStyle | FontStyle.Underline;
            }
            return fontStyle;
        }

    }
}
