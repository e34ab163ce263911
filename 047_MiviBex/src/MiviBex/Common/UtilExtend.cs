/*
 * Extension helpers for moving values to and from a database and for display: null becomes DBNull,
 * true and false map to the codes 100 and 101, and enum members resolve to their Description text.
 * Strings are measured or matched against comma lists, a private path builds a signed JSON request
 * from config values through CryptHelper, and GetIPAddress reports one of the host's DNS
 * addresses.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Net;
using System.Reflection;
using System.Text;

namespace MiviBex.Common
{
	public static class UtilExtend
	{
		/// <summary>
		/// 返回字符串长度
		/// </summary>
		/// <param name="v"></param>
		/// <returns></returns>
		public static int GetLength(this string v)
		{
			// A null and an empty string both give 0.
			if (!String.IsNullOrEmpty(v))
				return v.Length;
			return 0;
		}
		/// <summary>
		/// 某些值返回DbNull.
		/// </summary>
		/// <param name="o"></param>
		/// <returns></returns>
		public static object GetDBData(this object o)
		{
			if (o != null)
				return o;
			return DBNull.Value;
		}



		/// <summary>
		/// 类似mysql的Find_IN_SET
		/// </summary>
		/// <param name="s"></param>
		/// <param name="list"></param>
		/// <returns></returns>
		public static bool ObjectIndex(this object s, string list)
		{
			// Array.IndexOf compares with Equals, so only a string s can match, and the pieces are
			// not trimmed: "b".ObjectIndex("a,b") is true, while 2.ObjectIndex("1,2") and "b"
			// against "a, b" are false.
			object[] objarr = list.Split(',');
			return Array.IndexOf(objarr, s) >= 0;
		}

		/// <summary>
		/// bool类型自动映射为整型(100 || 101)转储为数据库
		/// 当true时返回100
		/// 当false时返回101或者其它指定值
		/// </summary>
		/// <param name="b"></param>
		/// <returns></returns>
		public static int CovertBoolToInt(this bool b,int rv=0)
		{
			if (b)
				return 100;

			// An rv of 0 means no override, so false never maps to 0: CovertBoolToInt(false) gives
			// 101, and CovertBoolToInt(false, 5) gives 5.
			if (rv != 0)
				return rv;

			return 101;
		}

		/// <summary>
		/// int 类型自动映射为bool类型
		/// 根据数据库规则（100 || 101）进行映射
		/// 当100时返回true
		/// 当101时返回false
		/// 其它则返回false
		/// </summary>
		/// <param name="b"></param>
		/// <returns></returns>
		public static bool CovertIntToBool(this int b)
		{
			if (b == 100)
				return true;

			return false;
		}

		/// <summary>
		/// Int 转换使用默认值
		/// </summary>
		/// <param name="o">对象</param>
		/// <returns>0</returns>
		public static int ConvertToDefValue(this object o, int defaultValue = -1)
		{
			// Only DBNull.Value yields defaultValue; null and every other value go to
			// ConvertHelper.ToInt32.
			if (o != DBNull.Value)
			{
				return ConvertHelper.ToInt32(o);
			}
			return defaultValue;
		}

		/// <summary>
		/// 获取枚举类值的描述信息，
		/// 如果没有，则返回该值的字符串形式
		/// </summary>
		/// <param name="enumValue"></param>
		/// <returns></returns>
		public static string GetEnumDescription(this int enumValue)
		{
			string str = enumValue.ToString();
			FieldInfo field = enumValue.GetType().GetField(str);
			if (field == null)
			{
				return str;
			}
			object[] objs = field.GetCustomAttributes(typeof(DescriptionAttribute), false);
			if (objs == null || objs.Length == 0)
			{
				return str;
			}
			else
			{
				DescriptionAttribute da = (DescriptionAttribute)objs[0];
				return da.Description;
			}
		}


		/// <summary>
		/// 判断字符串长度(按Acsii 码表) ex:"你好你阿好你好!" = 5+4+1=10
		/// </summary>
		/// <param name="inputString">要测试的字符串</param>
		/// <returns></returns>
		public static int StrLength(string inputString)
		{
			ASCIIEncoding ascii = new ASCIIEncoding();
			int tempLen = 0;
			byte[] s = ascii.GetBytes(inputString);
			foreach (byte b in s)
			{
				// ASCIIEncoding turns each character above 127 into '?' (63), which counts 2, so
				// "你好!" gives 2 + 2 + 1 = 5. A literal '?' also counts 2.
				if (b == 63)
				{
					tempLen += 2;
				}
				else
				{
					tempLen += 1;
				}
			}
			return tempLen;
		}

		/// <summary>
		/// 生成ESN检索的JSON对象
		/// </summary>
		/// <param name="key"></param>
		/// <param name="m_Data"></param>
		/// <returns></returns>
		private static string Data2Json(string key, string m_Data)
		{
			string m_key = ConfigHelper.GetValue("CommonKey");
			string m_appId = ConfigHelper.GetValue("AppId");
			// The timestamp field is a new GUID string on every call, not a clock value.
			string m_Timestamp = System.Guid.NewGuid().ToString();
			string m_Result = string.Empty;
			try
			{
				if (!string.IsNullOrEmpty(m_Data))
				{
					m_Data = encrypt(m_Data, m_key);
				}

				// The receiver must rebuild sign from the same concatenation, in this order:
				// timestamp + appid + rules + encrypted data + CommonKey. The key itself is never
				// sent.
				var sign_dict = new { 
					timestamp = m_Timestamp,
					appid = m_appId,
					rules = key,
					sign = md5(m_Timestamp + m_appId + key + m_Data+m_key),
					qa = m_Data
				};

				m_Result = Newtonsoft.Json.JsonConvert.SerializeObject(sign_dict);
			}
			catch (Exception ex)
			{
				// Any failure is logged and an empty string is returned.
				LogHelper.Error("UtilExtend", ex);
			}
			return m_Result;
		}

		private static string encrypt(string basicstr, string key)
		{
			return CryptHelper.Encrypt3DESToBase64(basicstr, key);
		}

		private static string decrypt(string basicstr, string key)
		{
			return CryptHelper.Decrypt3DESFromBase64(basicstr, key);
		}

		private static string md5(string input)
		{
			return CryptHelper.ToBase64(CryptHelper.MD5(input));
		}

		/// <summary>
		/// 获取枚举名称描述
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="enumItemName"></param>
		/// <returns></returns>
		public static string GetEnumDescriptionByName<T>(this T enumItemName)
		{
			// T must be an enum value that names a defined member; otherwise ToString yields a
			// number, GetField returns null and the next line throws.
			FieldInfo fi = enumItemName.GetType().GetField(enumItemName.ToString());
			DescriptionAttribute[] attributes = (DescriptionAttribute[])fi.GetCustomAttributes(typeof(DescriptionAttribute), false);
			if (attributes != null && attributes.Length > 0)
			{
				return attributes[0].Description;
			}
			return enumItemName.ToString();
		}


		/// <summary>
		/// 获取本机ip地址,在iis服务器时,返回的是内网ip!
		/// </summary>
		/// <returns></returns>
		public static string GetIPAddress()
		{
			string strName, ipAddress = "";
			string hostName = Dns.GetHostName();
			IPAddress[] arrIpAddress = Dns.GetHostAddresses(hostName);

			foreach (var ip in arrIpAddress)
			{
				strName = ip.ToString();
				// An address is kept if any of its characters is a digit or '.', which IPv6 text
				// also satisfies. The last such address in the DNS list wins, and an empty list
				// gives "".
				for (int i = 0; i < strName.Length; i++)
					if ((strName[i] >= '0' && strName[i] <= '9') || strName[i] == '.') ipAddress = strName;
			}
			return ipAddress;
		}
	}
}
