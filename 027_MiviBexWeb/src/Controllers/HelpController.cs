/*
 * Renders a message page and a packaging page. Msg shows the decoded msg only on successCode;
 * otherwise it shows the error code's description.
 */
using System.Web;
using System.Web.Mvc;
using MiviBex.BLL;
using MiviBex.Common;

namespace MiviBex.Web.Controllers
{
    public class HelpController : BaseController
    {
        public ActionResult Msg(string url, ErrCode code, string msg = "")
        {
            // Both the url and msg arrive URL-encoded and are decoded here before reaching the
            // view.
            ViewBag.Url = HttpUtility.UrlDecode(url);
            ViewBag.Msg = code == ErrCode.successCode ? HttpUtility.UrlDecode(msg) : code.GetDescription();
            return View();
        }

        public ActionResult Pack()
        {
            return View();
        }
    }
}
