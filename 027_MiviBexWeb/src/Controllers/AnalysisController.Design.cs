/*
 * Serves the pages of the dashboard designer. Each action reads ids from the request, loads the
 * matching board, component or table records through the BLL classes, and passes them to a view
 * through ViewBag. Design, DesignData and DesignDataRelation first require a cached session log;
 * without one they render the shared message view instead. LoadDgnEditor skips that check and
 * returns a partial view.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Configuration;
using System.Web.Mvc;
using MiviBex.Common;
using MiviBex.BLL;
using MiviBex.Model;
using Newtonsoft.Json.Linq;
using System.Web.Security;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        /// <summary>
        /// 智能指标设计
        /// </summary>
        /// <returns></returns>
        public ActionResult Design()
        {
            // A null cached session log ends the request here with a localized message, before any
            // request value is read.
            if (ES_SesLogBLL.GetByCache() == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521");
                return View("~/Views/Help/Msg.cshtml");
            }

            GetRequest();
            var objId = ConvertHelper.ToInt32(Request["objId"]);

            var board = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel() { ObjId = objId });
            // A missing board stops the page, so the designer view never renders without
            // ViewBag.Board.
            if (board == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65274");
                return View("~/Views/Help/Msg.cshtml");
            }
            ViewBag.Board = board;
            ViewBag.ZNodes = ES_BIDashBoardBLL.GetZNode(BaseInfo.UserModel, true, objId);
            ViewBag.ComponentList = ES_BIComponentBLL.GetList(new ES_BIComponentModel() { ObjId = objId },true);

            var fromCId = ConvertHelper.ToInt32(Request["fromCId"]);
            // Jump entries are loaded only for a positive fromCId. When the value is absent or
            // zero, ViewBag.JumpList stays unset and the view sees null.
            if (fromCId > 0)
            {
                ViewBag.JumpList = ES_BIComponentJumpBLL.GetList(new ES_BIComponentJumpModel() { CId = fromCId });
            }

            ViewBag.LinkageList =  ES_BILinkageBLL.GetListByObjId(objId);
            ViewBag.Token = BaseInfo.Token;
            return View();
        }

        /// <summary>
        /// 智能指标数据视图
        /// </summary>
        /// <returns></returns>
        public ActionResult DesignData()
        {
            if (ES_SesLogBLL.GetByCache() == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521");
                return View("~/Views/Help/Msg.cshtml");
            }

            GetRequest();
            int boardId= ConvertHelper.ToInt32(Request["objId"]);

            // Unlike Design, this action does not reject a missing board, so ViewBag.Board may be
            // null.
            ViewBag.Board = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel() { ObjId = boardId });

            // Keeps only components bound to a table (TableId > 0). BITableList is projected from
            // this same filtered list, so both lists share order and length.
            var list = ES_BIComponentBLL.GetList(new ES_BIComponentModel() { ObjId = boardId },true).Where(o => o.TableId > 0).ToList();

            ViewBag.BITableList = list.Select(o => o.Table).ToList();
            ViewBag.ComponentList = list;
            return View();
        }

        public ActionResult DesignDataRelation()
        {
            if (ES_SesLogBLL.GetByCache() == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521");
                return View("~/Views/Help/Msg.cshtml");
            }

            int tableId= ConvertHelper.ToInt32(Request["tableId"]);
            // The variable named board holds a table record. If no table matches, the relation
            // entries stay unset but DesignDataRe still renders.
            var board = ES_BITableBLL.Get(new ES_BITableModel() { TableId = tableId });
            if (board != null)
            {
                ViewBag.BITable = board;
                ViewBag.TableReNodeList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel() { TableId=tableId});
                ViewBag.TableReGroupList = ES_BITableReGroupBLL.GetList(new ES_BITableReGroupModel() { TableId = tableId });
                ViewBag.TableRelationList = ES_BITableRelationBLL.GetList(new ES_BITableRelationModel() { TableId = tableId });
            }
            return View("DesignDataRe");
        }

        public ActionResult LoadDgnEditor()
            {
            int cId= ConvertHelper.ToInt32(Request["cid"]);
            var cModel = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cId });
            // Content defaults to an empty string. Only a component with Type 1 and StaticType 1
            // replaces it with its StaticTxt; for example, Type 1 with StaticType 2 still yields
            // "".
            ViewBag.Content = "";
            if (cModel != null && cModel.Type == 1 && cModel.StaticType == 1)
            {
                ViewBag.Content = cModel.StaticTxt;
            }
            ViewBag.Limit = 1000;
                ViewBag.CId = cId;
                return PartialView("_DgnEditor");
            }
        }
}
