/*
 * Maps Web API requests under api/{controller}, with an optional id segment, to the route named
 * DefaultApi.
 */
using System.Web.Http;

namespace ObmeNix
{
    public static class WebApiConfig
    {
        public static void Register(HttpConfiguration config)
        {
            // Web API 路由
            config.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/{controller}/{id}",
                defaults: new { id = RouteParameter.Optional }
            );
        }
    }
}
