/*
 * Serves the mobile form endpoints. NewForm creates an MbForm, either empty or copied from another
 * open form or a stored case. It applies query values to fields, registers the form in session
 * state and builds one JSON payload of pages, ranges, triggers, rules and template settings.
 * CloseForm closes a form found by key, or releases a case lock when no open form is found. The
 * public-link flow logs in through a login cached under "outlink". That cache holds one tuple per
 * db + "_" + rtId: enabled flag, login name, token and session id. LoginWithOuterLink writes these
 * tuples, GetJwtTokenForLoginWithOuterLink reads them, and NewFormFromOuterLink then redirects to
 * the mobile fill page.
 */
using EsWeb.Models;
using static EsWeb.Models.Layout;
using EsWeb.Utility;
using ESBasic;
using ESWeb10;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Mvc;

using CLDBCommon;
using System.Data;

namespace EsWeb.Controllers
{
    [EsWeb.Auth]
    [ValidateInput(false)]
    public partial class MbFormController : MbFormBaseController
    {
        #region 获取配置

        /// <summary>
        /// Returns only the client config from AddJsConfgOnForm, with the third argument fixed to
        /// false; NewForm passes fm.MbFormProp.CanSaveTempWi there instead.
        /// </summary>
        public ApiResult GetGlobalJsConfig(bool device = false, string url = "")
        {
            return Api(new { config = AddJsConfgOnForm(st, device, false, url) });
        }
        #endregion

        #region 辅助方法

        /// <summary>
        /// Replaces fm.Charts with a new list and adds one loaded chart for each chart item that
        /// has a positive ChartId, across every range of the scenario.
        /// </summary>
        private void SetChartPostbackFlds(MbForm fm, MbScenario ms)
        {
            fm.Charts = new List<MbChart>();
            System.Collections.Generic.List<int> fldList = new System.Collections.Generic.List<int>();
            MbChartRepository chartReponse = new MbChartRepository(st);
            foreach (MbRange range in ms.RangeList)
            {
                // Both conditions are required, while RangeHasChart tests only the show type, so a
                // chart item with ChartId 0 makes NewForm call this method but adds no chart.
                foreach (MbRangeItem item in range.Items.Where(i=>i.ShowType == Enum_MbInventoryItemAdvShowType.isChart && i.ChartId >0))
                {
                    MbChart chart = chartReponse.GetOne(item.ChartId);
                    foreach (MbChartItem sItem in chart.Items)
                    {
                        fldList.Add(sItem.RtfId);
                    }
                    fm.Charts.Add(chart);
                }
            }
        }

        //清除表或文件的占用
        private void ReleaseRc(string rcId, string wiId)
        {
            // Checks the case state of rcId and checks it back in through cESM only when it is
            // open and the opener's name equals the current login user name; cases opened by
            // anyone else are left alone.
            cRepCaseRepo repo = new cRepCaseRepo();
            repo.Connect(st, "", "");
            cRepCase rp = null;
            // CheckState fills rp by reference, and rp is read only when the call reports success.
            if (repo.CheckState(rcId, ref rp))
            {
                if (rp.Opened && rp.OpenByName == st.loginInfo.userName)
                {
                    cESM repo2 = new cESM();
                    repo2.Connect(st, "", "");
                    repo2.CheckIn(rcId, wiId, true, true);
                }
            }
        }

        #endregion

        #region 关闭fm表单

