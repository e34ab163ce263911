/*
 * Turns the cells of a Spire.Xls worksheet into nodes of the shared XML document moXML. It
 * produces border entries shared under one keyed id each, number-format "st" entries reused by
 * matching format text, one "c" node for each cell or merge anchor that carries data or
 * formatting, and "fm" formula nodes. Merged ranges are handled through their top-left anchor
 * cell, and other cells of a merge area are skipped. Field membership comes from CellInFld and the
 * field list oTs, and style ids come from f_getCellCss. Formula rc ids come from the counter
 * mlRcI, which grows across calls.
 */
using System;
using System.Linq;
using System.Xml;
using Microsoft.VisualBasic;
using Spire.Xls;
using Spire.Xls.Core;
using Spire.Xls.Collections;
using EsWeb.Utility.ESWebCore;

namespace EsWeb.Utility
{
    public partial class ModGetWebContent
    {
        #region Page

        /// <summary>
        /// Looks for a visible border of a merged range on one edge, because the border may be set
        /// on any of the edge cells rather than on the first one. It scans the row or column of rng
        /// that lies on the requested edge and returns the first border whose style is not None. If
        /// all of them are None, or pos is not one of the four edges, it returns the given line
        /// unchanged.
        /// </summary>
        Spire.Xls.Core.IBorder f_checkBorderMerge(CellRange rng, Spire.Xls.Core.IBorder line, BordersLineType pos)
        {
            // rng must be merged: a null MergeArea would throw here. Both sizes count the merge
            // area, not rng itself.
            int lRows = rng.MergeArea.Rows.Count();
            int lCols = rng.MergeArea.Columns.Count();
            if (pos == BordersLineType.EdgeTop)
            {
                int i = 1;
                for (; i <= lCols; i++)
                {
                    Spire.Xls.Core.IBorder item = rng[1, i].Style.Borders[pos];
                    if (item.LineStyle != LineStyleType.None)
                    {
                        return item;
                    }
                }
            }
            if (pos == BordersLineType.EdgeBottom)
            {
                int i = 1;
                for (; i <= lCols; i++)
                {
                    // For a merge area of 3 rows by 2 columns and EdgeBottom, this checks rng[3,1]
                    // and then rng[3,2].
                    Spire.Xls.Core.IBorder item = rng[lRows, i].Style.Borders[pos];
                    if (item.LineStyle != LineStyleType.None)
                    {
                        return item;
                    }
                }
            }
            if (pos == BordersLineType.EdgeLeft)
            {
                int i = 1;
                for (; i <= lRows; i++)
                {
                    Spire.Xls.Core.IBorder item = rng[i, 1].Style.Borders[pos];
                    if (item.LineStyle != LineStyleType.None)
                    {
                        return item;
                    }
                }
            }
            if (pos == BordersLineType.EdgeRight)
            {
                int i = 1;
                for (; i <= lRows; i++)
                {
                    // The right edge uses the last column index lCols, just as the bottom edge
                    // uses the last row index lRows.
                    Spire.Xls.Core.IBorder item = rng[i, lCols].Style.Borders[pos];
                    if (item.LineStyle != LineStyleType.None)
                    {
                        return item;
                    }
                }
            }
            // Returns the caller's border when no cell on that edge has a line, so the caller can
            // pass in the cell's own border as the default.
            return line;
        }
        
