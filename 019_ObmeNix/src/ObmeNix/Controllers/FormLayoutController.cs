/*
 * Backs the page-modelling screens: it lists job functions under a module, offers the templates or
 * queries not yet bound to a function, saves and deletes function records, and opens, saves,
 * previews and copies list and form layouts. Most actions read the connection with
 * CurrentConnState, return early with m_err when conn.assigned is 0, then build a repository or
 * view model on that connection. JSON actions reply with anonymous objects carrying errCode and
 * errMsg, serialized by Json.NET; view actions hand errors to the view through
 * SetErrorIntoViewBag. SaveMbFunc clears the "foli_" cache entry after saving, and SetPreview puts
 * a list model into application state for a separate preview page to read. UploadFile stores
 * images under ~/images/img_file/ and can also write a resized JPEG copy.
 */
using ClESRule;
using ESCore3;
using ObmeNix.Controllers;
using ObmeNix.Models;
using BriroDor;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web;
using System.Web.Mvc;


namespace ObmeNix.Controllers
{
    public partial class FormLayoutController : _BaseController
    {
        public FormLayoutController()
            : base(true)
        {
        }
        /// <summary>
        /// 页面建模入口
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public ActionResult Index()
        {
            // The modelling entry point always opens the function list for module id 0.
            return RedirectToAction("ShowMbFuncs", new { mpId = 0 });
        }
        /// <summary>
        /// 获取某业务模块下的作业功能
        /// </summary>
        /// <param name="mpId"></param>
        /// <returns></returns>
        public ActionResult ShowMbFuncs(int mpId)
        {
            // mpId goes into ViewBag before the connection check, so the view has it on the error
            // paths too.
            ViewBag.mpId = mpId;
            CESTypeConnState conn = CurrentConnState();
            ObmeNix.Models.ShowMbFuncs viewmodel = new Models.ShowMbFuncs(conn);
            // Without a connection, the view gets a model that was never initialised, and the
            // error comes from the base controller's m_err.
            if (conn.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(viewmodel);
            }
            // Init loads the functions for mpId; on failure the same view is shown with the
            // model's own ErrInfo.
            if (!viewmodel.Init(mpId))
            {
                SetErrorIntoViewBag(viewmodel.ErrInfo);
                return View(viewmodel);
            }
            ViewBag.appRoot = WebUtility.GetAppRoot(Request);
            ViewBag.dbType = conn.db;
            // IsAdmin is always false on this page.
            ViewBag.IsAdmin = false;
            return View(viewmodel);
        }
        /// <summary>
        /// Returns JSON with recommandNo, or with an empty "no" key when there is no connection.
        /// errCode comes from mbCore.ErrInfo on every path, so callers must check errCode before
        /// they use the number.
        /// </summary>
        public string GetRecommandMbFuncNo()
        {
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                var errs = new
                {
                    errCode = m_err.ErrNumber,
                    errMsg = m_err.ErrDescription,
                    no = ""
                };
                return JsonConvert.SerializeObject(errs);
            }
            ESMbCore20 mbCore = new ESMbCore20(conn, thisConn.localDBKey);
            string recommandNo = mbCore.RecommandNo();
            var resMsg = new
            {
                errCode = mbCore.ErrInfo.ErrNumber,
                errMsg = mbCore.ErrInfo.ErrDescription,
                recommandNo = recommandNo
            };
            return JsonConvert.SerializeObject(resMsg);
        }
        /// <summary>
        /// Returns the designable templates when type is "form", and the queries for any other
        /// value (null included). Either way, items already bound to a job function are left out.
        /// </summary>
        public string GetTempClass(string type)
        {
            var conn = CurrentConnState();
            if (type == "form")
            {
                cTmpRepo tmpRepo = new cTmpRepo();
                tmpRepo.Connect(conn, "", "");
                List<cTmp> tmps = null;
                bool isAdmin = false;
                // Only the login "admin" (compared case-insensitively) may see every template, and
                // even then only when the ACL rule sets AdminDesignAll; all other users get the
                // designer-filtered list for their user id.
                if (conn.loginInfo.userLogin.ToLower() == "admin")
                {
                    ESGlobalSafeRepo gRepo = new ESGlobalSafeRepo();
                    gRepo.Connect(conn, "", "");
                    CESType_AclRule rule = gRepo.GetAclRule();
                    isAdmin = rule.AdminDesignAll;
                }
                if (isAdmin)
                {
                    tmps = tmpRepo.GetAll("", 0);
                }
                else
                {
                    tmps = tmpRepo.GetAllForDesigner(conn.loginInfo.userId, true);
                }
                MbFuncInfoRepository funcRepo = new MbFuncInfoRepository();
                funcRepo.Connect(conn, "", "");
                List<MbFuncInfo> exists = funcRepo.GetList();
                // Drops any template whose RtId equals the LinkId of an existing function with
                // LinkType 0, the value SaveMbFunc stores for "form". Each template scans the
                // whole function list, so the cost grows as templates × functions.
                var res = tmps.Where(t => exists.Count(n => n.LinkId == t.RtId && n.LinkType == 0) == 0).Select(t => new
                {
                    path = t.Path,
                    id = t.RtId,
                    name = t.RtName,
                    no = t.RtNo
                });
                return JsonConvert.SerializeObject(res);
            }
            else
            {
                ESQryRepo qryRepo = new ESQryRepo();
                qryRepo.Connect(conn, "", "");
                cESQrys qrys = qryRepo.GetAll();
                MbFuncInfoRepository funcRepo = new MbFuncInfoRepository();
                funcRepo.Connect(conn, "", "");
                List<MbFuncInfo> exists = funcRepo.GetList();
                // Queries are matched by Id.ToString() against LinkId with LinkType 1, because
                // LinkId is stored as a string. For example, query 7 is hidden when some function
                // has LinkId "7" and LinkType 1.
                var res = qrys.Where(t => exists.Count(n => n.LinkId == t.Id.ToString() && n.LinkType == 1) == 0).Select(t => new
                {
                    path = t.ClassPath,
                    id = t.Id,
                    no = t.No,
                    name = t.Name
                });
                return JsonConvert.SerializeObject(res);
            }
        }

