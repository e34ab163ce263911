/*
 * Converts a spreadsheet chart into XML elements under a chart node, for a web page to render.
 * f_GetChart is the entry point: it writes size, position and colours, then adds one series
 * element per chart series, the axes and a chartOption block. Each series' SERIES-style formula is
 * split into its caption, category and value parts. Each part is turned into sheet and cell
 * attributes, with rngBound and CellInterpreter turning A1-style addresses into numeric row and
 * column bounds. All elements are created from the shared moXML document, so they must be appended
 * to nodes of that same document.
 */
using System;
using System.Text;
using System.Xml;
using EsWeb;
using EsWeb.Utility;
using System.Drawing;
using Spire.Xls;
using Spire.Xls.Charts;
using Spire.Xls.Core;

namespace EsWeb.Utility
{
    public partial class ModGetWebContent
    {
        /// <summary>
        /// Fills chartNode in a fixed order: geometry and colour attributes, then datasource, axes
        /// and chartOption children. Series errors that are not fatal are appended to errMsg, while
        /// a malformed series definition throws out of this method.
        /// </summary>
        private void f_GetChart(Chart oChart, ref XmlElement chartNode,
      String sBk, ref string errMsg)
        {
            Util.SetAttribute(chartNode, "width", oChart.Width);
            Util.SetAttribute(chartNode, "height", oChart.Height);
            Util.SetAttribute(chartNode, "top", oChart.Top);
            Util.SetAttribute(chartNode, "left", oChart.Left);

            f_getChart_Chart2Xml(oChart, chartNode);
            f_GetChart_Border2Xml(oChart.ChartArea.Border, chartNode);

            // The RoundedCorners attribute is written only when set, so a missing attribute means
            // square corners.
            if (oChart.ChartArea.IsBorderCornersRound)
            {
                Util.SetAttribute(chartNode, "RoundedCorners", 1);
            }

            // White is treated as the default background and omitted, so the consumer must assume
            // white when bgColor is absent.
            string sHtmlColor = getHTMLColor(oChart.ChartArea.Fill.ForeColor);
            if (sHtmlColor != "#FFFFFF")
            {
                chartNode.SetAttribute("bgColor", sHtmlColor);
            }
            // When the plot area fill is a system colour, the plot takes the chart area colour
            // instead, and is omitted if that colour is white.
            sHtmlColor = getHTMLColor(oChart.PlotArea.Fill.ForeColor);
            if (oChart.PlotArea.Fill.ForeColor.IsSystemColor)
            {
                sHtmlColor = getHTMLColor(oChart.ChartArea.Fill.ForeColor);
            }
            if (sHtmlColor != "#FFFFFF")
            {
                chartNode.SetAttribute("bgColorPlot", sHtmlColor);
            }


            XmlElement dataSource = moXML.CreateElement("datasource");
            chartNode.AppendChild(dataSource);

            // Holds the largest point span seen across all series, whether that span runs over
            // rows or columns.
            int pointsCount = 0;
            foreach (var item in oChart.Series)
            {
                ChartSerie series = (ChartSerie)item;

                XmlElement seriesNode = moXML.CreateElement("series");
                dataSource.AppendChild(seriesNode);
                f_GetChart_Series2Xml(series, seriesNode, sBk, ref errMsg);

                // Reads the first values/item node written by f_GetChart_Values2Xml and takes the
                // span from its r1, r2, c1 and c2 bounds. For example, r1=2, r2=10, c1=3, c2=3
                // gives a row span of 8 and a column span of 0, so 8 is kept. Missing attributes
                // count as 0.
                var valuesNode = seriesNode.SelectSingleNode("values/item");
                if (valuesNode != null)
                {
                    var ptsCount = Util.GetAttributeInt(valuesNode, "r2", 0) - Util.GetAttributeInt(valuesNode, "r1", 0);
                    if (ptsCount > pointsCount)
                    {
                        pointsCount = ptsCount;
                    }
                    var ptsCount2 = Util.GetAttributeInt(valuesNode, "c2", 0) - Util.GetAttributeInt(valuesNode, "c1", 0);
                    if (ptsCount2 > pointsCount)
                    {
                        pointsCount = ptsCount2;
                    }
                }

            }
            // PointsCount is omitted when every series has zero span or no values item, including
            // single-cell ranges.
            if (pointsCount > 0)
            {
                Util.SetAttribute(chartNode, "PointsCount", pointsCount);
            }

            #region 添加axes
            XmlElement axes = moXML.CreateElement("axes");
            chartNode.AppendChild(axes);
            f_GetChart_Axes2Xml(oChart, axes);
            #endregion

            #region chartOption，对XlsChart上的另一些常规属性的读取
            XmlElement chartOption = moXML.CreateElement("chartOption");
            chartNode.AppendChild(chartOption);
            f_GetChart_GetOption(oChart, chartOption);
            #endregion

            f_GetChart_ChartGroups2Xml(oChart, chartNode);
        }
        /// <summary>
        /// Adds a title element only when the chart has a title. Its caption comes from the title
        /// text, and its font, fill and border come from the title area.
        /// </summary>
        private void f_GetChart_Title2Xml(Chart thisChart, XmlElement ParentNode)
        {
            if (!thisChart.HasChartTitle)
            {
                return;
            }
            XmlElement titleNode = moXML.CreateElement("title");
            ParentNode.AppendChild(titleNode);
            titleNode.SetAttribute("caption", thisChart.ChartTitle);
            f_GetChart_TextAreaProp(thisChart.ChartTitleArea, titleNode);
        }

