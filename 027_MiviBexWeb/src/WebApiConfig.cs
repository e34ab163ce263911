/*
 * Maps api/{controller}/{action}/{id} directly on the ASP.NET route table, so its route handler
 * can be swapped for the session-enabled one.
 */
using System.Web.Http;
using System.Web.Routing;

namespace MiviBex.Web
{
    public static class WebApiConfig
    {
        public static void Register(HttpConfiguration config)
        {
            RouteTable.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/{controller}/{action}/{id}",
                defaults: new { id = RouteParameter.Optional }
            ).RouteHandler = new SessionControllerRouteHandler();
        }
    }
}
