/*
 * Converts chart series references and cell formulas into XML elements that carry sheet indexes
 * and row/column bounds. For charts, comma-separated range formulas are split into addresses. Each
 * address is divided at "!" into a sheet part and a range part, and the sheet name is resolved to
 * an index through a workbook XML string before an "item" element is appended. For formulas,
 * fs_getSpec walks the text token by token and passes each token to fs_setSpec. fs_setSpec
 * resolves references through areaBound, which uses CellParse for R1C1 and CellParseRng for A1. It
 * records each distinct range once as a "pa" element with a matching "pc" element that shares the
 * index "i", and it rewrites the formula with the reference wrapped in braces. Both paths share
 * moXML: fs_setSpec points it at the formula document, and f_currentSheet reloads it from a
 * string.
 */
using System;
using System.Collections;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;

using Spire.Xls;
using Spire.Xls.Charts;
using Spire.Xls.Core;
using ESCore3;
namespace EsWeb.Utility
{
    public partial class ModGetWebContent
    {
        /// <summary>
        /// When catagoryInFormula has text, each comma-separated address goes to f_GetChart_rng2Xml
        /// and the method returns. For example, "S1!A1:A3,S1!C1:C3" makes two calls that append two
        /// item children to catagoryNode. Only when the formula is blank does it fall back to
        /// thisSeries.Values. It uses that fallback only if the runtime type name, lowercased, is
        /// exactly "variant()". In that case it joins each range's Value into the XValues
        /// attribute.
        /// </summary>
        void f_GetChart_Catagory2Xml(ChartSerie thisSeries, string catagoryInFormula, XmlElement catagoryNode, string bkXml, ref string errMsg)
        {
            //注意：SelectedRange不稳定，XValues 是 Formula,亦不正确
            string a;
            // objArr starts as a one-element array, so when there is no comma the whole formula is
            // stored in slot 0 without a Split.
            string[] objArr = { "" }, aa;
            a = catagoryInFormula;
            if (!string.IsNullOrWhiteSpace(a))
            {
                // InStr is 1-based and returns 0 when the comma is absent, so "> 0" means at least
                // one comma is present.
                if (Microsoft.VisualBasic.Strings.InStr(a, ",", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                {
                    objArr = a.Split(',');
                }
                else
                {
                    objArr[0] = a;
                }
                aa = objArr;
                foreach (var v in aa)
                {
                    //以 , 分割，不执行 Split(",") 的话，XValues按照","分割后，panel2.eps不能正确，为解出来为  XValues="panel2!C1:C8"
                    f_GetChart_rng2Xml(v, catagoryNode, bkXml, ref errMsg);
                }
                // Returning here keeps the Values fallback from also writing an XValues attribute
                // once ranges have been appended.
                return;
            }

            //校验
            if (thisSeries.Values.GetType().Name.ToLower() == "variant()")
            {
                // The first value is stored without a separator and later ones are prefixed with
                // ",". For example, values 1, 2 and 3 give "1,2,3".
                var s = "";
                foreach (IXLSRange rng in thisSeries.Values)
                {
                    if (s.Length == 0)
                    {
                        s = rng.Value;
                    }
                    else
                    {
                        s += "," + rng.Value;
                    }
                }
                catagoryNode.SetAttribute("XValues", s);
            }

        }
        /// <summary>
        /// This works like the formula branch of the category method but has no fallback: a null or
        /// whitespace formula appends nothing. Each comma-separated address becomes one item child
        /// of valuesNode through f_GetChart_rng2Xml.
        /// </summary>
        void f_GetChart_Values2Xml(string valuesInFormula, XmlElement valuesNode, string bkXml, ref string errMsg)
        {
            string a;
            string[] objArr = { "" }, aa;
            a = valuesInFormula;
            if (string.IsNullOrWhiteSpace(a))
            {
                return;
            }
            if (Microsoft.VisualBasic.Strings.InStr(a, ",", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
            {
                objArr = a.Split(',');
            }
            else
            {
                objArr[0] = a;
            }
            aa = objArr;
            foreach (var v in aa)
            {
                f_GetChart_rng2Xml(v, valuesNode, bkXml, ref errMsg);
            }
        }
        /// <summary>
        /// Splits one address at its first "!" into a sheet part (b) and a range part (a). The
        /// address is expected to carry a sheet part before "!". For example, "Sheet1!A1:A3" gives
        /// b "Sheet1" and a "A1:A3".
        /// </summary>
        void f_GetChart_rng2Xml(string rngAddress, XmlElement parantNode, string bkXml, ref string errMsg)
        {
            int i;
            string a, b;
            a = rngAddress;
            i = Microsoft.VisualBasic.Strings.InStr(1, a, "!", Microsoft.VisualBasic.CompareMethod.Binary);
            b = Microsoft.VisualBasic.Strings.Mid(a, 1, i - 1);
            a = Microsoft.VisualBasic.Strings.Mid(a, i + 1);
            i = Microsoft.VisualBasic.Strings.InStr(b, "]", Microsoft.VisualBasic.CompareMethod.Binary);
            // A bracketed book prefix is removed together with the quotes around it. For example,
            // "'[Book]Data'" has "]" at position 7: Mid from 8 gives "Data'", and dropping the
            // last character gives "Data".
            if (i > 1)
            {
                b = Microsoft.VisualBasic.Strings.Mid(b, i + 1);
                b = Microsoft.VisualBasic.Strings.Left(b, Microsoft.VisualBasic.Strings.Len(b) - 1);
            }

            // A quoted name without a bracket, such as "'My Data'", loses its first and last
            // character and becomes "My Data".
            if (b.StartsWith("'"))
            {
                b = b.Substring(1, b.Length - 2);
            }
            // bkXml is the workbook XML string that f_GetChart_appendItem hands to f_currentSheet
            // to turn the cleaned sheet name into an index.
            f_GetChart_appendItem(ref parantNode, ref b, a, bkXml, ref errMsg);
        }
        /// <summary>
        /// Copies series-level settings onto seriesNode. Enum values are written as integers, and
        /// the chart type is mapped through SpireChartTypeDic. Optional attributes are written only
        /// when their condition holds, so a series without explosion, error bars or trend lines
        /// gets none of those attributes.
        /// </summary>
        void f_GetChart_SeriesProp2Xml(ChartSerie thisSeries, XmlElement seriesNode)
        {
            Util.SetAttribute(seriesNode, "ChartType", (int)SpireChartTypeDic[thisSeries.SerieType]);
            Util.SetAttribute(seriesNode, "AxisGroup", thisSeries.ChartGroup);
            Util.SetAttribute(seriesNode, "BarShape", (int)thisSeries.Format.BarType);
            if (thisSeries.DataFormat.Has_dPtPieExplosion)
            {
                Util.SetAttribute(seriesNode, "Explosion", thisSeries.DataFormat.Percent);
            }
            // Error bars on either axis produce the same single flag value of 1.
            if (thisSeries.HasErrorBarsX || thisSeries.HasErrorBarsY)
            {
                Util.SetAttribute(seriesNode, "HasErrorBars", 1);
            }
            // The null test comes first so Count is read only on an existing collection. Any trend
            // line sets the attribute named HasLeaderLines.
            if (thisSeries.TrendLines != null && thisSeries.TrendLines.Count > 0)
            {
                Util.SetAttribute(seriesNode, "HasLeaderLines", 1);
            }
            Util.SetAttribute(seriesNode, "MarkerStyle", (int)thisSeries.Format.MarkerStyle);
            Util.SetAttribute(seriesNode, "MarkerSize", thisSeries.Format.MarkerSize);
            // ShowValue and the smoothing override apply only to series whose type is Line. Other
            // types get neither attribute from this branch.
            if (thisSeries.SerieType == ExcelChartType.Line)
            {
                Util.SetAttribute(seriesNode, "ShowValue", (thisSeries.DataLabels.HasValue) ? 1 : 0);
                // This writes ChartType a second time, with the mapped ScatterSmoothedLine value,
                // after the general value written at the top of the method.
                if (thisSeries.Format.IsSmoothed)
                {
                    //根据导出 Excel 文件，加入平滑样式的折线图的 ChartType=33，尚无此类型
                    Util.SetAttribute(seriesNode, "ChartType", (int)SpireChartTypeDic[ExcelChartType.ScatterSmoothedLine]);
                }
            }
        }

        /// <summary>
        /// Writes chart-level 3-D and blank-handling settings onto chartNode. Enum-valued ones are
        /// cast to int, and the rest are passed as read.
        /// </summary>
        void f_getChart_Chart2Xml(Chart chartCtl, XmlElement chartNode)
        {
            Util.SetAttribute(chartNode, "ChartType", (int)SpireChartTypeDic[chartCtl.ChartType]);
            Util.SetAttribute(chartNode, "DepthPercent", chartCtl.DepthPercent);
            Util.SetAttribute(chartNode, "DisplayBlanksAs", (int)chartCtl.DisplayBlanksAs);
            Util.SetAttribute(chartNode, "Elevation", chartCtl.Elevation);
            Util.SetAttribute(chartNode, "GapDepth", chartCtl.GapDepth);
            Util.SetAttribute(chartNode, "Rotation", chartCtl.Rotation);
        }

        /// <summary>
        /// Resolves sheetName to an index through f_currentSheet using the workbook XML in s, then
        /// appends an item element with type 0, the sheet index, the 1-based bounds of rng, and rng
        /// itself. It returns false, with errMsg set, when the sheet is not found or when any step
        /// throws.
        /// </summary>
        bool f_GetChart_appendItem(ref XmlElement rootNode, ref string sheetName, string rng, string s, ref string errMsg)
        {
            bool fRes = false;
            int sheetIdx;
            XmlElement a;
            Worksheet d;
            CellRange rngObj;
            string sheetStr;
            try
            {
                // f_currentSheet calls moXML.LoadXml(s), so moXML holds the parsed workbook XML
                // when the item element is created below.
                sheetStr = f_currentSheet(sheetName, s, ref errMsg);
                if (string.IsNullOrWhiteSpace(sheetStr))
                {
                    // The resource text R578 gets every "@" replaced by the bracketed sheet name.
                    // Here errMsg is overwritten rather than appended to, unlike the catch branch
                    // below.
                    errMsg = ResourceExternal.LoadResString("R578", "").
                       Replace("@", "[" + sheetName + "]");
                    return false;
                }

                a = moXML.CreateElement("item");
                Util.SetAttribute(a, "type", 0);
                a.SetAttribute("sheet", sheetStr);
                // The index string from the workbook XML is used directly as the Worksheets index,
                // so a non-numeric value throws and ends in the catch.
                sheetIdx = Convert.ToInt32(sheetStr);
                d = m_oXl.Worksheets[sheetIdx];
                rngObj = d.Range[rng];
                Util.SetAttribute(a, "r1", rngObj.Row);
                Util.SetAttribute(a, "c1", rngObj.Column);
                // The last row is the first row plus the row count minus one. For example, "B2:B5"
                // has Row 2 and 4 rows, so r2 = 2 + 4 - 1 = 5, and c2 = 2 + 1 - 1 = 2.
                Util.SetAttribute(a, "r2", rngObj.Row + rngObj.Rows.Count() - 1);
                Util.SetAttribute(a, "c2", rngObj.Column + rngObj.Columns.Count() - 1);
                a.SetAttribute("rng", rng);
                rootNode.AppendChild(a);
                fRes = true;

            }
            catch (Exception E)
            {
                errMsg = errMsg + "getChart error :" + E.Message + vbCrLf;
                fRes = false;
            }
            return fRes;
        }
        /// <summary>
        /// Gathers defined names into dNames, then rewrites spec in place by scanning it token by
        /// token. spec and iNewP are shared by reference with fs_setSpec, which can lengthen the
        /// text and move the scan position. The method returns false only when an exception
        /// escapes, including the error raised for a missing defined name.
        /// </summary>
        bool fs_getSpec(ref string spec, XmlElement PasNode,
            XmlElement rcNode, int iSheetIndex, int r, int c, ref string errMsg, int displaceR = 0, int displaceC = 0, bool isValidate = false)
        {
            Hashtable dNames = new Hashtable();
            int i;
            string sDName;
            string s1, s2;
            int iNewP;
            string sToken;
            bool fRes;
            try
            {
                //-- 将 Worksheets.Names 的定义名称收集起来
                for (i = 0; i < m_oXl.NameRanges.Count; i++)
                {
                    // Only the part after "!" is kept. When a name has no "!", InStr gives 0 and
                    // Mid from position 1 keeps the whole name.
                    sDName = Microsoft.VisualBasic.Strings.Mid(m_oXl.NameRanges[i].Name, Microsoft.VisualBasic.Strings.InStr(
                        m_oXl.NameRanges[i].Name, "!", Microsoft.VisualBasic.CompareMethod.Binary) + 1);
                    // Only names whose local part begins with "_" are collected. The ContainsKey
                    // test lets duplicates that differ only by sheet prefix collapse to one key.
                    if (sDName.StartsWith("_"))
                    {
                        if (!dNames.ContainsKey(sDName)) dNames.Add(sDName, 1);
                    }
                }

                //-- 解析公式
                s2 = "";
                s1 = "";
                // Positions are 1-based because fs_getToken reads characters with VB Mid.
                iNewP = 1;
                while (iNewP < spec.Length)
                {
                    //返回关键词,sMise2为本次关键词后的分割字符，iNewP为分割字符的尾指针
                    sToken = fs_getToken(spec, ref iNewP, ref s2);
                    fs_setSpec(dNames, ref spec, s1, s2, sToken, PasNode, rcNode, iSheetIndex, r, c, ref iNewP, ref errMsg,
                        displaceR, displaceC, isValidate);
                    // The delimiter that ended this token becomes the leading delimiter of the
                    // next one. This lets fs_setSpec rebuild the exact text around each token for
                    // its replacement.
                    s1 = s2;
                }
                fRes = true;
            }
            catch (Exception E)
            {
                errMsg = errMsg + "fs_getSpec error :" + E.Message + vbCrLf;
                fRes = false;
            }
            return fRes;
        }

        /// <summary>
        /// Reads from 1-based position iNewP up to the first character found in Mise, outside
        /// double-quoted text. It returns the text before that character, stores the character in
        /// sMise2 ("" when the end is reached) and moves iNewP past it. For example, if "+" is in
        /// Mise, "A1+B2" from 1 gives "A1", sMise2 "+" and iNewP 4. A second call gives "B2",
        /// sMise2 "" and iNewP 6.
        /// </summary>
        string fs_getToken(string s, ref int iNewP, ref string sMise2)
        {
            //--- 从指定位置 ItLoc.Location 开始取字符，直到遇到 ptMise 中指定的任何字符，便返回
            if (string.IsNullOrWhiteSpace(s))
            {
                // A null or whitespace input returns "" and leaves iNewP and sMise2 as they were.
                return "";
            }
            int i = iNewP;
            int iMax = s.Length;
            bool OK;
            OK = false;

            string a1 = "";
            string p1 = "";

            OK = false;
            bool isStr = false;
            while (!OK && i <= iMax)
            {
                p1 = a1;
                a1 = Microsoft.VisualBasic.Strings.Mid(s, i, 1);
                // OK 为相对于 Vba 的 Spire.Xls，可精确控制 Mise 中为字符串
                // InStr 在 Mise 中，不能控制，若 Mise 中有 " ",则 InStr(Mise, As) > 0即为True
                if (a1 == "\"")
                {
                    // Each double quote flips isStr, so delimiters inside a string literal such as
                    // "a+b" do not end the token.
                    isStr = !isStr;
                }
                i++;
                if (Microsoft.VisualBasic.Strings.InStr(Mise, a1, Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                {
                    // A "-" right after "[" is kept inside the token, so relative offsets like
                    // R[-1] are not split. A delimiter inside quotes is also ignored.
                    if (!(a1 == "-" && p1 == "["))
                        if (!isStr)
                            OK = true;
                }
            }
            // i has already moved one past the last character read. When a delimiter ended the
            // scan, one more is subtracted so the delimiter is left out of the token.
            p1 = Microsoft.VisualBasic.Strings.Mid(s, iNewP, OK ? i - iNewP - 1 : i - iNewP);
            if (!OK)
            {
                sMise2 = "";
            }
            else
            {
                sMise2 = Microsoft.VisualBasic.Strings.Mid(s, i - 1, 1);
            }
            iNewP = i;
            return p1;
        }
        /// <summary>
        /// Handles one token. Literals, array constants and blanks are skipped. Otherwise it
        /// resolves the sheet and turns defined names and whole-column R1C1 references into
        /// explicit ranges. If areaBound accepts the text, it records the range under PasNode and
        /// rcNode once per sheet and text, and it replaces the token in spec with a braced form.
        /// Unparsed tokens that match msFunc mark the parent node with t=1.
        /// </summary>
        void fs_setSpec(Hashtable dNames, ref string spec, string mise1, string mise2, string sToken, XmlElement PasNode,
            XmlElement rcNode, int SheetIndex, int r, int c, ref int iNewP, ref string errMsg, int displaceR, int displaceC,
            bool isValidate)
        {
            string b, s, sFull;
            Worksheet d;
            int sh;
            string sh1;
            int i, h, j, k;
            bool f;
            XmlElement a, a2;
            tArea r1 = default(tArea); tArea r2 = default(tArea);
            CellRange nameRng;
            //- 修改SpecElement后，必须同时修改相应的PasElement和rcElement

            sFull = mise1 + sToken + mise2;
            // sFull was built before trimming, so the replacement below matches the original
            // spacing around the token.
            sToken = sToken.Trim();
            if (sToken == "")
            {
                return;
            }
            if (Microsoft.VisualBasic.Strings.Left(sToken, 1) == "\"" && Microsoft.VisualBasic.Strings.Right(sToken, 1) == "\"")
            {
                return;
            }
            //--- 数组公式
            if (Microsoft.VisualBasic.Strings.Left(sToken, 1) == "{" && Microsoft.VisualBasic.Strings.Right(sToken, 1) == "}")
            {
                return;
            }
            // Within SUMIFS formulas, any token starting with "{" is left alone even when it does
            // not end with "}".
            if (spec.ToUpper().Contains("SUMIFS") && Microsoft.VisualBasic.Strings.Left(sToken, 1) == "{")
            {
                return;
            }
            // moXML is repointed to the formula document, so the pa and pc elements created below
            // belong to the same document as PasNode and rcNode.
            moXML = PasNode.OwnerDocument;
            //--取出sToken中的工作表名
            if (Microsoft.VisualBasic.Strings.InStr(sToken, "!", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
            {
                s = Microsoft.VisualBasic.Strings.Mid(sToken, 1, Microsoft.VisualBasic.Strings.InStr(sToken, "!", Microsoft.VisualBasic.CompareMethod.Binary) - 1);
                if (s.StartsWith("'") && s.EndsWith("'"))
                {
                    s = s.Substring(1, s.Length - 2);
                }
                // The sheet is looked up by name, and its Index plus one becomes sh, which is
                // 1-based. Without a prefix, SheetIndex is taken as 1-based and converted back
                // with sh - 1.
                d = m_oXl.Worksheets[s];
                sh = d.Index + 1;
            }
            else
            {
                sh = SheetIndex;
                d = m_oXl.Worksheets[sh - 1];
            }
            // When the token has no "!", InStr gives 0 and Mid from 1 keeps the whole token as b.
            b = Microsoft.VisualBasic.Strings.Mid(sToken, Microsoft.VisualBasic.Strings.InStr(sToken, "!", Microsoft.VisualBasic.CompareMethod.Binary) + 1);
            f = false;
            //--- 2009-08-16@防止出现0:0
            if (dNames.ContainsKey(b))
            {
                nameRng = d.Range[b];
                if (nameRng == null)
                {
                    // Err().Raise throws, so processing of the whole formula stops here and
                    // fs_getSpec's catch appends this message.
                    Microsoft.VisualBasic.Information.Err().Raise(-2147221404, null, r + "行" + c +
                        "列的公式 " + spec + " 有错误：定义" + b + " 不存在。", null, null);
                }
                else
                {
                    b = d.Range[b].RangeGlobalAddressWithoutSheetName;
                }
            }
            
            // A relative whole-column reference gets explicit rows from row 1 to LastRow + 1, both
            // relative to r. For example, with r 5 and LastRow 10, "C[1]:C[2]" becomes
            // "R[-4]C[1]:R[6]C[2]".
            if (Regex.IsMatch(b, @"^C(\[(-)?\d+\])?\:C(\[(-)?\d+\])?$"))
            {
                b = string.Format("R[{0}]{1}:R[{2}]{3}", 1 - r, b.Split(':')[0], d.LastRow + 1 - r, b.Split(':')[1]);
            }
            else if(Regex.IsMatch(b, @"^C\d+:C\d+$"))
            {
                // An absolute whole-column reference gets absolute rows. With LastRow 10, "C3:C4"
                // becomes "R1C3:R11C4".
                b = string.Format("R1{0}:R{1}{2}", b.Split(':')[0], d.LastRow + 1, b.Split(':')[1]);
            }
            if (areaBound(b, r, c, ref r1, ref r2, ref errMsg, displaceR, displaceC))
            {
                f = true;
                i = r1.r;
                // The larger row and column are taken because area2 stays zero for a single cell.
                // For "A1", the end bounds then equal the start bounds.
                h = (r1.r >= r2.r) ? r1.r : r2.r;
                j = r1.c;
                k = (r1.c >= r2.c) ? r1.c : r2.c;
                s = "{" + b + "}";
                // A pa with the same sheet and the same braced text already exists when the
                // reference appeared earlier, so duplicates reuse it and no new pa or pc is added.
                a2 = PasNode.SelectSingleNode("pa[@sh='" + sh + "' and ./text()='" + s + "']") as XmlElement;

                if (a2 == null)
                {
                    // The new index is one more than the number of existing pa children. For
                    // example, a third distinct range gets "3", and the pc written below carries
                    // the same "i" so the two can be matched.
                    var rn = PasNode.ChildNodes.Count + 1;
                    sh1 = rn.ToString();
                    a = moXML.CreateElement("pa");
                    PasNode.AppendChild(a);
                    Util.SetAttribute(a, "sh", sh);
                    // pa keeps the text forms from areaBound (offsets such as "+2" or absolute
                    // numbers), while pc below keeps absolute numeric bounds.
                    a.SetAttribute("r1", r1.rtext);
                    a.SetAttribute("c1", r1.ctext);
                    a.SetAttribute("r2", r2.rtext);
                    a.SetAttribute("c2", r2.ctext);
                    a.SetAttribute("i", sh1);

                    a.InnerText = s;//非数组式公式添加{}

                    a = moXML.CreateElement("pc");
                    rcNode.AppendChild(a);
                    Util.SetAttribute(a, "sh", sh);
                    Util.SetAttribute(a, "r1", i);
                    Util.SetAttribute(a, "c1", j);
                    Util.SetAttribute(a, "r2", h);
                    Util.SetAttribute(a, "c2", k);
                    a.SetAttribute("i", sh1);
                }
                //-- 非数组公式添加{}
                s = mise1 + s + mise2;
                // String.Replace changes every occurrence of sFull in spec, not only the one at
                // the scan position.
                spec = spec.Replace(sFull, s);
                // iNewP moves by the growth in length so the scan resumes after the inserted
                // braces. For example, "(A1+" becoming "({A1}+" adds 2.
                iNewP += s.Length - sFull.Length;
            }
            //--- 解决IndirectPro('a')未加t='1'的问题
            if (!f && !isValidate)
            {
                // InStr matches b anywhere inside msFunc, uppercased and trimmed, so a token that
                // is part of a longer entry also sets t=1.
                if (Microsoft.VisualBasic.Strings.InStr(msFunc, b.Trim().ToUpper(), Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                {
                    a = PasNode.ParentNode as XmlElement;
                    Util.SetAttribute(a, "t", 1);
                }
            }
        }

        /// <summary>
        /// Splits spec at its first ":" and parses each side. R1C1 text goes to CellParse and A1
        /// text goes to CellParseRng; only the first side gets the displacement. Both areas start
        /// as zero, so a missing second part stays r=0 and c=0, and that zero value is what keeps
        /// the swap below from firing. It returns false when either side fails to parse.
        /// </summary>
        bool areaBound(string spec, int r, int c, ref tArea area1, ref tArea area2, ref string errMsg, int displaceR, int displaceC)
        {
            bool fRes;
            string s1, s2;
            tArea sv;
            int p;
            try
            {
                area1.rtext = "";
                area1.ctext = "";
                area1.r = 0;
                area1.c = 0;
                // area2 is a struct copy, so resetting area1 here clears area2 as well.
                area2 = area1;

                p = Microsoft.VisualBasic.Strings.InStr(spec, ":", Microsoft.VisualBasic.CompareMethod.Binary);
                if (p == 0)
                {
                    s1 = spec;
                    s2 = "";
                }
                else
                {
                    s1 = Microsoft.VisualBasic.Strings.Mid(spec, 1, p - 1);
                    s2 = Microsoft.VisualBasic.Strings.Mid(spec, p + 1);
                }
                if (s1 != "")
                {
                    if (isR1C1(s1))
                    {
                        if (!CellParse(s1, r, c, ref area1, ref errMsg))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        if (!CellParseRng(s1, r, c, ref area1, ref errMsg, displaceR, displaceC))
                        {
                            return false;
                        }
                    }
                }
                if (s2 != "")
                {
                    if (isR1C1(s2))
                    {
                        if (!CellParse(s2, r, c, ref area2, ref errMsg))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        if (!CellParseRng(s2, r, c, ref area2, ref errMsg, 0, 0))
                        {
                            return false;
                        }
                    }
                }

                // Rows and columns are each swapped when the second lies before the first. A zero
                // coordinate means a part was absent, so it does not trigger the swap.
                sv = area1;
                if (area2.r < area1.r && area2.r > 0)
                {
                    area1.r = area2.r; area1.rtext = area2.rtext;
                    area2.r = sv.r; area2.rtext = sv.rtext;
                }
                if (area2.c < area1.c && area2.c > 0)
                {
                    area1.c = area2.c; area1.ctext = area2.ctext;
                    area2.c = sv.c; area2.ctext = sv.ctext;
                }
                //修正自动生成的范围不正确的问题
                fRes = true;
            }
            catch (Exception)
            {
                // On an exception, errMsg is overwritten with Err().Description rather than the
                // exception text.
                errMsg = Microsoft.VisualBasic.Information.Err().Description;
                fRes = false;
            }
            return fRes;

        }

        /// <summary>
        /// Treats s as R1C1 only when it starts with an uppercase "R", has a "C" after that, and
        /// the text between is empty, a digit or "[". For example, "RC", "R2C3" and "R[-1]C" pass.
        /// "R5" fails because it has no "C", and "RAC5" fails because "A" follows the "R".
        /// </summary>
        static bool isR1C1(string s)
        {
            int i = s.IndexOf('C');
            if (!s.StartsWith("R") || i < 1)
            {
                return false;
            }
            string rPart = s.Substring(1, i - 1);
            return rPart == "" || char.IsDigit(rPart[0]) || rPart[0] == '[';
        }

        /// <summary>
        /// Splits at the first "C" and converts the row and column parts with getRCNo. r and c are
        /// by-value copies that getRCNo turns into absolute numbers. For example, with r 5 and c 3,
        /// "R[-2]C4" gives r 3 and c 4, with rtext "-2" and ctext "4".
        /// </summary>
        bool CellParse(string s, int r, int c, ref tArea Area, ref string errMsg)
        {
            bool fRes;
            string R, C, a, b;
            int p;
            try
            {
                a = "";
                b = "";

                s = s.Trim();
                if (s == "")
                {
                    return false;
                }
                if (Microsoft.VisualBasic.Strings.Left(s, 1).ToUpper() != "R")
                {
                    return false;
                }
                p = Microsoft.VisualBasic.Strings.InStr(s, "C", Microsoft.VisualBasic.CompareMethod.Binary);
                if (p == 0)
                {
                    return false;
                }
                a = Microsoft.VisualBasic.Strings.Left(s, p - 1);
                b = Microsoft.VisualBasic.Strings.Mid(s, p);
                R = Microsoft.VisualBasic.Strings.Mid(a, 2);
                C = Microsoft.VisualBasic.Strings.Mid(b, 2);
                // The rowColCnt entries set the upper limits: row numbers are capped by one entry
                // and column numbers by the other.
                if (!getRCNo(ref R, ref r, rowColCnt["EntireColumn-Rows-Cnt"]))
                {
                    return false;
                }
                if (!getRCNo(ref C, ref c, rowColCnt["EntireRow-Columns-Cnt"]))
                {
                    return false;
                }
                Area.rtext = R;
                Area.ctext = C;
                Area.r = r;
                Area.c = c;
                fRes = true;
            }
            catch (Exception E)
            {
                errMsg = E.Message;
                fRes = false;
            }
            return fRes;
        }

        /// <summary>
        /// Reads one R1C1 part. Empty text keeps rc and becomes "0". A bracketed offset adds to rc,
        /// must land in 1..maxNum, and gets a "+" prefix when positive. A plain number must be a
        /// whole value in 1..maxNum and replaces rc. For example, with rc 5, "[3]" gives rc 8 and s
        /// "+3".
        /// </summary>
        bool getRCNo(ref string s, ref int rc, int maxNum)
        {
            if (s.Trim() == "")
            {
                s = "0";
            }
            else if (Microsoft.VisualBasic.Strings.Left(s, 1) == "[" && Microsoft.VisualBasic.Strings.Right(s, 1) == "]")
            {
                s = Microsoft.VisualBasic.Strings.Mid(s, 2, s.Length - 2);
                if (!Microsoft.VisualBasic.Information.IsNumeric(s))
                {
                    return false;
                }
                rc += Convert.ToInt32(s);
                if (rc < 1 || rc > maxNum)
                {
                    return false;
                }
                if (Convert.ToInt32(s) > 0)
                {
                    s = "+" + s;
                }
            }
            else
            {
                if (!Microsoft.VisualBasic.Information.IsNumeric(s))
                {
                    return false;
                }
                // IsNumeric accepts decimals such as "2.5", so the "." test rejects fractional row
                // or column numbers.
                if (Microsoft.VisualBasic.Strings.InStr(s, ".", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                {
                    return false;
                }
                if (Convert.ToInt32(s) < 1 || Convert.ToInt32(s) > maxNum)
                {
                    return false;
                }
                rc = Convert.ToInt32(s);
            }
            return true;
        }

        /// <summary>
        /// Parses one A1 cell. A leading "$" marks the column absolute (frr), and any later "$"
        /// marks the row absolute (fcr). The position is converted into text relative to (r, c)
        /// unless it is absolute. For example, with r 5 and c 3, "B7" gives rtext "+2" and ctext
        /// "-1", while "$B$7" gives "7" and "2".
        /// </summary>
        bool CellParseRng(string CellAddr, int r, int c, ref tArea Area, ref string errMsg, int displaceR, int displaceC)
        {
            int j; //--identify column length,eg[A,BC,LMA]
            int p;
            string s;
            int r1 = 0;
            bool fcr = false; bool frr = false;
            bool fRes;
            try
            {
                string s1, R, C;
                s1 = CellAddr;
                if (Microsoft.VisualBasic.Strings.Left(s1, 1) == "$") { frr = true; s1 = Microsoft.VisualBasic.Strings.Mid(s1, 2); }
                // When fcr is set, every "$" is removed from the original CellAddr, which also
                // drops the leading one already skipped.
                if (Microsoft.VisualBasic.Strings.InStr(s1, "$", Microsoft.VisualBasic.CompareMethod.Binary) > 0) { fcr = true; s1 = CellAddr.Replace("$", ""); }
                j = s1.Length;
                if (j == 0)
                {
                    return false;
                }
                R = "";
                C = "";
                // Letters are gathered into R until the first digit, and everything from that
                // digit on goes into C. For example, "AB12" gives R "AB" and C "12". A cell with
                // no digits leaves C empty and fails.
                for (j = 1; j <= s1.Length; j++)
                {
                    s = Microsoft.VisualBasic.Strings.Mid(s1, j, 1);
                    if (Microsoft.VisualBasic.Information.IsNumeric(s))
                    {
                        C = Microsoft.VisualBasic.Strings.Mid(s1, j);
                        break;
                    }
                    R += s;
                }

                if (C.Trim() == "")
                {
                    return false;
                }

                if (!Microsoft.VisualBasic.Information.IsNumeric(C))
                {
                    return false;
                }

                if (Microsoft.VisualBasic.Strings.InStr(C, ".", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                {
                    return false;
                }

                if (Convert.ToInt32(C) < 1 || Convert.ToInt32(C) > rowColCnt["EntireColumn-Rows-Cnt"])
                {
                    return false;
                }
                r1 = Convert.ToInt32(C);

                if (r1 > rowColCnt["EntireColumn-Rows-Cnt"])
                {
                    return false;
                }
                p = ColInterpreter(R, ref errMsg);
                if (p <= 0 || p > rowColCnt["EntireRow-Columns-Cnt"])
                {
                    return false;
                }
                // Displacement is applied only to parts that are not absolute, and only when the
                // result stays above zero. Otherwise the original position is kept.
                if (!frr && displaceC != 0 && p + displaceC > 0)
                {
                    p += displaceC;
                }
                if (!fcr && displaceR != 0 && r1 + displaceR > 0)
                {
                    r1 += displaceR;
                }
                if (fcr)
                {
                    Area.rtext = r1.ToString();
                }
                else if (r1 == r)
                {
                    Area.rtext = "0";
                }
                else if (r1 < r)
                {
                    Area.rtext = "-" + (r - r1);
                }
                else if (r1 > r)
                {
                    Area.rtext = "+" + (r1 - r);
                }

                if (frr)
                {
                    Area.ctext = p.ToString();
                }
                else if (p == c)
                {
                    Area.ctext = "0";
                }
                else if (p < c)
                {
                    Area.ctext = "-" + (c - p);
                }
                else if (p > c)
                {
                    Area.ctext = "+" + (p - c);
                }
                Area.r = r1;
                Area.c = p;
                fRes = true;
            }
            catch (Exception E)
            {
                errMsg = E.Message;
                fRes = false;
            }
            return fRes;
        }
        /// <summary>
        /// Converts column letters to a 1-based number in base 26 with no zero digit. For example,
        /// "AB" gives 1 × 26 + 2 = 28. "$" is ignored and numeric text is returned as is. An empty
        /// input returns 0 and errors return -1, and callers treat both as invalid.
        /// </summary>
        int ColInterpreter(string ColA, ref string errMsg)
        {
            int fRes;
            string a;
            int i, NumStr, j;
            string c;
            try
            {
                a = ColA.Replace("$", "").ToUpper();
                if (a.Trim() == "")
                {
                    return 0;
                }
                if (Microsoft.VisualBasic.Information.IsNumeric(a))
                {
                    return Convert.ToInt32(a);
                }
                i = a.Length;
                // With a 256-column limit, a name of three or more letters is rejected with
                // resource R31102, where "@" is replaced by the name.
                if (i > 2 && rowColCnt["EntireRow-Columns-Cnt"] == 256)
                {
                    errMsg = errMsg + ResourceExternal.LoadResString("R31102", "").Replace("@", a);
                    return -1;
                }
                NumStr = 0;
                for (j = 1; j <= i; j++)
                {
                    c = Microsoft.VisualBasic.Strings.Mid(a, j, 1);
                    NumStr = NumStr * 26 + (Microsoft.VisualBasic.Strings.Asc(c) - Microsoft.VisualBasic.Strings.Asc("A") + 1);
                }
                fRes = NumStr;
            }
            catch (Exception E)
            {
                errMsg = E.Message;
                fRes = -1;
            }
            return fRes;
        }
        /// <summary>
        /// Rebuilds a pc entry for every pa child of PasNode. The braces are stripped from each pa
        /// text, it is reparsed with areaBound without displacement, and a pc with the same sh and
        /// i is appended. A pa whose text no longer parses is skipped, and any exception stops the
        /// loop and is appended to errMsg.
        /// </summary>
        void fs_insertPc(XmlElement PasNode, XmlElement rcNode, int r, int c, ref string errMsg)
        {
            tArea r1 = default(tArea); tArea r2 = default(tArea);
            try
            {
                XmlDocument a = PasNode.OwnerDocument;
                XmlElement b, d;
                string s, s1, i1; int i2, j, i2v, j2;

                foreach (XmlElement b_loopVariable in PasNode.ChildNodes)
                {
                    b = b_loopVariable;
                    s = b.GetAttribute("sh");
                    s1 = b.InnerText;
                    // The pa text was stored as "{range}", so its first and last characters are
                    // dropped before parsing.
                    s1 = Microsoft.VisualBasic.Strings.Mid(s1, 2, s1.Length - 2);
                    i1 = b.GetAttribute("i");
                    if (areaBound(s1, r, c, ref r1, ref r2, ref errMsg, 0, 0))
                    {
                        i2 = r1.r;
                        i2v = (r1.r >= r2.r) ? r1.r : r2.r;
                        j = r1.c;
                        j2 = (r1.c >= r2.c) ? r1.c : r2.c;
                        d = a.CreateElement("pc");
                        rcNode.AppendChild(d);
                        d.SetAttribute("sh", s);
                        Util.SetAttribute(d, "r1", i2);
                        Util.SetAttribute(d, "c1", j);
                        Util.SetAttribute(d, "r2", i2v);
                        Util.SetAttribute(d, "c2", j2);
                        d.SetAttribute("i", i1);
                    }
                }
            }
            catch (Exception E)
            {
                errMsg = errMsg + "fs_insertPc error :" + E.Message + vbCrLf;
            }
        }

        /// <summary>
        /// Loads the workbook XML s into moXML and returns the "i" attribute of the sh child whose
        /// n equals sheetName with "=" removed. It returns "" when no such element exists or when
        /// loading or selecting throws.
        /// </summary>
        public string f_currentSheet(string sheetName, string s, ref string errMsg)
        {
            XmlElement a;
            XmlNode b;
            string fRes;
            try
            {
                // Clearing XmlResolver before LoadXml stops the parser from resolving external
                // resources referenced by the XML.
                moXML.XmlResolver = null;
                moXML.LoadXml(s);
                a = moXML.DocumentElement;
                b = a.SelectSingleNode("sh[@n=" + f_xpathLiteral(sheetName.Replace("=", "")) + "]");
                if (b == null)
                {
                    return "";
                }
                fRes = Util.GetAttribute(b, "i");
            }
            catch (Exception E)
            {
                errMsg = errMsg + "sheet error :" + E.Message + vbCrLf;
                fRes = "";
            }
            return fRes;
        }
    }
}
