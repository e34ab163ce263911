/*
 * Serves the MVC pages and AJAX posts behind a session-held case form. A page action (NewForm or
 * ShowForm) builds an MbForm, registers it under its key kk with StateManager.AddForm in the
 * user's session, and renders an MbFormViewModel chosen through a scenario lookup. Later posts
 * send that key back; most look the form up again with MbFormHelper._GetCurrentFm, copy the posted
 * field values into it with _SetFldValueWithFormValue, then hand the work to one MbForm method and
 * return its JSON. Failures reach the client either as JSON with ErrNumber and ErrDescription (-1
 * for caught exceptions) or as an Error view built from m_err. CloseForm removes the session
 * entry, so a key only works between opening and closing. The file, picture, ID-card and location
 * actions write into folders under the application root or the login work directory.
 */
using ESReg;
using ObmeNix.ESSys;
using ObmeNix.Helpers;
using ObmeNix.Models;
using ObmeNix.ViewModel;

using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;

using static ObmeNix.Models.WebMisc;

namespace ObmeNix.Controllers
{
    /// <summary>
    /// Declares no fields of its own. Per-user form state lives in the session through MySession
    /// and StateManager, while thisConn, m_err, m_err_KK_IS_EMPTY, CurrentConnState and ShowError
    /// come from outside this class (the base controller or the statically imported WebMisc).
    /// </summary>
    public class FormController : _BaseController
    {
        public FormController() : base(false)
        {
        }

        [HttpPost]
        public string SearchFilter()
        {
            // Parks the posted filter in the session for FormList, which reads it once and then
            // clears it. This action returns ErrNumber 0 whatever was posted.
            HttpContext.Session[SessionConsts.SEARCH_FILTER] = Request.Form[SessionConsts.FILTER];
            string s = JsonConvert.SerializeObject(new { ErrNumber = 0, ErrDescription = "" });
            return s;
        }
        public ActionResult FormList(string rtId, string rtName = "",
            int pageNo = 1, string filter = "")
        {
            ViewBag.FrmCoreStutasMessage = true;
            // A filter parked by SearchFilter overrides the filter argument and is set to null
            // right away, so it applies to exactly one list request. A later request without a new
            // SearchFilter post falls back to the query filter.
            if (HttpContext.Session[SessionConsts.SEARCH_FILTER] != null)
            {
                filter = HttpContext.Session[SessionConsts.SEARCH_FILTER].ToString();
                HttpContext.Session[SessionConsts.SEARCH_FILTER] = null;
            }

            var st = CurrentConnState();
            // An assigned value of 0 means no usable connection state; the error view is then
            // built from whatever m_err holds.
            if (st.assigned == 0)
                return ShowError(m_err);

            //2、转后台数据到ViewModel
            var lm = new MbFormList(rtId, thisConn);
            if (lm == null)
            {
                SetErrorIntoViewBag(lm.ErrInfo);
                return View("Error", m_err);
            }


            // On a paging failure the FormList view gets the error object as its model instead of
            // the list model, and FrmCoreStutasMessage is changed from true to the error text. The
            // view therefore has to handle both model types.
            if (!lm.GetPage(pageNo, filter))
            {
                ViewBag.FrmCoreStutasMessage = lm.ErrInfo.ToString();

                return View("FormList", lm.ErrInfo);
            }

            // The filter is stored only after a successful GetPage, so the view can echo the
            // filter that produced the rows.
            lm.filter = filter;

            //3、获取视图布局
            lm.GetLayout();

            // Default ViewBag flags for the full list page; GetPageOfFormList sets Buttons1 to
            // true before rendering its partial.
            ViewBag.Buttons1 = false;
            ViewBag.ListViewXml = "";
            ViewBag.ListSubGridXml = "";
            ViewBag.Buttons2 = false;
            // A null user agent counts as non-mobile; any agent containing "Mobile" counts as
            // mobile.
            ViewBag.IsMobileAgent = Request.UserAgent != null && Request.UserAgent.Contains("Mobile");



            //4、绑定到View
            return View(lm);
        }

        /// <summary>
        /// Paging endpoint for the list. It returns JSON holding ErrNumber, PageIndex, ItemCount
        /// and PageContent, the trimmed HTML of the _FormListContent partial. Unlike FormList it
        /// ignores any filter parked in the session and takes the filter only from its argument.
        /// </summary>
        public string GetPageOfFormList(string rtId, int pageNo, string filter = "")
        {
            // Set before the partial is rendered so that _FormListContent sees Buttons1 as true.
            ViewBag.Buttons1 = true;
            var jsonData = new Dictionary<string, object>();
            try
            {
                var st = CurrentConnState();

                var lm = new MbFormList(rtId, thisConn);
                jsonData.Add("ErrNumber", 0);
                if (lm == null)
                {
                    jsonData["ErrNumber"] = m_err.ErrNumber;
                    jsonData.Add("ErrDescription", m_err.ErrDescription);
                }

                // A failed GetPage only records ErrNumber and ErrDescription. Execution goes on,
                // so PageIndex, ItemCount and PageContent are still added and rendered from the
                // same model.
                if (!lm.GetPage(pageNo, filter))
                {
                    jsonData["ErrNumber"] = lm.ErrInfo.ErrNumber;
                    jsonData.Add("ErrDescription", lm.ErrInfo.ErrDescription);
                }
                lm.GetLayout();
                jsonData.Add("PageIndex", pageNo);
                jsonData.Add("ItemCount", lm.ItemCount);
                // Renders the partial to a string inside this controller's context, so the ViewBag
                // values set above reach it.
                jsonData.Add("PageContent", JsonHelper.RenderPartialView(this, "_FormListContent", lm).Trim());
            }
            catch (System.Exception ex)
            {
                // Any exception throws away the keys gathered so far. The client then gets only
                // ErrNumber -1 and the message followed by the stack trace.
                jsonData = new Dictionary<string, object>();
                jsonData.Add("ErrNumber", -1);
                jsonData.Add("ErrDescription", ex.Message + ex.StackTrace);
            }

            return JsonConvert.SerializeObject(jsonData);
        }
        /// <summary>
        /// Permission gate shared by NewForm and ShowForm. It looks up the function linked to rtId;
        /// if none is found or it is disabled, it loads the NOAUTH_OF_CASE text into m_err and
        /// returns false, and callers then answer with ShowError(m_err).
        /// </summary>
        bool CheckFuncEnable(string rtId)
        {
            var st = CurrentConnState();
            var funcRepo = new MbFuncInfoRepository(st);
            var func = funcRepo.GetFuncInfoByLinkId(rtId);
            if (func == null || !func.Enable)
            {
                m_err.SetError(ObmeNix.Resource.ResourceControl.LoadResString(ResStrConst.NOAUTH_OF_CASE));
                return false;
            }
            return true;
        }

        /**
         * 新建Case
         * lastKK:上次处理的Case的Key
         * 
         * */

        public ActionResult NewForm(string rtId, string lastKK = "", string dftRtId = "", int hasTransData = 0, int directFill = 0, string db = "")
        {
            // Steps run in a fixed order: relogin handling, connection state, the function-enabled
            // gate, the per-user create right, and only then construction of the form. When the
            // first gate fails, the previous case named by lastKK is closed before the error page
            // is shown, so its session entry does not linger.
            this.ReloginOnIESWeb3();
            var st = CurrentConnState();
            if (st.assigned == 0 || !CheckFuncEnable(rtId))
            {
                if (!string.IsNullOrEmpty(lastKK))
                {
                    this.CloseForm(lastKK);
                }
                return ShowError(m_err);
            }
            // This denial builds its own error with NeedRelogin set. Unlike the gate above, it
            // does not close lastKK.
            if (!ESWeb10.ESWeb10.IESWebCore.GetInstance().UserCanNewCase(st, rtId, st.loginInfo.userId))
            {
                var err = new CESError();
                err.SetError(ObmeNix.Resource.ResourceControl.LoadResString("NOAUTH_OF_CASE"));
                err.NeedRelogin = true;
                return ShowError(err);
            }

            var m = new MbForm(rtId, thisConn, System.Web.HttpContext.Current);
            if (m != null)
            {
                // The flags passed to NewCase come from MbFormHelper.HasFunc and from
                // hasTransData, where only the value 1 counts as true. On failure the error is
                // copied into m_err and control falls through to the closing block at the end of
                // the method.
                if (!m.NewCase(MbFormHelper.HasFunc(rtId, st), hasTransData == 1))
                {
                    ViewBag.FrmCoreStutasMessage = m.ErrInfo.ToString();

                    m_err.SetError(m.ErrInfo.ErrNumber, m.ErrInfo.ErrDescription);
                }
                else
                {
                    //检查上一个项目是否已关闭
                    if (!string.IsNullOrEmpty(lastKK))
                    {
                        // On the success path underscores in lastKK become spaces before the
                        // previous case is closed. For example, "a_b" closes key "a b". The
                        // failure paths close lastKK unchanged.
                        lastKK = lastKK.Replace('_', ' ');
                        this.CloseForm(lastKK);
                    }
                    MbFuncInfoRepository funcRepo = new MbFuncInfoRepository(st);
                    MbFuncInfo func = funcRepo.GetFuncInfoByLinkId(rtId);
                    // DirectFill is copied from the function record only when the caller asked for
                    // it with directFill=1 and the record exists. Otherwise the form keeps its own
                    // value.
                    if (func != null && directFill == 1)
                    {
                        m.MbFormProp.DirectFill = func.DirectFill;
                    }
                    m.MbFormProp.DftRtId = dftRtId;

                    int rttId = 0;
                    string fileSpec = "";
                    // Query keys of the form F<number> prefill fields. For example, ?F12=abc calls
                    // FldChanged("abc", 12, 0), so field 12 in row 0 gets "abc". Keys whose tail
                    // is not an integer, such as "Filter", are skipped by TryParse.
                    foreach (string key in Request.QueryString.AllKeys)
                    {
                        if (key[0] == 'F' && int.TryParse(key.Substring(1), out rttId))
                        {
                            fileSpec = Request.QueryString[key];
                            m.FldChanged(fileSpec, rttId, 0);
                        }
                    }

                    // A form is registered in the session only when it has a key. Later AJAX posts
                    // find it through this registration.
                    if (!string.IsNullOrEmpty(m.MbFormProp.kk))
                    {
                        ObmeNix.Models.StateManager.AddForm(m, MySession);
                    }
                    // Fills the ViewBag flags and the optional Wx JS configuration that the form
                    // view reads.
                    AddJsConfgOnForm(st, m);
                    Enum_ScenarioType st_m = Enum_ScenarioType.ST_SAVEFORM;
                    //Layout
                    {
                        MbScenarioRepository sbRepo = new MbScenarioRepository(st);

                        MbScenario ms;
                        // Forms tied to a task first try the accept-and-update scenario for that
                        // task. If none is found or it has no pages, they fall back to the
                        // save-form scenario with task 0. For example, TaskId 7 tries (rtId,
                        // ST_ACCEPT_AND_UPDATE, 7) and then (rtId, ST_SAVEFORM, 0).
                        if (m.TaskId != 0)
                        {
                            ms = sbRepo.GetOne(rtId, Enum_ScenarioType.ST_ACCEPT_AND_UPDATE, m.TaskId);
                            if (ms == null || ms.PageList.Count() == 0)
                            {
                                ms = sbRepo.GetOne(rtId, st_m, 0);
                            }
                        }
                        else
                        {
                            ms = sbRepo.GetOne(rtId, st_m, 0);
                        }
                        //执行新建表单事件
                        ObmeNix.Models.MbFormViewModel viewModel = new ObmeNix.Models.MbFormViewModel(m.MbFormProp, m.MbFormData, ms);
                        // The view model runs the form events while it is built. An error there
                        // replaces the form with the Error view.
                        if (viewModel.ErrInfo.ErrNumber != 0)
                            return View("Error", viewModel.ErrInfo);

                        {
                            var pages = ms.PageList;
                            // Chart wiring runs only when at least one scenario page has charts.
                            if (pages.Where(p => p.Charts.Count > 0).Count() > 0)
                            {
                                SetChartPostbackFlds(m, ms, viewModel);
                            }

                            return View(viewModel);
                        }
                    }
                }
            }
            // Reached only when NewCase failed. The previous case is closed as on the other
            // failure path, and the error copied into m_err is shown.
            if (!string.IsNullOrEmpty(lastKK))
            {
                this.CloseForm(lastKK);
            }
            return ShowError(m_err); ;
        }


