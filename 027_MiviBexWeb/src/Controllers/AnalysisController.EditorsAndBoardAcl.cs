/*
 * Backs a dashboard designer's side panels, with one action per panel and editor. Each action
 * reads an id or type from the request, loads the matching component, dashboard or ACL entries
 * through the business layer, places them in ViewBag, and returns a partial view for the client to
 * insert. The actions keep no state between calls and need no call order. The one shared member is
 * the static GeoTrans table.
 */
using Microsoft.CSharp.RuntimeBinder;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Filters;
using System.Web.Mvc;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        // 新建或修改
        public ActionResult LoadCEEditor()
        {
            //取值
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel component = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid }); //获取组件属性 用于编辑

            // The stored TitleHtml is reused only for a Type 3 component. A missing component or
            // any other type gives an empty string, so the editor opens blank.
            if (component == null || component.Type != 3)
            {
                ViewBag.Content = "";
            }
            else
            {
                ViewBag.Content = component.TitleHtml;
            }

            // Limit and CId go to the view together with Content; the CId is echoed back unchanged
            // from the request.
            ViewBag.Limit = 1000;
            ViewBag.CId = cid;

            return PartialView("_CEEditor");
        }

        // 卷帘窗参数设置  
        public ActionResult LoadCESlider()
        {
            //取值
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel component = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid }); //获取组件属性 用于编辑

            // The component goes to the view even when Get found nothing, so the view receives
            // null in that case.
            ViewBag.Component = component;

            return PartialView("_CESlider");
        }

        // 头部列表 
        public ActionResult LoadESTemplate()
        {
            //取值
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel component = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid }); //获取组件属性 用于编辑
            // rowData must be a JSON array of strings. It is combined with the component and the
            // signed-in user's model to build the template list.
            List<string> lstData = ConvertHelper.ToJsonObj<List<string>>(Request["rowData"]);

            ViewBag.BITmpList = ES_BIComponentBLL.GetESTemplateList(component, lstData, BaseInfo.UserModel);

            return PartialView("_DgnESTemplate");
        }

        //大屏权限
        public ActionResult LoadBoardAcl()
        {
            int objId = ConvertHelper.ToInt32(Request["objId"]);
            ES_BIDashBoardModel board = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel() { ObjId = objId });

            List<ES_AclModel> lstAcl = ES_AclBLL.GetList(new ES_AclModel() { ObjId = objId }, true);
            // Only entries whose AuthBy is 0 or 1 reach the view. For example, entries with AuthBy
            // 0, 1 and 2 leave two items.
            ViewBag.AclList = lstAcl.Where(o => o.AuthBy == 0 || o.AuthBy == 1).ToList<ES_AclModel>();
            ViewBag.Board = board;

            return PartialView("_BoardAcl");
        }

        /// <summary>
        /// 加载大屏，选择用户界面
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadBoardUser()
        {
            int boardId = ConvertHelper.ToInt32(Request["objId"]);
            ES_BIDashBoardModel boardMdl = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel() { ObjId = boardId });
            ViewBag.Board = boardMdl;
            // The user picker and the role picker both load the board by objId; they differ only
            // in which tree feeds ZNode.
            ViewBag.ZNode = ES_DeptBLL.GetZNode(null);
            return PartialView("_BoardUser");
        }
        /// <summary>
        /// 加载大屏，选择角色界面
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadBoardRole()
        {
            int boardId = ConvertHelper.ToInt32(Request["objId"]);
            ES_BIDashBoardModel boardMdl = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel() { ObjId = boardId });
            ViewBag.Board = boardMdl;
            ViewBag.ZNode = ES_RoleBLL.GetRoleClassZNode(null);
            return PartialView("_BoardRole");
        }

        /// <summary>
        /// 加载树型结构
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadTree()
        {
            string type = ConvertHelper.ToString(Request["type"]);
            // Any type other than the exact string "role", including a missing one, takes the
            // department branch.
            if (type == "role")
            {
                ViewBag.ZNode = ES_RoleBLL.GetZNode();
            }
            else
            {
                int authId = ConvertHelper.ToInt32(Request["authId"]);  //是否编辑，编辑时获取编辑的权限信息
                ES_AclModel proAcl = ES_AclBLL.Get(new ES_AclModel() { AuthId = authId });
                // When no ACL entry matches authId, the department tree is built with nothing
                // pre-selected.
                if (proAcl != null) //如果编辑的话，给部门赋值，设置选择的部门
                {
                    // DeptIds is a comma-separated string such as "3,7" that becomes {3, 7}, and
                    // these departments come back pre-selected in the tree.
                    ViewBag.ZNode = ES_DeptBLL.GetZNode(ConvertHelper.ToInt32Array(proAcl.DeptIds, ','));  //获取所有信息，包括Node
                }
                else
                {
                    ViewBag.ZNode = ES_DeptBLL.GetZNode(null);
                }
            }
            return PartialView("_BoardTree");
        }

        /// <summary>
        /// 仪表盘组件图表属性
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadChartProp()
        {
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel component = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid }); //获取组件属性 用于编辑
            ViewBag.Component = component;
            return PartialView("_CEChartProp");
        }

        /// <summary>
        /// Follows the same pattern as LoadChartProp, feeding only the component to a different
        /// partial view.
        /// </summary>
        public ActionResult LoadBarStack()
        {
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel component = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid }); //获取组件属性 用于编辑

            ViewBag.Component = component;
            return PartialView("_CEBarStack");
        }

        /// <summary>
        /// The table is static, so one instance is shared by every request. It pairs each of four
        /// integer keys with one integer value for lookup by key.
        /// </summary>
        public static Dictionary<int, int> GeoTrans = new Dictionary<int, int>()
        {
            {110000,110100},
            {120000,120100},
            {310000,310100},
            {500000,500100}
        };
    }
}
