/*
 * Conversions for strings and a few value types, used for display, URLs, SQL text, colours and
 * file names. Methods that build image links share RemoteUrl, which is read from the
 * "FTPRemoteUrl" setting once, when the class is initialized. Several helpers defer to
 * ConvertHelper, StringHelper and DBFactory for conversion, truncation and database type.
 */
using System;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;

namespace MiviBex.Common
{
    public static class StringExtensions
    {
      


        /// <summary>
        /// 日期型转整型
        /// </summary>
        /// <param name="dateTime">时间</param>
        /// <returns>整型</returns>
        public static int DateToInt(this DateTime dateTime)
        {
            // Year, month and day with four, two and two digits give an eight-digit number. That
            // number fits in an int, so TryParse succeeds and the value is returned.
            var str = dateTime.ToString("yyyyMMdd");
            int value = 0;
            int.TryParse(str, out value);
            return value;
        }

      

        public static string DecimalToStr(this decimal value, int s)
        {
            // A whole number is printed without decimals, so 3.0m gives "3". Otherwise "f2" rounds
            // to two places, so 3.456m gives "3.46".
            if (value == Math.Truncate(value))
            {
                return ((int) value).ToString();
            }

            return value.ToString("f2");
        }

        /// <summary>
        /// 字符串安全截取
        /// </summary>
        /// <param name="var">目标</param>
        /// <param name="index">起始位置</param>
        /// <param name="length">长度</param>
        /// <returns></returns>
        public static string SafeSubString(this string var, int index, int length)
        {
            if (var == null) return null;
            // When index + length reaches past the end, the rest of the string from index is
            // returned. For example, "abcdef" with 2 and 10 gives "cdef".
            if (var.Length <= index + length)
                return var.Substring(index);
            else
                return var.Substring(index, length);
        }

        /// <summary>
        /// 长整型转字符
        /// </summary>
        /// <param name="var">字符</param>
        /// <param name="length">长度</param>
        /// <returns></returns>
        public static string LongToString(this long var, int length)
        {
            // Keeps exactly length digits. 12345 with length 3 keeps the last digits, "345", and
            // 42 with length 5 is padded to "00042".
            string varstr = var.ToString();
            //如果转成的位数比现有的大，则获取后面的指定位数集
            if (varstr.Length > length)
                varstr = varstr.Substring(varstr.Length - length);
            //如果转成的位数比现有的小，则往前面补0
            else if (varstr.Length < length)
            {
                while (varstr.Length < length)
                    varstr = "0" + varstr;
            }
            return varstr;
        }

        /// <summary>
        /// 整型转字符
        /// </summary>
        /// <param name="var">字符</param>
        /// <param name="length">长度</param>
        /// <returns></returns>
        public static string IntToString(this int var, int length)
        {
            // The int is widened to long, so the same truncation and padding rules apply.
            return LongToString(var, length);
        }

        /// <summary>
        /// 检测字符是否是空的
        /// </summary>
        /// <param name="o">目标</param>
        /// <returns></returns>
        public static bool IsNullOrEmpty(this string o)
        {
            return String.IsNullOrEmpty(o);
        }
        /// <summary>
        /// 检测字符是否是空的
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static bool IsNullOrWhiteSpace(this string o)
        {
            return string.IsNullOrWhiteSpace(o);
        }
        /// <summary>
        /// 替换html标记
        /// </summary>
        /// <param name="html"></param>
        /// <returns></returns>
        public static string ReplaceHtmlTag(this string html)
        {
            // Removes anything between "<" and ">". Entities such as &amp; are then dropped, not
            // decoded.
            string strText = System.Text.RegularExpressions.Regex.Replace(html, "<[^>]+>", "");
            strText = System.Text.RegularExpressions.Regex.Replace(strText, "&[^;]+;", "");
            return strText;
        }

        /// <summary>
        /// 去除空白
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static  string TrimNull(this object o)
        {
            // The value goes through ConvertHelper.ToString before trimming, so any object can be
            // passed.
            return ConvertHelper.ToString(o).Trim();
        }

        /// <summary>
        /// 首字母大写
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static string FirstLetterUpper(this string o)
        {
            if (o.IsNullOrEmpty())
            {
                return o;
            }
            // The first character uses the current culture's upper-casing; the rest is left
            // unchanged.
            return o.Substring(0, 1).ToUpper() + (o.Length > 1 ? o.Substring(1) : "");
        }

