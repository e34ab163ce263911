/*
 * Opens a tunnel through an HTTP proxy by sending a CONNECT request with proxy credentials through
 * WebRequest, then returns the raw socket underneath the response stream. It reaches that socket
 * by reflection through three non-public properties: the stream's Connection, its NetworkStream,
 * and that stream's Socket. Any failure along the way, including a runtime whose types lack these
 * members, gives null.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Reflection;

namespace PELLEVIA
{
    public class HttpSocket
    {
        /// <summary>
        /// 走代理服务器访问
        /// </summary>
        /// <param name="targetHost">目的服务器地址</param>
        /// <param name="targetPort">目的端端口</param>
        /// <param name="httpProxyHost">代理服务器地址</param>
        /// <param name="httpProxyPort">代理服务器端口</param>
        /// <param name="proxyUserName">代理服务器需要的用户名</param>
        /// <param name="proxyPassword">代理服务器需要的密码</param>
        /// <returns>取得的连接</returns>
        public static Socket connectViaHTTPProxy(string targetHost,
            int targetPort,
            string httpProxyHost,
            int httpProxyPort,
            string proxyUserName,
            string proxyPassword)
        {
            try
            {
                UriBuilder builder = new UriBuilder()
                {
                    Scheme = System.Uri.UriSchemeHttp,
                    Host = httpProxyHost,
                    Port = httpProxyPort
                };

                Uri proxyUri = builder.Uri;

                // target URI
                WebRequest wr = WebRequest.Create("http://" + targetHost + ":" + targetPort);
                // proxy for request
                WebProxy proxy = new WebProxy(proxyUri);
                wr.Proxy = proxy;

                // CONNECT asks the proxy to open a TCP tunnel to targetHost:targetPort instead of
                // fetching a resource.
                wr.Method = "CONNECT";

                // proxy credential
                NetworkCredential nc = new NetworkCredential(proxyUserName, proxyPassword);
                proxy.Credentials = nc;

                WebResponse ws = wr.GetResponse();
                System.IO.Stream ns = ws.GetResponseStream();
                // If any property lookup below returns null, the next call throws, and the catch
                // turns that into a null result.
                Type type = ns.GetType();
                PropertyInfo pi = type.GetProperty("Connection",
                    BindingFlags.NonPublic | BindingFlags.Instance);
                Object value = pi.GetValue(ns, null);
                Type type2 = value.GetType();
                PropertyInfo pi2 = type2.GetProperty("NetworkStream",
                    BindingFlags.NonPublic | BindingFlags.Instance);
                Object value2 = pi2.GetValue(value, null);
                Type type3 = value2.GetType();
                PropertyInfo pi3 = type3.GetProperty("Socket",
                    BindingFlags.NonPublic | BindingFlags.Instance);

                return (Socket)pi3.GetValue(value2, null);
            }
            catch
            {
                // Every exception, whether from the network, the proxy or reflection, ends here,
                // so callers must check for null.
                return null;
            }
        }
    }
}