        /// <summary>
        /// Fills chartOption with the title, a legend element and the data-table flag.
        /// </summary>
        private void f_GetChart_GetOption(Chart thisChart, XmlElement ParentNode)
        {
            f_GetChart_Title2Xml(thisChart, ParentNode);

            // The legend element is always appended, with ifHas=1 or 0 to mark whether the chart
            // has a legend.
            XmlElement legendNode = moXML.CreateElement("legend");
            ParentNode.AppendChild(legendNode);
            if (thisChart.HasLegend)
            {
                Util.SetAttribute(legendNode, "ifHas", 1);
                // Position defaults to 0, which Corner and any unlisted value keep. Otherwise
                // Top=1, Bottom=2, Left=3 and Right=4.
                Util.SetAttribute(legendNode, "position", 0);
                switch (thisChart.Legend.Position)
                {
                    case LegendPositionType.Bottom:
                        //xlLegendPositionBottom=-4107
                        Util.SetAttribute(legendNode, "position", 2);
                        break;
                    case LegendPositionType.Corner:
                        break;
                    case LegendPositionType.Left:
                        //xlLegendPositionLeft=-4131
                        Util.SetAttribute(legendNode, "position", 3);
                        break;
                    case LegendPositionType.Right:
                        //xlLegendPositionRight=-4152
                        Util.SetAttribute(legendNode, "position", 4);
                        break;
                    case LegendPositionType.Top:
                        //xlLegendPositionTop=-4160
                        Util.SetAttribute(legendNode, "position", 1);
                        break;
                    default:
                        break;
                }
            }
            else
            {
                Util.SetAttribute(legendNode, "ifHas", 0);
            }
            // The legend text area font, fill and border are written even when ifHas is 0.
            f_GetChart_TextAreaProp(thisChart.Legend.TextArea, legendNode);
            // HasDataTable is set on the chartOption element itself, not on the legend, and only
            // when true.
            if (thisChart.HasDataTable)
            {
                Util.SetAttribute(ParentNode, "HasDataTable", 1);
            }
        }

        /// <summary>
        /// Writes the background colour of a fill onto Node. Nothing is written when the interior
        /// is null or has no pattern.
        /// </summary>
        private void f_GetChart_BgColor2Xml(IChartInterior thisInterior, XmlElement Node)
        {
            if (thisInterior == null)
            {
                return;
            }
            if (thisInterior.Pattern == ExcelPatternType.None)
            {
                return;
            }


            string sHtmlColor = getHTMLColor(thisInterior.BackgroundColor);
            // White is skipped, as with the chart background. When a colour is written,
            // BGColor_RGB carries the same colour as a signed ARGB integer.
            if (sHtmlColor != "#FFFFFF")
            {
                Node.SetAttribute("BGColor", sHtmlColor);
                Util.SetAttribute(Node, "BGColor_RGB", thisInterior.BackgroundColor.ToArgb());
            }
        }