        #region g_SHEET_ConvertToXML
        /// <summary>
        /// Returns the id of a border entry under oBordersNode that describes line, creating the
        /// entry the first time a style, weight and color combination is seen. Equal borders share
        /// one id. A border with no line returns "0" and adds nothing.
        /// </summary>
        string f_getCellBorder(Spire.Xls.Core.IBorder line, ref XmlElement oBordersNode, ref string errMsg)
        {            
            string b = "";
            string bid = "0";
            int weight = 0;
            int colorRGB;
            string colorHTML = "";
            if (line.LineStyle == LineStyleType.None)
            {
                return bid;
            }
            XmlElement borderNode;
            // Maps the Spire line style through LineStyleTypeDic, so every style that can reach
            // this line must have an entry there, or the lookup throws.
            int curStype = (int)LineStyleTypeDic[line.LineStyle];
            if (line.LineStyle == LineStyleType.Thin)
            {
                weight = 2;
            }
            // A hair line is written as a continuous style with weight 1, a thin line keeps its
            // mapped style with weight 2, and every other style keeps weight 0.
            if (line.LineStyle == LineStyleType.Hair)
            {
                curStype = (int)CESLineStyle.CESContinuous;
                weight = 1;
            }
            colorHTML = getHTMLColor(line.Color);
            colorRGB = ParseRGB(line.Color);
            // Black becomes an empty color, so black borders get no color or color_RGB attribute,
            // even though colorRGB was already computed.
            if (colorHTML == "#000000")
            {
                colorHTML = "";
            }
            // The key has the form style_weight_color_. For a thin black line it is the mapped
            // style number followed by "_2__". Equal keys mean equal borders, and the key is
            // stored in the att attribute.
            b = b + curStype + "_";
            b = b + weight + "_";
            b = b + colorHTML + "_";
            if (b != new string('_', 3))
            {
                // Finds an existing entry with the same key, so identical borders across the sheet
                // share one id.
                var oBorderNode = (oBordersNode.SelectSingleNode("border[@att='" + b + "']") as XmlElement);
                borderNode = oBorderNode;
                if (borderNode == null)
                {
                    // New ids are the 1-based position of the new child, which holds while this
                    // method only appends to oBordersNode.
                    bid = "" + (oBordersNode.ChildNodes.Count + 1);
                    borderNode = moXML.CreateElement("border");
                    oBordersNode.AppendChild(borderNode);
                    borderNode.SetAttribute("id", bid);
                    borderNode.SetAttribute("style", curStype.ToString());
                    borderNode.SetAttribute("weight", weight.ToString());
                    if (colorHTML != "")
                    {
                        borderNode.SetAttribute("color", colorHTML);
                        borderNode.SetAttribute("color_RGB", colorRGB.ToString());
                    }
                    borderNode.SetAttribute("att", b);
                }
                else
                {
                    bid = borderNode.GetAttribute("id");
                }
            }
            // Returns either the id that was found or the id that was just created.
            return bid;
        }