        /// <summary>
        /// 打开表单
        /// </summary>
        /// <param name="rtId">表类ID</param>
        /// <param name="rcId">表记录ID</param>
        /// <param name="op">flag：为1 只读</param>
        /// <param name="wiId">工作项ID，不需要时可不传</param>
        /// <returns></returns>
        public ActionResult ShowForm(string rtId, string rcId, int op = 0, string wiId = "", string lstWiId = "",
            int u = 0, int d = 0, int undo = 0, int s = 0, int canUntreadWi = 0, int canWatchWfProc=0
            )
        {
            this.ReloginOnIESWeb3();
            var st = CurrentConnState();
            // Same gate order as NewForm, except that no previous case is closed on failure.
            if (st.assigned == 0)
                return ShowError(m_err);
            if (!CheckFuncEnable(rtId))
                return ShowError(m_err);
            var m = new MbForm(rtId, thisConn, System.Web.HttpContext.Current);
            if (m == null)
                return View("Error", m_err);
            // Each permission flag is true only for the query value 1; 0, 2 or any other number
            // gives false.
            m.MbFormProp.CanUpdate = (u == 1);
            m.CanDelete = (d == 1);
            m.CanUndo = (undo == 1);
            m.MbFormProp.WiId = wiId;
            m.LstWiId = lstWiId;
            m.MbFormProp.CanUntreadWi = (canUntreadWi == 1);
            m.CanWatchWfProc = (canWatchWfProc == 1);

            Enum_ScenarioType st_m;
            bool bOK = false;
            // Without a work item the record is opened directly. op 0 passes true to OpenCase and
            // selects the show-form scenario; any other op passes false and selects the save-form
            // scenario.
            if (wiId == "")
            {
                bOK = m.OpenCase(rcId, (op == 0), MbFormHelper.HasFunc(rtId, st));
                st_m = (op == 0 ? Enum_ScenarioType.ST_SHOWFORM : Enum_ScenarioType.ST_SAVEFORM);
               
            }
            else
            {
                // With a work item, op 2 skips MarkOpen entirely. Other values mark the item open
                // first through a separate cESM connection built on m_stateForEsCore3, and a
                // refusal returns the Error view with cESM's description before DoWi runs.
                if (op != 2)
                {
                    cESM esm = new cESM();
                    esm.Connect(thisConn.m_stateForEsCore3, "", "");
                    bool bWthInConc = false;
                    if (!esm.MarkOpen(rcId, wiId, op == 0, ref bWthInConc, true))
                    {
                        var err = new CESError();
                        err.SetError(esm.ErrDescription);
                        return View("Error", err);
                    }
                }
                
                // The two booleans are derived from op: op 2 makes the first true and op 0 makes
                // the second true. Work items always use the save-form scenario.
                bOK = m.DoWi(wiId, rcId, op == 2, op == 0);
                st_m = Enum_ScenarioType.ST_SAVEFORM;
            }

            if (!bOK)
            {
                return View("Error", m.ErrInfo);
            }

            if (!string.IsNullOrEmpty(m.MbFormProp.kk))
            {
                // Registration makes the form reachable by its key from the AJAX actions below; a
                // form without a key is rendered but cannot be posted back to.
                ObmeNix.Models.StateManager.AddForm(m, MySession);
            }
            // Passed through unchanged from the s query parameter for the view to use.
            ViewBag.ScroType = s;
            AddJsConfgOnForm(st, m);
            MbScenarioRepository scenarioRepo = new MbScenarioRepository(st);
            MbScenario ms;
            // Same task-first scenario fallback as in NewForm.
            if (m.TaskId != 0)
            {
                ms = scenarioRepo.GetOne(rtId, Enum_ScenarioType.ST_ACCEPT_AND_UPDATE, m.TaskId);
                if (ms == null || ms.PageList.Count() == 0)
                {
                    ms = scenarioRepo.GetOne(rtId, st_m, 0);
                }
            }
            else
            {
                ms = scenarioRepo.GetOne(rtId, st_m, 0);
            }

            //执行表单事件
            ObmeNix.Models.MbFormViewModel viewModel = new ObmeNix.Models.MbFormViewModel(m.MbFormProp, m.MbFormData, ms);
            // Chart trigger wiring is skipped for read-only forms. It runs before the view-model
            // error check, so it also runs on a model that is about to be replaced by the Error
            // view.
            if (!viewModel.Prop.ReadOnly)
            {
                var pages = ms.PageList;
                if (pages.Where(p => p.Charts.Count > 0).Count() > 0)
                {
                    SetChartPostbackFlds(m, ms, viewModel);
                }
            }
            if (viewModel.ErrInfo.ErrNumber != 0)
                return View("Error", viewModel.ErrInfo);

            return View(viewModel);
        }

