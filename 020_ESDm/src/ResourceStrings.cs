/*
 * Looks up localized text in the assembly's embedded resources by an "R"-prefixed ID and caches
 * each hit per UI culture in a dictionary that is locked on every read and write. GetString is the
 * core lookup, and the ById and Format helpers turn an integer into its ID and fill '@'
 * placeholders with arguments. Misses return the caller's default or an "Undefined Resource" text,
 * and these are not cached.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Threading;

internal static class ResourceStrings
{
	private static System.Resources.ResourceManager ResourceManager;

	private static Dictionary<string, string> ResDic;

	public static string GetString(string nId, string defaultMsg = "")
	{
		string result;
		try
		{
			// Normalizing the prefix lets "12" and "R12" share one resource and one cache entry.
			if (!nId.StartsWith("R"))
			{
				nId = "R" + nId;
			}
			string text;
			bool found;
			lock (ResourceStrings.ResDic)
			{
				// The cache key is the culture name followed by the ID, e.g. "zh-CNR12".
				found = ResourceStrings.ResDic.TryGetValue(Thread.CurrentThread.CurrentUICulture.Name + nId, out text);
			}
			if (!found)
			{
				text = ResourceStrings.ResourceManager.GetString(nId, Thread.CurrentThread.CurrentUICulture);
				if (text == null)
				{
					if (!string.IsNullOrEmpty(defaultMsg))
					{
						text = defaultMsg;
					}
					else
					{
						text = "Undefined Resource " + nId;
					}
					result = text;
				}
				else
				{
					lock (ResourceStrings.ResDic)
					{
						ResourceStrings.ResDic[Thread.CurrentThread.CurrentUICulture.Name + nId] = text;
					}
					result = text;
				}
			}
			else
			{
				result = text;
			}
		}
		catch (Exception ex)
		{
			Console.WriteLine(ex.ToString());
			// Any exception, such as a null nId, yields the undefined text.
			result = "Undefined Resource " + nId;
		}
		return result;
	}

	internal static string GetStringForCulture(string nId, CultureInfo culture)
	{
		// Uses neither the cache nor the "R" prefix, and returns an empty string on a miss.
		string @string = ResourceStrings.ResourceManager.GetString(nId, culture);
		string result;
		if (@string == null)
		{
			result = string.Empty;
		}
		else
		{
			result = @string;
		}
		return result;
	}

	public static string GetStringById(int nId, string defaultMsg = "")
	{
		return ResourceStrings.GetString("R" + nId.ToString(), defaultMsg);
	}

	public static string FormatById(int nId, params string[] args)
	{
		string text = ResourceStrings.GetString("R" + nId.ToString(), "");
		text = ResourceStrings.Format(text, args);
		return text;
	}

	public static string Format(string nId, params string[] args)
	{
		string text = nId;
		int num = 0;
		for (int i = 0; i < args.Length; i++)
		{
			// Each argument replaces the first remaining '@' and is wrapped in brackets, so "File
			// @ in @" with ("a","b") gives "File [a] in [b]"; arguments left over once no '@'
			// remains are dropped.
			num = text.IndexOf('@');
			if (num >= 0)
			{
				text = string.Concat(new string[]
				{
					text.Substring(0, num),
					"[",
					args[i],
					"]",
					text.Substring(num + 1)
				});
			}
		}
		return text;
	}

	public static string FormatByIdPlain(int nId, params string[] args)
	{
		string text = ResourceStrings.GetString("R" + nId.ToString(), "");
		int num = 0;
		for (int i = 0; i < args.Length; i++)
		{
			num = text.IndexOf('@');
			if (num >= 0)
			{
				text = text.Substring(0, num) + args[i] + text.Substring(num + 1);
			}
		}
		return text;
	}

	public static string GetBlankFormatById(int nId)
	{
		return ResourceStrings.FormatById(nId, new string[0]);
	}

	static ResourceStrings()
	{
		string text = Assembly.GetExecutingAssembly().FullName;
		char[] separator = new char[]
		{
			','
		};
		// The base name is the assembly's simple name with "_x64" or "_x86" removed, plus
		// ".Resources.res".
		ResourceStrings.ResourceManager = new System.Resources.ResourceManager(text.Split(separator)[0].Replace("_x64", "").Replace("_x86", "") + ".Resources.res", Assembly.GetExecutingAssembly());
		ResourceStrings.ResDic = new Dictionary<string, string>();
	}
}