        /// <summary>
        /// Shared by the title, legend and data labels. It writes a Font child plus background and
        /// border attributes for the text area, each only when its source object is present.
        /// </summary>
        private void f_GetChart_TextAreaProp(ChartTextArea obj, XmlElement objNode)
        {
            if (obj.Font != null)
            {
                f_GetChart_Font2Xml(obj.Font, objNode);
            }
            IChartInterior interiorObj = obj.FrameFormat.Interior;
            if (interiorObj != null)
            {
                f_GetChart_BgColor2Xml(interiorObj, objNode);
            }
            IChartBorder thisBorder = obj.FrameFormat.Border;
            if (thisBorder != null)
            {
                f_GetChart_Border2Xml(thisBorder, objNode);
            }
        }
        private void f_GetChart_ChartGroups2Xml(Chart chartCtl, XmlElement chartNode)
        {
        }

        /// <summary>
        /// Pie charts get an empty axes element. For other chart types, the primary category axis
        /// is written with type "x" and the secondary category axis with type "y", each only when
        /// present.
        /// </summary>
        private void f_GetChart_Axes2Xml(Chart chart,
      XmlElement axesRoot)
        {
            if (chart.ChartType == ExcelChartType.Pie)
            {
                return;
            }

            if (chart.PrimaryCategoryAxis != null)
            {
                f_GetChart_Axis2Xml("x", chart.PrimaryCategoryAxis, axesRoot);
            }
            if (chart.SecondaryCategoryAxis != null)
            {
                f_GetChart_Axis2Xml("y", chart.SecondaryCategoryAxis, axesRoot);
            }
        }

        /// <summary>
        /// 对图表坐标轴处理的过程
        /// </summary>
        /// <param name="axisType"></param>
        /// <param name="axisObj"></param>
        /// <param name="axesRoot"></param>
        private void f_GetChart_Axis2Xml(string axisType,
        ChartCategoryAxis axisObj, XmlElement axesRoot)
        {
            // Booleans are written as 0 or 1, and enum values as their integer codes.
            XmlElement axisNode = moXML.CreateElement("axis");
            axesRoot.AppendChild(axisNode);
            axisNode.SetAttribute("type", axisType);

            #region
            Util.SetAttribute(axisNode, "AxisBetweenCategories", (axisObj.AxisBetweenCategories == false ? 0 : 1));
            Util.SetAttribute(axisNode, "BaseUnit", (int)axisObj.BaseUnit);
            Util.SetAttribute(axisNode, "BaseUnitIsAuto", (axisObj.BaseUnitIsAuto == false ? 0 : 1));
            Util.SetAttribute(axisNode, "CategoryType", (int)axisObj.CategoryType);
            Util.SetAttribute(axisNode, "Crosses", (int)axisObj.CrossingPoint);
            Util.SetAttribute(axisNode, "CrossesAt", (int)axisObj.CrossesAt);
            Util.SetAttribute(axisNode, "HasMajorGridlines", (axisObj.HasMajorGridLines == false ? 0 : 1));
            Util.SetAttribute(axisNode, "HasMinorGridlines", (axisObj.HasMinorGridLines == false ? 0 : 1));
            Util.SetAttribute(axisNode, "MajorUnitIsAuto", (axisObj.IsAutoMajor == false ? 0 : 1));
            // The numeric scale values are cast to int, so fractions are truncated. For example, a
            // MajorUnit of 0.5 is written as 0 and a MaxValue of 99.9 as 99.
            Util.SetAttribute(axisNode, "MajorUnit", (int)axisObj.MajorUnit);
            Util.SetAttribute(axisNode, "MajorTickMark", (int)axisObj.MajorTickMark);
            Util.SetAttribute(axisNode, "MajorUnitScale", (int)axisObj.MajorUnitScale);
            Util.SetAttribute(axisNode, "MinorUnit", (int)axisObj.MinorUnit);
            Util.SetAttribute(axisNode, "MinorTickMark", (int)axisObj.MinorTickMark);
            Util.SetAttribute(axisNode, "MinorUnitScale", (int)axisObj.MinorUnitScale);
            Util.SetAttribute(axisNode, "MaximumScale", (int)axisObj.MaxValue);
            Util.SetAttribute(axisNode, "MaximumScaleIsAuto", (axisObj.IsAutoMax == false ? 0 : 1));
            Util.SetAttribute(axisNode, "MinimumScale", (int)axisObj.MinValue);
            Util.SetAttribute(axisNode, "MinimumScaleIsAuto", (axisObj.IsAutoMin == false ? 0 : 1));
            Util.SetAttribute(axisNode, "ScaleType", (int)axisObj.AxisType);
            Util.SetAttribute(axisNode, "TickLabelPosition", (int)axisObj.TickLabelPosition);
            Util.SetAttribute(axisNode, "TickLabelSpacing", axisObj.TickLabelSpacing);
            Util.SetAttribute(axisNode, "TickMarkSpacing", axisObj.TickMarkSpacing);
            // A title child with the caption text is added only when the axis has a title.
            if (axisObj.HasAxisTitle == true)
            {
                XmlElement captionNode = moXML.CreateElement("title");
                axisNode.AppendChild(captionNode);
                captionNode.SetAttribute("caption", axisObj.Title);
            }
            // The TickLabels element is always appended and holds the axis number format. Its Font
            // child is taken from the axis title area's font and is left out when
            // f_GetChart_Font2Xml finds nothing to write.
            XmlElement xmlTmp = moXML.CreateElement("TickLabels");
            axisNode.AppendChild(xmlTmp);
            xmlTmp.SetAttribute("NumberFormat", axisObj.NumberFormat);
            #endregion
            f_GetChart_Font2Xml(axisObj.TitleArea.Font, xmlTmp);
        }