        /// <summary>
        /// 按单元格取单元格格式;
        /// </summary>
        /// <param name="c">Cell</param>
        /// <param name="stsNode">单元格格式集</param>
        void f_getCellFormat(CellRange c, ref XmlElement stsNode, int fldId, IConditionalFormat oFormatConditon = null)
        {
            // Adds or extends one "st" number-format entry under stsNode for field fldId. It
            // strips the locale tag and the text section from the cell's format and keeps two
            // forms: numFmt has Japanese era codes turned into years and is used for classifying,
            // and numFmtOri keeps the month letters. The result is classed as t=1 numeric, t=2
            // percent, t=3 known date/time, or t=0 other.
            string numFmt = "";
            string numFmtOri = "";
            string sAreaLb = "";
            int t;
            int lExist;
            bool gf;
            int deciPlace;
            int intPos;
            string s3;
            string unitTail;
            int i;
            XmlElement oStsNode = null;

            try
            {
                // With a conditional format both strings stay empty. VB InStr with an empty search
                // string returns 1, so the method returns at the next test.
                if (oFormatConditon == null)
                {
                    numFmt = c.NumberFormat;
                    numFmtOri = c.NumberFormat;
                }
                // This is a containment test against the list text. "General", the Chinese general
                // format and an empty format all return here without a node.
                if (Strings.InStr("General,G/通用格式", numFmt, CompareMethod.Binary) > 0)
                {
                    /*常规直接返回*/
                    return;
                }
                // A format such as "[$-804]#,##0" has its "[$-804]" tag taken out of both strings
                // and kept in sAreaLb. If no "]" follows, Mid gets a negative length and throws,
                // and the catch leaves no node.
                int lPos = Strings.InStr(numFmt, "[$-", CompareMethod.Binary);

                if (lPos > 0)
                {
                    var endPos = Strings.InStr(lPos, numFmt, "]", CompareMethod.Binary);
                    sAreaLb = Strings.Mid(numFmt, lPos, endPos - lPos + 1);
                    numFmt = Strings.Replace(numFmt, sAreaLb, "", 1, -1, CompareMethod.Binary);
                    numFmtOri = Strings.Replace(numFmtOri, sAreaLb, "", 1, -1, CompareMethod.Binary);
                }
                if (Strings.Len(numFmt) > 2)
                {
                    // Drops a trailing ";@" text section. For example, "yyyy/m/d;@" becomes
                    // "yyyy/m/d".
                    if (Strings.Right(numFmt, 2) == ";@")
                    {
                        numFmt = Strings.Left(numFmt, numFmt.Length - 2);
                    }
                }
                if (numFmtOri.Length > 2)
                {
                    if (Strings.Right(numFmtOri, 2) == ";@")
                    {
                        numFmtOri = Strings.Left(numFmtOri, Strings.Len(numFmtOri) - 2);
                    }
                }
                #region DealWidth2693假名标准会计格式
                lExist = Strings.Len("");
                if (lExist > 0)
                {
                    if (Strings.Len(numFmt) > lExist)
                    {
                        if (Strings.Right(numFmt, lExist) == "")
                        {
                            numFmt = Strings.Left(numFmt, Strings.Len(numFmt) - lExist);
                        }
                    }
                    if (Strings.Len(numFmtOri) > lExist)
                    {
                        if (Strings.Right(numFmtOri, lExist) == "")
                        {
                            numFmtOri = Strings.Left(numFmtOri, Strings.Len(numFmtOri) - lExist);
                        }
                    }
                }
                #endregion

                // The longer era code is replaced first, so "ggge/m/d" becomes "yyyy/m/d" rather
                // than being left with a stray g. Only numFmt is changed, and numFmtOri keeps the
                // era codes.
                numFmt = Strings.Replace(numFmt, "ggge", "yyyy", 1, -1, CompareMethod.Binary);
                numFmt = Strings.Replace(numFmt, "gge", "yyyy", 1, -1, CompareMethod.Binary);  //日本年号
                numFmt = f_replaceEraOutsideBrackets(numFmt); //日本年号

                #region 如果已有相同格式的st，则直接引用，而不是生成新的(20130301)
                // Reuses an entry whose two format strings both match and appends fldId to its
                // comma list. For example, flds "3" becomes "3,7".
                oStsNode = stsNode.SelectSingleNode("st[@nf=" + f_xpathLiteral(numFmt) + " and @nfl=" + f_xpathLiteral(numFmtOri) + "]") as XmlElement;
                if (oStsNode != null)
                {
                    oStsNode.SetAttribute("flds", oStsNode.GetAttribute("flds") + "," + fldId);
                    return;
                }
                #endregion
                oStsNode = moXML.CreateElement("st");
                stsNode.AppendChild(oStsNode);
                // The id is the new child's 1-based position, read after the append.
                Util.SetAttribute(oStsNode, "id", stsNode.ChildNodes.Count);            

                #region 阿拉伯数字：0#,#####.00   [$-804]#,##   [$-D04]#,##0.000    [$-411]#,##
                t = 0;
                deciPlace = 0;
                gf = false;
                unitTail = "";
                s3 = sAreaLb;
                // For a percent format such as "0.00%", the dot is at 2 and the zeros at 3 and 4
                // are counted before "%" stops the loop, so the decimal count is 2. s3 still holds
                // any removed locale tag.
                if (Strings.Right(numFmt, 1) == "%")
                {
                    t = 2;
                    deciPlace = 0;
                    intPos = Strings.InStr(numFmt, ".", CompareMethod.Binary);
                    // A dot at the very end means there are no decimals. The dot is found in
                    // numFmt but the zeros are counted in numFmtOri.
                    if (intPos != 0 && intPos != numFmtOri.Length)
                    {
                        for (i = intPos + 1; i <= numFmtOri.Length; i++)
                        {
                            if (Strings.Mid(numFmtOri, i, 1) != "0")
                                break;
                            deciPlace += 1;
                        }
                    }

                }
                else if (Strings.InStr(numFmt, "0", CompareMethod.Binary) > 0 || Strings.InStr(numFmt, "#", CompareMethod.Binary) > 0)
                {
                    // Any format with 0 or # is numeric. For "#,##0.000" the decimal count is 3
                    // and grouping is on. A leading "$" stores its character as the "m" unit
                    // attribute.
                    t = 1;
                    if (Strings.Left(numFmt, 1) == "$")
                    {
                        unitTail = Strings.Left(numFmtOri, 1);
                    }
                    else
                    {
                        unitTail = "";
                    }
                    deciPlace = 0;
                    intPos = Strings.InStr(numFmt, ".", CompareMethod.Binary);
                    if (intPos != 0 && intPos != numFmtOri.Length)
                    {
                        for (i = intPos + 1; i <= numFmtOri.Length; i++)
                        {
                            if (Strings.Mid(numFmtOri, i, 1) != "0")
                                break;
                            deciPlace += 1;
                        }
                    }
                    if (Strings.InStr(numFmt, ",", CompareMethod.Binary) > 0)
                    {
                        gf = true;
                    }
                    else
                    {
                        gf = false;
                    }
                }
                else
                {
                    // Other formats are matched against fixed date and time patterns. Some
                    // patterns are built from resource strings R600–R603 and R711–R713 placed
                    // between quotes. The first match wins and gives a code d1–d23 for dates or
                    // t1–t10 for times.
                    t = 3;
                    s3 = "";
                    if (numFmt == "[DBNum1]yyyy\"" + ResourceExternal.LoadResString("R600", "") + "\"m\"" + ResourceExternal.LoadResString("R601", "") + "\"d\"" + ResourceExternal.LoadResString("R602", "") + "\"") { s3 = "d1"; }
                    else if (numFmt == "[DBNum1]yyyy\"" + ResourceExternal.LoadResString("R600", "") + "\"m\"" + ResourceExternal.LoadResString("R601", "") + "\"") { s3 = "d2"; }
                    else if (numFmt == "[DBNum1]m\"" + ResourceExternal.LoadResString("R601", "") + "\"d\"" + ResourceExternal.LoadResString("R602", "") + "\"") { s3 = "d3"; }
                    else if (numFmt == "m\"" + ResourceExternal.LoadResString("R601", "") + "\"d\"" + ResourceExternal.LoadResString("R602", "") + "\"yyyy\"" + ResourceExternal.LoadResString("R600", "") + "\"") { s3 = "d4"; }
                    else if (numFmt == "yyyy\"" + ResourceExternal.LoadResString("R600", "") + "\"m\"" + ResourceExternal.LoadResString("R601", "") + "\"") { s3 = "d5"; }
                    else if (numFmt == "m\"" + ResourceExternal.LoadResString("R601", "") + "\"d\"" + ResourceExternal.LoadResString("R602", "") + "\"") { s3 = "d6"; }
                    else if (numFmt == "aaaa") { s3 = "d7"; }
                    else if (numFmt == "aaa") { s3 = "d8"; }
                    else if (numFmt == "m/d/yyyy") { s3 = "d9"; }
                    else if (numFmt == "yyyy/m/d h:mm AM/PM") { s3 = "d10"; }
                        //又/： AM / PM
                    else if (numFmt == "m/d/yyyy h:mm") { s3 = "d11"; }
                        //又 10d AM / PM
                    else if (numFmt == "yy/m/d") { s3 = "d12"; }
                    else if (numFmt == "m/d") { s3 = "d13"; }
                    else if (numFmt == "m/d/yy") { s3 = "d14"; }
                    else if (numFmt == "mm/dd/yy") { s3 = "d15"; }
                    else if (numFmt == "d-mmm") { s3 = "d16"; }
                    else if (numFmt == "d-mmm-yy") { s3 = "d17"; }
                    else if (numFmt == "dd/mmm/yy") { s3 = "d18"; }
                    else if (numFmt == "mmm-yy") { s3 = "d19"; }
                    else if (numFmt == "mmmmm/yy") { s3 = "d20"; }
                    else if (numFmt == "mmmmm") { s3 = "d21"; }
                    else if (numFmt == "mmmmm/yy") { s3 = "d22"; }
                    else if (numFmt == "yyyy/m/d h:mm") { s3 = "d23"; }
                    else if (numFmt == "h:mm") { s3 = "t1"; }
                    else if (numFmt == "h:mm AM/PM") { s3 = "t2"; }
                        //    又：只有上和下AM，PM
                    else if (numFmt == "h:mm:ss") { s3 = "t3"; }
                    else if (numFmt == "h:mm:ss AM/PM") { s3 = "t4"; }
                        //    又：12:00:00 AM 还显示AM/PM
                    else if (numFmt == "h\"" + ResourceExternal.LoadResString("R603", "") + "\"mm\"" + ResourceExternal.LoadResString("R711", "") + "\"") { s3 = "t5"; }
                    else if (numFmt == "h\"" + ResourceExternal.LoadResString("R603", "") + "\"mm\"" + ResourceExternal.LoadResString("R711", "") + "\"ss\"" + ResourceExternal.LoadResString("R712", "") + "\"") { s3 = "t6"; }
                    else if (numFmt == ResourceExternal.LoadResString("R713", "") + "h\"" + ResourceExternal.LoadResString("R603", "") + "\"mm\"" + ResourceExternal.LoadResString("R711", "") + "\"") { s3 = "t7"; }
                    else if (numFmt == ResourceExternal.LoadResString("R713", "") + "h\"" + ResourceExternal.LoadResString("R603", "") + "\"mm\"" + ResourceExternal.LoadResString("R711", "") + "\"ss\"" + ResourceExternal.LoadResString("R712", "") + "\"") { s3 = "t8"; }
                    else if (numFmt == "[DBNum1]h\"" + ResourceExternal.LoadResString("R603", "") + "\"mm\"" + ResourceExternal.LoadResString("R711", "") + "\"") { s3 = "t9"; }
                    else if (numFmt == "[DBNum1]" + ResourceExternal.LoadResString("R713", "") + "h\"" + ResourceExternal.LoadResString("R603", "") + "\"mm\"" + ResourceExternal.LoadResString("R711", "") + "\"") { s3 = "t10"; }

                    // An empty s3 here means that none of the listed patterns matched.
                    if (!(s3 == ""))
                    {
                        if (s3.Substring(0, 1) == "d")
                        {
                            // In a date with a time (d10, d11, d23) the minutes after "h" stay "m".
                            int h = numFmtOri.IndexOf("h", StringComparison.OrdinalIgnoreCase);
                            // Upper-cases the month letters of the format that is kept. For
                            // example, "m/d/yyyy" becomes "M/d/yyyy", and in "yyyy/m/d h:mm" only
                            // the part before the h changes, giving "yyyy/M/d h:mm". In .NET
                            // custom formats, lower-case m means minutes.
                            numFmtOri = h < 0 ? numFmtOri.Replace("m", "M") : numFmtOri.Substring(0, h).Replace("m", "M") + numFmtOri.Substring(h);
                        }

                    }
                    else
                    {
                        // An unrecognized non-numeric format stays as t=0 with no s attribute, and
                        // nf and nfl still carry its text.
                        t = 0; //其他，按自有格式；
                    }
                }

                // nf and nfl are written from the final strings, which are also the values the
                // reuse lookup above compares.
                oStsNode.SetAttribute("nf", numFmt);
                oStsNode.SetAttribute("nfl", numFmtOri);
                Util.SetAttribute(oStsNode, "t", t);
                Util.SetAttribute(oStsNode, "flds", fldId);
                // Optional attributes are written only when they have meaning: d when there are
                // decimals, c when there is grouping, m for the unit, and s for the locale tag or
                // date/time code.
                if (deciPlace > 0)
                {
                    Util.SetAttribute(oStsNode, "d", deciPlace);
                }
                if (gf)
                {
                    Util.SetAttribute(oStsNode, "c", 1);
                }
                if (unitTail != "")
                {
                    oStsNode.SetAttribute("m", unitTail);
                }
                if (s3 != "")
                {
                    oStsNode.SetAttribute("s", s3);
                }
                #endregion
            }
            catch (Exception)
            {
                // Removes a half-built entry, so a failure leaves no st node without attributes. A
                // failure before the node was created leaves stsNode unchanged.
                if (oStsNode != null)
                {
                    stsNode.RemoveChild(oStsNode);
                }
            }
        }
        #endregion