        /// <summary>
        /// Finds the form key from the argument or, failing that, from the request's "kk" value.
        /// With no key, or no form under the key, it answers res 0, and in the second case it first
        /// releases rcId if one was given. A failed Close answers res -1 with the form's error
        /// text. The payload is a JSON string passed to Api, not an object.
        /// </summary>
        [VisitorAttribute]
        public ApiResult CloseForm(string lastKK = "", string rcId = "", string wiId = "")
        {
            string result = JsonConvert.SerializeObject(new { res = 0 });
            try
            {
                if (string.IsNullOrEmpty(lastKK))
                    lastKK = Request["kk"];
                if (string.IsNullOrEmpty(lastKK))
                {
                    return Api(result);
                }

                MbForm fm = MbFormHelper._GetCurrentFm(lastKK, EsWeb.Utility.Extensions.GetHttpContext(Request), Session, false);

                if (fm == null)
                {
                    if (!string.IsNullOrEmpty(rcId))
                        ReleaseRc(rcId, wiId);
                    return Api(result);
                }
                // Close takes the session, so the form is closed against the same session it was
                // looked up in.
                if (!fm.Close(Session))
                {
                    result = JsonConvert.SerializeObject(new { res = -1, desc = fm.ErrInfo.ToString() });
                }
                return Api(result);
            }
            catch (Exception ee)
            {
                // Any exception, including one from a lookup or from Close, becomes an Api result
                // with code -1 and the exception message.
                return Api(-1, JsonConvert.SerializeObject(new { res = -1, desc = ee.Message }));
            }
            finally
            {
                // The finally block runs after every return above, so "lastRepref" and "lastKK"
                // leave the session however the close ended; errors while removing them are
                // swallowed.
                try
                {

                    Session.Remove("lastRepref");
                    Session.Remove("lastKK");

                }
                catch { }
            }

        }

        #endregion

        #region 判断是否嵌套查询

        /// <summary>
        /// Returns true at the first range with any item shown as a chart; an empty list returns
        /// false.
        /// </summary>
        public bool RangeHasChart(List<MbRange> list)
        {
            foreach (MbRange range in list)
            {
                if (range.Items.Where(i => i.ShowType == Enum_MbInventoryItemAdvShowType.isChart).Count() > 0)
                {
                    return true;
                }
            }
            return false;
        }

        #endregion
        #region 获取选项
        /// <summary>
        /// Starts from a plain object, so a non-null value comes back even when the field has no
        /// input data source or no matching entry.
        /// </summary>
        private object GetOptions(MbForm fm, RtFld fld)
        {
            object options = new object();
            string ds = Util.GetInputDsName(fld);
            if (!string.IsNullOrEmpty(ds))
            {
                //下拉网格
                if (fld.UiProp.InputDsType == CESEnum_InputDsType.dropdown && fm.MbFormData.Dropdowns.ContainsKey(ds))
                {
                    options = fm.MbFormData.Dropdowns[ds];
                }
                if (fld.UiProp.InputDsType == CESEnum_InputDsType.tree && fm.MbFormData.Dropdowns.ContainsKey(ds))
                {
                    options = fm.MbFormData.Dropdowns[ds];
                }
                //表单控件
                if (fld.UiProp.InputDsType == CESEnum_InputDsType.formControl && fm.MbFormData.FormControl.ContainsKey(ds))
                {
                    FormControlInfo fci = (FormControlInfo)fm.MbFormData.FormControl[ds];
                    string data = fci.data;
                    // An empty splitChar falls back to a comma. For data "a,,b" with splitChar "",
                    // the list is ["a","b"], because empty entries are dropped.
                    string[] splitChar = new string[] { fci.splitChar == "" ? "," : fci.splitChar };
                    List<string> dataList = data.Split(splitChar, StringSplitOptions.RemoveEmptyEntries).ToList();
                    options = dataList;
                }
            }
            return options;
        }
        #endregion

        #region 公共链接登录

        //获取缓存
        private bool GetJwtTokenForLoginWithOuterLink(ref String jwtToken, ref String sesId, string db, string rtId)
        {
            // Returns true only when the cache exists, has an entry for db + "_" + rtId, that
            // entry is enabled and its token is non-empty. Only then are jwtToken and sesId set
            // from Item3 and Item4.
            var isOuterLinks = WebCache.Get<Dictionary<string, Tuple<bool, string, string, string>>>("outlink");
            if (isOuterLinks == null || !isOuterLinks.ContainsKey(db + "_" + rtId))
            {
                return false;
            }

            Tuple<bool, string, string, string> isOuterLink = isOuterLinks[db + "_" + rtId];

            if (!isOuterLink.Item1)
                return false;
            jwtToken = isOuterLink.Item3;

            if (String.IsNullOrEmpty(jwtToken))
            {
                return false;
            }

            sesId = isOuterLink.Item4;

            return true;
        }

