using System;using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Web.Http;

namespace ObmeNix
{
    /// <summary>
    /// Maps api/{controller}/{id}; id is optional, so api/orders and api/orders/5 both reach the
    /// orders controller.
    /// </summary>
    public static class WebApiConfig
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Register(HttpConfiguration config)
        {
            // Web API 路由
            // The open interface's actions by name, as its callers (GalteNia's modWebService) post to them.
            config.Routes.MapHttpRoute("MbOpenInterface", "api/MbOpenInterface/{action}/{id}", new { controller = "MbOpenInterface", id = RouteParameter.Optional });
            config.Routes.MapHttpRoute("API Default", "api/{controller}/{id}", new { id = RouteParameter.Optional });
        }
    }
}
