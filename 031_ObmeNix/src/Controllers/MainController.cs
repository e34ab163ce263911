/*
 * MVC controller, limited to signed-in users by Authorize, that returns the default view for the
 * Index and WxSetting pages.
 */
using System;
using System.Web;
using System.Web.Mvc;
namespace ObmeNix.Controllers
{
    [Authorize]
    public class MainController : Controller
    {
        //
        // GET: /Main/

        public ActionResult Index()
        {
            return View();
        }

        [HttpGet]
        public ViewResult WxSetting()
        {
            return View();
        }
    }
}