        /// <summary>
        /// On the first call for a key it looks up the function info by link id on the static
        /// connection, with its db set to the requested one. For an outer link it resolves the user
        /// from LinkUserId, or the "WxUser" login when that id is 0, and caches (true, login, "",
        /// ""). A link that is not outer, or a missing user, throws instead of caching. It then
        /// logs in with the cached login name and returns st on success.
        /// </summary>
        private CESTypeConnState LoginWithOuterLink(ref String jwtToken, string db, string rtId)
        {
            //登录验证
            var isOuterLinks = WebCache.Get<Dictionary<string, Tuple<bool, string, string, string>>>("outlink");
            if (isOuterLinks == null)
            {
                isOuterLinks = new Dictionary<string, Tuple<bool, string, string, string>>();
                WebCache.Set("outlink", isOuterLinks, 20d);
            }

            ESUser loginUser = null;

            if (!isOuterLinks.ContainsKey(db + "_" + rtId))
            {
                // This placeholder is never stored; only a tuple built from a found user reaches
                // the cache.
                Tuple<bool, string, string, string> isOuterLink = new Tuple<bool, string, string, string>(false, "", "", "");
                CESTypeConnState dummy = StateManager.StaticConn;
                dummy.db = db;
                MbFuncInfoRepository _respo = new MbFuncInfoRepository(dummy);
                MbFuncInfo fInfo = _respo.GetFuncInfoByLinkId(rtId);
                if (fInfo == null)
                {
                    throw new System.Exception(_respo.ErrDescription);
                }

                if (fInfo.IsOuterLink)
                {
                    ESUserRepo uRepo = new ESUserRepo();
                    uRepo.Connect(dummy, "", "");
                    if (fInfo.LinkUserId != 0)
                        loginUser = uRepo.GetOne(fInfo.LinkUserId);
                    else
                        loginUser = uRepo.GetOne("WxUser", CESEnum_KeyName.esbylogin);

                    if (loginUser != null)
                    {
                        isOuterLink = new Tuple<bool, string, string, string>(true, loginUser.Login, "", "");
                        isOuterLinks[db + "_" + rtId] = isOuterLink;
                    }
                    else
                    {
                        throw new System.Exception(uRepo.ErrDescription);

                    }
                }
                else
                {
                    throw new System.Exception(string.Format(Util.GetString(mRm, "R0", "当前链接未启用或已失效，请与客服联系，谢谢！")));
                }
            }

            Tuple<bool, string, string, string> item = isOuterLinks[db + "_" + rtId];
            if (item.Item1)
            {
                //启用了
                bool greenWay = false;
                CESEnum_LoginErrResult errRes = CESEnum_LoginErrResult.kLoginNoError;
                // Logs in with the cached login name (Item2) against the configured server host
                // and port.
                if (!LoginFromMobile(ref jwtToken, ref loginUser,
                    StateManager.ServerInfo.Host, StateManager.ServerInfo.Port, db, item.Item2, "", ref greenWay,
                    ref errRes, CESEnum_LoginType.logESWeb, 2, 0, "", ""))
                {
                    // Dropping the entry makes the next call look up the function info and user
                    // again.
                    isOuterLinks.Remove(db + "_" + rtId);
                    // kLoginError gets its own message naming the login; any other failure reports
                    // m_err.
                    if (errRes == CESEnum_LoginErrResult.kLoginError)
                    {
                        throw new System.Exception(string.Format(Util.GetString(mRm, "R84676", "{0} 设置了不能多点同时登录，请重新选择用户，或者更改用户属性。"), item.Item2));
                    }
                    else
                        throw new System.Exception(m_err.ToString());
                }
                else
                {
                    // Keeps the enabled flag and login name and adds the new token and the
                    // connection's session id. NewFormFromOuterLink later compares that session id
                    // with st to decide whether to log in again.
                    isOuterLinks[db + "_" + rtId] = new Tuple<bool, string, string, string>(item.Item1, item.Item2, jwtToken, thisConn.m_stateForEsCore3.loginInfo.sesId);
                    return st;
                }
            }
            // Reached only when the cached entry's enabled flag is false.
            return default(CESTypeConnState);
        }