        /// <summary>
        /// Builds a Font element from f_GetFont's results and skips each value that came back
        /// empty.
        /// </summary>
        private void f_GetChart_Font2Xml(IFont fnt,
        XmlElement ParentNode)
        {
            if (fnt == null)
            {
                return;
            }
            XmlElement oFont = moXML.CreateElement("Font");
            string sFontName = "";
            string sFontSize = "";
            string sForeColor = "";
            string sFontStyle = "";
            int lForeColor_RGB = 0;
            f_GetFont(fnt, ref sFontName, ref sFontSize, ref sForeColor, ref sFontStyle, ref lForeColor_RGB);
            if (!string.IsNullOrWhiteSpace(sFontName))
            {
                oFont.SetAttribute("FontName", sFontName);
            }
            if (!string.IsNullOrWhiteSpace(sFontSize))
            {
                oFont.SetAttribute("FontSize", sFontSize);
            }
            if (!string.IsNullOrWhiteSpace(sForeColor))
            {
                oFont.SetAttribute("ForeColor", sForeColor);
                // ForeColor_RGB is written only together with ForeColor, so black text gets
                // neither attribute.
                Util.SetAttribute(oFont, "ForeColor_RGB", lForeColor_RGB);
            }
            if (!string.IsNullOrWhiteSpace(sFontStyle))
            {
                oFont.SetAttribute("FontStyle", sFontStyle);
            }
            // An element with no attributes means every property is at its default, so nothing is
            // appended.
            if (oFont.Attributes.Count == 0)
            {
                return;
            }
            ParentNode.AppendChild(oFont);
        }
        /// <summary>
        /// Returns font properties through ref parameters, using an empty string for a default
        /// value. sFontName keeps the caller's value when the font name is empty.
        /// </summary>
        private void f_GetFont(IFont oFont, ref string sFontName, ref string sFontSize, ref string sForeColor, ref string sFontStyle, ref int lForeColor_RGB)
        {
            if (oFont.FontName != "")
            {
                sFontName = oFont.FontName;
            }
            int lFontSize = 0;

            // Sizes are truncated to whole points, and a size of zero or less becomes "0pt". For
            // example, 10.5 gives "10pt".
            if (oFont.Size > 0)
            {
                lFontSize = (int)oFont.Size;
            }
            sFontSize = lFontSize + "pt";
            // A size equal to cstAttFontSize is treated as the default and cleared.
            if (sFontSize == cstAttFontSize + "pt")
            {
                sFontSize = "";
            }

            sForeColor = getHTMLColor(oFont.Color);
            lForeColor_RGB = ParseRGB(oFont.Color);
            // Black is the default text colour and is cleared, but lForeColor_RGB is still set
            // from the font colour.
            if (sForeColor == "#000000")
            {
                sForeColor = "";
            }

            if (oFont.IsBold)
            {
                sFontStyle = "bold";
            }

            // Styles are joined with spaces. Bold and italic give "bold italic", while italic
            // alone gives " italic" with a leading space, which the whitespace check in
            // f_GetChart_Font2Xml still accepts.
            if (oFont.IsItalic)
            {
                sFontStyle = sFontStyle + " italic";
            }

            if (oFont.Underline == FontUnderlineType.Single)
            {
                sFontStyle = sFontStyle + " underline";
            }

        }

