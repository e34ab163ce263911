/*
 * Post-processes every Web API response once the inner handlers finish. When a response's content
 * is an HttpError, the handler logs it and swaps the content for a RetInfo JSON with err_other,
 * keeping the original status code. Otherwise, when the RecordRequestLog setting is 1, it writes
 * the request's form or query fields (QZToken masked) and the response body to the debug log.
 */
using Newtonsoft.Json;
using MiviBex.Common;
using System;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;

namespace MiviBex.Web
{
    public class ApiMessageDelegatingHandler : DelegatingHandler
    {
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken token)
        {
            return base.SendAsync(request, token).ContinueWith(
                (responseToCompleteTask) =>
                {
                    // Reading Result on the completed task rethrows any fault of the inner
                    // pipeline, wrapped in an AggregateException.
                    HttpResponseMessage response = responseToCompleteTask.Result;
                    HttpError error = new HttpError();

                    if (response.TryGetContentValue(out error))
                    {
                        String requestInfo = request.Method + " " + request.RequestUri.GetLeftPart(UriPartial.Path);
                        // HttpError is a dictionary, so FirstOrDefault yields its first key/value
                        // pair, which prints as, for example, "[Message, An error has occurred.]".
                        LogHelper.Error("ApiMessageDelegate->request:" + requestInfo + ",error:" + error.FirstOrDefault());
                        response.Content = new StringContent(JsonConvert.SerializeObject(new RetInfo { status = (int)ErrCode.err_other, msg = requestInfo + " error-" + error.FirstOrDefault() }));
                        return response;
                    }

                    if (ConfigHelper.GetInt32Value("RecordRequestLog") == 1 && request.Properties.ContainsKey("MS_HttpContext"))
                    {
                        // Logging failures are caught and logged here, so they never change the
                        // response returned to the caller.
                        try
                        {
                            HttpContextBase context = request.Properties["MS_HttpContext"] as HttpContextBase;
                            if (context != null)
                            {
                                String[] allKeys = context.Request.Form.AllKeys;
                                if (allKeys == null || allKeys.Length == 0)
                                    allKeys = context.Request.QueryString.AllKeys;

                                String param = "";
                                param = allKeys.Aggregate(param, (current, t) =>
                                    current + t + "=" + ("QZToken".Equals(t, StringComparison.OrdinalIgnoreCase) ? "***" : context.Request[t].Trim()) + "&");

                                // Blocks until the body is read as a string so it can be logged
                                // alongside the parameters.
                                String retJson = response.Content.ReadAsStringAsync().Result;
                                LogHelper.Debug("RequestLog->url:" + context.Request.Url.GetLeftPart(UriPartial.Path) + ",param:" + param + ",retJson:" + retJson);
                            }
                        }
                        catch (System.Exception ex)
                        {
                            LogHelper.Error("RequestLog", ex);
                        }
                    }
                    return response;
                }
            );
        }
    }
}
