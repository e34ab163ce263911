/*
 * Turns a value string into display text by following a custom number or date format code. Format
 * picks a path: a format starting with "@" is used as a template, date values go through token
 * masking and numbering, and numeric values go to Get_StringWithNumberic. The date path blanks out
 * literals, finds the date tokens and decides whether each "m" means month or minute. It then
 * rewrites the format into a composite "{n}" pattern and fills each slot through
 * Get_StringWithDate, with optional Chinese numerals. The numeric path picks a section by sign,
 * and GetFormatResult_Number works out scaling, padding, grouping, literal dots and scientific
 * notation before GetFormatResult_Num merges the digits into the pattern. Any exception inside
 * Format returns the input unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Collections;
namespace CLESCore
{
    public class ESCustomFormat
    {
        /// <summary>
        /// 将输入字符串，按照自定义格式代码转换成显示格式
        /// </summary>
        /// <param name="strValue">输入字符串</param>
        /// <param name="strFormat">自定义格式</param>
        /// <returns></returns>
        internal static string Format(string strValue, string strFormat)
        {
            // Any exception raised on either path is caught below, and the input is then returned
            // unformatted.
            try
            {
                if (string.IsNullOrEmpty(strFormat))
                {
                    return strValue;
                }
                if(strFormat.StartsWith("@"))
                {
                    // Every "@" is replaced by the whole value, so "@@" with "ab" gives "abab";
                    // all other characters of the format are kept literally.
                    return strFormat.Replace("@", strValue);
                }
                if (Pubfunc.IsDate(strValue))
                {
                    int iDBNum = 0;
                    // A leading "[DBNum1]" turns on Chinese numerals further down; other DBNum
                    // numbers are read but only 1 changes the output.
                    Match REG = Regex.Match(strFormat, @"^\[DBNum(\d+)\]");
                    if (REG.Success)
                    {
                        iDBNum = int.Parse(REG.Result("$1"));
                    }

                    // This copy keeps the literal text, quotes and brackets. It gets the same
                    // placeholder edits as strFormat, so the final composite format still contains
                    // the literals.
                    string strFormat_Local = strFormat; 
                    // Escapes "!x", and the bracket and quoted sections below, are overwritten
                    // with the same number of spaces. Letters inside literals, such as the "m" in
                    // "[DBNum1]", are then not taken as date codes, and every index still lines up
                    // with strFormat_Local.
                    strFormat = Regex.Replace(strFormat, @"\!.", "  ");
                    char[] strFormatAry = strFormat.ToCharArray();
                    foreach (Match m in Regex.Matches(strFormat, @"\[.*?\]"))
                    {
                        for (int i = m.Index; i <= m.Index + m.Length - 1; i++)
                        {
                            strFormatAry[i] = ' ';
                        }
                    }
                    foreach (Match m in Regex.Matches(strFormat, "\".*?\""))
                    {
                        for (int i = m.Index; i <= m.Index + m.Length - 1; i++)
                        {
                            strFormatAry[i] = ' ';
                        }
                    }
                    strFormat = string.Join("", strFormatAry);
                    DateTime objDate = DateTime.Parse(strValue);
                    // Tokens are tried in this order, with longer spellings before their prefixes
                    // (for example "mmmm" before "mm"), so a longer code is claimed and blanked
                    // before a shorter one can match inside it. "ss" and "s" appear twice; by
                    // their second turn every occurrence has already been replaced, so they add
                    // nothing.
                    var Formats = new string[]
                    {
                        "上午/下午", "AM/PM", "am/pm", "A/P", "a/p", 
                        "mmmmm", "mmmm", "mmm", "mm", "m", 
                        "ss", "s", "dddd", "ddd", "dd", "d", 
                        "yyyy", "yy", "hh", "h", "ss", "s",".000",".00",".0",
                        "aaaa", "aaa", 
                        "MM", "M"
                    };
                    string strDateFormat = strFormat;
                    // Maps each token's start index to the token; the indexes are unique because
                    // each found token is blanked before the next search.
                    SortedList<int, string> slFormatPos = new SortedList<int, string>();
                    //格式字符转换为空格
                    foreach (string strFormatKey in Formats)
                    {
                        if (strDateFormat.Contains(strFormatKey))
                        {
                            while (strDateFormat.Contains(strFormatKey))
                            {
                                int iPos = strDateFormat.IndexOf(strFormatKey);
                                int iSpt = iPos + strFormatKey.Length;
                                // Blanking with the same number of spaces keeps every later index
                                // comparable with strFormat.
                                strDateFormat = strDateFormat.Substring(0, iPos) + "".PadLeft(strFormatKey.Length, ' ') + strDateFormat.Substring(iSpt);
                                slFormatPos.Add(iPos, strFormatKey);
                            }
                        }
                    }

                    //格式控制
                    int[] Poss = new int[slFormatPos.Keys.Count]; slFormatPos.Keys.CopyTo(Poss, 0);
                    //mm字符转换为大写分钟格式
                    for (int i = 0; i < Poss.Length; i++)
                    {
                        // A lowercase "m"/"mm" becomes "M"/"MM" (month) unless the token just
                        // before it is an hour code or the token just after it is a seconds or
                        // fraction code, in which case it stays a minute code. For "yyyy/mm/dd"
                        // the "mm" becomes "MM"; in "hh:mm" it stays "mm".
                        if (slFormatPos[Poss[i]] == "mm" || slFormatPos[Poss[i]] == "m")
                        {
                            string formatValue = slFormatPos[Poss[i]].ToUpper();

                            if (i > 0) //分钟前有小时时格式用小写
                            {
                                if (slFormatPos[Poss[i - 1]] == "hh" || slFormatPos[Poss[i - 1]] == "h")
                                {
                                    formatValue = formatValue.ToLower();
                                }
                            }
                            if (i < Poss.Length - 1) //分钟后有秒时格式用小写
                            {
                                if (slFormatPos[Poss[i + 1]] == "ss" || slFormatPos[Poss[i + 1]] == "s" || slFormatPos[Poss[i + 1]] == ".0" || slFormatPos[Poss[i + 1]] == ".00" || slFormatPos[Poss[i + 1]] == ".000")
                                {
                                    formatValue = formatValue.ToLower();
                                }
                            }
                            // The replacement has the same length as the token, so the later
                            // positions in Poss stay valid.
                            strFormat = strFormat.Substring(0, Poss[i]) + formatValue + strFormat.Substring(Poss[i] + slFormatPos[Poss[i]].Length);
                        }
                    }


                    // Keys are the tokens actually present in the format; their rendered text is
                    // filled in further down.
                    Dictionary<string, string> slDateFormat = new Dictionary<string, string>();
                    int iFormatIndex = 0;
                    //将格式替换为序号，如yyyy/mm/dd*替换成{0}/{1}/{2}*
                    foreach (string strFormatKey in Formats)
                    {
                        // Each token found gets the next index, and all of its occurrences become
                        // "{n}". Numbering follows the list order, not the position: "yyyy/MM/dd"
                        // becomes "{1}/{2}/{0}", because "dd" comes before "yyyy" and "MM" in
                        // Formats.
                        if (strFormat.Contains(strFormatKey))
                        {
                            slDateFormat.Add(strFormatKey, "");
                            while (strFormat.Contains(strFormatKey))
                            {
                                int iPos = strFormat.IndexOf(strFormatKey);
                                int iSpt = iPos + strFormatKey.Length;
                                strFormat = strFormat.Substring(0, iPos) + "{" + iFormatIndex + "}" + strFormat.Substring(iSpt);
                                // Both strings are spliced at the same index with the same text,
                                // so they stay aligned even though "{n}" differs in length from
                                // the token.
                                strFormat_Local = strFormat_Local.Substring(0, iPos) + "{" + iFormatIndex + "}" + strFormat_Local.Substring(iSpt);
                            }
                            iFormatIndex++;
                        }
                    }

                    //获取每个格式的结果
                    string[] StrKeys = new string[slDateFormat.Keys.Count]; slDateFormat.Keys.CopyTo(StrKeys, 0);
                    foreach (string Key in StrKeys)
                    {
                        // Each token is rendered once, and string.Format reuses that text for
                        // every occurrence.
                        slDateFormat[Key] = Get_StringWithDate(objDate, Key);
                    }

                    //12小时制时，大于12小时处理
                    if (slDateFormat.ContainsKey("上午/下午") || slDateFormat.ContainsKey("AM/PM") || slDateFormat.ContainsKey("am/pm") || slDateFormat.ContainsKey("A/P") || slDateFormat.ContainsKey("a/p"))
                    {
                        // With an AM/PM marker present, hours map to 1–12, so 15:00 becomes "03"
                        // and noon and midnight give "12".
                        if (slDateFormat.ContainsKey("hh")) { int iHour = int.Parse(slDateFormat["hh"]) % 12; slDateFormat["hh"] = (iHour == 0 ? 12 : iHour).ToString("00"); }
                        if (slDateFormat.ContainsKey("h")) { int iHourH = int.Parse(slDateFormat["h"]) % 12; slDateFormat["h"] = (iHourH == 0 ? 12 : iHourH).ToString(); }
                    }
                    //转换为中文数字
                    if (iDBNum == 1)
                    {
                        foreach (string Key in StrKeys)
                        {
                            // Only numeric renderings are converted, so names and AM/PM markers
                            // pass through unchanged; the year token is spelled digit by digit,
                            // and other numbers are spelled with units.
                            if (Pubfunc.IsNumeric(slDateFormat[Key]))
                            {
                                slDateFormat[Key] = xNum2DBNum(int.Parse(slDateFormat[Key]), Key == "yyyy");
                            }
                        }
                    }
                    // Entry i of Levels fills placeholder {i}, so it has to be the text of the
                    // token that received index i.
                    string[] Levels = new string[slDateFormat.Values.Count];
                    slDateFormat.Values.CopyTo(Levels, 0);
                    //返回结果
                    strValue = string.Format(strFormat_Local, Levels);
                    // Escapes are located before they are blanked. Their second character is put
                    // back at the same index after the quote and bracket removal, so an escaped
                    // quote or bracket survives those steps.
                    MatchCollection MatchChars = Regex.Matches(strValue, @"\!.");
                    strValue = Regex.Replace(strValue, @"\!.", "  ");
                    char[] ResultStr = strValue.ToCharArray();
                    for (int i = 0; i <= ResultStr.Length - 1; i++)
                    {
                        // '\0' marks a character to drop, and the final loop keeps only non-null
                        // characters. Quotes and whole bracket sections such as "[DBNum1]"
                        // disappear from the output.
                        if (ResultStr[i] == '"') ResultStr[i] = '\0';
                    }
                    foreach (Match m in Regex.Matches(strValue, @"\[.*?\]"))
                    {
                        for (int i = m.Index; i <= m.Index + m.Length - 1; i++)
                        {
                            ResultStr[i] = '\0';
                        }
                    }
                    // The escaped character takes the slot of the "!" and its own slot is dropped,
                    // so "!-" becomes "-".
                    foreach (Match m in MatchChars) { ResultStr[m.Index] = m.Value[1]; ResultStr[m.Index + 1] = '\0'; }
                    strValue = "";
                    for (int i = 0; i <= ResultStr.Length - 1; i++)
                    {
                        if (ResultStr[i] != 0)
                        {
                            strValue = strValue + ResultStr[i];
                        }
                    }
                    return strValue;
                }
                else if (Pubfunc.IsNumeric(strValue))
                {
                    // Numbers go through the section logic; values that are neither dates nor
                    // numbers are returned as they are.
                    return Get_StringWithNumberic(strValue, strFormat);
                }
                else
                {
                    return strValue;
                }
            }
            catch (Exception ex) { return strValue; }
        }

        /// <summary>
        /// Renders one date token as text. Names use en-US unless another culture is passed, and an
        /// unknown token yields an empty string.
        /// </summary>
        private static string Get_StringWithDate(DateTime dtDateValue, string strDateFormat, System.Globalization.CultureInfo cultureInfo = null)
        {
            if (cultureInfo == null)
                cultureInfo = new System.Globalization.CultureInfo("en-us");
            switch (strDateFormat)
            {
                case "yyyy":
                case "yy":
                case "mm":
                case "dd":
                case "ss":
                case "MM":
                    // These map directly to .NET custom specifiers: "mm" here is minutes and "MM"
                    // is months, which is why Format fixes the case beforehand.
                    return dtDateValue.ToString(strDateFormat);
                case "hh":
                    // "hh" is rendered as the 24-hour "HH"; Format reduces it to 1–12 only when an
                    // AM/PM marker is present.
                    return dtDateValue.ToString(strDateFormat.ToUpper());
                case "h":
                case "m":
                case "s":
                case "d":
                case "M":
                    //先转格式再转数字解决1位数前面不补0问题
                    int iValue = int.Parse(dtDateValue.ToString(strDateFormat == "h" ? "HH" : strDateFormat + strDateFormat));
                    return iValue.ToString();
                case "ddd":
                case "dddd":
                    return dtDateValue.ToString(strDateFormat, cultureInfo);
                case "mmmmm":
                    // Five m's keep only the first letter of the full month name, for example "M"
                    // for March.
                    return dtDateValue.ToString(strDateFormat.ToUpper(), cultureInfo).Substring(0, 1);
                case "mmmm":
                case "mmm":
                    return dtDateValue.ToString(strDateFormat.ToUpper(), cultureInfo);
                case ".000":
                case ".00":
                case ".0":
                    // Milliseconds become a fraction, and the token itself is used as the format:
                    // 450 ms gives 0.45, which ".00" renders as ".45".
                    double dMs = dtDateValue.Millisecond / 1000.0;
                    return dMs.ToString(strDateFormat);
                case "aaaa":
                    // "aaaa" and "aaa" give the full and the shortest weekday names from the zh-CN
                    // culture.
                    return dtDateValue.ToString("dddd", new System.Globalization.CultureInfo("zh-CN"));
                case "aaa":
                    return new System.Globalization.CultureInfo("zh-CN").DateTimeFormat.GetShortestDayName(dtDateValue.DayOfWeek);
                //中文日期
                case "AM/PM":
                case "A/P":
                case "am/pm":
                case "a/p":
                    string[] Aory = strDateFormat.Split(new char[] { '/' });
                    // The text before "/" is used before noon and the text after it from 12:00 on,
                    // so "A/P" yields "A" or "P".
                    if (dtDateValue.Hour < 12) return Aory[0]; else return Aory[1];
                default:
                    // "上午/下午" reaches this branch and is split only when it equals the loaded
                    // resource text; otherwise the method returns an empty string.
                    if (strDateFormat == ResourceExternal.LoadResString("R86200", "上午/下午"))
                    {
                        Aory = strDateFormat.Split(new char[] { '/' });
                        if (dtDateValue.Hour < 12) return Aory[0]; else return Aory[1];
                    }
                    break;
            }
            return string.Empty;
        }
        /// <summary>
        /// 将自然数转换成中文数字
        /// </summary>
        /// <param name="iNum">自然数</param>
        /// <param name="Space">
        ///  true    返回包含十、百、千单位的字符串
        ///  false   返回不包含单位的字符串
        /// </param>
        /// <returns></returns>
        private static string Get_xDBNumStrFromNum(int iNum, bool Space)
        {
            // Digit glyphs are loaded from resources R86201 to R86210 and indexed by digit value.
            string[] strDXXSZ = new string[10];
                int i;
                for (i = 0; i <= 9; i++)
                {
                    strDXXSZ[i] = ResourceExternal.LoadResString("R86" + (201 + i).ToString(), "");
                }
            // Unit suffixes by place: none for ones, then tens, hundreds and thousands.
            string[] strUnit = new string[4] { "", ResourceExternal.LoadResString("R86211", "十"), ResourceExternal.LoadResString("R86212", "百"), ResourceExternal.LoadResString("R86213", "千") }; //文字组织
            if (iNum < 0)//去负号
                iNum = -iNum;
            if (iNum == 0)//为零直接返回零
                return strDXXSZ[0];
            string strNum = iNum.ToString();
            int iLength = strNum.Length;//计算数字长度
            // Values of five or more digits come back as plain Arabic digits, because only four
            // unit places exist.
            if (iLength > 4)//大于4位直接返回原数
                return strNum;
            string strDXJE = "";
            // With units, each digit is followed by the unit of its place, counted from the right:
            // for 23 the "2" takes unit[1] and the "3" takes unit[0].
            for (i = 0; i < strNum.Length; i++)
            {
                strDXJE = strDXJE + strDXXSZ[int.Parse(strNum[i].ToString())];
                if (Space)//是否包含单位
                    strDXJE = strDXJE + strUnit[iLength - i - 1];
            }
            // A leading "one" followed by "ten" loses its first character, so 12 reads as "ten
            // two".
            if (strDXJE.StartsWith(strDXXSZ[1] + strUnit[1]))
            {
                strDXJE = strDXJE.Substring(1);
            }
            return strDXJE;
        }
        /// <summary>
        /// 将自然数转换成中文数字
        /// </summary>
        /// <param name="iNum">自然数</param>
        /// <param name="IsYear">
        ///  true    年份，逐位转换，不含单位
        ///  false   包含单位，并去掉末尾的零
        /// </param>
        /// <returns></returns>
        private static string xNum2DBNum(int iNum, bool IsYear)
        {
            if (IsYear)
            {
                // Years are spelled digit by digit without units.
                return Get_xDBNumStrFromNum(iNum, false);
            }
            string DBNumStr = Get_xDBNumStrFromNum(iNum, true);
            // Trailing zero glyphs are trimmed, so 20 reads as "two ten" and 10 as "ten".
            return DBNumStr.TrimEnd(Get_xDBNumStrFromNum(0, false)[0]);
        }

        /// <summary>
        /// 将自然数字符串转换成小数格式
        /// </summary>
        /// <param name="strNum">自然数</param>
        /// <param name="strFormat">格式串</param>
        /// <returns></returns>
        private static string Get_StringWithNumberic(string strNum, string strFormat)
        {
            double dNum;
            // Text that does not parse as a double is returned unchanged.
            if (!double.TryParse(strNum, out dNum))
            {
                return strNum;
            }
            else
            {
                // When the format starts with text followed by ";", only that first section is
                // kept. A format that begins with ";" does not match and keeps all of its
                // sections.
                Match REG = Regex.Match(strFormat, @"^([^;]+);");
                if (REG.Success)
                {
                    strFormat = REG.Groups[1].ToString();
                }
                // Removes "_" together with the character after it, and runs of "*"; the next line
                // trims surrounding whitespace.
                strFormat = Regex.Replace(strFormat, "(_.?)|(\\**)", "");
                strFormat = Regex.Replace(strFormat, @"^\s+|\s+$", "");
                string[] strFormatGroup = strFormat.Split(new char[] { ';' });
                // With one section the number is formatted directly. With two, negatives use the
                // second. With three, negatives use the second and zero uses the third, and more
                // sections return the input. The recursive calls pass the original signed string,
                // and since a single section has no ";" it takes the first branch.
                if (strFormatGroup.Length == 1)
                {
                    return GetFormatResult_Number(dNum, strFormat);       //数字表达式
                }
                else if (strFormatGroup.Length == 2)
                {
                    if (dNum < 0)
                    {
                        return Get_StringWithNumberic(strNum, strFormatGroup[1]);
                    }
                    else
                    {
                        return Get_StringWithNumberic(strNum, strFormatGroup[0]);
                    }
                }
                else if (strFormatGroup.Length == 3)
                {
                    if (dNum < 0)
                    {
                        return Get_StringWithNumberic(strNum, strFormatGroup[1]);
                    }
                    else if (dNum == 0)
                    {
                        return Get_StringWithNumberic(strNum, strFormatGroup[2]);
                    }
                    else
                    {
                        return Get_StringWithNumberic(strNum, strFormatGroup[0]);
                    }
                }
                else
                {
                    return strNum;
                }
            }
        }

        /// <summary>
        /// 按数字表达式格式处理数字
        /// </summary>
        /// <param name="dNumber"></param>
        /// <param name="strNumberFormat"></param>
        /// <returns></returns>
        private static string GetFormatResult_Number(double dNumber, string strNumberFormat)
        {
            //非数字表达格式
            if (strNumberFormat.Length > 0 && !Regex.IsMatch(strNumberFormat, "[0#?]"))
            {
                // A non-empty format with no 0, # or ? placeholder yields an empty string; an
                // empty format carries on with no placeholders.
                return string.Empty;
            }
            bool bHaveDivid = false;
            string strInt = strNumberFormat;
            string strDecimal = "";
            int iIntZeroCont = 0;
            int iDecimalZeroCont = 0;
            int iEPos = 0;
            bool bESymbol = false;
            string Epstr = "";
            // Finds an escaped literal dot "!.". Quoted text is dropped, the rest is reversed and
            // filtered to 0 # ! ., and the index of ".!" counts the placeholders to its right. For
            // "0!.0" the filtered, reversed text is "0.!0", so iDotPos is 1; -1 means no escaped
            // dot.
            int iDotPos = Regex.Replace(string.Join("", Regex.Replace(strNumberFormat, @"""(.*?)""", "").Trim().Reverse()), @"[^0#!.]", "").IndexOf(".!");
            // The escape is removed so the split below does not treat it as the decimal point.
            strNumberFormat = strNumberFormat.Replace("!.", ""); 
            strInt = strInt.Replace("!.", "");
            //1 处理指数格式：e控制指数标量  z控制显示位数（超过显示位数时，自动调整指数）
            Match REG = Regex.Match(strNumberFormat, @"\..*(e|E)([+-]?)(0+)");
            // The exponent needs a real dot earlier in the format. "E+00" gives Epstr "E", a
            // forced "+" sign and a two-digit exponent, and that part is then removed from the
            // pattern.
            if (REG.Success)
            {
                Epstr = REG.Groups[1].Value;
                bESymbol = (REG.Groups[2].Value == "+");
                iEPos = REG.Groups[3].Length;
                strNumberFormat = Regex.Replace(strNumberFormat, @"(e|E)([+-]?)(0+)", "");
            }
            //2 分割小数和整数数字格式
            REG = Regex.Match(strNumberFormat, @"^([^.]*)\.(.*)$");
            // The split is at the first dot, and any further dots in the decimal pattern are
            // dropped.
            if (REG.Success)
            {
                strInt = Regex.Replace(REG.Groups[1].Value, @"\.", "");
                strDecimal = Regex.Replace(REG.Groups[2].Value, @"\.", "");
            }
            //3 百分比
            if (strNumberFormat.IndexOf("%") >= 0)
            {
                // A "%" anywhere multiplies by 100. For example, 0.1234 with "0.00%" formats
                // 12.34, and the "%" is appended later from the leftover pattern, giving "12.34%".
                dNumber = dNumber * 100;
            }
            //4 每1T数字千分位显示一个逗号
            REG = Regex.Match(strInt, @"(,+)(?:$|[^0#?,])");
            // Commas at the end of the integer pattern, or before a non-placeholder, each divide
            // by 1000, so "0,," shows 3000000 as "3".
            if (REG.Success)
            {
                dNumber = dNumber / Math.Pow(1000, REG.Groups[1].Value.Length);
            }
            //5 每3个数字中间显示一个逗号
            if (Regex.IsMatch(strInt, @"[0#?],[0#?]"))
            {
                // A comma between placeholders turns on grouping; both kinds of comma are then
                // removed from the integer pattern.
                bHaveDivid = true;
            }
            if (REG.Success || bHaveDivid)
            {
                strInt = Regex.Replace(strInt, ",", "");
            }
            //6 整数数字长度限制
            REG = Regex.Match(strInt, @"0[0#?]*");
            if (REG.Success)
            {
                // The minimum number of integer digits is the length of the placeholder run that
                // starts at the first "0": "#,##0" becomes "###0" and gives 1, while "000" gives
                // 3.
                iIntZeroCont = REG.Groups[0].Value.Length;
            }
            //7 小数数字长度限制
            REG = Regex.Match(strDecimal, @"[0#?]*");
            if (REG.Success)
            {
                // This pattern always matches at the start, possibly empty, so the count is the
                // leading run of 0, # or ? in the decimal pattern; the value is rounded to that
                // many places for all three placeholder kinds.
                iDecimalZeroCont = REG.Groups[0].Value.Length;
            }
            //8 生成结果
            string strIntValue = "";
            string strDecimalValue = "";
            FormatResultSet frs = new FormatResultSet();
            if (iEPos > 0)
            {
                frs = GetEMatchStr(dNumber, iIntZeroCont, iDecimalZeroCont, iEPos, bESymbol);
                strIntValue = frs.IntPart;
                strDecimalValue = frs.DecimalPart;
            }
            else
            {
                strIntValue = Math.Round(dNumber, iDecimalZeroCont).ToString("F" + iDecimalZeroCont);
                strDecimalValue = (strIntValue.IndexOf(".") != -1) ? (strIntValue.Substring(strIntValue.IndexOf(".") + 1)) : "";
                strIntValue = (strIntValue.IndexOf(".") != -1) ? (strIntValue.Substring(0, strIntValue.IndexOf("."))) : strIntValue;
                //左边补0
                strIntValue = ((dNumber<0)?"-":"") + ((dNumber < 0) ? (strIntValue.Substring(1)) : strIntValue).PadLeft(iIntZeroCont, '0');
            }
            if (bHaveDivid)
            {
                // The integer text is parsed again and printed with "N0", which uses the current
                // culture's group separator; under en-US, 1234567 gives "1,234,567".
                strIntValue = ToQianFenWei(strIntValue);
            }
            if (iDotPos != -1)
            {
                if (strIntValue.Length <= iDotPos)
                {
                    strIntValue = strIntValue.PadLeft(iDotPos+1, '0');
                }
                // Inserts the literal dot iDotPos digits from the right, padding with zeros when
                // the text is too short: 123 with "0!.0" gives "12.3".
                strIntValue = strIntValue.Substring(0, strIntValue.Length - iDotPos)+"."+strIntValue.Substring(strIntValue.Length - iDotPos);
            }
            // The value and the pattern are both reversed so they line up from the ones digit
            // outward. For "12.3" against "00", the two placeholders take "3" and ".", the rest
            // "21" is appended, and reversing yields "12.3".
            strIntValue = string.Join("", GetFormatResult_Num(string.Join("", strIntValue.Reverse()), string.Join("", strInt.Reverse()), true).Reverse());
            if (iDecimalZeroCont > 0)
            {
                // Decimals line up left to right; value digits beyond the pattern are not added,
                // but the rounding above already limited them.
                strDecimalValue = GetFormatResult_Num(strDecimalValue, strDecimal, false);
            }
            if (iEPos > 0)
            {
                // The exponent text goes after each run of iDecimalZeroCont digits, so 12345 with
                // "0.00E+00" gives "1.23E+04".
                strDecimalValue = Regex.Replace(strDecimalValue, @"(\d{" + iDecimalZeroCont + @"})", @"$1" + Epstr + frs.ExpPart);
            }
            return strIntValue + (string.IsNullOrEmpty(strDecimalValue) ? "" : ("." + strDecimalValue));
        }

        /// <summary>
        /// 将格式化数值与数字格式表达式合并，生成一个格式化后的数值
        /// </summary>
        /// <param name="strNum">数值</param>
        /// <param name="strFormat">格式化表达式</param>
        /// <param name="IsINT">是否整数</param>
        /// <returns></returns>
        private static string GetFormatResult_Num(string strNum, string strFormat, bool IsINT)
        {
            int iVi = 0;//参数的位置指针
            int iFi = 0;//格式的位置指针
            string strResult = "";
            // In reversed integer text a minus sign is the last character; it is removed here and
            // added back after the digits are placed.
            bool IsPZ = (strNum[strNum.Length - 1] == '-');
            if (IsPZ)
            {
                strNum = strNum.Substring(0, strNum.Length - 1);
            }
            //3 格式化处理数字字符串
            while (iFi < strFormat.Length && iVi < strNum.Length && Regex.IsMatch(strFormat.Substring(iFi), @"[0#?]"))
            {

                // Each placeholder takes exactly one value character, whatever it is (digit, group
                // separator or dot); literal pattern characters are copied as they are.
                if (Regex.IsMatch(strFormat[iFi].ToString(), @"[0#?]"))
                {
                    if (strNum[iVi] != '-')
                    {
                        strResult = strResult + strNum[iVi];
                    }
                    else
                    {
                        // A '-' met inside the value is written as 0.
                        strResult += 0;
                    }
                    iVi++;
                }
                else
                {
                    strResult = strResult + strFormat[iFi];
                }
                iFi++;
            }
            //4 没有做处理的参数字符加入结果中
            if (IsPZ && iVi==strNum.Length)
            {
                strResult = strResult + "-";
            }
            else if (iVi < strNum.Length)
            {
                // Leftover integer digits are always kept, so an integer is never cut; leftover
                // decimal digits are dropped.
                if (IsINT)//整数补足
                {
                    strResult = strResult + strNum.Substring(iVi);
                }
                if(IsPZ)
                {
                    strResult = strResult + "-";
                }
            }
            // Whatever is left of the pattern (extra placeholders, literals, "%") is appended.
            if (iFi < strFormat.Length)
            {
                strResult = strResult + strFormat.Substring(iFi);
            }
            //5 将格式中的#换成""，" "换成（ ），" \"(.*?)\" "换成（ $1）
            return Regex.Replace(Regex.Replace(Regex.Replace(strResult, @"#", ""), "\"", ""), @"\?", " ");

        }
        /// <summary>
        /// 转换为千分位
        /// </summary>
        /// <param name="strValue"></param>
        /// <returns></returns>
        private static string ToQianFenWei(string strValue)
        {
            return double.Parse(strValue).ToString("N0");
        }
        /// <summary>
        /// Carries the scientific result from GetEMatchStr to GetFormatResult_Number: the signed
        /// mantissa integer digits, its decimal digits, and the signed exponent.
        /// </summary>
        private struct FormatResultSet
        {
            public string IntPart;  //整数部分
            public string DecimalPart;  //小数部分
            public string ExpPart;    //指数
        }
        /// <summary>
        /// 计算科学计数法
        /// </summary>
        /// <param name="iNum"></param>
        /// <param name="iIntZeroCont"></param>
        /// <param name="iDecimalZeroCont"></param>
        /// <param name="iEPos"></param>
        /// <param name="bESymbol"></param>
        /// <returns></returns>
        private static FormatResultSet GetEMatchStr(double iNum, int iIntZeroCont, int iDecimalZeroCont, int iEPos, bool bESymbol)
        {
            FormatResultSet frs = new FormatResultSet();
            frs.IntPart = "";
            frs.DecimalPart = "";
            frs.ExpPart = "";
            string Symbol = "";
            bool IsPZ = iNum < 0;
            iNum = Math.Abs(iNum);
            // Prints enough decimals to hold the wanted significant digits; for values below 1,
            // floor(-log10) adds the count of leading zeros. For 0.00123 with 1+2 digits this is
            // "F6", giving "0.001230".
            var str = iNum.ToString("F" + (iIntZeroCont + iDecimalZeroCont + 1 + ((iNum > 0 && iNum < 1) ? (int)Math.Floor(-Math.Log10(iNum)) : 0)));
            // Trimming zeros on both sides leaves the significant digits around the dot:
            // "12345.0000" becomes "12345." and "0.001230" becomes ".00123".
            var strE = str.Trim('0');
            // Takes the significant digits, puts a dot after the first
            // iIntZeroCont+iDecimalZeroCont of them and rounds: "12345" becomes 123.45 and then
            // "123". A shorter result is padded on the right with zeros.
            string strValue = Math.Round(double.Parse("0" + Regex.Replace(strE.Replace(".", "").TrimStart('0'), @"(\d{" + (iIntZeroCont + iDecimalZeroCont) + "})(.*)", "$1.$2"))).ToString("F0").PadRight(iIntZeroCont + iDecimalZeroCont, '0');
            if (strValue.Length >= iIntZeroCont)
            {
                // Splits the mantissa after iIntZeroCont digits: "123" becomes "1.23".
                strValue = strValue.Substring(0, iIntZeroCont) + "." + strValue.Substring(iIntZeroCont);
            }
            else
            {
                strValue += ".";

            }
            int iE = 0;
            // The exponent is the position of the dot in strE, minus the position of the first
            // nonzero digit, minus the mantissa's integer digits. For 12345 that is 5 − 0 − 1 = 4;
            // for 0.00123 it is 0 − 3 − 1 = −4, which the step below raises to −3.
            iE = strE.IndexOf(".") - strE.IndexOfAny("123456789".ToCharArray()) - strValue.IndexOf(".");
            if (iE < 0)
            {
                iE++;
            }
            frs.IntPart = (IsPZ ? "-" : "") + strValue.Substring(0, strValue.IndexOf(".")).PadLeft(iIntZeroCont, '0');
            frs.DecimalPart = strValue.Substring(strValue.IndexOf(".") + 1);
            if (iE < 0)
                Symbol = "-";
            else if (bESymbol)
                Symbol = "+";
            // The exponent is zero-padded to the number of zeros in the pattern, with "-" for
            // negatives and "+" only when the pattern asked for it.
            frs.ExpPart = Symbol + Math.Abs(iE).ToString("F0").PadLeft(iEPos, '0');
            return frs;
        }
    }
}
