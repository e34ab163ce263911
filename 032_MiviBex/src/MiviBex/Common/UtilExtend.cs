/*
 * Static helpers for several small jobs: null-to-DBNull conversion, a 100/101 integer encoding of
 * booleans, enum Description lookup, string width counting and local IP lookup. GetRequest builds
 * a signed JSON envelope for a remote call. It reads a key and a partner id from configuration,
 * encrypts the body through EncryptBody, and signs through GetSign. Both of those delegate to
 * CryptHelper.
 */
using ServiceStack.Redis;
using System;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Net;
using Newtonsoft.Json.Linq;

namespace MiviBex.Common
{
	public static class UtilExtend
	{
		public static int GetLength(this string v)
		{
			if (!string.IsNullOrEmpty(v))
			{
				return v.Length;
			}
			return 0;
		}
		/// <summary>
		/// 判断null转换为DBNull
		/// </summary>
		/// <param name="o"></param>
		/// <returns></returns>
		public static object GetDBData(this object o)
		{
			if (o != null)
			{
				return o;
			}
			return DBNull.Value;
		}
        /// <summary>
        /// 判断一个字符串是否在这个列表中
        /// </summary>
        /// <param name="s"></param>
        /// <param name="list">以,分隔</param>
        /// <returns></returns>
        public static bool ObjectIndex(this object s, string list)
        {
            return Array.IndexOf(list.Split(','), s) >= 0;
        }
		/// <summary>
		/// True maps to 100. False maps to rv when rv is nonzero, otherwise to 101; for example,
		/// false with rv 0 gives 101, and false with rv 5 gives 5.
		/// </summary>
		public static int CovertBoolToInt(this bool b, int rv = 0)
		{
			if (b)
			{
				return 100;
			}
			if (rv != 0)
			{
				return rv;
			}
			return 101;
		}
		/// <summary>
		/// Only exactly 100 counts as true; 101 and every other value give false.
		/// </summary>
		public static bool CovertIntToBool(this int b)
		{
			if (b == 100)
			{
				return true;
			}
			return false;
		}
		/// <summary>
		/// DBNull yields defaultValue (-1 unless given). Every other value, including null, goes to
		/// ConvertHelper.ToInt32.
		/// </summary>
		public static int ConvertToDefValue(this object o, int defaultValue = -1)
		{
			if (o != DBNull.Value)
			{
				return ConvertHelper.ToInt32(o);
			}
			return defaultValue;
		}
		/// <summary>
		/// 获取枚举描述
		/// </summary>
		/// <param name="enumValue"></param>
		/// <returns></returns>
		public static string GetEnumDescription(this int enumValue)
		{
			// Looks up a field named after the number's text on the value's runtime type. If no
			// such field or no Description attribute is found, that text is returned.
			string text = enumValue.ToString();
			var field = enumValue.GetType().GetField(text);
			object[] customAttributes = field == null ? null : field.GetCustomAttributes(typeof(System.ComponentModel.DescriptionAttribute), false);
			if (customAttributes == null || customAttributes.Length == 0)
			{
				return text;
			}
			System.ComponentModel.DescriptionAttribute descriptionAttribute = (System.ComponentModel.DescriptionAttribute)customAttributes[0];
			return descriptionAttribute.Description;
		}
		/// <summary>
		/// ASCIIEncoding writes '?' (63) for each character it cannot encode, so those count as two
		/// and the rest as one. For example, "a中" encodes to 97,63 and gives 3.
		/// </summary>
		public static int StrLength(string inputString)
		{
			System.Text.ASCIIEncoding ascii = new System.Text.ASCIIEncoding();
			int tempLen = 0;
			byte[] bytes = ascii.GetBytes(inputString);
			foreach (byte b in bytes)
			{
				if (b == 63)
				{
					tempLen += 2;
				}
				else
				{
					tempLen++;
				}
			}
			return tempLen;
		}
		private static string GetRequest(string operate, string body)
		{
			var phaseIV = ConfigHelper.GetValue("VehicleConnectKey");
			var requid = ConfigHelper.GetValue("VehiclePartnerId");
			var version = System.Guid.NewGuid().ToString();
			var c = string.Empty;
			try
			{

				// An empty body is left unencrypted and goes out as is.
				if (!string.IsNullOrEmpty(body))
				{
					body = EncryptBody(body, phaseIV);
				}
				var vhr = new
				{
					version = version,
					partnerCode = requid,
					method = operate,
					sign = GetSign(version + requid + operate + body + phaseIV),
					data = body
				};
				c = Newtonsoft.Json.JsonConvert.SerializeObject(vhr);
			}
			catch (System.Exception err)
			{
				// On any failure the error is logged and the empty string is returned instead of
				// JSON.
				LogHelper.Error("加密车型库出错,调用车型库加密方法出错", err);
			}
			return c;
		}
		private static string EncryptBody(string Body, string Key)
		{
			return CryptHelper.Encrypt3DESToBase64(Body, Key);
		}
		private static string DecryptBody(string Body, string Key)
		{
			return CryptHelper.Decrypt3DESFromBase64(Body, Key);
		}
		private static string GetSign(string str)
		{
			return CryptHelper.ToBase64(CryptHelper.MD5(str));
		}

		/// <summary>
		/// 获取枚举描述
		/// </summary>
		/// <param name="enumItemName">枚举每个元素的Name，</param>
		/// <returns></returns>
		public static string GetEnumDescriptionByName<T>(this T enumItemName)
		{
			// Finds the field named by the value's ToString and returns its first Description, or
			// that name when there is none.
			System.Reflection.FieldInfo fieldInfo = enumItemName.GetType().GetField(enumItemName.ToString());
			System.ComponentModel.DescriptionAttribute[] attributes =
			(System.ComponentModel.DescriptionAttribute[])fieldInfo.GetCustomAttributes(typeof(System.ComponentModel.DescriptionAttribute), false);
			if (attributes != null && attributes.Length > 0)
				return attributes[0].Description;
			else
				return enumItemName.ToString();
		}

		public static string GetIPAddress()
		{
			string AddressIP = "";
			string hostName = Dns.GetHostName();
			IPAddress[] IpList = Dns.GetHostAddresses(hostName);
			// The inner check sets the result whenever any character is a digit or a dot. The last
			// such address in the host list wins, and the result is the empty string if none
			// qualifies.
			foreach (IPAddress _IPAddress in IpList)
			{
				string ip = _IPAddress.ToString();
				for (int i = 0; i < ip.Length; i++)
				{
					if ((ip[i] >= '0' && ip[i] <= '9') || ip[i] == '.')
					{
						AddressIP = ip;
					}
				}
			}
			return AddressIP;
		}
	}
}
