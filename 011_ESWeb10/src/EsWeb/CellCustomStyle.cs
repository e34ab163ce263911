/*
 * Formats a cell value using an Excel-style format string of up to four sections separated by ';',
 * choosing number, date or text output. TransForm first runs AnalysisFormat, which passes each
 * section through AnalysisFormatValue into one shared Hashtable with keys "format0".."format3",
 * "culture0".."culture3", "expression0"/"expression1", and optional "color"/"num" entries.
 * TransForm then decides whether the value is a number, a date or text. It picks a section by
 * testing the section conditions with AnalysisExpression and stores that section's index under
 * "used". The chosen format is applied by TransFormDouble, TransFormDate or TransFormText, and
 * numbers may then be rewritten in Chinese numerals. A bad format is signalled by throwing an
 * exception whose message is "1".
 */
using System;
using System.Collections;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Web;

namespace EsWeb
{
    /// <summary>
    /// Holds no fields, and all per-call state lives in the style Hashtable passed by reference, so
    /// one instance can be reused for any number of calls.
    /// </summary>
    public class CellCustomStyle
    {
        /// <summary>
        /// Returns the formatted text and replaces style with a new table of the parsed sections
        /// plus "used", the index 0 to 3 of the section applied, so the caller can look up that
        /// section's color or numeral entry. Numbers are tested before dates, so a string such as
        /// "2020" that parses both ways takes the number path.
        /// </summary>
        public string TransForm(string value, string formatValue, ref Hashtable style, ref string msg)
        {
            string result = "";
            try
            {

                //解析格式字符为数组
                style = new Hashtable();
                AnalysisFormat(formatValue,ref style,ref msg);
                // AnalysisFormat never assigns msg itself, so this only returns an empty string
                // when the caller passes in a non-empty msg.
                if (!string.IsNullOrEmpty(msg))
                {
                    return result;
                }
                string format = "", expression = "", content = "";
                //数值类型
                if (IsNumeric(value))
                {
                    // Sections 0 and 1 always carry an expression, either written like "[>=100]"
                    // or the defaults "[>0]" and "[<0]", and the first one that matches wins. With
                    // format "0.00;[红色]-0.00", "5" matches section 0, "-5" matches section 1, and
                    // "0" matches neither and falls through to section 2.
                    for (int i = 0; i < 2; i++)
                    {
                        format = style["format" + i].ToString();
                        expression = style["expression" + i].ToString();
                        if (AnalysisExpression(value, expression))
                        {
                            // Hashtable.Add throws on a duplicate key, and every path adds "used"
                            // exactly once because it returns straight after.
                            style.Add("used", i);
                            content = TransFormDouble(value, format);
                            // The matched section's own [DBnum] tag, if any, picks the Chinese
                            // numeral style.
                            if (style.ContainsKey("num" + i))
                            {
                                result = TransFormChinese(content, style["num" + i].ToString());
                                return result;
                            }
                            else
                            {
                                result = content;
                                return result;
                            }
                        }
                    }
                    // Section 2 is the fallback for numbers that no condition accepted; when the
                    // format had only one or two sections it holds a copy of an earlier section
                    // (see AnalysisFormat).
                    style.Add("used", 2);
                    format = style["format2"].ToString();
                    result = TransFormDouble(value, format);
                }
                else if (isDate(value))//日期时间类型
                {
                    DateTime date;
                    DateTime.TryParse(value, out date);
                    // Turns the date into a day count from 1899-12-31, so 1900-01-01 gives 1 and
                    // 1900-01-01 12:00 gives 1.5; this number, not the date, is tested against the
                    // section conditions.
                    TimeSpan dateTime = date - new DateTime(1900, 1, 1).AddDays(-1);
                    int i;
                    for (i = 0; i < 2; i++)
                    {
                        format = style["format" + i].ToString();
                        expression = style["expression" + i].ToString();
                        if (AnalysisExpression(dateTime.TotalDays.ToString(), expression))
                        {
                            style.Add("used", i);
                            result = TransFormDate(value, format, style["culture" + i].ToString());
                            return result;
                        }
                    }
                    format = style["format2"].ToString();
                    style.Add("used", 2);
                    // After the loop i is 2, so this reads "culture2", which matches the fallback
                    // section's format.
                    result = TransFormDate(value, format, style["culture" + i].ToString());
                }
                else
                {
                    // Values that are neither numbers nor dates, including null (both TryParse
                    // calls return false for it), use section 3, the text section.
                    style.Add("used", 3);
                    result = TransFormText(value, style["format3"].ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return result;
        }

        /// <summary>
        /// 解析格式字符串
        /// </summary>
        public void AnalysisFormat(string formatValue, ref Hashtable style, ref string msg)
        {
            // Splits the format on ';' and fills all four section slots, copying sections when
            // fewer than four are given. Keys are added with Hashtable.Add, so style must be empty
            // on entry, which TransForm ensures with a new table; running this twice on one table
            // throws at the first repeated key.
            try
            {
                // Rejects a bracket opened inside another ("[a[") or closed twice ("]a]"), and
                // more than one elapsed-time tag [h], [m] or [s] anywhere in the format.
                if (Regex.IsMatch(formatValue, @"\[\w*\[")
                   || Regex.IsMatch(formatValue, @"\]\w*\]")
                   || Regex.Matches(formatValue, @"(\[[hms]\])").Count > 1)
                {
                    throw new Exception("1");
                }
                string[] format = formatValue.Split(';');
                // More than four sections is an error; an empty format still gives one empty
                // section, because Split always returns at least one element.
                if (format.Length > 4)
                {
                    throw new Exception("1");
                }
                else if (format.Length == 1)
                {
                    // One section is reused for positive, negative, zero and text values, and each
                    // slot is parsed on its own so each gets its own keys.
                    for (int i = 0; i < 4; i++)
                    {
                        AnalysisFormatValue(i, format[0], style);
                    }
                }
                else if (format.Length == 2)
                {
                    AnalysisFormatValue(0, format[0], style);
                    // With two sections where the first has a condition, e.g. "[>=100]0;0.00",
                    // section 2 is a second parse of section 1's already cleaned text, so section
                    // 1 also acts as the fallback. Without a condition, e.g. "0;-0", section 2
                    // copies section 0. In both cases section 3 is empty, so text values come out
                    // as "".
                    if (Regex.IsMatch(format[0], @"\[(<=[0-9]+|>=[0-9]+|>[0-9]+|<[0-9]+|=[0-9]+)\]"))
                    {
                        AnalysisFormatValue(1, format[1], style);
                        AnalysisFormatValue(2, style["format1"].ToString(), style);
                        AnalysisFormatValue(3, "", style);
                    }
                    else
                    {
                        AnalysisFormatValue(1, format[1], style);
                        AnalysisFormatValue(2, format[0], style);
                        AnalysisFormatValue(3, "", style);
                    }
                }
                else if (format.Length == 3)
                {
                    // Three sections mean positive, negative and zero; the text section is left
                    // empty.
                    AnalysisFormatValue(0, format[0], style);
                    AnalysisFormatValue(1, format[1], style);
                    AnalysisFormatValue(2, format[2], style);
                    AnalysisFormatValue(3, "", style);
                }
                else if (format.Length == 4)
                {
                    for (int i = 0; i < 4; i++)
                    {
                        AnalysisFormatValue(i, format[i], style);
                    }
                }
            }catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Turns one section's Excel-style codes into a .NET custom format, stored as "format"+i.
        /// Its condition, color, Chinese numeral tag and AM/PM culture are pulled out into separate
        /// keys. A section may hold at most one of each, and a repeat throws.
        /// </summary>
        private void AnalysisFormatValue(int i, string formatValue, Hashtable style)
        {
            //同名值只能出现一次
            if (Regex.Matches(formatValue, "%").Count > 1)
            {
                throw new Exception("1");
            }
            //固定值
            formatValue = formatValue.Replace("G/通用格式", "G");
            formatValue = formatValue.Replace("!", @"\");
            formatValue = formatValue.Replace("_)", "");
            formatValue = formatValue.Replace("_%", "");
            // "aaaa" must be replaced before "aaa", because in the other order "aaaa" would become
            // "ddda"; the results are .NET's full and short day names.
            formatValue = formatValue.Replace("aaaa", "dddd");
            formatValue = formatValue.Replace("aaa", "ddd");
            formatValue = formatValue.Replace("'", "'");
            // K is escaped so .NET prints it as a letter instead of reading it as the time zone
            // specifier.
            formatValue = formatValue.Replace("K", @"\K");
            // An English AM/PM designator gives the section culture "en_US", which TransFormDate
            // maps to InvariantCulture so "tt" prints AM or PM. "上午/下午" below also becomes "tt",
            // but keeps the current culture's designators.
            if (formatValue.IndexOf("AM/PM") > -1)
            {
                style.Add("culture" + i, "en_US");
                formatValue = formatValue.Replace("AM/PM", "tt");
            }
            else if (formatValue.IndexOf("a/p") > -1)
            {
                style.Add("culture" + i, "en_US");
                formatValue = formatValue.Replace("a/p", "t");
            }
            else
            {
                style.Add("culture" + i, "");
            }
            formatValue = formatValue.Replace("上午/下午", "tt");
            
            //自定义
            MatchCollection MC = Regex.Matches(formatValue, @"\[(<=[0-9]+|>=[0-9]+|>[0-9]+|<[0-9]+|=[0-9]+)\]");
            if (MC.Count > 1)
            {
                throw new Exception("1");
            }
            else if (MC.Count == 1)
            {
                // Section 2 is the fallback and may not carry its own condition.
                if (i == 2)
                {
                    throw new Exception("1");
                }
                style.Add("expression" + i, MC[0].Value);
                formatValue = formatValue.Replace(MC[0].Value, "");
            }
            else if(i==0)
            {
                style.Add("expression" + i, "[>0]");
            }
            else if(i==1)
            {
                style.Add("expression" + i, "[<0]");
            }
            //color
            String[] color = { "[黑色]", "[白色]", "[红色]", "[青色]", "[蓝色]", "[黄色]", "[洋红]", "[绿色]",
                 "[black]", "[white]", "[red]", "[cyan]", "[blue]", "[yellow]", "[fuchsia]", "[green]", };
            // Each named color found is stored and then removed everywhere, so one name written
            // twice counts once, but two different names throw.
            for (int j = 0; j < color.Length; j++)
            {
                if (formatValue.IndexOf(color[j]) > -1)
                {
                    if (style.ContainsKey("color" + i))
                    {
                        throw new Exception("1");
                    }
                    style.Add("color" + i, color[j]);
                    formatValue = formatValue.Replace(color[j], "");
                }
            }
            MatchCollection resultMc = Regex.Matches(formatValue, @"(\[颜色[0-9]{1,2}\])");
            if (resultMc.Count > 1)
            {
                throw new Exception("1");
            }
            else if (resultMc.Count == 1)
            {
                Match m = resultMc[0];
                // Cuts off the three leading characters "[颜色" and the closing "]", so "[颜色10]"
                // gives "10"; the index must be 1 to 56 and cannot be combined with a named color.
                string str = m.Value.Substring(3, m.Value.Length - 4);
                int intNum = 0;
                if (!int.TryParse(str, out intNum))
                {
                    throw new Exception("1");
                }
                if (style.ContainsKey("color" + i) || intNum < 1 || intNum > 56)
                {
                    throw new Exception("1");
                }
                style.Add("color" + i, m.Value);
                formatValue = formatValue.Replace(m.Value, "");
            }
            //num
            MatchCollection MC2 = Regex.Matches(formatValue, @"(\[DBnum[12]\])");
            if (MC2.Count > 1)
            {
                throw new Exception("1");
            }
            else if (MC2.Count == 1)
            {
                style.Add("num" + i, MC2[0].Value);
                formatValue = formatValue.Replace(MC2[0].Value, "");
            }
            // With no AM/PM designator, "h" becomes "H" so hours print in 24-hour form.
            if (formatValue.IndexOf("tt") == -1)
            {
                formatValue = formatValue.Replace("h", "H");
            }
            style.Add("format" + i, formatValue);
        }

        /// <summary>
        /// Tests value against a condition such as "[&gt;=100]". The pattern lists "&lt;=" and
        /// "&gt;=" before "&lt;" and "&gt;" so a two-character operator is matched whole, and the
        /// threshold is the first run of digits. Example: "[&gt;=100]" gives true for "100" and
        /// false for "99.5". value must parse as a double in the current culture, or Double.Parse
        /// throws.
        /// </summary>
        private bool AnalysisExpression(string value, string expression)
        {
            double doubleValue = Double.Parse(value);
            string operate = Regex.Match(expression, @"(<=|>=|>|<|=)").Value;
            double doubleExpressionValue = Double.Parse(Regex.Match(expression, "[0-9]+").Value);
            switch (operate)
            {
                case ">":
                    if (doubleValue > doubleExpressionValue)
                    {
                        return true;
                    }
                    return false;
                case "<":
                    if (doubleValue < doubleExpressionValue)
                    {
                        return true;
                    }
                    return false;
                case "=":
                    if (doubleValue == doubleExpressionValue)
                    {
                        return true;
                    }
                    return false;
                case ">=":
                    if (doubleValue >= doubleExpressionValue)
                    {
                        return true;
                    }
                    return false;
                case "<=":
                    if (doubleValue <= doubleExpressionValue)
                    {
                        return true;
                    }
                    return false;
                default:
                    return false;
            }
        }

        /// <summary>
        /// 按给定格式，转换数值型
        /// </summary>
        private string TransFormDouble(string value, string formatValue)
        {
            // Turns the section into a .NET custom numeric format and applies it to the absolute
            // value, so a sign shows only if the format text holds a literal "-", as in "-0.00".
            double oriDouble = Double.Parse(value);
            string result = "";
            // p ends at the first "." not preceded by a backslash, skipping escaped dots by
            // searching again after them. A dot at index 0 leaves p at 0, since the loop runs only
            // while p > 0, and if every dot is escaped p ends at -1.
            int p = formatValue.IndexOf(".");
            while (p > 0)
            {
                if (p > 0 && formatValue[p - 1] != '\\') break;
                p = formatValue.IndexOf(".", p + 1);
            }
            for (int i = 0; i < formatValue.Length; i++)
            {
                // A comma after the decimal point divides the value by 1000 and is dropped. For
                // "0.0,", 12345 becomes 12.345 and prints "12.3"; commas before the point are
                // copied so .NET handles them itself.
                if (formatValue[i] == ',')
                {
                    if (p > -1 && p < i)
                    {
                        oriDouble = oriDouble / 1000;
                        continue;
                    }
                }
                else if (formatValue[i] == '.')
                {
                    // When no unescaped dot exists, a dot is copied unchanged.
                    if (p == -1)
                    {
                        result += formatValue[i];
                        continue;
                    }
                    //特殊格式
                    if (i < formatValue.Length - 1 
                        && formatValue[i + 1] != '0'
                        && formatValue[i + 1] != '#'
                        && i == formatValue.Length - 1)
                    {
                        result += @"\.";
                        continue;
                    }
                    if (i > p)
                    {
                        result += "\"\"";
                        result += result.Substring(i);
                        result += "\"\"";
                        break;
                    }
                }
                else if (formatValue[i] == '!')
                {
                    result += @"\";
                }
                else if (formatValue[i] == '"')
                {
                    int end = formatValue.IndexOf('"', (i + 1));
                    if (end == -1)
                    {
                        result += @"\";
                        result += formatValue[i];
                        continue;
                    }
                    result += formatValue.Substring(i, end-i+1);
                    i = end;
                    continue;
                }
                result += formatValue[i];
            }
            // An empty section, such as an empty zero or text slot, formats to an empty string
            // instead of the plain number.
            if (string.IsNullOrEmpty(result))
            {
                return "";
            }
            // Decimal and group separators come from the current culture.
            return string.Format("{0:" + result + "}", Math.Abs(oriDouble));
        }

        /// <summary>
        /// Parses value again in the current culture. en_US sections use InvariantCulture so "tt"
        /// gives AM/PM; all others use the current culture's names and designators.
        /// </summary>
        private string TransFormDate(string value, string formatValue, string culture)
        {
            DateTime datetime = DateTime.Parse(value);
            if (culture == "en_US")
            {
                return datetime.ToString(formatValue, CultureInfo.InvariantCulture);
            }
            else
            {
                return datetime.ToString(formatValue);
            }
        }

        /// <summary>
        /// Because string does not implement IFormattable, the format text leaves value unchanged;
        /// only an empty section turns it into "".
        /// </summary>
        private string TransFormText(string value,string formatValue)
        {
            if (string.IsNullOrEmpty(formatValue))
            {
                return "";
            }
            return string.Format("{0:" + formatValue+"}", value);
        }

        /// <summary>
        /// Rewrites the formatted number in Chinese numerals: "[DBnum1]" picks TransFormChinese1
        /// and any other tag picks TransFormChinese2. A leading "-" in the text puts "负" in front.
        /// </summary>
        private string TransFormChinese(string value, string formatValue)
        {
            if (string.IsNullOrEmpty(value))
            {
                return "";
            }
            string result = value;
            bool isNegitive;
            if (value.Substring(0, 1) == "-")
            {
                isNegitive = true;
            }
            else
            {
                isNegitive = false;
            }
            if (formatValue == "[DBnum1]")
            {
                result = TransFormChinese1(result);
            }else
            {
                result = TransFormChinese2(result);
            }
            if (isNegitive)
            {
                result = "负"+ result;
            }
            return result;
        }

        /// <summary>
        /// Maps each digit to a simple Chinese numeral, with zero as "Ｏ". It then rebuilds the
        /// whole-number part from the right with the place units 十, 百, 千, 万, 十, 百, 千, 亿, 十, 百,
        /// using only the last 11 digits. Fraction digits follow a "." as plain numerals with no
        /// units.
        /// </summary>
        private string TransFormChinese1(string value)
        {
            value = value.Replace("0", "Ｏ");
            value = value.Replace("1", "一");
            value = value.Replace("2", "二");
            value = value.Replace("3", "三");
            value = value.Replace("4", "四");
            value = value.Replace("5", "五");
            value = value.Replace("6", "六");
            value = value.Replace("7", "七");
            value = value.Replace("8", "八");
            value = value.Replace("9", "九");
            string result = "";
            string[] valueArray = value.Split('.');
            if (valueArray[0].Length > 0)
            {
                result = valueArray[0][valueArray[0].Length - 1].ToString();
            }
            if (valueArray[0].Length > 1)
            {
                result =  valueArray[0][valueArray[0].Length - 2].ToString() + "十" + result;
            }
            if (valueArray[0].Length > 2)
            {
                result = valueArray[0][valueArray[0].Length - 3].ToString() + "百" + result;
            }
            if (valueArray[0].Length > 3)
            {
                result = valueArray[0][valueArray[0].Length - 4].ToString() + "千" + result;
            }
            if (valueArray[0].Length > 4)
            {
                result =  valueArray[0][valueArray[0].Length - 5].ToString() + "万" + result;
            }
            if (valueArray[0].Length > 5)
            {
                result = valueArray[0][valueArray[0].Length - 6].ToString() + "十" + result;
            }
            if (valueArray[0].Length > 6)
            {
                result = valueArray[0][valueArray[0].Length - 7].ToString() + "百" + result;
            }
            if (valueArray[0].Length > 7)
            {
                result = valueArray[0][valueArray[0].Length - 8].ToString() + "千" + result;
            }
            if (valueArray[0].Length > 8)
            {
                result = valueArray[0][valueArray[0].Length - 9].ToString() + "亿" + result;
            }
            if (valueArray[0].Length > 9)
            {
                result = valueArray[0][valueArray[0].Length - 10].ToString() + "十" + result;
            }
            if (valueArray[0].Length > 10)
            {
                result = valueArray[0][valueArray[0].Length - 11].ToString() + "百" + result;
            }
            // Collapses zero units and runs of zeros. "1005" is built as 一千Ｏ百Ｏ十五; "Ｏ十"→"Ｏ" and
            // "Ｏ百"→"Ｏ" give 一千ＯＯ五, and "ＯＯ"→"Ｏ" gives 一千Ｏ五. "Ｏ万" keeps only 万, and a trailing zero
            // is cut, so "10" ends as 一十.
            result = result.Replace("Ｏ十", "Ｏ");
            result = result.Replace("Ｏ百", "Ｏ");
            result = result.Replace("ＯＯＯ", "Ｏ");
            result = result.Replace("ＯＯ", "Ｏ");
            result = result.Replace("Ｏ千", "Ｏ");
            result = result.Replace("Ｏ万", "万");
            result = result.Replace("亿Ｏ万", "亿Ｏ");
            result = result.Replace("ＯＯＯ", "Ｏ");
            result = result.Replace("ＯＯ", "Ｏ");
            if(result.Length > 0 && result.Substring(result.Length - 1) == "Ｏ")
            {
                result = result.Substring(0, result.Length - 1);
            }
            if (valueArray.Length > 1)
            {
                result += ".";
                for (int i = 0; i < valueArray[1].Length; i++)
                {
                    result += valueArray[1][i];
                }
            }
            return result;
        }

        /// <summary>
        /// Same steps as TransFormChinese1, but with the formal numerals 零, 壹 … 玖 and the units 拾,
        /// 佰, 仟, so "1005" gives 壹仟零伍.
        /// </summary>
        private string TransFormChinese2(string value)
        {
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
            string result = "";
            string[] valueArray = value.Split('.');
            if (valueArray[0].Length > 0)
            {
                result = valueArray[0][valueArray[0].Length - 1].ToString();
            }
            if (valueArray[0].Length > 1)
            {
                result = valueArray[0][valueArray[0].Length - 2].ToString() + "拾" + result;
            }
            if (valueArray[0].Length > 2)
            {
                result = valueArray[0][valueArray[0].Length - 3].ToString() + "佰" + result;
            }
            if (valueArray[0].Length > 3)
            {
                result = valueArray[0][valueArray[0].Length - 4].ToString() + "仟" + result;
            }
            if (valueArray[0].Length > 4)
            {
                result = valueArray[0][valueArray[0].Length - 5].ToString() + "万" + result;
            }
            if (valueArray[0].Length > 5)
            {
                result = valueArray[0][valueArray[0].Length - 6].ToString() + "拾" + result;
            }
            if (valueArray[0].Length > 6)
            {
                result = valueArray[0][valueArray[0].Length - 7].ToString() + "佰" + result;
            }
            if (valueArray[0].Length > 7)
            {
                result = valueArray[0][valueArray[0].Length - 8].ToString() + "仟" + result;
            }
            if (valueArray[0].Length > 8)
            {
                result = valueArray[0][valueArray[0].Length - 9].ToString() + "亿" + result;
            }
            if (valueArray[0].Length > 9)
            {
                result = valueArray[0][valueArray[0].Length - 10].ToString() + "拾" + result;
            }
            if (valueArray[0].Length > 10)
            {
                result = valueArray[0][valueArray[0].Length - 11].ToString() + "佰" + result;
            }
            result = result.Replace("零拾", "零");
            result = result.Replace("零佰", "零");
            result = result.Replace("零零零", "零");
            result = result.Replace("零零", "零");
            result = result.Replace("零仟", "零");
            result = result.Replace("零万", "万");
            result = result.Replace("亿零万", "亿零");
            result = result.Replace("零零零", "零");
            result = result.Replace("零零", "零");
            if (result.Length > 0 && result.Substring(result.Length - 1) == "零")
            {
                result = result.Substring(0, result.Length - 1);
            }
            if (valueArray.Length > 1)
            {
                result += ".";
                for (int i = 0; i < valueArray[1].Length; i++)
                {
                    result += valueArray[1][i];
                }
            }
            return result;
        }

        /// <summary>
        /// Maps a one-digit string to the same formal numerals TransFormChinese2 uses; any other
        /// input, including several digits, gives "".
        /// </summary>
        private string ChangeNum(string value)
        {
            switch(value)
            {
                case "0":
                    return "零";
                case "1":
                    return "壹";
                case "2":
                    return "贰";
                case "3":
                    return "叁";
                case "4":
                    return "肆";
                case "5":
                    return "伍";
                case "6":
                    return "陆";
                case "7":
                    return "柒";
                case "8":
                    return "捌";
                case "9":
                    return "玖";
            }
            return "";
        }

        /// <summary>
        /// Uses DateTime.TryParse in the current culture; TransForm calls it only after IsNumeric
        /// has returned false.
        /// </summary>
        private bool isDate(string value)
        {
            try
            {
                DateTime date;
                return DateTime.TryParse(value, out date);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Double.TryParse with default styles accepts group separators and exponents in the
        /// current culture, e.g. "1,234.5" or "1e3". The later Double.Parse calls use the same
        /// rules, so anything accepted here parses there too.
        /// </summary>
        private bool IsNumeric(string value)
        {
            try
            {
                double doubleValue;
                return Double.TryParse(value, out doubleValue);
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