        /// <summary>
        /// Wires charts to the fields that feed them. It stores every chart of the scenario on the
        /// form, collects the RtfId of each chart item, and then marks matching fields in the view
        /// model with TriggerAction = true.
        /// </summary>
        private void SetChartPostbackFlds(MbForm fm, MbScenario ms, ObmeNix.Models.MbFormViewModel fmViewModel)
        {
            // Replaces any earlier chart list on the form rather than appending to it, so repeated
            // calls do not accumulate charts.
            fm.Charts = new List<MbChart>();
            var rtfIdList = new List<int>();
            var pages = ms.PageList;
            // Yields one chart list per page that has charts; pages without charts contribute
            // nothing.
            var charts = pages.Where(m => m.Charts.Count > 0).Select(m => m.Charts);
            {
                foreach (List<MbChart> ls in charts)
                {
                    foreach (MbChart chart in ls)
                    {
                        foreach (var item in chart.Items)
                        {
                            // An RtfId used by several charts is added more than once, which is
                            // harmless because the list is only used with Contains.
                            rtfIdList.Add(item.RtfId);
                        }
                        fm.Charts.Add(chart);

                    }
                }
                //设置中控制台的触发事件
                foreach (var pg in fmViewModel.PageList)
                {
                    foreach (var rg in pg.RangeList)
                    {
                        foreach (var rtf in rg.RtfList)
                        {
                            // Only fields that appear in some chart item and are not already
                            // triggering are switched on. Fields already set stay as they are, and
                            // no field is switched off.
                            if (rtfIdList.Contains(rtf.RtfId)
                                && rtf.TriggerAction == false)
                            {
                                rtf.TriggerAction = true;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 关闭Case，注销Session
        /// kk:如果为空，从提交的表单中取
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        public string CloseForm(string kk = "")
        {
            string deserSource = "";
            try
            {
                // An empty argument means a browser post, which carries the key in the
                // FORM_KEY_STR field; NewForm calls this method directly with a key.
                string k = kk;
                if (string.IsNullOrEmpty(k))
                    k = Request.Form[BizConsts.FORM_KEY_STR];
                var m = MbFormHelper._GetCurrentFm(k, System.Web.HttpContext.Current, MySession);
                // The session entry is removed only after Close succeeds. After a failed Close the
                // form stays registered and can be closed again.
                if (m.Close())
                {
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = 0 });
                    ObmeNix.Models.StateManager.RemoveForm(k, MySession);
                }
                else
                {
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = m.ErrInfo.ToString() });
                }
            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;
        }
        [HttpPost]
        public string AcceptDetEntry()
        {
            string deserSource = "";
            try
            {
                // The posted rtfId value is what is used as the form key in the lookup below.
                var rtfId = Request.Form["rtfId"];
                var rttId = MbFormHelper._GetIntParaFromPost(Request.Form, "rttId");
                var rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                var m = MbFormHelper._GetCurrentFm(rtfId, System.Web.HttpContext.Current, MySession);



                // Request.Form is read-only in ASP.NET, so it is copied into a writable collection
                // before the picture entries are rewritten.
                var form = new System.Collections.Specialized.NameValueCollection(Request.Form);
                Dictionary<string, string> fls = new Dictionary<string, string>();
                // Only the detail table named by rttId is examined, and within it only PICTURE
                // fields that the page posted with a hidden_<rtfId> entry.
                foreach (var x in m.Tables.Values.Where(x => x.RttId == rttId))
                {

                    foreach (var fld in x.Flds())
                    {
                        if (form.AllKeys.Contains("hidden_" + fld.RtfId) && fld.BaseType == CESEnum_BaseType.PICTURE)
                        {
                            var str2 = Pubfunc.RandomNo();
                            var ext = "";
                            var oldMedia = x.FldValue(fld.RtfId, rowIndex);
                            // When the posted upload number equals the stored value and the field
                            // has a source file, no new upload happened. The old file is re-queued
                            // under its own number, with the extension taken from the source path.
                            if (oldMedia == form["myUploadedFile_" + fld.RtfId])
                            {
                                var source = x.FldSource(fld.RtfId, rowIndex);
                                if (!string.IsNullOrEmpty(source))
                                {
                                    ext = Path.GetExtension(source);
                                    // Queued moves are keyed as move_fld<rtfId>_<rowIndex>. For
                                    // example, field 5 in row 2 with a source ending in .png and
                                    // posted number N adds "move_fld5_2" with the value "N.png".
                                    fls.Add("move_fld" + fld.RtfId + "_" + rowIndex, form["myUploadedFile_" + fld.RtfId] + ext);
                                    continue;
                                }
                            }
                            if (UpdatePicFld(m, form["myUploadedFile_" + fld.RtfId], fld.RtfId, rowIndex, str2, ref ext))
                            {
                                fls.Add("move_fld" + fld.RtfId + "_" + rowIndex, str2 + ext);
                                // After a replacement, the posted value is switched to the new
                                // random number so that the field copy below stores the new
                                // picture number.
                                form["myUploadedFile_" + fld.RtfId] = str2;
                            }

                        }
                    }
                }
                // Values are copied from the rewritten collection, not from Request.Form, so the
                // new picture numbers reach the form before AcceptDetEntry commits the row.
                MbFormHelper._SetFldValueWithFormValue(form, m, rttId, rowIndex);
                deserSource = m.AcceptDetEntry(rttId, rowIndex, fls);
            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }
            return deserSource;
        }
        [HttpPost]
        public string AddEmptyRow()
        {
            string deserSource = "";
            try
            {
                // As in AcceptDetEntry, the posted rtfId value serves as the form key.
                string rtfId = Request.Form["rtfId"];
                int rttId = MbFormHelper._GetIntParaFromPost(Request.Form, "rttId");
                var m = MbFormHelper._GetCurrentFm(rtfId, System.Web.HttpContext.Current, MySession);
                //XML中只插入空行时也需要获取当前表单
                MbFormHelper._SetFldValueWithFormValue(Request.Form, m, 0, -1);

                deserSource = m.AddEmptyRow(rttId);
            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;
        }
        /// <summary>
        /// 字段值改变
        /// </summary>
        /// <returns>执行计算字段的结果</returns>
        [HttpPost]
        public string FldChanged()
        {
            try
            {
                // Any cUpdated value other than "1", including a missing one, means no update
                // flag.
                string key = (Request.Form["key"]);
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                string fldValue = (Request.Form["fldValue"]);
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                bool hasUpd = false;
                if (Request.Form["cUpdated"] == "1")
                    hasUpd = true;


                string deserSource = "";
                string simpleDesc = "";
                // An empty key is answered with ErrNumber 2 before any lookup.
                if (string.IsNullOrEmpty(key))
                {
                    simpleDesc = (m_err_KK_IS_EMPTY);
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = 2, ErrDescription = simpleDesc });
                    return deserSource;
                }
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                var rttId = m.RttIdOf(rtfId);
                // When rtfId maps to no table the posted values are not copied. The JSON built
                // here is then replaced by the FldChanged result, so that call's output is what
                // the client gets.
                if (rttId == 0)
                {
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = 4, ErrDescription = m.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, m, rttId, rowIndex, rtfId);
                }
                // The last argument asks FldChanged to sync field values back to the client only
                // when sync_fldvalue_to_client is "1".
                deserSource = m.FldChanged(fldValue, rtfId, rowIndex, hasUpd, (Request.Form["sync_fldvalue_to_client"] == "1"));

                return deserSource;
            }
            catch (System.Exception ex)
            {
                return JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }
        }
        [HttpPost]
        public string MainTabFldChanged()
        {
            string deserSource = "";
            try
            {
                var key = (Request.Form["key"]);
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // Only syncs the posted main-table values into the session form. On success the
                // response is an empty string, not a JSON object.
                MbFormHelper._SetFldValueWithFormValue(Request.Form, m);
            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;
        }

        [HttpPost]
        public string ExecRules()
        {
            // Unlike most actions here this one has no try/catch, so a failed lookup or rule error
            // propagates to MVC instead of becoming ErrNumber -1.
            var key = (Request.Form["key"]);
            var rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            var rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            var changeFlds = Request.Form["changeFlds"];

            string deserSource = "";
            string simpleDesc = "";
            if (string.IsNullOrEmpty(key))
            {
                simpleDesc = (m_err_KK_IS_EMPTY);
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = 2, ErrDescription = simpleDesc });
                return deserSource;
            }
            var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
            // The posted rtfId, not a table id, is what is passed here as the table argument, as
            // is also done in OpenLink.
            MbFormHelper._SetFldValueWithFormValue(Request.Form, m, rtfId, rowIndex);
            // changeFlds is passed to ExecRules exactly as posted.
            deserSource = m.ExecRules(changeFlds, rtfId, rowIndex);

            return deserSource;
        }

        /// <summary>
        /// 删除Form
        /// </summary>
        /// <param name="rtId">表ID</param>
        /// <param name="rcId">表记录ID，如果Case根表也是工作表，则应该是caseID,否则为wi_id</param>
        /// <returns></returns>
        [HttpPost]
        public string DeleteForm(string rtId, string rcId)
        {
            // The response starts as success, and each failure branch below replaces it.
            object jsonObj = new { ErrNumber = 0, ErrDescription = "" };
            try
            {
                var st = CurrentConnState();
                // A fresh form is built for the delete instead of the session one, so no key is
                // needed and no session entry changes.
                var m = new ObmeNix.Models.MbForm(rtId, thisConn, System.Web.HttpContext.Current);
                if (m == null)
                {
                    jsonObj = new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ToString() };
                }
                else if (!m.Delete(rcId))
                {
                    jsonObj = new { ErrNumber = m.ErrInfo.ErrNumber, ErrDescription = m.ErrInfo.ToString() };
                }
            }
            catch (System.Exception exp)
            {
                jsonObj = new { ErrNumber = -1, ErrDescription = exp.Message };
            }

            return JsonConvert.SerializeObject(jsonObj);
        }
        /// <summary>
        /// 撤消
        /// </summary>        
        /// <param name="rcId">表记录ID，如果Case根表也是工作表，则应该是caseID,否则为wi_id</param>
        /// <returns></returns>
        [HttpPost]
        public string Undo(string wiId, string rcId)
        {
            object jsonObj = new { ErrNumber = 0, ErrDescription = "" };
            try
            {
                var st = CurrentConnState();
                // Built with an empty rtId, because Undo is addressed only by the work item and
                // record ids.
                var m = new ObmeNix.Models.MbForm("", thisConn, System.Web.HttpContext.Current);
                if (m == null)
                {
                    jsonObj = new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ToString() };
                }
                else if (!m.Undo(wiId, rcId))
                {
                    jsonObj = new { ErrNumber = m.ErrInfo.ErrNumber, ErrDescription = m.ErrInfo.ToString() };
                }
            }
            catch (System.Exception exp)
            {
                jsonObj = new { ErrNumber = -1, ErrDescription = exp.Message };
            }

