/*
 * Extension helpers that turn dates, decimals and numbers into fixed-form text and reshape
 * strings, HTML, SQL text and file names. Most methods are standalone one-step conversions.
 * IntToString reuses LongToString, and the first-letter and ToSubString helpers check
 * IsNullOrEmpty first. TrimNull, ToSubString and ToIntArray pass their work on to ConvertHelper
 * and StringHelper.
 */
using System.Text.RegularExpressions;

namespace EsWeb
{
    internal static class StringExtensions
    {

        public static int DateToInt(this System.DateTime dateTime)
        {
            // Eight digits in year-month-day order always fit in an int, and later days give
            // larger numbers.
            var str = dateTime.ToString("yyyyMMdd");
            var i = 0;
            // If parsing fails, TryParse leaves i at 0, so 0 is returned.
            int.TryParse(str, out i);
            return i;
        }

        public static string DecimalToStr(this decimal value, int s)
        {
            // Whole values print without decimals, so 5.00m gives "5", while 3.456m gives "3.46".
            // The cast requires the value to fit in int.
            if (value == System.Math.Truncate(value))
            {
                var i = (int)value;
                return i.ToString();
            }
            return value.ToString("f2");
        }

        /// <summary>
        ///  安全截取字符串
        /// </summary>
        public static string SafeSubString(this string var, int index, int length)
        {
            if (var == null)
                return null;
            
            // When index plus length reaches or passes the end, the rest from index is returned,
            // so "abcde" with 2 and 10 gives "cde".
            return var.Length <= index + length ? var.Substring(index) : var.Substring(index, length);
        }

        /// <summary>
        ///  转换为定长的字符串
        /// </summary>
        public static string LongToString(this long var, int length)
        {
            var result = var.ToString();
            // 12345 with length 3 keeps "345", and 42 with length 5 pads to "00042".
            if (result.Length > length)
                //超长时保留右侧
                result = result.Substring(result.Length - length);
            else if (result.Length < length)
                //左侧补零
                for (; result.Length < length; result = "0" + result)
                {
                }
            return result;
        }

        /// <summary>
        ///  转换为定长的字符串
        /// </summary>
        public static string IntToString(this int var, int length)
        {
            return ((long)var).LongToString(length);
        }

        /// <summary>
        ///  字符串是否为空
        /// </summary>
        public static bool IsNullOrEmpty(this string o)
        {
            return string.IsNullOrEmpty(o);
        }

        /// <summary>
        ///  字符串是否为空
        /// </summary>
        public static bool IsNullOrWhiteSpace(this string o)
        {
            return string.IsNullOrWhiteSpace(o);
        }

        /// <summary>
        ///  替换html标记
        /// </summary>
        public static string ReplaceHtmlTag(this string html)
        {
            // Tags are stripped first, then entity references, so "<b>a&amp;b</b>" becomes "ab".
            var strText = Regex.Replace(html, "<[^>]+>", "");
            strText = Regex.Replace(strText, "&[^;]+;", "");
            return strText;
        }

        /// <summary>
        ///  对象(null 和 DBNull.Value) 转换为空字符串
        /// </summary>
        public static string TrimNull(this object o)
        {
            // Trim is applied to whatever ConvertHelper.ToString returns for the object.
            return ConvertHelper.ToString(o).Trim();
        }

        /// <summary>
        ///  首字母大写
        /// </summary>
        public static string FirstLetterUpper(this string o)
        {
            if (o.IsNullOrEmpty())
                return o;
            return o.Substring(0, 1).ToUpper() + (o.Length > 1 ? o.Substring(1) : "");
        }

        /// <summary>
        ///  首字母小写
        /// </summary>
        public static string FirstLetterLower(this string o)
        {
            if (o.IsNullOrEmpty())
                return o;
            return o.Substring(0, 1).ToLower() + (o.Length > 1 ? o.Substring(1) : "");
        }

        /// <summary>
        ///  超出长度用...代替
        /// </summary>
        public static string ToSubString(this string o, int length, bool endDot = true)
        {
            if (o.IsNullOrEmpty()) return o;
            return StringHelper.SafeSubString(o, length, endDot);
        }

        /// <summary>
        /// 按字符串匹配分割字符串
        /// </summary>
        public static string[] RegSplit(this string o, string regex)
        {
            // The separator is escaped, so it matches literally but ignoring case: "aANDb" split
            // on "and" gives "a" and "b".
            return Regex.Split(o, Regex.Escape(regex), RegexOptions.IgnoreCase);
        }

        /// <summary>
        ///  从 " AS " 处截取字符串
        /// </summary>
        public static string CutString(this string o, string start)
        {
            // The result keeps the leading space before AS. IndexOf is case-sensitive, and returns
            // -1 when the text is absent, which makes Substring throw.
            return o.Substring(o.IndexOf(" AS "));
        }

        /// <summary>
        /// 动态插入Top
        /// </summary>
        public static string ToSqlTop(this string o, int topNum = 100)
        {
            // Index 7 falls just after "SELECT ", so "select * from t" with 10 becomes "select TOP
            // 10 * from t".
            if (o.ToUpper().StartsWith("SELECT "))
                return o.Insert(7, "TOP " + topNum + " ");
            return o;
        }

        /// <summary>
        ///  转成int[]数组
        /// </summary>
        public static int[] ToIntArray(this string o, char seperator = ',')
        {
            // Each piece is converted by ConvertHelper.ToInt32. An empty string still yields one
            // element.
            var arry = o.Split(new char[] { seperator });
            var intArry = new int[arry.Length];
            for (var i = 0; i < arry.Length; i++)
            {
                intArry[i] = ConvertHelper.ToInt32(arry[i]);
            }
            return intArry;
        }
        /// <summary>
        /// 过滤windows特殊字符,：等
        /// </summary>
        public static string FilterInvalidChar(this string fileName)
        {
            // Slashes, asterisks and angle brackets are removed, while colon, plus, question mark
            // and quote become full-width lookalikes so the text stays readable.
            fileName = fileName.Replace(@"\", "").Replace("/", "").Replace(":", "：").Replace("*", "").Replace("+", "＋");
            fileName = fileName.Replace("?", "？").Replace("\"", "”").Replace("<", "").Replace(">", "");
            return fileName;
        }
    }
}
