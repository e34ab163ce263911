/*
 * Small extension helpers that build application-relative paths and expose the request, raw URL,
 * session ID and upload field names.
 */
using System.IO;
using System.Net.Http;
using System.Web;
using System.Web.Http.Controllers;

namespace MiviBex.Web
{
    public static class Extensions
    {
        /// <summary>
        /// 获取应用程序路径并拼接子路径
        /// </summary>
        public static string ApplicationPath(this HttpRequest request, params string[] parts)
        {
            // The parts are joined with "/" after the application path. For example, "/app" and
            // ("a", "b") give "/app/a/b".
            string path = Path.Combine(parts).Replace('\\', '/');
            // With no parts, the application path is returned unchanged; otherwise the trailing
            // slash and TrimStart keep exactly one slash at the join, so "/" with ("x") gives
            // "/x".
            return path.Length == 0 ? request.ApplicationPath : VirtualPathUtility.AppendTrailingSlash(request.ApplicationPath) + path.TrimStart('/');
        }

        public static HttpRequestMessage GetRequest(this HttpActionContext filterContext)
        {
            return filterContext.ControllerContext.Request;
        }

        public static string GetPath(this HttpRequest request)
        {
            // Includes the query string, not just the path.
            return request.RawUrl;
        }

        public static string GetSessionID(this HttpSessionStateBase ses)
        {
            return ses.SessionID;
        }

        public static string[] GetNames(this HttpFileCollection files)
        {
            return files.AllKeys;
        }
    }
}
