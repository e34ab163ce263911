/*
 * Adds HandleErrorAttribute as a global MVC filter, so every controller action gets its exception
 * handling.
 */
using System.Web;
using System.Web.Mvc;

namespace ObmeNix
{
    public class FilterConfig
    {
        public static void RegisterGlobalFilters(GlobalFilterCollection filters)
        {
            filters.Add(new HandleErrorAttribute());
        }
    }
}
