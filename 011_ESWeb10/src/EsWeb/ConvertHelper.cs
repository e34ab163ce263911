/*
 * Static helpers that turn arbitrary objects into strings, numbers, booleans, dates, database
 * parameter values, arrays and JSON without throwing on bad input. Most converters first pass the
 * argument through ToString(object), so null becomes an empty string. They then call the target
 * type's TryParse, which leaves that type's default (0, false, DateTime.MinValue) when parsing
 * fails. Several methods are extension methods on object or string, so calls such as
 * value.ToInt32() or json.ToJsonObj<T>() also work. ToCamelJson depends on a shared settings
 * object that the static constructor builds once, before the class is first used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace EsWeb
{
    /// <summary>
    /// 类型转换器
    /// </summary>
    public static class ConvertHelper
    {
        /// <summary>
        /// 将对象转换为string
        /// </summary>
        /// <param name="obj">对象</param>
        /// <returns>返回转换后的字符串</returns>
        public static string ToString(object obj)
        {
            // Null maps to an empty string rather than to null, so callers can use string members
            // on the result without a null check; ToInt32, ToInt64 and ToLong rely on this when
            // they call Contains.
            if (obj != null)
            {
                return obj.ToString();
            }
            return string.Empty;
        }

        /// <summary>
        /// 对象格式转换成字符串
        /// </summary>
        /// <param name="obj">对象</param>
        /// <param name="format">字符串格式</param>
        /// <returns>返回转换后的字符串</returns>    
        public static string ToString(object obj, string format)
        {
            // A null, empty or whitespace format skips formatting and falls back to the plain
            // conversion above.
            if (string.IsNullOrWhiteSpace(format))
            {
                return ToString(obj);
            }

            // A value whose text is empty or whitespace yields an empty string instead of a
            // formatted one, so a format such as "{0} kg" never produces " kg" for a blank value.
            // Example: 3.14159 with "{0:N2}" gives "3.14" in a culture that uses a dot separator.
            if (obj != null && !string.IsNullOrWhiteSpace(obj.ToString()))
            {
                return string.Format(format, obj);
            }

            return string.Empty;
        }

        /// <summary>
        /// 将字符串进行相应的html编码
        /// </summary>
        /// <param name="obj">对象</param>
        /// <returns>返回转换后的字符串</returns>
        public static string ToHtmlEncode(object obj)
        {
            if (obj != null)
            {
                // Any object is turned into text first, so numbers and other types can also be
                // encoded; HtmlEncode turns characters such as < and & into entities, so "a<b"
                // becomes "a&lt;b".
                return HttpUtility.HtmlEncode(obj.ToString());
            }

            return string.Empty;
        }

        /// <summary>
        /// 将已进行html编码的字符串返回成编码前的字符串
        /// </summary>
        /// <param name="obj">对象</param>
        /// <returns>返回转换后的字符串</returns>
        public static string ToHtmlDecode(object obj)
        {
            if (obj != null)
            {
                // Reverses ToHtmlEncode: "a&lt;b" becomes "a<b", and null gives an empty string.
                return HttpUtility.HtmlDecode(obj.ToString());
            }

            return string.Empty;
        }

        /// <summary>
        /// 将对象转换为Int32类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的Int值</returns>
        public static int ToInt32(this object obj)
        {
            string s = ToString(obj);
            int result;
            // Everything from the first dot onward is dropped before parsing, so "3.99" becomes 3
            // (truncated, not rounded) and "-2.5" becomes -2. The check looks for a literal dot
            // whatever the current culture. A string that starts with a dot, such as ".5", leaves
            // an empty string and parses to 0.
            s = !s.Contains(".") ? s : s.Split('.')[0];
            result = 0;
            // The TryParse result is ignored, so text that is not an integer, or that is outside
            // the Int32 range (for example "3000000000"), returns 0; a returned 0 cannot be told
            // apart from a failed conversion.
            int.TryParse(s, out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为Int64类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的Int64（Long）值</returns>
        public static Int64 ToInt64(object obj)
        {
            string s = ToString(obj);
            Int64 result;
            // Truncates at the first dot the same way as ToInt32 but with the wider Int64 range;
            // TryParse sets the out value to 0 on failure, and that 0 is returned.
            s = !s.Contains(".") ? s : s.Split('.')[0];
            Int64.TryParse(s, out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为Double类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的Double值</returns>
        public static double ToDouble(this object obj)
        {
            double result;
            // No dot handling is needed because double.TryParse accepts fractional text; it uses
            // the current culture, so the decimal separator it expects depends on the thread
            // culture. Failure yields 0.
            double.TryParse(ToString(obj), out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为long类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的long值</returns>
        public static long ToLong(object obj)
        {
            string s = ToString(obj);
            long result;
            // Behaves the same as ToInt64, since long is the C# alias of Int64.
            s = !s.Contains(".") ? s : s.Split('.')[0];
            long.TryParse(s, out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为decimal类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的decimal值</returns>
        public static decimal ToDecimal(object obj)
        {
            decimal result;
            // Fractional text is parsed without truncation; failure yields 0.
            decimal.TryParse(ToString(obj), out result);
            return result;
        }


        /// <summary>
        /// 将对象转换为bool型
        /// </summary>
        /// <param name="obj">对象</param>
        /// <returns>返回转换后的Bool值</returns>
        public static bool ToBoolean(this object obj)
        {
            bool result;
            // bool.TryParse accepts only "true" or "false" (ignoring case and surrounding
            // whitespace), so "1", "yes" and null all give false.
            bool.TryParse(ToString(obj), out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为bool型， 如果转换失败则返回默认值
        /// </summary>
        /// <param name="obj">对象</param>
        /// <param name="defaultValue">转换失败时的默认值</param>
        /// <returns>返回转换后的Bool值</returns>
        public static bool ToBoolean(object obj, bool defaultValue)
        {
            bool result;
            // Lets callers tell a failed parse apart from a parsed false: "abc" with defaultValue
            // true returns true, while "false" returns false.
            if (!bool.TryParse(ToString(obj), out result))
            {
                return defaultValue;
            }
            return result;
        }

        /// <summary>
        /// 将对象转换为日期类型
        /// </summary>
        /// <param name="obj">对象</param>
        /// <returns>返回转换后的日期类型</returns>
        public static DateTime ToDateTime(object obj)
        {
            DateTime result;
            // Null or unparseable text returns DateTime.MinValue, which is the value TryParse
            // leaves on failure.
            DateTime.TryParse(ToString(obj), out result);
            return result;
        }
        public static DateTime? ToNullableDateTime(object obj)
        {
            DateTime result;
            DateTime.TryParse(ToString(obj), out result);
            // A failed parse and an input that really is DateTime.MinValue both come back as null,
            // because the check looks only at the resulting value.
            if (result == DateTime.MinValue)
            {
                return null;
            }
            return result;
        }

        /// <summary>
        /// 获取 某个数据类型的 数据库类型 可插入的值
        /// </summary>
        /// <param name="nullobject">某种数据类型的值如果是 null 那么 就会变成  System.DBNull.Value</param>
        public static object GetNullableValue(object nullobject)
        {
            // Null becomes DBNull.Value so the result can be used as a database parameter value. A
            // boxed Nullable<T> with no value also arrives here as null, because boxing such a
            // nullable produces a null reference.
            if (null == nullobject)
            {
                return System.DBNull.Value;
            }
            Type type_object = nullobject.GetType();
            Object returnObj = null;

            // Types must match exactly. GetType on a boxed int? reports int, so nullable and plain
            // values take the same branch. Each cast to T? works because a boxed T can be unboxed
            // to T?.
            if (type_object == typeof(int))
            {
                int? para = (int?)nullobject;
                if (para.HasValue)
                {
                    returnObj = para.Value;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }
            else if (type_object == typeof(Int16))
            {
                Int16? para = (Int16?)nullobject;
                if (para.HasValue)
                {
                    returnObj = para.Value;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }
            else if (type_object == typeof(Int64))
            {
                Int64? para = (Int64?)nullobject;
                if (para.HasValue)
                {
                    returnObj = para.Value;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }
            else if (type_object == typeof(DateTime))
            {
                DateTime? para = (DateTime?)nullobject;
                if (para.HasValue)
                {
                    returnObj = para.Value;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }
            else if (type_object == typeof(Boolean))
            {
                Boolean? para = (Boolean?)nullobject;
                if (para.HasValue)
                {
                    returnObj = para.Value;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }
            else if (type_object == typeof(byte))
            {
                byte? para = (byte?)nullobject;
                if (para.HasValue)
                {
                    returnObj = para.Value;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }
            else if (type_object == typeof(decimal))
            {
                decimal? para = (decimal?)nullobject;
                if (para.HasValue)
                {
                    returnObj = para.Value;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }
            else if (type_object == typeof(string))
            {
                // Strings are returned unchanged, and empty strings are not turned into DBNull.
                if (null != (string)nullobject)
                {
                    return nullobject;
                }
                else
                {
                    return System.DBNull.Value;
                }
            }

            // Types not listed here, such as double or Guid, fall through with returnObj still
            // null and go on as they are.
            return returnObj ?? nullobject;
        }

        /// <summary>
        /// 将字符串用seperator分割为字符串数组
        /// </summary>
        /// <param name="s">待分割字符串</param>
        /// <param name="seperator">分割符</param>
        /// <returns>返回分割的字符串数</returns>
        public static string[] ToStringArray(string s, char seperator)
        {
            // Split on a null string throws NullReferenceException; an empty string returns a
            // one-element array that holds an empty string.
            return s.Split(seperator);
        }

        /// <summary>
        /// 将字符串转为int数组
        /// </summary>
        /// <param name="s">待分割字符串</param>
        /// <param name="seperator">分割符</param>
        public static int[] ToInt32Array(string s, char seperator = ',')
        {
            // Each piece goes through ToInt32, so "1,2.7,x" gives [1, 2, 0] and an empty string
            // gives [0]. The result always has one element for each piece.
            var arr = ToStringArray(s, seperator);
            int[] nums = new int[arr.Length];
            for (int i = 0; i < arr.Length; i++)
            {
                nums[i] = ToInt32(arr[i]);
            }
            return nums;
        }

        /// <summary>
        /// int数组转为字符串
        /// </summary>
        /// <param name="nums">数据</param>
        public static string ToArrayString(int[] nums)
        {
            string str = string.Empty;
            foreach (int i in nums)
            {
                // Each element gets a trailing comma and the final comma is trimmed, so [1, 2, 3]
                // gives "1,2,3" and an empty array gives an empty string.
                str += (i + ",");
            }
            return str.TrimEnd(',');
        }

        /// <summary>
        /// 数组转换为字符串
        /// </summary>
        /// <param name="strs">数据</param>
        public static string ToArrayString(string[] strs)
        {
            string str = string.Empty;
            foreach (var i in strs)
            {
                str += (i + ",");
            }
            // TrimEnd removes every trailing comma, not just the last separator, so trailing empty
            // elements disappear: {"a", "", ""} builds "a,,," and returns "a".
            return str.TrimEnd(',');
        }

        /// <summary>
        /// 将对象转换为Int16类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的Int16值</returns>
        public static Int16 ToInt16(Object obj)
        {
            Int16 result;
            // Unlike ToInt32 there is no truncation at the dot, so "3.5" fails to parse and
            // returns 0; values outside -32768..32767 also return 0.
            Int16.TryParse(ToString(obj), out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为Byte类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的Byte值</returns>
        public static byte ToByte(Object obj)
        {
            byte result;
            // Only 0..255 parses; "256" or "-1" returns 0.
            byte.TryParse(ToString(obj), out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为SByte类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的SByte值</returns>
        public static sbyte ToSByte(Object obj)
        {
            SByte result;
            // Only -128..127 parses; anything else returns 0.
            SByte.TryParse(ToString(obj), out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为float类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的float值</returns>
        public static Single ToSingle(object obj)
        {
            Single result;
            // Single and float are the same type, so ToSingle and ToFloat(object) behave the same;
            // failure returns 0.
            Single.TryParse(ToString(obj), out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为float类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <returns>返回转换后的float值</returns>
        public static float ToFloat(object obj)
        {
            float result;
            float.TryParse(ToString(obj), out result);
            return result;
        }

        /// <summary>
        /// 将对象转换为float类型
        /// </summary>
        /// <param name="obj">数字对象</param>
        /// <param name="defaultValue">转换失败时的默认值</param>
        /// <returns>返回转换后的float值</returns>
        public static float ToFloat(object obj, float defaultValue)
        {
            float result;
            // Unlike ToFloat(object), a failed parse returns defaultValue instead of 0.
            if (!float.TryParse(ToString(obj), out result))
            {
                return defaultValue;
            }
            return result;
        }

        /// <summary>
        /// 解决decimal四舍五入错误导致精确度出现问题的情况
        /// </summary>
        /// <param name="num">数值</param>
        public static int ToIntForRounding(decimal num)
        {
            // Adding 0.5 and then casting, which truncates toward zero, rounds half up for
            // non-negative values: 2.5 gives 3 and 2.4 gives 2. For negative values the truncation
            // moves toward zero, so -2.5 gives -2 and -2.7 gives -2. The cast throws
            // OverflowException when the result is outside the Int32 range.
            num = num + (decimal)0.5;
            return (int)num;
        }

        /// <summary>
        /// 将对象转换成json字符串，日期格式为 yyyy-MM-dd HH:mm:ss
        /// </summary>
        /// <param name="obj">对象</param>
        public static string ToJson(this Object obj)
        {
            // A new converter is created on every call. Property names keep their declared casing
            // and null members are written, unlike in ToCamelJson.
            Newtonsoft.Json.Converters.IsoDateTimeConverter timeConverter = new Newtonsoft.Json.Converters.IsoDateTimeConverter();
            timeConverter.DateTimeFormat = "yyyy-MM-dd HH:mm:ss";
            return Newtonsoft.Json.JsonConvert.SerializeObject(obj,timeConverter);
        }

        /// <summary>
        /// 将对象转换成驼峰命名的json字符串，忽略空值
        /// </summary>
        /// <param name="obj">对象</param>
        public static string ToCamelJson(Object obj)
        {
            // Uses the shared _setting, so the output has camelCase property names, leaves out
            // null members and formats dates the same way as ToJson.
            return Newtonsoft.Json.JsonConvert.SerializeObject(obj, _setting);
        }

        /// <summary>
        /// Shared by every ToCamelJson call. It is assigned once in the static constructor and no
        /// method here reassigns it, so any change to it affects all callers.
        /// </summary>
        static Newtonsoft.Json.JsonSerializerSettings _setting;
        static ConvertHelper()
        {
            _setting = new Newtonsoft.Json.JsonSerializerSettings();
            _setting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore;
            _setting.ContractResolver = new Newtonsoft.Json.Serialization.CamelCasePropertyNamesContractResolver();
            // The new list holds only the date converter, so that is the only custom converter in
            // these settings.
            _setting.Converters = new List<Newtonsoft.Json.JsonConverter>();
            _setting.Converters.Add(new Newtonsoft.Json.Converters.IsoDateTimeConverter { DateTimeFormat = "yyyy-MM-dd HH:mm:ss" });
        }

        /// <summary>
        /// 将json转为对象
        /// </summary>
        /// <typeparam name="T">目标类型</typeparam>
        /// <param name="str">json字符串</param>
        public static T ToJsonObj<T>(this string str)
        {
            // Deserializes with Json.NET's default settings, not _setting. Output from ToCamelJson
            // still binds to PascalCase properties, because Json.NET matches property names
            // case-insensitively when deserializing.
            return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(str);
        }
    }
}