        /// <summary>
        /// 首字母小写
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static string FirstLetterLower(this string o)
        {
            if (o.IsNullOrEmpty())
            {
                return o;
            }
            // Mirrors FirstLetterUpper, using the current culture's lower-casing.
            return o.Substring(0, 1).ToLower() + (o.Length > 1 ? o.Substring(1) : "");
        }

        /// <summary>
        /// 转成远程域名图片（注意要在FTPRemoteUrl里配置好）
        /// </summary>
        /// <param name="o"></param>
        /// <param name="defaultUrl"></param>
        /// <returns></returns>
        private static string RemoteUrl = ConfigHelper.GetValue("FTPRemoteUrl");
        /// <summary>
        /// Shared by ToRemoteUrl, ToRemoteThumbnail and ToIconUrl as the base for relative paths.
        /// </summary>
        public static string ToRemoteUrl(this string o, string defaultUrl = "")
        {
            if (o.IsNullOrEmpty())
            {
                return defaultUrl;
            }
            if (!o.ToLower().Contains("http://") && !o.ToLower().Contains("https://"))
            {
                string remoteUrl = RemoteUrl.TrimEnd('/');
                return remoteUrl.TrimEnd('/') + "/" + o.TrimStart('/');
            }
            return o;
        }

        /// <summary>
        /// 缩略图
        /// </summary>
        /// <param name="o"></param>
        /// <param name="defaultUrl"></param>
        /// <returns></returns>
        public static string ToRemoteThumbnail(this string o, string defaultUrl = "")
        {
            if (o.IsNullOrEmpty())
            {
                return defaultUrl;
            }
            if (!o.ToLower().Contains("http://") && !o.ToLower().Contains("https://"))
            {
                string remoteUrl = RemoteUrl.TrimEnd('/');
                // "_100.jpg" is appended to both relative and absolute values. For example,
                // "img/a.png" becomes the base plus "/img/a.png_100.jpg".
                return remoteUrl.TrimEnd('/') + "/" + o.TrimStart('/') + "_100.jpg";
            }
            return o + "_100.jpg";
        }

        /// <summary>
        /// 分享图标
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static string ToIconUrl(this string o,int productType)
        {
            if (o.IsNullOrEmpty())
            {
                // An empty value falls back to a relative icon: product type 2 gets the video
                // image and every other type gets the app image.
                if (productType == 2)
                    return "../Images/video.png";

                return "../Images/app.png";
            }
            if (!o.ToLower().Contains("http://") && !o.ToLower().Contains("https://"))
            {
                string remoteUrl = RemoteUrl.TrimEnd('/');
                return remoteUrl.TrimEnd('/') + "/" + o.TrimStart('/');
            }
            return o;
        }
        /// <summary>
        /// 截取字符
        /// </summary>
        /// <param name="o"></param>
        /// <param name="length"></param>
        /// <param name="endDot"></param>
        /// <returns></returns>
        public static string ToSubString(this string o, int length, bool endDot = true)
        {
            if (o.IsNullOrEmpty())
            {
                return o;
            }
            // Calls StringHelper's three-argument SafeSubString, not the two-argument extension
            // defined in this class.
            return StringHelper.SafeSubString(o, length, endDot);
        }

        /// <summary>
        /// 分割
        /// </summary>
        /// <param name="o"></param>
        /// <param name="regex"></param>
        /// <returns></returns>
        public static string[] RegSplit(this string o, string regex)
        {
            // Regex.Escape makes the separator match literally, while IgnoreCase still applies.
            // For example, "aXbxc" split on "x" gives "a", "b", "c".
            return System.Text.RegularExpressions.Regex.Split(o, Regex.Escape(regex), RegexOptions.IgnoreCase);
        }

        public static string CutString(this string o, string start)
        {
           // Returns the tail of the string starting at the first " AS ", including it. The search
           // is case-sensitive.
           return o.Substring(o.IndexOf(" AS "));
        }

