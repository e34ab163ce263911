/*
 * Serves the web side of data-entry forms: it lists records, opens new or existing cases and work
 * items, passes each field edit, row change and lookup from the browser to an MbForm, and saves
 * the result. NewForm or ShowForm builds an MbForm and registers it in the session through
 * StateManager under its kk key. Every later AJAX action finds it again with
 * MbFormHelper._GetCurrentFm and the posted kk, so those actions need an opened form, and
 * CloseForm unregisters it. Most posted actions first copy the posted field values into the form
 * with _SetFldValueWithFormValue, then call the matching MbForm method and return its JSON or a
 * {ret, retDesc} object; ret is 0 on the success paths built here, and caught exceptions give -1.
 * Helpers cover uploaded and downloaded files and pictures, ID-card OCR, JS-API signatures for
 * WeChat and DingTalk, and the delimited text the form layer uses for users, departments, tasks
 * and locations.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using ObmeNix.Models;
using ObmeNix.ViewModel;
using Newtonsoft.Json;
using ESWeb10;
using System.Drawing;
using System.Drawing.Imaging;


namespace ObmeNix.Controllers
{
    /// <summary>
    /// Each action reads CurrentConnState() for the logged-in connection state. Form-scoped actions
    /// depend on the session-held MbForm found by kk. m_err, thisConn, MySession, LoginInfo,
    /// ShowError and the login helpers are inherited from _BaseController.
    /// </summary>
    public class FormController : _BaseController
    {
        public FormController() : base(false)
        {
        }

        /// <summary>
        /// Stores the posted dt value in session key dt4eshome so that the next FormList request
        /// uses it as its filter. The reply is always ret 0, because nothing here can fail short of
        /// an exception.
        /// </summary>
        [HttpPost]
        public string SearchFilter()
        {
            Session["dt4eshome"] = Request.Form["dt"];
            return JsonConvert.SerializeObject(new { ret = 0, retDesc = "" });
        }
        public ActionResult FormList(string rtId, string rtName = "", int pageNo = 1, string filter = "")
        {
            // A filter left by SearchFilter overrides the filter argument exactly once. The
            // session key is cleared right away, so a later page load falls back to its own
            // query-string filter.
            if (HttpContext.Session["dt4eshome"] != null)
            {
                filter = HttpContext.Session["dt4eshome"].ToString();
                HttpContext.Session["dt4eshome"] = null;
            }
            var st = CurrentConnState();
            // assigned == 0 means no live connection state, so the error already held in m_err is
            // shown instead of the list.
            if (st.assigned == 0) return ShowError(m_err);
            MbFormList mbList = new MbFormList(rtId, thisConn);
            if (mbList == null)
            {
                SetErrorIntoViewBag(mbList.ErrInfo);
                return View("FormListError", m_err);
            }

            // GetPage loads the requested page with the chosen filter. On failure the list's
            // ErrInfo goes both to ViewBag.errMsg and, as the model, to the FormListError view.
            if (!mbList.GetPage(pageNo, filter))
            {
                ViewBag.errMsg = mbList.ErrInfo.ToString();
                return View("FormListError", mbList.ErrInfo);
            }
            // The filter actually applied, possibly the one taken from session, is stored on the
            // model only after a page loaded successfully.
            mbList.filter = filter;

            mbList.GetLayout();
            var url = Request.Url.AbsoluteUri;
            // Only the part before any '#' goes to the signature helpers. For example,
            // .../Form/FormList?rtId=5#top becomes .../Form/FormList?rtId=5.
            url = url.Split('#')[0];

            ViewBag.BarcodeSearchForm = AppSetting.Current.Setting.BarcodeSearchForm;

            // WeChat config is built with the client's agent when one is configured and barcode
            // search is on. Otherwise, for a mobile WeChat browser (user agent holding both
            // MicroMessenger and Mobile), agent 0 is passed, for which _GetWxConfigInfo returns an
            // empty string.
            if (st.clientInfo.wxAgentId != 0 && ViewBag.BarcodeSearchForm)
            {
                ViewBag.WxConfig = _GetWxConfigInfo(st.clientInfo.wxAgentId, url);
            }
            else if (Request.UserAgent != null && Request.UserAgent.Contains("MicroMessenger") && Request.UserAgent.Contains("Mobile"))
            {
                ViewBag.WxConfig = _GetWxConfigInfo(0, url);
            }

            // DingTalk config needs three things together: LoginInfo.feature of 4 or more, a
            // nonzero ding agent id, and barcode search enabled.
            if (LoginInfo.feature >= 4)
            {
                if (st.clientInfo.dingAgentId != 0 && ViewBag.BarcodeSearchForm)
                {
                    ViewBag.DingConfig = _GetDingConfigInfo((int)st.clientInfo.dingAgentId, url);
                }
            }

            // On the list page NeedDeviceAccess just mirrors the barcode setting. Form pages get
            // it from the form itself in AddJsConfgOnForm.
            ViewBag.NeedDeviceAccess = ViewBag.BarcodeSearchForm;
            ViewBag.IsWx = Request.UserAgent != null && Request.UserAgent.Contains("MicroMessenger");

            return View(mbList);
        }
        /// <summary>
        /// AJAX paging version of FormList. It returns JSON with ret, pageNo, itemCount and data,
        /// where data is the FormListItem partial rendered to HTML and trimmed. It uses only its
        /// filter argument, not the dt4eshome session value. Any exception replaces the whole
        /// dictionary with ret -1 and the message followed by the stack trace.
        /// </summary>
        public string GetPageOfFormList(string rtId, int pageNo, string filter = "")
        {
            var retVals = new Dictionary<string, object>();
            try
            {
                var st = CurrentConnState();
                MbFormList mbList = new MbFormList(rtId, thisConn);
                retVals.Add("ret", 0);
                if (mbList == null)
                {
                    retVals["ret"] = m_err.ErrNumber;
                    retVals.Add("retDesc", m_err.ErrDescription);
                }
                // When GetPage fails, ret and retDesc come from the list's ErrInfo. The statements
                // below still run and add the page fields to the same dictionary.
                if (!mbList.GetPage(pageNo, filter))
                {
                    retVals["ret"] = mbList.ErrInfo.ErrNumber;
                    retVals.Add("retDesc", mbList.ErrInfo.ErrDescription);
                }
                mbList.GetLayout();
                retVals.Add("pageNo", pageNo);
                retVals.Add("itemCount", mbList.ItemCount);
                retVals.Add("data", JsonHelper.RenderPartialView(this, "FormListItem", mbList).Trim());
            }
            catch (Exception ex)
            {
                retVals = new Dictionary<string, object>();
                retVals.Add("ret", -1);
                retVals.Add("retDesc", ex.Message + "\n" + ex.StackTrace);
            }

            return JsonConvert.SerializeObject(retVals);
        }
        /// <summary>
        /// Looks up the function info linked to rtId. A missing or disabled function loads the e420
        /// error text into m_err and returns false, so the caller can simply show m_err.
        /// </summary>
        private bool CheckFuncEnable(string rtId)
        {
            var st = CurrentConnState();
            MbFuncInfoRepository funcInfoRepository = new MbFuncInfoRepository(st);
            var funcInfo = funcInfoRepository.GetFuncInfoByLinkId(rtId);
            if (funcInfo == null || !funcInfo.Enable)
            {
                m_err.SetError(Resource.ResourceControl.LoadResString("ErrorInfo", "e420"), CESEnum_ErrType.System);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Opens a new case for rtId and renders the Index view. When db is given and there is no
        /// live connection, it logs in through the outer link and sets the session timeout to 3
        /// minutes. lastKK names a previous form that is closed once the new case exists.
        /// Query-string keys made of 'F' plus an integer prefill values: for example F12=abc calls
        /// fm.FldChanged("abc", 12, 0, false, false) before the view is built.
        /// </summary>
        public ActionResult NewForm(string rtId, string lastKK = "", string dftRtId = "", int hasTransData = 0, int directFill = 0, string db = "")
        {
            ReloginOnIESWeb3();
            var st = CurrentConnState();
            if (!String.IsNullOrEmpty(db) && st.assigned == 0)
            {
                st = LoginWithOuterLink(db, rtId);
                ViewBag.errMsg = "";
                Session.Timeout = 3;
            }
            if (st.assigned != 0 && CheckFuncEnable(rtId))
            {
                // A user who may not start a new case for this rtId is logged out and shown the
                // waFormInUse text, with NeedRelogin set on the error.
                if (!ESWeb10.ESWeb10.IESWebCore.GetInstance().UserCanNewCase(st, rtId, st.loginInfo.userId))
                {
                    Logout();
                    var err = new CESError();
                    err.SetError(Resource.ResourceControl.LoadResString("ErrorInfo", "waFormInUse"), CESEnum_ErrType.System);
                    err.NeedRelogin = true;
                    return ShowError(err);
                }

                MbForm fm = new MbForm(rtId, thisConn, HttpContext.ApplicationInstance.Context);
                if (fm != null)
                {
                    // NewCase receives whether the user has the function and whether transfer data
                    // applies (hasTransData == 1). On failure the reason goes to ViewBag.errMsg
                    // and m_err, and control falls through to the final ShowError.
                    if (!fm.NewCase(MbFormHelper.HasFunc(rtId, st), hasTransData == 1))
                    {
                        ViewBag.errMsg = fm.ErrInfo.ToString();
                        m_err.SetError(fm.ErrInfo.ErrNumber, fm.ErrInfo.ErrDescription, "", CESEnum_ErrType.System);
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(lastKK))
                        {
                            // Every '_' is replaced with ' ' before the key is used, so 'k_1'
                            // becomes 'k 1'.
                            lastKK = lastKK.Replace('_', ' ');
                            CloseForm(lastKK);
                        }
                        MbFuncInfoRepository funcInfoRepository = new MbFuncInfoRepository(st);
                        var funcInfo = funcInfoRepository.GetFuncInfoByLinkId(rtId);
                        // DirectFill is copied from the function info only when the caller asked
                        // for it with directFill=1 and the function info exists.
                        if (funcInfo != null && directFill == 1)
                        {
                            fm.MbFormProp.DirectFill = funcInfo.DirectFill;
                        }
                        fm.MbFormProp.DftRtId = dftRtId;
                        int rttId = 0;
                        string fldValue = "";
                        foreach (var key in Request.QueryString.AllKeys)
                        {
                            // Keys starting with 'F' whose remainder is not an integer, such as
                            // 'Foo', fail TryParse and are ignored.
                            if (key[0] == 'F' && int.TryParse(key.Substring(1), out rttId))
                            {
                                fldValue = Request.QueryString[key];
                                fm.FldChanged(fldValue, rttId, 0, false, false);
                            }
                        }
                        // Only a form that received a kk is registered in the session. Later AJAX
                        // calls can reach it only through that key.
                        if (!String.IsNullOrEmpty(fm.MbFormProp.kk))
                        {
                            StateManager.AddForm(fm, MySession);
                        }

                        AddJsConfgOnForm(st, fm);
                        Enum_ScenarioType scenarioType;
                        scenarioType = Enum_ScenarioType.Case;
                        MbScenarioRepository scenarioRepository = new MbScenarioRepository(st);
                        MbScenario scenario;
                        // A form opened on a task prefers the scenario for that task. If none
                        // exists or it has no pages, the plain Case scenario for rtId is used.
                        if (fm.TaskId != 0)
                        {
                            scenario = scenarioRepository.GetOne(rtId, Enum_ScenarioType.Task, fm.TaskId);
                            if (scenario == null || scenario.PageList.Count() == 0)
                            {
                                scenario = scenarioRepository.GetOne(rtId, scenarioType, 0);
                            }
                        }
                        else
                        {
                            scenario = scenarioRepository.GetOne(rtId, scenarioType, 0);
                        }
                        MbFormViewModel fmViewModel = new MbFormViewModel(fm.MbFormProp, fm.MbFormData, scenario);
                        // Errors found while building the view model show FormError, so the Index
                        // view is never given a failed model.
                        if (fmViewModel.ErrInfo.ErrNumber != 0)
                        {
                            return View("FormError", fmViewModel.ErrInfo);
                        }

                        // Chart wiring runs only when at least one scenario page has charts.
                        if (scenario.PageList.Where(m => m.Charts.Count > 0).Count() > 0)
                        {
                            SetChartPostbackFlds(fm, scenario, fmViewModel);

                        }

                        return View("Index", fmViewModel);
                    }
                }
            }
            // Every failure path lands here: no connection, disabled function, or failed NewCase.
            // Then the lastKK form is still closed and m_err is shown.
            if (!String.IsNullOrEmpty(lastKK))
            {
                CloseForm(lastKK);
            }
            return ShowError(m_err);
        }

        /// <summary>
        /// Opens an existing record rcId, or the work item wiId, and renders Index. The flags u, d,
        /// undo, canUntreadWi and canWatchWfProc count as true only when they equal 1, and s is
        /// passed on as ViewBag.CanClick. Without a wiId, op 0 opens the case with the Case
        /// scenario and any other op uses the Query scenario. With a wiId the Task scenario type is
        /// used, op 2 skips MarkOpen, and DoWi receives op == 2 and op == 0 as its two flags.
        /// </summary>
        public ActionResult ShowForm(string rtId, string rcId, int op = 0, string wiId = "", string lstWiId = "",
            int u = 0, int d = 0, int undo = 0, int s = 0, int canUntreadWi = 0, int canWatchWfProc = 0)
        {
            ReloginOnIESWeb3();
            var st = CurrentConnState();
            if (st.assigned == 0) return ShowError(m_err);
            if (!CheckFuncEnable(rtId))
            {
                return ShowError(m_err);
            }
            MbForm fm = new MbForm(rtId, thisConn, HttpContext.ApplicationInstance.Context);
            if (fm == null)
            {
                return View("FormError", m_err);
            }
            // Permissions come only from the query flags here, so the caller that builds the URL
            // decides what the form allows. SaveForm builds such URLs with u=1 and s=2.
            fm.MbFormProp.CanUpdate = (u == 1);
            fm.CanDelete = (d == 1);
            fm.CanUndo = (undo == 1);
            fm.MbFormProp.WiId = wiId;
            fm.LstWiId = lstWiId;
            fm.MbFormProp.CanUntreadWi = (canUntreadWi == 1);
            fm.CanWatchWfProc = (canWatchWfProc == 1);

            bool retVal = false;
            Enum_ScenarioType scenarioType;
            if (wiId == "")
            {
                retVal = fm.OpenCase(rcId, op == 0, MbFormHelper.HasFunc(rtId, st));
                scenarioType = (op == 0 ? Enum_ScenarioType.Case : Enum_ScenarioType.Query);
            }
            else
            {
                if (op != 2)
                {
                    // For any op other than 2, the work item is first marked open through a cESM
                    // connection on m_stateForEsCore3. If MarkOpen fails, its ErrDescription is
                    // shown in FormError before the form is touched.
                    cESM wm = new cESM();
                    wm.Connect(thisConn.m_stateForEsCore3, "", "");
                    bool needreload = false;
                    if (!wm.MarkOpen(rcId, wiId, op == 0, ref needreload))
                    {
                        CESError err = new CESError();
                        err.SetError(wm.ErrDescription);
                        return View("FormError", err);

                    }
                }
                retVal = fm.DoWi(wiId, rcId, op == 2, op == 0);
                scenarioType = Enum_ScenarioType.Task;
            }
            // A failed OpenCase or DoWi shows the form's own ErrInfo.
            if (!retVal)
            {
                return View("FormError", fm.ErrInfo);
            }
            if (!String.IsNullOrEmpty(fm.MbFormProp.kk))
            {
                StateManager.AddForm(fm, MySession);
            }
            ViewBag.CanClick = s;

            AddJsConfgOnForm(st, fm);
            // Scenario choice works as in NewForm: the task scenario when fm.TaskId is set and it
            // has pages, otherwise the scenario type chosen above.
            MbScenarioRepository scenarioRepository = new MbScenarioRepository(st);
            MbScenario scenario;
            if (fm.TaskId != 0)
            {
                scenario = scenarioRepository.GetOne(rtId, Enum_ScenarioType.Task, fm.TaskId);
                if (scenario == null || scenario.PageList.Count() == 0)
                {
                    scenario = scenarioRepository.GetOne(rtId, scenarioType, 0);
                }
            }
            else
            {
                scenario = scenarioRepository.GetOne(rtId, scenarioType, 0);
            }
            MbFormViewModel fmViewModel = new MbFormViewModel(fm.MbFormProp, fm.MbFormData, scenario);

            // Chart postback flags are set only for forms that are not read-only. A read-only view
            // gets no fm.Charts list from this method.
            if (!fmViewModel.Prop.ReadOnly)
            {
                if (scenario.PageList.Where(m => m.Charts.Count > 0).Count() > 0)
                {
                    SetChartPostbackFlds(fm, scenario, fmViewModel);
                }
            }
            if (fmViewModel.ErrInfo.ErrNumber != 0)
            {
                return View("FormError", fmViewModel.ErrInfo);
            }
            return View("Index", fmViewModel);
        }

        /// <summary>
        /// Rebuilds fm.Charts from every chart on every scenario page, replacing any earlier list,
        /// and gathers the RtfId of each chart item. Then every field control in the view model
        /// whose RtfId is among them gets TriggerAction = true. For example, a chart with items on
        /// fields 7 and 9 flags the controls for 7 and 9. The id list may hold repeats, which
        /// Contains does not mind.
        /// </summary>
        private void SetChartPostbackFlds(MbForm fm, MbScenario ms, MbFormViewModel fmViewModel)
        {
            fm.Charts = new List<MbChart>();
            List<int> rptdFldRtfIds = new List<int>();
            foreach (var chartItems in ms.PageList.Where(m => m.Charts.Count > 0).Select(m => m.Charts))
            {
                foreach (MbChart mc in chartItems)
                {
                    foreach (MbChartItem mci in mc.Items)
                    {

                        rptdFldRtfIds.Add(mci.RtfId);
                    }
                    fm.Charts.Add(mc);
                }
            }
            // The controls are walked through the view model's pages, ranges and fields rather
            // than the scenario, because TriggerAction is set on those RtfControl objects.
            foreach (PageControl page in fmViewModel.PageList)
            {
                foreach (RangeControl range in page.RangeList)
                {
                    foreach (RtfControl rtf in range.RtfList)
                    {
                        if (rptdFldRtfIds.Contains(rtf.RtfId) && !rtf.TriggerAction)
                        {
                            rtf.TriggerAction = true;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Closes the session form kk. It serves both as a POST action and as a direct call from
        /// NewForm, and Request.Form["kk"] is read only when no kk was passed. The form is removed
        /// from the session only when Close succeeds, so a failed close leaves it registered. A
        /// missing form or any other exception gives ret -1 with the message.
        /// </summary>
        [HttpPost]
        public string CloseForm(string kk = "")
        {
            string retVal = "";
            try
            {
                string formKk = kk;
                if (string.IsNullOrEmpty(formKk))
                {
                    formKk = Request.Form["kk"];
                }
                MbForm fm = MbFormHelper._GetCurrentFm(formKk, HttpContext.ApplicationInstance.Context, MySession);
                if (fm.Close())
                {
                    retVal = JsonConvert.SerializeObject(new { ret = 0 });
                    StateManager.RemoveForm(formKk, MySession);
                }
                else
                {
                    retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = fm.ErrInfo.ToString() });
                }
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }
            return retVal;
        }

        /// <summary>
        /// Commits row rowIndex of detail table rttId. Each picture (BPic) field of that table
        /// posted as f&lt;rtfId&gt; is first resolved to a file. The map bases64Ms, keyed
        /// rtfId&lt;id&gt;_&lt;row&gt;, records the file name chosen for each picture and goes to
        /// fm.AcceptDetEntry together with the synced row values.
        /// </summary>
        [HttpPost]
        public string AcceptDetEntry()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rttId = MbFormHelper._GetIntParaFromPost(Request.Form, "rttId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                // A writable copy is needed because Request.Form is read-only in ASP.NET, and
                // picture values are rewritten in it below.
                NameValueCollection form = new NameValueCollection(Request.Form);

                Dictionary<string, string> bases64Ms = new Dictionary<string, string>();
                foreach (var tb in fm.Tables.Values.Where(x => x.RttId == rttId))
                {
                    foreach (RtFld rtf in tb.Flds())
                    {
                        if (form.AllKeys.Contains("f" + rtf.RtfId) && rtf.BaseType == CESEnum_BaseType.BPic)
                        {
                            string rndFileName = Pubfunc.RandomNo();
                            string strExt = "";
                            // A picture number equal to the value already stored keeps its current
                            // source file. Its entry maps to the posted value plus the source's
                            // extension, e.g. rtfId5_2 -> P100.jpg, and no new copy is made. If
                            // the stored source is empty it falls through to a fresh copy.
                            if (tb.FldValue(rtf.RtfId, rowIndex) == form["f" + rtf.RtfId])
                            {
                                string fileName = tb.FldSource(rtf.RtfId, rowIndex);
                                if (!string.IsNullOrEmpty(fileName))
                                {
                                    strExt = System.IO.Path.GetExtension(fileName);
                                    bases64Ms.Add("rtfId" + rtf.RtfId + "_" + rowIndex, form["f" + rtf.RtfId] + strExt);
                                    continue;
                                }
                            }
                            // Otherwise UpdatePicFld copies the picture under the random name. On
                            // success the map gets that name plus its extension, and the posted
                            // value becomes the random name so the sync below stores it. On
                            // failure the field keeps the posted value and gets no map entry.
                            if (UpdatePicFld(fm, form["f" + rtf.RtfId], rtf.RtfId, rowIndex, rndFileName, ref strExt))
                            {
                                bases64Ms.Add("rtfId" + rtf.RtfId + "_" + rowIndex, rndFileName + strExt);
                                form["f" + rtf.RtfId] = rndFileName;
                            }

                        }
                    }
                }
                // Only the given table row is synced, and only after the picture values have been
                // replaced in the copy.
                MbFormHelper._SetFldValueWithFormValue(form, fm, rttId, rowIndex);
                retVal = fm.AcceptDetEntry(rttId, rowIndex, bases64Ms);
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }
            return retVal;
        }
        /// <summary>
        /// Copies all posted values into the form first so that no pending edits are lost, then
        /// asks it to append an empty row to the table that holds rtfId and returns the form's
        /// JSON.
        /// </summary>
        [HttpPost]
        public string AddEmptyRow()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                MbFormHelper._SetFldValueWithFormValue(Request.Form, fm);
                retVal = fm.AddEmptyRow(rtfId);
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }
            return retVal;
        }


        /// <summary>
        /// Handles one field edit coming from the browser. An empty kk returns ret 2 before the
        /// session is touched. When RttIdOf finds the field's table, only that row is synced,
        /// limited to rtfId. The field's JSON reply comes from fm.FldChanged, with isPastingData
        /// and fastCheck each true only for the posted string '1'.
        /// </summary>
        [HttpPost]
        public string FldChanged()
        {
            try
            {

                string kk = Request.Form["kk"];
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                string fldName = Request.Form["fldName"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                bool isPastingData = false;
                if (Request.Form["isPastingData"] == "1") isPastingData = true;

                string retVal = "";

                string retDesc = "";
                if (string.IsNullOrEmpty(kk))
                {
                    retDesc = "form key is empty";
                    retVal = JsonConvert.SerializeObject(new { ret = 2, retDesc = retDesc });
                    return retVal;
                }
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                int realRttId = fm.RttIdOf(rtfId);
                if (realRttId == 0)
                {
                    retVal = JsonConvert.SerializeObject(new { ret = 4, retDesc = fm.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, realRttId, rowIndex, rtfId);
                }
                retVal = fm.FldChanged(fldName, rtfId, rowIndex, isPastingData, Request.Form["fastCheck"] == "1");
                return retVal;
            }
            catch (Exception ex)
            {
                return JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }
        }

        /// <summary>
        /// Only copies posted values into the session form. It returns an empty string on success
        /// and JSON with ret -1 only on an exception, so a successful call has an empty body.
        /// </summary>
        [HttpPost]
        public string MainTabFldChanged()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                MbFormHelper._SetFldValueWithFormValue(Request.Form, fm);
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }

            return retVal;
        }

        /// <summary>
        /// Runs the posted rule definition against the field's row after syncing that row's values,
        /// and returns the form's JSON. An empty kk gives ret 2.
        /// </summary>
        [HttpPost]
        public string ExecRules()
        {
            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            string ruleDef = Request.Form["ruleDef"];
            string retVal = "";
            string retDesc = "";
            if (string.IsNullOrEmpty(kk))
            {
                retDesc = "form key is empty";
                retVal = JsonConvert.SerializeObject(new { ret = 2, retDesc = retDesc });
                return retVal;
            }
            MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
            int realRttId = fm.RttIdOf(rtfId);
            MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, realRttId, rowIndex);
            retVal = fm.ExecRules(ruleDef, realRttId, rowIndex);
            return retVal;
        }

        /// <summary>
        /// Deletes record rcId with a fresh MbForm built for rtId rather than the session form, so
        /// no kk is needed. The reply is ret 0 with an empty retDesc unless Delete fails or throws.
        /// </summary>
        [HttpPost]
        public string DeleteForm(string rtId, string rcId)
        {
            object retVal = new { ret = 0, retDesc = "" };
            try
            {
                var st = CurrentConnState();
                MbForm fm = new MbForm(rtId, thisConn, HttpContext.ApplicationInstance.Context);
                if (fm == null)
                {
                    retVal = new { ret = m_err.ErrNumber, retDesc = m_err.ToString() };

                }
                else
                {
                    if (!fm.Delete(rcId))
                    {
                        retVal = new { ret = fm.ErrInfo.ErrNumber, retDesc = fm.ErrInfo.ToString() };
                    }
                }
            }
            catch (Exception ex)
            {
                retVal = new { ret = -1, retDesc = ex.Message };
            }
            return JsonConvert.SerializeObject(retVal);
        }
        /// <summary>
        /// Undoes work item wiId on record rcId with an MbForm built for an empty rtId. The reply
        /// has the same ret/retDesc shape as DeleteForm.
        /// </summary>
        [HttpPost]
        public string Undo(string wiId, string rcId)
        {
            object retVal = new { ret = 0, retDesc = "" };
            try
            {
                var st = CurrentConnState();
                MbForm fm = new MbForm("", thisConn, HttpContext.ApplicationInstance.Context);
                if (fm == null)
                {
                    retVal = new { ret = m_err.ErrNumber, retDesc = m_err.ToString() };

                }
                else
                {
                    if (!fm.Undo(wiId, rcId))
                    {
                        retVal = new { ret = fm.ErrInfo.ErrNumber, retDesc = fm.ErrInfo.ToString() };
                    }
                }
            }
            catch (Exception ex)
            {
                retVal = new { ret = -1, retDesc = ex.Message };
            }
            return JsonConvert.SerializeObject(retVal);
        }

        /// <summary>
        /// Fetches list data for a lookup field. sOp, lastDays, the optional dtFrom/dtTo range and
        /// the raw isMobile form value go straight to fm.GetList after the field's row has been
        /// synced.
        /// </summary>
        [HttpPost]
        public string GetList()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                string sOp = Request.Form["sOp"];
                int lastDays = MbFormHelper._GetIntParaFromPost(Request.Form, "lastDays");
                string dtFrom = Request.Form["dtFrom"];
                string dtTo = Request.Form["dtTo"];
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                int realRttId = fm.RttIdOf(rtfId);
                if (realRttId == 0)
                {
                    retVal = JsonConvert.SerializeObject(new { ret = 4, retDesc = fm.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, realRttId, rowIndex, rtfId);
                }

                retVal = fm.GetList(sOp, rtfId, rowIndex, lastDays, dtFrom, dtTo, Request.Form["isMobile"]);
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });

            }
            return retVal;
        }
        /// <summary>
        /// Builds a user picker's data from _GetAllUsersInfo. Users and roles arrive as
        /// comma/ampersand separated pairs and departments as triples. Each is serialized on its
        /// own, so userInfo, deptInfo and roleInfo are JSON strings nested inside the outer JSON. A
        /// failure returns only m_err's number and description.
        /// </summary>
        [HttpPost]
        public string GetAllUsersInfo(int position)
        {
            string userDesc = "";
            string treeData = "";
            string userInfo = "";
            string deptInfo = "";
            string roleInfo = "";
            string roleDesc = "";
            var retB = _GetAllUsersInfo(position, out userInfo, out deptInfo, out roleInfo);
            dynamic result;
            if (retB)
            {
                if (!String.IsNullOrEmpty(userInfo))
                {

                    List<object> ret2 = new List<object>();
                    // Both separators split alike, so '1,u01&2,u02' gives [1,u01,2,u02] and two
                    // items {id 1, userNo u01} and {id 2, userNo u02}. The text must split into an
                    // even number of parts, or the [i + 1] index runs past the end.
                    string[] userDefs = userInfo.Split(new char[] { ',', '&' });
                    for (int i = 0; i < userDefs.Length; i += 2)
                    {
                        var retItem = new { id = userDefs[i], userNo = userDefs[i + 1] };
                        ret2.Add(retItem);
                    }
                    userDesc = JsonConvert.SerializeObject(ret2);
                }

                if (!string.IsNullOrEmpty(deptInfo))
                {
                    var tree = new MbTree();
                    DataTreeToMb trees = new DataTreeToMb();
                    trees.multiSel = true;
                    string[] depts = deptInfo.Split(new char[] { ',', '&' });
                    // Departments are triples of key, value and parent key. A parent of '0' is
                    // stored as an empty fk, so '3,A,0&4,B,3' yields node 3 with fk '' and node 4
                    // with fk '3'. The part count must be a multiple of three.
                    for (int i = 0; i < depts.Length; i += 3)
                    {
                        DataTreeToMb.DataNodeOfTree node = new DataTreeToMb.DataNodeOfTree();
                        node.k = depts[i];
                        node.v = depts[i + 1];
                        node.fk = (depts[i + 2].Equals("0") ? "" : depts[i + 2]);
                        trees.nodes.Add(node);
                    }
                    treeData = tree.GetTreeData(trees);


                }
                // Roles are pairs parsed like users, but into roleId and roleNo.
                if (!string.IsNullOrEmpty(roleInfo))
                {
                    List<object> ret2 = new List<object>();
                    string[] roleDefs = roleInfo.Split(new char[] { ',', '&' });
                    for (int i = 0; i < roleDefs.Length; i += 2)
                    {
                        var retItem = new { roleId = roleDefs[i], roleNo = roleDefs[i + 1] };
                        ret2.Add(retItem);
                    }
                    roleDesc = JsonConvert.SerializeObject(ret2);
                }
                result = new
                {
                    ret = 0,
                    retDesc = "",
                    userInfo = userDesc,
                    deptInfo = treeData,
                    roleInfo = roleDesc
                };

            }
            else
            {
                result = new
                {
                    ret = m_err.ErrNumber,
                    retDesc = m_err.ErrDescription
                };
            }
            return JsonConvert.SerializeObject(result);
        }
        /// <summary>
        /// Returns tree data for a tree-lookup field. Before calling fm.GetTree with sOp, it syncs
        /// the field's row in the same way as GetList.
        /// </summary>
        [HttpPost]
        public string GetTree()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                string sOp = Request.Form["sOp"];

                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                int realRttId = fm.RttIdOf(rtfId);
                if (realRttId == 0)
                {
                    retVal = JsonConvert.SerializeObject(new { ret = 4, retDesc = fm.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, realRttId, rowIndex, rtfId);
                }

                retVal = fm.GetTree(sOp, rtfId, rowIndex);
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }
            return retVal;
        }
        /// <summary>
        /// Returns the serialized result of fm.GetSigns for the field and row. No posted values are
        /// synced first.
        /// </summary>
        [HttpPost]
        public string GetSigns()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");


                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                retVal = JsonConvert.SerializeObject(fm.GetSigns(rtfId, rowIndex));
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }
            return retVal;
        }
        /// <summary>
        /// Stores a signature. SetSignContent records whether an image is present, then SetFile2Fld
        /// receives the imgBase64 value as its file argument. ret and retDesc are read from
        /// fm.ErrInfo after both calls, not from their return values.
        /// </summary>
        [HttpPost]
        public string SetSignContent()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                int hasImage = MbFormHelper._GetIntParaFromPost(Request.Form, "hasImage");
                string base64 = Request.Form["imgBase64"];
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);



                fm.SetSignContent(rtfId, hasImage, rowIndex);
                fm.SetFile2Fld(base64, rtfId, rowIndex);
                retVal = JsonConvert.SerializeObject(new { ret = fm.ErrInfo.ErrNumber, retDesc = fm.ErrInfo.ErrDescription });
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });

            }
            return retVal;
        }
        /// <summary>
        /// Decodes a base64 image, re-encodes it as PNG under a random name in the login's work
        /// directory, and returns that server path, the file name and a short path. Bad base64 or
        /// image data throws and gives ret -1. On success retDesc is the number 0, not a string.
        /// </summary>
        [HttpPost]
        public string CreateSignImg()
        {
            string imgBase64 = Request.Form["imgBase64"];
            string retVal = "";
            var st = CurrentConnState();
            try
            {
                byte[] bytes = Convert.FromBase64String(imgBase64);
                MemoryStream ms = new MemoryStream(bytes);
                Image image = System.Drawing.Image.FromStream(ms);
                var fileName = Pubfunc.GetRndName() + ".png";
                string svrFilePath = thisConn.m_stateForEsCore3.loginInfo.workDir + 
                    System.IO.Path.DirectorySeparatorChar + fileName;

                // The path is '/' followed by the platform's directory separator, so on Windows it
                // reads '/\' followed by the file name.
                string virtFilePath = "/" + System.IO.Path.DirectorySeparatorChar + fileName;
                image.Save(svrFilePath, ImageFormat.Png);
                retVal = JsonConvert.SerializeObject(new
                {
                    ret = 0,
                    retDesc = 0,
                    imgUrl = virtFilePath,
                    svrFilePath = svrFilePath,
                    fileName = fileName
                });
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
            }
            return retVal;
        }
        /// <summary>
        /// Looks up a stored location for the session form's record, field rtfId0, row and field
        /// value. rtfId0 and rowIndex must be posted as integers because Int32.Parse is used. When
        /// no location exists, the reply has empty name and address and zero coordinates.
        /// </summary>
        [HttpPost]
        public string GetPositionInfo()
        {
            int rtfId0 = Int32.Parse(Request.Form["rtfId0"]);
            string fldValue0 = Request.Form["fldValue0"];
            string kk = Request.Form["kk"];
            int rowIndex = Int32.Parse(Request.Form["rowIndex"]);

            MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
            string rcId = fm.MbFormProp.RcId;
            var cst = CurrentConnState();
            var repo = new ESLocationRepo();
            repo.Connect(cst, "", "");
            ESLocation loc = repo.GetLocation(rcId, rtfId0, rowIndex, fldValue0);
            if (loc != null)
            {
                return JsonConvert.SerializeObject(new { name = loc.Name, address = loc.Address, latitude = loc.Latitude, longitude = loc.Longitude });
            }
            else
            {
                return JsonConvert.SerializeObject(new { name = "", address = "", latitude = 0, longitude = 0 });
            }
        }


        /// <summary>
        /// Renders the PopList view with no model. Its parameters are not read here.
        /// </summary>
        public ActionResult PopList(string listName, int pageNo = 1, string filter = "")
        {
            return View();
        }
        /// <summary>
        /// Asks the form for the standard name of the field's row after syncing it. On success it
        /// returns stdName together with the rowsId, rowDosageId and rowFreqId values that
        /// GetDynamicStdName fills in by ref; otherwise it returns the form's error.
        /// </summary>
        [HttpPost]
        public string GetDynamicStdName()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                int realRttId = fm.RttIdOf(rtfId);
                if (realRttId == 0)
                {
                    retVal = JsonConvert.SerializeObject(new { ret = 4, retDesc = fm.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, realRttId, rowIndex, rtfId);
                }

                string stdName = "";
                int rowsId = 0;
                int rowDosageId = 0;
                int rowFreqId = 0;
                if (!fm.GetDynamicStdName(rtfId, rowIndex, ref rowsId, ref stdName, ref rowDosageId, ref rowFreqId))
                {
                    retVal = JsonConvert.SerializeObject(new { ret = fm.ErrInfo.ErrNumber, retDesc = fm.ErrInfo.ErrDescription });
                }
                else
                {
                    retVal = JsonConvert.SerializeObject(new
                    {
                        ret = 0,
                        rowsId = rowsId,
                        stdName = stdName,
                        rowDosageId,
                        rowFreqId
                    });
                }
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });

            }
            return retVal;
        }
        /// <summary>
        /// Fetches media serverId through the agent's wx helper, stores the local file into field
        /// rtfId at rowIndex, and returns the file name without extension in retDesc. It returns
        /// ret -1 early when no wx agent is configured or no helper can be created. An empty local
        /// path means the download failed and the helper's error is returned. The request and the
        /// outcome are written to the log.
        /// </summary>
        [HttpPost]
        public string DownloadFromWxServer()
        {
            string serverId = Request.Form["serverId"];
            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            StateManager.log.log(String.Format("to download {0}, rtfId:{1}, rowIndex:{2}", kk, rtfId, rowIndex));
            object retVal;
            var st = CurrentConnState();
            int agentId = st.clientInfo.wxAgentId;
            if (agentId == 0)
            {
                retVal = new { ret = -1, retDesc = "wechat is not enabled" };
                return JsonConvert.SerializeObject(retVal);
            }
            try
            {
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                string errInfo = "";
                var wxHelper = StateManager.GetWxHelper(agentId, ref errInfo);
                string localPath = "";
                if (wxHelper == null)
                {
                    retVal = new { ret = -1, retDesc = errInfo };
                    return JsonConvert.SerializeObject(retVal);
                }
                localPath = wxHelper.DownloadMediaFromWxServer(serverId);
                if (localPath == "")
                {
                    retVal = new { ret = wxHelper.ErrInfo.ErrNumber, retDesc = wxHelper.ErrInfo.ErrDescription };
                    return JsonConvert.SerializeObject(retVal);
                }
                var fileName = System.IO.Path.GetFileNameWithoutExtension(localPath);
                if (fm.SetFile2Fld(localPath, rtfId, rowIndex))
                {
                    retVal = new { ret = 0, retDesc = fileName };
                }
                else
                {
                    retVal = new { ret = fm.ErrInfo.ErrNumber, retDesc = fm.ErrInfo.ErrDescription };
                }
                StateManager.log.log(JsonConvert.SerializeObject(retVal));
            }
            catch (Exception ex)
            {
                retVal = new { ret = -1, retDesc = ex.Message };
            }
            return JsonConvert.SerializeObject(retVal);
        }

        /// <summary>
        /// Does the same download as DownloadFromWxServer, but sends the image through ID-card OCR
        /// and puts the recognised data into the form via _ProcessIDCardImg. There is no ret code:
        /// retDesc stays empty unless a step fails, and imgName, imgFile, hasIdCardInfo and photoNo
        /// carry the results.
        /// </summary>
        [HttpPost]
        public JsonResult DownloadIdCardFromWxServer()
        {
            string serverId = Request.Form["serverId"];
            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            StateManager.log.log(String.Format("to download {0}, rtfId:{1}, rowIndex:{2}", kk, rtfId, rowIndex));

            string imgName = "";
            string retDesc = "";
            string imgFile = "";
            int hasIdCardInfo = 0;
            string photoNo = "";
            var st = CurrentConnState();
            int agentId = st.clientInfo.wxAgentId;
            if (agentId == 0)
            {
                retDesc = "wechat is not enabled";
            }
            else
                try
                {
                    MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                    string errInfo = "";
                    var wxHelper = StateManager.GetWxHelper(agentId, ref errInfo);
                    string localPath = "";
                    if (wxHelper == null)
                    {
                        retDesc = errInfo;
                    }
                    else
                    {
                        localPath = wxHelper.DownloadMediaFromWxServer(serverId);
                        if (localPath == "")
                        {
                            retDesc = wxHelper.ErrInfo.ErrDescription;
                        }
                        else
                        {
                            imgName = this._ProcessIDCardImg(localPath, kk, rtfId, rowIndex, ref imgFile, ref hasIdCardInfo, ref photoNo, ref retDesc);
                        }
                    }
                }
                catch (Exception ex)
                {
                    retDesc = ex.Message;
                }


            return Json(new
            {
                imgName = imgName,
                imgFile = imgFile,
                hasIdCardInfo = hasIdCardInfo,
                photoNo = photoNo,
                retDesc = retDesc
            });
        }
        /// <summary>
        /// DingTalk counterpart of DownloadFromWxServer. imgUrl is downloaded directly by
        /// _DownloadMediaFromDingServer, with no agent check, and the file is stored into the
        /// field. A failed download gives ret -1 with a fixed message.
        /// </summary>
        [HttpPost]
        public string DownloadFromDingServer()
        {
            string imgUrl = Request.Form["imgUrl"];
            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            StateManager.log.log(String.Format("to download {0}, rtfId:{1}, rowIndex:{2}", kk, rtfId, rowIndex));
            var st = CurrentConnState();
            object retVal;
            try
            {
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                string localPath = "";
                localPath = _DownloadMediaFromDingServer(imgUrl);

                if (localPath == "")
                {
                    retVal = new { ret = -1, retDesc = "download file failed" };
                    return JsonConvert.SerializeObject(retVal);
                }
                var fileName = System.IO.Path.GetFileNameWithoutExtension(localPath);
                if (fm.SetFile2Fld(localPath, rtfId, rowIndex))
                {
                    retVal = new { ret = 0, retDesc = fileName };
                }
                else
                {
                    retVal = new { ret = fm.ErrInfo.ErrNumber, retDesc = fm.ErrInfo.ErrDescription };
                }
                StateManager.log.log(JsonConvert.SerializeObject(retVal));
            }
            catch (Exception ex)
            {
                retVal = new { ret = -1, retDesc = ex.Message };
            }
            return JsonConvert.SerializeObject(retVal);

        }

        /// <summary>
        /// Saves imgUrl under a random .jpg name in the application root. It returns that path, or
        /// '' when WebUtility.DownloadFile reports any non-empty error text, which is logged with
        /// the URL.
        /// </summary>
        private string _DownloadMediaFromDingServer(string imgUrl)
        {
            string localPath = "";

            var fileName = Pubfunc.RandomNo() + ".jpg";
            localPath = System.Web.HttpRuntime.AppDomainAppPath + Path.DirectorySeparatorChar + fileName;
            string errInfo = WebUtility.DownloadFile(imgUrl, localPath);
            if (errInfo != "")
            {
                StateManager.log.log("faild:" + errInfo + "   url:" + imgUrl);
                return "";
            }

            return localPath;
        }


        /// <summary>
        /// Passes a scanned payload to the form for the given field and row and returns the form's
        /// JSON. No posted values are synced first, and an empty kk gives ret 2.
        /// </summary>
        [HttpPost]
        public string InterpretQRCode()
        {
            string kk = Request.Form["kk"];
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            string payload = Request.Form["payload"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            string retVal = "";
            string retDesc = "";
            if (string.IsNullOrEmpty(kk))
            {
                retDesc = "form key is empty";
                retVal = JsonConvert.SerializeObject(new { ret = 2, retDesc = retDesc });
                return retVal;
            }
            MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
            int realRttId = fm.RttIdOf(rtfId);
            if (realRttId == 0)
            {
                retVal = JsonConvert.SerializeObject(new { ret = 4, retDesc = fm.ErrInfo.ToString() });
            }

            retVal = fm.InterpretQRCode(payload, rtfId, rowIndex);
            return retVal;
        }


        /// <summary>
        /// Turns a link field into the JSON the form builds for opening it, using the posted x, y
        /// and width. OpenLink also fills funcEd with the linked function. If funcEd is set
        /// (neither '' nor '0') and HasFuncNotWithUser is false for it, the form's reply is
        /// replaced by ret -1 with the linkFuncDisabled text. An empty kk gives ret -1 here, not
        /// the ret 2 other actions use.
        /// </summary>
        [HttpPost]
        public string OpenLink()
        {
            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex"); ;
            int x = MbFormHelper._GetIntParaFromPost(Request.Form, "x");
            int y = MbFormHelper._GetIntParaFromPost(Request.Form, "y");
            int width = MbFormHelper._GetIntParaFromPost(Request.Form, "width");
            string retVal = "";
            string funcEd = "";
            string retDesc = "";
            if (string.IsNullOrEmpty(kk))
            {
                retDesc = "form key is empty";
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = retDesc });
                return retVal;
            }
            MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
            int realRttId = fm.RttIdOf(rtfId);
            MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, realRttId, rowIndex);
            retVal = fm.OpenLink(realRttId, rowIndex, width, x, y, ref funcEd);
            var st = CurrentConnState();

            if (!funcEd.Equals("") && !funcEd.Equals("0")
                && !MbFormHelper.HasFuncNotWithUser(funcEd, st))
            {
                retDesc = Resource.ResourceControl.LoadResString("ErrorInfo", "linkFuncDisabled");
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = retDesc });
                return retVal;
            }

            return retVal;
        }


        /// <summary>
        /// Syncs all posted values, then sends the current work item back. On an exception it
        /// returns ex.ToString(), so the stack trace is included.
        /// </summary>
        [HttpPost]
        public string BackWorkItem()
        {
            object retVal = new { ret = 0, retDesc = "" };
            try
            {
                string kk = Request.Form["kk"];

                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                MbFormHelper._SetFldValueWithFormValue(Request.Form, fm);
                if (!fm.BackWorkItem())
                {
                    retVal = new { ret = fm.ErrInfo.ErrNumber, retDesc = fm.ErrInfo.ToString() };
                }

            }
            catch (Exception ex)
            {
                retVal = new { ret = -1, retDesc = ex.ToString() };
            }
            return JsonConvert.SerializeObject(retVal);
        }

        /// <summary>
        /// Save action. _SaveForm does the work and fills the out values, and this method shapes
        /// them into JSON: ret 0 with the task list, prompt texts and a view URL, or m_err's number
        /// and text on failure.
        /// </summary>
        [HttpPost]
        public string SaveForm()
        {
            string errMsg;
            string rcId;
            string rtId;
            string wiId;
            string tasksJson;
            string promptNextMsg;
            bool promptNextSilent;
            string okDesc;
            string updId;
            string toDoArrJson = "";
            bool retVal = this._SaveForm(out errMsg, out rtId, out rcId, out wiId, out tasksJson, out promptNextMsg, out okDesc, out updId, out promptNextSilent);

            object result;
            if (retVal)
            {

                List<object> toDoArr;
                dynamic item;
                if (!String.IsNullOrEmpty(tasksJson))
                {
                    toDoArr = new List<object>();
                    // tasksJson is not JSON but pairs split on both '#' and '@', so 't1#A@t2#B'
                    // gives [{TId t1, TName A}, {TId t2, TName B}].
                    string[] tasks = tasksJson.Split(new char[] { '#', '@' });
                    for (int i = 0; i < tasks.Length; i += 2)
                    {
                        item = new { TId = tasks[i], TName = tasks[i + 1] };
                        toDoArr.Add(item);
                    }
                    toDoArrJson = JsonConvert.SerializeObject(toDoArr);
                }

                String viewUrl = "";
                // updId is 'rcId:wiId' and may be followed by ',' and more; only the part before
                // the first ',' is read, and it must contain ':'. With a wiId, the work item gives
                // its task and the task gives rtId. With an empty wiId, as in 'R1:', the case
                // repository gives rtId for R1.
                if (updId.Length > 0)
                {
                    String invId = "";
                    String[] rtIdAndBm = updId.Split(new char[] { ',' });
                    String[] updInfo = rtIdAndBm[0].Split(new char[] { ':' });
                    if (updInfo.Length > 0)
                    {
                        var st = CurrentConnState();
                        if (updInfo[1].Length > 0)
                        {
                            invId = updInfo[1];
                            WxWorkItemsRepository wxWorkItemsRepository = new WxWorkItemsRepository(st);
                            var localWi = wxWorkItemsRepository.GetOneByWiId(invId);
                            WfTaskRepository wfTaskRepository = new WfTaskRepository(st);
                            var wfTask = wfTaskRepository.GetOne(localWi.TId);
                            // The work-item URL also sets canUntreadWi=1 and canWatchWfProc=1,
                            // which ShowForm turns into true; both kinds open with s=2 and u=1.
                            viewUrl = @"/form/showForm/?rtId=" + wfTask.RtId + "&rcId=" + updInfo[0] + "&wiId=" + updInfo[1] + @"&s=2&u=1&canUntreadWi=1&canWatchWfProc=1";
                        }
                        else
                        {
                            invId = updInfo[0];
                            cRepCaseRepo repo = new cRepCaseRepo();
                            repo.Connect(st, "", "");
                            var repCase = repo.GetOne(invId);
                            viewUrl = @"/form/showForm/?rtId=" + repCase.RtId + "&rcId=" + updInfo[0] + @"&s=2&u=1";
                        }



                    }
                }
                // The names cross over: retDesc carries the form's OkDesc, while the key okDesc
                // carries PromptNextMsg.
                result = new
                {
                    ret = 0,
                    retDesc = okDesc,
                    toDoArr = toDoArrJson,
                    okDesc = promptNextMsg,
                    promptNextSilent = promptNextSilent,
                    viewUrl = viewUrl
                };




            }
            else
            {
                result = new
                {
                    ret = m_err.ErrNumber,
                    retDesc = m_err.ErrDescription,
                    toDoArr = toDoArrJson

                };
            }
            return JsonConvert.SerializeObject(result);
        }

        /// <summary>
        /// Saves uploaded files and attaches them to field rtfId at rowIndex. The field's base type
        /// decides the naming: BPic gets a random .jpg name in the app root, and BFile gets a
        /// random prefix plus the original file name in the system temp folder. A BVideo field is
        /// saved with its original name under &lt;kk&gt;/_&lt;rtfId&gt;_&lt;rowIndex&gt; below the
        /// app root and answers at once without SetFile2Fld. Only non-empty files are handled, and
        /// with several files the last one decides the reply.
        /// </summary>
        public JsonResult UploadFile()
        {
            StateManager.log.log("start uploadFile");
            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            HttpFileCollectionBase files = Request.Files;
            StateManager.log.log("file count:" + files.Count.ToString());

            bool retVal = false;
            string fileName = "";
            string retDesc = "";
            string rndFileName = "";
            string virtFilePath = "";
            CESEnum_BaseType bt1 = CESEnum_BaseType.String;
            CESEnum_SpecialBaseType sbt1 = CESEnum_SpecialBaseType.NotSpecial;

            foreach (string key in files.AllKeys)
            {
                if (files[key].ContentLength > 0)
                {
                    try
                    {
                        MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);



                        // The type comes from whichever table holds rtfId. bt1 and sbt1 are
                        // declared outside the file loop, so their values carry over between
                        // files.
                        foreach (var tb in fm.Tables.Values)
                        {
                            foreach(var rtf2 in tb.Flds().Where(x => x.RtfId == rtfId))
                            {
                                bt1 = rtf2.BaseType;
                                sbt1 = rtf2.SpecialBaseType;
                                bool isMulti = tb.MultiRecords;
                            }
                        }

                        // The random number is also returned as rndName, so the client gets the
                        // same name used for the stored file.
                        rndFileName = Pubfunc.RandomNo();
                        if (bt1 == CESEnum_BaseType.BPic)
                        {
                            virtFilePath = rndFileName + ".jpg";
                        }
                        else if (bt1 == CESEnum_BaseType.BFile)
                        {
                            virtFilePath = rndFileName + "_" + Path.GetFileName(files[key].FileName);
                        }

                        if (sbt1 == CESEnum_SpecialBaseType.BVideo)
                        {
                            // Example: kk 'k1', rtfId 7, rowIndex 0 and file a.mp4 give the app
                            // root, then 'k1/_7_0', then 'a.mp4'.
                            var customPath = kk + "/_" + rtfId + "_" + rowIndex;
                            var fileFullPath = System.Web.HttpRuntime.AppDomainAppPath + Path.DirectorySeparatorChar + customPath + Path.DirectorySeparatorChar + Path.GetFileName(files[key].FileName);
                            // A path that leaves the app root once normalised, for example through
                            // '..' in kk or the file name, is skipped with 'invalid file path'.
                            // That file's save is not attempted.
                            if (!_IsUnderFolder(fileFullPath, System.Web.HttpRuntime.AppDomainAppPath))
                            {
                                retDesc = "invalid file path";
                                continue;
                            }
                            if (!System.IO.Directory.Exists(Path.GetDirectoryName(fileFullPath)))
                            {
                                System.IO.Directory.CreateDirectory(Path.GetDirectoryName(fileFullPath));
                            }

                            Request.Files.Get(key).SaveAs(fileFullPath);
                            // The returned URL uses the app root and '/' separators, while the
                            // save used the physical path built above.
                            virtFilePath = WebUtility.GetAppRoot(Request) + "/" + customPath + "/" + Path.GetFileName(files[key].FileName);
                            return Json(new { success = true, fileDesc = virtFilePath, retDesc = "", rndName = Path.GetFileName(files[key].FileName) });
                        }


                        // BFile goes to the system temp folder and every other type goes to the
                        // app root.
                        var fileSpec = bt1 == CESEnum_BaseType.BFile
                            ? Path.Combine(Path.GetTempPath(), virtFilePath)
                            : System.Web.HttpRuntime.AppDomainAppPath + Path.DirectorySeparatorChar + virtFilePath;
                        Request.Files.Get(key).SaveAs(fileSpec);
                        retVal = true;

                        if (bt1 == CESEnum_BaseType.BPic)
                        {
                            fileName = WebUtility.GetAppRoot(Request) + Path.DirectorySeparatorChar +
                                virtFilePath;
                        }
                        else if (bt1 == CESEnum_BaseType.BFile)
                        {
                            fileName = Path.GetFileName(files[key].FileName);
                        }

                        // SetFile2Fld attaches the saved file, and its failure turns success back
                        // to false with the form's error text.
                        if (!fm.SetFile2Fld(fileSpec, rtfId, rowIndex))
                        {
                            retVal = false;
                            retDesc = fm.ErrInfo.ErrDescription;
                        }
                    }
                    catch (Exception ex)
                    {
                        retDesc = ex.Message;
                    }
                }
            }
            return Json(new { success = retVal, fileDesc = fileName, retDesc = retDesc, rndName = rndFileName });

        }
        /// <summary>
        /// Both paths are made absolute, and the root gets exactly one trailing separator. So
        /// 'C:\app' matches 'C:\app\x' but not 'C:\app2\x'. The comparison ignores case.
        /// </summary>
        internal static bool _IsUnderFolder(string path, string folder)
        {
            string root = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Reattaches the existing picture picNo under a new random name through UpdatePicFld.
        /// fileUrl is built from /FileSpace/_temp/, that name and the extension UpdatePicFld
        /// reports, and success is false with the form's error if UpdatePicFld fails.
        /// </summary>
        public JsonResult UpdateFile()
        {
            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            string picNo = Request.Form["picNo"];

            bool retVal = true;
            string rndFileName = Pubfunc.RandomNo();
            string fileType = "";
            string retDesc = "";

            MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
            if (!UpdatePicFld(fm, picNo, rtfId, rowIndex, rndFileName, ref fileType))
            {
                retVal = false;
                retDesc = fm.ErrInfo.ErrDescription;
            }
            return Json(new { success = retVal, fileDesc = retDesc, fileUrl = "/FileSpace/_temp/" + rndFileName + fileType, rndName = rndFileName });

        }
        /// <summary>
        /// Reads the cloud id and key from the settings. If either is empty it returns an
        /// IdCardInfo with only Error set; otherwise it returns the helper's OCR result for the
        /// requested side, using the ap-beijing region and the app root URL.
        /// </summary>
        private IdCardInfo _IdCardOcr(string imgPath, string frontOrBack)
        {
            StateManager.log.log("in idCardOcr");

            IdCardInfo retObj = new IdCardInfo();
            ESHomeRepo repo = new ESHomeRepo();
            var st = CurrentConnState();
            repo.Connect(st, "", "");
            var setting = repo.GetOne(true);
            if (setting.TencentCloudId == "" || setting.TencentCloudKey == "")
            {
                retObj.Error = "sys param tencentCloud id or key is null";
                return retObj;
            }
            TencentCloudHelper tencent = new TencentCloudHelper(setting.TencentCloudId, setting.TencentCloudKey, "ap-beijing");
            retObj = tencent.TXSDK_IDCardOCR(imgPath, frontOrBack, WebUtility.GetAppRoot(Request));

            return retObj;
        }

        /// <summary>
        /// Saves each non-empty upload as a random .jpg in the app root and runs it through
        /// _ProcessIDCardImg. success becomes true once processing returns without throwing, even
        /// when retDesc then holds an OCR error or warning.
        /// </summary>
        public JsonResult UploadIdCard()
        {
            StateManager.log.log("start uploadIdCard");

            HttpFileCollectionBase files = Request.Files;
            StateManager.log.log("file count:" + files.Count.ToString());

            string kk = Request.Form["kk"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            string fileName = "";
            string rndFileName = "";
            string fileSpec = "";
            string retDesc = "";
            bool retVal = false;
            string photoUrl = "";
            int hasIdCardInfo = 0;
            string photoNo = "";
            foreach (string key in files.AllKeys)
            {
                if (files[key].ContentLength > 0)
                {
                    try
                    {
                        rndFileName = Pubfunc.RandomNo() + ".jpg";
                        fileSpec = System.Web.HttpRuntime.AppDomainAppPath + Path.DirectorySeparatorChar + rndFileName;
                        Request.Files.Get(key).SaveAs(fileSpec);
                        fileName = this._ProcessIDCardImg(fileSpec, kk, rtfId, rowIndex, ref photoUrl, ref hasIdCardInfo, ref photoNo, ref retDesc);
                        retVal = true;


                    }
                    catch (Exception ex)
                    {
                        retDesc = ex.Message;
                    }
                }
            }

            return Json(new
            {
                success = retVal,
                fileDesc = fileName,
                photoUrl = photoUrl,
                hasIDCardInfo = hasIdCardInfo,
                photoNo = photoNo,
                retDesc = retDesc
            });

        }

        /// <summary>
        /// Runs front-side OCR. An Error or a non-empty WarnInfos stops with '' and that text in
        /// error. Otherwise it builds one comma-separated string: name, sex, nation, birth,
        /// address, id number, the validity part, authority, '-', photo path. It hands the string
        /// to fm.SetIdCardInfo, which sets photoRtfId and whose return becomes the result. photoUrl
        /// and photoNo are taken from the OCR result.
        /// </summary>
        private string _ProcessIDCardImg(string fileSpec, string kk, int rtfId, int rowIndex, ref string photoUrl, ref int photoRtfId, ref string photoNo, ref string error)
        {


            IdCardInfo idCard = new IdCardInfo();
            idCard = _IdCardOcr(fileSpec, "Front");
            if (idCard.Error != null)
            {
                error = idCard.Error;
                return "";
            }
            if (idCard.WarnInfos != "")
            {
                error = idCard.WarnInfos;
                return "";
            }
            string fileName = idCard.Name;
            fileName = fileName + "," + idCard.Sex;
            fileName = fileName + "," + idCard.Nation;
            fileName = fileName + "," + idCard.Birth;
            fileName = fileName + "," + idCard.Address;
            fileName = fileName + "," + idCard.IdNum;
            // A validity 'X-Y' becomes 'X,-,Y', three parts. No validity gives '-,-', two parts,
            // so the total field count differs by one between the cases. A validity without '-'
            // would make index [1] fail.
            if (idCard.ValidDate != "")
            {
                fileName = fileName + "," + idCard.ValidDate.Split('-')[0];
                fileName = fileName + ",-," + idCard.ValidDate.Split('-')[1];
            }
            else
            {
                fileName += ",-";
                fileName += ",-";
            }
            fileName = fileName + "," + idCard.Authority;
            fileName += ",-";
            fileName = fileName + "," + idCard.PhotoPath;
            photoUrl = idCard.PhotoUrl;
            photoNo = idCard.PhotoNo;

            MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
            fm.RttIdOf(rtfId);

            return fm.SetIdCardInfo(fileName, rtfId, ref photoRtfId, rowIndex);
        }
        /// <summary>
        /// location and key are inserted into the regeo query as posted. The service's JSON is
        /// parsed and re-serialized, so a reply that is not a JSON object throws into the catch. An
        /// empty response returns ret 1 with m_err's text.
        /// </summary>
        [HttpPost]
        /// <summary>
        /// 逆向地址解析
        /// </summary>
        /// <returns></returns>
        public string SearchAddress()
        {
            string location = Request.Form["location"];
            string key = Request.Form["key"];
            try
            {
                string url = $@"https://restapi.amap.com/v3/geocode/regeo?location={location}&key={key}";
                string response = WebUtility.GetData(ref m_err, url);
                if (String.IsNullOrEmpty(response))
                {
                    return JsonConvert.SerializeObject(new { ret = 1, retDesc = m_err.ErrDescription });
                }
                else
                {
                    var rj = Newtonsoft.Json.Linq.JObject.Parse(response);
                    return JsonConvert.SerializeObject(rj);

                }
            }
            catch (Exception ex)
            {
                return JsonConvert.SerializeObject(new { ret = 1, retDesc = ex.Message });
            }
        }
        /// <summary>
        /// The posted coordsys value is sent as the locations parameter, with coordsys fixed to gps
        /// and output to json. Errors are handled as in SearchAddress.
        /// </summary>
        [HttpPost]
        /// <summary>
        /// 将GPS坐标转换为高德坐标
        /// </summary>
        /// <returns></returns>
        public string TranslateGPS()
        {
            string coordsys = Request.Form["coordsys"];
            string key = Request.Form["key"];
            string output = "json";
            try
            {
                string url = $@"https://restapi.amap.com/v3/assistant/coordinate/convert?" +
                $@"locations={coordsys}&coordsys=gps&output={output}&key={key}";
                string response = WebUtility.GetData(ref m_err, url);
                if (String.IsNullOrEmpty(response))
                {
                    return JsonConvert.SerializeObject(new { ret = 1, retDesc = m_err.ErrDescription });
                }
                else
                {
                    var rj = Newtonsoft.Json.Linq.JObject.Parse(response);
                    return JsonConvert.SerializeObject(rj);

                }
            }
            catch (Exception ex)
            {
                return JsonConvert.SerializeObject(new { ret = 1, retDesc = ex.Message });
            }
        }

        /// <summary>
        /// GetPicsToLocal fetches picture picNo into /FileSpace/_temp/. If it arrived, the file is
        /// copied to newNo plus its extension, fileType is set to that extension, and the copy is
        /// attached with SetFile2Fld, whose result is returned. If it did not arrive, nothing is
        /// copied: the field's current source decides, giving false when it is empty and true with
        /// fileType from its extension.
        /// </summary>
        private bool UpdatePicFld(MbForm fm, string picNo,
          int rtfId, int rowIndex, string newNo, ref string fileType)
        {

            var st = CurrentConnState();
            ESCasePic pic = new ESCasePic();
            pic.Connect(st, "", thisConn.localDBKey);
            string fileStoreFolder = Server.MapPath("/FileSpace/_temp/");
            var picsToLocal = pic.GetPicsToLocal(picNo, fileStoreFolder);
            if (picsToLocal.ContainsKey(picNo))
            {
                fileType = Path.GetExtension(picsToLocal[picNo]);
                // File.Copy without overwrite throws if a file with the new name already exists;
                // that exception reaches the caller.
                System.IO.File.Copy(picsToLocal[picNo], fileStoreFolder + newNo + fileType);
                fileStoreFolder = fileStoreFolder + newNo + fileType;

                return fm.SetFile2Fld(fileStoreFolder, rtfId, rowIndex);
            }
            newNo = picNo;
            fileStoreFolder = fm.GetFldSource(rtfId, rowIndex);
            if (String.IsNullOrEmpty(fileStoreFolder))
            {
                return false;
            }
            fileType = Path.GetExtension(fileStoreFolder);
            return true;
        }
        /// <summary>
        /// Removes row rowIndex from the table of rtfId and returns the form's JSON. No values are
        /// synced first, so unsent edits in other fields are not applied.
        /// </summary>
        [HttpPost]
        public string RemoveRow()
        {
            string retVal = "";
            try
            {
                string kk = Request.Form["kk"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                retVal = fm.RemoveRow(rtfId, rowIndex);
                return retVal;
            }
            catch (Exception ex)
            {
                retVal = JsonConvert.SerializeObject(new { ret = -1, retDesc = ex.Message });
                return retVal;
            }

        }

        /// <summary>
        /// Saves the session form as a temporary work item through _SaveTempWi. The reply is ret 0,
        /// or ret 1 with the error text on failure.
        /// </summary>
        [HttpPost]
        public string SaveTempWi()
        {
            string errMsg = "";
            string kk = "";
            object result;

            if (_SaveTempWi(out errMsg, out kk))
            {
                result = new { ret = 0, retDesc = "" };
            }
            else
            {
                result = new { ret = 1, retDesc = errMsg };
            }
            return JsonConvert.SerializeObject(result);

        }
        [HttpPost]
        public string GetUserList(string type, string cls, int position)
        {
            string userDesc = "";
            string deptInfo = "";
            string userDefs;
            bool retVal = this._GetUserList(type, cls, position, out deptInfo, out userDefs);
            object result;
            if (retVal)
            {

                if (!String.IsNullOrEmpty(deptInfo))
                {
                    List<object> ret2 = new List<object>();
                    string[] userDefss = deptInfo.Split(new char[] { ',', '&' });
                    for (int i = 0; i < userDefss.Length; i += 2)
                    {
                        var retItem = new { id = userDefss[i], userNo = userDefss[i + 1] };
                        ret2.Add(retItem);
                    }

                    userDesc = JsonConvert.SerializeObject(ret2);
                }
                result = new { ret = 0, retDesc = "", userInfo = userDesc };

            }
            else
            {

                result = new { ret = m_err.ErrNumber, retDesc = m_err.ErrDescription, toDoArr = userDesc };
            }
            return JsonConvert.SerializeObject(result);
        }
        /// <summary>
        /// Syncs all posted values, then copies each posted per-row value of every multi-record
        /// table before calling fm.Save with pubDataSessionKeys and the flattened location. On
        /// success the form's non-empty task info, update id, prompt and ok texts are copied out,
        /// plus PromptNextSilent. A failure or exception puts the error in m_err and logs it.
        /// </summary>
        private bool _SaveForm(out string errMsg, out string rtId, out string rcId,
            out string wiId, out string tasksInfo, out string promptNextMsg,
            out string okDesc, out string updId, out bool promptNextSilent)
        {
            errMsg = "";
            rcId = "";
            rtId = "";
            wiId = "";
            tasksInfo = "";
            promptNextMsg = "";
            okDesc = "";
            updId = "";
            promptNextSilent = false;
            try
            {
                string kk = Request.Form["kk"];
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                rtId = fm.MbFormProp.RtId;
                rcId = fm.MbFormProp.RcId;
                wiId = fm.MbFormProp.WiId;

                string saveoLocationInfo = Request.Form["saveoLocationInfo"];
                // The parsed location must be a Hashtable; otherwise the cast throws and the save
                // reports an exception through the catch.
                Hashtable location = (Hashtable)ESWeb10.ESWeb10.JsonTools.JSONto(saveoLocationInfo);
                string slocationInfo = _locationHashToString(location);

                MbFormHelper._SetFldValueWithFormValue(Request.Form, fm);
                foreach (var tb in fm.Tables.Values.Where(x => x.MultiRecords))
                {
                    if (Request.Form.AllKeys.Contains("rowCount" + tb.RttId.ToString()))
                    {
                        // A table is walked only when rowCount<rttId> was posted. Rows 0 through
                        // rowCount are visited inclusive, so rowCount 2 visits rows 0, 1 and 2.
                        int rowCount = Int32.Parse(Request.Form["rowCount" + tb.RttId.ToString()]);
                        for (int i = 0; i <= rowCount; i++)
                        {
                            foreach (RtFld rtf in tb.Flds())
                            {
                                var idTag1 = "rtfId" + rtf.RtfId.ToString() + "_" + (i).ToString();
                                // An editable dropdown posts its value under a '_2' suffix, so
                                // field 12 in row 3 is read from rtfId12_3_2 and a read-only one
                                // from rtfId12_3.
                                if (rtf.UiProp.InputDsType == CESEnum_InputDsType.dropdown && !rtf.UiProp.Readonly)
                                {
                                    idTag1 = idTag1 + "_2";
                                }
                                if (Request.Form.AllKeys.Contains(idTag1))
                                {
                                    var value1 = Request.Form[idTag1];

                                    tb.SetFldValue(value1, rtf.RtfId, i, "");

                                }
                            }
                        }

                    }
                }



                var pubDataSessionKeys = Request.Form["pubDataSessionKeys"];

                if (!fm.Save(pubDataSessionKeys, slocationInfo))
                {
                    errMsg = fm.ErrInfo.ToString();
                    StateManager.log.log(errMsg);
                    m_err.SetError(errMsg, CESEnum_ErrType.System);
                    return false;
                }
                if (!String.IsNullOrEmpty(fm.TasksInfo))
                {
                    tasksInfo = fm.TasksInfo;
                }
                if (!String.IsNullOrEmpty(fm.UpdId))
                {
                    updId = fm.UpdId;
                }
                if (!String.IsNullOrEmpty(fm.PromptNextMsg))
                {
                    promptNextMsg = fm.PromptNextMsg;
                }
                if (!String.IsNullOrEmpty(fm.OkDesc))
                {
                    okDesc = fm.OkDesc;
                }
                promptNextSilent = fm.PromptNextSilent;

                return true;
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.Exception);
                errMsg = ex.ToString();
                StateManager.log.log("exception:" + errMsg);
                return false;
            }
        }

        /// <summary>
        /// Fills the ViewBag for the form view. WeChat or DingTalk JS-API config is built only when
        /// the form reports it needs device access and an agent id is set; DingTalk also needs
        /// feature 4 or more. The app root and the user-agent flags are always set. WxConfig is
        /// reset to '' first so the view always finds it, but DingConfig is set only when used.
        /// </summary>
        private void AddJsConfgOnForm(CESTypeConnState st, MbForm fm)
        {

            ViewBag.WxConfig = "";
            bool needDeviceAccess = fm.NeedDeviceAccess();
            if (st.clientInfo.wxAgentId != 0)
            {
                if (needDeviceAccess)
                {
                    ViewBag.WxConfig = _GetWxConfigInfo(st.clientInfo.wxAgentId, Request.Url.ToString());
                }
            }
            if (LoginInfo.feature >= 4)
            {
                if (st.clientInfo.dingAgentId != 0)
                {
                    if (needDeviceAccess)
                    {
                        ViewBag.DingConfig = _GetDingConfigInfo((int)st.clientInfo.dingAgentId, Request.Url.ToString());
                    }
                }
            }

            ViewBag.web_url = WebUtility.GetAppRoot(Request);
            ViewBag.NeedDeviceAccess = needDeviceAccess;
            ViewBag.IsWx = Request.UserAgent != null && Request.UserAgent.Contains("MicroMessenger");
            ViewBag.IsDing = Request.UserAgent != null && Request.UserAgent.Contains("DingTalk");
            ViewBag.IsIOS = Request.UserAgent != null && Request.UserAgent.Contains("iPhone OS");
            ViewBag.IsIPad = Request.UserAgent != null && Request.UserAgent.Contains("iPad");
            ViewBag.IsAndroid = Request.UserAgent != null && Request.UserAgent.Contains("Android") && Request.UserAgent.Contains("Mobile");
            ViewBag.IsLegacyClient = Request.UserAgent != null && Request.UserAgent.Contains("Windows NT 5.1");


        }
        /// <summary>
        /// Returns '' for agent 0 or when no helper can be created, and the helper's error text is
        /// dropped. Otherwise it returns the helper's JS-API signature for url.
        /// </summary>
        private string _GetWxConfigInfo(int agentId, string url)
        {
            string retVal = "";
            if (agentId != 0)
            {
                string errInfo = "";
                var wxHelper = StateManager.GetWxHelper(agentId, ref errInfo);
                if (wxHelper != null)
                {
                    retVal = wxHelper.GetJsApiSignature(url);

                }
            }
            return retVal;
        }
        /// <summary>
        /// DingTalk version of _GetWxConfigInfo with the same empty-string rules.
        /// </summary>
        private string _GetDingConfigInfo(int agentId, string url)
        {
            string retVal = "";
            if (agentId != 0)
            {
                string errInfo = "";
                var dingHelper = StateManager.GetDingHelper(agentId, ref errInfo);
                if (dingHelper != null)
                {
                    retVal = dingHelper.GetJsApiSignature(url);

                }
            }
            return retVal;
        }
        /// <summary>
        /// Syncs values exactly as _SaveForm does, including the rowCount loop and the '_2'
        /// dropdown keys, but calls SaveTempWi with only the location string. Its out rtId is
        /// received as kk by SaveTempWi.
        /// </summary>
        private bool _SaveTempWi(out string errMsg, out string rtId)
        {
            errMsg = "";
            rtId = "";
            try
            {
                string kk = Request.Form["kk"];
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                rtId = fm.MbFormProp.RtId;


                string saveoLocationInfo = Request.Form["saveoLocationInfo"];
                Hashtable location = (Hashtable)ESWeb10.ESWeb10.JsonTools.JSONto(saveoLocationInfo);
                string slocationInfo = _locationHashToString(location);

                MbFormHelper._SetFldValueWithFormValue(Request.Form, fm);

                foreach (var tb in fm.Tables.Values.Where(x => x.MultiRecords))
                {
                    if (Request.Form.AllKeys.Contains("rowCount" + tb.RttId.ToString()))
                    {
                        int rowCount = Int32.Parse(Request.Form["rowCount" + tb.RttId.ToString()]);
                        for (int i = 0; i <= rowCount; i++)
                        {
                            foreach (RtFld rtf in tb.Flds())
                            {
                                var idTag1 = "rtfId" + rtf.RtfId.ToString() + "_" + (i).ToString();
                                if (rtf.UiProp.InputDsType == CESEnum_InputDsType.dropdown && !rtf.UiProp.Readonly)
                                {
                                    idTag1 = idTag1 + "_2";
                                }
                                if (Request.Form.AllKeys.Contains(idTag1))
                                {
                                    var value1 = Request.Form[idTag1];

                                    tb.SetFldValue(value1, rtf.RtfId, i, "");

                                }
                            }
                        }
                    }
                }



                if (!fm.SaveTempWi(slocationInfo))
                {
                    errMsg = fm.ErrInfo.ToString();
                    StateManager.log.log(errMsg);
                    m_err.SetError(errMsg, CESEnum_ErrType.System);
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.Exception);
                errMsg = ex.ToString();
                StateManager.log.log("SaveTempWi exception:" + errMsg);
                return false;
            }
        }

        /// <summary>
        /// Queries the session form twice: 'dept' for users and departments, then 'role' for roles.
        /// A key missing from either Hashtable yields null, whose ToString throws, so the method
        /// ends in the catch with m_err set.
        /// </summary>
        private bool _GetAllUsersInfo(int position, out string userInfos, out string deptInfos, out string roleInfos)
        {
            var errStr = "";
            userInfos = "";
            deptInfos = "";
            roleInfos = "";
            Hashtable ret = new Hashtable();
            try
            {
                string kk = Request.Form["kk"];
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                ret = fm.GetUserList("dept", "", position);
                userInfos = ret["userInfo"].ToString();
                deptInfos = ret["deptInfo"].ToString();
                ret = fm.GetUserList("role", "", position);
                roleInfos = ret["roleInfo"].ToString();
                return true;
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.Exception);
                errStr = ex.ToString();
                StateManager.log.log("GetUserList exception:" + errStr);
                return false;
            }
        }
        /// <summary>
        /// Returns the userInfo and classInfo entries of fm.GetUserList for the given type, cls and
        /// position. A missing entry throws and is reported through m_err.
        /// </summary>
        private bool _GetUserList(string type, string cls, int position, out string userInfos, out string classInfos)
        {
            var errStr = "";
            userInfos = "";
            classInfos = "";
            Hashtable ret = new Hashtable();
            try
            {
                string kk = Request.Form["kk"];
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
                ret = fm.GetUserList(type, cls, position);
                userInfos = ret["userInfo"].ToString();
                classInfos = ret["classInfo"].ToString();
                return true;
            }
            catch (Exception ex)
            {
                m_err.SetError(ex, -1, CESEnum_ErrType.Exception);
                errStr = ex.ToString();
                StateManager.log.log("exception:" + errStr);
                return false;
            }
        }
        /// <summary>
        /// Turns the Hashtable into key=value pairs joined by '&amp;', so {lat:1, lng:2} gives
        /// 'lat=1&amp;lng=2'. The order is the Hashtable's enumeration order, not insertion order.
        /// An empty table gives ''. Values are not URL-encoded.
        /// </summary>
        private string _locationHashToString(Hashtable location)
        {
            if (0 == location.Count)
                return "";

            System.Collections.IEnumerator myEnumerator = location.GetEnumerator();//定义循环特定的接口
            string myKeys;
            string OneVal;
            string locationInfo = "";
            int i = 0;
            while (myEnumerator.MoveNext())//如果没有超过枚举的范围那么继续进行
            {
                DictionaryEntry de = (DictionaryEntry)myEnumerator.Current;
                myKeys = de.Key.ToString();
                OneVal = myKeys + "=" + location[myKeys].ToString();
                if (locationInfo == "")
                {
                    locationInfo = OneVal;
                }
                else
                {
                    locationInfo = locationInfo + "&" + OneVal;
                }
                i++;
            }
            return locationInfo;
        }
        /// <summary>
        /// Lists the entries of a zip stored in a field and unpacks it beside itself into a folder
        /// named after the field value. A local source file is first copied into ~/FileSpace/_temp,
        /// overwriting any file of that name, so MapPath can resolve it. No source gives an empty
        /// list. Success returns the entry names with the folder, and an extraction error returns
        /// ret false with the message.
        /// </summary>
        public JsonResult GetMultiFiles(string kk, int rtfId, int rowIndex)
        {
            MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext.ApplicationInstance.Context, MySession);
            string fileDesc = fm.GetFldSource(rtfId, rowIndex);
            string fileValue = fm.FldValue(rtfId, rowIndex);
            if (String.IsNullOrEmpty(fileDesc))
            {
                return Json(new { ret = true, fileList = new List<string>() });
            }
            if (!fileDesc.StartsWith("http"))
            {
                System.IO.File.Copy(fileDesc, Server.MapPath(@"~//FileSpace//_temp//" + Path.GetFileName(fileDesc)), true);
                fileDesc = @"~/FileSpace/_temp/" + Path.GetFileName(fileDesc);
            }

            var filePath = Server.MapPath(fileDesc);
            List<string> ret = new List<string>();
            var target = Path.GetDirectoryName(fileDesc) + @"/" + fileValue;
            try
            {
                ICSharpCode.SharpZipLib.Zip.FastZip fz = new ICSharpCode.SharpZipLib.Zip.FastZip();
                // Extraction comes before listing, so the client can open the entries from
                // <temp>/<fileValue>/ once the names arrive.
                fz.ExtractZip(filePath, Path.GetDirectoryName(filePath) + "//" + fileValue + "//", "");

                var zipFile = new ICSharpCode.SharpZipLib.Zip.ZipFile(filePath);
                for (int i = 0; i < zipFile.Count; i++)
                {
                    ret.Add(zipFile[i].Name);
                }
                zipFile.Close();
                return Json(new { ret = true, folder = fileValue, fileList = ret });

            }
            catch (Exception ex)
            {
                return Json(new { ret = false, retDesc = ex.Message });
            }
        }

        /// <summary>
        /// Always answers ret true and reads no state.
        /// </summary>
        public JsonResult Online()
        {
            return Json(new { ret = true });
        }
    }
}
