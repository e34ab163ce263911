/*
 * MVC authorization filter that runs the same CheckAuth as the API filter, but with the QZToken
 * trimmed and lowercased, and it turns a failure into a page instead of JSON. The failure code
 * picks the result: a message partial, a redirect to setup or login, or a help message view. A
 * failed request whose URL contains an embed or board path also sets a from cookie holding the
 * lowercased URL.
 */
using MiviBex.BLL;
using MiviBex.Common;
using System;
using System.Web;
using System.Web.Mvc;

namespace MiviBex.Web
{
    public class AuthMvcAttribute : AuthorizeAttribute
    {
        private bool NeedAuth = true;
        public AuthMvcAttribute(bool needAuth = true)
        { NeedAuth = needAuth; }
        
        private HttpRequest GetRequest(AuthorizationContext filterContext)
        {
            return HttpContext.Current.Request;
        }

        public override void OnAuthorization(AuthorizationContext filterContext)
        {
            if (!NeedAuth) return;

            HttpRequest request = GetRequest(filterContext);
            String qzToken = ConvertHelper.ToString(request["QZToken"]).Trim().ToLower();
            Int32 ObjId = ConvertHelper.ToInt32(request["ObjId"]);
            Int32 TableId = ConvertHelper.ToInt32(request["TableId"]);
            Int32 CId = ConvertHelper.ToInt32(request["CId"]);
            Int32 srcCId = ConvertHelper.ToInt32(request["srcCId"]);

            ErrCode code = ES_SesLogBLL.CheckAuth(request.RawUrl, qzToken, ObjId, TableId, CId, srcCId);
            if (code != ErrCode.Success)
            {
                // Lowercased path plus query without a trailing slash; for an app at /app, a
                // request to /App/ gives /app.
                String url = request.Url.PathAndQuery.ToLower().TrimEnd('/');
                //Mobi账号在手机端未登录显示提示信息
                if (code == ErrCode.err121)
                    filterContext.Result = new PartialViewResult { ViewName = "~/Views/Prepare/_Msg.cshtml", ViewData = new ViewDataDict { { "Msg", code.GetDescription(true) } } };
                else
                {
                    // With the application at the site root, appPath trims to an empty string, and
                    // EndsWith("") holds for every url, so every err107 without a token takes the
                    // redirect branch below.
                    String appPath = Extensions.ApplicationPath(request).ToLower().TrimEnd('/');
                    // A token was sent but CheckAuth still returned err107, so the message view
                    // gets ShowLoginUrl set to 0 instead of a redirect.
                    if (code == ErrCode.err107 && !String.IsNullOrWhiteSpace(qzToken))
                        filterContext.Result = new PartialViewResult { ViewName = "~/Views/Help/Msg.cshtml", ViewData = new ViewDataDict { { "Msg", code.GetDescription(true) }, { "ShowLoginUrl", "0" } } };
                    else
                    {
                        if (code == ErrCode.err107 && (String.IsNullOrWhiteSpace(url) || url.EndsWith(appPath) || url.EndsWith("/home") || url.EndsWith("/home/index")))
                        {
                            // An empty Server setting sends the user to setup; otherwise the user
                            // goes to the login page.
                            if (String.IsNullOrWhiteSpace(ConfigHelper.GetValue("Server")))
                                filterContext.Result = new RedirectResult("~/Setup/Index");
                            else
                                filterContext.Result = new RedirectResult("~/Account/Login");
                        }
                        else
                            filterContext.Result = new PartialViewResult { ViewName = "~/Views/Help/Msg.cshtml", ViewData = new ViewDataDict { { "Msg", code.GetDescription(true) } } };
                    }
                }

                if (url.Contains("/home/embed") || url.Contains("/home/board"))
                    CookieHelper.AddCookie("from", url, 20, "/");
            }
        }
    }
}
