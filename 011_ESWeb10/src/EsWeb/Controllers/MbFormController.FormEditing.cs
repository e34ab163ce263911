/*
 * Serves the online form endpoints: opening a form, editing rows and fields, and saving. ShowForm
 * builds an MbForm and opens either a case (no wiId) or a work item. It registers the form in
 * session under its kk key and returns a large JSON description of the tab, tables, triggers and
 * permission flags, with kk included as fmWatermarkingId. The other actions look up that same form
 * through MbFormHelper._GetCurrentFm using the posted kk, copy posted field values into it, and
 * call one form method. So ShowForm must succeed, with a non-empty kk, before any of them can find
 * a form.
 */
using EsWeb.Models;
using EsWeb.Utility;
using EsWeb.Utility.ESWebCore;
using ESWeb10;
using Newtonsoft.Json;
using NPOI.HSSF.UserModel;
using NPOI.HSSF.Util;
using NPOI.SS.Formula.Functions;
using NPOI.SS.Util;
using Spire.Xls.Core;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    public partial class MbFormController : MbFormBaseController
    {
        /// <summary>
        /// 查看办事(在线处理)
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="rcId"></param>
        /// <param name="op"></param>查看0，办理1
        /// <param name="wiId"></param>
        /// <param name="lstWiId"></param>
        /// <param name="u"></param>允许修改1，不允许修改0
        /// <param name="d"></param>允许删除1，不允许删除0
        /// <param name="undo"></param>允许撤销1，不允许0
        /// <param name="s"></param>显示方式，0窗口、1平铺、2流程地图流程视图、3嵌入导向视图、4平铺左右布局、5嵌入上下布局、6嵌入左右布局
        /// <returns></returns>
        [Visitor]
        public ActionResult ShowForm(string rtId, string rcId, int op = 0, string wiId = "", string lstWiId = "", int u = 0, int d = 0, int undo = 0, int s = 0, int canUntreadWi = 0, int canWatchWfProc = 0, string tk = "", int ignoreNfsErr = 0, string url = "")
        {
            // Anonymous access gets past this check only when VisitorAuth accepts this rtId;
            // logged-in users skip VisitorAuth entirely.
            if (!IsLogin && !VisitorAuth(rtId, false))
            {
                EchoError(-1, Util.GetString(mRm,"R83186", "连接不存在"));
            }
            WebUtility.SetAspSessionIdCookie(this);

            MbForm fm = new MbForm(rtId, thisConn, HttpContext);

            // Each flag is enabled only by the exact value 1; for example u=2 leaves CanUpdate
            // false.
            fm.MbFormProp.CanUpdate = u == 1;
            fm.CanDelete = d == 1;
            fm.CanUndo = undo == 1;
            fm.MbFormProp.WiId = wiId;
            fm.LstWiId = lstWiId;
            fm.MbFormProp.CanUntreadWi = canUntreadWi == 1;
            fm.CanWatchWfProc = canWatchWfProc == 1;

            bool success = false;
            bool rmeState = false;
            // Only an empty wiId opens a case by rcId; any other value takes the work-item path
            // below.
            if (wiId == "")
            {
                // ign is true only for a visitor who is not logged in and whom VisitorAuth
                // accepts; a logged-in user always passes false.
                bool ign = IsLogin ? false : VisitorAuth(rtId, false);
                //新建
                success = fm.OpenCase(rcId, ref rmeState, op == 0, MbFormHelper.HasFunc(rtId, st), tk, ignoreNfsErr == 1, ign);
            }
            else
            {
                // op 2 skips the MarkOpen step but still reaches DoWi, which receives op==2 as its
                // third argument.
                if (op != 2)
                {
                    //办事
                    cESM esm = new cESM();
                    esm.Connect(thisConn.m_stateForEsCore3);
                    bool optcrd = false;
                    // optcrd is passed by reference, but its result is not read afterwards.
                    bool ok = esm.MarkOpen(rcId, wiId, op == 0, ref optcrd);
                    if (ok == false)
                    {
                        //允许两个用户并行编辑，只要其中一个用户提交，办事即被finish
                        //另一个用户提交时，在当前check_wi_open, 会检查oCRL办事是否被finish
                        bool ret = false;
                        // Looks for a form in this session that already holds the same work item
                        // and is not read-only; finding one suppresses the MarkOpen error.
                        var forms = this.Session.GetMbForms();
                        if (forms != null)
                        {
                            foreach (MbSessionData fm1 in forms.Values)
                            {
                                if (fm1.MbFormProp.WiId == wiId && !fm1.MbFormProp.ReadOnly)
                                {
                                    ret = true;
                                    break;
                                }
                            }
                        }
                        
                        if (!ret)
                             EchoError(esm.ErrNumber, esm.ErrDescription);
                    }
                }
                // Reached for every work-item request, including when MarkOpen failed but a
                // matching editable session form was found.
                success = fm.DoWi(wiId, rcId, op == 2, op == 0);
            }

            // On failure, the form's own error number and text are returned, together with the
            // trace flag from OpenCase.
            if (!success)
            {
                return Api(fm.ErrInfo.ErrNumber, fm.ErrInfo.ErrDescription, new
                {
                    HasTrace = rmeState
                });
            }

            // Only a form with a non-empty kk is stored; the later actions locate it by this kk,
            // so an unregistered form cannot be edited through them.
            if (!string.IsNullOrEmpty(fm.MbFormProp.kk))
            {
                StateManager.AddForm(fm, Session);
            }
            var jsconfig = AddJsConfgOnForm(st, fm.NeedDeviceAccess(), fm.MbFormProp.CanSaveTempWi, url);
            object o = jsconfig;
            // The display-mode argument s is merged into the JS config object under the key
            // nNotNullFldId.
            Util.Mixin(o, new { nNotNullFldId = s });

            MbScenario range = fm.MbScenarioObj;
            MbFuncInfo fi = fm.MbFuncInfo;

            MbFormViewModel mbFormView = new MbFormViewModel(fm.MbFormProp, fm.MbFormData, range, st, fi);
            // Chart postback fields are set only when at least one range contains a chart.
            if (RangeHasChart(range.RangeList))
            {
                SetChartPostbackFlds(fm, range);
            }

            // For any op other than view, the handled work item is added to the "wiid" cookie. An
            // existing cookie value is extended through f_appItemToList; otherwise the cookie
            // holds just this wiId.
            if (op != (int)WiOp.View && !string.IsNullOrWhiteSpace(wiId))
            {
                var pendings = wiId;
                var  cookies = Request.GetCookie("wiid");


                if (!string.IsNullOrEmpty(cookies))
                {
                    pendings = cookies;
                    Pubfunc.f_appItemToList(wiId, ref pendings);
                }
                Response.Cookies.Add(new HttpCookie("wiid", pendings));
            }
            // The view model's error is checked only after the cookie has been written, so a
            // failing view model still updates the cookie.
            if (mbFormView.ErrInfo.ErrNumber != 0)
            {
                return Api(mbFormView.ErrInfo.ErrNumber, mbFormView.ErrInfo.ErrDescription);
            }
            
            ESRtTableRepo rttRepo = new ESRtTableRepo();
            rttRepo.Connect(st);
            // Table definitions for the function's LinkId come from the local database; null
            // signals failure, and the repository's error is returned.
            ESRtTables tbl = rttRepo.GetAll_Local(fi.LinkId, DBHelper.CreateDba2Local(Util.localDbKey(st), ""), CESEnum_TabStyle.unknown, false, false);
            if (tbl == null)
            {
                return Api(rttRepo.ErrNumber, rttRepo.ErrDescription);
            }
            var homeRepo = new ESHomeRepo();
            homeRepo.Connect(st);
            // The attachment limit from the home settings is copied onto the form for this
            // session.
            var home = homeRepo.GetOne(true, false);
            fm.AttLimit = home.AttLimit;

            List<object> scenarios = new List<object>();
            int showType = 0;
            List<Trigger> triggerList = new List<Trigger>();
            var actions = new List<object>();
            var mbCharts = new MbChartRepository(st);
            var ranges = range.RangeList;
            if (!string.IsNullOrEmpty(range.ActionBar))
            {
                actions.Add(range.ActionBar.ToJsonObj<ActionBar>());
            }
            //转在线表单视窗
            scenarios.Add(new
            {
                mode = "solid",
                docking = "top",
                actions = new List<object>(),
                resizable = false,
                pages = InitPages(range),
                ranges = InitRanges(ranges, tbl, fm, triggerList, mbCharts),
                _id = range.ScenarioType != Enum_ScenarioType.PrintStyle ? range.TId.ToString() : "_prt",
                showType = range.ShowType,
                fmWatermarkingId = fm.MbFormProp.kk
            });
            showType = (int) range.ShowType;
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st);
            // The template supplies the auto-save, next-fill, print and copy settings used in the
            // response; without it the request fails.
            cTmp tmp = tmpRepo.GetOne_Local(fi.LinkId, thisConn.localDBKey);
            if (tmp == null)
            {
                return Api(tmpRepo.ErrNumber, tmpRepo.ErrDescription);
            }
            cESM esm1 = new cESM();
            esm1.Connect(thisConn.m_stateForEsCore3);
            cUserTmpAcl acl = new cUserTmpAcl();
            // GetBenchTmpTable fills tbl and acl by reference. InitRanges above used tbl before
            // this call, while GetRtts in the response uses it afterwards. acl.create becomes
            // canCreateCase.
            esm1.GetBenchTmpTable(ref tbl, ref acl, fi.LinkId, thisConn.m_stateForEsCore3.loginInfo.userId, thisConn.m_oUserOption);
            // A blank IconProp produces a default IconProp rather than a parse.
            var funcidconf = string.IsNullOrWhiteSpace(fi.IconProp)
                ? new IconProp()
                : fi.IconProp.ToJsonObj<IconProp>();

            MakeWaterMarkingWrapper(fi);
            // The cookie is added here only if this response does not already carry it. With the
            // block above, that happens when wiId is non-empty but consists only of whitespace.
            if (op != (int)WiOp.View && !string.IsNullOrEmpty(wiId) && !Response.Cookies.AllKeys.Contains("wiid"))
            {
                Response.Cookies.Add(new HttpCookie("wiid", wiId));
            }
            // The title prefix depends on op and wiId. op 0 uses the R84685 prefix. Any other op
            // without a wiId uses R84688. Any other op with a wiId uses R84687.
            string title1 = fi.FuncName;
            if (op == 0)
            {
                title1 = Util.GetString(mRm,"R84685", "查看:") + fi.FuncName;
            }
            else
            {
                if (wiId == "")
                {
                    title1 = Util.GetString(mRm,"R84688", "修改:") + fi.FuncName;
                }
                else
                {
                    title1 = Util.GetString(mRm,"R84687", "办理:") + fi.FuncName;
                }
            }
            // The response mixes function, template, ACL and book settings. hasAutoSaveEscRtf is
            // true whenever AutoSaveFillRtfIds is non-blank, because Split always yields at least
            // one element. forceRefresh is set when the book closes after save or has a non-zero
            // wftId.
            return Api(new
            {
                actions,
                autoSaveEscIds = !string.IsNullOrWhiteSpace( tmp.Prop.AutoSaveFillRtfIds )? tmp.Prop.AutoSaveFillRtfIds.Split( ',' ):new string[0],
                editType = fi.DirectFill ? 1 : 2,
                editCaption = "",//目前没有意义
                icon = funcidconf.icon,
                iconProp = funcidconf.iconProp,
                transId = fi.LinkId,
                title = title1, 
                caption = fi.FuncName,
                showType,
                tabs = scenarios,
                data = new object(),
                linkName = fi.LinkName,
                lists = new List<object>(),
                rtts = GetRtts(tbl),
                pages = new List<object>(),
                triggers = triggerList,
                appId = "",    
                isOuterLink = fi.IsOuterLink,
                linkUserId = fi.LinkUserId,
                linkUserName = fi.LinkUserName,
                hasAutoSaveEscRtf = !string.IsNullOrWhiteSpace(tmp.Prop.AutoSaveFillRtfIds) && tmp.Prop.AutoSaveFillRtfIds.Split(',').Length  > 0,
                promptNextFill = tmp.Prop.PromptNext,
                o,
                nfsrule = fm.MbFormProp.ManualRules,
                watermarking = fi.ESWaterMarking,
                waterMarkingUseRange = fi.WaterMarkingUseRange,
                waterMarkingUseType = fi.WaterMarkingUseType,
                sts = fm.GetStsXmlToJson(),
                qryOnly = tmp.QryOnly,
                prtCfgXml = fi.PrtCfg,
                noSaveNoPrint = tmp.Prop.NoSaveNoPrint,
                canprt = fm.innerBook.GetCaseBook().canPrintCase,
                canCreateCase = acl.create,
                forbiddenCopyNew = tmp.Prop.ForbiddenCopyNew,
                forbiddenSearch = tmp.Prop.ForbiddenSearch,
                xlCss = fm.innerBook.WebBook.m_oXlBookData.cssLst,
                needFillRowEntryOnFlush = fm.innerBook.CanAutoSaveAfterFill(),
                forceRefresh = fm.innerBook.WebBook.thisBook.CloseAfterSave || fm.innerBook.WebBook.thisBook.wftId != 0
            });
        }

        /// <summary>
        /// Builds label/value items for the given field ids at row idx. Ids missing from RtfIndex,
        /// or without a field name, are skipped. When listTitleFldId matches a field, that field's
        /// name is written back through the ref parameter.
        /// </summary>
        private List<LabelV> GetListItems(MbForm fm, IESFormTable dt, string[] fldIds, int listTitleFldId, int idx, ref string listTitleFldName)
        {
            string tableName = "";
            string fldName = "";
            int rttId = 0;
            List<LabelV> fldUis = new List<LabelV>();
            string txt = "";
            string val = "";
            foreach (string x in fldIds)
            {
                // The part after the first dot is taken as the field id, so "12.34" gives 34 and
                // "34" stays 34; "1.2.3" gives 2.
                string rtfRttId = (x.IndexOf(".") > -1) ? x.Split('.')[1] : x;
                var rtfId = rtfRttId.ToInt32();
                if (!fm.MbFormData.RtfIndex.ContainsKey(rtfId))
                {
                    continue;
                }
                fm.MbFormData.GetTableAndFldNameByRtfId(rtfId, out tableName, out fldName, out rttId);
                if (string.IsNullOrWhiteSpace(fldName))
                    continue;
                if (listTitleFldId > 0 && listTitleFldId == rtfId)
                {
                    listTitleFldName = fldName;
                }
                val = dt.FldValue(rtfId, idx);
                // The display text falls back to the raw value when the UI text is empty.
                txt = dt.GetFldUiProp(rtfId, idx).Txt;
                if ( string.IsNullOrEmpty( txt ) )
                {
                    txt = val;
                }
                // The item id has the form rttId.rtfId; for example, table 5 and field 7 give
                // "5.7".
                fldUis.Add(new LabelV
                {
                    id = rttId + "." + rtfId,
                    label = fldName,
                    v = val,
                    txt = txt
                });
            }
            return fldUis;
        }



        /// <summary>
        /// Flattens the table definitions into anonymous objects for the client, one entry per
        /// table, with its fields nested inside.
        /// </summary>
        private List<object> GetRtts(ESRtTables tableList)
        {
            var tbls = new List<object>();

            foreach (var tbl in tableList)
            {
                var flds = new List<object>();
                foreach(var fld in tbl.Fields)
                {
                    flds.Add(new
                    {
                        baseType = fld.SpecialBaseType == CESEnum_SpecialBaseType.str ? (int)CESEnum_BaseType.esBaseTypeNText : (int)fld.BaseType, //特殊处理SyncMemo 为备注
                        name = fld.FullName,
                        headMark = fld.HeadMark,
                        id = fld.Id,
                        qryTag = $"{tbl.Id}.{fld.Id}",
                        cname = fld.Name,
                        nnull = fld.NotNull,
                        list = new List<string> { },
                        dto = fld.StdId,
                        stdType = fld.StdType,
                        style = tbl.Style,
                        rttId = tbl.Id
                    });
                }
                tbls.Add(new
                {
                    id = tbl.Id,
                    cname = tbl.Name,
                    style = (int)tbl.Style,
                    flds = flds
                });
            }

            return tbls;
        }

        /// <summary>
        /// Fetches the picture picNo into WorkDir. If it is found, the picture is copied as newNo
        /// plus its extension and attached to the field, and SetFile2Fld's result is returned.
        /// Otherwise the field's current source path supplies the extension, and the method returns
        /// true without changing the field, or false if there is no source. fileType is set on both
        /// successful paths.
        /// </summary>
        private bool UpdatePicFld(MbForm fm,String picNo, int rtfId ,int rowIndex, string newNo, ref string fileType)
        {
            ESCasePic pic = new ESCasePic();
            pic.Connect(st, "", thisConn.localDBKey);
            var tempdir = WorkDir;
            var map = pic.GetPicsToLocal( picNo, tempdir, true);
            if ( map.ContainsKey( picNo))
            {
                fileType = Path.GetExtension(map[picNo]);
                // Example: newNo "X" and extension ".jpg" give WorkDir, a directory separator,
                // then "X.jpg". File.Copy is called without overwrite, so it throws if that target
                // file already exists.
                tempdir = tempdir + Path.DirectorySeparatorChar + newNo + fileType;
                System.IO.File.Copy(map[picNo], tempdir);
                return fm.SetFile2Fld(tempdir, rtfId,  rowIndex, "", "",null);
            }
            // newNo is a by-value parameter, so this assignment does not reach the caller.
            newNo = picNo;
            tempdir = fm.GetFldSource( rtfId, rowIndex);
            if ( string.IsNullOrEmpty(tempdir))
            {
                return false;
            }
            fileType = Path.GetExtension(tempdir);
            return true;
        }

        /// <summary>
        /// Removes row i from table rttId of the form found by kk; any exception becomes error -1
        /// with its message.
        /// </summary>
        [HttpPost]
        public ApiResult RemoveRow()
        {
            try
            {
                var kk = Request["kk"];
                var rttId = Request["rttId"].ToInt32();
                var rowIndex = Request["i"].ToInt32();
                var crossTabInput = Request["crossTabInput"].ToInt32();

                var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);

                var res = fm.RemoveRow(rttId, rowIndex, crossTabInput);
                return Api(res);
            }
            catch (Exception e)
            {
                return Api(-1, e.Message);
            }
        }

        /// <summary>
        /// Saves the form as a temporary work item and closes it on success. Posted values are
        /// bound before saving. Errors are logged and returned through errMsg rather than thrown.
        /// </summary>
        private bool _SaveTempWi(out string errMsg,out string rtId)
        {
            errMsg = "";
            rtId = "";

            try
            {
                var kk = Request["kk"];

                //四、保存
                var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
                rtId = fm.MbFormProp.RtId;
                string signJson = Request["positionMain"];
                // positionMain is a JSON object of string pairs. Each pair becomes
                // key:value:table, and the pairs are joined with "|"; for example {"a":"1"} gives
                // "a:1:" followed by GetRtfTableOfKey("a").
                Dictionary<string, string> signs = JsonConvert.DeserializeObject<Dictionary<string, string>>(signJson);
                string locations = signs == null ? "" :
                        string.Join("|", signs.Select(x => x.Key + ":" + x.Value + ":" + fm.GetRtfTableOfKey(x.Key)));

                BindFormFldVals(fm);
                
                if (!fm.SaveTempWi(locations))
                {
                    errMsg = fm.ErrInfo.ToString();
                    StateManager.log.log(errMsg);
                    return false;
                }

                //五、关闭
                CloseForm(kk, "", "");
                return true;
            }
            catch (Exception e)
            {
                errMsg = e.ToString();
                StateManager.log.log("_saveform failed: " + errMsg);
                return false; ;
            }
        }
        /// <summary>
        /// Returns an empty success result, or -1 with the error text collected by _SaveTempWi.
        /// </summary>
        [Visitor]
        [HttpPost]
        public ApiResult SaveTempWi()
        {
            string errMsg = "";
            string rtId = "";
            if (_SaveTempWi(out errMsg,out rtId))
                return Api("");
            return Api(-1, errMsg);
        }

        /// <summary>
        /// Accepts a detail row. Picture fields are handled first so that fldMap holds the stored
        /// file name for each one. Then all posted values are bound and the form accepts the row
        /// together with the map.
        /// </summary>
        [Visitor]
        [HttpPost]
        public ApiResult AcceptDetEntry()
        {
            try
            {

                var kk = Request["kk"];
                var rttId = Request["rttId"].ToInt32();
                var rowIndex = Request["rowIndex"].ToInt32();

                //四、保存
                var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);

                //处理各个页面控件的值, 边界：num float long datetime

                //fldMap:仅包含控件
                var formValues = Request.Form.ToNameValueCollection();
                Dictionary<string, string> fldMap = new Dictionary<string, string>();

                // Only picture fields of tables with the posted rttId that also appear in the form
                // post are processed; the other fields go through the normal binding below.
                foreach (var table in fm.Tables.Values.Where(x => x.RttId == rttId))
                {
                    foreach (var fld in table.Flds())
                    {
                        if (formValues.AllKeys.Contains("F" + fld.RtfId) &&
                            fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                        {
                            var newNo = Pubfunc.RandomNo();
                            string type = "";
                            // An unchanged picture value with a known source keeps its current
                            // file. The map entry is the posted value plus the source's extension,
                            // and no new copy is made.
                            if (table.FldValue(fld.RtfId, rowIndex) == formValues["F" + fld.RtfId])
                            {
                                var picNo = table.FldSource(fld.RtfId, rowIndex);
                                if (!string.IsNullOrEmpty(picNo))
                                {
                                    type = Path.GetExtension(picNo);
                                    // Map keys have the form F{rtfId}-{rowIndex}; for example
                                    // field 12 on row 3 gives "F12-3".
                                    fldMap.Add("F" + fld.RtfId + "-" + rowIndex, formValues["F" + fld.RtfId] + type);
                                    continue;
                                }

                            }
                            
                            // A changed picture is copied under a fresh random number. On success
                            // the posted value is replaced with that number, so the binding below
                            // stores the new number without an extension.
                            if (UpdatePicFld(fm, formValues["F" + fld.RtfId],  fld.RtfId, rowIndex , newNo, ref type))
                            {
                                fldMap.Add("F" + fld.RtfId + "-" + rowIndex, newNo + type);
                                //此处不必加P2的扩展名
                                formValues["F" + fld.RtfId] = newNo;
                            }
                        }
                    }
                }

                MbFormHelper._SetFldValueWithFormValue(formValues, fm, rttId ,rowIndex);

                // The result of AcceptDetEntry is returned directly; any exception becomes -1 with
                // its message.
                return Api(fm.AcceptDetEntry(rttId, rowIndex, fldMap));
            }
            catch (Exception e)
            {
                return Api(-1, e.Message);
            }
        }
        /// <summary>
        /// Posted values are bound before the new row is added, so the form's current state is
        /// applied first. The row argument, -1 by default, is passed through unchanged.
        /// </summary>
        [Visitor]
        public ApiResult AddEmptyRow(int row = -1)
        {
            try
            {
                string kk = Request["kk"];
                int rttId = Request["rttId"].ToInt32();
                int crossTabInput = Request["crossTabInput"].ToInt32();
                MbForm fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
                MbFormHelper._SetFldValueWithFormValue(Request.Form, fm);
                return Api(fm.AddEmptyRow(rttId, crossTabInput: crossTabInput, row: row));
            }
            catch (Exception e)
            {
                return Api(-1, e.Message);
            }

        }
        /// <summary>
        /// ValidateInput(false) lets the posted value v contain markup without ASP.NET request
        /// validation rejecting the request.
        /// </summary>
        [ValidateInput(false)]
        [Visitor]
        public ApiResult FldChanged()
        {

            try
            {
                StateManager.log.log( "call fldchanged");
                var kk = Request["kk"];
                var rtfId = Request["rtfId"].ToInt32();
                var rowIndex = Request["rowIndex"].ToInt32();
                var cols = Request["rows"].ToInt32();
                var txt = Request.Form["v"];
                var coerce = false;
                if (Request["coerce"].ToInt32() == 1)
                    coerce = true;
                String jsonMsg = "";
                string errMsg = "";
                // A missing kk returns -1 with a JSON message carrying reason 2.
                if ( string.IsNullOrEmpty( kk))
                {
                    errMsg = "输入参数有错，没有给出 kk";
                    jsonMsg = JsonConvert.SerializeObject(new
                    {
                        reason = 2,
                        msg = errMsg
                    });
                    return Api(-1, jsonMsg);
                }

                var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session, false);
                // If no form is found for kk, an empty result is returned instead of an error.
                if (fm == null)
                    return Api();

                int rttId = fm.RttIdOf( rtfId);
                // An unknown field, where rttId is 0, is returned as a normal result that carries
                // reason 4 and the form's error text.
                if (rttId == 0)
                {
                    jsonMsg = JsonConvert.SerializeObject(new
                    {
                        reason = 4,
                        msg = fm.ErrInfo.ToString()
                    });
                    return Api(ConvertHelper.ToJsonObj<dynamic>(jsonMsg));
                }
                //如果交叉表，则行号需要转换一下
                if ( cols != 0)
                {
                    var rows = fm.GetCrossMark( rttId);
                    if ( rows != 0)
                    {
                        int rowsPerCase = 0;

                        var xlBook = fm.innerBook.WebBook;
                        // Row counts are read from the book's T{rttId}_2 and T{rttId}_1 tables.
                        // rowsPerCase comes from T{rttId}_1, and rows2 is not used afterwards.
                        var prm = xlBook.xlTables.GetByName(string.Format("T{0}_{1}", rttId, 2));
                        var rows2 =prm.RecNum;
                        prm = xlBook.xlTables.GetByName(string.Format("T{0}_{1}", rttId, 1));
                        rowsPerCase = prm.RecNum;
                        // Only cross mark 1 converts the index. Example: cols 3, rowIndex 7 and
                        // rowsPerCase 5 give x 2 and y 1, so the new index is 2*5+1 = 11.
                        if (rows == 1)
                        {
                            int x = rowIndex / cols;
                            int y = rowIndex - x * cols;
                            rowIndex = x * rowsPerCase + y;
                        }
                    }
                }

                // Posted values are bound for this row and field before the change is evaluated,
                // so FldChanged sees the current inputs.
                MbFormHelper._SetFldValueWithFormValue(Request.Form, fm, rttId ,rowIndex, rtfId);


                // FldChanged returns a JSON string, which is parsed into a dynamic object before
                // being returned. coerce is true only when the posted coerce value is 1, and the
                // last argument is true only when dv is exactly "1".
                jsonMsg=fm.FldChanged(txt, rtfId, rowIndex, coerce, Request["dv"] == "1");
                return Api(ConvertHelper.ToJsonObj<dynamic>(jsonMsg));
            }
            catch (Exception e)
            {
                return Api(-1, e.Message);
            }
        }


        /// <summary>
        /// Binds the posted values and flushes them into the form. There is no try block, so
        /// exceptions are not turned into error results here.
        /// </summary>
        [ValidateInput(false)]
        [Visitor]
        public ApiResult FlushData(string kk)
        {
            var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
            BindFormFldVals(fm);
            fm.FlushData();
            return Api();
        }
        /// <summary>
        /// Saves the form and reports its outcome through out values. Every out value is first
        /// given an empty default. Optional texts are copied only when the form set them, so
        /// callers get "" otherwise.
        /// </summary>
        private bool _SaveForm(out string errMsg, out string rtId, out string rcId, out string wiId, out string tasksInfo,
            out string promptNextMsg,out string okDesc, out string updId, out bool promptNextSilent,
            out int notNullFldId, out bool promptNext, out bool promptPrint)
        {
            errMsg = "";
            rcId = "";
            rtId = "";
            wiId = "";
            tasksInfo= "";
            promptNextMsg = "";
            okDesc = "";
            updId = "";
            promptNextSilent = false;
            notNullFldId = 0;
            promptNext = false;
            promptPrint = false;
            try
            {
                var kk = Request["kk"];

                //四、保存
                var fm = MbFormHelper._GetCurrentFm(kk, HttpContext, Session);
                rtId = fm.MbFormProp.RtId;
                rcId = fm.MbFormProp.RcId;
                wiId = fm.MbFormProp.WiId;
                var signJson = Request["positionMain"];
                var signs = JsonConvert.DeserializeObject<Dictionary<string, string>>(signJson);
                var locations = signs == null ? "" :
                    string.Join( "|",
                        signs.Select( x => x.Key + ":" + x.Value + ":" + fm.GetRtfTableOfKey( x.Key) ) );

                BindFormFldVals(fm);
                var selectedUsers = Request["selectedUsers"];
                // selectedUsers is passed to Save as posted, together with the signature locations
                // and the session.
                if ( !fm.Save(selectedUsers, locations , Session))
                {
                    errMsg = fm.ErrInfo.ToString();
                    // On failure, the first not-null field id is reported alongside the error
                    // text.
                    notNullFldId = fm.FirstNotNullFId;
                    StateManager.log.log(errMsg);
                    return false;
                }

                if (!string.IsNullOrEmpty(fm.TasksInfo))
                {
                    tasksInfo = fm.TasksInfo;
                }
                if (!string.IsNullOrEmpty(fm.UpdId))
                {
                    updId = fm.UpdId;
                }
                if (!string.IsNullOrEmpty(fm.PromptNextMsg))
                {
                    promptNextMsg = fm.PromptNextMsg;
                }
                if(!string.IsNullOrEmpty( fm.OkDesc))
                {
                    okDesc = fm.OkDesc;
                }
                promptNextSilent = fm.PromptNextSilent;
                promptNext = fm.PromptNext;
                // promptPrint is true only when the form requests a print prompt and the case book
                // allows printing.
                promptPrint = fm.PromptPrint
                    && fm.innerBook.GetCaseBook().canPrintCase;
                return true;
            }
            catch (Exception e)
            {
                // Any exception, including one from lookup or binding, is logged and reported as a
                // failed save.
                errMsg = e.ToString();
                StateManager.log.log( "_saveform failed: " + errMsg);
                return false; ;
            }

        }
    }
}
