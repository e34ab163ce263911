/*
 * Serves two plain views and a POST endpoint that asks the per-agent helper from StateManager to
 * fetch a media item by id. The outcome comes back as a JSON string with errCode and errMsg
 * fields.
 */
using System;
using System.Web;
using System.Web.Mvc;
using ObmeNix.Models;
using Newtonsoft.Json;

namespace ObmeNix.Controllers
{
    public class TestController : Controller
    {
        public ActionResult Index()
        {
            return View();
            
        }


        public ActionResult SubmitWi()
        {
            return View();
        }

        [HttpPost]
        public string DownloadMedia(int agentId, string mediaId)
        {
            Object o = null;
            try
            {
                string errMsg = "";
                var web = StateManager.GetWxHelper(agentId, ref errMsg);
                string localFileName = "";
                if (web != null)
                {
                    localFileName = web.DownloadMediaFromWxServer(mediaId);
                    // An empty local name means the download failed, so the helper's ErrInfo
                    // supplies the code and text. Otherwise errCode is 0 and errMsg carries the
                    // local file name.
                    if (localFileName == "")
                        o = new { errCode = web.ErrInfo.ErrNumber, errMsg = web.ErrInfo.ErrDescription };
                    else
                        o = new { errCode = 0, errMsg = localFileName };
                }
                else
                {

                    // errCode -1 covers both a missing helper and any thrown exception.
                    o = new { errCode = -1, errMsg = errMsg };
                }
            }
            catch (Exception ex)
            {
                o = new { errCode = -1, errMsg = ex.Message };
            }
            return JsonConvert.SerializeObject(o);
        }




    }
}
