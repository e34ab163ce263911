/*
 * Adds UrlHelper extensions that read a version string from the local machine registry, keep it in
 * a static field, and can append it to content URLs.
 */
using System.Web.Mvc;

namespace System.Web.Mvc
{
    public static class ExtendMethods
    {
        static string version;

        public static string Version(this UrlHelper url)
        {
            // An empty or missing value leaves the field empty, so the registry is read again on
            // the next call.
            if (string.IsNullOrEmpty(version))
                version = Reg.GetRegKeyValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\Cydarix\\Clever", "Version");

            return version;
        }

        public static string Content(this UrlHelper url, string path, bool ver)
        {

            if (string.IsNullOrEmpty(version))
                version = Reg.GetRegKeyValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\\Cydarix\\Clever", "Version");


            // When ver is true, the query parameter "?version=" plus the cached value is appended
            // to the resolved path.
            if (ver)
                return url.Content(path) + "?version=" + version;
            else
                return url.Content(path);

        }


    }

}
