/*
 * Helpers for Web Forms pages and requests. Two of them set a status code and redirect to fixed
 * error pages. The other two pull one value out of URL-encoded key=value text, from the request
 * body or from the URL query.
 */
using System;
using System.Text;
using System.Web;
using System.Web.UI;

namespace MiviBex.Common
{
    public static class PageExtends
    {
        /// <summary>
        /// 返回404
        /// </summary>
        /// <param name="page"></param>
        public static void GoTo404(this System.Web.UI.Page page)
        {
            page.Response.StatusCode = 404;
            // endResponse is true, so the response ends here and page code after the call does not
            // run.
            page.Response.Redirect("/error.aspx", true);
        }

        /// <summary>
        /// 返回401
        /// </summary>
        /// <param name="page"></param>
        public static void GoTo401(this System.Web.UI.Page page)
        {
            page.Response.StatusCode = 401;
            page.Response.Redirect("/unregist.aspx", true);
        }

        /// <summary>
        /// 获取Post或Get参数
        /// </summary>
        /// <param name="page"></param>
        /// <param name="keystr"></param>
        /// <returns></returns>
        public static string GetXHRStr(this Page page, string keystr)
        {
            // The raw body is read once per request and cached in page.Items. Seeking to 0 first
            // lets the read succeed even if the stream was consumed earlier.
            if (page.Items["PostData"] == null)
            {
                page.Request.InputStream.Seek(0, System.IO.SeekOrigin.Begin);
                var stream = new System.IO.StreamReader(page.Request.InputStream, System.Text.Encoding.UTF8);
                page.Items["PostData"] = stream.ReadToEnd();
            }

            if (page.Items["PostData"] == null || page.Items["PostData"].ToString().Length == 0)
            {
                return null;
            }
            // Only the body is parsed. Keys match case-insensitively and are not decoded, and the
            // first match wins. Pieces that do not split into exactly two parts, such as a value
            // containing '=', are skipped.
            string[] valKeys = page.Items["PostData"].ToString().Split('&');
            foreach (var _k in valKeys)
            {
                var valk = _k.Split('=');
                if (valk.Length == 2 && valk[0].ToLower() == keystr.ToLower())
                {
                    return System.Web.HttpUtility.UrlDecode(valk[1], System.Text.Encoding.UTF8);
                }
            }
            return null;
        }


        /// <summary>
        /// 从Url的Query获得参数
        /// </summary>
        /// <param name="request"></param>
        /// <param name="keystr"></param>
        /// <param name="encoding"></param>
        /// <returns></returns>
        public static string GetXHRStrFromQueryString(this HttpRequestBase request, string keystr, Encoding encoding = null)
        {
            if (encoding == null)
            {
                encoding = Encoding.UTF8;
            }
            // Uses the same parsing as GetXHRStr but over the query with its leading '?' removed,
            // and decodes with the given encoding or UTF-8.
            var queryStr = request.Url.Query.Trim(new char[] { '?' });
            string[] valKeys = queryStr.Split('&');
            foreach (var _k in valKeys)
            {
                var valk = _k.Split('=');
                if (valk.Length == 2 && valk[0].ToLower() == keystr.ToLower())
                {
                    return HttpUtility.UrlDecode(valk[1], encoding);
                }
            }
            return null;
        }
    }
}