        public static string ToSqlTop(this string o, int topNum = 100)
        {
           

            // Only text whose upper-cased form starts with "SELECT " is changed; anything else is
            // returned as is. The checks for the "Top 100 percent" marker are case-sensitive.
            if (o.ToUpper().StartsWith("SELECT "))
            {
                // For the Kdb database type, the row limit is written as a LIMIT clause. It
                // replaces the marker text if present, or is appended at the end.
                if (DBFactory.DBMSType == CLDBCommon.DBMSTypes.Kdb)
                {
                    if (o.Contains("limit Top 100 percent "))
                    {
                        return o.Replace("limit Top 100 percent ", "limit " + topNum + " ");
                    }
                    return o + " limit " + topNum + " ";
                }
                else 
                {
                    if (o.Contains("SELECT Top 100 percent "))
                    {
                        return o.Replace("SELECT Top 100 percent ", "SELECT Top " + topNum + " ");
                    }
                    // Index 7 is just past "SELECT ", so "select a from t" with 5 becomes "select
                    // TOP 5 a from t".
                    return o.Insert(7, "TOP " + topNum + " ");
                }
            }
            else
            {
                return o;
            }
        }

        /// <summary>
        /// 转整型数组
        /// </summary>
        /// <param name="o"></param>
        /// <param name="seperator">分割符 ,|-|_</param>
        /// <returns></returns>
        public static int[] ToIntArray(this string o, char seperator = ',')
        {
            // Every piece becomes an entry, including empty ones: "1,,3" gives three entries. Each
            // piece is converted by ConvertHelper.ToInt32.
            string[] arr = o.Split(seperator);
            int[] intArr = new int[arr.Length];
            for (var i = 0; i < arr.Length; i++)
            {
                intArr[i] = ConvertHelper.ToInt32(arr[i]);
            }
            return intArr;
        }

        /// <summary>
        /// 颜色转换
        /// </summary>
        /// <param name="hexcolor"></param>
        /// <param name="opacity"></param>
        /// <returns></returns>
        public static string ColorToRgba(this string hexcolor, float opacity)
        {
            // ColorTranslator.FromHtml accepts "#RRGGBB" and named colours. "#FF0000" with opacity
            // 0.5 gives "rgba(255,0,0,0.5)".
            var color = System.Drawing.ColorTranslator.FromHtml(hexcolor);
            return string.Format("rgba({0},{1},{2},{3})", color.R, color.G, color.B, opacity);
        }

        public static Color ColorToRgba(this string rgba)
        {
            rgba = rgba.ToLower().Trim();
            if (rgba.StartsWith("rgba"))
            {
                var str = rgba.Replace("rgba(", "").TrimEnd(')');
                var temarr = str.Split(',');
                if (temarr.Length == 4)
                {
                    // Alpha arrives in the 0–1 range and is scaled to 0–255. 0.5 gives 127.5, and
                    // Math.Round rounds it to even, giving 128. Red, green and blue come from the
                    // first three parts.
                    return Color.FromArgb(ConvertHelper.ToInt32(Math.Round((double)(ConvertHelper.ToFloat(temarr[3]) * 255f))), ConvertHelper.ToInt16(temarr[0]), ConvertHelper.ToInt16(temarr[1]), ConvertHelper.ToInt16(temarr[2]));
                }
            }
            // Any text that is not a four-part "rgba(...)" value, including "rgb(...)", gives
            // transparent black.
            return Color.FromArgb(0, 0, 0, 0);
        }



        /// <summary>
        /// 文件操作相关
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public static string FilterInvalidChar(this string fileName)
        {
            // Slashes, backslashes, asterisks and angle brackets are removed. Colon and plus are
            // replaced with their full-width forms, so the visible text survives in a file name.
            fileName = fileName.Replace("\\", "")
                .Replace("/", "")
                .Replace(":", "：")
                .Replace("*", "")
                .Replace("+", "＋");
            fileName = fileName.Replace("?", "？")
                .Replace("\"", "”")
                .Replace("<", "")
                .Replace(">", "");
            return fileName;
        }


        /// <summary>
        /// 验证当前对象不为Null，不为String.Empty，"0"
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static bool NoNullAndNoZero(this string str)
        {
            // Whitespace-only text counts as empty. The "0" test is exact, so " 0 " passes. This
            // is the exact opposite of IsNullOrZero.
            return !string.IsNullOrWhiteSpace(str) && str != "0";
        }

        /// <summary>
        /// 验证当前对象为Null|String.Empty|"0"
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static bool IsNullOrZero(this string str)
        {
            return string.IsNullOrWhiteSpace(str) || str == "0";
        }
    }
}
