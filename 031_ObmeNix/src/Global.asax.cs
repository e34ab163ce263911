/*
 * Sets up the MVC application at start, on each request and for each session. Application_Start
 * registers areas, Web API, filters, routes and bundles, builds the absolute StateManager.AppRoot
 * URL and limits view lookup to Razor .cshtml and WebForms engines. Application_BeginRequest sets
 * the thread culture from the browser language, falling back to a configured default, and logs any
 * failure instead of throwing. Session_Start seeds the session keys that later code reads, such as
 * connInfo for UserAuthorizeAttribute, and Session_End discards the session's forms and logs it
 * out.
 */
using ESWeb10.ESWeb10;
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Http;
using System.Web.Mvc;
using System.Web.Optimization;
using System.Web.Routing;

namespace ObmeNix
{
    public class MvcApplication : System.Web.HttpApplication
    {
        protected void Application_Start()
        {
            AreaRegistration.RegisterAllAreas();
            WebApiConfig.Register(GlobalConfiguration.Configuration);

            FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters);
            RouteConfig.RegisterRoutes(RouteTable.Routes);

            
            BundleConfig.RegisterBundles(BundleTable.Bundles);
            



            // Convert HttpRuntime.AppDomainAppVirtualPath to ObmeNix.Models.StateManager.AppRoot
            ObmeNix.Models.StateManager.AppRoot = HttpRuntime.AppDomainAppVirtualPath;
            if (HttpRuntime.AppDomainAppVirtualPath == @"/")
            {
                ObmeNix.Models.StateManager.AppRoot = @"http://" +
                    ObmeNix.Models.StateManager.ServerInfo.Host +
                    HttpRuntime.AppDomainAppVirtualPath;
            }
            else
            {
                ObmeNix.Models.StateManager.AppRoot = @"http://" +
                    ObmeNix.Models.StateManager.ServerInfo.Host +
                    HttpRuntime.AppDomainAppVirtualPath +
                    @"/";
            }


            // Clearing drops the default engines. Razor is added before WebForms, and engines are
            // searched in order, so a .cshtml view wins over a same-named .aspx view.
            ViewEngines.Engines.Clear();
            ViewEngines.Engines.Add(new RazorViewEngine
            {
               FileExtensions = new[] { "cshtml" }
            });
            // ImportUser/Index's view ~/Controllers/Weixin/WxPermitView.aspx is a WebForms page.
            ViewEngines.Engines.Add(new WebFormViewEngine());
        }


        protected void Application_BeginRequest()
        {
            try
            {
                // With no language header the thread culture is left unchanged; with an empty list
                // the configured General_Settings language is used.
                if (Request.UserLanguages != null)
                {
                    string lan = WebPubFunc.GetSettings("General_Settings", "Language").ToString();
                    if (Request.UserLanguages.Length > 0)
                    {
                        // The first entry is the browser's preferred language; underscores become
                        // hyphens, so "zh_CN" becomes "zh-CN".
                        lan = Request.UserLanguages[0].Replace("_", "-");//得到当前语言
                    }
                    System.Threading.Thread.CurrentThread.CurrentCulture =
                    System.Globalization.CultureInfo.CreateSpecificCulture(
                                          lan);

                    System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture;
           
                }

                if (!string.IsNullOrEmpty(Request.ServerVariables["SERVER_PORT"]) &&
                    !string.IsNullOrEmpty(ObmeNix.Models.StateManager.AppRoot) &&
                    Request.ServerVariables["SERVER_PORT"].ToLower() == "80" &&
                    ObmeNix.Models.StateManager.AppRoot.StartsWith("http://"))
                {
                    ObmeNix.Models.StateManager.AppRoot = ObmeNix.Models.StateManager.AppRoot.Replace("http://", "http://");
                }

            }
            catch (Exception ex)
            {
                // Errors, such as an unknown culture name, are only logged, so the request still
                // runs.
                ObmeNix.Models.StateManager.log.log(ex.ToString());
            }
        }
           
        protected void Session_Start(object sender, EventArgs e)
        {
            //state for CeS3 call 
            Session["connInfo"] = new connInfo();
            
            //'return true if GUI already do login and ready to operate actions
            Session["clientLogin"] = 0;

            //记录表单
            Session["MBForm"] = new Dictionary<string, ObmeNix.Models.MbForm>();
        }
        protected void Session_End(object sender, EventArgs e)
        {
            ObmeNix.Models.StateManager.RemoveAllForms(Session);
            ESWeb10.ESWeb10.EsWebCore.logout(Session);
        }

    }
}
