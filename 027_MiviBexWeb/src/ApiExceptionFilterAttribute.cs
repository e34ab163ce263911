/*
 * Handles any exception that escapes a Web API action. It logs the request's form fields, or its
 * query fields when the form is empty, with the QZToken value masked. It then logs the exception
 * and replaces the response with a JSON RetInfo carrying err_other and a generic message.
 */
using Newtonsoft.Json;
using MiviBex.Common;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace MiviBex.Web
{
    public class ApiExceptionFilterAttribute : ExceptionFilterAttribute
    {
        public override void OnException(HttpActionExecutedContext context)
        {
            if (context.Request != null)
            {
                HttpContextBase ms_context = (HttpContextBase)context.Request.Properties["MS_HttpContext"];
                String[] allKeys = ms_context.Request.Form.AllKeys;
                if (allKeys == null || allKeys.Length == 0)
                    allKeys = ms_context.Request.QueryString.AllKeys;

                String param = "";
                // Each key becomes key=value& in form order; for example, keys a with value 1 and
                // QZToken give "a=1&QZToken=***&".
                param = allKeys.Aggregate(param, (current, t) =>
                    current + t + "=" + ("QZToken".Equals(t, StringComparison.OrdinalIgnoreCase) ? "***" : ms_context.Request[t].Trim()) + "&");

                LogHelper.Error("ApiExceptionFilter->param:" + param + ", request:" + context.Request.Method + " " + (context.Request.RequestUri != null ? context.Request.RequestUri.GetLeftPart(UriPartial.Path) : ""));
            }
            LogHelper.Error("ApiExceptionFilter->ApiExceptionFilterAttribute", context.Exception);
            // The status stays 200, so callers learn of the failure only from the status field in
            // the JSON body.
            HttpResponseMessage result = new HttpResponseMessage(HttpStatusCode.OK);
            result.Content = new StringContent(JsonConvert.SerializeObject(new RetInfo { status = (int)ErrCode.err_other, msg = "Request fail" }));
            context.Response = result;

            base.OnException(context);
        }
    }
}
