/*
 * Each action serves one dashboard widget or table-selection panel as a partial view, reading its
 * ids from the request and returning no data of its own. The widget actions first load the
 * component by its cid and expose it as ViewBag.Component. The table actions build table lists and
 * column trees for the current user from BaseInfo.UserModel. All values reach the views only
 * through ViewBag, so each view depends on the keys its action sets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Data;
using MiviBex.Common;
using MiviBex.Model;
using MiviBex.BLL;

namespace MiviBex.Web.Controllers
{
    /// <summary>
    /// 综合分析-dgn展示控制器
    /// </summary>
    public partial class AnalysisController : BaseAuthController
    {
        /// <summary>
        /// 按钮组件
        /// </summary>
        public ActionResult LoadDgnButton()
        {
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel model = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid });
            //设置页面标签
            ViewBag.Component = model;

            //获取栏目ZNode
            ViewBag.ZNodes = ES_BIDashBoardBLL.GetZNode(BaseInfo.UserModel);

            //根据仪表台ID获取所有组件
            List<ES_BIComponentModel> loList = ES_BIComponentBLL.GetList(new ES_BIComponentModel() { ObjId = model.ObjId });
            // When the component list is null, FilterList is never set, so the view must handle
            // its absence.
            if (loList != null)
            {
                // Only sibling components on the same dashboard (same ObjId) whose Type equals 2
                // are passed on as filters.
                ViewBag.FilterList = loList.Where(o => o.Type == 2).ToList();
            }
            return PartialView("_DgnButton");
        }

        /// <summary>
        /// 时钟控件
        /// </summary>
        public ActionResult LoadClock()
        {
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel model = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid });
            //设置页面标签
            ViewBag.Component = model;
            return PartialView("_DgnClock");
        }

        /// <summary>
        /// 综合分析-数据分析 表选择
        /// </summary>
        public ActionResult LoadDgnFilter()
        {
            int cid = ConvertHelper.ToInt32(Request["cid"]);
            ES_BIComponentModel model = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cid });
            //设置页面标签
            ViewBag.Component = model;

            // The full table list is narrowed by GetAnalysisTableList against the current user
            // before it reaches the view.
            List<ES_BITableModel> loList = ES_BITableBLL.GetList();
            ViewBag.TableList = ES_BITableBLL.GetAnalysisTableList(loList, BaseInfo.UserModel);

            //取栏目树形菜单
            ViewBag.ZNodes = ES_BITableBLL.GetZNode(BaseInfo.UserModel);

            return PartialView("_DgnFilter");
        }

        /// <summary>
        /// 综合分析-数据浏览 表选择，图管理页跳转到此，通过判断request“objId”是否为空来判断是仪表台还是图管理
        /// </summary>
        public ActionResult LoadTableBrowser()
        {
            if (Request["objId"] != null)
            {
                // ObjId is set only when the key is present; otherwise the view sees null for it.
                ViewBag.ObjId = ConvertHelper.ToInt32(Request["objId"]);
            }

            ViewBag.TableList = ES_BITableBLL.GetList();

            //IsMobile设置
            ViewBag.IsMobile = CommonHelper.IsMoblie(Request.UserAgent);
            // The column tree is built only for non-mobile clients, so the mobile view receives no
            // ZNodes.
            if (!ViewBag.IsMobile)
            {
                ViewBag.ZNodes = ES_BITableBLL.GetZNode(BaseInfo.UserModel);
            }

            //获取是否是管理员
            ViewBag.IsAdmin = ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel);

            // The cast is needed because ViewBag is dynamic; it keeps the view-name choice a plain
            // bool test.
            return PartialView((bool)ViewBag.IsMobile ? "_DgnTableBrowserPad" : "_DgnTableBrowser");
        }

        /// <summary>
        /// 预览表
        /// </summary>
        public ActionResult LoadDgnTablePreview()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            string errMsg = "";
            ES_BITableModel table = ES_BITableBLL.Get(new ES_BITableModel() { TableId = tableId });
            // DataView is rewritten with ToSqlTop(100) before GetTable, so GetTable runs the
            // rewritten query for the preview.
            table.DataView = table.DataView.ToSqlTop(100);
            ViewBag.Table = ES_BITableBLL.GetTable(table, BaseInfo.UserModel, ref errMsg);

            // The preview's analysis permissions are resolved from the requested tableId and the
            // current user.
            ViewBag.AclOfAnalysis = ES_DtDesignAclBLL.AclOfAnalysis(tableId, BaseInfo.UserModel);
            return PartialView("_DgnTablePreview");
        }
    }
}
