/*
 * Sends an HTTPRequest synchronously through System.Net.Http and converts the reply into an
 * HTTPResponse. fetch appends the request parameters to the URL as a query string and writes the
 * final URL back into request.url. It then sets the method, a UTF-8 body and the headers, and
 * blocks on both the send and the body read. Finally it copies the status, reason, body and every
 * header value onto the response.
 */
using System;
using System.Text;
using System.Net.Http;

namespace qcloudsms_csharp.httpclient
{
    public class DefaultHTTPClient : IHTTPClient
    {
        /// <summary>
        /// 发起http(s)请求
        /// </summary>
        /// <param name="request">请求关键信息</param>
        /// <returns>响应</returns>
        public HTTPResponse fetch(HTTPRequest request)
        {
            var uriBuilder = new UriBuilder(request.url);
            var queryBuilder = new StringBuilder();
            // Pairs are joined as key=value& with values appended exactly as given, and the
            // trailing '&' is trimmed afterwards. For example, a=1 and b=2 give "a=1&b=2".
            foreach (var param in request.parameters) {
                queryBuilder.Append(param.Key);
                queryBuilder.Append("=");
                queryBuilder.Append(param.Value);
                queryBuilder.Append("&");
            }
            if (queryBuilder.Length > 0)
            {
                queryBuilder.Length -= 1;
            }
            // Setting Query replaces any query string already present in request.url.
            uriBuilder.Query = queryBuilder.ToString();
            using (HttpClient httpClient = new HttpClient())
            {
                var requestMessage = new HttpRequestMessage();
                requestMessage.RequestUri = uriBuilder.Uri;
                request.url = uriBuilder.Uri.ToString();
                requestMessage.Method = new HttpMethod("" + request.method);
                requestMessage.Content = new StringContent(request.body, Encoding.UTF8);

                foreach (var entry in request.headers)
                {
                    requestMessage.Headers.Add(entry.Key, entry.Value);
                }
                try
                {
                    // The .Result calls block the calling thread until the send completes. A
                    // non-success status does not throw; it is returned in the response's status
                    // code and reason.
                    var responseMessage = httpClient.SendAsync(requestMessage).Result;
                    var content = responseMessage.Content.ReadAsStringAsync().Result;
                    var response = new HTTPResponse().setRequest(request).setStatusCode((int)responseMessage.StatusCode).setReason(responseMessage.ReasonPhrase)
                        .setBody(content);
                    // Headers with several values are added once per value, keeping every value.
                    foreach (var entry in responseMessage.Headers)
                    {
                        foreach (var value in entry.Value)
                        {
                            response.addHeader(entry.Key, value);
                        }
                    }
                    return response;
                }
                catch (HttpRequestException)
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Has nothing to release, because each fetch creates and disposes its own HttpClient.
        /// </summary>
        public void close()
        {
        }
    }
}
