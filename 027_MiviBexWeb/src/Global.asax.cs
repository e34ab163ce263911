using System.Web;
using System.Web.Http;
using System.Web.Mvc;
using System.Web.Optimization;
using System.Web.Routing;
using MiviBex.Common;

namespace MiviBex.Web
{
    /// <summary>
    /// The site's start: Web API routes (with session), its message handler and exception filter,
    /// the MVC filters, routes and bundles; each request takes the language of its browser.
    /// </summary>
    public class MvcApplication : HttpApplication
    {
        protected void Application_Start()
        {
            GlobalConfiguration.Configure(WebApiConfig.Register);
            GlobalConfiguration.Configuration.MessageHandlers.Add(new ApiMessageDelegatingHandler());
            GlobalConfiguration.Configuration.Filters.Add(new ApiExceptionFilterAttribute());
            FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters);
            RouteConfig.RegisterRoutes(RouteTable.Routes);
            BundleConfig.RegisterBundles(BundleTable.Bundles);
        }

        protected void Application_BeginRequest()
        {
            LangHelper.Init(Resources.ResourceStrings.ResourceManager, Request.UserLanguages);
        }
    }
}
