/*
 * Serves the analysis page and the board editor partials, with every action running under the base
 * authenticated controller. Index turns the user away to a shared message view unless a cached
 * session log exists and the user is an admin or passes the data-analysis check. It then picks a
 * desktop or pad view from the user agent. GetBoard loads a stored board by its id, and NewBoard
 * builds an unsaved one. Both render the same partial.
 */
using System;
using System.Web;
using System.Web.Mvc;
using MiviBex.Model;
using MiviBex.BLL;
using MiviBex.Common;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        [HttpGet]
        public ActionResult Index()
        {
            // The cache check comes before the permission check, so a missing cache shows its own
            // message.
            if (ES_SesLogBLL.GetByCache() == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521", "");
                return View("~/Views/Help/Msg.cshtml");
            }
            else if (!ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel) && !ES_SesLogBLL.CheckDataAnalysis(BaseInfo.UserModel)) 
            {
                ViewBag.Msg = LangHelper.GetString("R65536", "");
                return View("~/Views/Help/Msg.cshtml");
            }
            ViewBag.IsMobile = CommonHelper.IsMoblie(Request.UserAgent);
            // Only the desktop view gets node data; the pad view is rendered without it.
            if (!ViewBag.IsMobile)
            {
                ViewBag.ZNodes = ES_BIDashBoardBLL.GetZNode(BaseInfo.UserModel, false, 0, false, false, false);
            }
            ViewBag.User = BaseInfo.UserModel;
            ViewBag.Token = BaseInfo.Token;
            ES_BIDashBoardBLL.FixInvalidClassId();
            return View(ViewBag.IsMobile ? "IndexPad" : "IndexPC");
            
        }

        #region 看板
        [HttpGet]
        public ActionResult GetBoard()
        {            
            int objId = ConvertHelper.ToInt32(Request["objId"]);
            ViewBag.Board =ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel { ObjId = objId });
            ViewBag.ZNodes = ES_TmpClassBLL.GetZNode();
            ViewBag.User = BaseInfo.UserModel;
            return PartialView("_Board");
        }

        [HttpGet]
        public ActionResult NewBoard()
        {
            int classId = ConvertHelper.ToInt32(Request["ClassId"]);
            ES_BIDashBoardModel model = new ES_BIDashBoardModel { ClassId=classId };
            model.Status = true;
            // A ClassId of zero or less leaves TmpClass unset, so the new board starts with no
            // class attached.
            if (classId>0)
            {
                model.TmpClass = ES_TmpClassBLL.Get(new ES_TmpClassModel{ClassId=model.ClassId});
            }
           
            ViewBag.Board = model;
            ViewBag.ZNodes = ES_TmpClassBLL.GetZNode();

            // This is the same partial as GetBoard, so one view serves both editing and creating.
            return PartialView("_Board", ViewBag.Board);
        }


        #endregion
}
}
