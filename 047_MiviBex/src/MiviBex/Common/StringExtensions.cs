using System;
using System.Text.RegularExpressions;
using System.Drawing;

namespace MiviBex.Common
{
	/// <summary>
	/// 字符串扩展
	/// </summary>
	public static class StringExtensions
	{
		private static string RemoteMirror;

		/// <summary>
		/// 静态构造函数
		/// </summary>
		static StringExtensions()
		{
			// Read once per AppDomain; a config change needs a restart to take effect here.
			RemoteMirror = ConfigHelper.GetValue("RemoteMirror");
		}

		/// <summary>
		/// 转换 日期|时间 类型字符串为可比较大小的int类型
		/// </summary>
		/// <param name="dateTime"></param>
		/// <returns></returns>
		public static int DateToInt(this DateTime dateTime)
		{
			// 2024-03-05 style dates become 20240305, so integers order the same as the dates.
			string regex = dateTime.ToString("yyyyMMdd");
			int num = 0;
			int.TryParse(regex, out num);
			return num;
		}

		/// <summary>
		/// 格式化小数数字转字符串
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public static string DecimalToStr(this decimal value, int s)
		{
			// The s parameter is not used; whole values go through int and overflow beyond int
			// range.
			if (value == Math.Truncate(value))
				return ((int)value).ToString();
			// Up to six decimal places are kept, trailing zeros dropped, as 1.50 giving "1.5".
			return value.ToString("################0.######");
		}

		/// <summary>
		/// 安全截取指定长度的字符串
		/// </summary>
		/// <param name="var"></param>
		/// <param name="index"></param>
		/// <param name="length"></param>
		/// <returns></returns>
		public static string SafeSubString(this string var, int index, int length)
		{
			if (var == null)
				return null;

			// When index + length reaches the end, the rest from index is returned; an index
			// beyond Length still throws.
			if (var.Length <= index + length)
				return var.Substring(index);

			return var.Substring(index, length);
		}

		/// <summary>
		/// 将长整数转换成为等长字符串
		/// </summary>
		/// <param name="given">目标值</param>
		/// <param name="length">转码后字符串长度</param>
		/// <returns>定长字符串</returns>
		public static string LongToString(this long var, int length)
		{
			var var_str = var.ToString();

			// Longer values keep their rightmost digits, so 12345 with length 3 gives "345";
			// shorter ones are zero-padded, 7 with 3 giving "007".
			if (var_str.Length > length)
				var_str = var_str.Substring(var_str.Length - length);
			else if (var_str.Length < length)
				for (; var_str.Length < length; var_str = "0" + var_str) { }

			return var_str;
		}

		/// <summary>
		/// 将整数转换成为等长字符串
		/// </summary>
		/// <param name="given">目标值</param>
		/// <param name="length">转码后字符串长度</param>
		/// <returns>定长字符串</returns>
		public static string IntToString(this int var, int length)
		{
			return LongToString(var, length);
		}

		/// <summary>
		/// 当字符串是为null或Empty时返回true
		/// </summary>
		/// <param name="o"></param>
		/// <returns></returns>
		public static bool IsNullOrEmpty(this string o)
		{
			return string.IsNullOrEmpty(o);
		}
		/// <summary>
		/// 当字符串是为null或Empty时返回true
		/// </summary>
		/// <param name="o"></param>
		/// <returns></returns>
		public static bool IsNullOrWhiteSpace(this string o)
		{
			return string.IsNullOrWhiteSpace(o);
		}

		/// <summary>
		/// 从html代码中提取纯文本
		/// </summary>
		/// <param name="html"></param>
		/// <returns></returns>
		public static string ReplaceHtmlTag(this string html)
		{
			// Lazy matching removes each tag separately instead of everything between the first <
			// and last >.
			html = Regex.Replace(html, "<.*?>", "");//去掉双标签
			html = Regex.Replace(html, "</|/>", "");//去掉单标签
			return html;
		}

		/// <summary>
		/// 修剪null
		/// </summary>
		/// <param name="o"></param>
		/// <returns></returns>
		public static string TrimNull(this object o)
		{
			return ConvertHelper.ToString(o).Trim();
		}

		/// <summary>
		/// 首字母大写
		/// </summary>
		public static string FirstLetterUpper(this string o)
		{
			if (o.IsNullOrEmpty())
				return o;
			return o.Substring(0, 1).ToUpper() + (o.Length > 1 ? o.Substring(1) : "");
		}

		/// <summary>
		/// 首字母小写
		/// </summary>
		public static string FirstLetterLower(this string o)
		{
			if (o.IsNullOrEmpty())
				return o;
			return o.Substring(0, 1).ToLower() + (o.Length > 1 ? o.Substring(1) : "");
		}

		/// <summary>
		/// 返回远程的资源url
		/// </summary>
		/// <param name="o"></param>
		/// <param name="defaultUrl"></param>
		/// <returns></returns>
		public static string ToRemoteUrl(this string o,string defaultUrl="")	{
			if (o.IsNullOrEmpty())
				return defaultUrl;

			if (!o.ToLower().Contains("http://") && !o.ToLower().Contains("https://"))
			{
				string remote = RemoteMirror.TrimEnd('/');
				return remote + "/" + o.TrimStart('/');
			}
			else
			{
				return o;
			}
		}
		/// <summary>
		/// 返回远程的资源缩放图（中） url
		/// </summary>
		/// <param name="o"></param>
		/// <param name="defaultUrl"></param>
		/// <returns></returns>
		public static string ToRemoteThumbnail(this string o, string defaultUrl = "")
		{
			if (o.IsNullOrEmpty())
				return defaultUrl;

			if (!o.ToLower().Contains("http://") && !o.ToLower().Contains("https://"))
			{
				string remote = RemoteMirror.TrimEnd('/');
				// The size suffix is appended to both relative and absolute links.
				return remote + "/" + o.TrimStart('/') + "@128h_128w_1e";
			}
			else
			{
				return o + "@128h_128w_1e";
			}
		}

