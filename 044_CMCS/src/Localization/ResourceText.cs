/*
 * Looks up localized strings for the current UI culture, caches each result per culture and key,
 * and fills '@' placeholders in numbered "Res" messages.
 */
using System;
using System.Threading;
using System.Resources;
using System.Globalization;
using System.Reflection;
using System.Collections.Generic;

namespace Localization
{
	internal static class ResourceText
	{
		/// <summary>
		/// The resource base name is the assembly's simple name with ".g" and ".Resource" removed
		/// and ".Resource" appended.
		/// </summary>
		private static ResourceManager resManager= new ResourceManager ( Assembly.GetExecutingAssembly ().FullName.Split (',')[0].Replace (".g", "" ).Replace ( ".Resource", "" )+".Resource", Assembly.GetExecutingAssembly () );
        private static Dictionary<string, string> localValue = new Dictionary<string, string>();
        public static string GetText(string key)
		{
			try
			{
                string val = "";
                CultureInfo currentCultureInfo = Thread.CurrentThread.CurrentUICulture;
                // The cache key joins culture name and key, e.g. "en-US" and "Res5" give
                // "en-USRes5"; a missing resource is cached as "No Key" plus the key.
                lock (localValue)
                if (!localValue.TryGetValue((currentCultureInfo.Name + key), out val))
                {
                    val = resManager.GetString(key, currentCultureInfo);
                    if (val == null)
                    {
                        val = "No Key" + key;
                    }
                    // The dictionary is read and filled only while its lock is held.
                    localValue.Add((currentCultureInfo.Name + key), val);
                }
				return val;
			}
			catch
			{
				return "No Key" + key;
			}
		}
        public static string GetMessage(int resid)
		{
			return GetText ( "Res" + resid.ToString() );
		}
        public static string FormatMessage(int resid, params string[] paras)
		{
			string str = GetText ( "Res" + resid.ToString() );
			int index = 0;
			// Each parameter replaces the first remaining '@', so "Copy @ to @" with "a" and "b"
			// gives Copy "a" to "b"; parameters beyond the number of placeholders are ignored.
			for ( int i = 0; i < paras.Length; i++ )
			{
				index = str.IndexOf ( '@' );
				if( index >= 0 )
				{
					str = str.Substring ( 0 , index ) + "\"" + paras[i] + "\"" + str.Substring ( index + 1 );
				}
			}
			return str;
		}
        public static string FormatMessageSimple(int resid, params string[] paras)
		{
			string str = GetText ( "Res" + resid.ToString() );
			int index = 0;
			for ( int i = 0; i < paras.Length; i++ )
			{
				index = str.IndexOf ( '@' );
				if( index >= 0 )
				{
					// Works like FormatMessage but inserts parameters without quotes.
					str = str.Substring ( 0 , index ) + paras[i] + str.Substring ( index + 1 );
				}
			}
			return str;
		}
		public static string GetResNull(int resid)
		{
			// With no parameters nothing is replaced, so the result equals GetMessage.
			return FormatMessage ( resid );
		}
	}
}
