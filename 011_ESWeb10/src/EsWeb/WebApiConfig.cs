/*
 * Registers the Web API routes: open-interface calls under api/MbOpenInterface, single-segment
 * api/{action} calls to the WebApi controller, and OnlineDoc actions.
 */
using System.Net.Http;
using System.Web.Http;
using System.Web.Routing;
using ESBasic;

namespace EsWeb
{
    public static class WebApiConfig
    {
        /// <summary>
        /// api/{action} takes exactly one segment after api, e.g. api/Save → WebApi.Save, so it
        /// does not overlap api/MbOpenInterface/Query/5, which reaches the first route.
        /// </summary>
        public static void Register(HttpConfiguration config)
        {
            // Web API configuration and services
            config.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/MbOpenInterface/{action}/{id}",
                defaults: new { controller = "MbOpenInterface", id = RouteParameter.Optional }
                );

            //低代码接口
            config.Routes.MapHttpRoute(
                name: "WebApi",
                routeTemplate: "api/{action}",
                defaults: new { controller = "WebApi" }
            );

            // There is no id segment here, so only two-segment paths such as OnlineDoc/Open match.
            config.Routes.MapHttpRoute(
            name: "OnlineDoc",
            routeTemplate: "OnlineDoc/{action}",
                 defaults: new { controller = "OnlineDoc" }
        );
          
        }
    }
}
