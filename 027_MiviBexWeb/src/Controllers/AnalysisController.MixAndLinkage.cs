/*
 * Three actions that build the dashboard design panels for mixing components and for linking one
 * component to others. Each reads integer ids from the request, loads components through the
 * business layer, puts the results in ViewBag and returns a partial view. None of them writes
 * data.
 */
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.UI;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        /// <summary>
        /// 加载道元混搭
        /// </summary>
        public ActionResult LoadToolMix()
        {
            var cid = ConvertHelper.ToInt32(Request["cid"]);
            var type = ConvertHelper.ToInt32(Request["type"]);
            var component = BLL.ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = cid });
            // Type 1 needs a component whose ParentCId is 0, and type 0 needs one whose ParentCId
            // is not 0. If the check fails, the shared message view is shown. Any other type value
            // passes both checks and takes the else branch below.
            if (type == 1 && component.ParentCId != 0)
            {
                ViewBag.Msg = LangHelper.GetString("R65557", "");
                return PartialView("~/Views/Help/Msg.cshtml");
            }
            if (type == 0 && component.ParentCId == 0)
            {
                ViewBag.Msg = LangHelper.GetString("R65558", "");
                return PartialView("~/Views/Help/Msg.cshtml");
            }

            var dashBoard = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel { ObjId = component.ObjId });
            var searchModel = new ES_BIComponentModel();
            searchModel.ObjId = dashBoard.ObjId;
            // Only components of Type 3 on the same dashboard are candidates for mixing.
            var componentList = BLL.ES_BIComponentBLL.GetList(searchModel, false).Where(o => o.Type == 3);
            if (type == 1)
            {
                // The component itself is excluded. A candidate is kept if its ParentCId is 0 or
                // equals its own CId.
                ViewBag.ComponentList = componentList.Where(o => o.CId != cid && (o.ParentCId == 0 || (o.ParentCId > 0 && o.ParentCId == o.CId))).ToList();
            }
            else
            {
                // Keeps all components with the same ParentCId, including the current one.
                ViewBag.ComponentList = componentList.Where(o => o.ParentCId == component.ParentCId).ToList();
            }
            ViewBag.Component = component;
            return PartialView("_DgnMix");
        }

        /// <summary>
        /// 加载道元关联设置
        /// </summary>
        public ActionResult LoadToolLinkageSet()
        {
            var cid = ConvertHelper.ToInt32(Request["cid"]);
            var objId = ConvertHelper.ToInt32(Request["objId"]);
            var componentList = BLL.ES_BIComponentBLL.GetList(new ES_BIComponentModel { ObjId = objId }, false);
            // This is null when cid is not among the components of objId, and the view then
            // receives null.
            var component = componentList.FirstOrDefault(o => o.CId == cid);
            ViewBag.Component = component;
            ViewBag.ComponentList = componentList;
            ViewBag.LinkageList = ES_BILinkageBLL.GetList(new ES_BILinkageModel { CId = cid });
            return PartialView("_DgnLinkageSet");
        }

        /// <summary>
        /// 加载道元关联设置--手工
        /// </summary>
        public ActionResult LoadToolLinkageManual()
        {
            var srcCId = ConvertHelper.ToInt32(Request["srcCId"]);
            var desCId = ConvertHelper.ToInt32(Request["desCId"]);
            var srcComponent = BLL.ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = srcCId });
            var desComponent = BLL.ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = desCId });
            // Each field's Rename is overwritten in place so the view can show the resolved field
            // names for both tables.
            foreach (var item in srcComponent.Table.FieldList)
            {
                item.Rename = ES_BITableBLL.GetFldName(item);
            }
            foreach (var item in desComponent.Table.FieldList)
            {
                item.Rename = ES_BITableBLL.GetFldName(item);
            }
            // This list is set only when the destination has a parent. Otherwise
            // ViewBag.DesComponentList stays unset.
            if (desComponent.ParentCId > 0) ViewBag.DesComponentList = BLL.ES_BIComponentBLL.GetList(new ES_BIComponentModel { ParentCId = desComponent.CId }, false);
            // Loads the manual link rows already saved for this source and destination pair.
            ViewBag.LinkAgeManualList = ES_BILinkAgeManualBLL.GetList(new ES_BILinkAgeManualModel { CId = srcCId, DesCId = desComponent.CId });
            ViewBag.Component = srcComponent;
            ViewBag.DesComponent = desComponent;
            return PartialView("_DgnLinkageManual");
        }
    }
}