            return JsonConvert.SerializeObject(jsonObj);
        }
        [HttpPost]
        public string GetList()
        {
            string deserSource = "";
            try
            {
                // The list request carries the form key, list field, row, source field, source
                // list, target and keyword; selectedValue is read directly in the call below.
                string key = Request.Form["key"];
                int listId = MbFormHelper._GetIntParaFromPost(Request.Form, "listId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                string sourceFld = Request.Form["sourceFld"];
                int sourceListId = MbFormHelper._GetIntParaFromPost(Request.Form, "sourceListId");
                string target = Request.Form["target"];
                string kw = Request.Form["kw"];
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // The table is resolved from the list field id. ErrNumber 4 is prepared when the
                // id is unknown, but GetList still runs and its result replaces that JSON.
                var rttId = m.RttIdOf(listId);
                if (rttId == 0)
                {
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = 4, ErrDescription = m.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, m, rttId, rowIndex, listId);
                }

                deserSource = m.GetList(sourceFld, listId, rowIndex, sourceListId, target, kw, Request.Form["selectedValue"]);
            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;
        }


        [HttpPost]
        public string GetAllUsersInfo(int position)
        {
            string deserSource = "";
            string deserSource1 = "";
            string deserSource2 = "";
            string userInfos;
            string deptInfos;
            string roleInfos;
            // Loads three raw strings through two GetUserList calls. On failure the error comes
            // from m_err, set inside _GetAllUsersInfo.
            var b = _GetAllUsersInfo(position, out userInfos, out deptInfos, out roleInfos);
            object jsonData;
            if (b)
            {
                #region 求deserSource
                if (!string.IsNullOrEmpty(userInfos))
                {
                    var deserList = new List<object>();
                    // Users arrive as comma- or ampersand-separated id/name pairs, so an even
                    // token count is expected. For example, "7,A&9,B" gives
                    // [{k:"7",v:"A"},{k:"9",v:"B"}].
                    var valus = userInfos.Split(',', '&');
                    for (int i = 0; i < valus.Length; i = i + 2)
                    {
                        var deserObj = new { k = valus[i], v = valus[i + 1] };
                        deserList.Add(deserObj);
                    }
                    deserSource = JsonConvert.SerializeObject(deserList);
                }
                #endregion

                #region 求DeserSource1
                if (!string.IsNullOrEmpty(deptInfos))
                {
                    var mbTreeObj = new ObmeNix.Models.MbTree();
                    ESWeb10.DataTreeToMb re = new ESWeb10.DataTreeToMb();
                    re.multiSel = true;
                    // Departments arrive as triples of id, name and parent id, where the text
                    // "NULL" marks a root and becomes an empty parent. For example,
                    // "1,Top,NULL&2,Sub,1" gives a root 1 with child 2.
                    var valus = deptInfos.Split(',', '&');
                    for (int i = 0; i < valus.Length; i = i + 3)
                    {
                        var deserObj = new ESWeb10.DataTreeToMb.DataNodeOfTree
                        {
                            k = valus[i],
                            v = valus[i + 1],
                            fk = valus[i + 2].Equals("NULL") ? "" : valus[i + 2],
                        };
                        re.nodes.Add(deserObj);
                    }

                    // The flat node list is turned into tree data by MbTree, with multiSel set
                    // above.
                    deserSource1 = mbTreeObj.GetTreeData(re);
                }
                #endregion
                #region 求DeserSource2
                if (!string.IsNullOrEmpty(roleInfos))
                {
                    var deserList = new List<object>();
                    var valus = roleInfos.Split(',', '&');
                    for (int i = 0; i < valus.Length; i = i + 2)
                    {
                        var deserObj = new { k = valus[i], v = valus[i + 1] };
                        deserList.Add(deserObj);
                    }
                    deserSource2 = JsonConvert.SerializeObject(deserList);
                }
                #endregion
                // The three lists are already JSON strings, so they are embedded as strings. The
                // client has to parse UserList, DeptTree and RoleList a second time.
                jsonData = new { ErrNumber = 0, ErrDescription = "", UserList = deserSource, DeptTree = deserSource1, RoleList = deserSource2 };
            }
            else
            {
                jsonData = new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription };
            }

            return JsonConvert.SerializeObject(jsonData);
        }
        [HttpPost]
        public string GetTree()
        {
            string deserSource;
            try
            {
                string key = Request.Form["key"];
                int listId = MbFormHelper._GetIntParaFromPost(Request.Form, "listId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                string target = Request.Form["target"];

                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // Same table resolution as GetList: ErrNumber 4 is prepared for an unknown list
                // field, but GetTree's result replaces it.
                var rttId = m.RttIdOf(listId);
                if (rttId == 0)
                {
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = 4, ErrDescription = m.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, m, rttId, rowIndex, listId);
                }


                deserSource = m.GetTree(target, listId, rowIndex);

            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;
        }
        [HttpPost]
        public string GetSigns()
        {
            string deserSource;
            try
            {
                string key = Request.Form["key"];
                int listId = MbFormHelper._GetIntParaFromPost(Request.Form, "listId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");

                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // Serializes whatever GetSigns returns for the list field and row.
                deserSource = JsonConvert.SerializeObject(m.GetSigns(listId, rowIndex));

            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;
        }

        [HttpPost]
        public string SetSignContent()
        {
            string deserSource;
            try
            {
                string key = Request.Form["key"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                int userId = MbFormHelper._GetIntParaFromPost(Request.Form, "userId");
                string spNo = Request.Form["spNo"];
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // Two steps in order: the signature content is set for the user, and then the
                // posted spNo file is attached to the same field and row. The response reports
                // m.ErrInfo as it stands after both calls.
                m.SetSignContent(rtfId, userId, rowIndex);
                m.SetFile2Fld(spNo, rtfId, rowIndex, "", "");
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = m.ErrInfo.ErrNumber, ErrDescription = m.ErrInfo.ErrDescription });

            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;
        }

        [HttpPost]
        public string CreateSignImg()
        {
            var img = this.Request.Form["img"];
            string deserSource = "";
            // Called before thisConn is read below, in the same order the other actions use.
            CurrentConnState();
            try
            {
                // Invalid base64 or data that is not an image throws here and is reported as
                // ErrNumber -1.
                byte[] bt = Convert.FromBase64String(img);
                var ms = new System.IO.MemoryStream(bt);
                var image = System.Drawing.Image.FromStream(ms);

                var newableImageName = Pubfunc.GetRndName() + ".png";
                // The PNG is written to the login's work directory under a random name. The client
                // gets the relative "../work/<name>" path for display, plus the full disk path and
                // the bare name.
                var newImagePath = thisConn.m_stateForEsCore3.loginInfo.workDir + "\\" + newableImageName;
                var rtnPath = "../work/" + newableImageName;
                image.Save(newImagePath, System.Drawing.Imaging.ImageFormat.Png);
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = 0, Path = rtnPath, Folder = newImagePath, FileName = newableImageName });
            }
            catch (System.Exception exp)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = exp.Message });
            }
            return deserSource;
        }
        [HttpPost]
        public string GetPositionInfo()
        {
            // Int32.Parse throws on a missing or non-numeric listId or index, and this action has
            // no catch.
            int listId = Int32.Parse(Request.Form["listId"]);
            var key = Request.Form["key"];
            var type = Request.Form["type"];
            int index = Int32.Parse(Request.Form["index"]);
            var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
            // The location is looked up by the record id of the session form together with the
            // posted list field, index and type.
            var rcId = m.MbFormProp.RcId;
            var st = CurrentConnState();
            ESLocationRepo esLocationRepo = new ESLocationRepo();
            esLocationRepo.Connect(st, "", "");
            ESLocation esLocation = esLocationRepo.GetLocation(rcId, listId, index, type);
            if (esLocation != null)
            {

                return JsonConvert.SerializeObject(new
                {
                    Name = esLocation.Name,
                    Address = esLocation.Address,
                    Latitude = esLocation.Latitude,
                    Longitude = esLocation.Longitude
                });

            }
            else
            {
                // A missing location gives empty strings and zero coordinates instead of an error,
                // so the client cannot tell "none" from a real point at 0,0.
                return JsonConvert.SerializeObject(new
                {
                    Name = "",
                    Address = "",
                    Latitude = 0,
                    Longitude = 0
                });
            }

        }


        /// <summary>
        /// Ignores its arguments and renders the default PopList view.
        /// </summary>
        public ActionResult PopList(string listName, int pageNo = 1, string filter = "")
        {
            return View();
        }

        [HttpPost]
        public string GetDynamicStdName()
        {
            string deserSource = "";

            try
            {
                string key = Request.Form["key"];
                int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");

                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // Same table resolution as FldChanged: ErrNumber 4 is prepared for an unknown
                // field, then replaced by the result below.
                var rttId = m.RttIdOf(rtfId);
                if (rttId == 0)
                {
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = 4, ErrDescription = m.ErrInfo.ToString() });
                }
                else
                {
                    MbFormHelper._SetFldValueWithFormValue(Request.Form, m, rttId, rowIndex, rtfId);
                }

                string sStds = "";
                int lStdBase = 0;
                int lPhysId = 0;
                int lStdTypeId = 0;
                // The four values are filled through ref arguments and returned together as
                // StdBase, StdNames, PhysId and StdTypeId.
                if (!m.GetDynamicStdName(rtfId, rowIndex, ref lStdBase, ref sStds, ref lPhysId, ref lStdTypeId))
                {
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = m.ErrInfo.ErrNumber, ErrDescription = m.ErrInfo.ErrDescription });
                }
                else
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = 0, StdBase = lStdBase, StdNames = sStds, PhysId = lPhysId, StdTypeId = lStdTypeId });

            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
            }

            return deserSource;

        }

        [HttpPost]
        public string DownloadFromWxServer()
        {
            var serverId = Request.Form["serverId"];
            string key = Request.Form["key"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            StateManager.log.log($"DownloadFromWxServer key={key} rtfId={rtfId} rowIndex={rowIndex}");
            object deserSource;

            var st = CurrentConnState();
            var wxAgentId = st.clientInfo.wxAgentId;
            // A zero Wx agent id on the client means the Wx module is not set up; the action
            // answers with a fixed error and makes no download.
            if (wxAgentId == 0)
            {
                deserSource = new { ErrNumber = -1, ErrDescription = "当前农经务联模块出现问题" };
                return JsonConvert.SerializeObject(deserSource);
            }

            try
            {
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                string error = "";
                // GetWxHelper returns null with the reason in error when no helper can be built
                // for the agent.
                var helper = StateManager.GetWxHelper(wxAgentId, ref error);
                if (helper == null)
                {
                    deserSource = new { ErrNumber = -1, ErrDescription = error };
                    return JsonConvert.SerializeObject(deserSource);
                }
                string filePath = "";
                // An empty path signals a failed download; the helper's ErrInfo then explains why.
                filePath = helper.DownloadMediaFromWxServer(serverId);
                if (filePath == "")
                {
                    deserSource = new { ErrNumber = helper.ErrInfo.ErrNumber, ErrDescription = helper.ErrInfo.ErrDescription };
                    return JsonConvert.SerializeObject(deserSource);
                }
                var fileName = Path.GetFileNameWithoutExtension(filePath);
                // The downloaded file is attached to the field and row. On success the client
                // receives the file's name without its extension.
                if (m.SetFile2Fld(filePath, rtfId, rowIndex, "", ""))
                {
                    deserSource = new { ErrNumber = 0, FileName = fileName };
                }
                else
                {
                    deserSource = new { ErrNumber = m.ErrInfo.ErrNumber, ErrDescription = m.ErrInfo.ErrDescription };
                }
                StateManager.log.log(JsonConvert.SerializeObject(deserSource));

            }
            catch (System.Exception ex)
            {
                deserSource = new { ErrNumber = -1, ErrDescription = ex.Message };
            }
            return JsonConvert.SerializeObject(deserSource);
        }


        [HttpPost]
        public JsonResult DownloadIdCardFromWxServer()
        {
            var serverId = Request.Form["serverId"];
            string key = Request.Form["key"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            StateManager.log.log($"DownloadFromWxServer key={key} rtfId={rtfId} rowIndex={rowIndex}");
            var result = "";
            var error = "";
            var photoUrl = "";
            var photoRtfId = 0;
            var photoNo = "";
            // The local name thisConn shadows the inherited member within this method and holds
            // the connection state.
            var thisConn = CurrentConnState();
            var wxAgentId = thisConn.clientInfo.wxAgentId;
            if (wxAgentId == 0)
            {
                error = "当前农经务联模块出现问题";
            }
            else
            {
                try
                {
                    // The result is discarded here; _ProcessIDCardImg looks the form up again by
                    // the same key.
                    MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                    string error1 = "";
                    var helper = StateManager.GetWxHelper(wxAgentId, ref error1);
                    if (helper == null)
                    {
                        error = error1;
                    }
                    else
                    {
                        string filePath = "";
                        filePath = helper.DownloadMediaFromWxServer(serverId);
                        if (filePath == "")
                        {
                            error = helper.ErrInfo.ErrDescription;
                        }
                        else
                        {
                            // The OCR result, photo url, photo field id and photo number all come
                            // back through the ref arguments. Every path ends in the same JSON,
                            // with error empty on success.
                            result = _ProcessIDCardImg(filePath, key, rtfId, rowIndex, ref photoUrl, ref photoRtfId, ref photoNo, ref error);
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    error = ex.Message;
                }
            }
            return Json(new { result = result, photoUrl, photoRtfId, photoNo, error });
        }



        [HttpPost]
        public string DownloadFromDingServer()
        {
            // The media field holds a download address that is fetched from the Ding server.
            var serverId = Request.Form["media"];
            string key = Request.Form["key"];
            int rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            StateManager.log.log($"DownloadFromWxServer key={key} rtfId={rtfId} rowIndex={rowIndex}");
            object deserSource;

            var thisConn = CurrentConnState();
            try
            {
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                string filePath = "";
                // An empty path means the download failed; the detail is only written to the log
                // by _DownloadMediaFromDingServer.
                filePath = _DownloadMediaFromDingServer(serverId);

                if (filePath == "")
                {
                    deserSource = new { ErrNumber = -1, ErrDescription = "下载附件时出现问题" };
                    return JsonConvert.SerializeObject(deserSource);
                }
                var fileName = Path.GetFileNameWithoutExtension(filePath);
                if (m.SetFile2Fld(filePath, rtfId, rowIndex, "", ""))
                {
                    deserSource = new { ErrNumber = 0, FileName = fileName };
                }
                else
                {
                    deserSource = new { ErrNumber = m.ErrInfo.ErrNumber, ErrDescription = m.ErrInfo.ErrDescription };
                }
                StateManager.log.log(JsonConvert.SerializeObject(deserSource));

            }
            catch (System.Exception ex)
            {
                deserSource = new { ErrNumber = -1, ErrDescription = ex.Message };
            }
            return JsonConvert.SerializeObject(deserSource);
        }

        /// <summary>
        /// Downloads to dingUpload under the application root with a random .tmp name.
        /// WebUtility.DownloadFile returns an empty string on success and an error text otherwise,
        /// which this method logs and turns into an empty path.
        /// </summary>
        private string _DownloadMediaFromDingServer(string imgUrl)
        {
            string filePath = "";
            string fileName = $"{Pubfunc.RandomNo()}.tmp";
            filePath = HttpRuntime.AppDomainAppPath + "dingUpload\\" + fileName;
            var ex = ObmeNix.Models.WebUtility.DownloadFile(imgUrl, filePath);
            if (ex != "")
            {
                ObmeNix.Models.StateManager.log.log($"从钉钉服务器下载文件时出现错误:{ex}, 下载地址为{imgUrl}");
                return "";
            }

            return filePath;
        }

        [HttpPost]
        public string InterpretQRCode()
        {
            var key = Request.Form["key"];
            var rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            var content = Request.Form["content"];
            var rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");

            string deserSource = "";
            string simpleDesc = "";
            if (string.IsNullOrEmpty(key))
            {
                simpleDesc = (m_err_KK_IS_EMPTY);
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = 2, ErrDescription = simpleDesc });
                return deserSource;
            }
            var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
            var rttId = m.RttIdOf(rtfId);
            // Same pattern as FldChanged: ErrNumber 4 is prepared for an unknown field, but
            // InterpretQRCode still runs and its output is returned.
            if (rttId == 0)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = 4, ErrDescription = m.ErrInfo.ToString() });
            }

            deserSource = m.InterpretQRCode(content, rtfId, rowIndex);

            return deserSource;
        }

        [HttpPost]
        public string OpenLink()
        {
            var formKey = Request.Form["key"];
            var fldId = MbFormHelper._GetIntParaFromPost(Request.Form, "fldId");
            var relatedLk = MbFormHelper._GetIntParaFromPost(Request.Form, "relatedLk");
            var rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            var linkType = MbFormHelper._GetIntParaFromPost(Request.Form, "linkType");
            var openType = MbFormHelper._GetIntParaFromPost(Request.Form, "openType");
            var func = "";
            string deserSource = "";
            string simpleDesc = "";
            if (string.IsNullOrEmpty(formKey))
            {
                simpleDesc = (m_err_KK_IS_EMPTY);
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = simpleDesc });
                return deserSource;
            }
            var m = MbFormHelper._GetCurrentFm(formKey, System.Web.HttpContext.Current, MySession);
            MbFormHelper._SetFldValueWithFormValue(Request.Form, m, fldId, rowIndex);

            // OpenLink fills func through its ref argument with the function the link leads to.
            deserSource = m.OpenLink(fldId, rowIndex, relatedLk, linkType, openType, ref func);

            var st = CurrentConnState();
            // The permission check runs after OpenLink has already run. An empty func or the text
            // "NULL" skips the check, and a denial replaces OpenLink's result with an ErrNumber -1
            // authorisation error.
            if (!func.Equals("") && !func.Equals("NULL"))
            {
                if (!ObmeNix.ViewModel.MbFormHelper.HasFuncNotWithUser(func, st))
                {
                    simpleDesc = (ObmeNix.Resource.ResourceControl.LoadResString(ResStrConst.NOAUTH_OF_CASE));
                    deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = simpleDesc });
                    return deserSource;
                }
            }
            return deserSource;
        }
        [HttpPost]
        public string BackWorkItem()
        {
            object jsonObj = new { ErrNumber = 0, ErrDescription = "" };
            try
            {
                var key = Request.Form["key"];
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // Posted main-table values are copied in before BackWorkItem, so the item is sent
                // back with the page's current values.
                MbFormHelper._SetFldValueWithFormValue(Request.Form, m);
                if (!m.BackWorkItem())
                {
                    jsonObj = new { ErrNumber = m.ErrInfo.ErrNumber, ErrDescription = m.ErrInfo.ToString() };
                }
            }
            catch (System.Exception exp)
            {
                // Unlike most actions this one reports exp.ToString(), which includes the stack
                // trace.
                jsonObj = new { ErrNumber = -1, ErrDescription = exp.ToString() };
            }

            return JsonConvert.SerializeObject(jsonObj);
        }
        [HttpPost]
        public string SaveForm()
        {
            string errMsg = "";
            string rcId = "";
            string rtId = "";
            string wiId = "";
            string tasksInfo = "";
            string promptChk_formMsg = "";
            string okDesc = "";
            string updId = "";
            string tasksInfoStr = "";
            bool promptNextSilent = false;
            // Saving and its outputs live in _SaveForm. This action only reshapes them into JSON
            // for the client.
            bool bRet = _SaveForm(out errMsg, out rtId, out rcId, out wiId, out tasksInfo, out promptChk_formMsg
                , out okDesc, out updId, out promptNextSilent);

            object jsonData = "";
            if (bRet)
            {
                if (!string.IsNullOrEmpty(tasksInfo))
                {
                    var tasksInfoList = new List<object>();
                    // Task info arrives as '#' or '@' separated key/value pairs. For example,
                    // "k1#v1@k2#v2" gives [{k:"k1",v:"k1"'s value v1},{k:"k2",v:"v2"}].
                    var valus = tasksInfo.Split('#', '@');
                    for (int i = 0; i < valus.Length; i = i + 2)
                    {
                        var deserObj = new { k = valus[i], v = valus[i + 1] };
                        tasksInfoList.Add(deserObj);
                    }
                    tasksInfoStr = JsonConvert.SerializeObject(tasksInfoList);
                }

                //保存后自动转入下一个表单
                string appendQs = "";
                // updId lists "rcId:wiId" entries separated by commas, and only the first entry is
                // used to build the query string for opening the next form.
                if (updId.Length > 0)
                {
                    string id = "";
                    var aKeys = updId.Split(',');
                    var ids = aKeys[0].Split(':');   //前者为rcId，后者为wiId
                    if (ids.Length > 0)
                    {
                        var stExtChk = CurrentConnState();
                        // With a work item id, the task of that work item supplies rtId. For
                        // example, "12:34" gives "&rtId=<task rtId>&rcId=12&wiId=34". With an
                        // empty part after the colon, as in "12:", the case record 12 supplies
                        // rtId and no wiId is added.
                        if (ids[1].Length > 0)
                        {
                            id = ids[1];
                            WxWorkItemsRepository wiRepo = new WxWorkItemsRepository(stExtChk);
                            WorkItem wi = wiRepo.GetOneByWiId(id);
                            WfTaskRepository taskRepo = new WfTaskRepository(stExtChk);
                            WfTask task = taskRepo.GetOne(wi.TId);
                            appendQs = "&rtId=" + task.RtId + "&rcId=" + ids[0] + "&wiId=" + ids[1];
                        }
                        else
                        {
                            id = ids[0];
                            cRepCaseRepo caseRepo = new cRepCaseRepo();
                            caseRepo.Connect(stExtChk, "", "");
                            cRepCase repCase = caseRepo.GetOne(id);
                            appendQs = "&rtId=" + repCase.RtId + "&rcId=" + ids[0];
                        }
                    }
                }

                // AppendQuertryString is spelled this way in the JSON the client reads, so
                // renaming it changes the contract with the page.
                jsonData = new { ErrNumber = 0, okDesc = okDesc, TasksInfo = tasksInfoStr, promptChk_formMsg = promptChk_formMsg, promptNextSilent = promptNextSilent, AppendQuertryString = appendQs };
            }
            else
            {
                // On failure the error comes from m_err, which _SaveForm sets on both of its
                // failure paths.
                jsonData = new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription, TasksInfo = tasksInfoStr };
            }

            return JsonConvert.SerializeObject(jsonData);
        }
        /// <summary>
        /// Each non-empty posted file is saved and attached to one field of the session form. The
        /// JSON reflects the last processed file, except that a field of the ESFLDFILE kind returns
        /// immediately after its first file.
        /// </summary>
        public JsonResult UploadFile()
        {
            ObmeNix.Models.StateManager.log.log("UploadFile");
            var kk = Request.Form["kkForFile"];
            var rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfIdForFile");
            var rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndexForFile");
            var files = Request.Files;
            ObmeNix.Models.StateManager.log.log("files.Count:" + files.Count.ToString());
            var ret = false;
            var url = "";
            var err = "";
            var randomNo = "";
            var fileName = "";
            var spcNoInMemo = "";
            CESEnum_BaseType fldTypeEnumFrRule = default(CESEnum_BaseType);
            var rules = CESEnum_SpecialBaseType.NULL;
            foreach (string file in files.AllKeys)
            {
                if (files[file].ContentLength > 0)
                {
                    try
                    {
                        MbForm m = MbFormHelper._GetCurrentFm(kk, System.Web.HttpContext.Current, MySession);
                        #region 求对象的基类型和SpecialFlag
                        // Scans every table for the field with this rtfId to learn its base type
                        // and special flag. If several tables contain it, the last match wins.
                        foreach (var mTx in m.Tables.Values)
                        {
                            foreach (var mFld in mTx.Flds().Where(f => f.RtfId == rtfId))
                            {
                                fldTypeEnumFrRule = mFld.BaseType;
                                rules = mFld.SpecialBaseType;
                            }
                        }

                        randomNo = Pubfunc.RandomNo();
                        // Pictures are stored as <random>.jpg whatever was uploaded. Office files
                        // keep their original name behind the random prefix and a space, for
                        // example "N report.docx".
                        if (fldTypeEnumFrRule == CESEnum_BaseType.PICTURE)
                        {
                            fileName = randomNo + ".jpg";
                        }
                        else if (fldTypeEnumFrRule == CESEnum_BaseType.OFFICE)
                        {
                            fileName = randomNo + " " + Path.GetFileName(files[file].FileName);
                        }
                        //是否为独立文件集合
                        if (rules == CESEnum_SpecialBaseType.ESFLDFILE)
                        {
                            // Files for an ESFLDFILE field go into their own folder per form key,
                            // field and row, for example Upload path\<kk>\5_2\<original name>.
                            // They are not attached with SetFile2Fld.
                            var demandPath = kk + "\\" + rtfId + "_" + rowIndex;
                            spcNoInMemo = HttpRuntime.AppDomainAppPath + BizConsts.BIZ_STR_MC_UploadPath + "\\" + demandPath + "\\" + Path.GetFileName(files[file].FileName);
                            // A key or file name that would resolve outside the upload root is
                            // refused: the error is recorded and the loop moves on to the next
                            // file.
                            if (!_IsPathUnderFolder(spcNoInMemo, HttpRuntime.AppDomainAppPath + BizConsts.BIZ_STR_MC_UploadPath))
                            {
                                err = "文件路径无效";
                                continue;
                            }

                            if (!Directory.Exists(Path.GetDirectoryName(spcNoInMemo)))
                            {

                                Directory.CreateDirectory(Path.GetDirectoryName(spcNoInMemo));
                            }
                            // Path.GetFileName drops any client-side folder part of the uploaded
                            // name before the file is saved.
                            Request.Files.Get(file).SaveAs(spcNoInMemo);
                            url = Models.WebUtility.GetAppRoot(base.Request) + BizConsts.BIZ_STR_MC_UploadPath + "/" + demandPath + "/" + Path.GetFileName(files[file].FileName);

                            return Json(new
                            {
                                succ = true,
                                path = url,
                                error = "",
                                specialURL = Path.GetFileName(files[file].FileName)
                            });
                        }


                        // Every other kind of field is saved flat in the upload root under the
                        // name chosen above and then attached to the field.
                        spcNoInMemo = HttpRuntime.AppDomainAppPath + BizConsts.BIZ_STR_MC_UploadPath + "\\" + fileName;
                        Request.Files.Get(file).SaveAs(spcNoInMemo);
                        ret = true;
                        if (fldTypeEnumFrRule == CESEnum_BaseType.PICTURE)
                        {
                            url = Models.WebUtility.GetAppRoot(base.Request) + BizConsts.BIZ_STR_MC_UploadPath + "/" + fileName;
                        }
                        else if (fldTypeEnumFrRule == CESEnum_BaseType.OFFICE)
                        {
                            // For Office files the returned path is just the original file name,
                            // not a URL.
                            url = Path.GetFileName(files[file].FileName);
                        }
                        // ret is set to true before SetFile2Fld, so a refusal to attach turns it
                        // back to false and reports the form's error.
                        if (!m.SetFile2Fld(spcNoInMemo, rtfId, rowIndex, "", ""))
                        {
                            ret = false;
                            err = m.ErrInfo.ErrDescription;
                        }
                        #endregion
                    }
                    catch (Exception ex)
                    {
                        err = ex.Message;
                    }
                }
            }

            return Json(new
            {
                succ = ret,
                path = url,
                error = err,
                specialURL = randomNo
            });
        }
        /// <summary>
        /// Resolves both arguments to full paths and checks the prefix, with a separator appended
        /// to the folder. For example, with the folder C:\app\Upload, the path
        /// C:\app\Upload\k\..\..\x resolves to C:\app\x and is rejected, and C:\app\Upload2\x is
        /// rejected too because the prefix includes the trailing separator. The comparison ignores
        /// case.
        /// </summary>
        private static bool _IsPathUnderFolder(string path, string folder)
        {
            var fullPath = Path.GetFullPath(path);
            var baseDir = Path.GetFullPath(folder).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// 上传文档
        /// </summary> 
        /// <returns></returns>
        public JsonResult UpdateFile()
        {
            // Replaces a picture field's number with a fresh random one and returns the new
            // Upload/ path built from that number and the returned file type.
            var formKey = Request.Form["key"];
            var rtfId = MbFormHelper._GetIntParaFromPost(Request.Form, "rtfId");
            var rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            var picNo = Request.Form["picNo"];
            string url;
            bool ret = true;
            var err = "";
            var NewNo = Pubfunc.RandomNo();
            var FileType = "";

            var m = MbFormHelper._GetCurrentFm(formKey, System.Web.HttpContext.Current, MySession);
            if (!UpdatePicFld(m, picNo, rtfId, rowIndex, NewNo, ref FileType))
            {
                ret = false;
                err = m.ErrInfo.ErrDescription;
            }
            url = "Upload/" + NewNo + FileType;
            return Json(new
            {
                succ = ret,
                error = err,
                path = url,
                picNo = NewNo
            });
        }



        /// <summary>
        /// Runs ID-card OCR on a local image. The Tencent Cloud id and key are read from the
        /// organisation record, and the region is fixed to ap-guangzhou. When either credential is
        /// empty, an IdCardInfo carrying only an Error text is returned instead.
        /// </summary>
        ObmeNix.Models.IdCardInfo _IdCardOcr(string imgPath, string frontOrBack)
        {
            ObmeNix.Models.StateManager.log.log("_IdCardOcr");
            var result = new ObmeNix.Models.IdCardInfo();
            ESHomeRepo esHome = new ESHomeRepo();
            var thisConn = CurrentConnState();
            esHome.Connect(thisConn, "", "");
            ESHome org = esHome.GetOne(true);
            if (org.TencentCloudId == "" || org.TencentCloudKey == "")
            {
                result.Error = "未设置腾讯云开发者ID和开发者密钥";
                return result;
            }
            // The application root is passed along, presumably to build the photo URL that
            // _ProcessIDCardImg later forwards to the client.
            ObmeNix.Models.TencentCloudHelper helper = new ObmeNix.Models.TencentCloudHelper(org.TencentCloudId, org.TencentCloudKey, "ap-guangzhou");
            result = helper.TXSDK_IDCardOCR(imgPath, frontOrBack, ObmeNix.Models.WebUtility.GetAppRoot(base.Request));
            return result;
        }

        public JsonResult UploadIdCard()
        {
            ObmeNix.Models.StateManager.log.log("UploadIdCard");
            var files = Request.Files;
            ObmeNix.Models.StateManager.log.log($"files.Count:{files.Count}");
            var th_KK = Request.Form["kk"];
            var th_RttId = MbFormHelper._GetIntParaFromPost(Request.Form, "rttId");
            var th_RowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
            var fileName = "";
            var idCardResult = "";
            var err_KK = "";
            var ret = false;
            var photoUrl = "";
            var photoRtfId = 0;
            var photoNo = "";

            // Each non-empty file is saved and recognised in turn; the response reflects the last
            // one. ret becomes true once a file has been saved and processed without an exception.
            foreach (string file in files.AllKeys)
            {
                if (files[file].ContentLength > 0)
                {
                    try
                    {
                        fileName = Pubfunc.RandomNo() + ".jpg";

                        // Images are saved under Upload with a random .jpg name before OCR reads
                        // them from disk.
                        var specialURL = HttpRuntime.AppDomainAppPath + "Upload\\" + fileName;
                        Request.Files.Get(file).SaveAs(specialURL);
                        idCardResult = _ProcessIDCardImg(specialURL, th_KK, th_RttId, th_RowIndex, ref photoUrl, ref photoRtfId, ref photoNo, ref err_KK);
                        ret = true;
                    }
                    catch (Exception ex)
                    {
                        err_KK = ex.Message;
                    }
                }
            }

            return Json(new
            {
                succ = ret,
                path = idCardResult,
                photoUrl = photoUrl,
                photoRtfId = photoRtfId,
                photoNo = photoNo,
                error = err_KK
            });
        }
        /// <summary>
        /// Turns the front side of an ID card into one tab-separated record and stores it in the
        /// form through SetIdCardInfo. The photo url and number are handed back to the caller
        /// through ref arguments, and an OCR error or warning ends the method early with an empty
        /// result.
        /// </summary>
        private string _ProcessIDCardImg(string fileSpec, string kk, int rtfId, int rowIndex, ref string photoUrl, ref int photoRtfId, ref string photoNo, ref string error)
        {
            ObmeNix.Models.IdCardInfo idcardInfo = new ObmeNix.Models.IdCardInfo();
            idcardInfo = _IdCardOcr(fileSpec, "FRONT");
            // A non-null Error stops the process, and so does any warning text other than the
            // empty string.
            if (idcardInfo.Error != null)
            {
                error = idcardInfo.Error;
                return "";
            }
            else if (idcardInfo.WarnInfos != "")
            {
                error = idcardInfo.WarnInfos;
                return "";
            }
            // Field order matters to SetIdCardInfo: name, sex, nation, birth, address, id number,
            // validity start, validity end, authority, an empty field, and the photo path, which
            // makes 11 tab-separated fields.
            var result = idcardInfo.Name;
            result += "\t" + idcardInfo.Sex;
            result += "\t" + idcardInfo.Nation;
            result += "\t" + idcardInfo.Birth;
            result += "\t" + idcardInfo.Address;
            result += "\t" + idcardInfo.IdNum;
            // A validity range "A-B" is split at '-' into start A and end B. An empty range keeps
            // two empty fields so that later positions do not shift.
            if (idcardInfo.ValidDate != "")
            {
                result += "\t" + idcardInfo.ValidDate.Split('-')[0];
                result += "\t" + idcardInfo.ValidDate.Split('-')[1];
            }
            else
            {
                result += "\t";
                result += "\t";
            }
            result += "\t" + idcardInfo.Authority;
            result += "\t";
            result += "\t" + idcardInfo.PhotoPath;
            photoUrl = idcardInfo.PhotoUrl;
            photoNo = idcardInfo.PhotoNo;
            MbForm m = MbFormHelper._GetCurrentFm(kk, System.Web.HttpContext.Current, MySession);
            var rttId = m.RttIdOf(rtfId);
            // SetIdCardInfo fills the fields and reports through photoRtfId which field takes the
            // photo; its return value is passed back to the caller.
            return m.SetIdCardInfo(result, rtfId, ref photoRtfId, rowIndex);
        }
        [HttpPost]
        public string SearchAddress()
        {
            string longitude = Request.Form["longitude"];
            string latitude = Request.Form["latitude"];
            try
            {
                // Arguments {1},{0} put latitude before longitude in the query. For example,
                // longitude 113.2 and latitude 23.1 give location=23.1,113.2.
                string url = string.Format("http://apis.map.qq.com/ws/geocoder/v1/?location={1},{0}&key=YOUR_QQ_MAP_KEY&get_poi=1", longitude, latitude);
                // GetData takes m_err by reference; an empty response means it recorded the
                // failure there.
                string strResponeContent = ObmeNix.Models.WebUtility.GetData(ref m_err, url);
                if (string.IsNullOrEmpty(strResponeContent))
                {
                    return JsonConvert.SerializeObject(new { ErrNumber = 1, ErrDescription = m_err.ErrDescription });
                }
                // The reply is parsed and then re-serialized. A body that is not a JSON object
                // throws and comes back as ErrNumber 1.
                Newtonsoft.Json.Linq.JObject json = Newtonsoft.Json.Linq.JObject.Parse(strResponeContent);

                return JsonConvert.SerializeObject(json);

            }
            catch (System.Exception ex)
            {
                return JsonConvert.SerializeObject(new { ErrNumber = 1, ErrDescription = ex.Message });
            }
        }
        [HttpPost]
        public string TranslateGPS()
        {
            string longitude = Request.Form["longitude"];
            string latitude = Request.Form["latitude"];
            try
            {
                // Same latitude-first ordering as SearchAddress; type=1 is passed to the translate
                // service unchanged.
                string url = string.Format("http://apis.map.qq.com/ws/coord/v1/translate?locations={1},{0}&type=1&key=YOUR_QQ_MAP_KEY", longitude, latitude);
                string strResponeContent = ObmeNix.Models.WebUtility.GetData(ref m_err, url);
                if (string.IsNullOrEmpty(strResponeContent))
                {
                    return JsonConvert.SerializeObject(new { ErrNumber = 1, ErrDescription = m_err.ErrDescription });
                }
                Newtonsoft.Json.Linq.JObject json = Newtonsoft.Json.Linq.JObject.Parse(strResponeContent);

                return JsonConvert.SerializeObject(json);
            }
            catch (System.Exception ex)
            {
                return JsonConvert.SerializeObject(new { ErrNumber = 1, ErrDescription = ex.Message });
            }
        }
        bool UpdatePicFld(ObmeNix.Models.MbForm fm, string picNo, int rtfId, int rowIndex, string newNo, ref string fileType)
        {
            return true;
        }

        [HttpPost]
        public string RemoveRow()
        {
            string deserSource = "";
            try
            {
                // The posted rtfId value is used as the form key, as in AcceptDetEntry.
                string rtfId = Request.Form["rtfId"];

                int rowIndex = MbFormHelper._GetIntParaFromPost(Request.Form, "rowIndex");
                int delType = MbFormHelper._GetIntParaFromPost(Request.Form, "delType");
                var m = MbFormHelper._GetCurrentFm(rtfId, System.Web.HttpContext.Current, MySession);
                deserSource = m.RemoveRow(rowIndex, delType);
                return deserSource;
            }
            catch (System.Exception ex)
            {
                deserSource = JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription = ex.Message });
                return deserSource;
            }

        }

        /// <summary>
        /// Saves the session form. It first syncs the main-table values, then each multi-record
        /// table's rows, and then calls Save. The ids, task info, next-form hint, OK text and
        /// silent-prompt flag are returned through out arguments, and errors go into m_err.
        /// </summary>
        bool _SaveForm(out string errMsg, out string rtId, out string rcId
            , out string wiId, out string tasksInfo, out string promptChk_formMsg
            , out string okDesc, out string updId, out bool promptNextSilent)
        {
            errMsg = "";
            rcId = "";
            rtId = "";
            wiId = "";
            tasksInfo = "";
            promptChk_formMsg = "";
            okDesc = "";
            updId = "";
            promptNextSilent = false;

            string hiddenDetFlds;
            try
            {
                var key = Request.Form["key"];
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                rtId = m.MbFormProp.RtId;
                rcId = m.MbFormProp.RcId;
                wiId = m.MbFormProp.WiId;
                // scenarioInfo is JSON whose parsed value is cast to a Hashtable, so it must be a
                // JSON object.
                var scenrioInfo = ESWeb10.ESWeb10.JsonTools.JSONto((Request.Form["scenarioInfo"]));

                // Flattened into a single location string before Save; see _locationHashToString
                // for the format.
                var locationStr = _locationHashToString((Hashtable)(scenrioInfo));
                MbFormHelper._SetFldValueWithFormValue(Request.Form, m);
                foreach (var x in m.Tables.Values.Where(x=>x.MultiRecords))
                {
                    if (Request.Form.AllKeys.Contains(BizConsts.RTI_HIDDEN_DETLISTCNT + x.RttId.ToString()))
                    {
                        var liseCnt = Int32.Parse(Request.Form[BizConsts.RTI_HIDDEN_DETLISTCNT + x.RttId.ToString()]);
                        // Rows 0 through the posted count, both included, are read. For example, a
                        // posted count of 2 reads rows 0, 1 and 2.
                        for (int index = 0; index <= liseCnt; index++)
                        {
                            foreach(var rtf in x.Flds())
                            {
                                // Detail values are posted as flds_<rtfId>_<row>. An editable
                                // dropdown posts its shown text under an extra suffix, so field 31
                                // in row 2 is read from flds_31_2_showValue.
                                var tmpFormKey = "flds_" + rtf.RtfId.ToString() + "_" + index.ToString();
                                if(rtf.UiProp.InputDsType == CESEnum_InputDsType.dropdown && !rtf.UiProp.Readonly)
                                {
                                    tmpFormKey = tmpFormKey + "_showValue";
                                }
                                // Rows or fields the page did not post keep their current values.
                                if(Request.Form.AllKeys.Contains(tmpFormKey))
                                {
                                    string hiddenDetFlds1 = Request.Form[tmpFormKey];
                                    x.SetFldValue(hiddenDetFlds1, rtf.RtfId, index, "");
                                }
                            }
                        }
                    }
                }
                // The hidden detail-field list is passed to Save as posted.
                hiddenDetFlds = (Request.Form[BizConsts.RTI_HIDDEN_DETFLDS]);

                // A failed Save logs the form's error and also stores it in m_err, which SaveForm
                // uses for its response.
                if (!m.Save(hiddenDetFlds, locationStr))
                {
                    errMsg = (m.ErrInfo.ToString());
                    ObmeNix.Models.StateManager.log.log(errMsg);
                    m_err.SetError(errMsg);
                    return false;
                }
                // Optional results are copied only when not empty, so the out arguments stay ""
                // otherwise.
                if (!string.IsNullOrEmpty(m.TasksInfo))
                {
                    tasksInfo = m.TasksInfo;
                }
                if (!string.IsNullOrEmpty(m.UpdId))
                {
                    updId = m.UpdId;
                }
                if (!string.IsNullOrEmpty(m.PromptNextMsg))
                {
                    promptChk_formMsg = m.PromptNextMsg;
                }
                if (!string.IsNullOrEmpty(m.OkDesc))
                {
                    okDesc = m.OkDesc;
                }
                promptNextSilent = m.PromptNextSilent;
                return true;
            }
            catch (System.Exception ex)
            {
                // Exceptions store the exception itself in m_err, while errMsg gets its full text,
                // stack included.
                m_err.SetError(ex);
                errMsg = ex.ToString();
                ObmeNix.Models.StateManager.log.log($"出现错误 errMsg={errMsg}");
                return false;
            }
        }

        /// <summary>
        /// Sets the ViewBag values the form view reads for device and platform handling.
        /// ViewBag.WxConfigInfo is reset to "" first so that it is never left unset.
        /// </summary>
        void AddJsConfgOnForm(CESTypeConnState st, MbForm fm)
        {
            ViewBag.WxConfigInfo = "";
            var needDeviceAccess = fm.NeedDeviceAccess();
            // The Wx JS signature is fetched only when the client has a Wx agent and the form
            // needs device access. It is signed for the current request URL.
            if (st.clientInfo.wxAgentId != 0)
            {
                if (needDeviceAccess)
                {
                    var confgInfo = _GetWxConfigInfo(st.clientInfo.wxAgentId, Request.Url.ToString());
                    ViewBag.WxConfigInfo = confgInfo;
                }
            }

            ViewBag.StyleSheetUrl = ObmeNix.Models.WebUtility.GetAppRoot(base.Request);
            ViewBag.NeedDeviceAccess = needDeviceAccess;
            // Each flag is a plain substring test on the user agent, and a null agent gives false.
            // IsPC tests for "Macintosh" and IsiPhoneApple needs both "iPhone" and "Mac OS".
            ViewBag.IsMobileAgent = Request.UserAgent != null &&
                Request.UserAgent.Contains("Mobile");
            ViewBag.IsPC = Request.UserAgent != null &&
                Request.UserAgent.Contains("Macintosh");
            ViewBag.IsAndroid = Request.UserAgent != null && Request.UserAgent.Contains("Android");
            ViewBag.IsiPhoneApple = Request.UserAgent != null && Request.UserAgent.Contains("iPhone")
                && Request.UserAgent.Contains("Mac OS");

        }
        /// <summary>
        /// agentId为0时直接返回
        /// 不为0时取微信JS接口签名
        /// </summary>
        /// <param name="agentId">微信应用唯一标识</param>
        /// <param name="url">当前页面Url</param>
        /// <returns></returns>
        string _GetWxConfigInfo(int agentId, string url)
        {
            // Returns "" when the agent is 0 or no helper can be built; the helper's failure
            // reason is dropped.
            var errStr = "";
            if (agentId != 0)
            {
                string reason = "";
                var helper = StateManager.GetWxHelper(agentId, ref reason);
                if (helper != null)
                {
                    return helper.GetJsApiSignature(url);
                }
            }
            return errStr;
        }
        [HttpPost]
        public string SaveTempWi()
        {
            string errMsg = "";
            string rtId = "";
            object jsonData;
            // Any failure becomes ErrNumber 1 with errMsg, rather than m_err's number as in
            // SaveForm.
            if (_SaveTempWi(out errMsg, out rtId))
            {
                jsonData = new { ErrNumber = 0, ErrDescription = "" };
            }
            else
            {
                jsonData = new { ErrNumber = 1, ErrDescription = errMsg };
            }

            return JsonConvert.SerializeObject(jsonData);
        }
        /// <summary>
        /// Same value sync as _SaveForm, including the inclusive row loop and the _showValue keys
        /// for dropdowns. It then calls SaveTempWi with only the location string and sends no
        /// hidden detail-field list.
        /// </summary>
        bool _SaveTempWi(out string errMsg, out string rtId)
        {
            errMsg = "";
            rtId = "";
            try
            {
                var key = Request.Form["key"];
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                rtId = m.MbFormProp.RtId;
                var scenrioInfo = ESWeb10.ESWeb10.JsonTools.JSONto((Request.Form["scenarioInfo"]));

                var locationStr = _locationHashToString((Hashtable)(scenrioInfo));
                MbFormHelper._SetFldValueWithFormValue(Request.Form, m);
                foreach (var x in m.Tables.Values.Where(x => x.MultiRecords))
                {
                    if (Request.Form.AllKeys.Contains(BizConsts.RTI_HIDDEN_DETLISTCNT + x.RttId.ToString()))
                    {
                        var liseCnt = Int32.Parse(Request.Form[BizConsts.RTI_HIDDEN_DETLISTCNT + x.RttId.ToString()]);
                        for (int index = 0; index <= liseCnt; index++)
                        {
                            foreach (var rtf in x.Flds())
                            {
                                var tmpFormKey = "flds_" + rtf.RtfId.ToString() + "_" + index.ToString();
                                if (rtf.UiProp.InputDsType == CESEnum_InputDsType.dropdown && !rtf.UiProp.Readonly)
                                {
                                    tmpFormKey = tmpFormKey + "_showValue";
                                }
                                if (Request.Form.AllKeys.Contains(tmpFormKey))
                                {
                                    string hiddenDetFlds1 = Request.Form[tmpFormKey];
                                    x.SetFldValue(hiddenDetFlds1, rtf.RtfId, index, "");
                                }
                            }
                        }
                    }
                }

                // A refusal logs the error and stores it in m_err, mirroring _SaveForm.
                if (!m.SaveTempWi(locationStr))
                {
                    errMsg = (m.ErrInfo.ToString());
                    ObmeNix.Models.StateManager.log.log(errMsg);
                    m_err.SetError(errMsg);
                    return false;
                }

                return true;
            }
            catch (System.Exception ex)
            {
                m_err.SetError(ex);
                errMsg = ex.ToString();
                ObmeNix.Models.StateManager.log.log($"出现错误 errMsg={errMsg}");
                return false;
            }
        }

        [HttpPost]
        public string GetUserList(string type, string cls, int position)
        {
            string deserSource = "";
            string userInfos;
            string classInfos;
            // type selects the user source, with codes such as those listed above _GetUserList.
            // Only the users part reaches the response; classInfos is loaded but not returned.
            var b = _GetUserList(type, cls, position, out userInfos, out classInfos);
            object jsonData;
            if (b)
            {
                #region 求deserSource
                if (!string.IsNullOrEmpty(userInfos))
                {
                    var deserList = new List<object>();
                    // Same even id/name pair format as in GetAllUsersInfo.
                    var valus = userInfos.Split(',', '&');
                    for (int i = 0; i < valus.Length; i = i + 2)
                    {
                        var deserObj = new { k = valus[i], v = valus[i + 1] };
                        deserList.Add(deserObj);
                    }
                    deserSource = JsonConvert.SerializeObject(deserList);
                }
                #endregion

                // UserList is itself a JSON string inside the outer JSON.
                jsonData = new { ErrNumber = 0, ErrDescription = "", UserList = deserSource };
            }
            else
            {
                jsonData = new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription, UserList = deserSource };
            }

            return JsonConvert.SerializeObject(jsonData);
        }

        /// <summary>
        /// Makes two GetUserList calls on the session form: "topOU" supplies users and departments,
        /// and "role" supplies roles from its Escape_Users entry. A missing entry throws, which is
        /// caught and recorded in m_err.
        /// </summary>
        bool _GetAllUsersInfo(int position, out string userInfos, out string deptInfos, out string roleInfos)
        {
            string error;
            userInfos = "";
            deptInfos = "";
            roleInfos = "";
            Hashtable re = new Hashtable();
            try
            {
                var key = Request.Form["key"];
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                re = m.GetUserList("topOU", "", position);
                userInfos = re["Escape_Users"].ToString();
                deptInfos = re["Escape_Depts"].ToString();
                re = m.GetUserList("role", "", position);
                roleInfos = re["Escape_Users"].ToString();
                return true;
            }
            catch (Exception e)
            {
                m_err.SetError(e);
                error = e.ToString();
                ObmeNix.Models.StateManager.log.log($"出现错误 errMsg={error}");
                return false;
            }
        }
        //        一级部门：topOU
        //最底层节点：bottomOU
        //角色：role
        //班级（学生）：user_class
        //专业：user_speciality
        //动态班级：user_class_of_pscls
        //指定部门：dept_XXYYZZ
        //特定角色：user_role_in_ou_RRRRROOOOOO
        bool _GetUserList(string type, string cls, int position, out string userInfos, out string classInfos)
        {
            string error;
            userInfos = "";
            classInfos = "";
            Hashtable re = new Hashtable();
            try
            {
                var key = Request.Form["key"];
                var m = MbFormHelper._GetCurrentFm(key, System.Web.HttpContext.Current, MySession);
                // The reply holds its users under Escape_Users and its classes or departments
                // under Escape_Depts.
                re = m.GetUserList(type, cls, position);
                userInfos = re["Escape_Users"].ToString();
                classInfos = re["Escape_Depts"].ToString();
                return true;
            }
            catch (Exception e)
            {
                m_err.SetError(e);
                error = e.ToString();
                ObmeNix.Models.StateManager.log.log($"出现错误 errMsg={error}");
                return false;
            }

        }

        /// <summary>
        /// Joins the entries as key_value and separates them with "_item:". For example, {a:1, b:2}
        /// gives "a_1_item:b_2", but the order follows Hashtable enumeration and is not guaranteed.
        /// </summary>
        string _locationHashToString(Hashtable location)
        {
            var count = location.Count;
            var strRtn = "";
            var k = "";
            var cnt = 0;
            foreach (DictionaryEntry de in location)
            {
                k = de.Key.ToString();
                var strTmp = (k + "_" + (location[k]).ToString());
                if (strRtn == "")
                {
                    strRtn = strTmp;
                }
                else
                {
                    strRtn = strRtn + "_item:" + strTmp;
                }
                cnt++;
            }
            return strRtn;
        }
        /// <summary>
        /// Unpacks the archive stored in a multi-file field and lists its entries. The files go
        /// into a folder named after the field's value, next to the archive under Upload.
        /// </summary>
        public JsonResult GetMultiFiles(string kk, int rtfId, int rowIndex)
        {
            var m = MbFormHelper._GetCurrentFm(kk, System.Web.HttpContext.Current, MySession);
            // A field with no source file answers success with an empty list.
            var source = m.GetFldSource(rtfId, rowIndex); //旧源路径
            var id = m.FldValue(rtfId, rowIndex);
            if (string.IsNullOrEmpty(source))
            {
                return Json(new
                {
                    s = true,
                    l = new List<string>()
                });
            }
            else
            {
                // An archive stored outside Upload is first copied there, overwriting any
                // same-named file, and is then used from that copy.
                if (!source.StartsWith("Upload"))
                {
                    System.IO.File.Copy(source, Server.MapPath(@"Upload\" + Path.GetFileName(source)), true);
                    source = @"Upload\" + Path.GetFileName(source);
                }
            }
            //源路径
            var fileSpec = Server.MapPath(source);
            //解压缩后的文件路径
            var uncompressedFilesPath = Path.GetDirectoryName(source) + "\\" + id;
            var fileList = new System.Collections.Generic.List<string>();
            try
            {
                //解压缩文件到目标文件夹，如果目录已经存在则会自动覆盖。
                var fz = new ICSharpCode.SharpZipLib.Zip.FastZip();
                // Extraction overwrites files already present in the target folder. It must finish
                // before the archive is opened again to list its entries.
                fz.ExtractZip(fileSpec, Path.GetDirectoryName(fileSpec) + "\\" + id, "");
                //获取解压后的所有文件名
                ICSharpCode.SharpZipLib.Zip.ZipFile zf = new ICSharpCode.SharpZipLib.Zip.ZipFile(fileSpec);
                // Entry names come from the archive itself, not from the disk, so folders stored
                // in the archive are listed too.
                for (int i = 0; i < zf.Count; i++)
                {
                    fileList.Add(zf[i].Name);
                }
                zf.Close();

                // p is the folder name and path the relative folder under Upload that the client
                // uses to link the extracted files.
                return Json(new
                {
                    s = true,
                    p = id,
                    path = @"Upload\" + id,
                    l = fileList
                });
            }
            catch (System.Exception ex)
            {
                return Json(new { s = false, info = ex.Message });
            }
        }
        /// <summary>
        /// Returns a fixed {f:true} object and touches no session or form state.
        /// </summary>
        public JsonResult Online()
        {
            return Json(new
            {
                f = true
            });
        }
    }
}
