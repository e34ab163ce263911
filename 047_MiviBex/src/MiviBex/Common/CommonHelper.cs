/*
 * Static helpers for a web application. They generate random codes and tokens, truncate text by
 * byte length, and convert values leniently, falling back to zero, a default or the current time.
 * They also cache appSettings lookups, escape URLs and XML, find client and host IPs, compute week
 * date ranges, write amounts as Chinese uppercase money text, and apply regex-based text filters.
 * The members are independent and need no call order. The only shared state is the concurrent
 * appSettings cache and the lazily resolved host IP string, both kept for the process lifetime.
 * The money converters share the numeral and unit arrays and ReverseString, and FormatIP pads each
 * part through FillStr.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Text;
using System.Text.RegularExpressions;

using System.Web;

namespace MiviBex.Common
{
    /// <summary>
    /// 描述:工具类
    /// </summary>
    public class CommonHelper
    {
        /// <summary>
        /// 随机数数组
        /// </summary>
        private static readonly string[] Numbers = new[] { "0", "1", "2", "3", "4", "5", "6", "7", "8", "9" };


        /// <summary>
        /// 字母数组
        /// </summary>
        private static readonly string[] Letters = new[] { "a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z",
            "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z" };

        /// <summary>
        /// 配置文件键值缓存
        /// </summary>
        private static System.Collections.Concurrent.ConcurrentDictionary<string, string> _configDataScriptionDic = new System.Collections.Concurrent.ConcurrentDictionary<string, string>();

        /// <summary>
        /// 本机IP缓存
        /// </summary>
        private static string _hostIP;

        /// <summary>
        /// 全角数字 
        /// </summary>
        private static string[] _rmbumU = new[] { @"零", "壹", "贰", "叁", "肆",  
            "伍", "陆", "柒", "捌", "玖", "拾" };

        /// <summary>
        /// 全角单位
        /// </summary>
        private static string[] _rmblevU2 = new[] { "", "拾", "佰", "仟", "万", "拾", "佰", "仟", "亿", "拾", "佰", "仟", "万" };

        /// <summary>
        /// 全角单位
        /// </summary>
        private static string[] _rmblevU4 = new[] { "", "拾", "佰", "仟", "万", "拾", "佰", "仟", "亿", "拾", "佰", "仟", "万" };

        /// <summary>
        /// 全角单位
        /// </summary>
        private static string[] _rmblevU6 = new[] { "角", "分" };
        /// <summary>
        /// 获取随机数字字符串
        /// </summary>
        /// <param name="length">随机数长度</param>
        /// <param name="randomType">随机数范围</param>
        /// <param name="random">随机数对象</param>
        /// <returns>返回随机字符串</returns>
        public static string RandomWords(int length, RandomType randomType, Random random = null)
        {
            // Passes no exclusion list, so every character of the chosen sets stays in the pool.
            return RandomWords(length, randomType, random, null);
        }

        /// <summary>
        /// 获取随机数字字符串
        /// </summary>
        /// <param name="length">随机数长度</param>
        /// <param name="randomType">随机数范围</param>
        /// <param name="random">随机数对象</param>
        /// <param name="excludes">被排除项</param>
        /// <returns>返回随机字符串</returns>
        public static string RandomWords(int length, RandomType randomType, Random random, string[] excludes)
        {
            // The pool is built from the flags: digits first, then lowercase and uppercase
            // letters, and the two sets do not overlap. If neither flag is set the pool is empty,
            // and for any length above zero the indexing below throws ArgumentOutOfRangeException.
            List<string> numbers = new List<string>();
            if (randomType.HasFlag(RandomType.Numbers))
            {
                numbers.AddRange(Numbers);
            }
            if (randomType.HasFlag(RandomType.Letters))
            {
                numbers.AddRange(Letters);
            }

            var sb = new StringBuilder();
            if (random == null)
            {
                // Without a caller-supplied Random, a new one is seeded from the hash of a fresh
                // GUID instead of the clock, so instances created in the same tick still get
                // different sequences. Passing one in lets callers reuse a single generator.
                random = new Random(Guid.NewGuid().GetHashCode());
            }

            if (excludes != null)
            {
                foreach (var exclude in excludes)
                {
                    // List.Remove drops only the first match, which is enough because each
                    // character is in the pool once. Exclusions not in the pool are ignored.
                    // Excluding everything leaves an empty pool with the same exception as above.
                    numbers.Remove(exclude);
                }
            }

            for (var i = 0; i < length; i++)
            {
                // Next's upper bound is exclusive, so n covers every index. Each position is drawn
                // on its own, so characters may repeat, and a length of zero or less yields an
                // empty string.
                var n = random.Next(0, numbers.Count);
                sb.Append(numbers[n]);
            }

            return sb.ToString();
        }

        #region  随机token  ------------------------

        /// <summary>
        /// 随机token  ，原来用于预防30秒多次提交
        /// </summary>
        /// <returns></returns>
        public static string GenToken()
        {
            // The "N" format gives 32 lowercase hex digits with no hyphens, so the token fits into
            // forms or URLs without escaping.
            Guid g = Guid.NewGuid();
            return g.ToString("N");
        }
        #endregion

        #region 截取字符串长度 +++++++++++++

        /// <summary>
        /// 截取字符串长度，包括中文
        /// </summary>
        /// <param name="str"></param>
        /// <param name="len">希望截取的长度，汉字算两个字符</param>
        /// <returns></returns>
        public static string CutString(string str, int len)
        {
            // Null or empty input, or a limit of zero or less, gives an empty string rather than
            // an exception.
            if (string.IsNullOrEmpty(str) || len <= 0)
            {
                return "";
            }
            // Length is measured in bytes of Encoding.Default, the system ANSI code page on .NET
            // Framework. Under a double-byte Chinese code page each Chinese character counts as
            // two bytes and each ASCII character as one. A string whose whole byte count fits is
            // returned as it is.
            int l = Encoding.Default.GetByteCount(str);
            if (l <= len)
            {
                return str;
            }
            int tempNum = 0;
            // Bytes are summed character by character until the limit is reached or passed. Under
            // such a code page, "ab中文" with len 4 hits 4 exactly at 中, giving "ab中". With len 3
            // the sum jumps from 2 to 4 at 中, so that character is dropped and "ab" is returned,
            // which keeps the result within len bytes.
            for (int i = 0; i < str.Length; i++)
            {
                int charNum = Encoding.Default.GetByteCount(new char[] { str[i] });
                tempNum = tempNum + charNum;
                if (tempNum == len)
                {
                    // 截取key的长度 
                    str = str.Substring(0, i + 1);
                    break;
                }
                if (tempNum > len)
                {
                    // 截取key的长度 
                    str = str.Substring(0, i);
                    break;
                }
                continue;
            }
            return str;
        }

        #endregion


        #region 格式化时间字符串+++++++++++++

        /// <summary>
        ///  格式化时间字符串  
        /// </summary>
        /// <param name="dTime">待格式化的时间字符串</param>
        /// <param name="format">要格式化成的样式</param>
        /// <returns></returns>
        public static string ToDateTime(object dTime, string format)
        {
            // dTime is turned into text and parsed with the current culture. Null input or text
            // that does not parse yields an empty string, not an exception.
            string retStr = string.Empty;
            DateTime dt = DateTime.Now;

            if (dTime != null && DateTime.TryParse(dTime.ToString(), out dt))
            {
                // An empty format falls back to the "yyyy-MM-dd HH:mm:ss" pattern. A null format
                // passes this check, and DateTime.ToString(null) then uses the current culture's
                // general "G" pattern.
                if (format != "")
                {
                    retStr = dt.ToString(format);
                }
                else
                {
                    retStr = dt.ToString("yyyy-MM-dd HH:mm:ss");
                }
            }
            return retStr;
        }

        #endregion

        #region 获取配置文件中的键值对，动态初始缓存

        /// <summary>
        /// 获取配置文件中的键值对，动态初始缓存
        /// </summary>
        /// <param name="xmlstr"></param>
        /// <returns></returns>
        public static string GetConfigData(string xmlstr)
        {

            // GetOrAdd returns the value stored on the first call for a key and keeps it for the
            // process lifetime, so later edits to appSettings are not seen. The AppSettings lookup
            // in the argument still runs on every call. A missing key caches null, and a null key
            // makes the dictionary throw ArgumentNullException.
            return _configDataScriptionDic.GetOrAdd(xmlstr, ConfigurationManager.AppSettings[xmlstr]);
        }

        /// <summary>
        /// 获取配置文件中的键值对，如果取不，返回默认值
        /// </summary>
        /// <param name="xmlstr"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        public static string GetConfigData(string xmlstr, string defaultValue = "")
        {
            // A call with only the key binds to the overload above, because C# prefers the
            // candidate that needs no default argument. This overload runs only when defaultValue
            // is passed, and it reads and fills the same cache.
            string str = _configDataScriptionDic.GetOrAdd(xmlstr, ConfigurationManager.AppSettings[xmlstr]);

            // Null or empty values map to defaultValue. The default itself is never cached, so
            // callers can pass different defaults for the same key.
            return str == null || str == ""
            ? defaultValue
            : str;
        }
        #endregion

        #region url编码,避免url中的汉字出现乱码+++++++++++

        /// <summary>
        /// url编码,避免url中的汉字出现乱码
        /// </summary>
        /// <param name="str">字符串</param>
        /// <returns></returns>
        public static string UrlEncodeUTF8(string str)
        {
            // Null or empty gives "". Other text is encoded as UTF-8 bytes in %XX form with spaces
            // written as '+', matching the decoding in UrlDecodeUTF8.
            if (string.IsNullOrEmpty(str)) return "";
            return HttpUtility.UrlEncode(str, System.Text.Encoding.UTF8);
        }

        /// <summary>
        /// url解码,转地址栏的汉字正常显示
        /// </summary>
        /// <param name="str">字符串</param>
        /// <returns></returns>
        public static string UrlDecodeUTF8(string str)
        {
            // Decodes %XX sequences as UTF-8 and turns '+' into a space. Null or empty gives "".
            if (string.IsNullOrEmpty(str)) return "";
            return HttpUtility.UrlDecode(str, System.Text.Encoding.UTF8);
        }

        #endregion

        #region 转化为xml格式的文本 +++++++++++

        /// <summary>
        /// 转化为xml格式的文本
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static string ToXMLStr(string str)
        {
            if (string.IsNullOrEmpty(str)) return "";
            // The ampersand must be replaced first. Done later, it would also escape the
            // ampersands of the entities added by the following lines, turning "<" into
            // "&amp;lt;". Single quotes are left as they are.
            str = str.Replace("&", "&amp;");
            str = str.Replace("<", "&lt;");
            str = str.Replace(">", "&gt;");
            str = str.Replace("\"", "&quot;");
            return str;
        }

        #endregion

        #region 类型转换方法+++++++++

        /// <summary>
        /// 强转成int
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static int ObjectToInt(object o)
        {

            int i = 0;

            try

            {

                // Convert.ToInt32 maps null to 0, parses strings with the current culture and
                // rounds fractional numbers to the nearest even integer, so 2.5 gives 2 and 3.5
                // gives 4. Format, cast and overflow errors are swallowed and also yield 0, so a 0
                // result cannot tell a real zero from a failure.
                i = Convert.ToInt32(o);

            }

            catch

            {

                i = 0;

            }

            return i;
        }

        /// <summary>
        /// 强转成int
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static int StringToInt(string s)
        {
            int i;
            // TryParse writes 0 on failure, so null, empty, "12.5" and out-of-range text all
            // return 0. The integer style rejects the decimal point.
            int.TryParse(s, out i);
            return i;
        }


        /// <summary>
        /// 强转
        /// </summary>
        /// <param name="str"></param>
        /// <param name="splitStr"></param>
        /// <returns></returns>
        public static int[] StringToInts(string str, string splitStr)
        {
            // A null str throws NullReferenceException. Empty pieces are dropped before parsing
            // and pieces that do not parse become 0, so "1,,a,3" split on "," gives {1, 0, 3}.
            var sArray = str.Split(new[] { splitStr }, StringSplitOptions.RemoveEmptyEntries);

            var ret = new int[sArray.Length];
            for (var i = 0; i < sArray.Length; i++)
            {
                ret[i] = 0;
                int.TryParse(sArray[i], out ret[i]);
            }

            return ret;
        }
        /// <summary>
        /// 强转成Long型
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static long StringToLong(string s)
        {
            long i;
            // Same rule as StringToInt over the long range: text that does not parse gives 0.
            long.TryParse(s, out i);
            return i;
        }


        /// <summary>
        /// 强转成Long型
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static long ObjectToLong(object o)
        {

            long i = 0;

            try

            {

                // Same rules as ObjectToInt with a 64-bit target: null and any conversion failure
                // give 0.
                i = Convert.ToInt64(o);

            }

            catch

            {

                i = 0;

            }

            return i;

        }

        /// <summary>
        /// 强转成decimal型
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static decimal ObjectToDecimal(object o)
        {
            decimal value = 0;

            try
            {
                // Null and conversion failures give 0. Strings are parsed with the current
                // culture's decimal separator.
                value = Convert.ToDecimal(o);
            }
            catch
            {
                value = 0;
            }

            return value;
        }


        /// <summary>
        /// 强转成double型
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static double ObjectToDouble(object o)
        {
            double value = 0;

            try
            {
                // Null and conversion failures give 0. Strings are parsed with the current
                // culture.
                value = Convert.ToDouble(o);
            }
            catch
            {
                value = 0;
            }

            return value;
        }



        /// <summary>
        /// 强转成decimal
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static decimal StringToDecimal(string s)
        {
            decimal d;
            // Parsed with the current culture. A failure leaves 0.
            decimal.TryParse(s, out d);
            return d;
        }

        /// <summary>
        /// 强转成DateTime
        /// </summary>
        /// <param name="o"></param>
        /// <returns></returns>
        public static DateTime ObjectToDateTime(object o)
        {
            // Convert.ToDateTime maps null to DateTime.MinValue, so only a failed conversion falls
            // back to the current time. That covers unparsable text, or a boxed number, which
            // throws InvalidCastException.
            var retvalue = DateTime.Now;

            try
            {
                retvalue = Convert.ToDateTime(o);
            }
            catch
            {
                retvalue = DateTime.Now;
            }
            return retvalue;
        }

        /// <summary>
        /// 强转成DateTime
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static DateTime StringToDateTime(string s)
        {
            // A null string converts to DateTime.MinValue. Text that does not parse under the
            // current culture gives the current time instead.
            var retvalue = DateTime.Now;

            try
            {
                retvalue = Convert.ToDateTime(s);
            }
            catch (Exception)
            {
                retvalue = DateTime.Now;
            }
            return retvalue;
        }

        /// <summary>
        /// 强转成bool，默认字符串处理
        /// </summary>
        /// <param name="objBool">要转换值。</param>
        /// <param name="defaultValue">转换异常时返回的默认值。</param>
        /// <returns>返回bool。</returns>
        public static bool StringToBoolean(object objBool, bool defaultValue)
        {
            // Null and DBNull return the default at once. The "y" and "n" checks are ordinal and
            // case-sensitive, while the other words ignore case.
            if ((objBool == null) || (objBool is DBNull))
                return defaultValue;

            bool returnBool;
            string tmpStr = objBool.ToString();
            if ("y".Equals(tmpStr) || "是".Equals(tmpStr, StringComparison.CurrentCultureIgnoreCase) || "on".Equals(tmpStr, StringComparison.CurrentCultureIgnoreCase) ||
                "1".Equals(tmpStr, StringComparison.CurrentCultureIgnoreCase))
                return true;
            else if ("n".Equals(tmpStr) || "否".Equals(tmpStr, StringComparison.CurrentCultureIgnoreCase) || "off".Equals(tmpStr, StringComparison.CurrentCultureIgnoreCase) ||
                     "0".Equals(tmpStr, StringComparison.CurrentCultureIgnoreCase))
            {
                return false;
            }

            // bool.TryParse accepts "true" or "false" in any case with surrounding whitespace.
            // Otherwise Convert.ToBoolean handles boxed numbers, where any nonzero value gives
            // true, so 2 gives true. Text such as "Y" or "yes" throws FormatException there and
            // falls back to defaultValue.
            if (bool.TryParse(tmpStr, out returnBool))
            {
                return returnBool;
            }

            try
            {
                return Convert.ToBoolean(objBool);
            }
            catch
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// 强转成Float型，默认字符串处理
        /// </summary>
        /// <param name="objFloat">要转换值。</param>
        /// <param name="defaultValue">转换异常时返回的默认值。</param>
        /// <returns>返回float。</returns>
        public static float StringToFloat(object objFloat, float defaultValue)
        {
            if ((objFloat == null) || (objFloat is DBNull))
                return defaultValue;

            float returnFloat;

            // The value's text is parsed with the current culture first. If that fails,
            // Convert.ToSingle tries the boxed value itself, and any exception from it gives
            // defaultValue.
            if (float.TryParse(objFloat.ToString(), out returnFloat))
            {
                return returnFloat;
            }

            try
            {
                return Convert.ToSingle(objFloat);
            }
            catch
            {
                return defaultValue;
            }
        }


        /// <summary>
        /// 空string转换为""（空字符串）
        /// </summary>
        /// <param name="canNullStr"></param>
        /// <returns></returns>
        public static string NotNullStr(object canNullStr)
        {
            // Null and DBNull become "". Other values go through Convert.ToString, which formats
            // numbers and dates with the current culture.
            if (canNullStr == null || canNullStr is DBNull)
            {
                return "";
            }
            return Convert.ToString(canNullStr);
        }

        /// <summary>
        /// 空string转换为""（空字符串）
        /// </summary>
        /// <param name="canNullStr"></param>
        /// <returns></returns>
        public static string NotNullStr(object canNullStr, string defaultStr)
        {
            if (canNullStr == null || canNullStr is DBNull)
            {
                // A null or empty defaultStr falls back to "", so the fallback for a missing value
                // is never null.
                if (string.IsNullOrEmpty(defaultStr))
                {
                    return "";
                }
                else
                {
                    return defaultStr;
                }

            }
            return Convert.ToString(canNullStr);
        }

        #endregion

        #region 生成完整的区号与电话
        /// <summary>
        /// 根据传入的区号、电话，转换成完整的区号+电话
        /// </summary>
        /// <param name="areaCode">区号</param>
        /// <param name="telephone">电话</param>
        /// <returns></returns>
        public static string GetFullTelephone(string areaCode, string telephone)
        {
            var t = string.Empty;
            // areaCode is compared as a prefix, and a match only strips hyphens, so "010-12345"
            // with area code "010" gives "01012345". A null telephone or areaCode throws.
            if (telephone.StartsWith(areaCode))
            {
                t = telephone.Replace("-", string.Empty);
            }
            else
            {
                // Numbers shorter than 11 characters get the area code prepended. Longer ones are
                // left as they are when the area code is "+86", and for any other area code they
                // get only "0" prepended, not the code itself.
                if (telephone.Length < 11)
                {
                    t = areaCode + telephone;
                }
                else
                {
                    t = telephone;
                    if (areaCode != "+86")
                    {
                        t = "0" + telephone;
                    }
                }
            }
            return t;
        }
        #endregion

        #region 获取客户端真实IP +++++++++
        /// <summary>
        /// 取得客户端真实IP。如果有代理则取第一个非本机地址
        /// </summary>
        public static string GetCustomerIp(bool getLanIP = false)
        {
            // Outside an ASP.NET request there is no current context, and an empty string is
            // returned.
            if (HttpContext.Current == null)
            {
                return string.Empty;
            }

            HttpRequest request = HttpContext.Current.Request;
            string ip = request.UserHostAddress;
            // The UserHostAddress value above is always overwritten. A Via header selects
            // X-Forwarded-For, otherwise REMOTE_ADDR is used. When Via is present without
            // X-Forwarded-For, the result is null.
            if (request.ServerVariables["HTTP_VIA"] == null)
            {
                ip = request.ServerVariables["REMOTE_ADDR"];
            }
            else
            {
                ip = request.ServerVariables["HTTP_X_FORWARDED_FOR"];
            }

            if (ip != null && ip.IndexOf(",") > 0)
            {
                if (getLanIP)
                {
                    ip = ip.Substring(0, ip.IndexOf(","));
                }
                else
                {
                    var ips = ip.Split(',');
                    ip = ips.FirstOrDefault(s => !s.Contains("127.0.0.1"));
                    if (ip == null)
                    {
                        ip = ips[0];
                    }
                }
            }

            if (ip != null)
            {
                ip = ip.Trim();
            }

            return ip;
        }

        #endregion

        #region 格式化IP、获取本机IP

        /// <summary>
        /// 格式化IP为指定的11位：127.000.000.001
        /// </summary>
        /// <param name="inputIP"></param>
        /// <returns></returns>
        public static string FormatIP(string inputIP)
        {
            string formatedIP = "";

            if (string.IsNullOrEmpty(inputIP))
            {
                return "";
            }
            if ("::1".Equals(inputIP))
            {
                return "0.0.0.1";
            }
            string[] arr;

            arr = inputIP.Split('.');
            for (int i = 0; i < arr.Length; i++)
            {
                string part = FillStr(3, arr[i], '0', true);
                if (i > 0)
                {
                    formatedIP += ".";
                }
                formatedIP += part;
            }
            return formatedIP;
        }

        /// <summary>
        /// 字符串填冲， 主要用在IP地址中。
        /// </summary>
        /// <param name="iLen"></param>
        /// <param name="strTemp"></param>
        /// <param name="fillChar"></param>
        /// <param name="bAtBefore"></param>
        /// <returns></returns>
        public static string FillStr(int iLen, string strTemp, char fillChar, bool bAtBefore)
        {
            // Pads strTemp to iLen with fillChar, before or after it. Text of iLen or more
            // characters is returned uncut. FillStr(3, "7", '0', true) gives "007". A null strTemp
            // throws NullReferenceException.
            string fillStr = "";

            int iStrTemplen = strTemp.Length;

            if (iStrTemplen >= iLen)
            {
                return strTemp;
            }

            iStrTemplen = iLen - iStrTemplen;

            for (int i = 0; i < iStrTemplen; i++)
            {
                fillStr = fillStr + fillChar.ToString();
            }

            if (bAtBefore)
            {
                return fillStr + strTemp;
            }
            else
            {
                return strTemp + fillStr;
            }
        }

        /// <summary>
        /// 获取本机IP
        /// </summary>
        public static string HostIP
        {
            get
            {
                // The host's addresses are resolved on first read and cached as one comma-joined
                // string, IPv6 included. If resolution returns no addresses the field stays empty
                // and the next read tries again. DNS exceptions reach the caller.
                if (string.IsNullOrEmpty(_hostIP))
                {
                    var aryLocalAddr = Dns.GetHostAddresses(Dns.GetHostName());
                    if (aryLocalAddr != null && aryLocalAddr.Length > 0)
                    {
                        _hostIP = string.Join(",", aryLocalAddr.Select(s => s.ToString()));

                    }
                }

                return _hostIP;
            }
        }
        #endregion

        #region 把NameValueCollection类型的对象转换成键值对组合的"a=1&b=2&c=3"+链接符号 "&"

        /// <summary>
        /// 把NameValueCollection类型的对象转换成键值对组合的"a=1&b=2&c=3"+链接符号 "&"
        /// </summary>
        /// <param name="dic"></param>
        /// <param name="encoding"></param>
        /// <returns></returns>
        public static string CombileQueryString(NameValueCollection dic, Encoding encoding = null)
        {
            // Values are encoded as UTF-8 unless another encoding is given.
            if (encoding == null)
            {
                encoding = Encoding.UTF8;//默认为UTF8编码
            }

            var sb = new StringBuilder();
            // 使用GetEnumerator方法
            foreach (string key in dic)
            {
                sb.Append(key + "=" + HttpUtility.UrlEncode(dic.Get(key), encoding) + "&");
            }

            // Trim removes the '&' left after the last pair. An empty collection gives "".
            return sb.ToString().Trim('&');
        }

        #endregion

        #region 获取指定年份,指定周数的日期范围:index是索引,返回结果:如果first,last都为start则返回first,如果失败则返回start--------

        /// <summary>
        /// 获取指定年份,指定周数的日期范围:index是索引
        /// 返回结果:如果first,last都为DateTime.MinValue则返回false
        /// </summary>
        /// <param name="year">年份</param>
        /// <param name="index">周数</param>
        /// <param name="first">该周的第一天日期</param>
        /// <param name="last">该周的最后一天日期</param>
        /// <returns>返回是否成功,当first,last都为start则返回first,如果失败则返回start</returns>
        public static bool GetDaysOfWeeks(int year, int index, out DateTime first, out DateTime last)
        {
            first = DateTime.MinValue;
            last = DateTime.MinValue;

            // An out-of-range year or week number returns false with both outputs at
            // DateTime.MinValue.
            if (year < 1700 || year > 9999)
                return false;
            if (index < 1 || index > 53)
                return false;
            // end is the last millisecond of December 31, used to clip the final week.
            DateTime start = new DateTime(year, 01, 01);//给定日期所在年份的第一天.
            DateTime end = new DateTime(year + 1, 01, 01).AddMilliseconds(-1);//给定日期所在年份的最后一天
            int n = 0;
            //一周的开始时间根据操作系统设置来进行处理,默认为星期日(0)开始,为零则不加
            if (Convert.ToInt32(start.DayOfWeek.ToString("D")) > 0)
            {
                n = Convert.ToInt32(start.DayOfWeek.ToString("D"));
            }
            if (n == 0)
            {
                n = 7;
            }
            //如果是第一周
            if (index == 1)
            {
                // Week 1 runs from January 1 to the first Sunday, 7 - n days later. When January 1
                // is a Saturday, week 1 is that single day.
                first = start;
                if (n == 6)
                {
                    last = first;
                }
                else
                    last = start.AddDays(7 - n);
            }
            else
            {
                // Later weeks start on the Monday after week 1, which is 8 - n days after January
                // 1, plus seven days per extra week. In a year starting on a Wednesday (n = 3),
                // week 1 is January 1 to 5, week 2 begins January 6 and week 3 begins January 13.
                first = start.AddDays(8 - n + ((index - 2) * 7));
                last = first.AddDays(6);
                // The last week is clipped to the year's final moment, so it never spills into the
                // next year.
                if (last > end)//这样,最后的一天就不会跑到另一周去
                {
                    last = end;
                }
            }

            if (first > end)
            {
                return false;//可能是错误的周数,比如53周
            }

            return true;
        }

        #endregion

        #region  转换星期几为中文+++++++++++++

        /// <summary>
        /// 转换DayOfWeek为中文
        /// </summary>
        /// <param name="dayOfWeek"></param>
        /// <returns></returns>
        public static string ConvertToWeekStr(DayOfWeek dayOfWeek)
        {
            // A DayOfWeek value outside Sunday to Saturday gets an empty day name, leaving only
            // the prefix text.
            string format = "星期{0}";

            return string.Format(format, convert(dayOfWeek));
        }

        /// <summary>
        /// Maps each named day to its one-character Chinese day name, with Sunday taking its own
        /// character instead of a number. An undefined value gives "".
        /// </summary>
        static string convert(DayOfWeek dayOfWeek)
        {
            string dayStr = "";
            switch (dayOfWeek)
            {
                case DayOfWeek.Monday:
                    dayStr = "一";
                    break;
                case DayOfWeek.Tuesday:
                    dayStr = "二";
                    break;
                case DayOfWeek.Wednesday:
                    dayStr = "三";
                    break;
                case DayOfWeek.Thursday:
                    dayStr = "四";
                    break;
                case DayOfWeek.Friday:
                    dayStr = "五";
                    break;
                case DayOfWeek.Saturday:
                    dayStr = "六";
                    break;
                case DayOfWeek.Sunday:
                    dayStr = "日";
                    break;
                default:
                    break;
            }
            return dayStr;
        }

        #endregion

        #region 截取字符串,前补上0,返回八位字符串,主要用于编号 +++++++++++

        /// <summary>
        /// 截取字符串,前补上0,返回八位字符串,主要用于编号
        /// </summary>
        /// <param name="sequence"></param>
        /// <returns></returns>
        public static string GetSerialNumber(string sequence)
        {
            // Null or empty gives "". Shorter text is left-padded with zeros to eight characters,
            // so "123" gives "00000123". Text of eight or more characters is returned whole,
            // because the loop then runs zero times.
            if (string.IsNullOrEmpty(sequence))
            {
                return string.Empty;
            }
            var str = sequence;
            var preStr = "";
            for (var i = 0; i < 8 - sequence.Length; i++)
            {
                preStr += "0";
            }
            return preStr + str;
        }
        #endregion

        #region 后台手机号码、邮箱、证件等信息保密方法 +++++++++

        /// <summary>
        /// 模糊处理字符串，左边显示left个字符，右边显示right个字符，其余部分替换成replaceChar，可以指定替换长度
        /// </summary>
        /// <param name="str"></param>
        /// <param name="left"></param>
        /// <param name="right"></param>
        /// <param name="replaceChar"></param>
        /// <param name="replaceLength"></param>
        /// <returns></returns>
        public static string IndistincString(string str, int left, int right, char replaceChar, int? replaceLength = null)
        {
            // Null returns null, and text no longer than left + right is returned unchanged.
            if (str == null)
            {
                return null;
            }

            if (str.Length <= left + right)
            {
                return str;
            }

            var ret = string.Empty;
            var replacedLength = 0;

            // Characters at indices left through Length - right - 1 are masked and the rest
            // copied. For "abcdefgh" with left 2, right 2 and '*', the result is "ab****gh". With
            // replaceLength 2 only two masks are written and the rest of the middle is dropped,
            // giving "ab**gh".
            for (var i = 0; i < str.Length; i++)
            {
                if (i > left - 1 && i < str.Length - right)
                {
                    if (replaceLength == null || replacedLength < replaceLength.Value)
                    {
                        ret += replaceChar;
                        replacedLength++;
                    }
                }
                else
                {
                    ret += str[i];
                }
            }

            return ret;
        }
        #endregion

        #region 格式化数字为字符

        /// <summary>
        /// 格式化数字为字符串
        /// </summary>
        /// <param name="num"></param>
        /// <returns></returns>
        public static string FormatDecimal(decimal num)
        {
            // decimal.ToString keeps the trailing zeros of the value's scale. Whole numbers print
            // without decimals, and a fractional part of exactly "0", as in 2.0, is dropped. Any
            // other fraction is formatted with one decimal: 2.50 gives "2.5", 2.00 gives "2.0"
            // because its fraction is "00", and 2.46 is rounded to "2.5".
            string formatStr;
            var intParts = num.ToString().Split('.');
            if (intParts.Length == 1)
            {
                formatStr = num.ToString("0");
            }
            else
            {
                if (intParts.Length == 2)
                {
                    formatStr = num.ToString(intParts[1] == "0" ? "0" : "0.0");
                }
                else
                {
                    formatStr = num.ToString();
                }
            }

            return formatStr;
        }
        #endregion

        #region 数字四舍五入，保留整数 +++++++++

        /// <summary>
        /// 数字四舍五入，保留整数
        /// </summary>
        /// <param name="num"></param>
        /// <returns></returns>
        public static int GetIntForRounding(decimal num)
        {
            // Adds one half and lets the cast truncate toward zero, so 2.5 gives 3 and 2.4 gives
            // 2. For negatives truncation also moves toward zero, so -2.7 gives -2. Values outside
            // the int range throw OverflowException.
            return (int)(num + 0.5M);
        }

        #endregion


        #region 阿拉伯数字转换 人民币大小写转换

        /// <summary>
        /// 获取金额大写
        /// </summary>
        ///<param name="Num">值</param>
        /// <returns></returns>
        public static string NumGetStr(double Num)
        {
            bool ShowDot = false;
            bool IsAbs = true;
            string strNum;
            string strDollar = "";
            string strTemp;
            string strResult = "";
            // The amount is rounded to cents first. Negative amounts and those above
            // 9999999999999.99 return an error text, and zero returns the single zero numeral.
            Num = System.Math.Round(Num, 2);
            if (Num < 0)
            {
                return "转换错误,数字小于0";
            }

            if (Num > 9999999999999.99)
            {
                return "转换错误,数字过大";
            }

            if (Num == 0)
            {
                return _rmbumU[0];
            }

            // Below 1 the integer part is skipped and only the tenths and hundredths units are
            // written.
            if (Num < 1)
            {
                IsAbs = false;
            }

            // The double's text is split at '.', and strDollar holds the fractional digits, for
            // example "05" for 12.05.
            strNum = Num.ToString();
            if (strNum.Contains("."))
            {
                strNum = strNum.Substring(0, strNum.IndexOf("."));
                strDollar = Num.ToString().Substring(Num.ToString().IndexOf(".") + 1, Num.ToString().Length - Num.ToString().IndexOf(".") - 1);
                ShowDot = true;
            }

            // No fractional text, or a fraction that parses to zero, means no fractional words.
            if (strDollar == "" || int.Parse(strDollar) <= 0)
            {
                ShowDot = false;
            }

            if (IsAbs)
            {

                // Reversing puts the units digit at index 0, so each index i is the place value
                // and picks its unit from _rmblevU2. Index 0 maps to an empty unit, so no currency
                // unit follows the integer part.
                strNum = ReverseString(strNum);

                for (int i = 0; i < strNum.Length; i++)
                {
                    strTemp = strNum.Substring(i, 1);

                    // A nonzero digit writes its numeral and unit in front of the result. A zero
                    // at the units, ten-thousands or hundred-millions place writes only that
                    // place's unit, and the ten-thousands unit is skipped whenever the number has
                    // more than eight digits. Any other zero writes one zero numeral only when the
                    // next lower digit is nonzero, so runs of zeros collapse. For 1005 the steps
                    // are 伍, then 零伍, nothing for the second zero, then 壹仟零伍.
                    if (int.Parse(strTemp) != 0)
                    {
                        strResult = _rmbumU[int.Parse(strTemp)] + _rmblevU2[i] + strResult;
                    }
                    else
                    {
                        //个位为0

                        if (i == 0 || i == 4 || i == 8)
                        {
                            if (strNum.Length > 8 && i == 4)
                            {
                                continue;
                            }
                            else
                            {
                                strResult = _rmblevU2[i] + strResult;
                            }
                        }
                        else
                        {
                            //上一位不为0
                            if (int.Parse(strNum.Substring(i - 1, 1)) != 0)
                            {
                                strResult = _rmbumU[int.Parse(strTemp)] + strResult;
                            }
                        }
                    }
                }

                // Without a fractional part, the integer text is the final result.
                if (!ShowDot)
                {
                    return strResult;
                }
            }

            // Fraction digits are appended in order, with 角 for the first and 分 for the second. A
            // zero first digit writes one zero numeral when there is an integer part, so 12.05
            // gives 壹拾贰零伍分. Below 1 that zero is skipped, so 0.05 gives 伍分.
            for (int i = 0; i < strDollar.Length; i++)
            {
                strTemp = strDollar.Substring(i, 1);

                if (int.Parse(strTemp) != 0)
                {
                    strResult = strResult + _rmbumU[int.Parse(strTemp)] + _rmblevU6[i];
                }
                else
                {

                    if (i != 1)
                    {
                        if (IsAbs)
                        {
                            strResult += _rmbumU[int.Parse(strTemp)];
                            continue;
                        }
                        else
                        {
                            continue;
                        }
                    }
                }
            }

            return strResult;
        }

        /// <summary>
        /// 获取金额大写
        /// </summary>
        /// <param name="NumStr"></param>
        /// <param name="Dw"></param>
        /// <returns></returns>
        public static string LowercaseGetCap(string NumStr, bool Dw)
        {
            string strReturn = "";
            if (NumStr == string.Empty)
            {
                return string.Empty;
            }
            // With Dw set, the digits are read as one integer and spelled with place units by the
            // same rules as NumGetStr. Without it each digit maps to its numeral in order, so
            // "305" gives 叁零伍.
            if (Dw)
            {
                NumStr = ReverseString(NumStr);
            }
            try
            {
                int i;
                string strTemp;
                for (i = 0; i < NumStr.Length; i++)
                {
                    // A non-digit character makes int.Parse throw, and with Dw set more than 13
                    // digits runs past the unit table. Both are caught, and an error text with the
                    // exception message is returned instead of a throw.
                    strTemp = NumStr.Substring(i, 1);
                    if (Dw)
                    {
                        if (int.Parse(strTemp) != 0)
                        {
                            strReturn = _rmbumU[int.Parse(strTemp)] + _rmblevU4[i] + strReturn;
                        }
                        else
                        {
                            //个位为0
                            if (i == 0 || i == 4 || i == 8)
                            {
                                // Unlike NumGetStr, the ten-thousands unit is dropped only when
                                // that whole four-digit group is zero, read from the reversed
                                // string at indices 4 to 7. The length check guarantees those
                                // indices exist.
                                if (NumStr.Length > 8 && i == 4 && NumStr.Substring(4, 4) == "0000")
                                {
                                    continue;
                                }
                                else
                                {
                                    strReturn = _rmblevU4[i] + strReturn;
                                }
                            }
                            else
                            {
                                //上一位不为0
                                if (int.Parse(NumStr.Substring(i - 1, 1)) != 0)
                                {
                                    strReturn = _rmbumU[int.Parse(strTemp)] + strReturn;
                                }
                            }
                        }
                    }
                    else
                    {
                        strReturn = strReturn + _rmbumU[int.Parse(strTemp)];
                    }
                }
                return strReturn;
            }
            catch (Exception E)
            {
                return "输入错误" + E.Message;
            }
        }

        /// <summary>
        /// 获取金额大写
        /// </summary>
        /// <param name="NumStr"></param>
        /// <returns></returns>
        public static string LowercaseGetCap(string NumStr)
        {
            // Null, empty and whitespace-only input is returned as given. Anything else is spelled
            // digit by digit.
            if (string.IsNullOrWhiteSpace(NumStr))
            {
                return NumStr;
            }

            return LowercaseGetCap(NumStr, false);
        }

        /// <summary>
        /// 反转字符串
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        private static string ReverseString(string s)
        {
            // Reverses UTF-16 code units, which is enough for the digit strings passed in here.
            char[] arr = s.ToCharArray();
            Array.Reverse(arr);
            return new string(arr);
        }

        /// <summary>
        /// 转换金额为中文大写数字
        /// </summary>
        /// <param name="num">数额</param>
        /// <returns>
        /// 金额大写字符串
        /// </returns>
        public static string ConvertPatternRMB(decimal num)
        {
            // chineseDigits is indexed by digit value. digitsPattern holds one unit per place,
            // from the highest supported place down to 分, so its tail lines up with the digits of
            // the amount written in cents.
            string chineseDigits = "零壹贰叁肆伍陆柒捌玖拾";
            string digitsPattern = "万仟佰拾亿仟佰拾万仟佰拾元角分";

            // 当前数字
            string unit = "";
            // 数额字符串
            string rmbStr = "";
            // 保存结果
            string returnStr = "";
            // 截取的数字
            string segment = "";
            // 截取的单位
            string unitSegment = "";
            // 连续出现0的个数
            int zeroCount = 0;
            // 取绝对值
            num = System.Math.Round(System.Math.Abs(num), 2);
            // 以分为单位
            rmbStr = ((long)(num * 100)).ToString();
            // The amount is taken as absolute, rounded to cents and written as a whole count of
            // cents, so 1005.30 becomes "100530" with six digits. More than 15 digits is out of
            // range.
            int rmbLen = rmbStr.Length;

            // 长度溢出，返回
            if (rmbLen > 15) return "超出可表达数额范围";

            // 截取匹配模式
            digitsPattern = digitsPattern.Substring(15 - rmbLen);
            // After the Substring trim, each digit's unit is digitsPattern[i], so "100530" lines
            // up with 仟佰拾元角分. Positions rmbLen - 3, - 7, - 11 and - 15 are the 元, 万, 亿 and top 万
            // places, and they follow separate zero rules.
            for (int i = 0; i < rmbLen; i++)
            {
                unit = rmbStr.Substring(i, 1);
                int digitsOffset = Convert.ToInt32(unit);
                if (i != rmbLen - 3 && i != rmbLen - 7 && i != rmbLen - 11 && i != rmbLen - 15)
                {
                    // At ordinary places a zero writes nothing and counts toward a run. A nonzero
                    // digit after a run gets one 零 before it, then its unit.
                    if (unit == "0")
                    {
                        // 数字为0时，数字和单位都不输出
                        segment = "";
                        unitSegment = "";
                        zeroCount++;
                    }
                    // 前面有连续的0时，先补一个零
                    else if (unit != "0" && zeroCount != 0)
                    {
                        segment = "零" + chineseDigits.Substring(digitsOffset, 1);
                        unitSegment = digitsPattern.Substring(i, 1);
                        zeroCount = 0;
                    }
                    else
                    {
                        segment = chineseDigits.Substring(digitsOffset, 1);
                        unitSegment = digitsPattern.Substring(i, 1);
                        zeroCount = 0;
                    }
                }
                else
                {
                    // 对于元、万、亿位
                    if (unit != "0" && zeroCount != 0)
                    {
                        segment = "零" + chineseDigits.Substring(digitsOffset, 1);
                        unitSegment = digitsPattern.Substring(i, 1);
                        zeroCount = 0;
                    }
                    else if (unit != "0" && zeroCount == 0)
                    {
                        segment = chineseDigits.Substring(digitsOffset, 1);
                        unitSegment = digitsPattern.Substring(i, 1);
                        zeroCount = 0;
                    }
                    else if (unit == "0" && zeroCount >= 3)
                    {
                        segment = "";
                        unitSegment = "";
                        zeroCount++;
                    }
                    else if (rmbLen >= 11)
                    {
                        segment = "";
                        zeroCount++;
                    }
                    else
                    {
                        segment = "";
                        unitSegment = digitsPattern.Substring(i, 1);
                        zeroCount++;
                    }
                }
                // 亿位和元位始终输出单位
                if (i == rmbLen - 11 || i == rmbLen - 3)
                {
                    unitSegment = digitsPattern.Substring(i, 1);
                }
                returnStr = returnStr + segment + unitSegment;
                // A zero in the 分 place ends the text with 整. Tracing 1005.30: 壹仟, then two zeros
                // are counted, then 零伍元 at the 元 place, then 叁角, and the final zero adds 整, giving
                // 壹仟零伍元叁角整.
                if (i == rmbLen - 1 && unit == "0")
                {
                    returnStr = returnStr + '整';
                }
            }
            // For zero the loop produces only 整, which is replaced by the full zero phrase.
            if (num == 0)
            {
                returnStr = "零元整";
            }
            return returnStr;
        }
        #endregion

        #region 防SQL注射攻击+++++++++++++++++++++

        /// <summary>
        /// 判断Sql是否合法
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static bool IsSafeSqlString(string str)
        {
            // Returns false as soon as any character of the class appears: hyphen, semicolon,
            // comma, slash, parentheses, square brackets, braces, percent, at sign, asterisk,
            // exclamation mark, single quote, or the pipe, since '|' inside brackets is a literal.
            // A null string makes Regex.IsMatch throw ArgumentNullException.
            return !Regex.IsMatch(str, @"[-|;|,|\/|\(|\)|\[|\]|\}|\{|%|@|\*|!|\']");
        }

        /// <summary>
        /// SQL过滤
        /// 防止注入式攻击
        /// 增强SQL传入参数安全
        /// </summary>
        /// <param name="source">待处理的字符串</param>
        /// <returns>处理后的字符串</returns>
        public static String SqlFilter(String source)
        {
            // The ampersand is escaped first so the entities written next are not escaped again.
            // Single quotes become &apos;.
            source = source.Replace("&", "&amp;");
            source = source.Replace("<", "&lt;");
            source = source.Replace(">", "&gt;");
            source = source.Replace("'", "&apos;");
            // Because of \b, each keyword is removed only as a whole word, case-insensitively. So
            // "brand" or "selection" stay intact, while "a AND b" becomes "a  b" with both spaces
            // kept. Each keyword gets one pass, in the order written.
            source = Regex.Replace(source, @"\band\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bexec\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\binsert\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bselect\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bdelete\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bupdate\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bcount\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bchr\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bmid\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bmaster\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\btruncate\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bchar\b", "", RegexOptions.IgnoreCase);
            source = Regex.Replace(source, @"\bdeclare\b", "", RegexOptions.IgnoreCase);
            // Semicolons become the full-width '；' character rather than being deleted.
            source = Regex.Replace(source, ";", "；", RegexOptions.IgnoreCase);

            // "or" is removed last, also only as a whole word, so "order" is kept. A null source
            // throws NullReferenceException at the first Replace.
            source = Regex.Replace(source, @"\bor\b", "", RegexOptions.IgnoreCase);

            return source;
        }
        #endregion

        #region 防XSS跨域脚本攻击:比如攻击者在提交表单参数时嵌入脚本进行XSS攻击

        /// <summary>
        /// XSS过滤
        /// </summary>
        /// <param name="source"></param>
        /// <returns></returns>
        public static string XSSFilter(String source)
        {
            // Only the empty string returns early. The rest is URL-decoded first, so %3C becomes
            // '<' and every '+' becomes a space before any pattern is applied.
            if (source == "")
                return source;

            string tempHtml = HttpUtility.UrlDecode(source);//防止嵌入低级进制html编码反解码后被过滤
            string pattenStr = "<script[^>]*?>.*?</script>";
            string lowerHtml = "";
            string scriptPatten = "(<script(.|\n)*?>)|(</script(.|\n)*?>)";
            string srcPatten = "(<[^<>]*)(on[^\\s\\\\>]+)\\s*=\\s*(/'((\\\\'|[^'])*/')|/\"((\\\\\"|[^\"])*/\")|((?<=\\s)|(?=>))))([^<>]*>)";
            string toPatten = "(<a.href.^((/#.*/))>)|(<a.href.^((javascript:))>)";
            string attPatten = "(/'|/\")(java|j A v A s C r I p T|v b s C r I p T|v B s C r I p T)(:)((.|\n)*?)";
            string tagPatten = "(<head>)|(</head>)|(<body((.|\n)*?)>)|(</body>)|(<meta((.|\n)*?)>)|(<iframe((.|\n)*?)>)|(</iframe>)";
            // All five patterns use IgnoreCase, so tags and attributes match in any letter case.
            Regex scriptCompile = new Regex(scriptPatten, RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex toCompile = new Regex(toPatten, RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex srcCompile = new Regex(srcPatten, RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex attCompile = new Regex(attPatten, RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex tagCompile = new Regex(tagPatten, RegexOptions.IgnoreCase | RegexOptions.Compiled);


            // Match and NextMatch keep walking the text as it was when Match was called, while
            // tempHtml is rewritten inside the loop. Each rewrite uses string.Replace, which
            // changes every identical occurrence of the matched tag, not only this one.
            Match matchs = scriptCompile.Match(tempHtml);//脚本
            while (matchs.Success)
            {
                lowerHtml = matchs.Groups[0].Value;
                Match match = attCompile.Match(lowerHtml);
                if (match.Success)
                {
                    lowerHtml = attCompile.Replace(lowerHtml, "$1$7");
                    tempHtml = tempHtml.Replace(matchs.Groups[0].Value, lowerHtml);
                }
                matchs = matchs.NextMatch();
            }

            matchs = scriptCompile.Match(tempHtml);//脚本属性
            while (matchs.Success)
            {
                lowerHtml = matchs.Groups[0].Value;
                Match match = srcCompile.Match(lowerHtml);
                if (match.Success)
                {
                    lowerHtml = srcCompile.Replace(lowerHtml, pattenStr);
                    tempHtml = tempHtml.Replace(matchs.Groups[0].Value, lowerHtml);
                }
                matchs = matchs.NextMatch();
            }

            matchs = scriptCompile.Match(tempHtml);//脚本a链接标签
            while (matchs.Success)
            {
                lowerHtml = matchs.Groups[0].Value;
                Match match = toCompile.Match(lowerHtml);
                if (match.Success)
                {
                    lowerHtml = toCompile.Replace(lowerHtml, "$1$2$3");//替换掉整个a标签
                    tempHtml = tempHtml.Replace(matchs.Groups[0].Value, lowerHtml);
                }
                matchs = matchs.NextMatch();
            }

            // scriptPatten matches only opening and closing script tags, lazily up to the first
            // '>'. This removes the tags and leaves the text between them in place.
            tempHtml = scriptCompile.Replace(tempHtml, "");//去除脚本标签

            // For each event-attribute match, the replacement keeps the first group, which is the
            // tag text before the attribute, and $+, the last-numbered group, which is the rest of
            // the tag up to '>'. The attribute and its value are dropped.
            matchs = srcCompile.Match(tempHtml);//事件属性
            while (matchs.Success)
            {
                lowerHtml = matchs.Groups[0].Value;
                lowerHtml = srcCompile.Replace(lowerHtml, "$1$+");
                tempHtml = tempHtml.Replace(matchs.Groups[0].Value, lowerHtml);
                matchs = matchs.NextMatch();
            }


            // Opening head, body, meta and iframe tags and closing head, body and iframe tags are
            // deleted, and their content is kept.
            matchs = tagCompile.Match(tempHtml);//head,body等可能构造成网站页面的标签
            while (matchs.Success)
            {
                lowerHtml = matchs.Groups[0].Value;
                lowerHtml = tagCompile.Replace(lowerHtml, "");
                tempHtml = tempHtml.Replace(matchs.Groups[0].Value, lowerHtml);
                matchs = matchs.NextMatch();
            }

            return tempHtml;

        }


        #endregion

        #region flash注射过滤过滤

        /// <summary>
        /// flash代码过滤
        /// </summary>
        /// <param name="htmlCode"></param>
        public static string FlashFilter(String htmlCode)
        {
            // Matches only an object element whose opening tag carries
            // type="application/x-shockwave-flash" and ends in "/>", followed by </object>. The
            // match is case-sensitive. Singleline is not set, so '.' stops at line breaks and the
            // text up to </object> must be on one line. Multiline only changes '^' and '$', which
            // the pattern does not use.
            String Pattern = "<object[^>]+type=\"application/x-shockwave-flash\"[^>]+/>.*?</object>"; //敏感字符筛选
            htmlCode = Regex.Replace(htmlCode, Pattern, "", RegexOptions.Multiline); //过滤之后的字符
            return htmlCode;

        }
        #endregion

        #region 判断是否是手机访问

        /// <summary>
        /// 判断是否是手机访问
        /// </summary>
        /// <param name="userAgent"></param>
        /// <returns></returns>
        public static bool IsMoblie(string userAgent)
        {
            bool flag = false;
            // A null userAgent throws NullReferenceException here.
            string str = userAgent.ToLower().Trim();
            // Each test is a plain substring search in the lowercased, trimmed text. An empty
            // agent counts as mobile, and so does any agent containing "mozilla/5.0". Short
            // fragments such as "lg", "mot" or "htc" match anywhere, including inside longer
            // words.
            if ((str == "") || (str.IndexOf("mozilla/5.0") != -1) || (str.IndexOf("opera mobi") != -1) || (str.IndexOf("opera mini") != -1) ||
                (str.IndexOf("nokia") != -1) || (str.IndexOf("sony") != -1) || (str.IndexOf("ericsson") != -1) || (str.IndexOf("mot") != -1) ||
                (str.IndexOf("samsung") != -1) || (str.IndexOf("htc") != -1) || (str.IndexOf("sgh") != -1) || (str.IndexOf("lg") != -1) ||
                (str.IndexOf("sharp") != -1) || (str.IndexOf("sie-") != -1) || (str.IndexOf("philips") != -1) || (str.IndexOf("panasonic") != -1))
            {
                flag = true;
            }
            return flag;
        }

        #endregion

        /// <summary>
        /// The ODBC drivers installed on this machine, for the setup page's driver list.
        /// </summary>
        public static List<string> GetDBDriver()
        {
            // The HKLM key lists each installed ODBC driver as a value name. A missing key gives
            // an empty list, and using disposes the key, a null key included. A 32-bit process
            // sees the 32-bit registry view of this key through WOW64 redirection.
            using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers"))
                return key == null ? new List<string>() : key.GetValueNames().ToList();
        }
    }
}