        /// <summary>
        /// Writes the series properties, then a fomula attribute, then caption, catagory, values
        /// and dataLabel children plus the data-label border. Returns before categories and values
        /// when the caption's sheet cannot be resolved, with the reason appended to errMsg.
        /// </summary>
        private void f_GetChart_Series2Xml(ChartSerie thisSeries, XmlElement seriesNode,
        string sBk, ref string errMsg)
        {
            f_GetChart_SeriesProp2Xml(thisSeries, seriesNode);

            string sFomula = "";
            try
            {
                // Builds "name,categories,values,order", where order is the 1-based series index
                // and the leading "=" is dropped from the name.
                sFomula = thisSeries.NameOrFormula.Replace("=", "") 
               + "," + thisSeries.CategoryLabels.RangeGlobalAddress + "," +
               (thisSeries.Values as CellRange).RangeGlobalAddress + "," + (thisSeries.Index+1).ToString();
            }
            catch (Exception ex)
            {
                // An exception whose message mentions firstCol or lastCol is handled as a series
                // with no category range, which leaves the second field empty, as in
                // "name,,values,2". Any other failure is rethrown with a localized message that
                // includes the original text.
                if (ex.Message.Contains("firstCol or lastCol"))
                {
                    sFomula = thisSeries.NameOrFormula.Replace("=", "")  +",," + (thisSeries.Values as CellRange).RangeGlobalAddress + "," + (thisSeries.Index + 1).ToString();
                }
                else
                {
                    throw new Exception(Util.GetString(Resources.res.ResourceManager, "R84316", "图表定义缺少系列或类别")  + "[" + ex.Message  + "]");
                } 
            }
            // Single quotes are removed only in this attribute. arrFomula keeps them, so the
            // sheet-name parsing below still sees quoted names.
            seriesNode.SetAttribute("fomula", "=SERIES(" + sFomula.Replace("'", "") + ")");

            string[] arrFomula = sFomula.Split(',');
            // More than four fields means a comma appeared inside a field, such as a multi-area
            // range in parentheses. The formula is then re-split by f_GetChart_ParseSeriesFormula.
            if (arrFomula.Length > 4)
            {
                f_GetChart_ParseSeriesFormula(sFomula, ref arrFomula);
            }

            XmlElement captionNode = moXML.CreateElement("caption");

            seriesNode.AppendChild(captionNode);

            if (!(f_GetChart_SeriesCaption2Xml(arrFomula[0], captionNode, sBk, ref errMsg)))
            {
                return;
            }
            XmlElement catagoryNode = moXML.CreateElement("catagory");
            seriesNode.AppendChild(catagoryNode);
            // Index 1 holds the category address and index 2 the values address, both with a plain
            // four-field split and after re-parsing.
            f_GetChart_Catagory2Xml(thisSeries, arrFomula[1], catagoryNode, sBk, ref errMsg);
            XmlElement ValuesNode = moXML.CreateElement("values");
            seriesNode.AppendChild(ValuesNode);
            f_GetChart_Values2Xml(arrFomula[2], ValuesNode, sBk, ref errMsg);
            f_GetChart_DataLabels2Xml(thisSeries, seriesNode);

            IChartBorder thisBorder = thisSeries.DataLabels.FrameFormat.Border;
            if (thisBorder != null)
            {
                f_GetChart_Border2Xml(thisBorder, seriesNode);
            }

        }
        /// <summary>
        /// Always appends a dataLabel element and marks with ifHas whether the series has a
        /// data-label object. The remaining attributes are read only when it exists.
        /// </summary>
        private void f_GetChart_DataLabels2Xml(ChartSerie thisSeries, XmlElement seriesNode)
        {
            XmlElement DataLabelNode = moXML.CreateElement("dataLabel");
            seriesNode.AppendChild(DataLabelNode);
            Util.SetAttribute(DataLabelNode, "ifHas", (thisSeries.DataLabels == null ? 0 : 1));
            if (thisSeries.DataLabels == null)
            {
                return;
            }
            var dataLabel = thisSeries.DataLabels;

            // NumberFormatLinked is always 1, and NumberFormatLocal repeats NumberFormat.
            DataLabelNode.SetAttribute("NumberFormat", dataLabel.NumberFormat);
            Util.SetAttribute(DataLabelNode, "NumberFormatLinked", 1);
            DataLabelNode.SetAttribute("NumberFormatLocal", dataLabel.NumberFormat);

            // The position written depends only on the series type: BestFit for line series and
            // Above for all others, mapped through PositionDic.
            if (thisSeries.SerieType == ExcelChartType.Line)
            {
                Util.SetAttribute(DataLabelNode, "Position", (int)PositionDic[DataLabelPositionType.BestFit]);
            }
            else
            {
                Util.SetAttribute(DataLabelNode, "Position", (int)PositionDic[DataLabelPositionType.Above]);
            }
            Util.SetAttribute(DataLabelNode, "ShowBubbleSize", (dataLabel.HasBubbleSize == false ? 0 : 1));
            Util.SetAttribute(DataLabelNode, "ShowCategoryName", (dataLabel.HasCategoryName == false ? 0 : 1));
            Util.SetAttribute(DataLabelNode, "ShowLegendKey", (dataLabel.HasLegendKey == false ? 0 : 1));
            Util.SetAttribute(DataLabelNode, "ShowPercentage", (dataLabel.HasPercentage == false ? 0 : 1));
            Util.SetAttribute(DataLabelNode, "ShowSeriesName", (dataLabel.HasSeriesName == false ? 0 : 1));
            Util.SetAttribute(DataLabelNode, "ShowValue", (dataLabel.HasValue == false ? 0 : 1));
            f_GetChart_TextAreaProp(dataLabel.TextArea, DataLabelNode);
        }
        /// <summary>
        /// Repairs arr[1] and arr[2] when commas inside parentheses broke the plain split. The name
        /// field arr[0] is kept from the split, so it must not contain a comma itself.
        /// </summary>
        private void f_GetChart_ParseSeriesFormula(string formula, ref string[] arr)
        {
            //示例='[工作簿1.xlsx]Sheet2'!$A$3,'[工作簿1.xlsx]Sheet2'!$F$2:$J$2,('[工作簿1.xlsx]Sheet2'!$F$1:$J$1)			
            arr = formula.Split(',');
            int cntDot, startNum;
            string itemValue;
            // Takes the text between the first and last commas, which covers the categories and
            // values fields. The name and the order number are left out.
            cntDot = formula.IndexOf(",", 0, formula.Length);
            startNum = formula.LastIndexOf(",", formula.Length-1);
            itemValue = formula.Substring( cntDot + 1, startNum - cntDot - 1);
            // A parenthesised category list ends at "),". Worked example:
            // "S!$A$1,(S!$B$1,S!$C$1),S!$D$1:$D$5,1" gives arr[1]="S!$B$1,S!$C$1" and cntDot on
            // the comma before the values.
            if (itemValue.StartsWith("("))
            {
                cntDot = itemValue.IndexOf( "),", 0, itemValue.Length);
                arr[1] = itemValue.Substring(1, cntDot - 1);
                cntDot = cntDot + 1;
            }
            else
            {
                // Without parentheses, the category field ends at the first comma and arr[1] keeps
                // its split value.
                cntDot = itemValue.IndexOf(",", 0, itemValue.Length);
            }
            // When exactly one character follows that comma, the values field is taken as empty.
            if (cntDot + 2 == itemValue.Length)
            {
                arr[2] = "";
                return;
            }
            // A parenthesised values field has its outer brackets removed. In the example above,
            // arr[2] becomes "S!$D$1:$D$5".
            itemValue = itemValue.Substring(cntDot + 1);
            if (itemValue.StartsWith("("))
            {
                arr[2] = itemValue.Substring(1, itemValue.Length - 2);
                return;
            }
            arr[2] = itemValue;
        }
        /// <summary>
        /// Writes the series caption either as literal text (type 1) or as a sheet cell reference
        /// (type 0) with sheet, cell, r1 and c1. Returns false only when the referenced sheet is
        /// not found in bkXml.
        /// </summary>
        private bool f_GetChart_SeriesCaption2Xml(string captionInFormula,
        XmlElement captionNode, string bkXml, ref string errMsg)
        {
            string a;
            a = "";
            // When there is no "(", IndexOf returns -1 and the whole string is kept.
            int cntDot = captionInFormula.IndexOf( "(");
            string captionStr = captionInFormula.Substring(cntDot + 1);
            cntDot = captionStr.IndexOf( "!");
            // A caption with no "!" is treated as literal text.
            if (cntDot == -1)
            {
                Util.SetAttribute(captionNode, "type", 1);
                // Surrounding double quotes are stripped only when the text is longer than two
                // characters, so "\"\"" stays as it is.
                if (!string.IsNullOrWhiteSpace(captionStr) && captionStr.Substring(0, 1) == "\"" && captionStr.Substring( captionStr.Length - 1) == "\"" &&
                        captionStr.Length > 2)
                {
                    captionStr = captionStr.Substring(1, captionStr.Length-2);
                }
                captionNode.InnerText = captionStr;
            }
            else
            {
                string sheetName = captionStr.Substring( 0, cntDot);
                string rng = captionStr.Substring( cntDot + 1);
                // For an external-style name such as '[Book1.xlsx]Sheet2', the part after "]" is
                // kept and its last character, the closing quote, is dropped, which gives Sheet2.
                cntDot = sheetName.IndexOf( "]", 0, sheetName.Length);
                if (cntDot > 0)
                {
                    sheetName = sheetName.Substring( cntDot + 1);
                    sheetName = sheetName.Substring( 0, sheetName.Length - 1);
                }

                // A name still wrapped in single quotes, such as 'My Sheet', loses its first and
                // last characters.
                if(sheetName.StartsWith("'"))
                {
                    sheetName = sheetName.Substring(1, sheetName.Length - 2);
                }

                // An empty result from f_currentSheet means the sheet was not found, which ends
                // caption handling with a message appended to errMsg.
                var sheet = f_currentSheet(sheetName, bkXml, ref errMsg);
               
                if (sheet == "")
                {
                    errMsg = errMsg + " getCharts error: " + ResourceExternal.LoadResString("R578", "工作簿@未包含工作表#！　").Replace("@", sheetName) + vbCrLf;
                    return false;
                }
                Util.SetAttribute(captionNode, "type", 0);
                captionNode.SetAttribute("sheet", sheet);
                rng = rng.Replace("$", "");
                captionNode.SetAttribute("cell", rng);
                int r1, c1, r2, c2;
                r1 = 0;
                c1 = 0;
                r2 = 0;
                c2 = 0;
                // Errors from rngBound go into the local a and do not reach errMsg. Only the
                // top-left corner r1 and c1 is written, because a caption names a single cell.
                rngBound(rng, ref r1, ref c1, ref r2, ref c2, ref a);
                Util.SetAttribute(captionNode, "r1", r1);
                Util.SetAttribute(captionNode, "c1", c1);
            }
            return true;
        }

