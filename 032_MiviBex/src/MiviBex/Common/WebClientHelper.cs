/*
 * Sends an HTTP POST with a byte body and returns the whole response body as bytes; a string
 * wrapper encodes the request as UTF-8 and decodes the reply the same way. A URL that is empty or
 * not absolute is rejected with a plain Exception before any connection is made.
 */
using System.IO;
using System.Text;
using System.Net;
using System;

namespace MiviBex.Common
{
    /// <summary>
    /// 模拟 HTTP 请求
    /// </summary>
    public class WebClientHelper
    {
        public static byte[] Post(string url, byte[] postData)
        {
            if (string.IsNullOrEmpty(url) || !Uri.IsWellFormedUriString(url, UriKind.Absolute))
            {
                throw new Exception("OneStopSearch 服务 Url 错误");
            }
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(new Uri(url));
            req.Method = "POST";    //这种方式只能使用post方式，不能使用get方式。
            req.ContentType = "application/x-www-form-urlencoded";

            // postData must not be null, because its Length is read here.
            req.ContentLength = postData.Length;

            Stream newStream = req.GetRequestStream();
            newStream.Write(postData, 0, postData.Length);
            newStream.Close();

            using (var response = req.GetResponse())
            {
                using (var responseStream = response.GetResponseStream())
                {
                    using (var ms = new MemoryStream())
                    {
                        // The whole response is buffered in memory before returning. Errors from
                        // GetResponse, such as non-success status codes, reach the caller as
                        // WebException.
                        responseStream.CopyTo(ms);
                        return ms.ToArray();
                    }
                }
            }
        }

        /// <summary>
        /// post方式返回Json数据
        /// </summary>
        /// <param name="url">接口地址</param>
        /// <param name="dataString">传输数据，只支持Json格式的数据</param>
        /// <returns></returns>
        public static string PostJson(string url, string dataString)
        {
            if (string.IsNullOrEmpty(url) || !Uri.IsWellFormedUriString(url, UriKind.Absolute))
            {
                throw new Exception("OneStopSearch 服务 Url 错误");
            }

            // The reply is decoded as UTF-8 whatever charset the server declares.
            byte[] data = Encoding.UTF8.GetBytes(dataString);
            byte[] respData = Post(url, data);
            return Encoding.UTF8.GetString(respData);
        }
    }
}
