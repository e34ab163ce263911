/*
 * Shows and saves the fan registration settings of one account using Post-Redirect-Get. A
 * successful save stores a flag in TempData and redirects to the GET action, which copies that
 * flag into ViewBag.RegConfigSaved for the next display. The configuration is looked up by account
 * id. A missing one is replaced by a blank configuration tied to that id.
 */
using System.Web;
using System.Web.Mvc;
using ESCore;
using BriroDor.Models;
using BriroDor.ValueObject;
using BriroDor.Public;
using ClESRule;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ObmeNix.Models;
using CLDBCommon;

namespace ObmeNix.Controllers
{
    public partial class MainController : _BaseController
    {
        [HttpGet]
        public ActionResult SetWxFanRegConfig(int mpId)
        {
            ViewBag.MpId = mpId;
            // TempData lasts only until the next request reads it, so the flag is set only on the
            // page shown right after a save.
            ViewBag.RegConfigSaved = TempData["wxFanRegConfigSaved"];
            EsWxFanRegConfig wxConfig = new EsWxFanRegConfig();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(wxConfig);
            }
            EsWxFanRegConfigManager ofRegMan = new EsWxFanRegConfigManager(connState.db);
            wxConfig = ofRegMan.GetOne(mpId);
            if(wxConfig == null)
            {
                wxConfig = new EsWxFanRegConfig();
                wxConfig.WxMpId = mpId;
            }
            return View(wxConfig);
        }

        [HttpPost]
        public ActionResult SaveWxFanRegConfig(int mpId,EsWxFanRegConfig config)
        {
            ViewBag.MpId = mpId;

            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View("SetWxFanRegConfig", config);
            }

            EsWxFanRegConfigManager ofRegMan = new EsWxFanRegConfigManager(connState.db);
            // Id 0 marks a configuration that is not stored yet.
            if (config.Id == 0)
            {
                ofRegMan.Insert(config);
            }
            else
            {
                ofRegMan.Update(config);
            }

            // The return values of Insert and Update are not used. Success is judged by whether
            // the manager recorded an error.
            if (ofRegMan.Err.HasError())
            {
                SetErrorIntoViewBag(ofRegMan.Err);
                return View("SetWxFanRegConfig", config);
            }
            TempData["wxFanRegConfigSaved"] = true;
            return RedirectToAction("SetWxFanRegConfig", new { mpId = mpId});
        }
    }
}
