/*
 * Registers MVC routes: requests for .axd handlers are skipped, and both the empty URL and the
 * controller/action/id pattern resolve to Home/Index by default.
 */
using MiviBex.Common;
using System.Web.Mvc;
using System.Web.Routing;

namespace MiviBex.Web
{
    public class RouteConfig
    {
        public static void RegisterRoutes(RouteCollection routes)
        {
            routes.IgnoreRoute("{resource}.axd/{*pathInfo}");

            // Catches the bare site root before the general pattern, under its own route name.
            routes.MapRoute(
                name: "Index",
                url: "",
                defaults: new { controller = "Home", action = "Index", id = UrlParameter.Optional }
            );

            routes.MapRoute(
                name: "Default",
                url: "{controller}/{action}/{id}",
                defaults: new { controller = "Home", action = "Index", id = UrlParameter.Optional }
            );
        }
    }
}
