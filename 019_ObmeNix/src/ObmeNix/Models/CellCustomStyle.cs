/*
 * Turns one cell value into display text using a spreadsheet-style custom format string of up to
 * four sections separated by ';'. TransForm first has AnalysisFormat split the format, and
 * AnalysisFormatValue parse each section into entries in the shared Hashtable. Those entries are
 * named DateFormat, CultureLan, Key, Capital, Forme and Num, each suffixed with the slot number 0
 * to 3. TransForm then classifies the value as a number, a date or text, picks a slot by testing
 * the value against condition entries read from the same table, and records that slot under
 * FormatType. It then hands off to TransFormDouble, TransFormDate, TransFormText or
 * TransFormChinese. Every entry is written with Hashtable.Add, so on entry the table must not
 * already hold any of these keys; a reused table throws on the first duplicate.
 */
using System;
using System.Text.RegularExpressions;
using System.Collections;
using System.Globalization;

namespace ObmeNix.Models
{
    /// <summary>
    /// Holds no fields; each call works only through its arguments and the style table passed in,
    /// which is filled in place because Hashtable is a reference type.
    /// </summary>
    public class CellCustomStyle
    {


        /// <summary>
        /// 校验与转换
        /// </summary>
        /// <param name="value">字符串内容</param>
        /// <param name="formatValue">格式字符串内容</param>
        /// <param name="style">样式容器</param>
        /// <param name="msg">错误信息</param>
        /// <returns></returns>
        public string TransForm(string value, string formatValue, Hashtable style, ref string msg)
        {
            try
            {


                //解析格式字符串
                AnalysisFormat(formatValue, ref style, ref msg);

                // AnalysisFormat reports problems only by throwing, so msg is non-empty here only
                // if the caller passed it in that way; the call then returns an empty string
                // without formatting.
                if (!string.IsNullOrEmpty(msg))
                {
                    return "";
                }


                string strExpression = "";
                string strNum = "";
                string strValue = "";

                // Numbers are tested before dates, so any string that parses as a double takes
                // this path, even if it would also parse as a date.
                if (IsNumeric(value))//值为数字
                {
                    // Slots 0 and 1 are conditional and are tried in order; the first whose
                    // condition holds wins. Expression0 and Expression1 must already be in style,
                    // since Hashtable returns null for an absent key and ToString on it throws.
                    for (int i = 0; i < 2; i++)//分类判断
                    {
                        strExpression = style["Expression" + i].ToString();
                        strNum = style["Num" + i].ToString();
                        if (AnalysisExpression(value, strExpression) == true)//满足某个区域的要求
                        {
                            // Add throws if FormatType is already present, which is one reason
                            // style must be a fresh table for each call.
                            style.Add("FormatType", i);
                            strValue = TransFormDouble(value, strNum);
                            // A DBNum marker for the slot is checked before a matched key symbol.
                            // Both pass the already formatted string, not the raw value, to the
                            // uppercase conversion.
                            if (style.ContainsKey("Capital" + i))
                            {
                                return TransFormChinese(strValue, style["Capital" + i].ToString());//数字大写方法
                            }
                            else if (style.ContainsKey("Key" + i))
                            {
                                return TransFormChinese(strValue, style["Key" + i].ToString());//数字大写方法
                            }
                            else
                            {
                                return strValue;//数字转换方法
                            }
                        }
                    }
                    // Neither condition held, so slot 2 applies; its pattern comes from Num2, with
                    // no uppercase step.
                    style.Add("FormatType", 2);
                    strNum = style["Num2"].ToString();
                    return TransFormDouble(value, strNum);//对于类型0，1都不满足，则是类型2数字转换的方法
                }
                else
                {
                    if (isDate(value))//判断时间格式  0是yyyy/mm/dd
                    {
                        DateTime date;
                        // isDate already succeeded on the same string with the same culture, so
                        // date holds the parsed value here.
                        DateTime.TryParse(value, out date);

                        // Counts days from 31 December 1899, so 1 January 1900 gives 1, and 2
                        // January 1900 at noon gives 2.5; the time of day stays in the fraction.
                        TimeSpan timeSpan = date - new DateTime(1900, 1, 1).AddDays(-1);
                        int i;
                        // i is declared outside the loop because it is read after it: when no
                        // condition matches, it is 2 and picks slot 2's culture key below. The
                        // DateFormat1_, DateFormatExpression_ and DateFormatCulture_ entries must
                        // already be in style.
                        for (i = 0; i < 2; i++)
                        {
                            strNum = style["DateFormat1_" + i].ToString();
                            strExpression = style["DateFormatExpression_" + i].ToString();
                            // TotalDays is turned into text and parsed back in AnalysisExpression,
                            // both with the current culture, so the decimal separator survives the
                            // round trip.
                            if (AnalysisExpression(timeSpan.TotalDays.ToString(), strExpression))
                            {
                                style.Add("FormatType", i); //定义第几区域
                                return TransFormDate(value, strNum, style["DateFormatCulture_" + i].ToString());//时间转换方法
                            }
                        }
                        // The fallback pattern is read from Num3, while FormatType records 2.
                        strNum = style["Num3"].ToString();
                        style.Add("FormatType", 2); //定义第几区域
                        return TransFormDate(value, strNum, style["DateFormatCulture_" + i].ToString());//不满足yyyy/mm/dd格式要求，则按照dd-mm-yyyy格式转换
                    }
                    else
                    {
                        // A value that is neither a number nor a date takes slot 3 and the pattern
                        // under FormatText, which must also already be in style.
                        style.Add("FormatType", 3);
                        return TransFormText(value, style["FormatText"].ToString());//文本类型处理方法
                    }
                }    
            }
            catch (Exception ex)
            {
                // Every exception, including the wrong_format ones from parsing, reaches the
                // caller; msg is never filled from it here.
                throw ex;
            }
        }
        /// <summary>
        /// 解析格式
        /// </summary>
        /// <param name="formatValue">格式字符串</param>
        /// <param name="style">容器对象</param>
        /// <param name="msg">错误描述</param>
        public void AnalysisFormat(string formatValue, ref Hashtable style, ref string msg)
        {
            /*
             *校验开始
             * 
             * */
            try
            {
                //当"_"，"\\"结尾时错误；
                //每个格式字符串最多四个区域
                if (Regex.IsMatch(formatValue, "[_/]$") ||
                    Regex.IsMatch(formatValue, @"\\$") ||
                    Regex.Matches(formatValue, ";").Count > 3)
                {
                    // For example, "0.00_" and "0.00/" end in a rejected character, and
                    // "a;b;c;d;e" has four separators. A null formatValue makes Regex throw before
                    // this point.
                    throw new Exception("wrong_format");
                }
                //将格式字符串分割，判断分割后格式字符串格式
                string[] formatValues = formatValue.Split(';');
                // A string with more than three ';' has already thrown above, so this guard cannot
                // be reached with more than four parts.
                if (formatValues.Length > 4)
                    throw new Exception("wrong_format");
                //数量为1  解析所有式样
                if (formatValues.Length == 1)
                {
                    // A single section is parsed into all four slots, so numbers, dates and text
                    // share one pattern; an empty formatValue also lands here as one empty
                    // section.
                    for (int i = 0; i < 4; i++)
                    {
                        AnalysisFormatValue(i, formatValues[0], style);
                    }
                }
                else if (formatValues.Length == 2)//数量为2
                {

                    // Slot 0 is parsed first because its DateFormat0 entry decides how slot 2 is
                    // filled.
                    AnalysisFormatValue(0, formatValues[0], style);
                    // The first section's "DateFormat0" entry is empty unless it holds a date form.
                    if (!string.IsNullOrEmpty(style["DateFormat0"] as string))//如果是时间格式
                    {
                        AnalysisFormatValue(1, formatValues[1], style);
                        // For a date first section, slot 2 is parsed from the bare pattern text
                        // stored in DateFormat0 (yyyy/mm/dd or dd-mm-yyyy). Slot 3 is parsed from
                        // an empty string so that its keys still exist.
                        AnalysisFormatValue(2, style["DateFormat0"].ToString(), style);
                        AnalysisFormatValue(3, "", style);
                    }
                    else//不是时间
                    {
                        AnalysisFormatValue(1, formatValues[1], style);
                        // Otherwise slot 2 is parsed again from the first section, so a number
                        // that meets neither condition is formatted with section 0's pattern.
                        AnalysisFormatValue(2, formatValues[0], style);
                        AnalysisFormatValue(3, "", style);
                    }

                }
                else if (formatValues.Length == 3)//数量为3
                {


                    // With three sections each maps to its own slot, and only slot 3 comes from an
                    // empty string.
                    AnalysisFormatValue(0, formatValues[0], style);
                    AnalysisFormatValue(1, formatValues[1], style);
                    AnalysisFormatValue(2, formatValues[2], style);
                    AnalysisFormatValue(3, "", style);
                }
                else if (formatValues.Length == 4)//数量为4
                {

                    // Four sections map one to one onto slots 0 to 3.
                    for (int i = 0; i < 4; i++)
                    {
                        AnalysisFormatValue(i, formatValues[i], style);
                    }

                }

            }
            catch (Exception ex)
            {
                throw ex;
            }

        }
        /// <summary>
        /// 解析格式
        /// </summary>
        /// <param name="formatValue">格式字符串</param>
        /// <param name="style">容器对象</param>
        /// <param name="i">第几个区域</param>
        private void AnalysisFormatValue(int i, string formatValue, Hashtable style)
        {
            /*
            **校验结束
             * */
            if (Regex.Matches(formatValue, "@").Count > 1)
            {
                // At most one @ is allowed per section, which also limits the section to a single
                // @[DBNum] marker.
                throw new Exception("wrong_format");
            }
            // The escaped form is removed before the bare caret; in the other order, the backslash
            // of \^ would be left behind.
            formatValue = formatValue.Replace("\\^", "");//去掉转义^
            formatValue = formatValue.Replace("^", "");//去掉^
            formatValue = formatValue.Replace("*", "");//去掉*            
            formatValue = formatValue.Replace("!", "");//去掉!
            formatValue = formatValue.Replace("<format-token-1>", "");
            formatValue = formatValue.Replace("<format-token-2>", "");
            formatValue = formatValue.Replace("<format-token-3>", "");
            formatValue = formatValue.Replace("<format-token-4>", "");

            //如果存在：日期格式
            if (formatValue.IndexOf("yyyy/mm/dd") > -1)
            {
                // Date detection runs before # becomes 0 and before slashes are dropped, so the
                // pattern is still intact here. The stored value is the fixed pattern text, not
                // the section.
                style.Add("DateFormat" + i, "yyyy/mm/dd");
                formatValue = formatValue.Replace("[$-F400]h:mm:ss\\ AM/PM", "");
            }
            //如果存在：日期格式
            else if (formatValue.IndexOf("dd-mm-yyyy") > -1)
            {
                style.Add("DateFormat" + i, "dd-mm-yyyy");
                formatValue = formatValue.Replace("[$-1010000]d/m/yy\\ h:mm\\ AM/PM;@", "");

            }

            else
            {
                // An empty entry marks the slot as not a date; AnalysisFormat relies on this for
                // DateFormat0.
                style.Add("DateFormat" + i, "");//增加空日期格式
            }
            // From here on every # is a 0, and the culture and key tests below see it that way.
            formatValue = formatValue.Replace("#", "0");//转译0

            /*
             * 获取语言信息
             * 
             * */
            MatchCollection mcLanCulture = Regex.Matches(formatValue, @"(\[[\$][^(F800)(F400)(1010000)]+\])");
            // After [$ the bracket is a character class, so a match is [$ followed by one or more
            // characters, none of which is ( ) F 8 0 4 1, then ]. For example, [$USD] matches,
            // while a tag containing a 0, or a # already turned into 0, does not. Two matches in
            // one section are rejected.
            if (mcLanCulture.Count > 1)
                throw new Exception("wrong_format");
            else if (mcLanCulture.Count == 1)
            {
                // Slot 2 may not carry a language tag.
                if (i == 2)//时间专用
                {
                    throw new Exception("wrong_format");
                }
                style.Add("CultureLan" + i, mcLanCulture[0].Value);//存储语言信息

                formatValue = formatValue.Replace(mcLanCulture[0].Value, "");
            }
            else
            {
                // Without a tag, slots 0 and 1 get a default entry, while slots 2 and 3 get no
                // CultureLan entry at all.
                if (i == 0)
                {
                    style.Add("CultureLan" + i, "[$￥-804]");//默认键采用的值
                }
                else if (i == 1)
                {
                    style.Add("CultureLan" + i, "[$￥-804]");//默认键采用的值
                }
            }
            /*
            对式样符号处理
             * */

            string[] spKeyValue ={ "&&&", "&&&&", "&&&&&&&&&&", "&#,##0,,", "&0,,", "&&&&&&&&&&#,##0,,&&&&&&&&##0,,", "&&&&&&&&&&#,##0.00,,&&&", "&&&&&&&&&&#,##0.00,,&&&&", "&&&&&&&&&&#,##0.00,,&&&&&&&&", "&0E+00", "&#,##0.00", "&0.00%&&&&&&&&", "&#,##0;&-#,##0", "&#,##0.00;&-#,##0.00", "&#,##0_ ;&[Red]-#,##0&nbsp;", "&0.00E+00" };

            // Longer entries are tested first, so a shorter entry cannot take part of a longer one.
            Array.Sort(spKeyValue, (a, b) => b.Length.CompareTo(a.Length));

            // Each hit is stored under Key plus the slot number, and a second hit in the same
            // section throws. Replace removes every non-overlapping occurrence, so seven &
            // characters first lose four to "&&&&"; the remaining three then match "&&&" and the
            // section is rejected.
            for (int k = 0; k < spKeyValue.Length; k++)
            {
                // Each match is removed from formatValue before the next test.
                if (formatValue.IndexOf(spKeyValue[k]) > -1)
                {
                    if (style.ContainsKey("Key" + i))
                    {
                        throw new Exception("包含多个样式的符合行程式样组合，格式错误");
                    }
                    style.Add("Key" + i, spKeyValue[k]);
                    formatValue = formatValue.Replace(spKeyValue[k], "");
                }
            }
            //解析行程相关数字自定义格式格式

            MatchCollection mcCapital = Regex.Matches(formatValue, @"(@\[DBNum[\d]\])");
            // The marker must be @ followed by [DBNum, one digit and ], as in @[DBNum2].
            if (mcCapital.Count > 1)
            {
                throw new Exception("包含多个样式的符合行程式样组合，格式错误");
            }
            else if (mcCapital.Count == 1)
            {
                Match mc = mcCapital[0];
                // Takes the digit just before the closing "]", so "@[DBNum2]" yields "2".
                string strDBNum = mc.Value.Substring(mc.Value.Length - 2, 1);
                int k=-1;
                // A cut-out string that is not a number throws here.
                if (!int.TryParse(strDBNum,out k))
                {
                    throw new Exception("自定义行程格式错误，[DBNum]后面必须为数字");
                }
                // With a single digit captured, k runs from 0 to 9, so only @[DBNum0] fails the
                // range test. A Capital entry already in style for this slot also throws.
                if (style.ContainsKey("Capital" + i) || k < 1 || k > 56)
                {
                    throw new Exception("不支持的DBNum，支持格式1~56");
                }
                // The whole marker text is stored, and TransForm passes it to TransFormChinese as
                // its format argument.
                style.Add("Capital" + i, mc.Value);
                formatValue = formatValue.Replace(mc.Value, "");

            }
            //解析颜色
            MatchCollection mcForme = Regex.Matches(formatValue, "(\\[Color[^\\]]+\\])");
            // Only one [Color...] tag is allowed per section; it is stored under Forme and removed
            // from the pattern.
            if (mcForme.Count > 1)
            {
                throw new Exception("wrong_format");
            }
            else if (mcForme.Count == 1)
            {
                style.Add("Forme" + i, mcForme[0].Value);
                formatValue = formatValue.Replace(mcForme[0].Value, "");
            }

            // Unless the section contains 0//, every slash is dropped, so 0/0 becomes 00 while
            // 0//0 keeps its slashes.
            if (formatValue.IndexOf("0//") == -1)//解析*
            {
                formatValue = formatValue.Replace("/", "");
            }
            // What remains after all the removals is the pattern that TransForm later reads as Num
            // plus the slot number.
            style.Add("Num" + i, formatValue);
        }
        /// <summary>
        /// 解析表达式
        /// </summary>
        /// <param name="value">填充字符</param>
        /// <param name="expression">样式</param>
        /// <returns></returns>
        private bool AnalysisExpression(string value, string expression)
        {
            // Parsed with the current culture; a non-numeric value throws FormatException.
            double numValue = double.Parse(value);
            // The operator is the first run of characters from the set > < = | :, for example >=
            // in ">=100". An expression with no digits makes the number parse below throw.
            string strLet = Regex.Match(expression, @"[>|<|=:]+").Value;
            // Reads the first number, with or without a fractional part.
            double num = double.Parse(Regex.Match(expression, @"\d+(\.\d+)?").Value);

            // Only the five listed operators compare, and any other run, such as =< or <>, gives
            // false. Example: value 150 with ">=100" gives strLet >= and num 100, so the result is
            // true.
            if (strLet == ">") { if (numValue > num) return true; else return false; }
            if (strLet == "<") { if (numValue < num) return true; else return false; }
            if (strLet == "=") { if (numValue == num) return true; else return false; }
            if (strLet == ">=") { if (numValue >= num) return true; else return false; }
            if (strLet == "<=") { if (numValue <= num) return true; else return false; }
            return false;
        }
        /// <summary>
        /// 用于转换格式数值
        /// </summary>
        /// <param name="value">字符串</param>
        /// <param name="formatValue">格式字符串</param>
        /// <returns></returns>
        private string TransFormDouble(string value, string formatValue)
        {
            // Parsed with the current culture; the value is used only at the end, as its absolute
            // value.
            double doubleValue = double.Parse(value);
            string newFormat = "";
            int index = formatValue.IndexOf(".");


            // Finds the first . not preceded by a backslash. index stays -1 when there is no dot
            // or every dot is escaped, and a dot at position 0 ends the search at once, since the
            // loop runs only while index > 0.
            while (index > 0)
            {

                if (index > 0 && formatValue[index - 1] == '\\')
                {
                    index = formatValue.IndexOf(".", index + 1);
                    continue;
                }
                break;
            }

            // Every character of formatValue is visited and copied into newFormat.
            for (int i = 0; i < formatValue.Length; i++)
            {

                // A comma after the decimal point divides the value by 1000 and is not copied.
                // Commas before the point, or in a pattern with no unescaped point, are copied.
                // Example: 0.00,, divides by 1,000,000.
                if (formatValue[i] == ',')
                {
                    if (index > -1 && index < i)
                    {
                        doubleValue = doubleValue / 1000;
                        continue;
                    }
                }
                else if (formatValue[i] == '.')
                {
                    // With no unescaped point, the dot is copied once here, and the shared append
                    // at the end of the loop is skipped.
                    if (index == -1)
                    {
                        newFormat += formatValue[i];
                        continue;
                    }
                    if (i < formatValue.Length - 1 && formatValue[i + 1] != '0' && formatValue[i + 1] != '#' && i == formatValue.Length - 1)
                    {
                        newFormat += "0";
                        continue;
                    }

                    // The first unescaped point itself, and escaped points before it, fall through
                    // to the shared append. A further dot after the decimal point ends the scan: a
                    // dot, a tail of newFormat starting at position i, and closing text are added.
                    if (i > index)
                    {
                        newFormat += (".");
                        newFormat = newFormat + newFormat.Substring(i) + @") * stNum) / stNum";
                        break;
                    }

                }
                else if (formatValue[i] == '!')
                {
                    // No continue follows, so the ! itself is also appended after the nines.
                    newFormat += "999999999";
                }
                else if (formatValue[i] == '"')
                {
                    // A quoted literal is copied whole, quotes included, and i jumps to the
                    // closing quote.
                    int end = formatValue.IndexOf('"', i + 1);
                    newFormat += formatValue.Substring(i, end - i + 1);
                    i = end;
                    continue;
                }

                newFormat += formatValue[i];

            }
            // An empty pattern yields an empty string.
            if (string.IsNullOrEmpty(newFormat))
                return "";
            // newFormat is used as a composite format string, so the number appears only where it
            // holds {0}, and stray braces make string.Format throw. Example: pattern 0.00, with
            // value 1500 gives newFormat 0.00 and doubleValue 1.5, and the result is the text
            // (Math.Round((0.00) * stNum) / stNum).
            return string.Format("(Math.Round((" + newFormat + @") * stNum) / stNum)", Math.Abs(doubleValue));
        }
        /// <summary>
        /// 用于转换日期格式
        /// </summary>
        /// <param name="value">字符串</param>
        /// <param name="formatValue">格式字符串</param>
        /// <param name="culture">语言种类</param>
        /// <returns></returns>
        private string TransFormDate(string value, string formatValue, string culture)
        {
            // Parsed with the current culture, the same as isDate.
            DateTime date = DateTime.Parse(value);
            // Only the exact culture text EN switches to invariant formatting, where / prints as a
            // slash. Otherwise the current culture supplies names and separators, and / becomes
            // its date separator.
            if (culture == "EN")// "yyyy/mm/dd"
                return date.ToString(formatValue, CultureInfo.InvariantCulture);
            else
                return date.ToString(formatValue);
        }
        /// <summary>
        /// 用于转换文本类型格式
        /// </summary>
        /// <param name="value">字符串</param>
        /// <param name="formatValue">格式字符串</param>
        /// <returns></returns>
        private string TransFormText(string value, string formatValue)
        {
            // An empty pattern returns an empty string rather than the value.
            if (string.IsNullOrEmpty(formatValue)) return ""; ;
            // The pattern is a composite format string in which {0} receives the value, so "Name:
            // {0}" with abc gives Name: abc. A pattern without {0} leaves the value out.
            return string.Format(formatValue + @"", value);

        }
        /// <summary>
        /// 用于转换中文类型格式
        /// </summary>
        /// <param name="value">字符串</param>
        /// <param name="formatValue">格式字符串</param>
        /// <returns></returns>
        private string TransFormChinese(string value, string formatValue)
        {
            if (string.IsNullOrEmpty(value)) return "";

            string newValue = value;
            bool isFPositive;//是否值为负数
            // The minus sign is only noted here and stays in the string passed on; the flag then
            // puts a full-width ( in front of the result.
            if (value.Substring(0, 1) == "-")
                isFPositive = true;
            else
                isFPositive = false;

            // Both branches call TransFormChinese1 on the whole string.
            if (formatValue == "十六进制")
            {

                newValue = TransFormChinese1(newValue);

            }
            else
            {

                newValue = TransFormChinese1(newValue);
            }
            if (isFPositive)
                newValue = "（" + newValue;

            return newValue;
        }
        /// <summary>
        /// 用于小写数字转换为大写数字专用
        /// </summary>
        /// <param name="value">字符串</param>
        /// <returns></returns>
        private string TransFormChinese1(string value)
        {
            // Digits are turned into financial numerals first, and place units are inserted
            // afterwards by position, counting from the right of the integer part.
            value = value.Replace("0", "零");
            value = value.Replace("1", "壹");
            value = value.Replace("2", "贰");
            value = value.Replace("3", "叁");
            value = value.Replace("4", "肆");
            value = value.Replace("5", "伍");
            value = value.Replace("6", "陆");
            value = value.Replace("7", "柒");
            value = value.Replace("8", "捌");
            value = value.Replace("9", "玖");
            string stringValue = "";


            // arrValue[0] is the integer part and arrValue[1] the fraction.
            string[] arrValue = value.Split('.');

            // Each step puts one more character, with its unit, in front of the result, up to the
            // eleventh character from the right; integer characters beyond the eleventh are not
            // written. Example: 1205 becomes 壹仟贰佰零拾伍.
            if (arrValue[0].Length > 0)
            {
                char pt = arrValue[0][arrValue[0].Length - 1];
                stringValue = pt.ToString();
            }
            if (arrValue[0].Length > 1)
            {
                char pt = arrValue[0][arrValue[0].Length - 2];
                stringValue = pt.ToString() + "拾" + stringValue;
            }
            if (arrValue[0].Length > 2)
            {
                char pt = arrValue[0][arrValue[0].Length - 3];
                stringValue = pt.ToString() + "佰" + stringValue;
            }
            if (arrValue[0].Length > 3)
            {
                char pt = arrValue[0][arrValue[0].Length - 4];
                stringValue = pt.ToString() + "仟" + stringValue;
            }
            if (arrValue[0].Length > 4)
            {
                char pt = arrValue[0][arrValue[0].Length - 5];
                stringValue = pt.ToString() + "万" + stringValue;
            }
            if (arrValue[0].Length > 5)
            {
                char pt = arrValue[0][arrValue[0].Length - 6];
                stringValue = pt.ToString() + "拾" + stringValue;
            }
            if (arrValue[0].Length > 6)
            {
                char pt = arrValue[0][arrValue[0].Length - 7];
                stringValue = pt.ToString() + "佰" + stringValue;
            }
            if (arrValue[0].Length > 7)
            {
                char pt = arrValue[0][arrValue[0].Length - 8];
                stringValue = pt.ToString() + "仟" + stringValue;
            }
            if (arrValue[0].Length > 8)
            {
                char pt = arrValue[0][arrValue[0].Length - 9];
                stringValue = pt.ToString() + "亿" + stringValue;
            }
            if (arrValue[0].Length > 9)
            {
                char pt = arrValue[0][arrValue[0].Length - 10];
                stringValue = pt.ToString() + "拾" + stringValue;
            }
            if (arrValue[0].Length > 10)
            {
                stringValue = arrValue[0][arrValue[0].Length - 11].ToString() + "佰" + stringValue;
            }

            // Runs of zeros that start at the 万 place collapse to a single 零, longest first so
            // that a shorter pattern cannot split a longer run; a lone 零万 keeps just 万.
            stringValue = stringValue.Replace("零万零仟零佰零拾零亿零仟零佰零拾", "零");
            stringValue = stringValue.Replace("零万零仟零佰零拾零亿零仟零佰", "零");
            stringValue = stringValue.Replace("零万零仟零佰零拾零亿零仟", "零");
            stringValue = stringValue.Replace("零万零仟零佰零拾零亿", "零");
            stringValue = stringValue.Replace("零万零仟零佰零拾", "零");
            stringValue = stringValue.Replace("零万零仟零佰", "零");
            stringValue = stringValue.Replace("零万零仟", "零");
            stringValue = stringValue.Replace("零万", "万");

            // A trailing 零 from a zero ones digit is dropped, so 10 gives 壹拾 rather than 壹拾零.
            if (stringValue.Substring(stringValue.Length - 1) == "零")
            {
                stringValue = stringValue.Substring(0, stringValue.Length - 1);
            }
            if (arrValue.Length > 1)
            {
                // The fraction follows 点 digit by digit, with no place units; for example, 3.25
                // gives 叁点贰伍.
                stringValue += "点";
                // Every fractional digit is written.
                for (int i = 0; i < arrValue[1].Length; i++)
                {
                    stringValue += arrValue[1][i];
                }
            }
            return stringValue;
        }
        /// <summary>
        /// 含转换双零的中文大写
        /// </summary>
        /// <param name="value">字符</param>
        /// <returns></returns>
        private string TransFormChinese2(string value)
        {
            // Uses the same positional scheme as TransFormChinese1, but with the plain numerals 〇
            // to 九 and, from the second character on, the unit sequence 万, 千, 百, 十, 亿, 千, 百, 十, 兆,
            // 千.
            value = value.Replace("0", "〇");
            value = value.Replace("1", "一");
            value = value.Replace("2", "二");
            value = value.Replace("3", "三");
            value = value.Replace("4", "四");
            value = value.Replace("5", "五");
            value = value.Replace("6", "六");
            value = value.Replace("7", "七");
            value = value.Replace("8", "八");
            value = value.Replace("9", "九");
            string stringValue = "";


            string[] arrValue = value.Split('.');

            if (arrValue[0].Length > 0)
            {
                char pt = arrValue[0][arrValue[0].Length - 1];
                stringValue = pt.ToString();
            }
            if (arrValue[0].Length > 1)
            {
                char pt = arrValue[0][arrValue[0].Length - 2];
                stringValue = pt.ToString() + "万" + stringValue;
            }
            if (arrValue[0].Length > 2)
            {
                char pt = arrValue[0][arrValue[0].Length - 3];
                stringValue = pt.ToString() + "千" + stringValue;
            }
            if (arrValue[0].Length > 3)
            {
                stringValue = arrValue[0][arrValue[0].Length - 4].ToString() + "百" + stringValue;
            }
            if (arrValue[0].Length > 4)
            {
                stringValue = arrValue[0][arrValue[0].Length - 5] + "十" + stringValue;
            }
            if (arrValue[0].Length > 5)
            {
                stringValue = arrValue[0][arrValue[0].Length - 6] + "亿" + stringValue;
            }
            if (arrValue[0].Length > 6)
            {
                stringValue = arrValue[0][arrValue[0].Length - 7] + "千" + stringValue;
            }
            if (arrValue[0].Length > 7)
            {
                stringValue = arrValue[0][arrValue[0].Length - 8] + "百" + stringValue;
            }
            if (arrValue[0].Length > 8)
            {
                stringValue = arrValue[0][arrValue[0].Length - 9] + "十" + stringValue;
            }
            if (arrValue[0].Length > 9)
            {
                stringValue = arrValue[0][arrValue[0].Length - 10] + "兆" + stringValue;
            }
            if (arrValue[0].Length > 10)
            {
                stringValue = arrValue[0][arrValue[0].Length - 11] + "千" + stringValue;
            }

            // Zero runs are collapsed longest first. The run ending in 兆 keeps 兆 instead of
            // becoming 零, and a lone 〇万 keeps 万.
            stringValue = stringValue.Replace("〇万〇千〇百〇十〇兆〇千〇百〇十", "零");
            stringValue = stringValue.Replace("〇万〇千〇百〇十〇兆〇千〇百", "零");
            stringValue = stringValue.Replace("〇万〇千〇百〇十〇兆〇千", "零");
            stringValue = stringValue.Replace("〇万〇千〇百〇十〇兆", "兆");
            stringValue = stringValue.Replace("〇万〇千〇百〇十", "零");
            stringValue = stringValue.Replace("〇万〇千〇百", "零");
            stringValue = stringValue.Replace("〇万〇千", "零");
            stringValue = stringValue.Replace("〇万", "万");
            if (stringValue.Substring(stringValue.Length - 1) == "零")
            {
                stringValue = stringValue.Substring(0, stringValue.Length - 1);
            }
            // The fractional characters go after 点 without place units.
            if (arrValue.Length > 1)
            {
                stringValue += "点";
                for (int i = 0; i < arrValue[1].Length - 1; i++)
                {
                    stringValue += arrValue[1][i];
                }
            }
            return stringValue;
        }
        /// <summary>
        /// 用于存储数字大写键值对
        /// </summary>
        /// <param name="value">数字</param>
        /// <returns></returns>
        private string ChangeNum(string value)
        {
            // Maps exactly one digit character to 〇 through 九; any other string, including longer
            // numbers and null, falls through to an empty string.
            switch (value)
            {
                case "0":
                    return "〇";
                case "1":
                    return "一";
                case "2":
                    return "二";
                case "3":
                    return "三";
                case "4":
                    return "四";
                case "5":
                    return "五";
                case "6":
                    return "六";
                case "7":
                    return "七";
                case "8":
                    return "八";
                case "9":
                    return "九";

            }
            return "";
        }

        /// <summary>
        /// 判断是否是时间类型
        /// </summary>
        /// <param name="value">字符串</param>
        /// <returns></returns>
        private bool isDate(string value)
        {
            DateTime result;
            // Uses the current culture, like DateTime.Parse in TransFormDate, so a value accepted
            // here also parses there.
            return DateTime.TryParse(value, out result);
        }
        /// <summary>
        /// 判断是否是数字类型
        /// </summary>
        /// <param name="value">字符串</param>
        /// <returns></returns>
        private bool IsNumeric(string value)
        {
            double result;
            // Uses the current culture with the default number styles, which allow thousands
            // separators and exponents, so under en-US both 1,000 and 1E3 count as numbers and
            // take the numeric path.
            return double.TryParse(value, out result);
        }
    }
}
