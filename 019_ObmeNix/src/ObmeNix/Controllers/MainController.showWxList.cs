/*
 * Lists the WeChat accounts of the logged-in app. Other account actions redirect here, and an err
 * query value from them is shown with code -1.
 */
using System;
using System.Collections.Generic;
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
        public ActionResult ShowMpList(string err)
        {
            if (!String.IsNullOrEmpty(err)) { SetErrorIntoViewBag(-1, err); }
            IEnumerable<EsWxMp> mpList;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                mpList = new List<EsWxMp>();
                return View(mpList);
            }
            EsWxMpManager wxMng = new EsWxMpManager();
            mpList = wxMng.GetAll(connState.loginInfo.appId);
            // A null list means the lookup failed. NoWxMp lets the view show its no-account state
            // over an empty list.
            if (mpList == null)
            {
                SetErrorIntoViewBag(wxMng.Err);
                ViewBag.NoWxMp = true;
                mpList = new List<EsWxMp>(); 
            }
            return View(mpList);
        }
    }
}
