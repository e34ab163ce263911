/*
 * Adds two filters that run for every MVC action: the standard error handler first, then the JWT
 * authentication attribute.
 */
using System.Web;
using System.Web.Mvc;

namespace EsWeb
{
    public class FilterConfig
    {
        public static void RegisterGlobalFilters(GlobalFilterCollection filters)
        {
            filters.Add(new HandleErrorAttribute());
            filters.Add(new JwtAuthAttribute());
        }
    }
}
