/*
 * UrlHelper extensions that read a version string from the LocalMachine registry, cache it in a
 * static field, and can append it to content URLs.
 */
using System;
using System.Web;
using System.Web.Mvc;
using ObmeNix.ViewModel;
using ObmeNix.Models;
using ClESRule;

namespace System.Web.Mvc
{
	/// <summary>
	/// 提供mvc内置种的助手扩展
	/// </summary>
	public static class ExtendMethods
    {
        private static string version;

		public static string Version(this UrlHelper url)
		{
			// The registry is read only while the cached value is null or empty, so an empty
			// result is read again on every call.
			if(string.IsNullOrEmpty(version)) {
				version = Reg.GetRegKeyValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\DORRELIN", "Version");
			}

			return version;
		}

        public static string Content(this UrlHelper url, string path, bool ver)
        {
            if (string.IsNullOrEmpty(version))
            {
                version = Reg.GetRegKeyValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\DORRELIN", "Version");
			}

			// With ver true, the resolved path gets "?v=" plus the version, so the URL changes
			// whenever the version changes.
			if (ver)
            {
                return url.Content(path) + "?v=" + version;
            }
            else
            {
                return url.Content(path);
            }
        }
    }
}
