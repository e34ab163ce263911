/*
 * Defines type-code constants, small data carriers (link values, expression parameters, print
 * cells, call results) and a formatter that renders a numeric string with a spreadsheet-style
 * number format code. numberFormat picks a section of a semicolon-separated format based on the
 * value's sign, and createTerminalFormat turns that section into scaling, minimum digit counts,
 * grouping and an optional exponent. It builds the digit text, and injectIntoFormat lays the
 * digits back over the section's literal characters. Scientific sections go through toScientific,
 * which returns mantissa and exponent parts in the sci struct. No state is kept between calls.
 */
using System;
using System.Linq;
using ESBasic;
using System.Web;
using System.IO;
using System.Web.SessionState;
using System.Text.RegularExpressions;
using ES;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// 常量定义
    /// </summary>
    public class ConstVal
    {

        /// <summary>
        /// Integer codes that tell value types apart; nothing in this file reads them.
        /// </summary>
        public const int esTypeNum = 1;
        public const int esTypeString = 2;
        public const int esTypeDate = 3;
        public const int esTypeLogic = 4;  // 后台暂时没用到
        public const int esTypeVar = 5;  // 这个类型先不用了
        public const int esTypeNone = 0;  // 这个一般指js里的undefined,表示不存在这个参数
        public const int esTypePic = 6;  // 通过 byteArray?表示要传送的二进制内容;
        public const int esTypeLink = 7;

        /// <summary>
        /// 返回URLv指定的路径
        /// </summary>
        public const int esTypeUrl = 20;

        /// <summary>
        /// 打印分页组件的 页脚
        /// </summary>
        public const int esTypeFp = 21;

        public const int esType2dBarcode = 22;

        /// <summary>
        ///  对输入参数进行utf8的base64编码加密编码
        /// </summary>
        public const int esTypeEncode = 23;

        /// <summary>
        ///  request服务机用自己的私钥对参数进行签名处理;
        /// </summary>
        public const int esTypeSign = 24;
    }

    /// <summary>
    /// 超链接的值对象. 其本质是一个字符串表示一个编码(ID);  在传输界面值对象(DrawingObj)的过程中，需要DisplayValue也一起传过去， DisplayValue保存成 demoObj.__LinkValue字段
    /// 这个对象传输过去之后会转换为json：{Obj:object,Str:string}.  其中Obj是前台对象，Str是对应得字符;
    /// </summary>
    public class LinkVal
    {
        public string Disp;
        public string Path;  // 这个值也不用

        /// <summary>
        /// 编号
        /// </summary>
        public string No;

        /// <summary>
        /// 隐式类型转换： string To LinkVal, demoObj.name的值就是编号,因此直接进行隐式类型转换就可以实現：demoObj.name = "0017";
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public static implicit operator LinkVal(string val)
        {
            // Only No is set, so Disp stays null and ToString falls back to the number.
            LinkVal linkVal = new LinkVal();
            linkVal.No = val;
            return linkVal;
        }

        public override string ToString()
        {
            // Display text wins when present; a null or empty Disp yields No, which may itself be
            // null.
            if (!string.IsNullOrEmpty(this.Disp))
            {
                return this.Disp;
            }

            return this.No;
        }
    }

    /// <summary>
    /// 应用表达式时的参数
    /// </summary>
    public class LinkPara
    {
        public string fld;
        public CESEnum_BaseType bt;
        public string val;
        public int cond;
        public int fill;
    }

    /// <summary>
    /// 打印返回结果
    /// </summary>
    public class PostCell
    {
        public int t { get; set; }
        public int r { get; set; }
        public int c { get; set; }
        public string v { get; set; }
        public string txt { get; set; }
        public string src { get; set; }
        public string s { get; set; }
    }

    /// <summary>
    /// 函数返回结果
    /// </summary>
    public class Result
    {
        /// <summary>
        /// 函数执行结果
        /// </summary>
        public bool result;
        /// <summary>
        /// 错误码
        /// </summary>
        public int err;

        /// <summary>
        /// 错误描述
        /// </summary>
        public string desc;

        public string msg;
        /// <summary>
        /// 设置为错误；
        /// </summary>
        public void SetError()
        { 
        }
    }

    /// <summary>
    /// 数字执行ES格式
    /// </summary>
    public class Number
    {
        public static string numberFormat(string m_V, string sNfl)
        {
            double dNumber;
            // Text that does not parse as a double is returned unchanged.
            if (!double.TryParse(m_V, out dNumber))
            {
                return m_V;
            }

            // Drops each '_' together with the character after it, and every '*'.
            sNfl= Regex.Replace(sNfl, @"(_.?)|(\**)", "");
            sNfl = Regex.Replace(sNfl, @"^\s+|\s+$", "");
            // One section serves all values. With two sections, negatives use the second and
            // everything else, zero included, uses the first. With three or more, zero uses the
            // third, and sections after the third are ignored. Each recursive call passes a single
            // section, so it ends in the first branch.
            string[] rules = sNfl.Split(';');
            if (rules.Length == 1)
            {
                return createTerminalFormat(dNumber, sNfl);
            }
            else if (rules.Length == 2)
            {
                if (dNumber < 0)
                {
                    // The minus sign is removed before formatting, so the section "(0)" shows -5
                    // as "(5)".
                    double val = Math.Abs(dNumber);
                    return numberFormat(val.ToString(), rules[1]);
                }
                return numberFormat(m_V, rules[0]);
            }
            else if (rules.Length >= 3)
            {
                if (dNumber < 0)
                {
                    double val = Math.Abs(dNumber);
                    return numberFormat(val.ToString(), rules[1]);
                }
                else if (dNumber == 0)
                {
                    return numberFormat(m_V, rules[2]);
                }
                return numberFormat(m_V, rules[0]);
            }

            return m_V;
        }

        private static string createTerminalFormat(double val, string format)
        {
            // A non-empty section with no 0, # or ? placeholder prints nothing; an empty section
            // still yields the rounded integer.
            if ((format.Length > 0) && (!Regex.IsMatch(format, @"[0#?]")))
            {
                return string.Empty;
            }
            bool useSeps = false;
            string leftFormat = format;
            string rightFormat = "";
            int leftSize = 0;
            int rightSize = 0;
            int sciSize = 0;
            bool useSciSign = false;
            string sciSeparator = "";
            // pp counts the characters among 0 # ! . that follow a '!.' marker, ignoring quoted
            // text. Reversing makes the marker read '.!'. Later a '.' is inserted pp digits from
            // the right of the integer text, so "0!.00" with 1234 gives pp 2 and "12.34".
            int pp = Regex.Replace(new string(Regex.Replace(format, "\"(.*?)\"", "").Trim().Reverse().ToArray()), @"[^0#!.]", "").IndexOf(".!");
            format = format.Replace("!.", "");
            leftFormat = leftFormat.Replace("!.", "");
            // An exponent is recognised only when a '.' comes before the E/e. Group 1 keeps the
            // letter's case, a '+' forces a sign, and the count of zeros sets the exponent's
            // width.
            Match match = Regex.Match(format, @"\..*(e|E)([+-]?)(0+)");
            if (match.Success)
            {
                sciSeparator = match.Groups[1].Value;
                useSciSign = match.Groups[2].Value == "+";
                sciSize = match.Groups[3].Length;
                format = Regex.Replace(format,@"(e|E)([+-]?)(0+)", "");
            }
            // Splits at the first '.' and removes any later dots from both halves.
            match = Regex.Match(format, @"^([^.]*)\.(.*)$");
            if (match.Success)
            {
                leftFormat = Regex.Replace(match.Groups[1].Value, @"\.", "");
                rightFormat = Regex.Replace(match.Groups[2].Value, @"\.", "");
            }
            if (format.IndexOf("%") >= 0)
            {
                val *= 100;
            }
            // Commas at the end of the integer format, or before a non-placeholder literal, divide
            // by 1000 each, so "0," shows 12345 as "12".
            match = Regex.Match(leftFormat, @"(,+)(?:$|[^0#?,])");
            if (match.Success)
            {
                val /= Math.Pow(1000, match.Groups[1].Value.Length);
            }
            // A comma between placeholders turns on grouping; either kind of comma is then removed
            // from the integer format.
            if (Regex.IsMatch(leftFormat, @"[0#?],[0#?]"))
            {
                useSeps = true;
            }
            if (match.Success || useSeps )
            {
                leftFormat = Regex.Replace(leftFormat, @",", "");
            }
            // leftSize is the run starting at the first '0', which sets the minimum number of
            // integer digits: "#,##0" gives 1 and "000" gives 3.
            match = Regex.Match(leftFormat, @"0[0#?]*");
            if (match.Success)
            {
                leftSize = match.Groups[0].Value.Length;
            }
            // Counts only the placeholders at the start of the fraction format; an empty match
            // gives 0.
            match = Regex.Match(rightFormat, @"[0#?]*");
            if (match.Success)
            {
                rightSize = match.Groups[0].Value.Length;
            }
            string leftText = "";
            string rightText = "";
            sci s = new sci();
            if (sciSize > 0)
            { 
                s = toScientific(val, leftSize, rightSize, sciSize, useSciSign);
                leftText = s.l;
                rightText = s.r;
            }
            else
            {

                // Math.Round defaults to banker's rounding, so 2.5 with no decimals becomes 2. The
                // fixed-point text is then split at '.'.
                double dblx = Math.Round(val, rightSize);
                leftText = dblx.ToString("F" + rightSize, DftFormat.DftCulture);
                rightText = (leftText.IndexOf(".") == -1) ? "" : leftText.Substring(leftText.IndexOf(".") + 1);
                leftText = (leftText.IndexOf(".") == -1) ? leftText : leftText.Substring(0, leftText.IndexOf("."));

                // The '-' is lifted off before zero padding, so the zeros go between sign and
                // digits: -5 with "00" becomes "-05".
                if (val < 0)
                {
                    leftText = "-" + leftText.Substring(1).PadLeft(leftSize, '0');
                }
                else
                {
                    leftText = leftText.PadLeft(leftSize, '0');
                }
            }
            // Grouping reparses the integer text and applies N0 under the current culture.
            if (useSeps)
            {
                leftText = addSeparators(leftText);
            }
            // Integer text no longer than pp is padded to pp+1 digits, so a digit stays before the
            // inserted '.': 5 with pp 2 becomes "0.05".
            if (pp != -1)
            {
                if (leftText.Length <= pp)
                {
                    leftText = leftText.PadLeft(pp + 1, '0');
                }
                leftText = leftText.Substring(0, leftText.Length - pp) + "." +
                    leftText.Substring(leftText.Length - pp);
            }

            // Reversing both the digits and the format fills the placeholders from the right, and
            // surplus digits spill to the left. For 1234 with "#,##0", "4,321" goes into "0###"
            // and comes back as "1,234".
            leftText =string.Join("", injectIntoFormat(string.Join("", leftText.Reverse()), string.Join("", leftFormat.Reverse()), true).Reverse());
            if (rightSize > 0)
            {
                // Fraction digits fill from the left, and any extras are dropped.
                rightText = injectIntoFormat(rightText, rightFormat, false);
            }
            if (sciSize > 0)
            {
                // Appends the E letter and the exponent after each block of rightSize fraction
                // digits. For 12345 with "0.00E+00", "23" becomes "23E+04", giving "1.23E+04".
                rightText = Regex.Replace(rightText, "(\\d{" + rightSize + "})", ("$1" + sciSeparator) + s.s);
            }
            // The '.' is added only when there is fraction text.
            return (leftText + (!string.IsNullOrEmpty(rightText) ? ("." + rightText) : "") );
        }



     

        /// <summary>
        /// Each 0, # or ? in the format consumes one character of val, and other format characters
        /// are copied as they are. The loop stops when val or the remaining placeholders run out,
        /// and leftover format text is then appended. Finally '#' and '"' are dropped and '?'
        /// becomes a space, so unfilled '0' slots print as zeros.
        /// </summary>
        private static string injectIntoFormat(string val, string format, bool stuffExtras)
        {
            int n = 0;
            int index = 0;
            string ret = "";
            // A trailing '-' (a reversed negative) is held back and re-added after the digits.
            bool neg = val.Length > 0 && val[val.Length - 1] == '-';
            if (neg)
            {
                val = val.Substring(0, val.Length - 1);
            }
            // True only for the exact text "0"; in that case ? slots print a space instead of the
            // digit.
            bool zero = val == "0";
            while (n < (format.Length) && ((index < val.Length) && Regex.IsMatch(format.Substring(n), @"[0#?]")))
            {
                char ch = format[n];
                if (Regex.IsMatch(ch.ToString(), @"[0#?]"))
                {
                    if (zero && format[n].ToString() == "?")
                    {
                        ret = ret + " ";
                    }
                    else
                    {
                        // A '-' that reaches a placeholder prints as "0".
                        if (val[index] != '-')
                        {
                            ret = ret + val[index];
                        }
                        else
                        {
                            ret = ret + "0";
                        }
                    }
                    index++;
                }
                else
                {
                    ret = ret + format[n];
                }
                n++;
            }
            if ((neg && (index == val.Length)))
            {
                ret = ret + "-";
            }
            // Leftover digits are appended only when stuffExtras is set; the held-back sign still
            // follows them.
            if (index < val.Length)
            {
                if (stuffExtras)
                {
                    ret = ret + val.Substring(index);
                }
                if (neg)
                {
                    ret = ret + "-";
                }
            }
            if (n < format.Length)
            {
                ret = ret + format.Substring(n);
            }
            return Regex.Replace(Regex.Replace(Regex.Replace(ret, @"#", ""), @"""", ""), @"\?", " ");
        }

        /// <summary>
        /// double.Parse and N0 both use the current culture.
        /// </summary>
        private static string addSeparators(string val)
        {
            double fDate = double.Parse(val);
            return fDate.ToString("N0");
        }

        /// <summary>
        /// Holds the mantissa's integer digits, its fraction digits and the signed exponent text.
        /// </summary>
        private struct sci
        {
            public string l;
            public string r;
            public string s;
        }

        private static sci toScientific(double val, int ldigits, int rdigits, int scidigits, bool showsign)
        {
            sci rValue = new sci();
            rValue.l = "";
            rValue.r = "";
            rValue.s = "";
            string expsign = "";
            // Takes the absolute value with one more decimal than the mantissa needs and trims
            // zeros at both ends: 12345 with 1+2 digits gives "12345.".
            string sciDigits = Math.Abs(val).ToString("F" + (ldigits + rdigits + 1)).Trim(new char[] { '0' });
            // Removes the '.', places a point after ldigits+rdigits digits and rounds: "12345"
            // becomes 123.45 and then "123".
            string dg = Math.Round(double.Parse(Regex.Replace(sciDigits.Replace(".", ""), "(\\d{" + (ldigits + rdigits) + "})(.*)", "$1.$2"))).ToString("F0");
            // Is 1 when rounding adds a digit, as 999.6 becoming "1000"; the exponent is then
            // raised by one.
            int carry = (dg.Length > ldigits + rdigits) ? 1 : 0;
            if (dg.Length >= ldigits)
            {
                dg = dg.Substring(0, ldigits) + "." + dg.Substring(ldigits);
            }
            else
            {
                dg = dg + ".";
            }
            int exp = 0;
            // Takes the digits before the point, minus leading zeros, minus the mantissa's integer
            // digits: for "12345." this is 5 - 0 - 1 = 4. A negative result is raised by one.
            exp = (sciDigits.IndexOf(".") - sciDigits.IndexOfAny("123456789".ToCharArray())) - dg.IndexOf(".");
            if (exp < 0)
            {
                exp++;
            }
            exp += carry;
            rValue.l = (((val < 0) ? "-" : "") + dg.Substring(0, dg.IndexOf(".")).PadLeft(ldigits, '0'));
            rValue.r = dg.Substring(dg.IndexOf(".") + 1);
            if (exp < 0)
            {
                expsign = "-";
            }
            else if (showsign)
            {
                expsign = "+";
            }
            // The exponent is zero-padded to scidigits. '-' appears whenever it is negative, '+'
            // only with showsign: 4 with two digits gives "+04".
            rValue.s = expsign + Math.Abs(exp).ToString("F0").PadLeft(scidigits, '0');
            return rValue;
        }

    }
}
