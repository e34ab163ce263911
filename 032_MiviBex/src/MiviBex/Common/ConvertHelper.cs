using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace MiviBex.Common
{
    /// <summary>
    /// 类型转换器: conversions that give an empty or zero value instead of throwing, JSON, and the
    /// Web API response of a result.
    /// </summary>
    public static class ConvertHelper
    {
        public static string ToString(object obj)
        {
            return obj != null ? obj.ToString() : string.Empty;
        }

        /// <summary>A formattable value (a date, a number) in the format; others as ToString.</summary>
        public static string ToString(object obj, string format)
        {
            return string.IsNullOrEmpty(format) || !(obj is IFormattable f) ? ToString(obj) : f.ToString(format, null);
        }

        public static string ToStr(this object obj)
        {
            return ToString(obj);
        }

        /// <summary>
        /// The part after a dot is dropped, so "12.9" gives 12; what does not parse gives 0.
        /// </summary>
        public static int ToInt32(this object obj)
        {
            string s = ToString(obj);
            int result;
            int.TryParse(s.Contains(".") ? s.Split('.')[0] : s, out result);
            return result;
        }

        public static short ToInt16(object obj)
        {
            short result;
            short.TryParse(ToString(obj), out result);
            return result;
        }

        public static long ToLong(this object obj)
        {
            string s = ToString(obj);
            long result;
            long.TryParse(s.Contains(".") ? s.Split('.')[0] : s, out result);
            return result;
        }

        public static double ToDouble(object obj)
        {
            double result;
            double.TryParse(ToString(obj), out result);
            return result;
        }

        public static decimal ToDecimal(object obj)
        {
            decimal result;
            decimal.TryParse(ToString(obj), out result);
            return result;
        }

        public static float ToFloat(object obj)
        {
            float result;
            float.TryParse(ToString(obj), out result);
            return result;
        }

        public static bool ToBoolean(this object obj)
        {
            bool result;
            bool.TryParse(ToString(obj), out result);
            return result;
        }

        public static bool ToBoolean(object obj, bool defaultValue)
        {
            bool result;
            return bool.TryParse(ToString(obj), out result) ? result : defaultValue;
        }

        public static string[] ToStringArray(string s, char seperator)
        {
            return s.Split(seperator);
        }

        public static int[] ToInt32Array(this string s, char seperator = ',')
        {
            return ToStringArray(s, seperator).Select(x => ToInt32(x)).ToArray();
        }

        public static string ToArrayString(int[] nums)
        {
            return string.Join(",", nums);
        }

        public static string ToArrayString(this string[] strs)
        {
            return string.Join(",", strs).TrimEnd(',');
        }

        /// <summary>
        /// JSON with dates as yyyy-MM-dd HH:mm:ss.
        /// </summary>
        public static string ToJson(this object obj)
        {
            return JsonConvert.SerializeObject(obj, new IsoDateTimeConverter { DateTimeFormat = "yyyy-MM-dd HH:mm:ss" });
        }

        public static T ToJsonObj<T>(this string str)
        {
            return JsonConvert.DeserializeObject<T>(str);
        }

        /// <summary>
        /// The API response of a result (RetInfo, RetModel, bool, a message …): its JSON with the
        /// given HTTP status.
        /// </summary>
        public static HttpResponseMessage ToResMsg(this object obj, HttpStatusCode statusCode = HttpStatusCode.OK)
        {
            return new HttpResponseMessage(statusCode)
            {
                Content = new StringContent(ToJson(obj), Encoding.UTF8, "application/json")
            };
        }
    }
}
