using System;
using System.Web.SessionState;
using System.Web;

namespace MiviBex.Common
{
	/// <summary>
	/// http,cookie等相关扩展类
	/// 发送http,https请求等相关静态方法
	/// </summary>
	public static class RequestExtensions
	{
		#region request

		/// <summary>
		/// 获取用户端浏览器信息
		/// </summary>
		public static string GetUserAgent(this HttpRequest request)
		{
			// Null when the client sent no User-Agent header.
			return request.UserAgent;
		}

		/// <summary>录入Server.MapPath</summary>
		/// <param name="ctx">The CTX.</param>
		/// <param name="path">The path.</param>
		/// <returns>System.String</returns>
		public static string MapPath(this HttpContext ctx, string path)
		{
			return HttpContext.Current.Server.MapPath(path);
		}

		/// <summary>
		/// session生成的ID
		/// </summary>
		/// <param name="ses">The SES.</param>
		/// <returns>System.String</returns>
		public static string GetSessionID(this HttpSessionState ses)
		{
			return ses.SessionID;
		}

		public static string ServerMapPath(this HttpContext ctx, string path)
		{
			// Resolves the path through the context that is passed in.
			return ctx.Server.MapPath(path);
		}

		/// <summary>等同于ContentLength</summary>
		/// <param name="file">The file.</param>
		/// <returns>System.Int64</returns>
		public static long GetLength(this HttpPostedFile file)
		{
			// ContentLength is an int, widened to long.
			return file.ContentLength;
		}

        /// <summary>
        /// 获取客户端发送的键值，先从form_Ajax取，再从queryString
        /// </summary>
        /// <param name="request"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        public static string Get(this HttpRequest request, string key)
        {
            // Form values take precedence over the query string. A form value that is present but
            // empty still wins.
            string obj = request.Form[key];
            if (obj == null)
            {
                obj = request.QueryString[key];
            }
            // Never returns null. A key missing from both Form and QueryString yields an empty
            // string.
            return obj ?? string.Empty;
        }
        /// <summary>
        /// 获取客户端发送的键值，先从form_Ajax取，再从queryString
        /// </summary>
        /// <param name="request"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        public static string Get(this HttpRequestBase request, string key)
        {
            string obj = request.Form[key];
            if (obj == null)
            {
                obj = request.QueryString[key];
            }
            return obj ?? string.Empty;
        }
        #endregion
    }
}
