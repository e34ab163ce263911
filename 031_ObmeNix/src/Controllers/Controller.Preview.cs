/// <summary>
/// 預展模式合作
/// </summary>
using System.Web.Mvc;
using ObmeNix.Models;
using CLDBCommon;
using ESCore;
namespace ObmeNix.Controllers
{
    /// <summary>
    /// 預展模式合作
    /// </summary>
    public class PreviewController : _BaseController
    {
        public PreviewController() : base(false)
        {
        }

        // Preview
        public ActionResult Preview(string linkId)
        {
            // Reads the form list shared across all requests under "ESPreview_" plus linkId, so
            // linkId 42 reads "ESPreview_42".
            MbFormList rtn = (MbFormList)HttpContext.Application["ESPreview_" + linkId];
            // A null entry means nothing is stored for that link, so the error view is shown
            // instead of the preview.
            if (rtn == null)
            {
                CESError err = new CESError();
                err.SetError("預展連結已失效或不存在", CESEnum_ErrType.索引錯誤);
                return View("CESErr", err);
            }
            return View(rtn);
        }
    }

}
