/*
 * Manages the DingTalk app configurations of the signed-in user's appId: listing them, adding one
 * through a multi-step wizard, opening, renaming and deleting them. The wizard keeps a draft
 * DingApp in the session under "NewDingApp". Each post names its step in the hidden field hStep,
 * and GetInfo merges that step's fields into the draft and hands the draft back as the model, so
 * earlier steps survive. Step 2 saves the draft into the shared StateManager.AllDingApps, keyed by
 * AgentId, which DingLinkController reads at sign-in.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Web;
using System.Web.Mvc;
using ObmeNix.Models;
using Newtonsoft.Json;
using ObmeNix.Filters;
using System.Text;

namespace ObmeNix.Controllers
{
    [Authorize]
    public class DingSettingController : _BaseController
    {
        #region Index
        [MethodImpl(MethodImplOptions.NoInlining)]
        public DingSettingController() : base(true) { }

        //GET: /DingSetting/
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpGet]
        public ActionResult Index()
        {
            var theState = CurrentConnState();
            DingApps allDings = StateManager.DingAppsInApp(theState.loginInfo.appId);

            //new an empty dingapp, for adding NextStep
            DingApp app = new DingApp(theState, null);
            // Resetting the draft here starts each wizard run from Index empty; AddApp does not
            // touch the NewDingApp key.
            HttpContext.Session["NewDingApp"] = app;

            // With no apps for this appId, the list is skipped and the wizard opens directly.
            if (allDings.Count > 0)
            {
                return View(allDings);
            }
            return RedirectToAction("AddApp");
        }

        /// <summary>
        /// add dingding app configs.
        /// 
        /// </summary>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpGet]
        public ViewResult AddApp()
        {
            ViewBag.step = 1;
            //new an empty dingapp, for adding NextStep
            var theState = CurrentConnState();
            DingApp app = new DingApp(theState, null);
            DingApps allDings = StateManager.DingAppsInApp(theState.loginInfo.appId);
            if (allDings.Count > 0)
            {
                // A new app is prefilled with the CorpId of the first existing app for this appId.
                app.CorpId = allDings.FirstItem().CorpId;
            }
            HttpContext.Session["OldDingApp"] = app;
            return View("AddApp", app);
        }

        [ClickButton("nextstep")]
        [HttpPost]
        [ValidateOnlyIncomingValues]
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActionResult NextStep(DingApp x)
        {
            ViewBag.Host = StateManager.ServerInfo.Host;
            var step = Request.Form["hStep"];
            // An empty hStep counts as step 1; a missing or non-numeric value makes int.Parse
            // throw.
            int nextStep = step == "" ? 1 : int.Parse(step);

            if (!ModelState.IsValid)
            {
                ViewBag.step = nextStep;
                // Invalid input re-renders the current step's view; for example, hStep "2" gives
                // AddApp2.
                return View("AddApp" +  nextStep.ToString(), x);
            }

            GetInfo(ref x, nextStep);

            // Step 2 persists the draft, which is now x after GetInfo. It joins the global
            // collection only after the save succeeds; a failed save re-renders AddApp2 with the
            // error description.
            if (nextStep == 2)
            {
                //save to db
                if (!_Save(x))
                {
                    ViewBag.Error = x.err.ErrDescription;
                    return View("AddApp" + nextStep, x);
                }
                //add to all dingapps
                _AddToGlobal(x);
            }

            if (nextStep == 3)
            {
                return RedirectToAction("Index");
            }

            // Otherwise the wizard moves forward one view: hStep "1" renders AddApp2 with step 2,
            // and step 3 has already ended at Index.
            int grade = nextStep + 1;
            ViewBag.step = grade;
            return View("AddApp" + grade.ToString(), x);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpPost]
        [ClickButton("prevstep")]
        public ViewResult PrevStep(DingApp x)
        {
            var step = Request.Form["hStep"];
            int currStep = step == "" ? 1 : int.Parse(step);

            // Clearing ModelState makes the view render from the draft rather than the posted
            // values and their errors. The current step's input is still merged in first, so going
            // back keeps it; for example, hStep "3" renders AddApp2.
            ModelState.Clear();
            GetInfo(ref x, currStep);
            int grade = currStep - 1;
            ViewBag.step = grade;
            return View("AddApp" + grade.ToString(), x);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [ClickButton("cancel")]
        public ActionResult Cancel()
        {
            return RedirectToAction("Index");
        }

        /// <summary>
        /// Creates the draft if the session lacks one, then swaps x for the draft through ref. Step
        /// 1 takes CorpId, Secret and AppKey, plus appId and db from the connection state. Step 2
        /// takes AgentId and DingAppName, and steps 3 to 5 add nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void GetInfo(ref DingApp x, int step)
        {
            CESTypeConnState ctx = CurrentConnState();
            if (HttpContext.Session["NewDingApp"] == null)
            {
                HttpContext.Session["NewDingApp"] = new DingApp(ctx, null);
            }
            DingApp sApp = (DingApp)HttpContext.Session["NewDingApp"];
            switch (step)
            {
                case 1:
                    //build/update the session's dingapp.
                    sApp.CorpId = x.CorpId;
                    sApp.AppId = ctx.loginInfo.appId;
                    sApp.Db = ctx.db;
                    sApp.Secret = x.Secret;
                    sApp.AppKey = x.AppKey;
                    break;
                case 2:
                    //build/update the session's dingapp.
                    sApp.AgentId = x.AgentId;
                    sApp.DingAppName = x.DingAppName;
                    // EncodingAESKey (43 characters) and Token (10 characters) are generated only
                    // while empty, so revisiting step 2 keeps the values already generated.
                    if (string.IsNullOrEmpty(sApp.EncodingAESKey))
                    {
                        sApp.EncodingAESKey = Pubfunc.RandomString(43);
                    }
                    if (string.IsNullOrEmpty(sApp.Token))
                    {
                        sApp.Token = Pubfunc.RandomString(10);
                    }
                    StringBuilder sb;
                    // AgentId 0 leaves Url unset; AgentId 5 gives AppRoot followed by
                    // /DingLink/Index?agentId=5.
                    if (x.AgentId != 0)
                    {
                        sb = new StringBuilder();
                        sb.Append(StateManager.AppRoot);
                        sb.Append("/DingLink/Index?agentId=");
                        sb.Append(x.AgentId.ToString());
                        sApp.Url = sb.ToString();
                    }

                    break;
                case 3:
                    break;
                case 4:
                    break;
                case 5:
                    break;
            }
            x = sApp;
        }
        
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool _Save(DingApp x)
        {
            bool success = false;
            success = x.Save();
            return success;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void _AddToGlobal(DingApp x)
        {
            // Inserts or replaces by AgentId, so saving an agent that is already loaded overwrites
            // the cached entry.
            if (StateManager.AllDingApps.ContainsKey(x.AgentId))
            {
                StateManager.AllDingApps[x.AgentId] = x;
            }
            else
            {
                StateManager.AllDingApps.Add(x.AgentId, x);
            }
        }
        #endregion

        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpGet]
        public ActionResult SetApp(Int32 id)
        {
            DingApp thisApp = null;
            // Only agents listed for the current appId can be opened, and any other id goes back
            // to the list. DingLinkUrl has the same form as the draft's Url.
            if (StateManager.DingAppsInApp(CurrentConnState().loginInfo.appId).ContainsKey(id))
            {
                thisApp = StateManager.AllDingApps[id];
                ViewBag.Host = StateManager.ServerInfo.Host;

                StringBuilder sb = new StringBuilder();
                sb.Append(StateManager.AppRoot);
                sb.Append("/DingLink/Index?agentId=");
                sb.Append(thisApp.AgentId.ToString());
                ViewBag.DingLinkUrl = sb.ToString();
                return View("SetApp", thisApp);
            }
            return RedirectToAction("Index");
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [HttpPost]
        [ClickButton("delapp")]
        public ActionResult DelApp(DingApp x)
        {
            bool result = false;
            if (StateManager.DingAppsInApp(CurrentConnState().loginInfo.appId).ContainsKey(x.AgentId))
            {
                // The stored record is deleted first, and the cached entry is dropped only when
                // that delete reports success.
                result = StateManager.AllDingApps[x.AgentId].Delete();
                if (result)
                {
                    StateManager.AllDingApps.Remove(x.AgentId);
                }
            }
            return RedirectToAction("Index");
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [ClickButton("update")]
        [HttpPost]
        [ValidateOnlyIncomingValues]
        public ActionResult Update(DingApp x)
        {
            //validateModel failed.
            if (!ModelState.IsValid)
            {
                return View("SetApp", x);
            }

            // Only DingAppName is copied onto the cached instance before saving, and other posted
            // fields are not applied. The list is shown whatever the save returns.
            if (StateManager.DingAppsInApp(CurrentConnState().loginInfo.appId).ContainsKey(x.AgentId))
            {
                var dingApp = StateManager.AllDingApps[x.AgentId];
                dingApp.DingAppName = x.DingAppName;
                _Save(dingApp);
            }
            return RedirectToAction("Index");
        }
        
    }
}