        //通过公共链接新建表单
        [AllowAnonymous]
        public string NewFormFromOuterLink(string db, string rtId, string data)
        {
            try
            {
                string cookie = "";
                string sesId = "";

                // Logs in again unless the current connection exists, is assigned, is on the same
                // db, has a cached token for this link and has the same session id as the cache.
                if (thisConn == null || st.assigned == 0 || String.CompareOrdinal(st.db, db) != 0
                    || !GetJwtTokenForLoginWithOuterLink(ref cookie, ref sesId, db, rtId)
                    || String.CompareOrdinal(st.loginInfo.sesId, sesId) != 0)
                {
                    LoginWithOuterLink(ref cookie, db, rtId);
                }

                cUserTmpAcl userTmp = null;

                // Without new-case rights on this template the anonymous session is logged out and
                // the message text is returned as the response body.
                if (!IESWebCore.GetInstance().UserCanNewCase(st, rtId, st.loginInfo.userId, ref userTmp))
                {
                    BaseLogOut();
                    return Util.GetString(mRm, "R291", "您没有此模板的填报权限");
                }


                // Passes the token to the mobile page as estoken, with each value URL-encoded;
                // data is added only when given.
                string url = "../iesweb/m.html#/form-fill?op=1&rtId=" + HttpUtility.UrlEncode(rtId) + "&db=" + HttpUtility.UrlEncode(db) + "&estoken=" + HttpUtility.UrlEncode(cookie);

                if (!String.IsNullOrEmpty(data))
                {
                    url += "&data=" + HttpUtility.UrlEncode(data);
                }
                Response.Redirect(url);
                return "";
            }
            catch (Exception exp)
            {
                // Errors, including those thrown by LoginWithOuterLink, come back as plain message
                // text.
                return exp.Message;
            }
        }

        #endregion

