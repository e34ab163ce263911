/*
 * Turns a loaded Spire.Xls workbook into XML elements built on the shared moXML document: formula
 * cells with their filled ranges, the sheet's standard row and column sizes, runs of non-standard
 * rows and columns, and picture and chart descriptions. For each formula cell, f_getFormula_fld
 * emits an fm element with rc and pas children and hands the formula text to fs_getSpec.
 * fs_mergeRc can later stretch an rc range over an adjacent cell, but only after
 * fs_mergeRc_chkByPara confirms the neighbour repeats the same formula pattern. f_getSheetAttNode
 * computes the standard sizes first and then passes them to GetCss_GetRowsHeight and
 * GetCss_GetColsWidth, which only record rows and columns that differ from them. m_oXl, moXML and
 * the running mlRcI counter are shared by all these methods.
 */
using System;
using System.Linq;
using System.Xml;
using ESCore;
using Microsoft.VisualBasic;
using Spire.Xls;
using Spire.Xls.Core;
using Spire.Xls.Core.Spreadsheet;
using Spire.Xls.Core.Spreadsheet.Collections;
using Spire.Xls.Core.Spreadsheet.Shapes;

namespace EsWeb.Utility
{
    public partial class ModGetWebContent
    {
        /// <summary>
        /// Emits one "fm" element per formula cell in the area given by f's r1/c1/r2/c2, with its
        /// R1C1 text, the range it fills and the references found by fs_getSpec. Any exception ends
        /// the scan and its message is put in errMsg, so fsNode may hold only the cells processed
        /// before the failure.
        /// </summary>
        private void f_getFormula_fld(Worksheet sh, XmlElement f, int iTStyle, ref XmlElement fsNode, ref string errMsg)
        {

            // Sheet numbers are written 1-based, which is why fs_mergeRc_chkByPara maps an sh
            // attribute back with Worksheets[sh1 - 1].
            int rSh = ((XlsWorksheetBase)sh).Index + 1;
            int hm, r1, c1, r2, c2;
            string sFormula;
            XmlElement oItem, pasNode, pa;

            //如果为固定公式  将返回值赋到报表
            r1 = Util.GetAttributeInt(f, "r1", 0);
            r2 = Util.GetAttributeInt(f, "r2", 0);
            c1 = Util.GetAttributeInt(f, "c1", 0);
            c2 = Util.GetAttributeInt(f, "c2", 0);
            hm = Util.GetAttributeInt(f, "hm", 0);
            string sFillFlag = "";
            // Row fill collapses the area to its first column and column fill to its first row.
            // Example: r1=3, c1=2, r2=10, c2=5 with iTStyle 2 scans only rows 3..10 of column 2.
            // Any other style scans the whole rectangle under flag "x".
            if (iTStyle == 2 || ((iTStyle == 4) && (hm == 1)))
            {
                sFillFlag = "r";
                c2 = c1;
            }
            else if (iTStyle == 3 || ((iTStyle == 4) && (hm == 2)))
            {
                sFillFlag = "c";
                r2 = r1;
            }
            else
            {
                sFillFlag = "x";
            }

            try
            {
                // Columns are the outer loop, so fm elements come out column by column, each
                // column top to bottom.
                for (int cj = c1; cj <= c2; cj++)
                {
                    for (int ri = r1; ri <= r2; ri++)
                    {
                        Spire.Xls.CellRange z = sh.Range[ri, cj];
                        if (z.MergeArea == null || (ri <= (z).Row))
                        {
                            if ((z).HasFormula)
                            {
                                sFormula = (z).FormulaR1C1.ToString();
                                oItem = moXML.CreateElement("fm");
                                fsNode.AppendChild(oItem);
                                oItem.SetAttribute("t", "0");
                                oItem.SetAttribute("sh", rSh.ToString());
                                pasNode = moXML.CreateElement("txt");
                                oItem.AppendChild(pasNode);
                                pasNode.InnerText = sFormula;
                                pasNode = moXML.CreateElement("rcs");
                                oItem.AppendChild(pasNode);
                                pa = moXML.CreateElement("rc");
                                pasNode.AppendChild(pa);
                                pa.SetAttribute("sh", rSh.ToString());
                                // The rc takes the next value of the shared mlRcI counter as its
                                // i, so ids stay distinct across every call that shares the
                                // counter; fs_mergeRc later looks up pa elements by this id.
                                pa.SetAttribute("i", mlRcI.ToString());
                                mlRcI = mlRcI + 1;
                                pa.SetAttribute("r1", ri.ToString());
                                pa.SetAttribute("c1", cj.ToString());
                                // For row fill the range is stretched to the last row of the
                                // cell's merge area, so a merged formula cell reports its full
                                // height; column fill likewise reports its full width.
                                pa.SetAttribute("r2", (sFillFlag == "r" ? (z.MergeArea != null ? ((z.MergeArea).Row) + (z.MergeArea.Rows.Count()) - 1 : ri).ToString() : ri.ToString()));
                                // Example: under column fill, a merge area starting at column 4
                                // that spans 3 columns gives c2 = 4 + 3 - 1 = 6. Under row fill or
                                // full fill, c2 stays cj.
                                pa.SetAttribute("c2", (sFillFlag == "c" ? (z.MergeArea != null ? ((z.MergeArea).Column) + (z.MergeArea.Columns.Count()) - 1 : cj).ToString() : cj.ToString()));

                                pasNode = moXML.CreateElement("pas");
                                oItem.AppendChild(pasNode);
                                // The first character of the R1C1 text is dropped and the rest is
                                // wrapped in commas, so "=R[-1]C+1" becomes ",R[-1]C+1,". After
                                // fs_getSpec returns, the two commas are stripped again.
                                sFormula = "," + sFormula.Substring(1) + ",";
                                //返回公式的地址清单
                                fs_getSpec(ref sFormula, pasNode, pa, rSh, ri, cj, ref errMsg, 0, 0, false);
                                sFormula = sFormula.Substring(1, (sFormula.Length - 2));

                                pasNode = moXML.CreateElement("txt1");
                                oItem.AppendChild(pasNode);
                                pasNode.InnerText = sFormula;
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // The message replaces any errMsg set earlier, and fm elements appended before the
                // failure stay in fsNode.
                errMsg = ex.Message;
            }
        }

        /// <summary>
        /// Grows an existing rc range by the cell range c when c begins right after the rc's
        /// current end in the fill direction and fs_mergeRc_chkByPara accepts it. On success the
        /// rc's end is advanced by c's row or column count, and each child gets shifted
        /// flag1_n/flag2_n attributes. Returns false, changing nothing, when rcNode is null, c is
        /// not adjacent, or the check fails.
        /// </summary>
        private bool fs_mergeRc(XmlElement rcNode, CellRange c, string flag)
        {
            bool bCanMerge = false;
            if (rcNode == null)
            {
                return false;
            }
            // Full fill ("x") is merged downward, the same way as row fill.
            if (flag == "x")
            {
                flag = "r";
            }
            int r2;
            // Without a flag2 attribute the range is one row or column long, so its end is flag1.
            // Example: an rc with r1=5 and no r2 ends at 5, so a cell starting at row 6 is
            // adjacent.
            if (rcNode.Attributes.GetNamedItem(flag + "2") != null)
            {
                r2 = Util.GetAttributeInt(rcNode, flag + "2", 0);
            }
            else
            {
                r2 = Util.GetAttributeInt(rcNode, flag + "1", 0);
            }
            string sFrom;
            string sTo;
            int lPos = r2;
            int lCount = 0;
            if (flag == "r")
            {
                // Example: an rc with r1=5, r2=7 and a range starting at row 8 that spans 2 rows
                // gives lCount 2, so r2 becomes 9 if the check passes.
                if ((c).Row == lPos + 1)
                {
                    bCanMerge = true;
                    lCount = (c.Rows).Count();
                }
            }
            else if ((c).Column == lPos + 1)
            {
                bCanMerge = true;
                lCount = (c.Columns).Count();
            }
            if (!bCanMerge)
            {
                return false;
            }
            bCanMerge = this.fs_mergeRc_chkByPara(rcNode, c, flag);
            if (!bCanMerge)
            {
                return false;
            }
            lPos += lCount;
            rcNode.SetAttribute(flag + "2", lPos.ToString());
            // Each child rc is paired with the pa of the same i under the pas of the element two
            // levels above rcNode. Endpoints whose pa text starts with "+" or "-" or equals "0"
            // are shifted by lCount from their last _n value, or from the original when there is
            // no _n yet. Every other endpoint keeps its stored original.
            foreach (XmlElement rcItem in rcNode.ChildNodes)
            {
                XmlElement paNode = rcNode.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" + rcItem.GetAttribute("i") + "']") as XmlElement;
                sFrom = paNode.GetAttribute(flag + "1");
                sTo = paNode.GetAttribute(flag + "2");
                if (Strings.Left(sFrom, 1) == "+" || Strings.Left(sFrom, 1) == "-" || sFrom == "0")
                {
                    if (rcItem.Attributes.GetNamedItem(flag + "1_n") != null)
                    {
                        lPos = Util.GetAttributeInt(rcItem, flag + "1_n", 0);
                    }
                    else
                    {
                        lPos = Util.GetAttributeInt(rcItem, flag + "1", 0);
                    }
                    lPos += lCount;
                }
                else
                {
                    lPos = Util.GetAttributeInt(rcItem, flag + "1", 0);
                }
                rcItem.SetAttribute(flag + "1_n", lPos.ToString());
                if (Strings.Left(sTo, 1) == "+" || Strings.Left(sTo, 1) == "-" || sTo == "0")
                {
                    if (rcItem.Attributes.GetNamedItem(flag + "2_n") != null)
                    {
                        lPos = Util.GetAttributeInt(rcItem, flag + "2_n", 0);
                    }
                    else
                    {
                        lPos = Util.GetAttributeInt(rcItem, flag + "2", 0);
                    }
                    lPos += lCount;
                }
                else
                {
                    // An empty end text makes the end equal to the start just computed.
                    if (sTo == "")
                    {
                        lPos = Util.GetAttributeInt(rcItem, flag + "1_n", 0);
                    }
                    else
                    {
                        lPos = Util.GetAttributeInt(rcItem, flag + "2", 0);
                    }
                }
                // The end is never left below the start. Example: a start shifted to 12 with a
                // fixed end of 10 gives an end of 12.
                if (lPos < Util.GetAttributeInt(rcItem, flag + "1_n", 0))
                {
                    lPos = Util.GetAttributeInt(rcItem, flag + "1_n", 0);
                }
                rcItem.SetAttribute(flag + "2_n", lPos.ToString());
            }
            return true;
        }

        /// <summary>
        /// Decides whether c repeats the formula pattern of rcNode's references. lDivent is the
        /// distance from the rc's start to c's start. A reference whose two pa endpoints are both
        /// fixed is not checked. For a moving reference that spans a single row (for "r") or a
        /// single column (for "c"), each referenced cell's formula must equal the formula lDivent
        /// further on. For a wider reference, the cells it would newly cover must hold no formula.
        /// Returns false on the first mismatch.
        /// </summary>
        private bool fs_mergeRc_chkByPara(XmlElement rcNode, CellRange c, string flag)
        {
            int r1, c1;
            CellRange c2;
            Worksheet sh;
            string oldpa, newpa;
            bool chk1 = false;
            bool chk2 = false;
            r1 = Util.GetAttributeInt(rcNode, "r1", 0);
            c1 = Util.GetAttributeInt(rcNode, "c1", 0);

            int lDivent;
            if (flag == "r")
            {
                // Example: rc r1=5 and c starting at row 8 give lDivent 3.
                lDivent = (c).Row - r1;
            }
            else
            {
                lDivent = (c).Column - c1;
            }
            foreach (XmlElement pasNode in rcNode.ChildNodes)
            {
                int l1, l2, l3, l4, sh1;
                int i, j;
                l1 = Util.GetAttributeInt(pasNode, "r1", 0);
                l2 = Util.GetAttributeInt(pasNode, "r2", 0);
                l3 = Util.GetAttributeInt(pasNode, "c1", 0);
                l4 = Util.GetAttributeInt(pasNode, "c2", 0);
                sh1 = Util.GetAttributeInt(pasNode, "sh", 0);
                // An sh of 0 or a missing sh means the reference is on c's own sheet; otherwise
                // the 1-based number selects the workbook sheet.
                sh = (sh1 > 0 ? m_oXl.Worksheets[sh1 - 1] : c.Worksheet);
                XmlElement in1 = rcNode.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" + pasNode.GetAttribute("i") + "']") as XmlElement;
                oldpa = in1.GetAttribute(flag + "1").ToString();
                newpa = in1.GetAttribute(flag + "2").ToString();
                chk1 = true;
                chk2 = true;
                if ((Strings.Left(oldpa, 1) == "+") || (Strings.Left(oldpa, 1) == "-") || (oldpa == "0"))
                {
                    chk1 = false;
                }
                if ((Strings.Left(newpa, 1) == "+") || (Strings.Left(newpa, 1) == "-") || (newpa == "0"))
                {
                    chk2 = false;
                }

                if ((!chk1) || (!chk2))
                {
                    if (flag == "r" && l1 == l2 || flag == "c" && l3 == l4)
                    {
                        for (i = l1; i <= l2; i++)
                        {
                            for (j = l3; j <= l4; j++)
                            {
                                oldpa = "";
                                newpa = "";
                                c2 = sh.Range[i, j];
                                // Formulas are compared as R1C1 text, so the same relative formula
                                // copied to a shifted cell reads identically. When reading
                                // FormulaR1C1 throws, the array formula text is used instead.
                                if ((c2).HasFormula || (c2).HasFormula)
                                {
                                    if ((Information.IsDBNull(c2.MergeArea)) || ((i <= ((c2).Row)) && (j <= ((c2).Column))))
                                    {
                                        try
                                        {
                                            oldpa = ((c2).FormulaR1C1.ToString());//如果是矩阵公式则
                                        }
                                        catch
                                        {
                                            oldpa = ((c2).FormulaArrayR1C1);
                                        }
                                    }
                                }
                                if (flag == "r")
                                {
                                    c2 = sh.Range[i + lDivent, j];
                                    if (((c2).HasFormula) || ((c2).HasFormula))
                                    {
                                        if ((c2.MergeArea == null) || ((i + lDivent <= ((c2).Row)) && (j <= ((c2).Column))))
                                        {
                                            try
                                            {
                                                newpa =((c2).FormulaR1C1);
                                            }
                                            catch
                                            {
                                                newpa = ((c2).FormulaArrayR1C1);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    c2 = sh.Range[i, j + lDivent];
                                    if ((c2).HasFormula)
                                    {
                                        if ((c2.MergeArea == null) || ((i <= ((c2).Row)) && (j + lDivent <= ((c2).Column))))
                                        {
                                            try
                                            {
                                                newpa =((c2).FormulaR1C1.ToString());
                                            }
                                            catch
                                            {
                                                newpa = ((c2).FormulaArrayR1C1);
                                            }
                                        }
                                    }
                                }
                                // Two cells without formulas leave both strings empty, so they
                                // count as matching.
                                if (oldpa != newpa)
                                {
                                    return false;
                                }
                            }
                        }
                    }
                    else if (!chk1)
                    {
                        if (flag == "r")
                        {
                            // Only the start moves: the cells from the old start up to just before
                            // the new start must hold no formula. Example: l1=4 and lDivent 3
                            // check rows 4..6.
                            l2 = l1 + lDivent - 1;
                        }
                        else
                        {
                            l4 = l3 + lDivent - 1;
                        }
                        for (i = l1; i <= l2; i++)
                        {
                            for (j = l3; j <= l4; j++)
                            {
                                c2 = sh.Range[i, j];
                                if ((c2).HasFormula)
                                {
                                    return false;
                                }
                            }
                        }
                    }
                    else if (!chk2)
                    {
                        if (flag == "r")
                        {
                            // Only the end moves: the cells from the old end through the new end
                            // are checked. Example: l2=9 and lDivent 3 check rows 9..12.
                            l1 = l2;
                            l2 = l2 + lDivent;
                        }
                        else
                        {
                            l3 = l4;
                            l4 = l4 + lDivent;
                        }
                        for (i = l1; i <= l2; i++)
                        {
                            for (j = l3; j <= l4; j++)
                            {
                                c2 = sh.Range[i, j];
                                if ((c2).HasFormula)
                                {
                                    return false;
                                }
                            }
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Builds an att element whose standard child holds the default row height and column
        /// width, font, freeze-pane split and, on request, display flags. It then appends rows and
        /// cols children that describe every size differing from those defaults.
        /// </summary>
        private XmlElement f_getSheetAttNode(Worksheet sh, ref string errMsg, bool getActiveWindowAtt)
        {
            double dDefaultRowHeight, dDefaultColumnWidth;
            Worksheet oShTemp;
            XmlElement shNode = moXML.CreateElement("att");
            XmlElement shStanadNode = moXML.CreateElement("standard");
            shNode.AppendChild(shStanadNode);

            dDefaultRowHeight = ((((XlsWorksheet)sh).DefaultRowHeight));
            // The width of column IV (column 256) serves as the default width, raised to at least
            // DefaultColumnWidth * 5.625. Example: DefaultColumnWidth 8 gives a floor of 45.
            dDefaultColumnWidth =(sh.Range["IV1"]).ColumnWidth;
            if (dDefaultColumnWidth < ((((XlsWorksheet)sh).DefaultColumnWidth) * 5.625))
            {
                dDefaultColumnWidth = ((((XlsWorksheet)sh).DefaultColumnWidth) * 5.625);
            }
            // Zero defaults become 1, and these adjusted values are what the row and column scans
            // compare against.
            if (dDefaultRowHeight == 0)
            {
                dDefaultRowHeight = 1;
            }
            if (dDefaultColumnWidth == 0)
            {
                dDefaultColumnWidth = 1;
            }
            // The sheet is activated only while its freeze panes are read, and the previously
            // active sheet is reactivated afterwards, so the workbook's active sheet is the same
            // after the call.
            oShTemp = m_oXl.ActiveSheet;
            ((XlsWorksheetBase)sh).Activate();
            if (((XlsWorksheet)sh).IsFreezePanes)
            {
                int r, c;
                sh.GetFreezePanes(out r, out c);
                Util.SetAttribute(shStanadNode, "splitrow", r);
                Util.SetAttribute(shStanadNode, "splitcolumn", c);
            }
            ((XlsWorksheetBase)oShTemp).Activate();
            shStanadNode.SetAttribute("height", dDefaultRowHeight.ToString());
            shStanadNode.SetAttribute("width", (dDefaultColumnWidth).ToString());
            shStanadNode.SetAttribute("fontname", msAttFont);
            Util.SetAttribute(shStanadNode, "fontsize", cstAttFontSize);

            // zero, gridline and header are written as 1 when the sheet setting is on and 0 when
            // it is off.
            if (getActiveWindowAtt == true)
            {
                Util.SetAttribute(shStanadNode, "zero", ((((XlsWorksheet)sh).IsDisplayZeros == false) ? 0 : 1));
                Util.SetAttribute(shStanadNode, "gridline", ((((XlsWorksheet)sh).GridLinesVisible == false) ? 0 : 1));
                Util.SetAttribute(shStanadNode, "header", ((((XlsWorksheet)sh).RowColumnHeadersVisible == false) ? 0 : 1));
            }
            GetCss_GetRowsHeight(shNode, sh, dDefaultRowHeight, moXML);
            GetCss_GetColsWidth(shNode, sh, dDefaultColumnWidth, moXML);
            return shNode;
        }

        /// <summary>
        /// Replaces any existing rows child of oAttNode. Rows of the allocated range whose height
        /// needs recording are grouped under one rowheight element per height, each holding runs of
        /// consecutive rows as row r1..r2. When the allocated range has no rows, no rows element is
        /// added.
        /// </summary>
        public void GetCss_GetRowsHeight(XmlElement oAttNode, Worksheet sh, double lStandardHeight, XmlDocument oXml)
        {
            double dHeight = 0.0;
            XmlElement rNode, xde;
            bool bIsNew = false;
            if (oAttNode.SelectSingleNode("rows") != null)
            {
                oAttNode.RemoveChild(oAttNode.SelectSingleNode("rows"));
            }
            CellRange used = (sh).AllocatedRange;
            if (used.Rows.Count() == 0)
            {
                return;
            }
            int lCount = used.Rows.Count();
            XmlElement rsNode = oXml.CreateElement("rows");
            oAttNode.AppendChild(rsNode);
            for (int ri = 0; ri < lCount; ri++)
            {
                bIsNew = false;
                int r1 = ((used.Rows[ri].EntireRow).Row);
                if (((XlsWorksheet)sh).GetRowIsHide(r1))
                {
                    dHeight = 0.0;
                }
                else
                {
                    dHeight = (used.Rows[ri].EntireRow).RowHeight;
                }
                // && binds tighter than ||, so a row is recorded when its height differs from the
                // standard and it is not auto-fit, or when its height is 0, which includes every
                // hidden row.
                if (dHeight != lStandardHeight && ((XlsWorksheet)sh).GetRowIsAutoFit(r1) == false || dHeight == 0)
                {
                    xde = rsNode.SelectSingleNode("rowheight[@height=" + Strings.Format(dHeight, "#####0.####") + "]") as XmlElement;
                    if (xde == null)
                    {
                        xde = oXml.CreateElement("rowheight");
                        rsNode.AppendChild(xde);
                        xde.SetAttribute("height", dHeight.ToString());
                        rNode = oXml.CreateElement("row");
                        xde.AppendChild(rNode);
                        rNode.SetAttribute("r1", r1.ToString());
                        rNode.SetAttribute("r2", r1.ToString());
                        bIsNew = true;
                    }
                    if (!bIsNew)
                    {
                        // A run grows only when the row just before r1 ends an existing run of the
                        // same height. Example: rows 3, 4 and 5 at height 20 give one row element
                        // with r1=3 and r2=5, and row 8 at that height then starts a new row
                        // element.
                        rNode = xde.SelectSingleNode("row[@r2=" + (r1 - 1) + "]") as XmlElement;
                        if (rNode != null)
                        {
                            rNode.SetAttribute("r2", r1.ToString());
                        }
                        else
                        {
                            rNode = oXml.CreateElement("row");
                            xde.AppendChild(rNode);
                            rNode.SetAttribute("r1", r1.ToString());
                            rNode.SetAttribute("r2", r1.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Works like GetCss_GetRowsHeight for columns, except that the cols element is appended
        /// before the count check, so a sheet with no allocated columns still gets an empty cols
        /// element.
        /// </summary>
        public void GetCss_GetColsWidth(XmlElement oAttNode, Worksheet sh, double lStandardWidth, XmlDocument oXml)
        {
            double dWidth = 0.0;
            if (oAttNode.SelectSingleNode("cols") != null)
            {
                oAttNode.RemoveChild(oAttNode.SelectSingleNode("cols"));
            }
            XmlElement cNode;
            CellRange used = (sh.AllocatedRange);
            int count = used.Columns.Count();
            XmlElement csNode = oXml.CreateElement("cols");
            oAttNode.AppendChild(csNode);
            if (count == 0)
            {
                return;
            }
            count = used.Columns.Count();
            for (int ri = 0; ri < count; ri++)
            {
                bool bIsNew = false;
                int c1 = ((used.Columns[ri].EntireColumn).Column);
                if (((XlsWorksheet)sh).GetColumnIsHide(c1))
                {
                    dWidth = 0.0;
                }
                else
                {
                    // Visible column widths are ColumnWidth * 8.5 before being compared with
                    // lStandardWidth.
                    dWidth = ((used.Columns[ri].EntireColumn).ColumnWidth * (8.5));
                }
                // The non-short-circuit | evaluates both comparisons; a column is recorded when
                // its width differs from the standard or is 0.
                if (dWidth != lStandardWidth | dWidth == 0)
                {
                    XmlElement xde = csNode.SelectSingleNode("colwidth[@width=" + Strings.Format(dWidth, "#####0.####") + "]") as XmlElement;
                    if (xde == null)
                    {
                        xde = oXml.CreateElement("colwidth");
                        csNode.AppendChild(xde);
                        // The stored width is converted with Px2Pt. Example: ColumnWidth 10 gives
                        // 85, stored as 63.75.
                        xde.SetAttribute("width", Px2Pt(dWidth).ToString());
                        cNode = oXml.CreateElement("col");
                        xde.AppendChild(cNode);
                        cNode.SetAttribute("c1", c1.ToString());
                        cNode.SetAttribute("c2", c1.ToString());
                        bIsNew = true;
                    }
                    if (!bIsNew)
                    {
                        cNode = xde.SelectSingleNode("col[@c2=" + (c1 - 1) + "]") as XmlElement;
                        if (cNode != null)
                        {
                            cNode.SetAttribute("c2", c1.ToString());
                        }
                        else
                        {
                            cNode = oXml.CreateElement("col");
                            xde.AppendChild(cNode);
                            cNode.SetAttribute("c1", c1.ToString());
                            cNode.SetAttribute("c2", c1.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Scales by 72/96, so 96 becomes 72; Pt2Px applies the inverse, turning 72 back into 96.
        /// </summary>
        private double Px2Pt(double v)
        {
            return (v * 72.0) / 96.0;
        }

        private double Pt2Px(double v)
        {
            return (v * 96.0) / 72.0;
        }

        /// <summary>
        /// Adds a pic element for each shape of type Picture on each sheet. Height, width, top and
        /// left are converted with Px2Pt, while t_rela and l_rela keep their unconverted values.
        /// Returns true whenever it completes; an exception thrown inside propagates to the caller.
        /// </summary>
        private bool f_GetPics(ref XmlElement picsNode, string sBk, string sPath, ref string errMsg)
        {
            XmlElement xeItem;
            foreach (Worksheet oSh in m_oXl.Worksheets)
            {
                if (((XlsWorksheetBase)oSh).HasPictures)
                {
                    foreach (ExcelPicture oPic in oSh.Pictures)
                    {
                        ExcelShapeType oType = ((XlsBitmapShape)oPic).ShapeType;
                        if (oType == (ExcelShapeType.Picture))
                        {
                            xeItem = moXML.CreateElement("pic");
                            picsNode.AppendChild(xeItem);
                            // i, name and path all come from the shape name. Example: a shape
                            // named "Picture 1" gets the path "Picture 1.bmp".
                            xeItem.SetAttribute("i", ((XlsShape)oPic).Name);
                            xeItem.SetAttribute("State", "1");
                            Util.SetAttribute(xeItem, "sh", ((XlsWorksheetBase)oSh).Index + 1);
                            xeItem.SetAttribute("name", ((XlsShape)oPic).Name);
                            xeItem.SetAttribute("type", ".bmp");
                            xeItem.SetAttribute("utype", "1");
                            xeItem.SetAttribute("path", ((XlsShape)oPic).Name + ".bmp");
                            xeItem.SetAttribute("h", (Px2Pt(((XlsShape)oPic).Height)).ToString());
                            xeItem.SetAttribute("w", (Px2Pt(((XlsShape)oPic).Width)).ToString());
                            xeItem.SetAttribute("t", (Px2Pt(((XlsShape)oPic).Top)).ToString());
                            // t_rela is Top minus TopRowOffset and l_rela is the raw Left, both in
                            // the shape's own units.
                            Util.SetAttribute(xeItem, "t_rela", ((XlsShape)oPic).Top- ((XlsShape)oPic).TopRowOffset);
                            xeItem.SetAttribute("l", (Px2Pt(((XlsShape)oPic).Left)).ToString());
                            Util.SetAttribute(xeItem, "l_rela", ((XlsShape)oPic).Left);

                            Util.SetAttribute(xeItem, "r", ((XlsShape)oPic).TopRow);
                            Util.SetAttribute(xeItem, "c", ((XlsShape)oPic).LeftColumn);
                            Util.SetAttribute(xeItem, "r2", ((XlsShape)oPic).BottomRow);
                            xeItem.SetAttribute("ismove", "0");
                        }
                    }
                }
            }
            return true;

        }

        /// <summary>
        /// Appends one chart element per chart on each sheet and lets f_GetChart fill it. The
        /// element is already attached when f_GetChart runs.
        /// </summary>
        private void f_GetCharts(ref XmlElement chartsNode, string sBk, ref string errMsg)
        {
            XmlElement cNode;
            foreach (Worksheet oSh in m_oXl.Worksheets)
            {
                if (oSh.Charts.Count != 0)
                {
                    foreach (Spire.Xls.Charts.Chart oCh in oSh.Charts)
                    {
                        cNode = moXML.CreateElement("chart");
                        // Here the sheet attribute is the zero-based Index, unlike the 1-based sh
                        // written for formulas and pictures.
                        Util.SetAttribute(cNode, "sheet", ((XlsWorksheetBase)oSh).Index );
                        chartsNode.AppendChild(cNode);
                        f_GetChart(oCh, ref cNode, sBk, ref errMsg);
                    }
                }
            }
        }

        /// <summary>
        /// Writes a Border element only when a border exists and its pattern is not None. LineStyle
        /// and Weight are written as the enum values' integers.
        /// </summary>
        private void f_GetChart_Border2Xml(IChartBorder thisBorder, XmlElement ParentNode)
        {
            if (thisBorder == null)
            {
                return;
            }
            if (thisBorder.Pattern == (ChartLinePatternType.None))
            {
                return;
            }
            XmlElement oborderNode = moXML.CreateElement("Border");
            ParentNode.AppendChild(oborderNode);
            Util.SetAttribute(oborderNode, "LineStyle", (int)thisBorder.Pattern);
            Util.SetAttribute(oborderNode, "Weight", (int)thisBorder.Weight);
            string c = getHTMLColor(thisBorder.Color);
            // Color and Color_RGB are written only when getHTMLColor returns something other than
            // "#000000".
            if (c != "#000000")
            {
                oborderNode.SetAttribute("Color", c);
                Util.SetAttribute(oborderNode, "Color_RGB", thisBorder.Color.ToArgb());
            }
        }



    }
}
