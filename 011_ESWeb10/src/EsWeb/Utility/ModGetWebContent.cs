/*
 * Serializes a Spire.Xls workbook into a single WebContent XML element and returns it as a string.
 * The element holds sheet attributes, per-cell nodes, formulas, styles, conditional formats, data
 * validation, autofilter columns, charts and pictures. tmp_createWebContent drives the whole
 * process: it stores the workbook in m_oXl, resets the shared counters, creates one empty
 * container element per category and then walks the worksheets cell by cell. It passes each
 * container by ref to helper methods that append child nodes to it. The helpers share state
 * through fields, chiefly m_oXl, the moXML document that creates every element, and the counter
 * mlRcV, so they depend on tmp_createWebContent having set that state first. The static
 * dictionaries translate Spire enum values into the Xl* and CES codes that are written out as
 * attributes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Xml;
using EsWeb.Utility.ESWebCore;
using Spire;
using Spire.Xls;
using Spire.Xls.Core;
using Spire.Xls.Core.Spreadsheet;
using Spire.Xls.Core.Spreadsheet.Collections;
using StackExchange.Redis;

namespace EsWeb.Utility
{
    public partial class ModGetWebContent
    {
        /// <summary>
        /// Two entries, each enclosed by pipes, with a pipe at both the start and the end of the
        /// string.
        /// </summary>
        private const string msFunc = "|ESF_NEWID|ESF_GETFLDVALUE|";
        private const int cstAttFontSize = 10;
        /// <summary>
        /// Pipe-delimited operator and separator tokens, including comma, space and the
        /// two-character tokens &gt;=, &lt;=, &lt;&gt;, *= and =*; every token sits between two
        /// pipes.
        /// </summary>
        private const string Mise = "|(|)|,|+|-|/|\\|*|=|>|<|&|%|^|>=|<=|<>| |*=|=*|";
        /// <summary>
        /// The workbook being exported: tmp_createWebContent assigns it at the start and disposes
        /// it at the end, so it is not usable between calls.
        /// </summary>
        public Workbook m_oXl = null;
        private  bool g_bIsWps = false;
        /// <summary>
        /// Counter that every tmp_createWebContent call resets to 1.
        /// </summary>
        private  int mlRcI = 1;
        /// <summary>
        /// Running number for rc reference nodes: each formula written by f_getDataValidation takes
        /// the current value as its i attribute and then increments it, so numbers stay distinct
        /// across all sheets of one export.
        /// </summary>
        private  int mlRcV = 1;
        /// <summary>
        /// Set from the workbook's default font name at the start of each export.
        /// </summary>
        private string msAttFont;
        /// <summary>
        /// Text form of the workbook's ExcelVersion, captured at the start of each export.
        /// </summary>
        private string xlVersion;
        /// <summary>
        /// Maps Spire data label positions to XlDataLabelPosition values many-to-one: Default and
        /// Center both become center, OutsideEnd and BestFit both become best fit, and Callout
        /// becomes left, so the source position cannot be recovered from the result.
        /// </summary>
        private static Dictionary<DataLabelPositionType, XlDataLabelPosition> PositionDic = new Dictionary<DataLabelPositionType, XlDataLabelPosition>()
		                                                                   {
		                                                                   	{DataLabelPositionType.Default, XlDataLabelPosition.xlLabelPositionCenter},
		                                                                   	{DataLabelPositionType.Center, XlDataLabelPosition.xlLabelPositionCenter},
		                                                                   	{DataLabelPositionType.InsideBase, XlDataLabelPosition.xlLabelPositionInBase},
		                                                                   	{DataLabelPositionType.InsideEnd, XlDataLabelPosition.xlLabelPositionInEnd},
		                                                                   	{DataLabelPositionType.Left, XlDataLabelPosition.xlLabelPositionLeft},
		                                                                   	{DataLabelPositionType.OutsideEnd, XlDataLabelPosition.xlLabelPositionBestFit},
		                                                                   	{DataLabelPositionType.Right, XlDataLabelPosition.xlLabelPositionRight},
		                                                                   	{DataLabelPositionType.Top, XlDataLabelPosition.xlLabelPositionAbove},
		                                                                   	{DataLabelPositionType.Bottom, XlDataLabelPosition.xlLabelPositionBelow},
		                                                                   	{DataLabelPositionType.BestFit, XlDataLabelPosition.xlLabelPositionBestFit},{DataLabelPositionType.Callout, XlDataLabelPosition.xlLabelPositionLeft}
		                                                                   };

        /// <summary>
        /// Maps Spire line styles onto CESLineStyle values: Square folds into dot, and each Long
        /// variant folds into its short form, for example LongDashDot becomes CESDashDot.
        /// </summary>
        private static Dictionary<LineStyleType, CESLineStyle> LineStyleTypeDic = new Dictionary<LineStyleType, CESLineStyle>()
		                                                          {
		                                                          	{LineStyleType.Square, CESLineStyle.CESDot},
		                                                          	{LineStyleType.Dot, CESLineStyle.CESDot},{LineStyleType.Dash, CESLineStyle.CESDash},{LineStyleType.DashDot, CESLineStyle.CESDashDot},{LineStyleType.DashDotDot, CESLineStyle.CESDashDotDot},{LineStyleType.Solid, CESLineStyle.CESContinuous},{LineStyleType.LongDashDotDot, CESLineStyle.CESDashDotDot},{LineStyleType.LongDash, CESLineStyle.CESDash},{LineStyleType.LongDashDot, CESLineStyle.CESDashDot}
		                                                          };

        /// <summary>
        /// Maps Spire chart types to XlChartType codes, often many-to-one: Pie, Pie_3D,
        /// Pie_Exploide, Pie_Of_Pie and Bar_Of_Pie all become xlPie, so 3D or exploded detail is
        /// not carried by the type code. Chart types without an entry are not in the map.
        /// </summary>
        private static Dictionary<ExcelChartType, XlChartType> SpireChartTypeDic = new Dictionary<ExcelChartType, XlChartType>()
		                                                     {
		                                                     	{ExcelChartType.Area, XlChartType.xlArea},
		                                                     	{ExcelChartType.Area_Stacked, XlChartType.xlAreaStacked},
		                                                     	{ExcelChartType.Area_Stacked_100, XlChartType.xlAreaStacked100},
		                                                     	{ExcelChartType.Bar_Clustered, XlChartType.xlBarClustered},
		                                                     	{ExcelChartType.Bar_Clustered_3D, XlChartType.xl3DBarClustered},
		                                                     	{ExcelChartType.Bar_Stacked, XlChartType.xlBarStacked},
		                                                     	{ExcelChartType.Bar_Stacked_100, XlChartType.xlBarStacked100},
		                                                     	{ExcelChartType.Bar_Stacked_100_3D, XlChartType.xl3DBarStacked100},
		                                                     	{ExcelChartType.Bar_Stacked_Cylinder, XlChartType.xlCylinderBarStacked},
		                                                     	{ExcelChartType.Bar_Stacked_Cylinder_100, XlChartType.xlCylinderBarStacked100},
		                                                     	{ExcelChartType.Column_Clustered, XlChartType.xlColumnClustered},
		                                                     	{ExcelChartType.Column_Clustered_3D, XlChartType.xl3DColumnClustered},
		                                                     	{ExcelChartType.Column_Clustered_Cone, XlChartType.xlConeColClustered},
		                                                     	{ExcelChartType.Column_Clustered_Cylinder, XlChartType.xlCylinderColClustered},
		                                                     	{ExcelChartType.Column_Clustered_Parimid, XlChartType.xlPyramidColClustered},
		                                                     	{ExcelChartType.Column_Stacked, XlChartType.xlColumnStacked},
		                                                     	{ExcelChartType.Column_Stacked_100, XlChartType.xlColumnStacked100},
		                                                     	{ExcelChartType.Column_Stacked_100_3D, XlChartType.xl3DColumnStacked100},
		                                                     	{ExcelChartType.Column_Stacked_Cone, XlChartType.xlConeColStacked},
		                                                     	{ExcelChartType.Column_Stacked_Cone_100, XlChartType.xlConeColStacked100},
		                                                     	{ExcelChartType.Column_Stacked_Cylinder, XlChartType.xlCylinderColStacked},
		                                                     	{ExcelChartType.Column_Stacked_Cylinder_100, XlChartType.xlCylinderColStacked100},
		                                                     	{ExcelChartType.Column_Stacked_Parimid, XlChartType.xlPyramidColStacked},
		                                                     	{ExcelChartType.Column_Stacked_Parimid_100, XlChartType.xlPyramidColStacked100},
		                                                     	{ExcelChartType.Doughnut, XlChartType.xlDoughnut},
		                                                     	{ExcelChartType.BarCylinder, XlChartType.xlCylinderColStacked},
		                                                     	{ExcelChartType.Line, XlChartType.xlLine},
		                                                     	{ExcelChartType.PictorialBar, XlChartType.xlPyramidBarClustered},
		                                                     	{ExcelChartType.PictorialCol, XlChartType.xlPyramidColStacked100},
		                                                     	{ExcelChartType.PictorialPyramid, XlChartType.xlPyramidColStacked},
		                                                     	{ExcelChartType.Pie_Exploide, XlChartType.xlPie},
		                                                     	{ExcelChartType.Pie_Exploide_3D, XlChartType.xlPie},
		                                                     	{ExcelChartType.XY_Scatter_Line_No_Markers, XlChartType.xlXYScatterLinesNoMarkers},
		                                                     	{ExcelChartType.XY_Scatter_Smooth_No_Markers, XlChartType.xlXYScatterLinesNoMarkers},
		                                                     	{ExcelChartType.XY_Scatter_Without_Line, XlChartType.xlXYScatter},
		                                                     	{ExcelChartType.Pie_Of_Pie, XlChartType.xlPie},
		                                                     	{ExcelChartType.Bar_Of_Pie, XlChartType.xlPie},
		                                                     	{ExcelChartType.Radar, XlChartType.xlDoughnut},
		                                                     	{ExcelChartType.Radar_Filled, XlChartType.xlRadar},
		                                                     	{ExcelChartType.Line_Markers, XlChartType.xlLineMarkers},
		                                                     	{ExcelChartType.Line_Markers_Stacked, XlChartType.xlLineMarkersStacked},
		                                                     	{ExcelChartType.Line_Markers_Stacked_100, XlChartType.xlLIneMarkersStacked100},
		                                                     	{ExcelChartType.Line_Stacked, XlChartType.xlLineStacked},
		                                                     	{ExcelChartType.Line_Stacked_100, XlChartType.xlLineStacked100},
		                                                     	{ExcelChartType.Pie, XlChartType.xlPie},
		                                                     	{ExcelChartType.Pie_3D, XlChartType.xlPie},
		                                                     	{ExcelChartType.Pie_Of_Bar, XlChartType.xlBarOfPie},
		                                                     	{ExcelChartType.Scatter_Connected_By_Line, XlChartType.xlXYScatterSmoothNoMarkers},
		                                                     	{ExcelChartType.Scatter_Connected_By_Smoothed_Line_Without_Markers, XlChartType.xlXYScatterSmoothNoMarkers},
		                                                     	{ExcelChartType.Scatter_Embedded_Line, XlChartType.xlXYScatterLinesNoMarkers},
		                                                     	{ExcelChartType.Scatter_Plain, XlChartType.xlXYScatter},
		                                                     	{ExcelChartType.Scatter_Smoothed_Line, XlChartType.xlXYScatter},
		                                                     	{ExcelChartType.Scatter_Smoothed_Line_Without_Markers, XlChartType.xlXYScatterSmoothNoMarkers},
		                                                     	{ExcelChartType.Scatter_Straight_Line, XlChartType.xlXYScatter},
		                                                     	{ExcelChartType.Scatter_Straight_Line_Without_Markers, XlChartType.xlXYScatterLinesNoMarkers},
		                                                     	{ExcelChartType.XY_Scatter_Filled, XlChartType.xlArea},
		                                                     	{ExcelChartType.XY_Scatter_Filled_No_Border, XlChartType.xlArea},
		                                                     	{ExcelChartType.XY_Scatter_Smooth, XlChartType.xlXYScatterSmooth},
		                                                     	{ExcelChartType.XY_Scatter_Smooth_Without_Line, XlChartType.xlXYScatterSmoothNoMarkers},
		                                                     	{ExcelChartType.Doughnut_Exploide, XlChartType.xlDoughnut}
		                                                     };

        /// <summary>
        /// Translates a conditional format's comparison operator into the code written as the op
        /// attribute; it is read only for conditions of type CellValue and covers the eight listed
        /// operators.
        /// </summary>
        private static Dictionary<ComparisonOperatorType, XlFormatConditionOperator> OperatorDict
			= new Dictionary<ComparisonOperatorType, XlFormatConditionOperator>()
		        {
		            {ComparisonOperatorType.Between, XlFormatConditionOperator.xlBetween},
		            {ComparisonOperatorType.NotBetween, XlFormatConditionOperator.xlNotBetween},
		            {ComparisonOperatorType.Equal, XlFormatConditionOperator.xlEqual},
		            {ComparisonOperatorType.NotEqual, XlFormatConditionOperator.xlNotEqual},
		            {ComparisonOperatorType.Greater, XlFormatConditionOperator.xlGreater},
		            {ComparisonOperatorType.GreaterOrEqual, XlFormatConditionOperator.xlGreaterEqual},
		            {ComparisonOperatorType.Less, XlFormatConditionOperator.xlLess},
		            {ComparisonOperatorType.LessOrEqual, XlFormatConditionOperator.xlLessEqual}
		        };

        /// <summary>
        /// The same translation for data validation operators, read with the indexer in
        /// f_getDataValidation. An operator without an entry throws KeyNotFoundException there, and
        /// that method's catch swallows it, so no dvs node is produced for the cell.
        /// </summary>
        private static Dictionary<ValidationComparisonOperator, XlFormatConditionOperator> Operator2Dict
         = new Dictionary<ValidationComparisonOperator, XlFormatConditionOperator>()
		        {
		            {ValidationComparisonOperator.Between, XlFormatConditionOperator.xlBetween},
		            {ValidationComparisonOperator.NotBetween, XlFormatConditionOperator.xlNotBetween},
		            {ValidationComparisonOperator.Equal, XlFormatConditionOperator.xlEqual},
		            {ValidationComparisonOperator.NotEqual, XlFormatConditionOperator.xlNotEqual},
		            {ValidationComparisonOperator.Greater, XlFormatConditionOperator.xlGreater},
		            {ValidationComparisonOperator.GreaterOrEqual, XlFormatConditionOperator.xlGreaterEqual},
		            {ValidationComparisonOperator.Less, XlFormatConditionOperator.xlLess},
		            {ValidationComparisonOperator.LessOrEqual, XlFormatConditionOperator.xlLessEqual}
		        };

        /// <summary>
        /// Builds the WebContent XML for oXl and returns it through xml, returning true on reaching
        /// the end. When tabs is not empty, it is an XML document whose tab elements give a 1-based
        /// sheet in sh and a mode in s, and whose children give cell coordinates; those children
        /// gain an xl attribute in place. sBk and sPath are only forwarded to the sheet-attribute,
        /// chart and picture helpers. An error on a single cell is caught and leaves only the last
        /// message in errMsg, while other exceptions propagate. oXl is disposed before the method
        /// returns, so the caller must not use it afterwards.
        /// </summary>
        public bool tmp_createWebContent(ref string xml, string sBk, string tabs, string sPath, ref string errMsg, Workbook oXl)
        {
            m_oXl = oXl;

            Worksheet oSheet = null;
            XmlElement moTabsE = null;
            XmlElement moTabE;
            int iSheet;
            int r, c, mlRid;
            XmlElement moCssesE = null;
            XmlElement moCsshsE;
            XmlElement moCsshE;
            XmlElement moFormE;
            XmlElement moStyleE, moChartE, moCssE, moFcsallE, moPicsE,moIfpE,moDvsallE, moOptionsE;
            XmlElement moAutoFilterE;
            string sDefaultC = "";
            int iSheetP;
            CellRange xlrP;
            int rowP, colP;
            // The caller's culture is kept in c1 while the thread switches to en-US, so values are
            // read in one fixed culture; c1 is restored just before the method returns.
            var c1 = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US");
            xlVersion = m_oXl.Version.ToString();
            XmlElement tmpWebContent = moXML.CreateElement("WebContent");
            // The attribute always records en-US, the culture set just above, not the caller's own
            // culture.
            tmpWebContent.SetAttribute("culture", Thread.CurrentThread.CurrentCulture.Name);//设置千分位符号等区域差异化设置
            // iSheetP tracks the active sheet; the main loop compares it with each sheet's Index
            // to decide when another sheet must be activated.
            iSheetP = m_oXl.ActiveSheetIndex;
            iSheet = iSheetP;
            m_oXl.ActiveSheet.Select();
            // rowP and colP come from cell A1, so both are 1. Conditional formats later receive
            // each cell's offset from them; for example, cell C5 gives offsets 4 and 2.
            xlrP = m_oXl.ActiveSheet.Range["A1"];
            rowP = xlrP.Row;
            colP = xlrP.Column;
            Util.SetAttribute(tmpWebContent, "mw", 1);//版本号
            tmpWebContent.SetAttribute("ver", "1.1");
            msAttFont = m_oXl.DefaultFontName;//为了导出没有设置字体的图片或文本框
            // moCssesE is still null here, so the AppendChild below relies on f_getSheetsAtt
            // assigning it through the ref parameter.
            f_getSheetsAtt(ref moCssesE, sBk, ref errMsg);
            tmpWebContent.AppendChild(moCssesE);

            //公式
            moCsshsE = moXML.CreateElement("cs");//cssh
            // The containers are appended in a fixed order (cs, fs, sts, charts, css, fcsall,
            // pics, ifsts, dvsall, options, autofilter) and stay empty until the steps below fill
            // them, so the output keeps this child order even for categories with no entries.
            tmpWebContent.AppendChild(moCsshsE);
            moFormE = moXML.CreateElement("fs");
            tmpWebContent.AppendChild(moFormE);

            moStyleE = moXML.CreateElement("sts");
            tmpWebContent.AppendChild(moStyleE);

            moChartE = moXML.CreateElement("charts");
            tmpWebContent.AppendChild(moChartE);
            moCssE = moXML.CreateElement("css");
            tmpWebContent.AppendChild(moCssE);
            moFcsallE = moXML.CreateElement("fcsall");
            tmpWebContent.AppendChild(moFcsallE);
            moPicsE = moXML.CreateElement("pics");
            tmpWebContent.AppendChild(moPicsE);

            moIfpE = moXML.CreateElement("ifsts");
            tmpWebContent.AppendChild(moIfpE);
            moDvsallE = moXML.CreateElement("dvsall");
            tmpWebContent.AppendChild(moDvsallE);

            moOptionsE = moXML.CreateElement("options");
            tmpWebContent.AppendChild(moOptionsE);
            
            moAutoFilterE = moXML.CreateElement("autofilter");
            tmpWebContent.AppendChild(moAutoFilterE);

            // Both counters restart at 1 for every export, so numbering starts fresh in each
            // WebContent.
            mlRcI = 1;
            mlRcV = 1;
            //orgnize the options 2016-11
            f_GetOptions(ref moOptionsE);
            // rowColCnt is rebuilt on each export under two fixed keys: the number of rows in the
            // whole of column A and the number of columns in the whole of row 1 of the active
            // sheet.
            rowColCnt = new Dictionary<string, int>();
            rowColCnt.Add("EntireColumn-Rows-Cnt",m_oXl.ActiveSheet.Range[1, 1].EntireColumn.Rows.Count());
            rowColCnt.Add("EntireRow-Columns-Cnt", m_oXl.ActiveSheet.Range[1, 1].EntireRow.Columns.Count());
            //更新破坏记录集
            if (!string.IsNullOrEmpty(tabs))
            {
                // Loading tabs replaces the content of the shared moXML document. Its root becomes
                // moTabsE, which is also passed later to f_createCellNode and
                // f_getFormatConditions2007; when tabs is empty, those calls receive null.
                moXML.LoadXml(tabs);
                moTabsE = moXML.DocumentElement;//tabs
                foreach (XmlElement moTabs0 in moTabsE.ChildNodes)
                {
                    moTabE = moTabs0;
                    mlRid = Util.GetAttributeInt(moTabE, "sh", 0);
                    // sh is 1-based while Worksheets is indexed from 0; an sh attribute that is
                    // absent reads as 0 and gives index -1.
                    oSheet = m_oXl.Worksheets[mlRid - 1];
                    // s selects how formulas are read for the whole tab: 1 means each cell's own
                    // formula, and any other value goes to f_getFormula_fld with s passed on.
                    int st = Util.GetAttributeInt(moTabE, "s", 0);
                    foreach(XmlElement xe in moTabE.ChildNodes)
                    {
                        r = Util.GetAttributeInt(xe, "r2", 0);
                        c = Util.GetAttributeInt(xe, "c2", 0);
                        CellRange xlr1 = oSheet.Range[r, c];
                        int i = Util.GetAttributeInt(xe, "i", 0);
                        // The style id comes back through sDefaultC and is stored on the tab child
                        // as its xl attribute, so every listed cell carries its id in the tabs
                        // document.
                        f_getCellCss(ref xlr1, ref sDefaultC, ref moCssE, ref errMsg, i);
                        xe.SetAttribute("xl", sDefaultC);
                        //依据css，判断格式
                        f_getCellFormat(xlr1, ref moStyleE, i);
                        //公式
                        if (st == 1)
                        {
                            //normal
                            xlr1 = oSheet.Range[Util.GetAttributeInt(xe, "r1", 0), Util.GetAttributeInt(xe, "c1", 0)];//merge area
                            // The formula is taken from the r1/c1 cell, and only when that cell
                            // has one.
                            if (xlr1.HasFormula)
                            {
                                f_getFormula_cell(mlRid, xlr1, ref moFormE, ref errMsg);
                            }
                        }
                        else
                        {
                            //array
                            f_getFormula_fld(oSheet, xe, st, ref moFormE, ref errMsg);
                        }
                    }
                }
            }

            // hv and hf are reset for every cell. f_createCellNode sets hv through its ref
            // parameter, and hv then decides whether the cell's formula and data validation are
            // recorded.
            bool hv = false;

            bool hf = false;
            for (iSheet = 0; iSheet < m_oXl.Worksheets.Count; iSheet++)
            {
                oSheet = m_oXl.Worksheets[iSheet];
                // A sheet named _workflow is skipped entirely: it gets no cssh node, no cells,
                // formats or autofilter entries.
                if (oSheet.Name == "_workflow") continue;
                mlRid = oSheet.Index;
                moCsshE = moXML.CreateElement("cssh");
                moCsshsE.AppendChild(moCsshE);
                // The cssh node's i is the sheet's Index plus one, while the helpers below receive
                // iSheet + 1 as the sheet number.
                Util.SetAttribute(moCsshE, "i", mlRid + 1);


                // AllocatedRange is the block of cells Spire has allocated; the lines below widen
                // it so the walk starts at A1.
                CellRange oXR = oSheet.AllocatedRange;//UsedRange;
                // The cells are walked only when neither the last row is 1048576 nor the last
                // column is 16384, the grid limits of the 2007 format, so a sheet reaching either
                // limit is not iterated.
                if (oSheet.LastRow != 1048576 && oSheet.LastColumn != 16384)//07才行
                {
                    // r0 and c0 are 1 when the allocated range spans as many rows or columns as
                    // the sheet reports, and 0 otherwise. The end row is Row + row count - r0: for
                    // allocated B3:D10 with r0 = 0 it is 3 + 8 - 0 = 11, one row past D10, and
                    // with r0 = 1 it would be 10. Columns work the same way.
                    int r0 = oSheet.Rows.Count() == oXR.Rows.Count() ? 1 : 0;
                    int c0 = oSheet.Columns.Count() == oXR.Columns.Count() ? 1 : 0;
                    // The walked rectangle always starts at A1, so cells above and to the left of
                    // the allocated block are visited as well.
                    oXR = oSheet.Range[1, 1, oXR.Row + oXR.Rows.Count() - r0, oXR.Column + oXR.Columns.Count() - c0];//取消usedrange 提高循环效率
                    foreach (CellRange xlr in oXR)
                    {
                        // The predicate is created lazily, once per cell, and captures cell; it is
                        // then reused for every conditional format collection tested for that
                        // cell.
                        Func<CellRange, bool> myfun = null;//声明委托

                        CellRange cell = xlr;
                        hv = false;
                        hf = false;
                        try
                        {
                            // hf marks a cell whose Value text is blank while Value2 is neither
                            // empty nor 0. For example, Value "" with Value2 5 sets hf, but Value2
                            // 0 does not.
                            if (string.IsNullOrWhiteSpace(xlr.Value) && StringExtensions.TrimNull(xlr.Value2) != "" && xlr.Value2.ToString() != "0")
                            {
                                hf = true;
                            }
                            // On a visible sheet every walked cell gets a node; on a hidden sheet
                            // only merged cells, formula cells and hf cells do.
                            if (oSheet.Visibility == WorksheetVisibility.Visible || xlr.HasMerged || xlr.HasFormula || hf == true)//hide 
                            {//生成TD
                                f_createCellNode(iSheet + 1, xlr, ref moCsshE, ref moCssE, ref hv, moTabsE, ref errMsg, ref sDefaultC);
                            }
                            // Because == binds tighter than &, this test reads HasFormula and not
                            // hv, so a formula is recorded only for a cell whose node did not set
                            // hv.
                            if (xlr.HasFormula & hv == false)//合并区域不扩展不重复记录公式
                            {
                                f_getFormula_cell(iSheet + 1, xlr, ref moFormE, ref errMsg);
                                
                            }
                            // Conditional formats are read only on visible sheets that have any,
                            // and merged cells are never checked here.
                            if (oSheet.Visibility == WorksheetVisibility.Visible && oSheet.ConditionalFormats.Count > 0 && !xlr.HasMerged)
                            {
                                // Before formats on another sheet are read, that sheet is
                                // activated and rowP/colP are recomputed from its own A1, so
                                // offsets are measured on the sheet being read.
                                if (mlRid != iSheetP)
                                {
                                    oSheet.Activate();
                                    iSheetP = oSheet.Index;
                                    xlrP = m_oXl.ActiveSheet.Range["A1"];
                                    rowP = xlrP.Row;
                                    colP = xlrP.Column;
                                }
                                //若setrow不在活动sheet区，会导致格式被默认活动区格式覆盖
                                foreach (XlsConditionalFormats CondFormat in oSheet.ConditionalFormats)
                                {
                                    // Each collection's Address is expanded into its cells, and
                                    // the current cell is matched by address text; a cell covered
                                    // by several collections produces one output per matching
                                    // collection.
                                    List<CellRange> xlds = oSheet.Range[CondFormat.Address].CellList.ToList();
                                    if (myfun == null)
                                    {
                                        myfun = delegate(CellRange xld) { return xld.Address == cell.Address; };
                                    }
                                    if ((xlds.FirstOrDefault(myfun) != null))
                                    {
                                        // Workbooks reported as Version2013 go to
                                        // f_getFormatConditions; every other version goes to
                                        // f_getFormatConditions2007, which also receives the ifsts
                                        // container and the tab document.
                                        if (m_oXl.Version == ExcelVersion.Version2013)
                                        {
                                            f_getFormatConditions(iSheet + 1, xlr, sDefaultC, ref moFcsallE ,ref moCssE, xlr.Row - rowP, xlr.Column - colP, ref errMsg, CondFormat);
                                        }
                                        else
                                        {
                                            f_getFormatConditions2007(iSheet + 1, xlr, sDefaultC, ref moFcsallE, ref moCssE, ref moIfpE, ref moTabsE, xlr.Row - rowP, xlr.Column - colP, ref errMsg, CondFormat);
                                        }
                                    }
                                }
                            }
                            // Data validation is exported only for cells where f_createCellNode
                            // set hv.
                            if (hv == true)
                            {
                                if (f_CellHasValidation(xlr))
                                {//生成该单元格数据有效性节点
                                    f_getDataValidation(iSheet + 1, xlr, ref moDvsallE, ref errMsg);   
                                }
                            }

                        }
                        catch (Exception exD)
                        {
                            // An exception on one cell overwrites errMsg and the walk continues
                            // with the next cell, so only the last cell error is reported.
                            errMsg = exD.Message;
                        }
                    }
                    // An AutoFilters address of R1C1 is treated as no filter on the sheet;
                    // otherwise one sh node is written per distinct filter column.
                    if (oSheet.AutoFilters.AddressR1C1 != "R1C1")
                    {
                        CellRange xlrAF = oSheet.AutoFilters.Range;
                        string sCol = "";
                        // Columns of width 0 are skipped. A column inside a merge is recorded
                        // under the merge's first column, and sCol, a comma list of columns
                        // already written, stops duplicates. For example, a filter over B2:E2 with
                        // C2:D2 merged writes columns 2, 3 and 5, because D maps to 3, which is
                        // already listed.
                        for (c = 0; c < xlrAF.Columns.Count(); c++)
                        {
                            if (xlrAF.Columns[c].ColumnWidth == 0) continue;
                            int iC;
                            if (xlrAF.CellList[c].MergeArea == null)
                                iC = xlrAF.CellList[c].Column;
                            else
                                iC = xlrAF.CellList[c].MergeArea.Column;
                            if (!Pubfunc.ItemExists(iC.ToString(), sCol, ","))
                            {
                                XmlElement moAfE = moXML.CreateElement("sh");
                                moAutoFilterE.AppendChild(moAfE);
                                Util.SetAttribute(moAfE, "i", iSheet + 1);
                                // r is the filter range's first row, the same value for every
                                // column node.
                                Util.SetAttribute(moAfE, "r", xlrAF.Row);
                                Util.SetAttribute(moAfE, "c", iC);
                            }
                            Pubfunc.f_appItemToList(iC.ToString(), ref sCol, ",");
                        }
                    }
                }
            }
            //chart
            f_GetCharts(ref moChartE, sBk, ref errMsg);
            // Charts and pictures are collected after all sheets have been walked; pictures also
            // receive sPath.
            f_GetPics(ref moPicsE, sBk, sPath, ref errMsg);
            // This step works on the finished fs container, so it must follow every step above
            // that adds formulas, and it is skipped when none were recorded.
            if (moFormE.HasChildNodes)
            {
                //根据参照行将分组的公式分析整理递归效应，便于客户端计算的时候，按照递归的方式依次计算。
                modCalFormulaDeep.f_calculateFsDeepth(ref moFormE, errMsg);
            }
            // The result is the outer XML of tmpWebContent itself; the element is never appended
            // to a parent, so it is read directly from the element.
            xml = tmpWebContent.OuterXml;
            // This releases the workbook the caller passed in, and m_oXl still refers to the
            // disposed object afterwards.
            m_oXl.Dispose();
            // Restores the culture that was saved at the start.
            Thread.CurrentThread.CurrentCulture = c1;
            return true;
        }


        /// <summary>
        /// Appends options/view/window with a DisplayZeros attribute of True or False, taken from
        /// the active sheet; the cast requires that sheet to be an XlsWorksheet. The method always
        /// returns true.
        /// </summary>
        private bool f_GetOptions(ref XmlElement options)
        {
            System.Xml.XmlElement xmlElement = this.moXML.CreateElement("view");
            options.AppendChild(xmlElement);
            System.Xml.XmlElement windowElement = this.moXML.CreateElement("window");
            xmlElement.AppendChild(windowElement);
            bool isDisplayZeros = ((XlsWorksheet)this.m_oXl.ActiveSheet).IsDisplayZeros;
            windowElement.SetAttribute("DisplayZeros", isDisplayZeros.ToString());
            return true;
        }

        /// <summary>
        /// Any exception thrown while reading HasDataValidation is treated as no validation, so
        /// callers get only true or false.
        /// </summary>
        private bool f_CellHasValidation(CellRange Target) {
            bool issueFlag;

            try
            {
                issueFlag = Target.HasDataValidation;
            }
            catch (Exception)
            {
                issueFlag = false;//不设置
            }
            return issueFlag;
        }
        /// <summary>
        /// Writes one dvs node for a validated cell, holding a dv rule and an rng range of that
        /// single cell. Formula1 and Formula2, when present, each become an fm element (t 1 or 2)
        /// with the raw text in txt, a single-cell rc reference numbered from mlRcV, a pas element
        /// filled by fs_getSpec, and the processed text in txt1. Any exception, including an
        /// operator absent from Operator2Dict, is swallowed without touching errMsg, and dvsAllNode
        /// receives the node only after both formulas have been handled.
        /// </summary>
        private void f_getDataValidation(int sheetId, CellRange c, ref XmlElement dvsAllNode, ref string errMsg)
        {
            if (c.MergeArea != null)
            {
                //存在合并单元格，只读左上角单元格的属性，其余单元格跳过
                if (c.Row > c.MergeArea.Row || c.Column > c.MergeArea.Column) { return; }
            }

            try
            {
                // A cell whose validation allows any value produces no node.
                if (c.DataValidation.AllowType == CellDataType.None)
                {
                    return;
                }

                XmlElement dvE = moXML.CreateElement("dvs");//dv
                XmlElement moRangeE, moDvE, moFormE, moE1, moE2;
                int r, col;
                r = c.Row;
                col = c.Column;
                moRangeE = moXML.CreateElement("rng");
                moDvE = moXML.CreateElement("dv");
                dvE.AppendChild(moDvE);
                // i is 1 because each dvs holds exactly one rule.
                moDvE.SetAttribute("i", "1");
                // t and op are written as numeric enum values, and op is translated through
                // Operator2Dict first.
                Util.SetAttribute(moDvE, "t",(int) c.DataValidation.AllowType);
                Util.SetAttribute(moDvE, "op", (int)Operator2Dict[c.DataValidation.CompareOperator]);
                // The input and error texts are written only when they are shown, but the three
                // True/False flags below are written every time.
                if (c.DataValidation.ShowInput)
                {
                    moDvE.SetAttribute("it", c.DataValidation.InputTitle);
                    moDvE.SetAttribute("im", c.DataValidation.InputMessage);
                }
                if (c.DataValidation.ShowError)
                {
                    Util.SetAttribute(moDvE, "as",(int) c.DataValidation.AlertStyle);
                    moDvE.SetAttribute("et", c.DataValidation.ErrorTitle);
                    moDvE.SetAttribute("em", c.DataValidation.ErrorMessage);
                }
                moDvE.SetAttribute("ib", c.DataValidation.IgnoreBlank.ToString());
                moDvE.SetAttribute("si", c.DataValidation.ShowInput.ToString());
                moDvE.SetAttribute("se", c.DataValidation.ShowError.ToString());
                string value;

                if (c.DataValidation.Formula1 != "")
                {
                    value = c.DataValidation.Formula1;
                    moFormE = moXML.CreateElement("fm");
                    moDvE.AppendChild(moFormE);
                    Util.SetAttribute(moFormE, "t", 1);
                    Util.SetAttribute(moFormE, "sh", sheetId);
                    moE1 = moXML.CreateElement("txt");
                    moFormE.AppendChild(moE1);
                    moE1.InnerText = value;
                    moE1 = moXML.CreateElement("rcs");
                    moFormE.AppendChild(moE1);
                    moE2 = moXML.CreateElement("rc");
                    moE1.AppendChild(moE2);
                    Util.SetAttribute(moE2, "sh", sheetId);
                    // Each rc takes the next mlRcV number, so Formula1 and Formula2 of the same
                    // cell get consecutive numbers, for example 7 and 8.
                    Util.SetAttribute(moE2, "i", mlRcV);
                    mlRcV = mlRcV + 1;
                    // The reference range is the cell itself: r1 equals r2 and c1 equals c2.
                    Util.SetAttribute(moE2, "r1", r);
                    Util.SetAttribute(moE2, "c1", col);
                    Util.SetAttribute(moE2, "r2", r);
                    Util.SetAttribute(moE2, "c2", col);
                    moE1 = moXML.CreateElement("pas");
                    moFormE.AppendChild(moE1);

                    // The leading = is removed, the text is wrapped in commas and passed by ref to
                    // fs_getSpec together with the pas and rc elements, and afterwards the first
                    // and last characters are cut off. For example, =A1*2 becomes A1*2, then
                    // ,A1*2, for fs_getSpec, and txt1 receives the result without its outer
                    // characters.
                    if (value != "" && value.StartsWith("=") == true)
                    {
                        value = value.Substring(1);
                    }
                    value = "," + value + ",";
                    this.fs_getSpec(ref value, moE1, moE2, sheetId, r, col, ref errMsg);
                    value = value.Substring(1, value.Length - 2);
                    moE1 = moXML.CreateElement("txt1");
                    moFormE.AppendChild(moE1);
                    moE1.InnerText = value;
                }

                // Formula2 uses the same layout as Formula1 with t 2, and it is skipped when null,
                // empty or only whitespace.
                if (!String.IsNullOrWhiteSpace(c.DataValidation.Formula2))
                {
                    value = c.DataValidation.Formula2;
                    moFormE = moXML.CreateElement("fm");
                    moDvE.AppendChild(moFormE);
                    Util.SetAttribute(moFormE, "t", 2);
                    Util.SetAttribute(moFormE, "sh", sheetId);
                    moE1 = moXML.CreateElement("txt");
                    moFormE.AppendChild(moE1);
                    moE1.InnerText = value;
                    moE1 = moXML.CreateElement("rcs");
                    moFormE.AppendChild(moE1);
                    moE2 = moXML.CreateElement("rc");
                    moE1.AppendChild(moE2);
                    Util.SetAttribute(moE2, "sh", sheetId);
                    Util.SetAttribute(moE2, "i", mlRcV);
                    mlRcV = mlRcV + 1;
                    Util.SetAttribute(moE2, "r1", r);
                    Util.SetAttribute(moE2, "c1", col);
                    Util.SetAttribute(moE2, "r2", r);
                    Util.SetAttribute(moE2, "c2", col);
                    moE1 = moXML.CreateElement("pas");
                    moFormE.AppendChild(moE1);

                    if (!String.IsNullOrWhiteSpace(value) && value.StartsWith("=") == true)
                    {
                        value = value.Substring(1);
                    }
                    value = "," + value + ",";
                    this.fs_getSpec(ref value, moE1, moE2, sheetId, r, col, ref errMsg);
                    value = value.Substring(1, value.Length - 2);
                    moE1 = moXML.CreateElement("txt1");
                    moFormE.AppendChild(moE1);
                    moE1.InnerText = value;
                }

                // The dvs node is attached before its rng child is filled, so rng comes after dv
                // in child order.
                dvsAllNode.AppendChild(dvE);

                dvE.AppendChild(moRangeE);
                Util.SetAttribute(moRangeE, "sh", sheetId);
                Util.SetAttribute(moRangeE, "r1", r);
                Util.SetAttribute(moRangeE, "c1", col);
                Util.SetAttribute(moRangeE, "r2", r);
                Util.SetAttribute(moRangeE, "c2", col);
            }
            catch (Exception)
            {

            }
        }
        /// <summary>
        /// Writes one fcs node for a cell covered by a conditional format collection. The node
        /// holds an rng naming the cell and its existing style id, then one fc per condition with
        /// its index, type, operator code for CellValue conditions, the condition's own style id
        /// and up to two formulas. displaceR and displaceC, the cell's offset from A1, are only
        /// forwarded to f_getFormula_fmt. An exception appends a message with the cell address to
        /// errMsg instead of overwriting it.
        /// </summary>
        private void f_getFormatConditions(int sheetId, CellRange c, string oldXlId, ref XmlElement fcsAllNode, ref XmlElement cssNode,
            int displaceR, int displaceC, ref string errMsg, XlsConditionalFormats ConditionalFormats)
        {
            if (c.MergeArea != null)
            {
                //存在合并单元格，只读左上角单元格的属性，其余单元格跳过
                if (c.Row > c.MergeArea.Row || c.Column > c.MergeArea.Column) { return; }
            }
            XmlElement fcE, moRangeE, moFcE, moFormE;
            int iN, r, col;
            string sFc;
            sFc = "";

            try
            {
                fcE = moXML.CreateElement("fcs");
                fcsAllNode.AppendChild(fcE);
                // After the merge check, the cell is either unmerged or the top-left of its merge,
                // so r and col are the cell's own coordinates in both cases.
                r = c.MergeArea == null ? c.Row : c.MergeArea.Row;
                col = c.MergeArea == null ? c.Column : c.MergeArea.Column;
                moRangeE = moXML.CreateElement("rng");
                fcE.AppendChild(moRangeE);
                Util.SetAttribute(moRangeE, "sh", sheetId);
                Util.SetAttribute(moRangeE, "r1", r);
                Util.SetAttribute(moRangeE, "c1", col);
                Util.SetAttribute(moRangeE, "r2", r);
                Util.SetAttribute(moRangeE, "c2", col);
                // xl carries the style id the caller already computed for the cell, alongside the
                // per-condition ids written below.
                moRangeE.SetAttribute("xl", oldXlId);
                for (iN = 0; iN < ConditionalFormats.Count; iN++)//循环条件格式个数
                {

                    sFc = "";
                    IConditionalFormat ConditionalFormat = ConditionalFormats[iN];
                    moFcE = moXML.CreateElement("fc");
                    fcE.AppendChild(moFcE);
                    // i is 0-based within the collection; for example, the third condition gets 2.
                    Util.SetAttribute(moFcE, "i", iN);

                    Util.SetAttribute(moFcE, "type", (int)ConditionalFormat.FormatType);
                    if (ConditionalFormat.FormatType == ConditionalFormatType.CellValue)
                    {
                        // Only CellValue conditions carry op, looked up in OperatorDict.
                        Util.SetAttribute(moFcE, "op", (int)OperatorDict[ConditionalFormat.Operator]);
                    }

                    CellRange xlr = c.MergeArea == null ? c : c.MergeArea;
                    // f_getCellCss is called with the extra arguments 0, 1 and the condition, on
                    // the merge area when there is one. sFc is cleared for each condition, so an
                    // empty result never carries over the previous condition's id.
                    f_getCellCss(ref xlr, ref sFc, ref cssNode, ref errMsg, 0, 1, ConditionalFormat);
                    if (sFc != "")
                    {
                        moFcE.SetAttribute("xl", sFc);
                    }
                    // fm with i 1 holds the first formula; f_getFormula_fmt receives the cell, its
                    // coordinates and the displacement.
                    if (ConditionalFormat.FirstFormula != "")
                    {
                        moFormE = moXML.CreateElement("fm");
                        moFcE.AppendChild(moFormE);
                        Util.SetAttribute(moFormE, "i", 1);
                        f_getFormula_fmt(c, moFormE, ConditionalFormat.FirstFormula, sheetId, r, col, displaceR, displaceC, ref errMsg);
                    }
                    if (ConditionalFormat.FormatType == ConditionalFormatType.CellValue)//not Equal is also Between
                    {
                        // A second formula is written only for Between and NotBetween, the
                        // operators that take two bounds.
                        if (ConditionalFormat.Operator == ComparisonOperatorType.Between || ConditionalFormat.Operator == ComparisonOperatorType.NotBetween)
                        {
                            if (ConditionalFormat.SecondFormula != "")
                            {
                                moFormE = moXML.CreateElement("fm");
                                moFcE.AppendChild(moFormE);
                                Util.SetAttribute(moFormE, "i", 2);
                                f_getFormula_fmt(c, moFormE, ConditionalFormat.SecondFormula, sheetId, r, col, displaceR, displaceC, ref errMsg);
                            }
                        }
                    }
                }
            }
            catch (Exception exD)
            {
                // Messages accumulate with a line break, so several cells can report in one
                // errMsg; the fcs node already appended to fcsAllNode stays there, partly filled.
                errMsg += "get cell style: " + c.RangeAddress + " error :" + exD.Message + vbCrLf;
            }
        }
    }
}