        /// <summary>
        /// Returns every user's id, login and name wrapped in a data property. No
        /// JsonRequestBehavior is passed, so MVC's default refuses this result on GET requests and
        /// callers must use POST.
        /// </summary>
        public JsonResult GetUsers()
        {
            var conn = CurrentConnState();
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(conn, "", "");
            ESUsers users = userRepo.GetList("", 0, -1, "", false, "", false);
            var res = users.Select(u => new
            {
                id = u.Id,
                login = u.Login,
                name = u.Name
            });
            return this.Json(new { data = res });
        }
        /// <summary>
        /// Loads all fields of table rttId and converts them with WebUtility.ToRtFldList before
        /// serializing.
        /// </summary>
        public string GetRtfs(int rttId)
        {
            var conn = CurrentConnState();
            ESRtFieldRepo rtfRepo = new ESRtFieldRepo();
            rtfRepo.Connect(conn, "", "");
            var res = WebUtility.ToRtFldList(rtfRepo.GetAllFldsInTbl(rttId));
            return JsonConvert.SerializeObject(res);
        }
        /// <summary>
        /// Returns the id and name of each field in the sub-table of query stdId whose DtId equals
        /// dtId.
        /// </summary>
        public string GetFlds(int stdId, int dtId)
        {
            CESTypeConnState conn = CurrentConnState();
            ESQryRepo qryRepo = new ESQryRepo();
            qryRepo.Connect(conn, "", "");
            cESQry qry = qryRepo.GetOne(stdId);
            // Only the first matching sub-table is used. If none matches, FirstOrDefault yields
            // null and the following Select throws ArgumentNullException, so dtId must exist in
            // the query's SubTabs.
            var res = qry.SubTabs.Where(m => m.DtId == dtId).Select(m => m.Flds).FirstOrDefault()
                .Select(t => new
                {
                    id = t.FldId,
                    name = t.FldName
                });
            return JsonConvert.SerializeObject(res);
        }
        /// <summary>
        /// Checks run in this order: no, name, linkId, then a name length of at most 50. Each
        /// failure returns errCode 1 before any connection is opened. The reply's funcId lets the
        /// client pick up the id of the saved record.
        /// </summary>
        public string SaveMbFunc(int id, string no, string name, string type, string linkId, string linkName, int mpId, string icon, int listId = 0, bool enable = true, bool directFill = false, bool isOuterLink = false, int linkUserId = 0)
        {
            string errMsg = "";
            if (string.IsNullOrEmpty(no))
            {
                return JsonConvert.SerializeObject(new { errCode = 1, errMsg = "作业功能编号不得为空" });
            }
            if (string.IsNullOrEmpty(name))
            {
                return JsonConvert.SerializeObject(new { errCode = 1, errMsg = "作业功能名称不得为空" });
            }
            if (string.IsNullOrEmpty(linkId))
            {
                return JsonConvert.SerializeObject(new { errCode = 1, errMsg = "作业功能表单关联档案不得为空" });
            }
            if (name.Length > 50)
            {
                return JsonConvert.SerializeObject(new { errCode = 1, errMsg = "作业功能名称不得超过50个字符" });
            }
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                var ret_err = new
                {
                    errCode = m_err.ErrNumber,
                    errMsg = m_err.ErrDescription,
                    funcId = id
                };
                return JsonConvert.SerializeObject(ret_err);
            }
            MbFuncInfoRepository m = new MbFuncInfoRepository(conn);
            MbFuncInfo mb = new MbFuncInfo();
            mb.FuncId = id;
            mb.FuncNo = no;
            mb.FuncName = name;
            mb.LinkId = linkId;
            mb.LinkName = linkName;
            // "form" maps to LinkType 0 and OpType 1, and every other type maps to LinkType 1 and
            // OpType 3; GetTempClass relies on these LinkType values for its filter.
            mb.LinkType = type == "form" ? 0 : 1;
            mb.OpType = type == "form" ? 1 : 3;
            mb.MpId = mpId;
            mb.FormList = listId;
            mb.Enable = enable;
            mb.DirectFill = directFill;
            mb.IsOuterLink = isOuterLink;
            mb.LinkUserId = linkUserId;
            // An icon is kept only when it starts with "../", which is then removed. For example,
            // "../images/img_file/a.png" becomes "images/img_file/a.png", matching the URL form
            // that UploadFile returns. Any other value clears the icon.
            if (!string.IsNullOrEmpty(icon) && icon.ToLower().StartsWith("../"))
            {
                icon = icon.Substring(3);
            }
            else
            {
                icon = "";
            }
            if (!string.IsNullOrEmpty(icon))
            {
                // Builds an absolute path: the assembly's folder is cut at its last "\bin" and the
                // icon path is appended. For example, "C:\site\bin" plus "images/img_file/a.png"
                // gives "C:\site\images/img_file/a.png". The assembly path must contain "\bin";
                // otherwise LastIndexOf returns -1 and Substring throws.
                string exePath = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath);
                exePath = exePath.Substring(0, exePath.LastIndexOf("\\bin"));
                exePath = Path.Combine(exePath, icon);
                mb.Icon = exePath;
            }
            else
            {
                mb.Icon = "";
            }
            // mb is passed by ref, and the reply's funcId is read back from it after the call.
            m.Save(ref mb, true);
            // The "foli_" cache entry is removed whether or not the save succeeded.
            HttpContext.Cache.Remove("foli_");
            if (m.ErrInfo.ErrNumber != 0)
            {
                errMsg = m.ErrInfo.ErrDescription;
            }
            var ret = new
            {
                errCode = m.ErrInfo.ErrNumber,
                errMsg = errMsg,
                funcId = mb.FuncId
            };
            return JsonConvert.SerializeObject(ret);
        }
        /// <summary>
        /// Unlike most actions here, this one does not check conn.assigned before using the
        /// repository. errCode stays 0 unless Delete returns false.
        /// </summary>
        public string DeleteMbFunc(int funcId)
        {
            CESTypeConnState conn = CurrentConnState();
            MbFuncInfoRepository funcRepo = new MbFuncInfoRepository(conn);
            string errMsg = "";
            int errCode = 0;
            if (!funcRepo.Delete(funcId))
            {
                errCode = funcRepo.ErrInfo.ErrNumber;
                errMsg = funcRepo.ErrInfo.ErrDescription;
            }
            var res = new
            {
                errCode = errCode,
                errMsg = errMsg
            };
            return JsonConvert.SerializeObject(res);
        }
        #region FormLayoutInfo 功能的各显示的布局信息
        /// <summary>
        /// 分组及功能信息
        /// </summary>
        /// <param name="mpId"></param>
        /// <param name="funcId"></param>
        /// <returns></returns>
        public ActionResult FormLayoutInfo(int mpId, int funcId)
        {
            // A connection failure renders the default view with the uninitialised model, while an
            // Init failure switches to the "_Error" view with the model's ErrInfo.
            ViewBag.mpId = mpId;
            CESTypeConnState conn = CurrentConnState();
            ObmeNix.Models.FormLayoutInfo viewmodel = new Models.FormLayoutInfo(conn, funcId);
            if (conn.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(viewmodel);
            }
            if (!viewmodel.Init())
            {
                return View("_Error", viewmodel.ErrInfo);
            }
            return View("FormLayoutInfo", viewmodel);
        }

        /// <summary>
        /// 特定列表功能布局
        /// </summary>
        /// <param name="mpId"></param>
        /// <param name="funcId"></param>
        /// <param name="linkId"></param>
        /// <param name="linkType"></param>
        /// <param name="listId"></param>
        /// <param name="applyTo"></param>
        /// <param name="tabId"></param>
        /// <param name="stdId"></param>
        /// <returns></returns>
        public ActionResult ListDesign(int mpId, int funcId, string linkId, Enum_MbLinkType linkType, int listId = 0, Enum_ListApplyTo applyTo = Enum_ListApplyTo.atModel, int tabId = 0, int stdId = 0)
        {
            // tabId and stdId default to 0 and are passed straight to the list designer model.
            ViewBag.mpId = mpId;
            CESTypeConnState conn = CurrentConnState();
            ObmeNix.Models.ESListDesigner viewmodel = null;
            try
            {
                viewmodel = new Models.ESListDesigner(conn, funcId, linkId, linkType, listId, applyTo, tabId, stdId);
                viewmodel.GetOne();
            }
            catch (Exception err)
            {
                m_err.SetError(err, -1, CESEnum_ErrType.eAPP);
                SetErrorIntoViewBag(m_err);
                viewmodel = new ESListDesigner();
            }
            return View("ListDesign", viewmodel);
        }

        /// <summary>
        /// 功能操作布局情况
        /// </summary>
        /// <param name="mpId"></param>
        /// <param name="funcId"></param>
        /// <param name="linkId"></param>
        /// <param name="linkType"></param>
        /// <param name="scenarioType"></param>
        /// <param name="funcName"></param>
        /// <param name="tId"></param>
        /// <param name="sId"></param>
        /// <returns></returns>
        public ActionResult FormDesign(int mpId, int funcId, string linkId, Enum_MbLinkType linkType, Enum_ScenarioType scenarioType = Enum_ScenarioType.cstInput, string funcName = "", int tId = 0, int sId = 0)
        {
            // Unlike ListDesign, this action checks the connection first and returns ShowError
            // when it is missing.
            ViewBag.mpId = mpId;
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return ShowError(m_err);
            }
            ViewBag.feature = LoginInfo.feature;
            ViewBag.funcName = funcName;
            ObmeNix.Models.ESFormDesigner viewmodel = null;
            try
            {
                // The designer is always opened with show type cstsShow; tId and sId choose what
                // is loaded, and sId 0 is the default.
                viewmodel = new Models.ESFormDesigner(conn, funcId, linkId, linkType, scenarioType, tId, Enum_ScenarioShowType.cstsShow, sId);
                viewmodel.GetOne();
            }
            catch (Exception err)
            {
                m_err.SetError(err, -1, CESEnum_ErrType.eAPP);
                SetErrorIntoViewBag(m_err);
                viewmodel = new ESFormDesigner();
            }
            return View("FormDesign", viewmodel);
        }
        /// <summary>
        /// 保存列表设计器的布局
        /// </summary>
        /// <param name="funcId"></param>
        /// <param name="linkId"></param>
        /// <param name="linkType"></param>
        /// <param name="listId"></param>
        /// <param name="sJson"></param>
        /// <param name="applyTo"></param>
        /// <returns></returns>
        [HttpPost]
        [ValidateInput(false)]
        public string SaveListDesigner(int funcId, string linkId, Enum_MbLinkType linkType, int listId, string sJson, Enum_ListApplyTo applyTo = Enum_ListApplyTo.atModel)
        {
            string errMsg = "";
            if (string.IsNullOrEmpty(sJson))
            {
                errMsg = "列表布局不能为空";
                return JsonConvert.SerializeObject(new { errCode = 1, errMsg = errMsg });
            }
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return JsonConvert.SerializeObject(new { errCode = m_err.ErrNumber, errMsg = m_err.ErrDescription });
            }
            // Saves without calling GetOne first, and passes 0 for both tabId and stdId. A failed
            // save reports errCode 1 with the model's description.
            ObmeNix.Models.ESListDesigner funcLayout = new Models.ESListDesigner(conn, funcId, linkId, linkType, listId, applyTo, 0, 0);
            if (!funcLayout.SaveLayoutInfo(sJson))
            {
                errMsg = funcLayout.ErrInfo.ErrDescription;
                return JsonConvert.SerializeObject(new { errCode = 1, errMsg = errMsg });
            }
            var w = new { errCode = 0, errMsg = "" };
            return JsonConvert.SerializeObject(w);
        }
        /// <summary>
        /// 预览列表布局
        /// </summary>
        /// <param name="funcId"></param>
        /// <param name="linkId"></param>
        /// <param name="linkType"></param>
        /// <param name="rtName"></param>
        /// <param name="json"></param>
        /// <returns></returns>
        [HttpPost]
        public string SetPreview(int funcId, string linkId, int linkType, string rtName, string json)
        {
            // Loads page 1 of the list data for linkId with rtName as the title. The layout comes
            // from the submitted json through PreviewLayoutInfo rather than from the saved layout,
            // so a preview needs no save.
            CESTypeConnState conn = CurrentConnState();
            ObmeNix.Models.MbFormList m = new ObmeNix.Models.MbFormList(linkId, thisConn);
            m.Title = rtName;
            m.GetPage(1);
            ObmeNix.Models.ESListDesigner listLayout = new Models.ESListDesigner(conn, funcId, linkId, (Enum_MbLinkType)linkType, 0, Enum_ListApplyTo.atModel, 0, 0);
            listLayout.GetOne();
            MbList list = new MbList();
            list = listLayout.PreviewLayoutInfo(json);
            m.Layout = list;
            // Application state is shared by all sessions, so two previews of the same linkId
            // overwrite each other under the "FormDataList_" key. The Forms/Preview page finds the
            // entry through the otherInstance query value.
            HttpContext.Application["FormDataList_" + linkId] = m;
            string thisDistUrl = "Forms/Preview?otherInstance=" + linkId;
            StringBuilder linkMenuUrl = new StringBuilder();
            linkMenuUrl.Append(StateManager.AppRoot);
            linkMenuUrl.Append(thisDistUrl);
            // The URL is the app root followed by "Forms/Preview?otherInstance=" and linkId; the
            // client opens it to show the preview.
            var res = new { errCode = 0, url = linkMenuUrl.ToString() };
            return JsonConvert.SerializeObject(res);
        }
        /// <summary>
        /// 保存功能表单设计器
        /// </summary>
        /// <param name="funcId"></param>
        /// <param name="linkId"></param>
        /// <param name="linkType"></param>
        /// <param name="scenarioType"></param>
        /// <param name="sJson"></param>
        /// <param name="tId"></param>
        /// <param name="scenarioShowType"></param>
        /// <returns></returns>
        [HttpPost]
        [ValidateInput(false)]
        public string SaveFormDesigner(int funcId, string linkId, Enum_MbLinkType linkType, Enum_ScenarioType scenarioType, int tId, Enum_ScenarioShowType scenarioShowType, string sJson, int sId = 0, Enum_ScenarioLayout scenarioLayout = Enum_ScenarioLayout.cslVertical)
        {
            string errMsg = "";
            if (string.IsNullOrEmpty(sJson))
            {
                errMsg = "布局不能为空";
                return JsonConvert.SerializeObject(new { errCode = 1, errMsg = errMsg });
            }
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return JsonConvert.SerializeObject(new { errCode = m_err.ErrNumber, errMsg = m_err.ErrDescription });
            }
            ObmeNix.Models.ESFormDesigner funcLayout = new Models.ESFormDesigner(conn, funcId, linkId, linkType, scenarioType, tId, scenarioShowType, sId, scenarioLayout);
            // Unlike SaveListDesigner, the current layout is loaded with GetOne before
            // SaveLayoutInfo applies sJson. A failure returns errCode -1.
            funcLayout.GetOne();
            if (funcLayout.SaveLayoutInfo(sJson))
            {
                return JsonConvert.SerializeObject(new { errCode = 0, errMsg = "" });
            }
            return JsonConvert.SerializeObject(new { errCode = -1, errMsg = funcLayout.ErrInfo.ErrDescription });
        }
        /// <summary>
        /// 保存作业环节与模块的链接
        /// </summary>
        /// <param name="sId"></param>
        /// <param name="tIds"></param>
        /// <returns></returns>
        public string SetFormDesignerLink(int sId, string tIds)
        {
            // Replaces the links of scenario sId using the tIds string; SetLinks parses that
            // string and reports any error in its ErrInfo.
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return JsonConvert.SerializeObject(new { errCode = m_err.ErrNumber, errMsg = m_err.ErrDescription });
            }
            MbScenarioLinkRepository s_linkRepo = new MbScenarioLinkRepository(conn);
            if (!s_linkRepo.SetLinks(sId, tIds))
            {
                return JsonConvert.SerializeObject(new { errCode = s_linkRepo.ErrInfo.ErrNumber, errMsg = s_linkRepo.ErrInfo.ErrDescription });
            }
            return JsonConvert.SerializeObject(new { errCode = 0, errMsg = "", scenarioId = sId });
        }
        /// <summary>
        /// 从另一个作作业环节拷贝布局
        /// </summary>
        /// <param name="funcId"></param>
        /// <param name="linkId"></param>
        /// <param name="sId"></param>
        /// <param name="type"></param>
        /// <param name="copyId"></param>
        /// <returns></returns>
        [HttpPost]
        public string CopyFromDesigner(int funcId, string linkId, int sId, Enum_ScenarioType type, int copyId)
        {
            // Copies the layout of scenario copyId into scenario sId. When sId is 0, a new empty
            // scenario of the given type is created first to receive the copy.
            var conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return JsonConvert.SerializeObject(new { errCode = m_err.ErrNumber, errMsg = m_err.ErrDescription });
            }
            if (sId == 0)
            {
                MbScenarioRepository s_repo = new MbScenarioRepository(conn);
                sId = s_repo.AddEmptyScenario(funcId, type);
                // AddEmptyScenario signals failure with a non-positive id, and then its ErrInfo is
                // returned.
                if (sId <= 0)
                {
                    return JsonConvert.SerializeObject(new { errCode = s_repo.ErrInfo.ErrNumber, errMsg = s_repo.ErrInfo.ErrDescription });
                }
            }
            // The designer is opened on the source scenario copyId, always with link type cltForm.
            // CopyFromDesigner then writes into sId, and sId is returned so the client learns the
            // id of any newly created target.
            ObmeNix.Models.ESFormDesigner funcLayout = new Models.ESFormDesigner(conn, funcId, linkId, Enum_MbLinkType.cltForm, type, 0, Enum_ScenarioShowType.cstsShow, copyId);
            if (funcLayout.CopyFromDesigner(sId))
            {
                return JsonConvert.SerializeObject(new { errCode = 0, errMsg = "", scenarioId = sId });
            }
            return JsonConvert.SerializeObject(new { errCode = -1, errMsg = funcLayout.ErrInfo.ErrDescription });
        }

        /// <summary>
        /// 新增一个WfTask作业环节
        /// </summary>
        /// <param name="funcId"></param>
        /// <returns></returns>
        public string AddEmptyWfTaskScenario(int funcId, string tIds)
        {
            // Creates a scenario of type cstWfTask for funcId and returns its id as scenarioId.
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return JsonConvert.SerializeObject(new { errCode = m_err.ErrNumber, errMsg = m_err.ErrDescription });
            }
            MbScenarioRepository s_repo = new MbScenarioRepository(conn);
            int sId = s_repo.AddEmptyScenario(funcId, Enum_ScenarioType.cstWfTask);
            if (sId <= 0)
            {
                return JsonConvert.SerializeObject(new { errCode = s_repo.ErrInfo.ErrNumber, errMsg = s_repo.ErrInfo.ErrDescription });
            }
            // Links are set only when tIds is non-empty, so an empty tIds leaves the new scenario
            // without links.
            if (!string.IsNullOrEmpty(tIds))
            {
                MbScenarioLinkRepository s_linkRepo = new MbScenarioLinkRepository(conn);
                if (!s_linkRepo.SetLinks(sId, tIds))
                {
                    return JsonConvert.SerializeObject(new { errCode = s_linkRepo.ErrInfo.ErrNumber, errMsg = s_linkRepo.ErrInfo.ErrDescription });
                }
            }
            return JsonConvert.SerializeObject(new { errCode = 0, scenarioId = sId });
        }
        /// <summary>
        /// 删除WfTask作业环节
        /// </summary>
        /// <param name="sId"></param>
        /// <returns></returns>
        public string DeleteWfTaskScenario(int sId)
        {
            // Deletes the scenario first and its links second. When the first delete fails, the
            // links are not touched.
            CESTypeConnState conn = CurrentConnState();
            if (conn.assigned == 0)
            {
                return JsonConvert.SerializeObject(new { errCode = m_err.ErrNumber, errMsg = m_err.ErrDescription });
            }
            MbScenarioRepository s_repo = new MbScenarioRepository(conn);
            if (!s_repo.Delete(sId))
            {
                return JsonConvert.SerializeObject(new { errCode = s_repo.ErrInfo.ErrNumber, errMsg = s_repo.ErrInfo.ErrDescription });
            }
            MbScenarioLinkRepository s_linkRepo = new MbScenarioLinkRepository(conn);
            if (!s_linkRepo.Delete(sId))
            {
                return JsonConvert.SerializeObject(new { errCode = s_linkRepo.ErrInfo.ErrNumber, errMsg = s_linkRepo.ErrInfo.ErrDescription });
            }
            return JsonConvert.SerializeObject(new { errCode = 0 });
        }
        #endregion
        #region 上传文件
        [HttpPost]
        public JsonResult UploadFile()
        {
            // Only the first posted file is handled. Path.GetFileName drops any directory part
            // that the client sent with the name.
            HttpPostedFileBase file = Request.Files[0];
            string fileName = Path.GetFileName(file.FileName);
            if (!IsImageFileName(fileName))
            {
                return Json(new { success = false, fileMsg = "不支持的文件类型" });
            }
            // The original upload is saved under its own name, replacing any existing file of that
            // name in the folder.
            string file_url = Path.Combine(Server.MapPath("~/images/img_file/"), fileName);
            file.SaveAs(file_url);
            int maxWidth = 0;
            int maxHeight = 0;
            // maxWidth and maxHeight are optional form fields; a value that is present but not
            // numeric makes int.Parse throw FormatException.
            if (!string.IsNullOrEmpty(Request.Form["maxWidth"]))
            {
                maxWidth = int.Parse(Request.Form["maxWidth"]);
            }
            if (!string.IsNullOrEmpty(Request.Form["maxHeight"]))
            {
                maxHeight = int.Parse(Request.Form["maxHeight"]);
            }
            // Scaling happens only when both limits are non-zero. With only one set, or neither,
            // the original file is the one returned.
            if (maxWidth != 0 && maxHeight != 0)
            {
                // The scaled name puts "_scaled" before the extension: "logo.png" becomes
                // "logo_scaled.png", and a name without a dot gets "_scaled.jpg". The content is
                // JPEG either way.
                int pos = fileName.LastIndexOf(".");
                string new_file_url = "";
                if (pos >= 0)
                {
                    new_file_url = Path.Combine(Server.MapPath("~/images/img_file/"), fileName.Substring(0, pos) + "_scaled" + fileName.Substring(pos));
                }
                else
                {
                    new_file_url = Path.Combine(Server.MapPath("~/images/img_file/"), fileName + "_scaled.jpg");
                }
                // Image.FromFile keeps the source file locked until it is disposed; the finally
                // block below releases it on both the success and the failure path.
                Image oldIg = Image.FromFile(file_url);
                using (Image ig = new Bitmap(maxWidth, maxHeight))
                using (Graphics g = Graphics.FromImage(ig))
                {
                    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;
                    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                    // The canvas is filled with white first, so transparent areas come out white
                    // in the JPEG, which has no alpha channel.
                    g.Clear(Color.White);
                    // The whole source is stretched to exactly maxWidth × maxHeight and the aspect
                    // ratio is not kept. For example, an 800×600 image with limits 200×200 becomes
                    // 200×200 and is squeezed horizontally.
                    g.DrawImage(oldIg,
                        new Rectangle(0, 0, maxWidth, maxHeight),
                        0,
                        0,
                        oldIg.Width,
                        oldIg.Height,
                        GraphicsUnit.Pixel);
                    try
                    {
                        ig.Save(new_file_url, ImageFormat.Jpeg);
                    }
                    catch (Exception err)
                    {
                        // A failed save returns success false with the exception message; the
                        // finally block still disposes the source image.
                        return Json(new { success = false, fileMsg = err.Message });
                    }
                    finally
                    {
                        oldIg.Dispose();
                    }
                }
                // The name is worked out again with the same rule, so that the returned URL points
                // to the scaled copy rather than the original.
                pos = fileName.LastIndexOf(".");
                if (pos >= 0)
                {
                    fileName = fileName.Substring(0, pos) + "_scaled" + fileName.Substring(pos);
                }
                else
                {
                    fileName += "_scaled.jpg";
                }
            }
            // The returned URL starts with "../", the form SaveMbFunc expects before it turns an
            // icon into an absolute path.
            string fileUrl = "../images/img_file/" + fileName;
            return Json(new { success = true, fileUrl = fileUrl });
        }

        /// <summary>
        /// Accepts a name when its extension appears in the FilenameExtension list of an installed
        /// GDI+ image decoder.
        /// </summary>
        private static bool IsImageFileName(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }
            // A name with no dot at all is accepted without any decoder check.
            if (fileName.IndexOf('.') < 0)
            {
                return true;
            }
            // A name ending in a dot, such as "a.", has an empty extension and is rejected.
            string ext = Path.GetExtension(fileName);
            if (string.IsNullOrEmpty(ext))
            {
                return false;
            }
            // Builds a pattern in the decoders' list format. For "a.png" the pattern is "*.PNG",
            // which is then looked for among each decoder's semicolon-separated, upper-cased
            // extension list.
            string pattern = "*" + ext.ToUpperInvariant();
            return ImageCodecInfo.GetImageDecoders().Any(c => !string.IsNullOrEmpty(c.FilenameExtension)
                && c.FilenameExtension.ToUpperInvariant().Split(';').Contains(pattern));
        }
        #endregion
    }
}
