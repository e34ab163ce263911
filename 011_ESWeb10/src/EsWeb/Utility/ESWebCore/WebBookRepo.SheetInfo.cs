/*
 * Turns the book XML into the per-sheet layout list and the cell grid that the web page renders.
 * MakeSheetInfo walks the sheet nodes and fills m_oXlBookData.sheets with visibility, protection,
 * extents, default sizes in pixels, merged-cell bounds and explicit row heights and column widths,
 * using GetMaxRowCol and GetMaxRngOfMerged for the extents. MakeArrv then uses those sheet sizes:
 * Clear builds an empty grid, Update fills it from table data, formulas, validation and
 * conditional formats, and charts are registered and exported last. MakeSheetInfo must therefore
 * run before MakeArrv. showDataOnFlds and showData_1_ copy field values from the local database
 * into grid cells and fire the related rules.
 */
#region using
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Data;
using System.Web;
using System.IO;
using System.Globalization;
using System.Threading;
using System.Xml.XPath;

using CLDBCommon;
using NPOI;
using NPOI.Util;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.UserModel;
using NPOI.POIFS.Common;
using NPOI.SS.UserModel;
using EsWeb.Models;

#endregion

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo:ESBaseObj
    {
        private void calFormatConditions_All()
        {
            // When AppApplyConditionFormat is off, conditional formats are still calculated for
            // login types other than the unknown and PC types; those two return before any work.
            if (AppApplyConditionFormat==false)
            {
                if (m_conn.loginInfo.loginType == CESEnum_LoginType.logUnknow || m_conn.loginInfo.loginType == CESEnum_LoginType.logPC || m_conn.loginInfo.loginType == CESEnum_LoginType.logPC)
                {
                    return;
                }
            }
            // One dictionary is passed by ref to every calFormatConditions call, so whatever those
            // calls store in it builds up across the loop; it is not used after the loop ends.
            Dictionary<string, Dictionary<string, object>> fssTop = new Dictionary<string, Dictionary<string, object>>();
            Dictionary<string, ESWebFmtCond> h = m_oWebContentHelper.GetAllFcs(thisBook.kk, 0, 0, 0, true); //获取全部应用条件格式的单元格数组
            string sFcKey;
            foreach (var tempLoopVar_sFcKey in h.Keys)
            {
                sFcKey = tempLoopVar_sFcKey;
                moCalculator.calFormatConditions(h[sFcKey], ref fssTop);
            }
        }

        //下述函数并没有做少理，只有根据book，生成相应的数据结构被返回。
        private void MakeSheetInfo()
        {
            // A new list replaces the old one, so repeated calls start from no sheets rather than
            // appending to them.
            m_oXlBookData.sheets = new List<sheet>();

            // Culture is switched to en-US so the numeric attribute parsing below reads '.' as the
            // decimal point; the saved culture is put back after the loop.
            CultureInfo curCur = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US");

            int shIdOnTs;
            // Counts visible sheets only, starting at -1 so the first visible sheet gets index 0.
            // A hidden sheet keeps the index of the visible sheet before it, or -1 if there is
            // none: hide flags 0,1,0 give indexes 0,0,1.
            shIdOnTs = -1;
            foreach (XmlElement shNode in moBkRoot.ChildNodes)
            {
                int shId = 0;
                // The "i" attribute is the 1-based sheet id; sh.no stores it 0-based, so a missing
                // or bad value gives -1.
                int.TryParse(shNode.GetAttribute("i"), out shId);
                sheet sh = new sheet();
                bool isHide;
                // Only the exact value "1" hides a sheet; any other value or no attribute leaves
                // it visible.
                isHide = shNode.HasAttribute("hide") ? shNode.GetAttribute("hide") == "1" : false;
                if (!isHide)
                    shIdOnTs = shIdOnTs + 1;
                sh.name = shNode.GetAttribute("n");
                sh.index = shIdOnTs;
                sh.no = shId - 1;
                sh.isHide = isHide;
                sh.bg = shNode.GetAttribute("bg");
                // With protectAll every sheet is protected; with protectPartial only sheets whose
                // "p" attribute is 1.
                sh.protect = thisBook.ProtectType == CESEnum_ProtectType.protectAll || (Util.Attr(shNode, "p", 0) == 1 && thisBook.ProtectType == CESEnum_ProtectType.protectPartial);
                //start for text range
                int rngPramsR1, rngPramsR2, rngPramsC1, rngPramsC2;
                rngPramsR1 = 0; rngPramsR2 = 0; rngPramsC1 = 0; rngPramsC2 = 0;
                // The range is copied to the sheet only when its first row is positive, so sheets
                // without one keep the sheet's own defaults.
                GetParmasRng(shId, ref rngPramsR1, ref rngPramsC1, ref rngPramsR2, ref rngPramsC2);
                if (rngPramsR1 > 0)
                {
                    sh.rngPramsR1 = rngPramsR1;
                    sh.rngPramsC1 = rngPramsC1;
                    sh.rngPramsR2 = rngPramsR2;
                    sh.rngPramsC2 = rngPramsC2;
                }
                //end for text range
                int rows;
                int cols;
                rows = 0;
                cols = 0;
                GetMaxRowCol(shNode, shId, ref rows, ref cols);
                // The grid must be large enough to hold both the content extent and the end of
                // that range.
                rows = Math.Max(rows, rngPramsR2);
                cols = Math.Max(cols, rngPramsC2);

                sh.rows = rows;
                sh.cols = cols;

                // Starts at zero so the whole sheet counts as not yet loaded.
                sh.rowsLoaded = 0;   //已经加载到前端数组的最大行数，如果rows>rowsLoaded才需要加载

                sh.displayHeader = true;
                sh.displayGridline = true;
                // Defaults are in points, like the attribute values, and are used for hidden
                // sheets, empty sheets and sheets without a standard node. All are converted to
                // pixels further down.
                string width = "56", height = "18";
                if (!isHide && shNode.ChildNodes.Count > 0)//隐藏的表格和空表格不需要处理
                {
                    XmlElement standardNode;
                    standardNode = (XmlElement)shNode.SelectSingleNode("att").SelectSingleNode("standard");
                    if (standardNode != null)
                    {
                        sh.displayHeader = standardNode.GetAttribute("header") == "1";
                        sh.displayGridline = standardNode.GetAttribute("gridline") == "1"; //网格线
                        sh.zero = Util.GetAttributeInt(standardNode, "zero", 0);
                        width = standardNode.GetAttribute("width");
                        height = standardNode.GetAttribute("height");
                        sh.fontname = standardNode.GetAttribute("fontname");
                        int fontsize = 10; int.TryParse(standardNode.GetAttribute("fontsize"), out fontsize);
                        // The point size is converted to whole pixels and stored with a "px"
                        // suffix, e.g. "13px".
                        fontsize = (int)Pt2Px(fontsize);
                        sh.fontsize = fontsize + "px";
                        sh.splitHorizontal = Util.GetAttributeInt(standardNode, "splitrow", 0);
                        sh.splitVertical = Util.GetAttributeInt(standardNode, "splitcolumn", 0);
                    }
                }
                // A width or height that fails to parse leaves 0, which then goes through Pt2Px
                // like any other value.
                double.TryParse(height, out sh.rowHeight); sh.rowHeight = Pt2Px(sh.rowHeight);
                double.TryParse(width, out sh.colWidth); sh.colWidth = Pt2Px(sh.colWidth);

                //处理合并单格格的范围
                int r1 = 0, r2 = 0, c1 = 0, c2 = 0;
                // Returns the row span of horizontal merges and the column span of vertical
                // merges; each pair is stored only when both ends are positive.
                GetMaxRngOfMerged(shNode, shId, out r1, out r2, out c1, out c2);
                if (r1 > 0 && r2 > 0)
                {
                    sh.rngMergedColMinR1 = r1;
                    sh.rngMergedColMaxR2 = r2;
                }
                if (c1 > 0 && c2 > 0)
                {
                    sh.rngMergedRowMinC1 = c1;
                    sh.rngMergedRowMaxC2 = c2;
                }
                //start for predefined rows height
                sh.rowsHeight = new List<RowHeight>();
                XmlElement rcNode;
                // One rowheight element with height 0 holds the hidden row ranges. Its children
                // carry 1-based r1/r2, stored 0-based, so r1=3,r2=5 becomes 2..4.
                rcNode = (XmlElement)shNode.SelectSingleNode("att/rows/rowheight[@height='0']");
                if (rcNode != null)
                {
                    foreach (XmlElement rNode in rcNode.ChildNodes)
                    {
                        int.TryParse(rNode.GetAttribute("r1"), out r1);
                        int.TryParse(rNode.GetAttribute("r2"), out r2);
                        sh.rowsHeight.Add(new RowHeight { r1 = r1 - 1, r2 = r2 - 1, height = 0 });
                    }
                }

                double dblAttrHeight = 0;
                XmlNodeList rNodeList;
                // XPath compares @height>0 as a number. Each group gives its pixel height to every
                // range it contains, and these come after the hidden ranges in rowsHeight.
                rNodeList = shNode.SelectNodes("att/rows/rowheight[@height>0]");
                foreach (XmlElement rcNodeElem in rNodeList)
                {
                    double.TryParse(rcNodeElem.GetAttribute("height"), out dblAttrHeight);
                    foreach (XmlElement rNode in rcNodeElem.ChildNodes)
                    {
                        int.TryParse(rNode.GetAttribute("r1"), out r1);
                        int.TryParse(rNode.GetAttribute("r2"), out r2);
                        sh.rowsHeight.Add(new RowHeight { r1 = r1 - 1, r2 = r2 - 1, height = Pt2Px(dblAttrHeight) });
                    }
                }

                rcNode = (XmlElement)shNode.SelectSingleNode("att/rows");
                if (rcNode != null)
                {
                    if (rcNode.HasAttribute("useStandardHeight") == true)
                    {
                        string strUseStandardHeight = rcNode.GetAttribute("useStandardHeight");
                        if (!string.IsNullOrEmpty(strUseStandardHeight) == true)
                        {
                            // Kept as the raw comma-separated strings; no numeric parsing happens
                            // here.
                            sh.useStandardHeight = new List<string>(strUseStandardHeight.Split(','));
                        }
                    }
                }
                //end for predefined rows height

                //start for predefined cols width
                sh.colsWidth = new List<ColWidth>();
                // Columns follow the same pattern as rows: one width-0 group holds hidden ranges,
                // and each positive-width group applies its converted width to all of its ranges;
                // c1/c2 become 0-based.
                rcNode = (XmlElement)shNode.SelectSingleNode("att/cols/colwidth[@width='0']");
                if (rcNode != null)
                {
                    foreach (XmlElement rNode in rcNode.ChildNodes)
                    {
                        int.TryParse(rNode.GetAttribute("c1"), out c1);
                        int.TryParse(rNode.GetAttribute("c2"), out c2);
                        sh.colsWidth.Add(new ColWidth { c1 = c1 - 1, c2 = c2 - 1, width = 0 });
                    }
                }

                double dblAttrWidth = 0;
                rNodeList = shNode.SelectNodes("att/cols/colwidth[@width>0]");
                foreach (XmlElement rcNodeElem in rNodeList)
                {
                    double.TryParse(rcNodeElem.GetAttribute("width"), out dblAttrWidth);
                    foreach (XmlElement rNode in rcNodeElem.ChildNodes)
                    {
                        int.TryParse(rNode.GetAttribute("c1"), out c1);
                        int.TryParse(rNode.GetAttribute("c2"), out c2);
                        sh.colsWidth.Add(new ColWidth { c1 = c1 - 1, c2 = c2 - 1, width = Pt2Px(dblAttrWidth) });
                    }
                }
                //end for predefined cols width

                m_oXlBookData.sheets.Add(sh);
            }
            Thread.CurrentThread.CurrentCulture = curCur;
        }
        /// <summary>
        /// The outputs are zeroed before the helper call, so a sheet the helper has no range for
        /// reports all zeros.
        /// </summary>
        private void GetParmasRng(int no, ref int r1, ref int c1, ref int r2, ref int c2)
        {
            r1 = 0; c1 = 0; r2 = 0; c2 = 0;
            m_oWebContentHelper.GetParmasRng_fs(thisBook.kk, no, ref r1, ref c1, ref r2, ref c2);
        }
        /// <summary>
        /// Works out the sheet extent as the largest of the sheet node's own range, the table
        /// ranges in moTsNode, the formula range from the content helper and the picture ranges.
        /// When the node's own range is empty it returns at once and the other sources are not
        /// checked.
        /// </summary>
        private void GetMaxRowCol(XmlElement shNode, int no, ref int rn, ref int cn)
        {
            int k = 0;
            //1.表格单元格的最大行列号；
            int.TryParse(shNode.GetAttribute("c1"), out k); int.TryParse(shNode.GetAttribute("cn"), out cn); cn = k + cn - 1;
            int.TryParse(shNode.GetAttribute("r1"), out k); int.TryParse(shNode.GetAttribute("rn"), out rn); rn = k + rn - 1;
            // A zero count gives a zero end, and the method returns with these values unchanged.
            if (rn == 0 | cn == 0) return;
            // One spare row and one spare column are added: r1=2, rn=10 gives last row 11, then
            // rn=12.
            rn = Math.Max(rn + 1, 0);
            cn = Math.Max(cn + 1, 0);
            #region 取关系数据的最大行号列号
            XmlElement n;
            //从ts获取rn，cn
            //找出当前t中，r2不小于所有同链并且不大于所有后代链的t
            n = (XmlElement)moTsNode.SelectSingleNode(
            "t[@sh='" + no + "' and not(@r2 < preceding-sibling::t[@sh='" + no + "']/@r2) and not(@r2 < following-sibling::t[@sh='" + no + "']/@r2)]");
            if (n != null)
            {
                int.TryParse(n.GetAttribute("r2"), out k);
                rn = Math.Max(rn, k);
            }
            n = (XmlElement)moTsNode.SelectSingleNode(
            "t[@sh='" + no + "' and not(@c2 < preceding-sibling::t[@sh='" + no + "']/@c2) and not(@c2 < following-sibling::t[@sh='" + no + "']/@c2)]");
            if (n != null)
            {
                int.TryParse(n.GetAttribute("c2"), out k);
                // The column bound from tables gets one extra column (c2+1); the row bound above
                // is taken as it is.
                cn = Math.Max(cn, k + 1);
            }
            #endregion  

            #region 公式单元格的最大行列号
            int kk1, kk2;
            kk1 = 0; kk2 = 0;
            // The helper fills kk1 and kk2 with the formula row and column bounds for this sheet,
            // and the extent grows to cover them.
            m_oWebContentHelper.GetParmasRng_fcs(thisBook.kk, no, ref kk1, ref kk2);
            rn = Math.Max(rn, kk1);
            cn = Math.Max(cn, kk2);
            #endregion

            XmlElement n1 = (XmlElement)moWebContentRoot.SelectSingleNode("pics");
            if (n1 != null)
            {
                // Any element under pics on this sheet with a positive r2 qualifies, but its r2 is
                // compared only with pc elements through the preceding and following axes. The
                // match gives the row bound, and column c2 is found the same way.
                n = (XmlElement)n1.SelectSingleNode(".//*[@sh='" + no + "' and @r2>0 and not(@r2 < preceding::pc[@sh='" + no + "' and @r2>0]/@r2) and not (@r2 <following::pc[@sh='" + no + "' and @r2>0]/@r2)]");
                if (n != null)
                {
                    int.TryParse(n.GetAttribute("r2"), out k);
                    rn = Math.Max(rn, k);
                }

                n = (XmlElement)n1.SelectSingleNode(".//*[@sh='" + no + "' and @c2>0 and not(@c2 < preceding::pc[@sh='" + no + "' and @c2>0]/@c2) and not (@c2 <following::pc[@sh='" + no + "' and @c2>0]/@c2)]");
                if (n != null)
                {
                    int.TryParse(n.GetAttribute("c2"), out k);
                    cn = Math.Max(cn, k);
                }
            }
        }
        /// <summary>
        /// Scans the merge entries ("c" children) of this sheet's cssh node. Zero serves as "not
        /// set yet", so the first entry fills each bound, and later ones lower r1/c1 or raise
        /// r2/c2.
        /// </summary>
        private void GetMaxRngOfMerged(XmlElement shNode, int no, out int r1, out int r2, out int c1, out int c2)
        {
            r1 = 0; r2 = 0; c1 = 0; c2 = 0; int aaa;
            XmlElement oCssNode = (XmlElement)moCsRoot.SelectSingleNode("cssh[@i=" + no + "]");
            XmlNodeList nodeList;
            //实现从新的<c>数据结构中获取数据
            //先遍历所有水平合并的单元格上下边界，c2>0表示水平合并
            nodeList = oCssNode.SelectNodes("c[@c2>0]");
            foreach (XmlElement oc in nodeList)
            {
                int.TryParse(oc.GetAttribute("r1"), out aaa);
                int bb = aaa;
                // An entry without r2 covers only its own row, so r2 defaults to r1. Horizontal
                // merges on rows 3..3 and 5..7 give r1=3, r2=7.
                if (oc.HasAttribute("r2")) int.TryParse(oc.GetAttribute("r2"), out bb);
                if (r1 > aaa | r1 == 0) r1 = aaa;
                if (r2 < bb | r2 == 0) r2 = bb;
            }
            //再遍历所有垂直合并单元格左右边界,c2=0，r2>0表示垂直合并
            nodeList = oCssNode.SelectNodes("c[@r2>0]");
            foreach (XmlElement oc in nodeList)
            {
                int.TryParse(oc.GetAttribute("c1"), out aaa);
                int bb = aaa;
                // An entry without c2 covers only its own column. Vertical merges on columns 2..2
                // and 4..6 give c1=2, c2=6.
                if (oc.HasAttribute("c2")) int.TryParse(oc.GetAttribute("c2"), out bb);
                if (c1 > aaa | c1 == 0) c1 = aaa;
                if (c2 < bb | c2 == 0) c2 = bb;
            }
        }

        /// <summary>
        /// Returns the list that setChartsObj fills, one anonymous object per chart.
        /// </summary>
        public List<object> ChartList { get { return chartList; } }
        /// <summary>
        /// Returns an anonymous object with the four bounds of a range node, or null for no node.
        /// Convert.ToInt32 turns a null string into 0.
        /// </summary>
        private object GetRng(XmlNode node)
        {
            if (node == null)
                return null;
            else
            {
                return new
                {
                    r1 = Convert.ToInt32(Util.GetAttribute(node, "r1")),
                    r2 = Convert.ToInt32(Util.GetAttribute(node, "r2")),
                    c1 = Convert.ToInt32(Util.GetAttribute(node, "c1")),
                    c2 = Convert.ToInt32(Util.GetAttribute(node, "c2"))
                };
            }
        }

        /// <summary>
        /// Gives each chart node a 1-based number, an image file path and a screen position, then
        /// adds a description to chartList. sheet_no comes from the "sheet" attribute and is used
        /// both as the chart's sheet and as the index into the sheets list.
        /// </summary>
        private void setChartsObj(ref XmlElement ChartsNode, XmlElement bkNode)
        {
            int i = 0;

            if (ChartsNode == null || ChartsNode.ChildNodes.Count == 0) return;

            Random ra = new Random();

            foreach (XmlElement chartNode in ChartsNode)
            {
                i += 1;
                // Read before the null check below, so every chart node needs a "sheet" attribute.
                int sheet_no = Convert.ToInt32(chartNode.Attributes["sheet"].Value);

                if (chartNode != null)
                {
                    // "no" equals the 1-based position of the chart in ChartsNode.
                    Util.SetAttribute(chartNode, "no", i);    //2013-11-29先加了no（即chart的name）这个属性，就是和名字一样了
                    string w_fileDir = m_conn.loginInfo.workDir;
                    // The name combines the current OLE Automation date, a random fraction and the
                    // chart number to keep image files apart; the full path goes into "fileName"
                    // so the later image export writes to it.
                    string fileName = DateTime.Now.ToOADate().ToString() + (float)ra.NextDouble() + "." + i + ".gif";

                    string imgFullName = w_fileDir + System.IO.Path.DirectorySeparatorChar + fileName;
                    chartNode.SetAttribute("fileName", imgFullName);

                    // Used only when the node has no "left" attribute; in that case
                    // showtop/showleft are not written.
                    double Left = 100;
                    double Top = 350;
                    if (chartNode.Attributes["left"] != null)
                    {
                        Left = Util.ParseDftDouble(chartNode.GetAttribute("left"), 0);
                        Top = Util.ParseDftDouble(chartNode.GetAttribute("top"), 0);

                        if (m_oXlBookData.sheets[sheet_no].displayHeader == true)
                        {
                            // With headers shown, the position is rounded up and shifted to clear
                            // the header strip, with each later chart pushed 10 more pixels down.
                            // Chart 3 gets Px2Pt(50) added to top, and every chart gets Px2Pt(28)
                            // added to left.
                            Top = Math.Ceiling(Top) + Util.Px2Pt(30 + (i - 1) * 10);
                            Left = Math.Ceiling(Left) + Util.Px2Pt(28);
                            //top 标题+行号框架+项目显示行数*10 左侧增加了列号框的28像素，标题行28像素，手动调整了
                        }

                        chartNode.SetAttribute("showtop", Top.ToString());
                        chartNode.SetAttribute("showleft", Left.ToString());
                    }

                    object chartDataSeriesRngCatagory = new object();
                    object chartDataSeriesRngValue = new object();
                    // Only the first item of the first series is read for each range; without any
                    // series, both stay plain objects rather than ranges.
                    if (chartNode.SelectNodes("datasource/series").Count > 0)
                    {
                        chartDataSeriesRngCatagory = GetRng(chartNode.SelectNodes("datasource/series")[0].SelectNodes("catagory/item")[0]);
                        chartDataSeriesRngValue = GetRng(chartNode.SelectNodes("datasource/series")[0].SelectNodes("values/item")[0]);
                    }
                    // The image URL is built from the session's virtual work directory and the
                    // bare file name, while the node holds the physical path.
                    chartList.Add(new
                    {
                        name = "chartImg" + sheet_no + "_" + i,//返回一个地址或者网络路径
                        left = Left,
                        top = Top,
                        chartImg = Util.SesWorkVirtualDir(m_conn) + "/" + fileName,
                        sheet = sheet_no,
                        chartType = EsMsChart.GetxlType2owCType((XlChartType)Convert.ToInt32(chartNode.GetAttribute("ChartType"))),
                        width = Util.ParseDftDouble(chartNode.GetAttribute("width"), 0),
                        height = Util.ParseDftDouble(chartNode.GetAttribute("height"), 0),
                        chartDataSeriesRngCatagory = chartDataSeriesRngCatagory,
                        chartDataSeriesRngValue = chartDataSeriesRngValue
                    });

                    // Runs once per chart, after each chart's entry has been added.
                    Util.DeleteOldFileInDir(w_fileDir);
                } //if
            } //foreach
        }

        //将模板数据,实际数据,相关单元格数据,重组成一个类似sheets结构的对象;
        //根据记录集中返回的字段名称,从相关表格中获取具体的单元格内容,并对计算公式;后续td_index=1、预订义转换
        private List<List<List<cell>>> MakeArrv(Dictionary<int,string> hFldsCss, string ChangedFlds = "")  //传入当前修改过的字段等
        {
            // Clear must run first: Update writes into cells by index, and only Clear sizes the
            // grid from the sheet list.
            Clear();
            Update(hFldsCss, ChangedFlds);
            if (moChartsRoot != null)
            {
                // Charts are handled after Update so the export reads the filled cells. TpXml is
                // then copied back to the book.
                this.setChartsObj(ref moChartsRoot, moBkRoot);
                EsMsChart.ExportChartImages(moChartsRoot, m_oXlBookData.cells, moFormat, moTpRoot);
                this.thisBook.TpXml = this.TpXml;

            }
            // Returns the same list object held in m_oXlBookData.cells, not a copy.
            return m_oXlBookData.cells;
        }
        private void Clear()
        {
            try {

                // Builds one row list per sheet row and one cell per column, each with empty v and
                // txt. Row r, column c ends up at [r-1][c-1], so rows=12, cols=6 gives 12 lists of
                // 6 cells.
                m_oXlBookData.cells.Clear();
                sheet sheetValue;
                for (int shIdx = 0; shIdx <= m_oXlBookData.sheets.Count - 1; shIdx++)
                {
                    List<List<cell>> rows = new List<List<cell>>();
                    m_oXlBookData.cells.Add(rows);
                    sheetValue = m_oXlBookData.sheets[shIdx];
                    for (int rw = 1; rw <= sheetValue.rows; rw++)
                    {
                        List<cell> cols = new List<cell>();
                        rows.Add(cols);
                        for (int cl = 1; cl <= sheetValue.cols; cl++)
                        {
                            cell oneCell = new cell();
                            oneCell.v = "";
                            oneCell.txt = "";
                            cols.Add(oneCell);
                        }
                    }
                }
            }
            catch (XmlException e)
            {
                throw e;
            }
        }
        /// <summary>
        /// The order matters. Table and inter-table cells are placed first and waiting flags are
        /// reset, then data is shown, then formulas are calculated. Validation, conditional
        /// formats, formula locking and auto values run last, only for visible books.
        /// </summary>
        private void Update(Dictionary<int, string> hFldsCss, string ChangedFlds)
        {
            if (thisBook.Visible)
            {
                ProcCellInTab_(hFldsCss);
            }
            ProcCellInCs_();   //处理表间生成的单元格

            if (!thisBook.IsReadOnly)
            {
                // The ? placeholder is bound to the book's kk through l_oParams.
                string l_strSql = "update case_dd set waiting=0 where kk=? and waiting=1";
                cESParams l_oParams = new cESParams();
                l_oParams.SetText(0, "kk", thisBook.kk, false, false, null);
                m_oLocalDba.ExecSql(ref l_strSql, l_oParams, null, false, null);
            }

            // A new book shows only the changed fields, and nothing when none are given; an
            // existing book shows all its data.
            if (thisBook.IsNew && ChangedFlds.Length > 0)
            {
                showDataOnFlds(ChangedFlds);

            }
            else if (thisBook.IsNew == false)
            {
                showDataOnOpenCase_(true);
            }


            calFomulasOnPageLoad(false);  //170811这里偶尔会抛出division by zero的错误
            if (thisBook.Visible)
            {
                ProcCellDataValidation();  //识别修改额度用户..stringsweb及前台都不需要
                calFormatConditions_All();  //根据已经计算被应用的数组加载计算失败的条件格式来，这样做下来服务端和服务器端的任务都加重了....
                if (!thisBook.IsReadOnly && thisBook.LockFormula==true)
                {
                    case_LockFormula();
                }
                AppendAuto2ArrV();
            }
        }

        //flds格式：表名:字段列表;表名:字段列表...
        internal void showDataOnFlds(string flds, bool CallByOpenCase = true, bool withmark = false, bool callForShowAutoId = false, bool callForEncode = false, bool callForDecode = false)
        {
            // Empty entries are dropped, so "A:x,y;;B:z" gives two entries. Each entry must
            // contain ':' because part [1] is read without a check.
            string[] tabFldsList = flds.Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries);
            XlTable tab;
            string tabFlds;
            Rules rules = new Rules(this, m_conn);
            for (int idx = 0; idx < tabFldsList.Length; idx++)
            {
                tab = m_oTabs.GetByName(tabFldsList[idx].Split(':')[0]);
                tabFlds = tabFldsList[idx].Split(':')[1];
                // Simple tables go through showData_1_; other tables go through showData_match,
                // marked when withmark is set.
                if (tab.Style == CESEnum_TabStyle.simple)
                {
                    showData_1_(tab, CallByOpenCase, tabFlds, "", "", callForDecode, false, false, false);
                }
                else if (withmark)
                {
                    showData_match(tab, CallByOpenCase, tabFlds, true, "", "", false, false, false, false);
                }
                else if (tab.Style == CESEnum_TabStyle.simple || tab.Style == CESEnum_TabStyle.simple)
                {
                    showData_n_(tab, CallByOpenCase, tabFlds, "", 1, "", "", false, false, false, false);
                }
                else
                {
                    showData_match(tab, CallByOpenCase, tabFlds, false, "", "", false, false, false, false);
                }
                if (!callForShowAutoId || !callForEncode)
                {
                    rules.Rule_TriggerRule(tabFlds, tab);
                }
            }
            // AutoIds and Brcodes are gathered by the rule triggers fired in the loop, so they are
            // handled once after all tables instead of once per table.
            if (rules.TriggerList.AutoIds.Count > 0)
            {
                string autoIds = string.Join(",", rules.TriggerList.AutoIds);
                // The full list keeps order and repeats; the distinct list holds their tables (the part
                // before '.').
                string distinctAutoIds = string.Join(",", rules.TriggerList.AutoIds.Select(t => t.Split('.')[0]).Distinct());
                MakeAutoIdOnFldChged(autoIds, distinctAutoIds, false, null);
            }
            if (rules.TriggerList.Brcodes.Count > 0)
            {
                // Same full-and-distinct pairing as for AutoIds, passed to EncodeOnFldChged.
                string brcodes = string.Join(",", rules.TriggerList.Brcodes);
                string distinctBrcodes = string.Join(",", rules.TriggerList.Brcodes.Select(t => t.Split('.')[0]).Distinct());
                EncodeOnFldChged(brcodes, distinctBrcodes, null, false);
            }
        }

        //单记录表：从本地库读取字段值并填入对应单元格
        internal void showData_1_(XlTable t, bool CallOnOpenCase = false, string flds = "", string formulaFlds = "", string lockFlds = "", bool callForDecode = false, bool isNullLock = false, bool isUnLock = false, bool appendUpdStack = false)
        {
            cESParams l_oParams = new cESParams();
            l_oParams.SetText(0, "kk", thisBook.kk, false, false, null);
            // Reads this book's row from table "T"+TabId, taking only the requested fields or else
            // all of the table's fields; with no row, nothing changes.
            using (IESRecordset rs = m_oLocalDba.SelectTable("T" + t.TabId, string.IsNullOrEmpty(flds) ? t.FldsList : flds, l_oParams, null, null, null, null))
            {
                if (rs.eof) return;
                // SheetId is 1-based, while the grid is indexed from 0.
                int shIdx = t.SheetId - 1;
                List<List<cell>> shCells = m_oXlBookData.cells[shIdx];
                bool changed = false;
                Dictionary<string, string> hFormulas = new Dictionary<string, string>();
                for (int fi = 0; fi < rs.fieldCount; fi++)
                {
                    string fldName = rs.get_fieldName(fi);
                    XlField fld = t.Fld(fldName);
                    if (fld == null) continue;

                    bool isFormula = Util.ItemExists(formulaFlds, fldName, ",");
                    bool isLock = false;
                    if (!string.IsNullOrEmpty(lockFlds))
                    {
                        isLock = Util.ItemExists(lockFlds, fldName, ",");
                    }
                    // With isUnLock, every field not in lockFlds and with a zero location type is
                    // marked for unlocking.
                    bool unLock = isUnLock && !isLock && fld.LocType == 0;
                    // A field with a non-zero location type is always locked, whatever lockFlds
                    // says; unLock is worked out before this override.
                    if (fld.LocType != 0)
                    {
                        isLock = true;
                    }

                    string val;
                    if (rs.get_fieldIsNull(fi))
                    {
                        val = "";
                    }
                    else if (rs.get_fieldType(fi) == ESDataTypes.esDate)
                    {
                        // Dates use a fixed pattern, so 5 March 2020 14:07 becomes "2020/03/05
                        // 14:07:00"; in a .NET custom format, '/' takes the current culture's date
                        // separator.
                        val = ((DateTime)rs.get_fields(fi, "")).ToString("yyyy/MM/dd HH:mm:ss");
                    }
                    else
                    {
                        val = rs.get_fields(fi, "").ToString();
                    }

                    // Field ranges are 1-based, so r1=4, c1=2 reads shCells[3][1].
                    cell oneCell = shCells[fld.Rng.r1 - 1][fld.Rng.c1 - 1];
                    if (isFormula && !string.IsNullOrEmpty(val))
                    {
                        // The key is "sheet-row-col", e.g. "2-4-2"; when two fields map to the
                        // same cell, only the first formula is kept.
                        string cellKey = t.SheetId + "-" + fld.Rng.r1 + "-" + fld.Rng.c1;
                        if (!hFormulas.ContainsKey(cellKey))
                        {
                            hFormulas.Add(cellKey, val);
                        }
                    }
                    ProcOneCell_(ref changed, oneCell, val, fld, CallOnOpenCase, shIdx, fld.Rng.r1, fld.Rng.c1, isLock, false, "", 0, false, false, callForDecode, isNullLock, unLock, appendUpdStack, false);
                }
                // Formula insertion, automatic recalculation and the formula depth update run only
                // when at least one formula field had a value.
                if (hFormulas.Count > 0)
                {
                    InsertFormula(hFormulas);
                    getAutoChgByFormulors(true);
                    m_oWebContentHelper.UpdFsDeepth(thisBook.kk, m_hAllFormula);
                }
            }
        }
    }
}
