/*
 * Registers the MVC URL routes, and their order decides the result. Routing takes the first route
 * whose pattern, defaults and constraints all fit the path. So the fixed paths for WxLink,
 * DingLink, FsLink, OAuth and the api endpoints come before the generic patterns. The Default
 * route comes last and catches any remaining one- or two-segment path for the Home controller.
 */
using System;
using System.Web.Mvc;
using System.Web.Routing;

namespace EsWeb
{
    public class RouteConfig
    {
        public static void RegisterRoutes(RouteCollection routes)
        {
            // Requests for .axd resource handlers skip MVC routing and go straight to their
            // handlers.
            routes.IgnoreRoute("{resource}.axd/{*pathInfo}");


            // Only the bare paths external and njjd match here, e.g. /external → User.External;
            // the next route likewise sends /MDMUser or /MDMDept to that controller's Add action.
            routes.MapRoute(null, "{action}", new { controller = "User" }, new { action = "^(external|njjd)$" });

            //高速接口路由
            routes.MapRoute(null, "{controller}", new { action = "Add" }, new { controller = "^(MDMUser|MDMDept)$" });

            //小程序路由
            routes.MapRoute(null, "WxLink/AppLogin/{agentId}", new { controller = "WxLink", action = "AppLogin", agentId = UrlParameter.Optional });

            // 小程序工作表单导航
            routes.MapRoute(null, "wxlink/dowi/{agentId}/{wiId}", new { controller = "WxLink", action = "DoWi", agentId = UrlParameter.Optional, wiId = UrlParameter.Optional });

            // 小程序 待办
            routes.MapRoute(null, "wxlink/todo/{agentId}", new { controller = "WxLink", action = "Todo", agentId = UrlParameter.Optional });
            // 小程序 已办
            routes.MapRoute(null, "wxlink/done/{agentId}", new { controller = "WxLink", action = "Done", agentId = UrlParameter.Optional });
            routes.MapRoute(null, "wxlink/main/{agentId}", new { controller = "WxLink", action = "Main", agentId = UrlParameter.Optional });

            // 小程序从企微小程序登录（通过参数道路code传入）
            routes.MapRoute(null, "wxlink/LoginFromMiniProgram/{code}", new { controller = "WxLink", action = "LoginFromMiniProgram", code = UrlParameter.Optional });
            // 小程序分享表单（通过参数道路code、rtid、rcid传入）
            routes.MapRoute(null, "wxlink/ShareFormMiniProgram/{code}/{rtid}/{rcid}", new { controller = "WxLink", action = "ShareFormMiniProgram", code = UrlParameter.Optional, rtid = UrlParameter.Optional, rcid = UrlParameter.Optional });

            routes.MapRoute(null, "WxLink/{agentId}", new { controller = "WxLink", action = "Index", agentId = UrlParameter.Optional });

            // 小程序2
            routes.MapRoute(null, "MpWxLink/{appId}", new { controller = "WxLink", action = "MpIndex", appId = UrlParameter.Optional });


            // 小程序单页面显示临时界面调用
            routes.MapRoute(null, "WxApp/OpenTmp/{wx}/{id}", new { controller = "WxLink", action = "OpenTmp", wx = UrlParameter.Optional, id = UrlParameter.Optional });
            // 小程序单页面data.aspx
            routes.MapRoute(null, "WxApp/DoQry/{agentId}", new { controller = "WxLink", action = "DoQry", agentId = UrlParameter.Optional });

            //钉钉路由
            routes.MapRoute(null, "dinglink/AppLogin/{agentId}", new { controller = "DingLink", action = "AppLogin", agentId = UrlParameter.Optional });

            // 钉钉免登工作流
            routes.MapRoute(null, "dinglink/login/{agentId}/{code}/{wiId}", new { controller = "DingLink", action = "Login", agentId = UrlParameter.Optional, code = UrlParameter.Optional, wiId = UrlParameter.Optional });
            
            // 钉钉填报/审批
            routes.MapRoute(null, "dingLink/{agentId}", new { controller = "DingLink", action = "Index", agentId = UrlParameter.Optional });

            // 钉钉填报/审批 
            routes.MapRoute(null, "dingLink/{agentId}/{wiId}", new { controller = "DingLink", action = "DoWi", agentId = UrlParameter.Optional, wiId = UrlParameter.Optional });

            // 钉钉工作表单导航
            routes.MapRoute(null, "dinglink/dowi/{agentId}/{wiId}", new { controller = "DingLink", action = "DoWi", agentId = UrlParameter.Optional, wiId = UrlParameter.Optional });

            // 飞书开放平台 免登验证 控制器
            routes.MapRoute(null, "fslink/login/{appId}/{wiId}", new { controller = "FsLink", action = "Login", appId = UrlParameter.Optional, wiId = UrlParameter.Optional });
            // 飞书开放平台 入口
            routes.MapRoute(null, "fslink/{appId}", new { controller = "FsLink", action = "Index", appId = UrlParameter.Optional, app_name = UrlParameter.Optional });
            // 飞书开放平台 控制器 Dowi
            routes.MapRoute(null, "fslink/{appId}/{wiId}", new { controller = "FsLink", action = "DoWi", appId = UrlParameter.Optional, wiId = UrlParameter.Optional });
            // 飞书开放平台 控制器 Dowi无参数跳转目录
            routes.MapRoute(null, "fslink/", new { controller = "FsLink", action = "DoWi" });


            // authorize, token and register are single root-level segments, so they must precede
            // Default, which would otherwise read them as Home actions.
            routes.MapRoute(name: "mcp_oauth_authorize", url: "authorize", defaults: new { controller = "McpOAuth2", action = "Authorize" });
            routes.MapRoute(name: "mcp_oauth_token", url: "token", defaults: new { controller = "McpOAuth2", action = "Exchange" });
            routes.MapRoute(name: "mcp_oauth_register", url: "register", defaults: new { controller = "McpOAuth2", action = "Register" });
            // Both discovery documents, the OAuth server metadata and the OpenID configuration,
            // come from the same Metadata action.
            routes.MapRoute(name: "mcp_oauth_metadata", url: ".well-known/oauth-authorization-server", defaults: new { controller = "McpOAuth2", action = "Metadata" });
            routes.MapRoute(name: "mcp_oauth_metadata_oidc", url: ".well-known/openid-configuration", defaults: new { controller = "McpOAuth2", action = "Metadata" });

            // Registered ahead of the generic api route, which would otherwise treat getconfig as
            // a controller name.
            routes.MapRoute(name: "api_config", url: "api/getconfig", defaults: new { controller = "User", action = "GetConfig", id = UrlParameter.Optional });

            // api/mcp paths reach the Mcp controller here; the generic route below reads the
            // segment after api as the controller, e.g. api/Notice/List → Notice.List, and uses
            // Index when the action is left out.
            routes.MapRoute("api_mcp", "api/mcp/{action}/{id}", new { controller = "Mcp", id = UrlParameter.Optional });
            routes.MapRoute("api", "api/{controller}/{action}/{id}", new { action = "Index", id = UrlParameter.Optional });

            // Both dir and name are required, so /imgs/logo.png does not match; /imgs/head/a.png →
            // File.Img with dir=head and name=a.png.
            routes.MapRoute("img", "imgs/{dir}/{name}", new { controller = "File", action = "Img" });
            routes.MapRoute("notice-html", "notice", new { controller = "Notice", action = "List" });

            // The id constraint limits this route to the five listed page names, e.g. /design →
            // Home.Html with id=design; any other single segment falls through to later routes.
            routes.MapRoute("html", "{id}", new { controller = "Home", action = "Html", id = UrlParameter.Optional },
                    new { id = "^(design|tmpdesign|sysadm|(rep-case)|wps)$" });
            // /app and /m must stay above Default, which would otherwise send /app to Home.App.
            routes.MapRoute(null, "app", new { action = "Setup", controller = "M" });
            routes.MapRoute(null, "m", new { action = "Index", controller = "M" });


            routes.MapRoute(null, "Form/NewForm", new { controller = "MbForm", action = "NewFormFromOuterLink" }); //此处的Form和上面的控制器名称和参数没有关系

            // Only /wps-ribbon/page matches; it goes to Home.Html with id=page.
            routes.MapRoute("wps-html", "wps-ribbon/{id}", new { controller = "Home", action = "Html", id = UrlParameter.Optional },
               new { id = "^(page)$" });
            routes.MapRoute(null, "m/loginfromapp", new { controller = "M", action = "LoginFromApp" });

            // The controller here is always Home, so /Login/5 → Home.Login with id=5, and an empty
            // path → Home.Html.
            routes.MapRoute("Default", "{action}/{id}", new { controller = "Home", action = "Html", id = UrlParameter.Optional });
        }
    }
}