		/// <summary>
		/// 返回远程的资源缩放小图
		/// </summary>
		/// <param name="o"></param>
		/// <param name="productType">苗产品类型</param>
		/// <returns></returns>
		public static string ToIconUrl(this string o, int productType)
		{
			if (o.IsNullOrEmpty())
			{
				// An empty path yields a fixed default icon chosen by productType, 2 versus
				// anything else.
				return productType == 2 ? "http://webimg.example/icons/120409jjjy07.jpg@128h_128w_1e" : "http://webimg.example/icons/fmsfk01.jpg@128h_128w_1e";
			}

			if (!o.ToLower().Contains("http://") && !o.ToLower().Contains("https://"))
			{
				string remote = RemoteMirror.TrimEnd('/');
				return remote + "/" + o.TrimStart('/');
			}
			else
			{
				return o;
			}
		}

		/// <summary>
		/// 截取son字符串
		/// </summary>
		/// <param name="o"></param>
		/// <param name="length"></param>
		/// <param name="endDot"></param>
		/// <returns></returns>
		public static string ToSubString(this string o, int length,bool endDot=true)
		{
			if (o.IsNullOrEmpty()) 
			{
				return o;
			}
			return StringHelper.SafeSubString(o, length, endDot);
		}

		/// <summary>
		/// 正则分割
		/// </summary>
		/// <param name="o"></param>
		/// <param name="regex"></param>
		/// <returns></returns>
		public static string[] RegSplit(this string o, string regex)
		{
			// The separator is escaped, so it is matched literally and ignoring case, not as a
			// pattern.
			return Regex.Split(o, Regex.Escape(regex), RegexOptions.IgnoreCase);
		}

		/// <summary>
		/// 截取字符串
		/// </summary>
		/// <param name="o">源字符串</param>
		/// <param name="start">截取的起始字符</param>
		/// <returns></returns>
		public static string CutString(this string o, string start)
		{
			// Throws if start is not found, since IndexOf then returns -1.
			return o.Substring(o.IndexOf(start));
		}

		/// <summary>
		/// 将sql转成带有top
		/// </summary>
		/// <param name="o"></param>
		/// <param name="topNum"></param>
		/// <returns></returns>
		public static string ToSqlTop(this string o, int topNum=100)
		{
			if (o.ToUpper().StartsWith("SELECT"))
			{
				// Insertion at 7 assumes "SELECT" is followed by exactly one character, as in
				// "SELECT *" becoming "SELECT  top 100  *".
				return o.Insert(7, " top " + topNum + " ");
			}
			return o;
		}

		/// <summary>
		/// 将字符转成int数组
		/// 不能转换的不转储
		/// </summary>
		/// <param name="o"></param>
		/// <param name="topNum"></param>
		/// <returns></returns>
		public static int[] ToIntArray(this string o,char seperator=',')
		{
			// Every piece keeps its slot; unconvertible pieces get whatever ConvertHelper.ToInt32
			// returns for them.
			var arr=o.Split(seperator);
			var intArr = new int[arr.Length];
			for (int i = 0; i < arr.Length; i++)
			{
				intArr[i] = ConvertHelper.ToInt32(arr[i]);
			}
			return intArr;			
		}

		/// <summary>
		/// 将#FFFFFF格式的颜色转化成rgba
		/// </summary>
		/// <param name="hexcolor"></param>
		/// <param name="opacity"></param>
		/// <returns></returns>
		public static string ColorToRgba(this string hexcolor, float opacity)
		{
			var c = ColorTranslator.FromHtml(hexcolor);// "#FFFFFF"
			return string.Format("rgba({0:0},{1:0},{2:0},{3})", c.R, c.G, c.B, opacity);
		}

		/// <summary>
		/// 将rgba(x,x,x,n)格式的颜色值转化成.NET的Color实例
		/// </summary>
		/// <param name="rgba"></param>
		/// <returns></returns>
		public static Color ColorToRgba(this string rgba)
		{
			rgba = rgba.ToLower().Trim();
			if (rgba.StartsWith("rgba("))
			{
				var r = rgba.Replace("rgba(", "").TrimEnd(')');
				var arr = r.Split(',');
				if (arr.Length == 4)
				{
					// Alpha 0.5 becomes Math.Round(127.5) = 128; Color.FromArgb throws if any
					// channel is outside 0 to 255.
					return Color.FromArgb(ConvertHelper.ToInt32(Math.Round(ConvertHelper.ToFloat(arr[3])*255f)) , ConvertHelper.ToInt16(arr[0]), ConvertHelper.ToInt16(arr[1]), ConvertHelper.ToInt16(arr[2]));
				}
			}

			// Anything not in rgba(r,g,b,a) form becomes fully transparent black.
			return Color.FromArgb(0,0,0,0);
		}

		/// <summary>
		/// 过滤无效的windows文件名
		/// </summary>
		/// <param name="fileName"></param>
		public static string FilterInvalidChar(this string fileName)
		{
			//第一步过滤掉大部字符
			fileName = fileName.Replace("/", "").Replace("\\", "").Replace(">", "＞").Replace("<", "＜").Replace("|", "").Replace("*", "").Replace("\"", "").Replace(",", "，");
			//第二步过滤剩余字符
			fileName = fileName.Replace(":", "：").Replace("?", "？").Replace("\r", "").Replace("\n", "");
			return fileName;
		}
 
	}
}
