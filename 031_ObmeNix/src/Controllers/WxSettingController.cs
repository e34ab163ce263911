/*
 * Runs an admin wizard and edit pages for the WeChat enterprise apps that belong to the logged-in
 * application. A new app is built up across posted steps in the session slot "NewApp": step 1
 * takes the corp credentials, step 2 saves the app and registers it by AgentId in
 * StateManager.AllWxApps, and step 3 pushes the app's menu to WeChat. Every lookup is first
 * checked against StateManager.WxAppsInApp for the current login's appId. Other actions edit,
 * delete or push a menu for an existing app, and store the two fixed mini-program entries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using ObmeNix.Filters;
using ObmeNix.Models;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// 微信应用设置
    /// </summary>
    [Authorize]
    public class WxSettingController: _BaseController
    {
        /// <summary>
        /// Connection state for the current request; the actions that use it reload it from
        /// CurrentConnState before use, so the constructor's empty instance only fills it until
        /// then.
        /// </summary>
        private CESTypeConnState st;
        public WxSettingController()
            : base(true)
        {
            Pubfunc.LogTraceFunc();
            st = new CESTypeConnState();
        }
        [HttpGet]
        public ActionResult Index()
        {
            st = CurrentConnState();
            //1.从全局集合中获取应用列表
            WxApps x = StateManager.WxAppsInApp(st.loginInfo.appId);

            // Putting a fresh WxApp in the session restarts the wizard, so values left from an
            // earlier, unfinished run do not carry into the next AddApp.
            WxApp item = new WxApp(st);
            HttpContext.Session["NewApp"] = item;

            // With no apps configured yet, the list is skipped and the user goes straight into the
            // add wizard.
            if (x.Count > 0)
            {
                return View(x);
            }
            else
            {
                return RedirectToAction("AddApp");
            }
        }
        [HttpGet]
        public ViewResult AddApp()
        {
            ViewBag.Client = 1;
            st = CurrentConnState();
            //默认情况下，获取当前应用列表的第一个已经完成配置的应用，并且使用企业号设置，并且使用是同一个管理员密码
            WxApp x = new WxApp(st);
            
            WxApps WxApps =StateManager.WxAppsInApp(st.loginInfo.appId);
            // A new app in an existing setup copies CorpId, Secret and AdminSecret from the first
            // listed app, so the corp settings only have to be entered once.
            if (WxApps.Count > 0)
            {
                x.CorpId = WxApps.FirstItem().CorpId;
                x.Secret = WxApps.FirstItem().Secret;
                x.AdminSecret = WxApps.FirstItem().AdminSecret;
            }

            // This replaces whatever Index stored, so the wizard state starts from these prefilled
            // values.
            HttpContext.Session["NewApp"] = x;
            return View("SetAppDataInfo", x);
        }
        // step 1,2,3,4 ...
        [HttpPost]
        [ValidateOnlyIncomingValues]
        [ClickButton("nextstep")]
        public ActionResult NextStep(WxApp x)
        {
            ViewBag.Client = StateManager.ServerInfo.Host;
            string snextstep = Request.Form["nextstep"];
            // The first wizard page posts an empty "nextstep", which counts as step 1. Example:
            // "2" runs step 2 and then renders "SetAppDataInfo3".
            int nextstep = snextstep == "" ? 1 : int.Parse(snextstep);
            if (!ModelState.IsValid)
            {
                ViewBag.Step = nextstep;
                // Failed validation re-renders the same step's view instead of advancing.
                return View("SetAppDataInfo" + nextstep.ToString(), x);
            }
            //将前一步输入的内容保存到Session中
            GetInfo(ref x, nextstep);
            // Saving happens at step 2 because GetInfo has only then filled AgentId, Token,
            // EncodingAESKey and Url. A failed save keeps the user on step 2 with the error text.
            if (nextstep == 2) //检查企业号是否配置成功
            {
                if (!_Save(x))
                {
                    ViewBag.ErrDesc = x.err.ErrDescription;
                    return View("SetAppDataInfo" + nextstep, x);
                }
                // Only a successful save reaches the global dictionary, so AllWxApps holds only
                // apps that Save accepted.
                _AddToGlobal(x);
            }
            if (nextstep == 3)
            {
                // Step 3 ends the wizard. The menu result is not checked here; the user is sent
                // back to the list either way.
                _CreateMenu(x.AgentId);
                return RedirectToAction("Index");
            }
            int showstep = nextstep + 1;
            ViewBag.Step = showstep;
            return View("SetAppDataInfo" + showstep.ToString(), x);
        }
        #region 选择取消操作
        /// <summary>
        /// 点击上步
        /// </summary>
        [HttpPost]
        [ClickButton("prevstep")]
        public ViewResult PrevStep(WxApp x)
        {
            string sprevstep = Request.Form["prevstep"];
            int prevstep = sprevstep == "" ? 1 : int.Parse(sprevstep);
            // Clearing ModelState makes the view render from the model's values instead of the
            // posted values and validation errors of the step being left.
            ModelState.Clear();
            //将前一步输入的内容保存到Session中
            GetInfo(ref x, prevstep);
            int showstep = prevstep - 1;
            ViewBag.Step = showstep;
            return View("SetAppDataInfo" + showstep.ToString(), x);
        }
        [ClickButton("cancel")]
        public ActionResult Cancel()
        {
            return RedirectToAction("Index");
        }
        /// <summary>
        /// Merges the fields posted for one step into the session's WxApp and then points the
        /// caller's x at that session object, so later calls in the same action work on the
        /// accumulated state. If the session has expired, a new blank app is created first.
        /// </summary>
        private void GetInfo(ref WxApp x, int step)
        {
            CESTypeConnState state = CurrentConnState();
            if (HttpContext.Session["NewApp"] == null)
            {
                HttpContext.Session["NewApp"] = new WxApp(state);
            }
            WxApp item = (WxApp)HttpContext.Session["NewApp"];
            switch (step)
            {
                case 1: //基本信息
                    item.CorpId = x.CorpId;
                    // AppId and Db come from the login state, not from the form.
                    item.AppId = state.loginInfo.appId;
                    item.Db = state.db;
                    item.Secret = x.Secret;
                    item.AdminSecret = x.AdminSecret;
                    break;
                case 2: //企业应用设置
                    item.AgentId = x.AgentId;
                    item.WxAppName = x.WxAppName;
                    // The key and token are created only once, so going back and forward again
                    // keeps them unchanged. 43 characters is the length of a WeChat callback
                    // EncodingAESKey.
                    if (string.IsNullOrEmpty(item.EncodingAESKey))
                    {
                        item.EncodingAESKey = Pubfunc.RandomString(43);
                    }
                    if (string.IsNullOrEmpty(item.Token))
                    {
                        item.Token = Pubfunc.RandomString(10);
                    }
                    // The callback URL ends in the AgentId, for example AppRoot +
                    // "/WxAppCallBack/CallBack/5" when AgentId is 5. When AgentId is 0, no URL is
                    // set.
                    if (x.AgentId != 0)
                    {
                        StringBuilder sb = new StringBuilder();
                        sb.Append(StateManager.AppRoot);
                        sb.Append("/WxAppCallBack/CallBack/");
                        sb.Append(x.AgentId.ToString());
                        item.Url = sb.ToString();
                    }
                    break;
                case 3: //基础菜单
                    break;
                case 4: //目录
                    break;
                default:
                    break;
            }
            x = item;
        }
        private bool _Save(WxApp x)
        {
            bool tag = false;
            tag = x.Save();
            return tag;
        }
        /// <summary>
        /// AllWxApps is keyed by AgentId, so saving an app with an existing AgentId replaces that
        /// entry instead of adding a second one.
        /// </summary>
        private void _AddToGlobal(WxApp x)
        {
            //修改全局列表
            if (StateManager.AllWxApps.ContainsKey(x.AgentId))
            {
                StateManager.AllWxApps[x.AgentId] = x;
            }
            else
            {
                StateManager.AllWxApps.Add(x.AgentId, x);
            }
        }
        #endregion
        /// <summary>
        /// 设置企业应用信息
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        [HttpGet]
        public ActionResult SetApp(int id)
        {
            WxApp x = null;
            // The id must be one of this login's apps before it is fetched from the shared
            // dictionary. Unknown ids go back to the list.
            if (StateManager.WxAppsInApp(CurrentConnState().loginInfo.appId).ContainsKey(id))
            {
                x = StateManager.AllWxApps[id];
                st = CurrentConnState();
                // The cached app is bound to the current request's connection state before the
                // view uses it.
                x.ResetDb(st);
                ViewBag.Client = StateManager.ServerInfo.Host;
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append(StateManager.AppRoot);
                sb.Append("/WxAppCallBack/CallBack/");
                sb.Append(x.AgentId.ToString());
                ViewBag.Url = sb.ToString();
                return View("SetApp", x);
            }
            return RedirectToAction("Index");
        }
        /// <summary>
        /// 点击删除企业号
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        [ClickButton("delapp")]
        [HttpPost]
        public ActionResult DelApp(WxApp x)
        {
            bool tag = false;
            // The app is removed from memory only if Delete reports success, so a failed delete
            // leaves it listed.
            if (StateManager.WxAppsInApp(CurrentConnState().loginInfo.appId).ContainsKey(x.AgentId))
            {
                tag = StateManager.AllWxApps[x.AgentId].Delete();
                if (tag)
                {
                    StateManager.AllWxApps.Remove(x.AgentId);
                }
            }
            return RedirectToAction("Index");
        }
        [HttpGet]
        public ActionResult PreviewMenu(int agentId)
        {
            WxMenu wxMenu = new WxMenu(agentId, StateManager.AppRoot);
            return PartialView("PreviewMenu", wxMenu);
        }
        /// <summary>
        /// 创建菜单
        /// </summary>
        /// <returns></returns>
        public ActionResult CreateMenu(int agentId)
        {
            int errNumber = 0;
            string errMsg = "";
            // ErrorNumber 0 with an empty message means the menu was created. Otherwise both come
            // from m_err as _CreateMenu left it.
            if (!_CreateMenu(agentId))
            {
                errNumber = m_err.ErrNumber;
                errMsg = m_err.ToString();
            }
            return Json(new { ErrorNumber = errNumber, ErrorMessage = errMsg }, JsonRequestBehavior.AllowGet);
        }
        /// <summary>
        /// Builds the menu JSON for the agent from WxMenu and sends it through the helper that
        /// StateManager returns for that agent. A missing helper is recorded in m_err as a WxServer
        /// error.
        /// </summary>
        private bool _CreateMenu(int agentId)
        {
            WxMenu wxMenu = new WxMenu(agentId, StateManager.AppRoot);
            string menuContent = wxMenu.ToJson();

            string errMsg = "";
            IWxHelper wxCorpHelper = StateManager.GetWxHelper(agentId, ref errMsg);
            if (wxCorpHelper == null)
            {
                m_err.SetError(errMsg, CESEnum_ErrType.WxServer);
                return false;
            }
            bool tag = wxCorpHelper.CreateMenu(agentId, menuContent);
            // m_err takes the helper's error info after every call, successful or not.
            m_err = wxCorpHelper.ErrInfo;
            return tag;
        }
        /// <summary>
        /// 编辑应用名称
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        [HttpPost]
        [ClickButton("update")]
        [ValidateOnlyIncomingValues]
        public ActionResult Update(WxApp x)
        {
            if (!ModelState.IsValid)
            {
                return View("SetApp", x);
            }
            if (StateManager.WxAppsInApp(CurrentConnState().loginInfo.appId).ContainsKey(x.AgentId))
            {
                // Only the name and admin secret are copied onto the cached app, so the other
                // fields of the posted form cannot change it.
                WxApp item = StateManager.AllWxApps[x.AgentId];
                item.WxAppName = x.WxAppName;
                item.AdminSecret = x.AdminSecret;
                _Save(item);
            }
            return RedirectToAction("Index");
        }
        #region 用于接入微信小程序的应可用ID配置

        /// <summary>
        /// view
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public ActionResult SetMiniProgram()
        {
            // The list always holds two entries in a fixed order, cstMpAgentId first and
            // cstMiniAgentId second. SaveMiniProgram reads xs[0] and xs[1] in that same order.
            List<WxApp> listXs = new List<WxApp>(2);
            st = CurrentConnState();
            WxApps xs = StateManager.WxAppsInApp(st.loginInfo.appId);
            WxApp mp = new WxApp(st);
            WxApp mini = new WxApp(st);
            // Apps with either reserved AgentId fill their slot. A slot with no matching app stays
            // blank.
            foreach (WxApp item in xs)
            {
                if (item.AgentId == cstMpAgentId)
                {
                    mp.CorpId = item.CorpId;
                    mp.Secret = item.Secret;
                }
                else if (item.AgentId == cstMiniAgentId)
                {
                    mini.CorpId = item.CorpId;
                    mini.Secret = item.Secret;
                }
            }
            listXs.Add(mp);
            listXs.Add(mini);
            return View("SetMiniProgram", listXs);
        }

        [ClickButton("saveminiprogram")]
        [ValidateOnlyIncomingValues]
        [HttpPost]
        public ActionResult SaveMiniProgram(List<WxApp> xs)
        {
            st = CurrentConnState();
            WxApp mp = new WxApp(st);
            WxApp mini = new WxApp(st);
            mp.AgentId = cstMpAgentId;
            mp.WxAppName = "微信小程序";
            mp.AdminSecret = "admin";
            mp.AppId = st.loginInfo.appId;
            mp.AppType = 1;
            mp.Db = st.db;
            mp.CorpId = xs[0].CorpId;
            mp.Secret = xs[0].Secret;
            // A new key and token are generated on every save, so saving again replaces the stored
            // ones.
            mp.EncodingAESKey = Pubfunc.RandomString(43);
            mp.Token = Pubfunc.RandomString(10);
            mp.Url = "";
            mini.AgentId = cstMiniAgentId;
            mini.WxAppName = "微信小程序";
            mini.AdminSecret = "admin";
            mini.AppId = st.loginInfo.appId;
            mini.AppType = 1;
            mini.Db = st.db;
            mini.CorpId = xs[1].CorpId;
            mini.Secret = xs[1].Secret;
            mini.EncodingAESKey = Pubfunc.RandomString(43);
            mini.Token = Pubfunc.RandomString(10);
            mini.Url = "";
            // The two saves run one after the other. If the first fails, the second is not tried.
            // If the second fails, the first stays saved and registered.
            if (!_Save(mp))
            {
                ViewBag.ErrDesc = mp.err.ErrDescription;
                return View("SetMiniProgram", xs);
            }
            _AddToGlobal(mp);
            if (!_Save(mini))
            {
                ViewBag.ErrDesc = mini.err.ErrDescription;
                return View("SetMiniProgram", xs);
            }
            _AddToGlobal(mini);
            return RedirectToAction("SetMiniProgram");
        }
        #endregion
    }
}