        public bool MyIsDate(object v)
        {
            bool isDate;
            try
            {
                // Any exception from the date test counts as "not a date" instead of being passed
                // to the caller.
                isDate = Information.IsDate(v);
            }
            catch (Exception)
            {
                isDate = false;
            }
            return isDate;
        }

        /// <summary>
        /// Replaces the era code "e" with "yyyy", leaving bracketed sections such as color tags untouched.
        /// </summary>
        private static string f_replaceEraOutsideBrackets(string fmt)
        {
            // Copies the format one character at a time and replaces each 'e' outside square
            // brackets. For example, "[Red]e/m" becomes "[Red]yyyy/m", and the 'e' in "Red" stays
            // because it is inside the tag.
            var sb = new System.Text.StringBuilder();
            // depth counts the open brackets. A "]" with no open bracket is ignored, so the depth
            // never goes below zero.
            int depth = 0;
            foreach (char ch in fmt)
            {
                if (ch == '[') depth++;
                else if (ch == ']' && depth > 0) depth--;
                if (ch == 'e' && depth == 0) sb.Append("yyyy");
                else sb.Append(ch);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Writes one "c" node into csNode for a cell or a merge anchor. It reports field
        /// membership through inFld and the style id through cssXlId. An empty cell still gets a
        /// node when it is formatted or belongs to a field, unless its style matches the field's
        /// shared style.
        /// </summary>
        void f_createCellNode(int sheetId, CellRange c, ref XmlElement csNode, ref XmlElement cssNode, ref bool inFld, XmlElement oTs, ref string errMsg, ref string cssXlId)
        {
            // Only the top-left cell of a merged range is handled, and it stands for the whole
            // area. The test relies on MergeArea being null for cells that are not merged.
            if (c.MergeArea != null)
            {
                //被合并掉的格子，非起始格子
                if (c.Row > c.MergeArea.Row || c.Column > c.MergeArea.Column)
                {
                    return;
                }
            }
            XmlElement oCNode;
            XmlElement oVal;
            bool isHasData = false;
            int lFldId = 0;
            int lFldType = 0;
            int c1, r1, c2, r2;
            string cssId = "";
            CellRange c1Rng = c;
            int s = 0;
            // When CellInFld returns false, the cell produces no node. On success it fills the
            // field id, field type and s.
            if (!CellInFld(sheetId, c.Row, c.Column, ref lFldId, ref lFldType, ref oTs, ref s, ref errMsg))
            {
                return;
            }
            // A non-blank value marks the cell as having data. Blank cells go through the format
            // test below.
            if (!string.IsNullOrWhiteSpace(c1Rng.Value) == true)
            {
                isHasData = true;
                if (c1Rng.Value.ToString().Trim() == "" && lFldId == 0)
                {
                    isHasData = false;
                }
            }

            //为提高速度，只有：
            //'是数据，或
            //'是格式化过，或
            //'是条件格式
            if (isHasData == false)
            {
                // Uses the merge area's borders for merged cells, so a frame drawn on the area is
                // seen from the anchor.
                BordersCollection b1;
                if (c.MergeArea != null)
                {
                    b1 = c.MergeArea.Borders;
                }
                else
                {
                    b1 = c.Borders;
                }
                var c1Border = b1;
                bool isPlainCell = false;
                // A cell counts as plain only when all four edges have no line and it has no
                // formula, no merge and no fill pattern. Plain empty cells are skipped for speed.
                if (c1Border[BordersLineType.EdgeTop].LineStyle == LineStyleType.None)
                {
                    if (c1Border[BordersLineType.EdgeBottom].LineStyle == LineStyleType.None)
                    {
                        if (c1Border[BordersLineType.EdgeLeft].LineStyle == LineStyleType.None)
                        {
                            if (c1Border[BordersLineType.EdgeRight].LineStyle == LineStyleType.None)
                            {
                                if (!c.HasFormula && c.MergeArea == null && c.Style.Interior.FillPattern == ExcelPatternType.None)
                                {
                                    isPlainCell = true;
                                }
                            }

                        }
                    }
                }

                if (!isPlainCell)
                {
                    if (!CellInFld(sheetId, c.Row, c.Column, ref lFldId, ref lFldType, ref oTs, ref s, ref errMsg))
                    {
                        return;
                    }
                    // A formatted empty cell gets a node when it is outside any field, or when it
                    // is merged and its field type is not 1.
                    isHasData = (lFldId == 0) || (c.MergeArea != null && lFldType != 1);
                }
            }
            // [1,1] 位置为空，[2,3]没有null,如果还按照[2,3]去获取mergreRng,那会报错
            if (c.MergeArea != null)
            {
                // The names are as they stand: r2/c2 hold the top-left corner and r1/c1 the
                // bottom-right. For a merge area at row 3, column 2 with 2 rows and 4 columns,
                // they hold 3, 2, 4 and 5.
                r2 = c.MergeArea.Row;
                c2 = c.MergeArea.Column;
                r1 = c.MergeArea.Row + c.MergeArea.Rows.Count() - 1;
                c1 = c.MergeArea.Column + c.MergeArea.Columns.Count() - 1;
            }
            else
            {
                r2 = c.Row;
                c2 = c.Column;
                r1 = c.Row;
                c1 = c.Column;
            }
            bool needDataCss;
            needDataCss = true;
            // Field cells are compared with any css entry already recorded for their field id.
            if (lFldId > 0)
            {
                // This is a substring test on the flds list, so the first xl entry whose text
                // contains the id is taken.
                var oSameStyleCNode = cssNode.SelectSingleNode("xl[contains(@flds,'" + lFldId + "')]");
                if (oSameStyleCNode != null)
                {
                    CellRange oRng;
                    if (c.MergeArea != null)
                    {
                        oRng = c.MergeArea;
                    }
                    else
                    {
                        oRng = c;
                    }
                    var c1MRng = oRng;
                    // Computes the style id of the merge area or the cell into cssId. This value
                    // is also reported through cssXlId later.
                    f_getCellCss(ref c1MRng, ref cssId, ref cssNode, ref errMsg, 0, 0, null);
                    // An empty, unmerged field cell whose style equals the field's shared style
                    // needs no node of its own. A different style forces a node that carries it.
                    if (c.Value == null || c.Value.ToString() == "")
                    {
                        if (c.HasMerged == false)
                        {
                            //属性值类的单元格则不一定
                            if (cssId == Util.GetAttribute(oSameStyleCNode, "id"))
                            {
                                isHasData = false;
                                needDataCss = false;
                            }
                            else
                            {
                                isHasData = true;
                                needDataCss = true;
                            }
                        }

                    }
                }
            }
            if (isHasData)
            {
                oCNode = moXML.CreateElement("c");
                csNode.AppendChild(oCNode);
                // Top-left coordinates are always written, and the far corner is written only for
                // a range that spans several rows or columns.
                Util.SetAttribute(oCNode, "r1", r2);
                Util.SetAttribute(oCNode, "c1", c2);
                if (r1 != r2)
                {
                    Util.SetAttribute(oCNode, "r2", r1);
                }
                if (c1 != c2)
                {
                    Util.SetAttribute(oCNode, "c2", c1);
                }
                if (lFldId > 0)
                {
                    Util.SetAttribute(oCNode, "inf", lFldId);
                }
                if (c.HasFormula)
                {
                    Util.SetAttribute(oCNode, "fs", 1);
                }
                // Error values produce no val element, but the c node and its css id are still
                // written.
                if (!Microsoft.VisualBasic.Information.IsError(c.Value))
                {
                    if (c.Value != null)
                    {
                        if (c.Value.ToString() != "")
                        {
                            oVal = moXML.CreateElement("val");
                            oCNode.AppendChild(oVal);
                            bool notDateField;
                            notDateField = false;
                            if (lFldId > 0)
                            {
                                int bt;

                                // oTs must hold an f element with i equal to this field id and a
                                // numeric bt attribute, or this line throws. A bt of 3 allows the
                                // date conversion below.
                                var oBtAttr = oTs.SelectSingleNode("//f[@i=" + lFldId + "]").Attributes["bt"];
                                bt = int.Parse(oBtAttr.Value);
                                notDateField = bt != 3;
                            }
                            var tmp = c;
                            // A cell whose text reads as a date but is not a number, while its
                            // stored value is a number, is written as a formatted date made from
                            // that serial value.
                            if (!notDateField && MyIsDate(tmp.Text) && !Information.IsNumeric(tmp.Text) && Information.IsNumeric(tmp.Value2))
                            {
                                oVal.SetAttribute("v", XlCaseBook.F_NumToDate(Convert.ToDouble(tmp.Value2), 0, CESEnum_TimeFmt.DateOrTime));
                            }
                            else
                            {
                                //直接用value2，经调试，.net中的TextArea会把小数转换为百分比，因此需要自己去规范一下
                                if (c.HasFormula == false)
                                {
                                    // The raw Value2 is used instead of the displayed text, so a
                                    // decimal shown as a percent keeps its numeric value in v.
                                    oVal.SetAttribute("v", Convert.ToString(tmp.Value2));
                                }
                                else
                                {
                                    try
                                    {
                                        // If reading the computed formula value throws, the
                                        // exception is swallowed and v is simply left unset.
                                        oVal.SetAttribute("v", ConvertHelper.ToString(tmp.FormulaValue));
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }
                            }
                            // The displayed text becomes the element text only when it differs
                            // from the raw value. For example, a value 0.5 shown as "50%" gives
                            // v="0.5" and the text "50%".
                            if (!string.IsNullOrWhiteSpace(tmp.DisplayedText))
                            {
                                if (tmp.DisplayedText != ConvertHelper.ToString(tmp.Value2))
                                {
                                    oVal.InnerText = tmp.DisplayedText;
                                }
                            }
                        }
                    }
                }
                // For cells outside a field, the css id is computed from the cell itself, not from
                // its merge area.
                if (lFldId == 0)
                {
                    f_getCellCss(ref c, ref cssId, ref cssNode, ref errMsg, 0, 0, null);
                }
                // needDataCss is false only when an empty field cell matched its field's shared
                // style.
                if (needDataCss && cssId != "")
                {
                    oCNode.SetAttribute("xl", cssId);
                }
            }
            // inFld is only ever set to true here and is never cleared, so a true value from
            // earlier calls stays. Both paths report cssId, which is empty when no style was
            // computed.
            if (lFldId > 0)
            {
                inFld = true;
                cssXlId = cssId;
                return;
            }
            cssXlId = cssId;

        }

        /// <summary>
        /// Writes an "fm" node for one cell or merge anchor. It holds the R1C1 formula text in txt,
        /// a single-cell reference in rcs/rc, the pieces that fs_getSpec fills into pas, and the
        /// formula text after fs_getSpec's pass in txt1.
        /// </summary>
        void f_getFormula_cell(int sheetId, CellRange c, ref XmlElement fsNode, ref string errMsg)
        {
            if (c.MergeArea != null)
            {
                //被合并掉的格子，非起始格子
                if (c.Row > c.MergeArea.Row || c.Column > c.MergeArea.Column)
                {
                    return;
                }
            }
            string f = "";
            // The formula is read in R1C1 form, where references are written relative to the
            // cell's own position.
            f = c.FormulaR1C1;
            var r1 = c.Row;
            var c1 = c.Column;
            XmlElement oFmNode;
            oFmNode = moXML.CreateElement("fm");
            fsNode.AppendChild(oFmNode);
            Util.SetAttribute(oFmNode, "t", 0);
            Util.SetAttribute(oFmNode, "sh", sheetId);
            XmlElement oTxtNode;
            oTxtNode = moXML.CreateElement("txt");
            oFmNode.AppendChild(oTxtNode);
            oTxtNode.InnerText = f;
            oTxtNode = moXML.CreateElement("rcs");
            oFmNode.AppendChild(oTxtNode);
            XmlElement oRcNode;
            oRcNode = moXML.CreateElement("rc");
            oTxtNode.AppendChild(oRcNode);
            Util.SetAttribute(oRcNode, "sh", sheetId);
            // mlRcI is shared across calls and goes up by one for each rc node. Each formula's rc
            // entry therefore gets its own id.
            Util.SetAttribute(oRcNode, "i", mlRcI); mlRcI++;
            Util.SetAttribute(oRcNode, "r1", r1);
            Util.SetAttribute(oRcNode, "c1", c1);
            // The rc node covers only the formula's own cell, so both corners are the same.
            Util.SetAttribute(oRcNode, "r2", r1);
            Util.SetAttribute(oRcNode, "c2", c1);
            oTxtNode = moXML.CreateElement("pas");
            oFmNode.AppendChild(oTxtNode);
            // Drops the first character of the formula text and wraps the rest in commas. For
            // example, "=R1C1+R2C1" becomes ",R1C1+R2C1,", which gives fs_getSpec a delimiter at
            // both ends.
            f = "," + Strings.Mid(f, 2) + ",";
            // fs_getSpec receives f by ref, so it can rewrite the text before txt1 is built from
            // it.
            fs_getSpec(ref f, oTxtNode, oRcNode, sheetId, r1, c1, ref errMsg, 0, 0, false);
            // Removes the wrapping commas again. Unchanged text ",R1C1+R2C1," becomes "R1C1+R2C1".
            f = Strings.Mid(f, 2, Strings.Len(f) - 2);
            oTxtNode = moXML.CreateElement("txt1");
            oFmNode.AppendChild(oTxtNode);
            oTxtNode.InnerText = f; // 20130227加入计算公式
        }
        #endregion
    }
}