        [AllowAnonymous]
        public ApiResult KeepAlive()
        {
            // Anonymous and with no payload, so a client can call it without being logged in.
            return Api();
        }
        #region 新建
        /// <summary>
        /// 新建
        /// </summary>
        [VisitorAttribute]
        public ActionResult NewForm(string rtId, string lastKK = "", string dftRtId = "", int hasTransData = 0, int directFill = 0, string db = "", string tk = "", string copyKK = "", string copyRcId = "", string url = "")
        {
            // outLink becomes true in the result only when a db was passed; it has no other effect
            // here.
            string outLink = "0";
            if (!string.IsNullOrEmpty(db))
            {
                outLink = "1";
            }
            if (!IsLogin)
            {
                if (!VisitorAuth(rtId, true))
                {
                    EchoError(-1, Util.GetString(mRm, "R83186", "连接不存在"));
                }
            }
            cUserTmpAcl userTmp = null;
            // IESWeb logins are checked against the WeChat MP menu rights, so userTmp stays null
            // on that path and NewCase gets a null ACL.
            if (st.loginInfo.loginType == CESEnum_LoginType.logIESWeb)
            {
                if (!HasAuthByWxMpMenu(rtId))
                {
                    return Api(-1, Util.GetString(mRm, "R291", "您没有此模板的填报权限"));
                }
            }
            else
            {
                if (!IESWebCore.GetInstance().UserCanNewCase(st, rtId, st.loginInfo.userId, ref userTmp))
                {
                    BaseLogOut();
                    return Api(-1, Util.GetString(mRm, "R291", "您没有此模板的填报权限"));
                }
            }

            //刷新aspsessionid，防止用户登录之后，一直开表单没有访问服务器
            WebUtility.SetAspSessionIdCookie(this);
            MbForm fm = new MbForm(rtId, thisConn, this.HttpContext);
            if (!string.IsNullOrEmpty(lastKK))
                lastKK = lastKK.Replace('_', ' ');//防止空格作为加号传入而，服务器被替换成空格

            // copyKK takes precedence. When only copyRcId is given, the case is opened in a
            // separate MbForm that the finally block closes after NewCase.
            if (!string.IsNullOrEmpty(copyKK) || !string.IsNullOrEmpty(copyRcId))
            {
                MbForm oldFm = null;
                if (!string.IsNullOrEmpty(copyKK))
                    oldFm = MbFormHelper._GetCurrentFm(copyKK, this.HttpContext, Session, true);
                else
                {
                    oldFm = new MbForm(rtId, this.thisConn, this.HttpContext);
                    bool greenLight = false;
                    if (!oldFm.OpenCase(copyRcId, ref greenLight, true, true, "", false, false))
                    {
                        return Api(oldFm.ErrInfo.ErrNumber, oldFm.ErrInfo.ErrDescription);
                    }

                }

                try
                {
                    // The copy path passes an empty tk and lastKK and no transferred data,
                    // whatever the request sent.
                    if (!fm.NewCase(addRecent: true, hasTransData: false, tk: "", lastKK: "", copyFm: oldFm, userTmpAcl: userTmp))
                    {
                        // On failure the previous form named by lastKK is closed before the error
                        // is returned.
                        CloseForm(lastKK);
                        return Api(fm.ErrInfo.ErrNumber, fm.ErrInfo.ErrDescription);
                    }
                }
                finally
                {
                    if (!string.IsNullOrEmpty(copyRcId))
                        oldFm.Close(Session);
                }
            }
            else
            {
                if (!fm.NewCase(addRecent: true, hasTransData: hasTransData == 1, tk: tk, lastKK: lastKK, userTmpAcl: userTmp))
                {
                    CloseForm(lastKK);
                    return Api(fm.ErrInfo.ErrNumber, fm.ErrInfo.ErrDescription);
                }
            }

            // After a successful NewCase the previous form is closed, so reopening from another
            // form does not leave the old one registered.
            if (!string.IsNullOrEmpty(lastKK))
            {
                CloseForm(lastKK);
            }

            var mbFuncInfo = fm.MbFuncInfo;
            if (mbFuncInfo != null)
            {
                // Only with directFill 1 are DirectFill and the optional DirectFillName copied
                // onto the form properties.
                if (directFill == 1)
                {
                    fm.MbFormProp.DirectFill = mbFuncInfo.DirectFill;
                    fm.MbFormProp.RtName = !string.IsNullOrEmpty(mbFuncInfo.DirectFillName) ? mbFuncInfo.DirectFillName : fm.MbFormProp.RtName;
                }
            }
            fm.MbFormProp.DftRtId = dftRtId;


            int fldId = 0;
            string val;
            //表单中的控件中的MacrosForControl宏
            foreach (string key in EsWeb.Utility.Extensions.QueryKeys(this.Request))
            {
                // Query keys such as "F123" set field 123 to that key's value through FldChanged.
                // Keys like "Fx", whose rest is not an integer, are skipped.
                if (key[0] == 'F' && int.TryParse(key.Substring(1), out fldId))
                {
                    val = this.Request.QueryString[key];
                    fm.FldChanged(val, fldId, 0, false, false);
                }
            }

            // The form is registered in session state only when NewCase produced a key.
            if (!string.IsNullOrEmpty(fm.MbFormProp.kk))
            {
                StateManager.AddForm(fm, Session);
            }

            object conf = AddJsConfgOnForm(st, fm.NeedDeviceAccess(), fm.MbFormProp.CanSaveTempWi, url);
            var scena = fm.MbScenarioObj;

            var viewModel = new MbFormViewModel(fm.MbFormProp, fm.MbFormData, scena, st, mbFuncInfo);

            if (viewModel.ErrInfo.ErrNumber != 0)
            {
                return Api(viewModel.ErrInfo.ErrNumber, viewModel.ErrInfo.ErrDescription);
            }

            // Charts are loaded only when some range has a chart item, since SetChartPostbackFlds
            // replaces fm.Charts.
            bool hasChart = RangeHasChart(scena.RangeList);
            if (hasChart == true)
            {
                SetChartPostbackFlds(fm, scena);
            }

            //规则列表
            if (mbFuncInfo == null)
            {
                return Api(-1, Util.GetString(mRm, "R83186", "连接不存在"));
            }
            ESRtTableRepo rep3 = new ESRtTableRepo();
            rep3.Connect(st, "", "");
            // Loads the link's rule tables from the local database, column style; a null result
            // returns the repository error.
            ESRtTables esRtTables = rep3.GetAll_Local(mbFuncInfo.LinkId, DBHelper.CreateDba2Local(Util.localDbKey(st), ""), CESEnum_TabStyle.byCol, false, false, false);
            if (esRtTables == null)
            {
                return Api(rep3.ErrNumber, rep3.ErrDescription);
            }

            ESHomeRepo hrepo = new ESHomeRepo();
            hrepo.Connect(st, "", "");
            ESHome esHome = hrepo.GetOne(true);
            // The attachment limit comes from the home settings and is stored on the form.
            fm.AttLimit = esHome.AttLimit;

            List<object> pages = new List<object>();
            int showType = 0;
            List<Trigger> triggers = new List<Trigger>();
            List<object> actionBar = new List<object>();

            MbChartRepository chartRepo = new MbChartRepository(st);
            var scenaRangeList = scena.RangeList;

            if (!string.IsNullOrEmpty(scena.ActionBar))
            {
                actionBar.Add(scena.ActionBar.ToJsonObj<EsWeb.Models.ActionBar>());
            }

            // Builds a single page entry. InitRanges fills the triggers list passed to it, and
            // that list is returned as triggers below. Print-style scenarios get the title "_prt";
            // all others use their TId.
            pages.Add(new
            {
                style = "solid",
                align = "top",
                ranges = new List<object>(),
                textOnly = false,
                pages = InitPages(scena),
                rts = InitRanges(scenaRangeList, esRtTables, fm, triggers, chartRepo, true),
                title = scena.ScenarioType != Enum_ScenarioType.PrintStyle ? scena.TId.ToString() : "_prt",
                showType = scena.ShowType,
                kk = fm.MbFormProp.kk
            });

            showType = (int)scena.ShowType;

            cTmpRepo cTmpRepo = new cTmpRepo();
            cTmpRepo.Connect(st, "", "");
            // Loads the template from the local database by LinkId; its Prop supplies the
            // auto-save field ids, PromptNext and NoSaveNoPrint.
            cTmp cTmp = cTmpRepo.GetOne_Local(mbFuncInfo.LinkId, thisConn.localDBKey);
            if (cTmp == null)
            {
                return Api(cTmpRepo.ErrNumber, cTmpRepo.ErrDescription);
            }
            // A blank IconProp yields a default IconProp rather than parsing JSON.
            IconProp iconProp = !string.IsNullOrWhiteSpace(mbFuncInfo.IconProp) ? mbFuncInfo.IconProp.ToJsonObj<IconProp>() : new IconProp();

            MakeWaterMarkingWrapper(mbFuncInfo);
            // postType is Manual unless the function is direct fill. autowxFlds is true whenever
            // AutoSaveFillRtfIds is non-blank, because Split returns at least one element for a
            // non-empty string. postCase is set when the book closes after saving or has a
            // non-zero wftId.
            return Api(new
            {
                actionBar = actionBar,
                wsIds = !string.IsNullOrWhiteSpace(cTmp.Prop.AutoSaveFillRtfIds) ? cTmp.Prop.AutoSaveFillRtfIds.Split(',') : new string[] { },
                postType = !mbFuncInfo.DirectFill ? (int)CESEnum_MbPostType.Manual : (int)CESEnum_MbPostType.DirectPost,
                postTip = "",
                iconName = iconProp.icon,
                iconColor = iconProp.iconProp,
                linkId = mbFuncInfo.LinkId,
                ttl = Util.GetString(mRm, "R84686", "填报:") + mbFuncInfo.FuncName,
                other = mbFuncInfo.FuncName,
                showType = showType,
                pages = pages,
                @ref = new object(),
                title = mbFuncInfo.LinkName,
                charts = new List<object>(),
                rtts = GetRtts(esRtTables),
                converterFlds = new List<object>(),
                triggers = triggers,
                todoApt = GetAutoActiveFld(cTmp.Prop, esRtTables),
                isOuterLink = mbFuncInfo.IsOuterLink,
                linkUserId = mbFuncInfo.LinkUserId,
                linkUserName = mbFuncInfo.LinkUserName,
                autowxFlds = !string.IsNullOrWhiteSpace(cTmp.Prop.AutoSaveFillRtfIds) ? cTmp.Prop.AutoSaveFillRtfIds.Split(',').Length > 0 : false,
                promptNext = cTmp.Prop.PromptNext,
                config = conf,
                outLink = outLink == "1" ? true : false,
                manualRules = fm.MbFormProp.ManualRules,
                preSaveRules = fm.MbFormProp.PreSaveRules,
                WaterMark = mbFuncInfo.ESWaterMarking,
                WaterMarkingUseRange = mbFuncInfo.WaterMarkingUseRange,
                WaterMarkingUseType = mbFuncInfo.WaterMarkingUseType,
                stsXml = fm.GetStsXmlToJson(),
                qryOnly = cTmp.QryOnly,
                prtCfg = mbFuncInfo.PrtCfg,
                noSaveNoPrint = cTmp.Prop.NoSaveNoPrint,
                canPrintCase = fm.innerBook.GetCaseBook().canPrintCase,
                xlSheets = fm.innerBook.WebBook.m_oXlBookData.cssLst,
                canAutoSave = fm.innerBook.CanAutoSaveAfterFill(),
                postCase = fm.innerBook.WebBook.thisBook.CloseAfterSave || fm.innerBook.WebBook.thisBook.wftId != 0,
                useOrgKwMap = fm.MbFormProp.RcId
            });
        }

        /// <summary>
        /// With no page list, a tab scenario gets one page titled "simple" listing every range id,
        /// and any other show type gets one untitled-by-page entry per range, titled with its
        /// RangeId. With a page list, each page lists the ranges whose PageId matches. For example,
        /// ranges 1 and 2 on page 10 and range 3 on page 99, with only page 10 defined, give one
        /// page with parts ["1","2"] and range 3 appears nowhere.
        /// </summary>
        private List<Page> InitPages(MbScenario scena)
        {
            List<Page> p = new List<Page>();

            if (scena.PageList == null || scena.PageList.Count == 0)
            {
                if (scena.ShowType == Enum_ScenarioShowType.tab)
                {
                    p.Add(new Page { title = "simple", parts = scena.RangeList.Select(r => r.RangeId.ToString()).ToList() });
                }
                else
                {
                    p.AddRange(scena.RangeList.Select(r => new Page { title = r.RangeId.ToString() }));
                }

                return p;
            }

            p.AddRange(scena.PageList.Select(page => new Page { title = page.PageTitle, parts = scena.RangeList.Where(r => r.PageId == page.PageId).Select(r => r.RangeId.ToString()).ToList() }));

            return p;
        }
        #endregion
    }


}
