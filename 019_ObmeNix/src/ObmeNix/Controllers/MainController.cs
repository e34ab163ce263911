/*
 * Handles the WeChat public accounts of the logged-in app. ShowMpList is the hub that deletes,
 * successful saves and an id of zero lead back to. EditWxMp prepares a blank or stored account for
 * the form, SaveWxMp inserts or updates it and registers it with StateManager, and Index shows one
 * account's dashboard. DelWxMp, EditWxMp and Index first ask CurrentEsConnState for the session
 * connection, and when assigned is 0 they only report the shared m_err. The account-type dropdown
 * must be built before any view that renders the edit form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using ESCore;
using System.Text;
using BriroDor.Models;
using BriroDor.ValueObject;
using BriroDor.Public;
using ClESRule;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ObmeNix.Models;
using CLDBCommon;
using wxCrypt;

namespace ObmeNix.Controllers
{
    public partial class MainController : _BaseController
    {
        /// <summary>
        /// Passes false to the base controller, which decides what that flag switches.
        /// </summary>
        public MainController() : base(false)
        {
        }

        // 031's copy of this controller adds the WeChat settings' entry page.
        [HttpGet]
        public ViewResult WxSetting()
        {
            return View();
        }

        public ActionResult DelWxMp(int mpId)
        {
            if (CurrentEsConnState().assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else
            {
                EsWxMpManager wxMpMan = new EsWxMpManager();
                if (!wxMpMan.Delete(mpId))
                    SetErrorIntoViewBag(wxMpMan.Err);
                else
                    return RedirectToAction("ShowMpList");
            }
            // A redirect drops ViewBag, so the error text travels to ShowMpList in its err query
            // value, where it is shown with code -1.
            return RedirectToAction("ShowMpList", new { err = m_err.ErrDescription});
        }

        [HttpGet]
        public ActionResult EditWxMp(int mpId)
        {
            EsWxMp wxMp = new EsWxMp();
            CESTypeConnState connState = CurrentEsConnState();
            CreateMpTypeSelect_();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(wxMp);
            }
            ViewBag.Url = "";

            // Id 0 means a new account. It is tied to the login's app id and, when it has no key
            // yet, gets a random 43-character EncodingAESKey and a 10-character Token.
            if (mpId == 0)
            {
                wxMp.EsAppId = connState.loginInfo.appId;
                if (string.IsNullOrEmpty(wxMp.EncodingAESKey))
                {
                    wxMp.EncodingAESKey = Pubfunc.RandomString(43);
                    wxMp.Token = Pubfunc.RandomString(10);
                }

                // The callback URL is AppRoot followed by "Main/Index?mpId=". It ends at "mpId="
                // with no id appended, because a new account has none yet.
                StringBuilder urlPath = new StringBuilder();
                urlPath.Append(StateManager.AppRoot);
                urlPath.Append("Main/Index?mpId=");

                wxMp.Url = urlPath.ToString();
            }
            else
            {
                EsWxMpManager wxMpMan = new EsWxMpManager();
                wxMp = wxMpMan.GetOne(mpId);
                // A null from GetOne is the failure signal. The form then gets an empty account
                // together with the manager's error.
                if(wxMp == null)
                {
                    SetErrorIntoViewBag(wxMpMan.Err);
                    wxMp = new EsWxMp();
                }
            }
            return View(wxMp);
        }

        [HttpPost]
        public ActionResult SaveWxMp(EsWxMp mp)
        {
            // Built before saving so that both the failed-save form and the info page find
            // ViewBag.MpTypeSelect.
            CreateMpTypeSelect_();
            EsWxMpManager wxMpMan = new EsWxMpManager();

            bool success = false;
            // A positive Id updates the stored account; an Id of 0 or less inserts a new one.
            if (mp.Id > 0)
                success = wxMpMan.Update(mp);
            else
                success = wxMpMan.Insert(mp);

            if (!success)
            {
                SetErrorIntoViewBag(wxMpMan.Err);
                return View("EditWxMp", mp);
            }

            ViewBag.SuccessInfo = "操作成功";
            // Only a successful save reaches StateManager.AddWxMp.
            StateManager.AddWxMp(mp);
            return View("ShowMpInfo", mp);
        }

        public ActionResult Index(int mpId)
        {
            if (mpId == 0)
            {
                return RedirectToAction("ShowMpList");
            }
            ViewBag.ShowNavigator = false;
            EsWxMp mpInfo;
            List<object> fansCharts = new List<object>();
            // The list is put in ViewBag before it is filled. Early returns therefore hand the
            // view an empty list, and later additions still reach the view through the same
            // reference.
            ViewBag.FansCharts = fansCharts;
            CESTypeConnState st = CurrentEsConnState();
            if (st.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                mpInfo = new EsWxMp();
                return View(mpInfo);
            }
            ViewBag.IsAdmin = IsAdmin();

            EsWxMpManager mpMng = new EsWxMpManager();
            mpInfo = mpMng.GetOne(mpId);
            if (mpInfo == null)
            {
                SetErrorIntoViewBag(mpMng.Err);
                mpInfo = new EsWxMp();
                return View(mpInfo);
            }
            // Every account with the same app id goes into the chart selector as an id and name
            // pair, for example {id = 3, name = ...}.
            IEnumerable<EsWxMp> allMps = mpMng.GetAll(st.loginInfo.appId);

            foreach (EsWxMp mp in allMps)
            {
                fansCharts.Add(new { id = mp.Id, name = mp.Name });
            }

            //设置当前管理的微信公共账号
            StateManager.GetWxApiCaller(mpInfo.WxAppId);
            return View(mpInfo);
        }
    }
}