        /// <summary>
        ///  得到单元格边界
        /// </summary>
        /// <param name="rng">区域</param>
        /// <param name="r1">首行</param>
        /// <param name="c1">首列</param>
        /// <param name="r2">末行</param>
        /// <param name="c2">末列</param>
        /// <param name="errMsg">当操作出错时返回错误信息</param>
        /// <returns></returns>
        bool rngBound(string rng, ref int r1, ref int c1, ref int r2, ref int c2, ref string errMsg)
        {
            string cell1, cell2;
            int cntDot, J;
            try
            {
                cntDot = 0;
                // 取得区域的首末范围				
                J = rng.IndexOf( ":", 0, rng.Length);
                // A range without ":" is treated as a one-cell range with the same start and end
                // cell.
                if (J == -1) //仅取出一个单元格
                {
                    cell1 = rng;
                    cell2 = cell1;
                }
                else
                {
                    cell1 = rng.Substring( 0, J);
                    cell2 = rng.Substring( J + 1);
                }
                // 提取单元格信息				
                if (!CellInterpreter(cell1, ref r1, ref c1, ref errMsg))
                {
                    return false;
                }
                if (!CellInterpreter(cell2, ref r2, ref c2, ref errMsg))
                {
                    return false;
                }
                // The corners are normalised so that r1<=r2 and c1<=c2. For example, "D5:B2" gives
                // r1=2, c1=2, r2=5, c2=4.
                if (r1 > r2)
                {
                    cntDot = r1;
                    r1 = r2;
                    r2 = cntDot;
                }
                if (c1 > c2)
                {
                    cntDot = c1;
                    c1 = c2;
                    c2 = cntDot;
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// 得到单元格
        /// </summary>
        /// <param name="CellAddr"></param>
        /// <param name="rn"></param>
        /// <param name="cn"></param>
        /// <param name="errMsg"></param>
        /// <returns></returns>
        public bool CellInterpreter(string CellAddr, ref int rn, ref int cn, ref string errMsg)
        {
            string addr;
            int length;
            string colAddr, rowAddr, chr;
            int i;
            try
            {
                //---- 设置行、列变量和取得地址信息
                addr = CellAddr.Replace("$","");
                // After "$" is removed, an empty address appends a message to errMsg. The
                // row-number checks below replace errMsg instead of appending to it.
                length = addr.Length;
                if (length == 0)
                {
                    errMsg = errMsg + ResourceExternal.LoadResString("R31101", "单元格@地址不能为空！").Replace("@", CellAddr);
                    return false;
                }
                colAddr = "";
                rowAddr = "";
                // Splits the address at its first digit: the letters before it form the column and
                // the rest forms the row. For example, "$AB$12" gives column "AB" and row "12",
                // and "A1B" gives row "1B", which then fails the numeric test.
                for (i = 1; i <= length; i++)
                {
                    chr = addr.Substring( i - 1, 1);
                    if (Microsoft.VisualBasic.Information.IsNumeric(chr))
                    {
                        rowAddr = addr.Substring( i - 1);
                        break;
                    }
                    colAddr = colAddr + chr;
                }

                //---- 按行取得数值
                rn = 0;
                // A column-only address such as "AB" has no row part and is rejected here.
                if (rowAddr.Trim() == "")
                {
                    errMsg = "行号错误";
                    return false;
                }
                if (!Microsoft.VisualBasic.Information.IsNumeric(rowAddr))
                {
                    errMsg = "行号错误";
                    return false;
                }
                // Numeric text with a decimal point, such as "1.5", is rejected, so only whole row
                // numbers pass.
                if (rowAddr.IndexOf(".")  + 1 > 0)
                {
                    errMsg = "行号错误";
                    return false;
                }
                // Rows must fall between 1 and the sheet row limit stored in rowColCnt. The test
                // is done on a 64-bit value before the row is converted to Int32.
                if (ConvertHelper.ToInt64(rowAddr) < 1 || ConvertHelper.ToInt64(rowAddr) > rowColCnt["EntireColumn-Rows-Cnt"])
                {
                    errMsg = "行号超出范围 @".Replace("@", "1~"+ rowColCnt["EntireColumn-Rows-Cnt"]);
                    return false;
                }
                rn = ConvertHelper.ToInt32(rowAddr);

                //---- 按列取得数值
                cn = ColInterpreter(colAddr, ref errMsg);
                // ColInterpreter must return a column number of 1 or more. A generic column error
                // is written only when ColInterpreter left errMsg empty.
                if (cn <= 0)
                {
                    if (errMsg == "")
                    {
                        errMsg = "列号错误";
                    }
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }
        }

    }
}
