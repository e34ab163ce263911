/*
 * Converts the formatting of Spire.Xls cells into elements of the shared XML document moXML, and
 * reuses an element whenever an identical key string already exists. f_getCellCss joins a cell's
 * fill, borders, font, wrap, alignment, indent and shrink-to-fit into one underscore-separated
 * key, then finds or creates the matching xl element under the css node. It relies on
 * f_getCellFonts and f_getCellBorders, which do the same for fonts and borders and return their
 * ids. f_getFormatConditions2007 writes one fc element for each of a cell's conditional formats,
 * each with a style id from f_getCellCss in conditional mode and fm elements built by
 * f_getFormula_fmt. f_getSheetsAtt reloads moXML from a string and adds attributes to each sheet
 * element, activating sheets for a while as it goes. f_getFormatConditions2007 and f_getSheetsAtt
 * catch exceptions and append the message to errMsg instead of rethrowing.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Spire.Xls;
using Spire.Xls.Core;
using Spire.Xls.Core.Spreadsheet;
using Spire.Xls.Core.Spreadsheet.Collections;

namespace EsWeb.Utility
{
    public partial class ModGetWebContent
    {
        ///<summary>获取条件格式</summary>
        private void f_getFormatConditions2007(int sheetId, CellRange c, string oldXlId, ref XmlElement fcsAllNode, ref XmlElement cssNode, ref XmlElement ifstsNode,
        ref XmlElement oTsNode, int displaceR, int displaceC, ref string errMsg, XlsConditionalFormats ConditionalFormats)
        {
            // Only the top-left cell of a merged area is processed; every other cell of the area
            // returns before any node is created, so a merged block yields at most one fcs entry.
            // Example: in a merge of B2:C3, cell C2 has Column 3, which is greater than 2, so it
            // is skipped.
            if (c.MergeArea != null)//判断是不是合并单元格
            {
                //判断是不是合并单元格
                if (c.Row > c.MergeArea.Row || c.Column > c.MergeArea.Column)
                {
                    //不是首单元格
                    return;
                }
            }

            // These elements outlive the loop: fcsNode gathers one fc per condition, and fsNode,
            // the rng element describing the cell, is attached only after the loop and only when
            // at least one fc exists.
            XmlElement fcsNode = null;
            XmlElement oFcsNode = null;
            XmlElement fsNode = null;
            XmlElement oFmNode = null;

            try
            {
                fcsNode = moXML.CreateElement("fcs");

                Spire.Xls.Core.IConditionalFormat oCf = null;

                //获取第一个单元格作为模板
                int r1 = c.Row;
                int c1 = c.Column;//要使用哪个单元格作为模板
                if (c.MergeArea != null)
                {
                    // Non-first merged cells have already returned above, so the merge area's
                    // first row and column match c.Row and c.Column here.
                    r1 = c.MergeArea.Row;
                    c1 = c.MergeArea.Column;
                }

                //获取条件格式地址,以rngID作为关键字
                fsNode = moXML.CreateElement("rng");
                int oRow1 = 0;
                int oCol1 = 0;
                int fs = 0;
                int iFld = 0;
                // 对每个条件进行检查与处理
                for (int index = 0; index < ConditionalFormats.Count; index++)
                {
                    oCf = ConditionalFormats[index];

                    // Although passed in, the offsets are reset and recomputed for each condition,
                    // so the values the caller supplies do not reach f_getFormula_fmt.
                    displaceR = 0;
                    displaceC = 0;

                    oRow1 = 0;
                    oCol1 = 0;

                    if (c != null)//原来的覆盖区域
                    {
                        //挑出左上角的坐标
                        if (oRow1 == 0 || oRow1 > c.Row)
                        {
                            oRow1 = c.Row;
                        }
                        if ((oCol1 == 0) || (oCol1 > c.Column))
                        {
                            oCol1 = c.Column;
                        }
                        // Each offset is the template position minus the top-left of the covered
                        // area. With c at row 5 and r1 also 5, displaceR is 5 - 5 = 0, and that
                        // value is what non-text formulas receive below.
                        displaceR = r1 - oRow1;
                        displaceC = c1 - oCol1;
                    }

                    // Each condition becomes one fc element. Its i is the condition's position in
                    // ConditionalFormats and its type is the numeric FormatType.
                    oFcsNode = moXML.CreateElement("fc");//fc点
                    fcsNode.AppendChild(oFcsNode);
                    Util.SetAttribute(oFcsNode, "i", index);
                    Util.SetAttribute(oFcsNode, "type", (int)oCf.FormatType);

                    if (oCf.FormatType == ConditionalFormatType.CellValue)//单元格数值
                    {
                        // Only cell-value conditions carry a comparison operator, which is mapped
                        // through OperatorDict to the integer stored as op.
                        Util.SetAttribute(oFcsNode, "op", (int)OperatorDict[oCf.Operator]);
                    }

                    string oStr = "";

                    CellRange oCel;
                    if (c.MergeArea != null)
                    {
                        //判断是不是合并单元格
                        oCel = c.MergeArea[1, 1];
                    }
                    else
                    {
                        oCel = c;
                    }
                    CellRange cr = oCel;
                    // Passing fldId 0 and useBy 1 makes the condition's fill, font and borders
                    // replace the cell's own in the style key, and records no field id. oStr
                    // receives the xl id, or stays empty when every style part is empty, in which
                    // case no xl attribute is written.
                    f_getCellCss(ref cr, ref oStr, ref cssNode, ref errMsg, 0, 1, oCf);//获取css属性
                    if (oStr != "")
                    {
                        oFcsNode.SetAttribute("xl", oStr);
                    }

                    // Field information is gathered only for cells that have a number format.
                    // CellInFld fills iFld and the other ref values from the cell position.
                    // f_getCellFormat then adds a style when no st lists this field, or when one
                    // does but none has this exact number format.
                    if (!string.IsNullOrWhiteSpace(c.NumberFormat))
                    {
                        int iTs = 0;
                        if (CellInFld(sheetId, c.Row, c.Column, ref iFld, ref fs, ref oTsNode, ref iTs, ref errMsg)) //增加数据字典信息
                        {
                            if (iFld > 0)
                            {
                                // The number format goes through f_xpathLiteral, so a format that
                                // contains an apostrophe still forms a valid XPath literal.
                                XmlNode theNumStNode = ifstsNode.SelectSingleNode("st[@nf=" + f_xpathLiteral(c.NumberFormat) + "]") as XmlElement;
                                // The "flds" list is wrapped in commas so only a whole field id
                                // matches.
                                XmlNode stNode = ifstsNode.SelectSingleNode("st[contains(concat(',',@flds,','),'," + iFld + ",')]") as XmlElement;

                                // Example: with flds "13,5" and iFld 3, the wrapped text ",13,5,"
                                // does not contain ",3,", so stNode is null and f_getCellFormat
                                // runs.
                                if (stNode == null)
                                {
                                    f_getCellFormat(c, ref ifstsNode, iFld, oCf); //　取单元格的格式
                                }
                                else
                                {
                                    if (theNumStNode == null)
                                    {
                                        f_getCellFormat(c, ref ifstsNode, iFld, oCf);
                                    }
                                }
                            }
                        }
                    }

                    // Only cell-value, formula and text conditions carry formulas. Other condition
                    // types get an fc element with just index, type and style.
                    if (oCf.FormatType == ConditionalFormatType.CellValue ||
                        oCf.FormatType == ConditionalFormatType.Formula ||
                        oCf.FormatType == ConditionalFormatType.TextString)
                    {
                        if (!string.IsNullOrWhiteSpace(oCf.FirstFormula))
                        {
                            // The first formula becomes an fm element with i=1. f_getFormula_fmt
                            // sets its txt to the source text and its txt1 to the converted text.
                            oFmNode = moXML.CreateElement("fm");
                            oFcsNode.AppendChild(oFmNode);
                            Util.SetAttribute(oFmNode, "i", 1);

                            //公式转化并设定格式结果节点片段
                            if (oCf.FormatType == ConditionalFormatType.TextString)
                            {
                                //文本条件不做地址偏移
                                f_getFormula_fmt(c, oFmNode, oCf.FirstFormula, sheetId, r1, c1, 0, 0, ref errMsg);
                            }
                            else
                            {
                                f_getFormula_fmt(c, oFmNode, oCf.FirstFormula, sheetId, r1, c1, displaceR, displaceC, ref errMsg);
                            }
                        }
                    }

                    //CellValue:大于.等于...
                    if (oCf.FormatType == ConditionalFormatType.CellValue)
                    {
                        //介于与不介于时有公式2
                        if (oCf.Operator == ComparisonOperatorType.Between ||
                        oCf.Operator == ComparisonOperatorType.NotBetween)
                        {
                            // Between and NotBetween need a second bound. It is written as another
                            // fm element, with i=2, using the same template cell and offsets as
                            // the first formula.
                            if (!string.IsNullOrWhiteSpace(oCf.SecondFormula))
                            {
                                oFmNode = moXML.CreateElement("fm");
                                oFcsNode.AppendChild(oFmNode);
                                Util.SetAttribute(oFmNode, "i", 2);
                                //公式转化并设定格式结果节点片段

                                f_getFormula_fmt(c, oFmNode, oCf.SecondFormula, sheetId, r1, c1, displaceR, displaceC, ref errMsg);
                            }

                        }
                    }

                    if (oCf.FormatType == ConditionalFormatType.TextString)
                    {
                        // The raw first formula is also stored as t on the fc element itself,
                        // alongside the fm element written above.
                        if (oCf.FirstFormula != "")
                        {
                            //t 文本条件的内容
                            oFcsNode.SetAttribute("t", oCf.FirstFormula);
                        }

                        if ((int)oCf.Operator > 0)
                        {
                            //1,  beginWith， 2：endWith，3:Contain
                            Util.SetAttribute(oFcsNode, "top", (int)oCf.Operator);
                        }
                    }
                }

                // Attaching only when an fc exists leaves fcsAllNode unchanged for cells without
                // conditions. The rng element is appended after the fc children and always
                // describes one cell. Example: cell D7 on sheet id 2 gives sh=2, r1=7, c1=4, r2=7,
                // c2=4, and xl is set to oldXlId as passed in.
                if (fcsNode.ChildNodes.Count > 0)
                {
                    fcsAllNode.AppendChild(fcsNode);
                    fcsNode.AppendChild(fsNode);
                    Util.SetAttribute(fsNode, "sh", sheetId);
                    Util.SetAttribute(fsNode, "r1", r1);
                    Util.SetAttribute(fsNode, "c1", c1);
                    Util.SetAttribute(fsNode, "r2", r1);
                    Util.SetAttribute(fsNode, "c2", c1);
                    fsNode.SetAttribute("xl", oldXlId);
                }
            }
            catch (Exception ex)
            {
                // An exception anywhere in the loop skips the remaining conditions. Because
                // attaching happens after the loop, fcsAllNode then gets nothing for this cell;
                // the message names the cell address.
                errMsg += "get cell style: " + c.RangeAddress + " error :" + ex.Message + vbCrLf;
            }
        }

        /// <summary>
        /// Writes a formula onto oFmNode twice: txt is the text as given, and txt1 is the text
        /// after fs_getSpec has rewritten it for the sheet, template cell and offsets. A leading =
        /// is dropped and the text is wrapped in commas before the call, and afterwards the first
        /// and last characters are cut off. fs_getSpec therefore has to keep a delimiter at each
        /// end. Example: "=A1&gt;5" is passed as ",A1&gt;5,", and if fs_getSpec leaves it
        /// unchanged, txt1 is "A1&gt;5". An empty formula becomes ",," and yields an empty txt1.
        /// </summary>
        private void f_getFormula_fmt(CellRange c, XmlElement oFmNode, string sFormula, int sheetId, int r1, int c1, int displaceR, int displaceC, ref string errMsg)
        {
            oFmNode.SetAttribute("txt", sFormula);
            if (sFormula != "")
            {
                if (sFormula.StartsWith("="))
                {
                    sFormula = sFormula.Substring(1);
                }
            }
            sFormula = "," + sFormula + ",";
            fs_getSpec(ref sFormula, oFmNode, oFmNode, sheetId, r1, c1, ref errMsg, displaceR, displaceC, false);
            sFormula = sFormula.Substring(1, sFormula.Length - 2);
            oFmNode.SetAttribute("txt1", sFormula);
        }

        /// <summary>
        /// Turns a string into an XPath 1.0 string literal, a form that has no escape syntax. The
        /// value is wrapped in single quotes if it has no apostrophe, or in double quotes if it has
        /// no double quote. Otherwise it is split at each apostrophe and rejoined with concat.
        /// Example: a'b"c becomes concat('a',"'",'b"c').
        /// </summary>
        private static string f_xpathLiteral(string v)
        {
            if (!v.Contains("'")) return "'" + v + "'";
            if (!v.Contains("\"")) return "\"" + v + "\"";
            return "concat('" + v.Replace("'", "',\"'\",'") + "')";
        }

        /// <summary>
        /// Loads the XML in s into moXML, hands its root back through bkNode, and adds hide, att
        /// and bg to each sh element whose n matches a worksheet name. activeSh is written 1-based,
        /// so index 0 becomes 1. An empty s returns before moXML or bkNode is touched.
        /// </summary>
        private void f_getSheetsAtt(ref XmlElement bkNode, string s, ref string errMsg)//获取Sheet属性
        {
            //sheet节点:sh
            if (s == "")
            {
                return;
            }
            Worksheet sht = null;
            try
            {
                // LoadXml replaces all content of moXML, which is the same document the other
                // methods use to create their elements.
                moXML.LoadXml(s);
                bkNode = moXML.DocumentElement;
                int curIndex = m_oXl.ActiveSheetIndex;
                Util.SetAttribute(bkNode, "activeSh", curIndex + 1);
                string oStr = "";
                for (int index = 0; index < m_oXl.Worksheets.Count; index++)
                {
                    sht = m_oXl.Worksheets[index];
                    string shName = sht.Name;
                    // A sheet named _workflow, in any letter case, is skipped and gets no
                    // attributes.
                    if (shName.ToLower() == "_workflow")
                    {
                        continue;
                    }
                    // The sheet name is inserted into the XPath as a quoted literal.
                    XmlNode shNode2 = bkNode.SelectSingleNode("sh[@n=" + f_xpathLiteral(shName) + "]");
                    // Worksheets with no matching sh element are left out. Hidden sheets are
                    // marked hide=1 and are never activated. A visible sheet that is not the
                    // active one is activated before its attributes are read.
                    if (shNode2 != null)
                    {
                        if (sht.Visibility != WorksheetVisibility.Visible)
                        {
                            Util.SetAttribute(shNode2, "hide", 1);
                        }
                        else
                        {
                            //隐藏的sheet不需要切换
                            if (sht.Index != curIndex)
                            {
                                sht.Activate();
                            }

                        }
                        // The att child is rebuilt on every call. The new element from
                        // f_getSheetAttNode is either appended or swapped in for the existing one,
                        // so repeated calls do not pile up att children.
                        XmlElement oAttNode = f_getSheetAttNode(sht, ref errMsg, true);
                        XmlNode oldAttNode = shNode2.SelectSingleNode("att");
                        if (oldAttNode == null)
                        {
                            shNode2.AppendChild(oAttNode);
                        }
                        else
                        {
                            shNode2.ReplaceChild(oAttNode, oldAttNode);
                        }

                        oStr = "";
                        // bg is taken from the sheet-wide style only for a solid fill. For a
                        // colour built from ARGB, Color.Name is eight hex digits, and cutting the
                        // first two (alpha) leaves the RGB part: ffff0000 gives #ff0000. A colour
                        // name of "0", or a fill that is not solid, passes an empty string as bg.
                        if (sht.Range.Style.Interior.FillPattern == ExcelPatternType.Solid)
                        {
                            if (sht.Range.Style.Interior.Color.Name != "0")
                            {
                                oStr = "#" + sht.Range.Style.Interior.Color.Name.Substring(2);
                            }
                        }
                        Util.SetAttribute(shNode2, "bg", oStr);
                    }
                }

                // Activating sheets inside the loop changes the workbook's active sheet, so the
                // sheet that was active on entry is activated again here.
                if (m_oXl.ActiveSheetIndex != curIndex)//恢复
                {
                    m_oXl.Worksheets[curIndex].Activate();
                }

            }
            catch (Exception ex)
            {
                // sht holds the last sheet reached, so the message names the sheet being handled
                // when the failure happened, or no sheet if it happened before the loop.
                errMsg += "save " + (sht == null ? "" : sht.Name) + " error :" + ex.Message + vbCrLf;
            }
        }

        /// <summary>
        /// Builds a style key, finds or creates the xl element under cssNode whose att equals that
        /// key, and returns that element's id through cssXlId. With useBy 0 the cell's own style is
        /// read; with useBy 1 the fill, font and borders come from fmtCondition, which must then be
        /// non-null. The fonts and borders children of cssNode are created on first use. If every
        /// part of the key is empty, cssXlId keeps the value passed in. A non-zero fldId is added
        /// to the xl element's flds list.
        /// </summary>
        private void f_getCellCss(ref CellRange c, ref string cssXlId, ref XmlElement cssNode, ref string errMsg, int fldId, int useBy = 0,
        Spire.Xls.Core.IConditionalFormat fmtCondition = null)
        //' 获取单元格的Css属性
        //'c 单元格的地址  Cell :c
        //'cssXlId 单元格与CSS关联的id
        //'cssNode  cssSet节点
        //'fldId   单元格对应ES数据字典的id
        //'useBy  0 Cell 与css关系,1条件格式
        //'fmtCondition 条件格式的公式
        {
            string color = "";
            string borders = "";
            string fonts = "";
            string aw = "";
            //shrinkToFit  缩小字体充填
            bool sf = false;

            string s = "";
            string n1 = "";
            string t1 = "";
            int n2 = 0;
            int rgb = 0;
            string temp = "";

            XmlElement nodeFonts = null;
            XmlElement nodeBorders = null;
            XmlElement nodeXl = null;

            #region 获取填充色，背景色，图案颜色和图案样式
            //获取字体节点
            nodeFonts = cssNode.SelectSingleNode("fonts") as XmlElement;
            if (nodeFonts is null)
            {
                nodeFonts = moXML.CreateElement("fonts");//
                cssNode.AppendChild(nodeFonts);
            }
            //获取边框节点
            nodeBorders = cssNode.SelectSingleNode("borders") as XmlElement;
            if (nodeBorders is null)
            {
                nodeBorders = moXML.CreateElement("borders");//
                cssNode.AppendChild(nodeBorders);
            }

            //获取填充信息
            int g_type;
            ExcelGradient gradient;
            List<string> cols;
            String direction;
            int angle;

            //判断单元格是不是隐藏行，隐藏列
            if (!((XlsWorksheet)c.Worksheet).GetRowIsHide(c.EntireRow.Row) &&
                !((XlsWorksheet)c.Worksheet).GetColumnIsHide(c.EntireColumn.Column))
            {
                //判断是否有背景色
                if (c.Style.Interior.FillPattern != ExcelPatternType.None)
                {
                    color = getHTMLColor(c.Style.Interior.Color);
                    //获取背景色的RGB值
                    rgb = ParseRGB(c.Style.Interior.Color);
                    // A pattern fill is written as the pattern colour followed by [background
                    // colour:pattern code]. Seven patterns are given fixed negative codes; every
                    // other pattern uses its numeric enum value. Example: a Percent50 pattern with
                    // black over white gives #000000[#ffffff:-4125], if getHTMLColor yields
                    // #rrggbb.
                    if (c.Style.Interior.FillPattern != ExcelPatternType.Solid &&
                        c.Style.Interior.FillPattern != ExcelPatternType.Gradient)
                    {
                        //有图案的情况
                        g_type = (int)c.Style.Interior.FillPattern;
                        switch (c.Style.Interior.FillPattern)
                        {
                            case ExcelPatternType.Percent50:
                                g_type = -4125;
                                break;
                            case ExcelPatternType.Percent70:
                                g_type = -4126;
                                break;
                            case ExcelPatternType.Percent25:
                                g_type = -4124;
                                break;
                            case ExcelPatternType.DarkHorizontal:
                                g_type = -4128;
                                break;
                            case ExcelPatternType.DarkVertical:
                                g_type = -4166;
                                break;
                            case ExcelPatternType.DarkDownwardDiagonal:
                                g_type = -4121;
                                break;
                            case ExcelPatternType.DarkUpwardDiagonal:
                                g_type = -4162;
                                break;
                        }
                        color = $"{getHTMLColor(c.Style.Interior.PatternColor)}[{getHTMLColor(c.Style.Interior.Color)}:{g_type}]";
                    }
                    // A gradient is written as [colour list:direction]. The linear styles give an
                    // angle: Horizontal 0, Vertical 90, DiagonalDown 45 and DiagonalUp 135, each
                    // plus 180 for the Horizontal_Left_In variant. The HorizontalCenter variant
                    // repeats the back colour as a third stop. Example: Vertical with
                    // Horizontal_Left_In yields [back,fore:270].
                    if (c.Style.Interior.FillPattern == ExcelPatternType.Gradient && (c.Style.Interior.Gradient is not null))
                    {
                        //定义处理渐变色
                        gradient = c.Style.Interior.Gradient;
                        cols = new List<string>();
                        cols.Add(getHTMLColor(gradient.BackColor));//前景色
                        cols.Add(getHTMLColor(gradient.ForeColor));
                        direction = "";
                        if (gradient.GradientStyle == GradientStyleType.DiagonalDown ||
                            gradient.GradientStyle == GradientStyleType.DiagonalUp ||
                            gradient.GradientStyle == GradientStyleType.Horizontal ||
                            gradient.GradientStyle == GradientStyleType.Vertical)
                        {
                            angle = 0;
                            if (gradient.GradientStyle == GradientStyleType.Vertical)
                            {
                                angle = 90;
                                if (gradient.GradientVariant == GradientVariantsType.Horizontal_Left_In)
                                {
                                    angle = 270;
                                }
                            }
                            else if (gradient.GradientStyle == GradientStyleType.Horizontal)
                            {
                                angle = 0;
                                if (gradient.GradientVariant == GradientVariantsType.Horizontal_Left_In)
                                {
                                    angle = 180;
                                }
                            }
                            else if (gradient.GradientStyle == GradientStyleType.DiagonalDown)
                            {
                                angle = 45;
                                if (gradient.GradientVariant == GradientVariantsType.Horizontal_Left_In)
                                {
                                    angle = 225;
                                }
                            }
                            else if (gradient.GradientStyle == GradientStyleType.DiagonalUp)
                            {
                                angle = 135;
                                if (gradient.GradientVariant == GradientVariantsType.Horizontal_Left_In)
                                {
                                    angle = 315;
                                }
                            }

                            if (gradient.GradientVariant == GradientVariantsType.HorizontalCenter)
                            {
                                cols.Add(getHTMLColor(gradient.BackColor));
                            }
                            direction = angle.ToString();
                        }
                        else if (gradient.GradientStyle == GradientStyleType.FromCenter)
                        {
                            // From-center and from-corner gradients use four comma-separated
                            // fractions instead of an angle. A corner variant not listed below
                            // leaves direction empty, which gives e.g. [back,fore:].
                            direction = "0.5,0.5,0.5,0.5";
                        }
                        else if (gradient.GradientStyle == GradientStyleType.FromCorner)
                        {
                            if (gradient.GradientVariant == GradientVariantsType.FromCornerUpperLeft)
                            {
                                direction = "0,0,0,0";
                            }
                            else if (gradient.GradientVariant == GradientVariantsType.FromCornerUpperRight)
                            {
                                direction = "0,1,0,1";
                            }
                            else if (gradient.GradientVariant == GradientVariantsType.FromCornerLowerLeft)
                            {
                                direction = "1,0,1,0";
                            }
                            else if (gradient.GradientVariant == GradientVariantsType.FromCornerLowerRight)
                            {
                                direction = "1,1,1,1";
                            }
                        }
                        color = $"[{string.Join(",", cols)}:{direction}]";
                    }
                }

                //判断条件背景色与条件填充色是否一致
                if (useBy == 1)
                {
                    // In conditional mode the cell's own fill string is dropped. A condition
                    // without a fill clears the colour; otherwise the condition's BackColor takes
                    // its place.
                    if (fmtCondition.FillPattern == ExcelPatternType.None)//填充色为空
                    {
                        color = "";
                    }
                    else
                    {
                        color = getHTMLColor(fmtCondition.BackColor);//获取条件填充色
                    }
                }
            }
            #endregion


            #region 获取单元格边框
            //单元格隐藏列,或单元格隐藏行,不输出边框
            if (!((XlsWorksheet)c.Worksheet).GetRowIsHide(c.EntireRow.Row) &&
                !((XlsWorksheet)c.Worksheet).GetColumnIsHide(c.EntireColumn.Column))
            {
                if (useBy == 0)
                {
                    // For a merged cell the border collection of the merge area is read instead of
                    // the cell's own.
                    borders = f_getCellBorders(c.MergeArea is null ? c.Borders : c.MergeArea.Borders, ref nodeBorders, ref errMsg, 0, null, c);
                }
                else if (useBy == 1)
                {
                    borders = f_getCellBorders(c.MergeArea is null ? c.Borders : c.MergeArea.Borders, ref nodeBorders, ref errMsg, useBy, fmtCondition, c);
                }
            }
            #endregion

            #region 获取单元格的字体
            // Both branches read the font from c.Style.Font. In conditional mode, f_getCellFonts
            // then lays the condition's colour, bold, italic and underline over it.
            if (useBy == 0)
            {
                ExcelFont f = null;
                if (f is null)
                {
                    f = c.Style.Font;
                }
                fonts = f_getCellFonts(f, ref nodeFonts, ref errMsg, 0,null,c);
            }
            else if (useBy == 1)
            {
                fonts = f_getCellFonts(c.Style.Font, ref nodeFonts, ref errMsg, useBy, fmtCondition, c);
            }
            #endregion

            #region 获取单元格的格式,对齐，提取字体等等

            // General alignment, and any alignment other than left, center or right, gives an
            // empty horizontal value. That value also decides the sign of the indent below.
            HorizontalAlignType ha = c.HorizontalAlignment;
            switch (ha)
            {
                case HorizontalAlignType.General:
                    s = "";
                    break;
                case HorizontalAlignType.Left:
                    s = "left";
                    break;
                case HorizontalAlignType.Center:
                    s = "center";
                    break;
                case HorizontalAlignType.Right:
                    s = "right";
                    break;
                default:
                    s = "";
                    break;
            }

            // The indent is signed: general alignment stores the indent negated, and right
            // alignment stores it as is. Left and center leave n2 at 0, so no indent is written
            // for them. Example: general with IndentLevel 2 gives -2; an IndentLevel of
            // int.MinValue counts as 0.
            if (s == "")
            {
                int temp4;
                if (c.IndentLevel != int.MinValue)
                {
                    temp4 = c.IndentLevel;
                }
                else
                {
                    temp4 = 0;
                }
                n2 = temp4 * -1;
            }
            else if (s == "right")
            {
                int temp5;
                if (c.IndentLevel != int.MinValue)
                {
                    temp5 = c.IndentLevel;
                }
                else
                {
                    temp5 = 0;
                }
                n2 = temp5;
            }

            bool temp6;
            // Shrink-to-fit is recorded only when wrap text is off.
            if (c.Style.ShrinkToFit)
            {
                temp6 = !c.Style.WrapText;
            }
            else
            {
                temp6 = false;
            }
            sf = temp6;


            VerticalAlignType va = c.VerticalAlignment;
            switch (va)
            {
                case VerticalAlignType.Top:
                    n1 = "top";
                    break;
                case VerticalAlignType.Center:
                    n1 = "center";
                    break;
                case VerticalAlignType.Bottom:
                    n1 = "bottom";
                    break;
                default:
                    n1 = "center";
                    break;
            }

            // Center is the default for vertical alignment, and any unlisted alignment also maps
            // to it, so center is written as empty.
            if (n1 == "center")
            {
                n1 = "";
            }
            // The align value has four comma-separated parts: horizontal, vertical, a 1 when
            // Rotation is 255, and the rotation when it is non-zero. Example: left, top and
            // rotation 45 give "left,top,,45". With every part at its default the result is ",,,",
            // which is then cleared.
            s = s + "," + n1;

            s = s + ",";
            if (c.Style.Rotation == 255)
            {
                s = s + "1";
            }

            s = s + ",";
            if (c.Style.Rotation != 0)
            {
                //WPS文档有一定差异
                s = s + c.Style.Rotation;
            }

            if ((s == ",,,"))
            {
                s = "";
            }
            #endregion


            #region
            if (c.Style.WrapText)
            {
                aw = "1";
            }
            #endregion
            // The seven parts, each followed by an underscore, are fill, borders, font id, wrap,
            // align, indent and shrink. Example: only font id 3 and wrap text give "__3_1____".
            temp = temp + color + "_";

            temp = temp + borders + "_";
            temp = temp + fonts + "_";
            temp = temp + aw + "_";
            temp = temp + s + "_";

            temp = temp + ((n2 != 0) ? (n2).ToString() : "") + "_";//缩进
            temp = temp + (!sf ? "" : "1") + "_";//缩小字体填充

            // Seven underscores and nothing else mean every part is empty. Nothing is stored, and
            // cssXlId keeps its incoming value.
            if (temp == new string('_', 7))
            {
                return;
            }

            // Cells with equal keys share one xl element, so identical formatting in many cells
            // maps to a single id.
            string tempXpath = "xl[@att='" + temp + "']";
            nodeXl = cssNode.SelectSingleNode(tempXpath) as XmlElement;
            if (nodeXl is null)//新建css的xl节点
            {
                // The id counts every child of cssNode, including the fonts and borders elements.
                // If those two were its only children, the first new style gets id xl2 and the
                // next xl3.
                cssXlId = "xl" + (cssNode.ChildNodes.Count - 1 + 1);
                nodeXl = moXML.CreateElement("xl");//,
                cssNode.AppendChild(nodeXl);
                nodeXl.SetAttribute("id", cssXlId);
                nodeXl.SetAttribute("att", temp);
                if (color != "")
                {
                    nodeXl.SetAttribute("color", color);
                    // color_RGB holds the integer that ParseRGB gave for the cell's interior
                    // colour, and is written only when a colour string exists.
                    Util.SetAttribute(nodeXl, "color_RGB", rgb);
                }
                if (borders != "")
                {
                    nodeXl.SetAttribute("border", borders);
                }
                if (fonts != "")
                {
                    nodeXl.SetAttribute("fontid", fonts);
                }
                if (aw != "")
                {
                    nodeXl.SetAttribute("aw", aw);
                }
                if (s != "")
                {
                    nodeXl.SetAttribute("align", s);
                }
                if (n2 != 0)
                {
                    Util.SetAttribute(nodeXl, "indent", n2);
                }
                if (sf)
                {
                    nodeXl.SetAttribute("shrinkToFit", "1");
                }
            }
            else
            {
                cssXlId = nodeXl.GetAttribute("id");//id
            }

            t1 = "";
            // A non-zero field id is appended to the comma-separated flds list of the xl element,
            // whether that element was found or newly made. Example: the list goes from "3" to
            // "3,7".
            if (fldId != 0)
            {
                if (nodeXl.Attributes.GetNamedItem("flds") != null)
                {
                    t1 = nodeXl.GetAttribute("flds") + ",";
                }
                nodeXl.SetAttribute("flds", t1 + +fldId);
            }
        }

        #region 单元格的字体
        //'字体节点,颜色节点，Pt，
        private string f_getCellFonts(ExcelFont oFont, ref XmlElement oFontsNode, ref string errMsg, int useBy, 
        Spire.Xls.Core.IConditionalFormat oFmtFont,CellRange c = null)
        {
            // Maps a font to an id within oFontsNode and creates one font element for each
            // distinct name_size_color_style_ key. f_GetFont supplies the name, size, colour,
            // style, and the colour's integer in n4. useBy 1 takes the colour and bold, italic and
            // underline from oFmtFont, which must then be non-null. Returns the id as a string, or
            // "" when all four parts are empty.
            string n1 = "";
            string n2 = "";
            string n3 = "";
            int n4 = 0;
            string n5 = "";
            string s = "";

            s = "";
            XmlElement nodeFont = null;
            string style = "";
            f_GetFont(oFont, ref n1, ref n2, ref n3, ref style, ref n4);

            if (c != null)
            {
                if (((XlsWorksheet)c.Worksheet).GetRowIsHide(c.EntireRow.Row) ||
                    ((XlsWorksheet)c.Worksheet).GetColumnIsHide(c.EntireColumn.Column))
                {
                    // The 0pt size gives hidden cells their own key, so they never share a font
                    // entry with visible text that uses the same font.
                    n2 = "0pt";
                }
            }

            //条件格式设置
            if (useBy == 1)
            {
                n3 = getHTMLColor(oFmtFont.FontColor);

                // Black from the condition is treated as no colour, so the key then carries no
                // colour at all rather than the base font's colour.
                if (n3 == "#000000")
                {
                    n3 = "";
                }
                //获取单元格字体样式P52
                if (oFmtFont.IsBold)//加粗处理
                {
                    // Bold overwrites the style that came from f_GetFont, while italic and
                    // underline are appended with a leading space. Example: bold plus italic gives
                    // "bold italic".
                    style = "bold";
                }
                //斜体处理
                if (oFmtFont.IsItalic)
                {
                    style = style + " italic";
                }

                if (oFmtFont.Underline != FontUnderlineType.None)//下划线处理
                {
                    style = style + " underline";
                }
            }

            s = s + n1 + "_";
            s = s + n2 + "_";
            s = s + n3 + "_";
            s = s + style + "_";

            if (s != new string('_', 4))
            {
                string temp = "font[@att='" + s + "']";
                nodeFont = oFontsNode.SelectSingleNode(temp) as XmlElement;

                if (nodeFont is null)
                {
                    // Font ids run in sequence within the fonts element: with two fonts already
                    // present, the next one gets "3".
                    int id = oFontsNode.ChildNodes.Count + 1;
                    n5 = (id).ToString();
                    nodeFont = moXML.CreateElement("font");
                    oFontsNode.AppendChild(nodeFont);
                    nodeFont.SetAttribute("id", n5);
                    if (n1 != "")
                    {
                        nodeFont.SetAttribute("name", n1);
                    }
                    if (n2 != "")
                    {
                        nodeFont.SetAttribute("size", n2);
                    }
                    if (n3 != "")
                    {
                        nodeFont.SetAttribute("color", n3);
                        Util.SetAttribute(nodeFont, "color_RGB", n4);
                    }
                    if (style != "")
                    {
                        nodeFont.SetAttribute("style", style);
                    }
                    // att keeps the full key, so later calls with the same properties find this
                    // element through the lookup above and reuse its id.
                    nodeFont.SetAttribute("att", s);//补上属性
                }
                else
                {
                    n5 = nodeFont.GetAttribute("id");
                }
            }


            return n5;
        }
        #endregion 单元格的字体

        #region 获取单元格边框
        /// <summary>
        /// Returns six border ids, in the order top, bottom, left, right, diagonal down, diagonal
        /// up, separated by spaces. The ids come from f_getCellBorder, which also records the
        /// borders in oBordersNode. In normal mode a cell with no border on any side returns "" at
        /// once, while conditional mode always builds the list. Example: if f_getCellBorder gave
        /// "2" for top and bottom and "" for the rest, the result is "2 2    ". In normal mode,
        /// when any side has a border, c must be non-null because c.HasMerged is read.
        /// </summary>
        private string f_getCellBorders(Spire.Xls.Collections.BordersCollection oBorders, ref XmlElement oBordersNode, ref string errMsg, int useBy, 
            Spire.Xls.Core.IConditionalFormat oFmtBorders = null,CellRange c = null)
        {
            string s = "";
            if (useBy == 0)
            {
                if (oBorders[BordersLineType.EdgeTop].LineStyle == LineStyleType.None)
                {
                    if (oBorders[BordersLineType.EdgeBottom].LineStyle == LineStyleType.None)
                    {
                        if (oBorders[BordersLineType.EdgeLeft].LineStyle == LineStyleType.None)
                        {
                            if (oBorders[BordersLineType.EdgeRight].LineStyle == LineStyleType.None)
                            {
                                if (oBorders[BordersLineType.DiagonalDown].LineStyle == LineStyleType.None)
                                {
                                    if (oBorders[BordersLineType.DiagonalUp].LineStyle == LineStyleType.None)
                                    {
                                        return s;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // The four edge styles are saved before any change so the condition's overrides can be
            // undone once the ids are built. The diagonals are never overridden and need no
            // saving.
            LineStyleType oldTop = oBorders[BordersLineType.EdgeTop].LineStyle, oldBottom = oBorders[BordersLineType.EdgeBottom].LineStyle,
                oldLeft = oBorders[BordersLineType.EdgeLeft].LineStyle, oldRight = oBorders[BordersLineType.EdgeRight].LineStyle;
            IBorder itemTop = oBorders[BordersLineType.EdgeTop];
            // These assignments write the condition's styles onto the cell's own border objects;
            // the original styles are put back once the key is built.
            // Each edge is overwritten only when both the bottom border and that edge are set in
            // the condition.
            if (useBy == 1)
            {
                if ((oFmtBorders.BottomBorderStyle != LineStyleType.None &&
                oFmtBorders.TopBorderStyle != LineStyleType.None))
                {
                    itemTop.LineStyle = oFmtBorders.TopBorderStyle;
                }
            }
            IBorder itemBottom = oBorders[BordersLineType.EdgeBottom];
            if (useBy == 1)
            {
                if ((oFmtBorders.BottomBorderStyle != LineStyleType.None &&
                oFmtBorders.BottomBorderStyle != LineStyleType.None))
                {
                    itemBottom.LineStyle = oFmtBorders.BottomBorderStyle;
                }
            }
            IBorder itemLeft = oBorders[BordersLineType.EdgeLeft];
            if (useBy == 1)
            {
                if ((oFmtBorders.BottomBorderStyle != LineStyleType.None &&
                oFmtBorders.LeftBorderStyle != LineStyleType.None))
                {
                    itemLeft.LineStyle = oFmtBorders.LeftBorderStyle;
                }
            }

            IBorder itemRight = oBorders[BordersLineType.EdgeRight];
            if (useBy == 1)
            {
                if ((oFmtBorders.BottomBorderStyle != LineStyleType.None &&
                oFmtBorders.RightBorderStyle != LineStyleType.None))
                {
                    itemRight.LineStyle = oFmtBorders.RightBorderStyle;
                }
            }

            IBorder itemDiagDown = oBorders[BordersLineType.DiagonalDown];
            IBorder itemDiagUp = oBorders[BordersLineType.DiagonalUp];

            // In normal mode, for a cell with merged content and when g_bIsWps is not set, each
            // edge that has a border is passed to f_checkBorderMerge. The border object it returns
            // is what gets written.
            if (useBy == 0 && c.HasMerged && !g_bIsWps)
            {
                CellRange oCell = c;
                if(itemTop.LineStyle != LineStyleType.None) itemTop = f_checkBorderMerge(oCell, oBorders[BordersLineType.EdgeTop], BordersLineType.EdgeTop);
                if(itemBottom.LineStyle != LineStyleType.None) itemBottom = f_checkBorderMerge(oCell, oBorders[BordersLineType.EdgeBottom], BordersLineType.EdgeBottom);
                if (itemLeft.LineStyle != LineStyleType.None) itemLeft = f_checkBorderMerge(oCell, itemLeft, BordersLineType.EdgeLeft);
                if (itemRight.LineStyle != LineStyleType.None) itemRight = f_checkBorderMerge(oCell, itemRight, BordersLineType.EdgeRight);
                if (itemDiagDown.LineStyle != LineStyleType.None) itemDiagDown = f_checkBorderMerge(oCell, itemDiagDown, BordersLineType.EdgeRight);
                if (itemDiagUp.LineStyle != LineStyleType.None) itemDiagUp = f_checkBorderMerge(oCell, itemDiagUp, BordersLineType.EdgeRight);
            }

            //拼接各边框信息
            s = s + f_getCellBorder(itemTop, ref oBordersNode, ref errMsg) + " ";
            s = s + f_getCellBorder(itemBottom, ref oBordersNode, ref errMsg) + " ";
            s = s + f_getCellBorder(itemLeft, ref oBordersNode, ref errMsg) + " ";
            s = s + f_getCellBorder(itemRight, ref oBordersNode, ref errMsg) + " ";
            s = s + f_getCellBorder(itemDiagDown, ref oBordersNode, ref errMsg) + " ";
            s = s + f_getCellBorder(itemDiagUp, ref oBordersNode, ref errMsg);
            // Only conditional mode writes the condition's styles onto the cell's borders, so only
            // that mode puts the saved styles back.
            if (useBy == 1)
            {
                itemTop.LineStyle = oldTop;
                itemBottom.LineStyle = oldBottom;
                itemLeft.LineStyle = oldLeft;
                itemRight.LineStyle = oldRight;
            }
            return s;
        }
        #endregion 单元格的边框
    }
}
