/*
 * Renders a preview of a form list kept in application state under a fixed key prefix plus the
 * link id, or an error view when that entry is missing.
 */
using System.Web;
using System.Web.Mvc;
using ESCore3;
using ESWebCore12;

namespace ObmeNix.Controllers
{
    public class PreviewController : _BaseController
    {        
        public PreviewController() : base(false)
        {
        }

        public ActionResult Preview(string linkId)
        {
            IESFormList formList = (IESFormList)HttpContext.Application["if.admMRcQ0Ks0IoRspGg.anaamfeLpIbMyjCkvEx.7EdEA2H8E" + linkId];
            // A missing entry, including one for an unknown or null link id, produces an error
            // object shown by a separate named view instead of throwing.
            if (formList == null)
            {
                CESError error = new CESError();
                error.SetError("if.admMRcQ0Ks0IoRspGg.anaamfeLpIbMyjCkvEx.7Eozmf5v4", default(CESEnum_ErrType));
                return View("if.admMRcQ0Ks0IoRspGg.inliJDdNqMVpQCSdARF.4k7DMfcAj", (object)error);
            }
            return View((object)formList);
        }
    }
}
