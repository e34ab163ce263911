/*
 * Sends outbound HTTP requests (GET, two POST body formats, multipart file upload) and reads facts
 * about the current ASP.NET request (client IP, referrer, mobile agent, cross-site POST). The GET
 * and POST helpers catch every exception, log it through LogHelper with the URL and return "", so
 * callers see a failure the same way as an empty body. The upload helper instead returns the error
 * text, and its request-writing steps sit outside its try block. The context helpers work on
 * HttpContext.Current, and the cross-site check combines a config switch, the request method and a
 * comparison of the referrer's host with the current host.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;

namespace MiviBex.Common
{
    /// <summary>
    /// Http请求工具类
    /// </summary>
    public class HttpHelper
    {
        #region Get请求
        /// <summary>
        /// Get请求
        /// </summary>
        /// <param name="Url"></param>
        /// <param name="getDataStr"></param>
        /// <returns></returns>
        public static string HttpGet(string Url, string getDataStr = "")
        {
            try
            {
                // A "?" is added only when getDataStr is non-empty. The query text must already be
                // encoded, and Url is expected to carry no query of its own.
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(Url + (getDataStr == "" ? "" : "?") + getDataStr);
                request.Method = "GET";
                request.ContentType = "text/html;charset=UTF-8";

                // For error statuses HttpWebRequest.GetResponse throws WebException, so such
                // responses also end in the catch below and yield "".
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                Stream myResponseStream = response.GetResponseStream();
                StreamReader myStreamReader = new StreamReader(myResponseStream, Encoding.UTF8);
                string retString = myStreamReader.ReadToEnd();
                myStreamReader.Close();
                myResponseStream.Close();
                return retString;
            }
            catch (Exception ex)
            {
                LogHelper.Error("HttpGet=>url:" + Url, ex);
            }
            return "";
        }
        #endregion

        #region Post 请求
        /// <summary>
        /// Post 请求
        /// </summary>
        /// <param name="Url">post地址</param>
        /// <param name="postDataStr">格式: 参数=值&参数=值</param>
        /// <returns></returns>
        public static string HttpPost(string Url, string postDataStr)
        {
            try
            {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(Url);
                request.Method = "POST";
                request.ContentType = "application/x-www-form-urlencoded";
                // ContentLength counts characters, which matches the bytes written because the
                // ASCII writer emits one byte per character and replaces any non-ASCII character
                // with '?'.
                request.ContentLength = postDataStr.Length;
                StreamWriter writer = new StreamWriter(request.GetRequestStream(), Encoding.ASCII);
                writer.Write(postDataStr);
                // Flushing pushes the buffered text into the request stream before the response is
                // requested; without it the body could be left short of the declared length.
                writer.Flush();
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                // When the Content-Encoding header is absent or empty, the body is decoded as
                // UTF-8.
                string encoding = response.ContentEncoding;
                if (encoding == null || encoding.Length < 1)
                {
                    encoding = "UTF-8"; //默认编码  
                }
                StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.GetEncoding(encoding));
                return reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                LogHelper.Error("HttpPost=>url:" + Url, ex);
            }
            return "";
        }

        /// <summary>
        /// Post 请求
        /// </summary>
        /// <param name="Url">post地址</param>
        /// <param name="postData">格式: { 参数=值 ,参数=值 ,参数=值 }</param>
        /// <returns></returns>
        public static string HttpPost(string Url, string[] postData)
        {
            try
            {
                // The entries are sent one per line as plain text. For example, {"a=1","b=2"}
                // becomes "a=1\nb=2", which gives a ContentLength of 7.
                string postDataStr = String.Join("\n", postData);
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(Url);
                request.Method = "POST";
                request.ContentType = "text/plain";
                request.ContentLength = postDataStr.Length;
                StreamWriter writer = new StreamWriter(request.GetRequestStream(), Encoding.ASCII);
                writer.Write(postDataStr);
                writer.Flush();
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                string encoding = response.ContentEncoding;
                if (encoding == null || encoding.Length < 1)
                {
                    encoding = "UTF-8"; //默认编码  
                }
                StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.GetEncoding(encoding));
                return reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                LogHelper.Error("HttpPost=>url:" + Url, ex);
            }
            return "";
        }
        #endregion

        #region 文件相关
        /// <summary>
        /// 上传文件
        /// </summary>
        /// <param name="url">上传地址</param>
        /// <param name="fileName">文件名</param>
        /// <param name="contentType"></param>
        /// <param name="fileStream">文件流</param>
        /// <returns>成功 返回 “”  失败 返回错误信息</returns>
        public static string HttpUploadFile(string url, string fileName, string contentType, System.IO.MemoryStream fileStream)
        {
            // The boundary comes from the current tick count in hex, so it differs from call to
            // call.
            string boundary = "---------------------------" + DateTime.Now.Ticks.ToString("x");//分隔符  
            byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");//分隔符  

            System.Net.HttpWebRequest httpWebRequest = (System.Net.HttpWebRequest)WebRequest.Create(url);
            httpWebRequest.ContentType = "multipart/form-data; boundary=" + boundary;
            httpWebRequest.Method = "POST";
            httpWebRequest.KeepAlive = true;
            httpWebRequest.Credentials = System.Net.CredentialCache.DefaultCredentials;
            httpWebRequest.ServicePoint.Expect100Continue = false;
            // Failures while opening or writing the request stream happen before the try block, so
            // they propagate to the caller instead of being turned into a return string.
            Stream requestStream = httpWebRequest.GetRequestStream();

            // Write the boundary.  
            requestStream.Write(boundarybytes, 0,
                    boundarybytes.Length);

            // Write the file data to the request stream.  
            const string fileHeaderTemplate = "Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\"\r\nContent-Type: {2}\r\n\r\n";
            // The form field name is always "localfile". The part header is encoded as UTF-8, so
            // non-ASCII file names are sent as their UTF-8 bytes.
            string Header = string.Format(fileHeaderTemplate, "localfile", fileName, contentType);
            byte[] headerbytes = System.Text.Encoding.UTF8.GetBytes(Header);
            requestStream.Write(headerbytes, 0,
                    headerbytes.Length);
            // ToArray copies the whole buffer no matter where the stream's Position is.
            byte[] fileBytes = fileStream.ToArray();
            requestStream.Write(fileBytes, 0,
                    fileBytes.Length);

            // Write the closing boundary.  
            byte[] endBoundaryBytes = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "--\r\n");

            requestStream.Write(endBoundaryBytes, 0,
                endBoundaryBytes.Length);

            requestStream.Close();

            string retStr;
            WebResponse webResponse = null;
            try
            {
                webResponse = httpWebRequest.GetResponse();
                Stream responseStream = webResponse.GetResponseStream();
                // On success the result is whatever the server sent, read with StreamReader's
                // default UTF-8 decoding.
                retStr = new StreamReader(responseStream).ReadToEnd();

            }
            catch (Exception ex)
            {
                if (webResponse != null)
                {
                    webResponse.Close();
                    webResponse = null;
                }
                // On failure the result is the URL, a "|" and the exception text, so callers have
                // to inspect the content to tell success from failure.
                retStr = url + "|" + ex.ToString() + ex.StackTrace;
            }
            finally
            {
                httpWebRequest = null;
            }
            return retStr;
        }
        #endregion

        #region 上下文相关
        /// <summary>
        /// 获取客户端的真实IP地址
        /// </summary>
        /// <param name="getLanIP">类似于192.168开头这样的LANIP</param>
        /// <returns></returns>
        public static string GetCustomerIp(bool getLanIP = false)
        {
            // Outside a request there is no context, and the method returns an empty string.
            if (HttpContext.Current == null) return string.Empty;
            HttpRequest request = HttpContext.Current.Request;
            string IPValue = request.UserHostAddress;
            // The X-Forwarded-For value is preferred; Remote_Addr is used only when that header is
            // absent.
            if (request.ServerVariables["HTTP_X_FORWARDED_FOR"] == null)
            {
                IPValue = request.ServerVariables["Remote_Addr"];
            }
            else
            {
                IPValue = request.ServerVariables["HTTP_X_FORWARDED_FOR"];
            }
            // A comma means a forwarded chain. With getLanIP the first entry is taken; otherwise
            // it takes the first entry without "192.168" and falls back to the first entry. For
            // "x, y" where x contains 192.168, the result is "y" after trimming, or "x" with
            // getLanIP.
            if (IPValue.IndexOf(",") > 0)
            {
                if (getLanIP)
                {
                    IPValue = IPValue.Substring(0, IPValue.IndexOf(","));
                }
                else
                {
                    string[] ipS = IPValue.Split(',');
                    IPValue = ipS.FirstOrDefault(i => !i.Contains("192.168"));
                    if (IPValue == null)
                    {
                        IPValue = ipS[0];
                    }
                }
            }
            if (IPValue != null)
                IPValue = IPValue.Trim();
            // The IPv6 loopback is reported in its IPv4 form.
            if (IPValue == "::1")
                return "127.0.0.1";
            return IPValue;
        }

        /// <summary>
        /// 获取去哪URL
        /// </summary>
        /// <param name="isHost">是否仅仅获取host如 http://www.baidu.com</param>
        /// <param name="req"></param>
        /// <returns></returns>
        public static string GetRefer(bool isHost, HttpRequest req)
        {
            if (req != null && req.UrlReferrer != null)
            {
                return req.UrlReferrer.ToString();
            }
            return isHost ? req.Url.Scheme + "://" + req.Url.Authority : "";
        }

        /// <summary>
        /// 获取去哪URL
        /// </summary>
        /// <param name="isHost">是否仅仅获取host如 http://www.baidu.com</param>
        /// <param name="req"></param>
        /// <returns></returns>
        public static string GetRefer(bool isHost, HttpRequestBase req)
        {
            if (req != null && req.UrlReferrer != null)
            {
                return req.UrlReferrer.ToString();
            }
            // Unlike the HttpRequest overload, this one checks req and req.Url for null before
            // building the host string.
            return isHost && req != null && req.Url != null
                ? req.Url.Scheme + "://" + req.Url.Authority
                : "";
        }

        /// <summary>
        /// 检测是否是移动设备访问
        /// </summary>
        /// <returns>true 移动设备接入，false pc端</returns>
        public static bool CheckMobileAgent()
        {
            bool isMobileDevice = false;

            string userAgent = HttpContext.Current.Request.GetUserAgent();    //获取用户浏览器代理信息 
            // Each marker is matched as a case-sensitive substring of the user agent.
            string[] mobileAgents =  //可以通过这里添加，来增加要识别的移动设备访问的浏览器标识 
            { 
                "Android",
                "iPhone",
                "iPod",
                "iPad",
                "Windows Phone",
                "MQQBrower"  //QQ浏览器 
            };

            // The branch is entered for agents without "Windows NT", and also for Windows agents
            // reporting IE 9 compatibility mode.
            if (!userAgent.Contains("Windows NT") || (userAgent.Contains("Windows NT") && userAgent.Contains("compatible; MSIE 9.0;")))
            {
                //排除 苹果桌面系统 
                if (!userAgent.Contains("Windows NT") && !userAgent.Contains("Macintosh"))
                {
                    foreach (string item in mobileAgents)
                    {
                        if (userAgent.Contains(item))
                        {
                            isMobileDevice = true;
                            break;
                        }
                    }
                }
                isMobileDevice = true;
            }

            return isMobileDevice;
        }

        /// <summary>
        /// 是否跨站请求 跨站返回true
        /// note:配置AllCrossSitePost为true时总返回false
        /// </summary>
        /// <returns></returns>
        public static bool IsCrossSitePost()
        {//配置允许时 允许跨站
            // When the AllCrossSitePost setting is on, every request counts as same-site.
            if (ConfigHelper.GetBool("AllCrossSitePost")) return false;
            var request = HttpContext.Current.Request;
            // Only POST requests are checked, and the method comparison is case-sensitive; any
            // other method returns false.
            if (request == null || !request.HttpMethod.Equals("POST")) return false;
            var urlRefer = request.UrlReferrer;
            var currrentUrl = request.Url;
            return IsCrossSitePost(urlRefer == null ? "" : urlRefer.ToString(),
                currrentUrl == null ? "" : currrentUrl.Host);
        }
        /// <summary>
        /// post请求是否是跨站的请求
        /// 跨站请求返回True
        /// </summary>
        /// <param name="urlReferrer"></param>
        /// <param name="host"></param>
        /// <returns></returns>
        public static bool IsCrossSitePost(string urlReferrer, string host)
        {
            // A referrer shorter than 7 characters, including the empty string used for a missing
            // referrer, counts as cross-site. Otherwise only the parsed host is compared exactly
            // with host, so port and scheme are ignored, and a malformed referrer makes the Uri
            // constructor throw.
            if (urlReferrer.Length < 7)
                return true;
            return new Uri(urlReferrer).Host != host;
        }
        #endregion
    }
}
