/*
 * Sends a byte payload or a UTF-8 string to an absolute URL as an HTTP POST labelled
 * application/json, and returns the whole response body. PostJson encodes the text, passes the
 * bytes to Post and decodes the reply as UTF-8, while Post makes the request and buffers the reply
 * in memory.
 */
using System;
using System.IO;
using System.Net;
using System.Text;

namespace MiviBex.Common
{
    public class WebClientHelper
    {
        /// <summary>
        /// 发送Post请求
        /// </summary>
        /// <param name="url"></param>
        /// <param name="postData"></param>
        /// <returns></returns>
        public static byte[] Post(string url, byte[] postData)
        {
            // Only absolute, well-formed URLs pass, so a relative path such as "/api/x" throws
            // here before any request is created.
            if (string.IsNullOrEmpty(url) || !Uri.IsWellFormedUriString(url,UriKind.Absolute))
            {
                throw new Exception("url地址错误!");
            }
            HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(new Uri(url));
            webRequest.Method = "POST";
            webRequest.ContentType = "application/json";
            // postData must not be null, because its Length is read before anything is sent.
            webRequest.ContentLength = postData.Length;
            var requestStream = webRequest.GetRequestStream();
            requestStream.Write(postData, 0, postData.Length);
            requestStream.Close();

            // HttpWebRequest throws a WebException from GetResponse for error status codes, so
            // only successful replies reach the copy below.
            using (var response = webRequest.GetResponse())
            {
                using (var responseStream = response.GetResponseStream())
                {
                    using (var ms = new MemoryStream())
                    {
                        responseStream.CopyTo(ms);
                        return ms.ToArray();    
                    }
                }
            }
        }
        /// <summary>
        /// Post请求Json格式数据
        /// </summary>
        /// <returns></returns>
        public static string PostJson(string url, string dataString)
        {
            if (string.IsNullOrEmpty(url) || !Uri.IsWellFormedUriString(url, UriKind.Absolute))
            {
                throw new Exception("url地址错误!");
            }
            //发送 
            byte[] postData = Encoding.UTF8.GetBytes(dataString); //编码，尤其是汉字，事先要看下抓取网页的编码方式 
            var responseData = WebClientHelper.Post(url, postData);//得到返回字符流 
            var txtSend = Encoding.UTF8.GetString(responseData);//解码 
            return txtSend;
        }
    }
}
