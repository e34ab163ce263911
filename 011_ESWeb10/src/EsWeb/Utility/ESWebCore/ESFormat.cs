/*
 * Builds a map from field ids to formatting records, then turns raw cell value strings into
 * display text and an optional text-color style. The map is filled once by either constructor,
 * from recordset rows or from child elements of an XML node, and every public method afterwards
 * only reads it. getValByStyle is the main entry: it calls FormatVal, which picks a branch from
 * the record's type value and dispatches to GetCustumFormat, myFormatDateTime, Number.numberFormat
 * with myFormatNumber as fallback, or percent formatting. When the pattern carries a bracketed
 * color token, CellCustomStyle picks the section in use and its color becomes the style string.
 * getCellNumberFormat instead finds a field id by sheet, row and column in a template XML.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Resources;
using CLDBCommon;
using System.Globalization;
using System.Drawing;
using System.Collections;
using System.Text.RegularExpressions;


namespace EsWeb.Utility.ESWebCore
{
    public class ESFormat
    {
        /// <summary>
        /// Bracketed color tokens in Chinese and English. RemoveColor and HasAutos match them with
        /// exact case, so a token such as "[Red]" is neither detected nor stripped.
        /// </summary>
        private string[] m_arrColor;
        /// <summary>
        /// Resource manager used for localized unit words, digit glyphs and the localized AM/PM
        /// text in the date and time helpers.
        /// </summary>
        private ResourceManager rm;
        /// <summary>
        /// Keyed by single field id. Ids listed on the same row share one record instance, so a
        /// change to one record is seen under all of its ids.
        /// </summary>
        private Dictionary<string, ESFormatProp> m_hFormat;

        /// <summary>
        /// Reads every remaining row of the recordset and leaves its cursor at eof. A null or
        /// already-exhausted recordset gives an empty map, and every lookup then falls through to
        /// the unformatted value.
        /// </summary>
        public ESFormat(IESRecordset rs)
        {
            m_arrColor = new string[] { "[黑色]", "[白色]", "[红色]", "[青色]", "[蓝色]", "[黄色]", "[洋红]", "[绿色]", "[black]", "[white]", "[red]", "[cyan]", "[blue]", "[yellow]", "[fuchsia]", "[green]" };
            rm = Resources.res.ResourceManager;
            m_hFormat = new Dictionary<string, ESFormatProp>();

            if (rs == null || rs.eof) return;

            while (!rs.eof)
            {
                string sflds = rs.get_fieldsText("flds", "");
                // Rows with an empty flds value are skipped, not rejected.
                if (!string.IsNullOrEmpty(sflds))
                {
                    ESFormatProp f = new ESFormatProp();
                    f.nf = rs.get_fieldsText("nf", "");
                    f.nfl = rs.get_fieldsText("nfl", "");
                    f.t = rs.get_fieldsInt("t", 0);
                    f.d = rs.get_fieldsInt("d", 0);
                    f.c = rs.get_fieldsInt("c", 0);
                    f.m = rs.get_fieldsText("m", "");
                    f.s = rs.get_fieldsText("s", "");

                    // Ids are split on commas with no trimming, so "a, b" registers "a" and " b".
                    // An empty entry, as in "a,,b", registers the empty id.
                    string[] arr = sflds.Split(',');
                    foreach (string fld in arr)
                    {
                        // When a later row lists the same id, it replaces the earlier record: the
                        // last one wins.
                        if (m_hFormat.ContainsKey(fld))
                            m_hFormat[fld] = f;
                        else
                            m_hFormat.Add(fld, f);
                    }
                }
                // Advance in both branches; putting this inside the if would loop forever on a row
                // with empty flds.
                rs.MoveNext();
            }
        }

        /// <summary>
        /// Same loading rules as the recordset constructor, read from the attributes of each child
        /// element instead of from columns.
        /// </summary>
        public ESFormat(XmlElement stsRoot)
        {
            m_arrColor = new string[] { "[黑色]", "[白色]", "[红色]", "[青色]", "[蓝色]", "[黄色]", "[洋红]", "[绿色]", "[black]", "[white]", "[red]", "[cyan]", "[blue]", "[yellow]", "[fuchsia]", "[green]" };
            rm = Resources.res.ResourceManager;
            m_hFormat = new Dictionary<string, ESFormatProp>();

            if (stsRoot == null || stsRoot.ChildNodes.Count == 0) return;

            // foreach casts every child to XmlElement, so stsRoot must hold only element children.
            // A comment or text node among them throws InvalidCastException.
            foreach (XmlElement xt in stsRoot.ChildNodes)
            {
                if (!string.IsNullOrEmpty(xt.GetAttribute("flds")))
                {
                    ESFormatProp f = new ESFormatProp();
                    f.nf = Pubfunc.getNodeAttr(xt, "nf", "");
                    f.nfl = Pubfunc.getNodeAttr(xt, "nfl", "");
                    f.t = Pubfunc.getNodeAttr(xt, "t", 0);
                    f.d = Pubfunc.getNodeAttr(xt, "d", 0);
                    f.c = Pubfunc.getNodeAttr(xt, "c", 0);
                    f.m = Pubfunc.getNodeAttr(xt, "m", "");
                    f.s = Pubfunc.getNodeAttr(xt, "s", "");

                    string[] arr = xt.GetAttribute("flds").Split(',');
                    foreach (string fld in arr)
                    {
                        if (m_hFormat.ContainsKey(fld))
                            m_hFormat[fld] = f;
                        else
                            m_hFormat.Add(fld, f);
                    }
                }
            }
        }

        /// <summary>
        /// 根据表格tp文件格式化        
        /// </summary>
        /// <param name="tpRoot"></param>
        /// <param name="sh"></param>
        /// <param name="r"></param>
        /// <param name="c"></param>
        /// <param name="numberFormatLocal"></param>
        /// <returns></returns>
        public string getCellNumberFormat(XmlElement tpRoot, int sh, long r, long c, ref string numberFormatLocal)
        {
            // Both outputs are reset first, so a cell with no matching range gets "" for the
            // pattern and for the return value.
            numberFormatLocal = "";
            string sFldId = "";

            XmlElement e = (tpRoot);
            // Selects the first ts/t/f element on sheet sh whose inclusive ranges r1..r2 and
            // c1..c2 contain the cell. For r=5, c=3 an element with r1=1, r2=10, c1=2, c2=4
            // matches, and its "i" attribute becomes the field id.
            XmlElement xt = (XmlElement)e.SelectSingleNode("ts/t/f[@sh='" + sh + "' and @r1<=" + r + " and @r2>=" + r + " and @c1<=" + c + " and @c2>=" + c + "]");
            if (xt != null)
                sFldId = xt.GetAttribute("i");

            // With no matching element the lookup uses the empty id. That key exists only if some
            // flds list had an empty entry.
            if (m_hFormat.ContainsKey(sFldId))
            {
                numberFormatLocal = m_hFormat[sFldId].nfl;
                return m_hFormat[sFldId].nf;
            }
            return "";
        }

        /// <summary>
        /// 获取单元格对应字段格式化值.
        /// </summary>
        /// <param name="sFldId"></param>
        /// <param name="sV"></param>
        /// <param name="sTxt"></param>
        /// <param name="style"></param>
        /// <returns></returns>
        public bool getValByStyle(string sFldId, ref string sV, ref string sTxt, ref string style)
        {
            // The style is cleared up front, so callers see "" whenever no color is resolved.
            style = "";
            bool bRet = false;
            // sTxt starts as the raw value, so an unknown field, or a FormatVal branch that does
            // nothing, hands back the input unchanged.
            sTxt = sV;
            if (m_hFormat.ContainsKey(sFldId))
            {
                //取得该数值对应的文本，放入sTxt中
                FormatVal(m_hFormat[sFldId], sV, ref sTxt);

                #region 格式为custom，即千分化、科学计数法等内容时，处理前景背景文字样式
                int trgb = 0;
                // Only patterns that contain a color token go through the section parser. Without
                // one, trgb stays 0 and no style is emitted.
                if (HasAutos(sFldId))
                {
                    Hashtable htResult = null;
                    string sNumber = "";

                    CellCustomStyle oTest = new CellCustomStyle();
                    // TransForm fills htResult. Its "used" entry names the pattern section that
                    // applies to this value, and "color"+used holds that section's color token, if
                    // it has one.
                    oTest.TransForm(sV, m_hFormat[sFldId].nfl, ref htResult, ref sNumber);

                    if (htResult != null && htResult.ContainsKey("used"))
                    {
                        string sUsed = htResult["used"].ToString();
                        if (htResult.ContainsKey("color" + sUsed))
                        {
                            string colorStr = htResult["color" + sUsed].ToString();

                            // Lower-casing lets "[Red]" or "[RED]" match here, even though
                            // HasAutos only fired on an exact-case token elsewhere in the pattern.
                            // The Chinese tokens are unaffected by ToLower.
                            switch (colorStr.ToLower())
                            {
                                case "[黑色]":
                                case "[black]":
                                    // ToArgb includes the 0xFF alpha byte, so even black gives a
                                    // non-zero value and passes the trgb != 0 test below. Only an
                                    // unrecognized token leaves trgb at 0.
                                    trgb = Color.Black.ToArgb();
                                    break;
                                case "[白色]":
                                case "[white]":
                                    trgb = Color.White.ToArgb();
                                    break;
                                case "[红色]":
                                case "[red]":
                                    trgb = Color.Red.ToArgb();
                                    break;
                                case "[青色]":
                                case "[cyan]":
                                    trgb = Color.Cyan.ToArgb();
                                    break;
                                case "[蓝色]":
                                case "[blue]":
                                    trgb = Color.Blue.ToArgb();
                                    break;
                                case "[黄色]":
                                case "[yellow]":
                                    trgb = Color.Yellow.ToArgb();
                                    break;
                                case "[洋红]":
                                case "[fuchsia]":
                                    trgb = Color.Fuchsia.ToArgb();
                                    break;
                                case "[绿色]":
                                case "[green]":
                                    trgb = Color.Green.ToArgb();
                                    break;
                            }
                        }
                    }
                }
                #endregion

                if (trgb != 0)
                {
                    // Util.ToRgbString receives the ARGB integer as decimal text.
                    style = "textcolor:" + Util.ToRgbString(trgb.ToString());
                }
                bRet = true;
            }

            if (!bRet)
            {
                // Only an unknown field reaches this point. A numeric string with an uppercase "E"
                // after its first character is parsed and rounded to 15 decimals, e.g. "1.23E+3"
                // becomes 1230 and is written back to both sV and sTxt as "1230".
                if (VBFuncs.IsNumeric(sV) && sV.IndexOf("E") > 0)
                {
                    //没找到格式的科学计数法的原始文本处理
                    sV = System.Math.Round(double.Parse(sV), 15).ToString();
                    sTxt = sV;
                }
            }

            return bRet;
        }

        /// <summary>
        /// Strips every exact-case color token from the pattern so it can be used as a plain
        /// format. Null or empty input is returned as is.
        /// </summary>
        private string RemoveColor(string nfl)
        {
            if (string.IsNullOrEmpty(nfl))
                return nfl;

            for (int a = 0; a < m_arrColor.Length; a++)
            {
                if (nfl.IndexOf(m_arrColor[a]) > -1)
                    nfl = nfl.Replace(m_arrColor[a], "");
            }
            return nfl;
        }

        /// <summary>
        /// True only when the field is known and its pattern contains at least one exact-case color
        /// token. getValByStyle uses it to decide whether to resolve a text color.
        /// </summary>
        public bool HasAutos(string sFldId)
        {
            if (m_hFormat == null || !m_hFormat.ContainsKey(sFldId))
                return false;

            string sNfl = m_hFormat[sFldId].nfl;
            for (int a = 0; a < m_arrColor.Length; a++)
            {
                if (sNfl.IndexOf(m_arrColor[a]) > -1)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Returns the record's t value, which FormatVal uses to select its branch. Unknown ids
        /// give 0.
        /// </summary>
        public int getValFormat(string sFldId)
        {
            int it = 0;
            if (m_hFormat.ContainsKey(sFldId))
            {
                it = m_hFormat[sFldId].t;
            }
            return it;
        }

        /// <summary>
        /// 数字格式化
        /// </summary>
        /// <param name="x"></param>
        /// <param name="sV"></param>
        /// <returns></returns>
        private string myFormatNumber(ESFormatProp x, string sV)
        {
            double d;
            // A value that does not parse as a double is returned untouched.
            if (!double.TryParse(sV, out d)) return sV;

            int digits = 0;
            int b = 0;
            string n = "";
            // d is used as the decimal count, c as a switch for group separators, and m as a
            // prefix. Math.Round throws for a digit count outside 0 to 15, and GetCustumFormat's
            // catch does not cover this fallback.
            digits = x.d;
            b = x.c;
            n = x.m;
            d = Math.Round(d, digits);

            // With c == 1 the standard "N" format adds group separators; otherwise "F" gives plain
            // fixed-point. For "1234.567" with d=2: "N2" gives "1,234.57" and "F2" gives "1234.57"
            // (separators follow the current culture). Any non-empty m is prepended to that text.
            string s = ((b == 1) ? "N" : "F") + digits;

            string sTxt = d.ToString(s);
            if (!string.IsNullOrEmpty(n))
                sTxt = n + sTxt;

            return sTxt;
        }

        /// <summary>
        /// 自定义日期时间格式
        /// </summary>
        /// <param name="s"></param>
        /// <param name="sNfl"></param>
        /// <param name="sV"></param>
        /// <returns></returns>
        private string myFormatDateTime(string s, string sNfl, string sV)
        {
            DateTime dt;
            // Unparseable input yields an empty string, not the raw value.
            if (!DateTime.TryParse(sV, out dt)) return string.Empty;
            string s1 = "";

            // Date subtypes turn every lowercase "m" into "M", so minutes in those patterns read
            // as months. d10, d11 and d23 rebuild their "h:MM" time part below for this reason.
            if (s.StartsWith("d"))
                sNfl = sNfl.Replace("m", "M");

            switch (s)
            {
                // d1 to d3 build the text from getDbnum1 digit text plus unit words from
                // resources. The year is written digit by digit, while month and day are written
                // with place units.
                case "d1":
                    s1 = getDbnum1(dt.Year, false) + VBFuncs.GetString(rm, "R84025", "年") + getDbnum1ForDateTime(dt.Month, false) + VBFuncs.GetString(rm, "R84026", "月") +
                        getDbnum1ForDateTime(dt.Day, false) + VBFuncs.GetString(rm, "R84027", "日");
                    break;
                case "d2":
                    s1 = getDbnum1(dt.Year, false) + VBFuncs.GetString(rm, "R80049", "年") + getDbnum1ForDateTime(dt.Month, false) + VBFuncs.GetString(rm, "R84026", "月");
                    break;
                case "d3":
                    s1 = getDbnum1ForDateTime(dt.Month, false) + VBFuncs.GetString(rm, "R84026", "月") + getDbnum1ForDateTime(dt.Day, false) + VBFuncs.GetString(rm, "R84027", "日");
                    break;
                case "d4":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d5":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d6":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d7":
                    // "dddd" is the full weekday name in the current culture.
                    s1 = dt.ToString("dddd");
                    break;
                case "d8":
                    // Drops the first character of the abbreviated weekday name.
                    s1 = dt.ToString("ddd").Substring(1);
                    break;
                case "d9":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d10":
                    // After the earlier m-to-M change, "h:mm AM/PM" now reads "h:MM AM/PM". This
                    // restores minutes and maps AM/PM to the .NET "tt" designator.
                    sNfl = sNfl.Replace("h:MM AM/PM", "h:mm tt");
                    s1 = dt.ToString(sNfl);
                    break;
                case "d11":
                    // Turns the 12-hour "h" into 24-hour "H" and restores the minute specifier
                    // broken by the m-to-M change.
                    sNfl = sNfl.Replace("h:MM", "H:mm");
                    s1 = dt.ToString(sNfl);
                    break;
                case "d12":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d13":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d14":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d15":
                    s1 = dt.ToString(sNfl);
                    break;
                case "d16":
                case "d17":
                case "d18":
                case "d19":
                case "d20":
                case "d21":
                case "d22":

                    // These subtypes always use English names for months and days, whatever the
                    // current culture is.
                    s1 = dt.ToString(sNfl, CultureInfo.GetCultureInfo("en"));
                    break;
                case "d23":
                    sNfl = sNfl.Replace("h:MM", "H:mm");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t1":
                    // Every "h" becomes "H", so the pattern shows the 24-hour clock.
                    sNfl = sNfl.Replace("h", "H");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t2":
                    // The pattern's "AM/PM" text is turned into the .NET designator "tt", so the
                    // 12-hour hour gets a culture-specific suffix.
                    sNfl = sNfl.Replace("AM/PM", "tt");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t3":
                    sNfl = sNfl.Replace("h", "H");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t4":
                    sNfl = sNfl.Replace("AM/PM", "tt");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t5":
                    sNfl = sNfl.Replace("h", "H");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t6":
                    sNfl = sNfl.Replace("h", "H");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t7":
                    // The localized AM/PM text is taken from resources and replaced by "tt", so
                    // the match depends on the resource culture.
                    sNfl = sNfl.Replace(VBFuncs.GetString(rm, "R84257", "上午/下午"), "tt");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t8":
                    sNfl = sNfl.Replace(VBFuncs.GetString(rm, "R84257", "上午/下午"), "tt");
                    s1 = dt.ToString(sNfl);
                    break;
                case "t9":
                    // Hour and minute are both converted with place units. For 14:05 the hour is
                    // built as digit one, ten, digit four, and the leading digit one is then
                    // dropped by getDbnum1.
                    s1 = getDbnum1(dt.Hour, true) + VBFuncs.GetString(rm, "R84028", "时") + getDbnum1(dt.Minute, true) + VBFuncs.GetString(rm, "R84029", "分");
                    break;
                case "t10":
                    // "%h" forces the single-letter custom specifier, giving the 12-hour hour
                    // without padding, e.g. 14:30 gives 2. A bare "h" would be read as a standard
                    // format string instead.
                    s1 = dt.ToString("tt") + getDbnum1(int.Parse(dt.ToString("%h")), true) + VBFuncs.GetString(rm, "R84028", "时") + getDbnum1(dt.Minute, true) + VBFuncs.GetString(rm, "R84029", "分");
                    break;
                default:
                    // Unknown subtypes fall back to the culture's short date.
                    s1 = dt.ToString("d");
                    break;
            }
            return s1;
        }

        /// <summary>
        /// 数字转中文大写
        /// </summary>
        /// <param name="v"></param>
        /// <param name="hasUnit"></param>
        /// <returns></returns>
        private string getDbnum1(int v, bool hasUnit)
        {
           // Digit text for 0 to 9 comes from ten consecutive resource keys, so nx[d] is the text
           // for digit d.
           string[] nx = new string[10];
           for (int i = 0; i <= 9; i++)
           {
               nx[i] = rm.GetString("R84" + (284 + i));
           }

            // Place units indexed by power of ten: none, tens, hundreds, thousands.
            string[] nt = new string[] { "", VBFuncs.GetString(rm, "R84294", "十"), VBFuncs.GetString(rm, "R84295", "百"), VBFuncs.GetString(rm, "R84296", "千") };

            // The sign is discarded, and 0 returns the zero-digit text on its own.
            v = Math.Abs(v);
            if (v == 0)
            {
                return nx[0];
            }

            string digit = v.ToString();
            int iLen = digit.Length;
            // Numbers with more than four digits are returned as plain Arabic digits, since nt has
            // no unit beyond thousands.
            if (iLen > 4)
            {
                return digit;
            }
            string r = "";

            // Each digit is followed by the unit for its position when hasUnit is set. For 25 this
            // gives digit two, tens unit, digit five, and the empty unit for the last place.
            for (int i = 0; i < digit.Length; i++)
            {
                r += nx[int.Parse(digit[i].ToString())];
                if (hasUnit)
                    r += nt[iLen - 1 - i];
            }

            // A leading one-ten pair loses its first character, so 12 reads as ten then two. With
            // hasUnit false this never fires, because the digit one is then followed by another
            // digit, not by the tens unit.
            if (r.StartsWith(nx[1] + nt[1])) r = r.Substring(1);

            return r;
        }

        /// <summary>
        /// year=true gives plain digit-by-digit text. Otherwise units are added and trailing
        /// zero-digit characters are trimmed, so 20 becomes digit two plus tens unit, not digit
        /// two, tens unit, zero.
        /// </summary>
        private string getDbnum1ForDateTime(int value, bool year)
        {
            if (year)
                return getDbnum1(value, false);
            else
                return getDbnum1(value, true).TrimEnd(getDbnum1(0, false)[0]);
        }

        /// <summary>
        /// Renders one pattern token taken from GetCustumFormat for the given time. Month and day
        /// names default to en-us, and unknown tokens give an empty string.
        /// </summary>
        private string GetDateTimePart(DateTime time, string fmt, CultureInfo ci = null)
        {
            if (ci == null)
                ci = new CultureInfo("en-us");

            switch (fmt)
            {
                case "yyyy":
                case "yy":
                case "mm":
                case "dd":
                case "ss":
                case "MM":
                    // "mm" passes through as .NET minutes. GetCustumFormat has already upper-cased
                    // month uses of it to "MM".
                    return time.ToString(fmt);
                case "hh":
                    // Upper-casing gives "HH", the two-digit 24-hour hour. GetCustumFormat
                    // converts it to 12-hour afterwards when an AM/PM token is present.
                    return time.ToString(fmt.ToUpper());
                case "h":
                case "m":
                case "s":
                case "d":
                case "M":
                    // Single-letter tokens are doubled before formatting, because a one-character
                    // string would be taken as a standard format. Parsing the result as int drops
                    // the leading zero: 09:05 with "m" gives "05" and then "5". The "h" token uses
                    // the 24-hour "HH".
                    int value = int.Parse(time.ToString(fmt == "h" ? "HH" : fmt + fmt));
                    return value.ToString();
                case "ddd":
                case "dddd":
                    return time.ToString(fmt, ci);
                case "mmmmm":
                    // Five m's give the first letter of the month name, e.g. "J" for January.
                    return time.ToString(fmt.ToUpper(), ci).Substring(0, 1);
                case "mmmm":
                case "mmm":
                    return time.ToString(fmt.ToUpper(), ci);
                case ".000":
                case ".00":
                case ".0":
                    // The fraction of a second is formatted with the token itself as the pattern:
                    // 250 ms with ".00" gives ".25".
                    double tenth = time.Millisecond / 1000.0;
                    return tenth.ToString(fmt);
                case "aaaa":
                    // "aaaa" and "aaa" become "dddd" and "ddd", giving day names in the resource
                    // culture, not en-us.
                    return time.ToString(fmt.Replace("a", "d"), Resources.res.Culture);
                case "aaa":
                    return time.ToString(fmt.Replace("a", "d"), Resources.res.Culture);
                case "AM/PM":
                case "A/P":
                case "am/pm":
                case "a/p":
                    // The token's own text supplies the designator: the part before "/" for hours
                    // 0 to 11, the part after it otherwise. For example, "A/P" at 15:00 gives "P".
                    return fmt.Split('/')[time.Hour < 12 ? 0 : 1];
                default:
                    if (fmt == VBFuncs.GetString(rm, "R84257", "上午/下午"))
                        return fmt.Split('/')[time.Hour < 12 ? 0 : 1];
                    return string.Empty;
            }
        }

        /// <summary>
        /// 自定义短日期格式 格式化
        /// </summary>
        /// <param name="txt"></param>
        /// <param name="fmt"></param>
        /// <param name="x"></param>
        /// <returns></returns>
        private string GetCustumFormat(string txt, string fmt, ESFormatProp x)
        {
            string sTxt = "";
            try
            {
                // A pattern starting with "@" is a text template: every "@" is replaced by the
                // value, so "@ kg" with "5" gives "5 kg".
                if (fmt.StartsWith("@"))
                {
                    sTxt = fmt.Replace("@", txt);
                }
                else
                {
                    if (VBFuncs.IsDate(txt))
                    {
                        //[DBNum1]表示转换为中文大写的日期格式
                        int iDbnum = 0;
                        // A leading [DBNumN] tag sets iDbnum. Only N=1 changes the output, further
                        // down.
                        Match mt = Regex.Match(fmt, @"^\[DBNum(\d+)\]");
                        if (mt.Success)
                            iDbnum = int.Parse(mt.Result("$1"));

                        #region 这里开始自定义的处理方式
                        //1.首先将格式中匹配"!."、"[.*?]"和引号内的区段用空格替换，避免其中的字母被误匹配
                        //2.再将其中的yyyy、mm、dd、hh、ss之类的单独字符串替换成{0}、{1}...,再用format来替换
                        //3.最后替换其中的"AM/PM"、上午/下午
                        //替换必须从长到短，也即先替换yyyy的,最后再替换y

                        string charFmt = fmt;

                        //将转义字符区段，用"  （2个空格)"替换
                        fmt = Regex.Replace(fmt, @"\!.", "  ");
                        // The escape replacement keeps the string length, so fmtChars, colorFmt
                        // and charFmt stay index-aligned for every splice below.
                        char[] fmtChars = fmt.ToCharArray();

                        //将中括号内的字符串区段，用空格替换
                        foreach (Match objTmp in Regex.Matches(fmt, @"\[.*?\]"))
                        {
                            for (int i = objTmp.Index; i <= objTmp.Index + objTmp.Length - 1; i++)
                            {
                                fmtChars[i] = ' ';
                            }
                        }

                        //将双引号内的字符串区段，用空格替换
                        foreach (Match objTmp in Regex.Matches(fmt, "(\".*?\")"))
                        {
                            for (int i = objTmp.Index; i <= objTmp.Index + objTmp.Length - 1; i++)
                            {
                                fmtChars[i] = ' ';
                            }
                        }

                        // colorFmt is the masked copy used to find tokens. charFmt still holds the
                        // original quoted, bracketed and escaped text, to be spliced at the same
                        // indices.
                        string colorFmt = string.Join("", fmtChars);

                        //格式化后的日期值,如"2003-08-19 13:02:00"
                        DateTime dt = DateTime.Parse(txt);

                        //输入日期字符串中，需要替换的格式列表
                        //切忌顺序不能随便调换，替换必须从长到短 如m是最短的,yyyy是被候选替换的最长的
                        string[] arrFmt = new string[] { "am/pm", "mmmmm", "mmmm", "mmm", "mm", "m", "ss", "s", "dddd", "ddd", "dd", "d", "yyyy", "yy", "hh", "h", "ss", "s",
                        ".000", ".00", ".0", "aaaa", "aaa", "上午/下午", "AM/PM", "A/P", "a/p", "MM", "M"};

                        string t = colorFmt;
                        // Token start positions are kept in sorted order, so the month/minute pass
                        // below can look at each token's neighbors in reading order.
                        SortedList<int, string> dicItems = new SortedList<int, string>();

                        foreach (string str in arrFmt)
                        {
                            if (t.Contains(str))
                            {
                                while (t.Contains(str))
                                {
                                    int nStart = t.IndexOf(str);
                                    int nEnd = nStart + str.Length;
                                    // Each match is blanked in t before the next search. Shorter
                                    // tokens listed later, such as "m" inside "mmm" or "d" inside
                                    // "dd", cannot match inside a longer one already taken. This
                                    // is why arrFmt must stay ordered longest first.
                                    t = t.Substring(0, nStart) + "".PadLeft(str.Length, ' ') + t.Substring(nEnd);
                                    dicItems.Add(nStart, str);
                                }
                            }
                        }


                        int[] pos = new int[dicItems.Keys.Count];
                        dicItems.Keys.CopyTo(pos, 0);
                        for (int i = 0; i <= pos.Length - 1; i++)
                        {
                            //要求mm的问题,月和分的处理
                            if (dicItems[pos[i]]== "mm" || dicItems[pos[i]] == "m")
                            {
                                string str = dicItems[pos[i]].ToUpper();

                                // An "m" or "mm" is a month ("M"/"MM") unless it directly follows
                                // an hour token or directly precedes a seconds or fraction token.
                                // In "yyyy-mm-dd hh:mm:ss" the first "mm" becomes "MM" and the
                                // second stays minutes.
                                if (i > 0 && (dicItems[pos[i - 1]] == "hh" || dicItems[pos[i - 1]] == "h"))
                                {
                                    str = str.ToLower();
                                }
                                if (i < pos.Length - 1)
                                {
                                    if (dicItems[pos[i + 1]] == "ss" || dicItems[pos[i + 1]] == "s" || dicItems[pos[i + 1]] == ".0" || dicItems[pos[i + 1]] == ".00" || dicItems[pos[i + 1]] == ".000")
                                    {
                                        str = str.ToLower();
                                    }
                                }
                                // The replacement has the same length as the token, so the
                                // positions stored in dicItems remain valid.
                                colorFmt = colorFmt.Substring(0, pos[i]) + str + colorFmt.Substring(pos[i] + dicItems[pos[i]].Length);
                            }
                        }

                        Dictionary<string, string> dicResult = new Dictionary<string, string>();
                        int p1 = 0;

                        // 格式段,{1}
                        foreach (string str in arrFmt)
                        {
                            // Tokens are matched in colorFmt, so letters inside quotes, brackets
                            // or escapes are never replaced. Each distinct token gets the next
                            // index p1, and all of its occurrences share it.
                            if (colorFmt.Contains(str))
                            {
                                dicResult.Add(str, "");
                                //将其替换为{p1}的格式
                                while (colorFmt.Contains(str))
                                {
                                    int p1Pos1 = colorFmt.IndexOf(str);
                                    int p1Pos2 = p1Pos1 + str.Length;
                                    colorFmt = colorFmt.Substring(0, p1Pos1) + "{" + p1 + "}" + colorFmt.Substring(p1Pos2);
                                    // The same splice is applied to charFmt at the same index.
                                    // Both strings change length identically, so they stay aligned
                                    // as placeholders of different lengths are inserted.
                                    charFmt = charFmt.Substring(0, p1Pos1) + "{" + p1 + "}" + charFmt.Substring(p1Pos2);
                                }
                                ++p1;
                            }
                        }

                        string[] arr = new string[dicResult.Keys.Count];
                        dicResult.Keys.CopyTo(arr, 0);
                        foreach (string xx in arr)
                        {
                            // Each distinct token is rendered once. Repeated occurrences reuse the
                            // value through the shared placeholder.
                            dicResult[xx] = this.GetDateTimePart(dt, xx);
                        }

                        //在结尾添加上午/下午的功能
                        if (dicResult.ContainsKey(VBFuncs.GetString(rm, "R84257", "上午/下午")) || dicResult.ContainsKey("AM/PM") || dicResult.ContainsKey("am/pm") || dicResult.ContainsKey("A/P") || dicResult.ContainsKey("a/p"))
                        {
                            // (H+11)%12+1 maps 24-hour to 12-hour: 0 becomes 12, 12 stays 12, 13
                            // becomes 1, 23 becomes 11.
                            if (dicResult.ContainsKey("hh"))
                                dicResult["hh"] = ((int.Parse(dicResult["hh"]) + 11) % 12 + 1).ToString("00");
                            if (dicResult.ContainsKey("h"))
                                dicResult["h"] = ((int.Parse(dicResult["h"]) + 11) % 12 + 1).ToString();
                        }

                        //如果iDbnum==1，则表示要转换为中文短日期格式：如2004-2-10转换为[二○○四]]年[二]月[十]日      如：二○○四年二月十日
                        if (iDbnum == 1)
                        {
                            foreach (string key in arr)
                            {
                                // Only numeric parts are converted. "yyyy" is written digit by
                                // digit and every other number gets place units, so names from
                                // "mmm" or "ddd" pass through unchanged.
                                if (VBFuncs.IsNumeric(dicResult[key]))
                                    dicResult[key] = getDbnum1ForDateTime(int.Parse(dicResult[key]), key == "yyyy");
                            }
                        }

                        //格式替换的数组
                        string[] arrResult = new string[dicResult.Values.Count];
                        // The array is built from the Values order of dicResult and fed to
                        // string.Format, so this relies on that order matching the p1 index given
                        // to each key when it was added.
                        dicResult.Values.CopyTo(arrResult, 0);
                        // A literal "{" or "}" in the pattern makes string.Format throw. The outer
                        // catch then returns the raw value.
                        charFmt = string.Format(charFmt, arrResult);


                        #region 去除转义符、引号和中括号内容
                        // The escape matches are taken before they are blanked, so their indices
                        // can be used to restore the escaped characters afterwards.
                        MatchCollection mcp = Regex.Matches(charFmt, @"\!.");
                        charFmt = Regex.Replace(charFmt, @"\!.", "  ");

                        char[] chs = charFmt.ToCharArray();
                        for (int n = 0; n <= chs.Length - 1; n++)
                        {
                            if (chs[n] == '"')
                            {
                                // Quote characters are marked for deletion, but the text between
                                // them is kept as literal output.
                                chs[n] = '\0';
                            }
                        }

                        //中括号对应的内容也要去除
                        foreach (Match mc in Regex.Matches(charFmt, @"\[.*?\]"))
                        {
                            for (int i = mc.Index; i <= mc.Index + mc.Length - 1; i++)
                            {
                                // Bracketed sections, such as [DBNum1] or color tokens, are
                                // deleted completely from the result.
                                chs[i] = '\0';
                            }
                        }
                        foreach (Match mc in mcp)
                        {
                            // Each two-character escape "!x" becomes the single literal character
                            // x. The "!" slot is overwritten and the following slot is dropped.
                            chs[mc.Index] = mc.Value[1];
                            chs[mc.Index + 1] = '\0';
                        }
                        charFmt = "";
                        for (int n = 0; n <= chs.Length - 1; n++)
                        {
                            if (chs[n] != '\0')
                            {
                                charFmt = charFmt + chs[n];
                            }
                        }
                        #endregion
                        return charFmt;
                        #endregion
                    }
                    else if (VBFuncs.IsNumeric(txt))
                    {
                        try
                        {
                            // Numeric text goes to Number.numberFormat. If it throws,
                            // myFormatNumber formats with the record's own d, c and m values
                            // instead of the pattern.
                            return Number.numberFormat(txt, fmt);
                        }
                        catch (Exception)
                        {
                            //当遇到 [红色]#,##0.00;[绿色]-#,##0.00 这样的格式时，可能会出现异常；此处直接按照#,##0.000的格式处理格式化即可
                            return myFormatNumber(x, txt);
                        }
                    }
                    else
                    {
                        // Neither a date nor a number: the value is shown unchanged.
                        sTxt = txt;
                    }
                }
            }
            catch (Exception)
            {
                // Any failure while building a custom result falls back to the raw value.
                sTxt = txt;
            }
            return sTxt;
        }

        /// <summary>
        /// 格式化 重要方法
        /// </summary>
        /// <param name="x"></param>
        /// <param name="sV"></param>
        /// <param name="sTxt"></param>
        private void FormatVal(ESFormatProp x, string sV, ref string sTxt)
        {
            //sTxt存放格式化后的文本
            int ft = x.t;
            // The pattern is stripped of color tokens before use. The color is handled separately
            // in getValByStyle.
            string nfl = x.nfl;
            nfl = RemoveColor(nfl);
            // A t of 0 with a non-empty pattern means a custom pattern. t 0 with an empty pattern,
            // or any t other than 1, 2 or 3, leaves sTxt as the caller set it.
            if (ft == 0 && !string.IsNullOrEmpty(nfl))
            {
                try
                {
                    sTxt = GetCustumFormat(sV, nfl, x);
                }
                catch (Exception)
                {
                    //出现报错不要紧，继续执行
                    return;
                }
            }
            else switch (ft)
                {
                    // The subtype string in s picks the date/time layout in myFormatDateTime. A
                    // plain number with subtype "d7" is passed to VBFuncs.WeekdayName instead.
                    case 3:
                        {
                            string subtype = x.s;
                            if (VBFuncs.IsDate(sV))
                            {
                                sTxt = myFormatDateTime(subtype, nfl, sV);
                            }
                            else if (VBFuncs.IsNumeric(sV) && subtype == "d7")
                            {
                                sTxt = VBFuncs.WeekdayName(int.Parse(sV));
                            }
                            else
                            {
                                sTxt = sV;
                            }
                        }
                        break;
                    case 1:
                        {
                            if (VBFuncs.IsNumeric(sV))
                                try
                                {
                                    // Number.numberFormat uses the stripped pattern. If it throws,
                                    // the value is formatted from the record's digit, separator
                                    // and prefix values.
                                    sTxt = Number.numberFormat(sV, nfl);
                                }
                                catch (Exception)
                                {
                                    sTxt = myFormatNumber(x, sV);
                                }
                            else
                                sTxt = sV;
                        }
                        break;
                    // The "p" format multiplies by 100 and adds the culture's percent sign:
                    // "0.1234" with d=1 gives about "12.3 %". Non-numeric values keep their raw
                    // text.
                    case 2:
                        if (VBFuncs.IsNumeric(sV))
                        {
                            int digit = 0;

                            digit = x.d;

                            sTxt = double.Parse(sV).ToString("p" + digit);
                        }
                        break;
                }
        }

        /// <summary>
        /// Copies the record's t, nfl and s into the ref arguments. For an unknown id they keep
        /// whatever values the caller passed in.
        /// </summary>
        public void getStyle(string sFldId, ref int iT, ref string sNfl, ref string s)
        {
            if (m_hFormat.ContainsKey(sFldId))
            {
                ESFormatProp x = m_hFormat[sFldId];
                iT = x.t;
                sNfl = x.nfl;
                s = x.s;
            }
        }
    }
}
