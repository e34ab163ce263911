/*
 * Registers MVC routes: .axd handler requests are excluded, then {controller}/{action}/{id}
 * defaults to Home/Index with an optional id.
 */
using System.Web.Mvc;
using System.Web.Routing;

namespace ObmeNix
{
    public class RouteConfig
    {
        public static void RegisterRoutes(RouteCollection routes)
        {
            routes.IgnoreRoute("{resource}.axd/{*pathInfo}");

            routes.MapRoute(
                   name: null,
                   url: "{controller}/{action}/{id}",
                   defaults: new { controller = "Home", action = "Index", id = UrlParameter.Optional }
               );

            // Routes are tried in order, so incoming URLs match the unnamed route above first;
            // this one adds the name "Default".
            routes.MapRoute(
                "Default", // Route name
                "{controller}/{action}/{id}", // URL with parameters
                new { controller = "Home", action = "Index", id = UrlParameter.Optional } // 参数默认值
            );
        }
    }
}
