/*
 * Controller actions that load the current component with LoadComponentData and render a partial
 * view for it. LoadToolZoom reads ViewBag.CTable and ViewBag.Component after that call, so it
 * relies on the call having filled them. It then fills ViewBag with data for tables, pivot tables,
 * maps or ECharts, depending on ChartType. The remaining actions only load the component before
 * returning their own view.
 */
using System.Linq;
using System.Web;
using System.Web.Mvc;
using MiviBex.Model;
using MiviBex.BLL;
using MiviBex.Common;
using System.Data;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        public ActionResult LoadToolZoom()
        {
            ES_BIComponentModel com = LoadComponentData();
            ViewBag.DataTable = (DataTable)ViewBag.CTable;

            // Falls back to default styles when no component is loaded, and the ChartType checks
            // below are skipped for a null component.
            ES_BIComponentStyle style = com != null ? com.GetStylesJson() : new ES_BIComponentStyle();
            //获取当前页，页面分页控件加载时所必须的信息
            int pageId = ConvertHelper.ToInt32(Request["pageId"]);
            // pageCount stays 0 unless paging runs, for example when ChartPageSize is 0.
            int pageCount = 0;
            // A missing component returns the view with only the unpaged DataTable set.
            if (com == null)
            {
                return PartialView("_ToolZoom");
            }
            //判断页面的组件类型是图表还是E图
            if (com.ChartType < 4)//判断是图表
            {
                DataTable dt = ViewBag.CTable;
                if (style.ChartPageSize > 0)
                {
                    // Page sets pageCount through ref and replaces dt with the rows for pageId.
                    dt = dt.Page(pageId, ref pageCount, style.ChartPageSize);
                }

                ViewBag.PageCount = pageCount;
                ViewBag.DataTable = dt;

                if (com.ChartType == 2)//判断是透视表
                {
                    // The pivot JSON is built from the possibly paged dt, but with the component
                    // taken from ViewBag.Component rather than com.
                    var pivotJson = ES_BIComponentBLL.GetPivotJSON(dt, (ES_BIComponentModel)ViewBag.Component);
                    ViewBag.TableJson = ConvertHelper.ToJson(pivotJson);
                    ViewBag.PvtFld = Request["pvtFld"];
                }
            }
            else if (com.ChartType == 8)
            {
                // ChartType 8 is tested before the general branch for values above 3, so maps
                // never reach InitEChartData.
                ViewBag.GeoList = ES_BIGeoBLL.GetList(new ES_BIGeoModel(){ ParentGeoId = 100000 }).OrderBy(o => o.GeoName).ToList();
                var XAxis = com.AnalyseFldList.FirstOrDefault(o => o.Axis == (int)AnalyseAxisType.Row);
                // With no row-axis field or no bound table field, ViewBag.Series and
                // ViewBag.LoadMapName stay unset.
                if (XAxis != null && XAxis.BITableField != null)
                {
                    var matchList = ES_BITableGeoMatchBLL.GetList(new ES_BITableGeoMatchModel() { TableFldId = XAxis.BITableField.TableFldId });
                    string parentGeoId = "100000";
                    // parentGeoId goes in as "100000" and may be replaced through ref; its final
                    // value becomes the map name to load.
                    ViewBag.Series = ES_BIComponentBLL.GetEChartMapSeries(com, ViewBag.CTable, matchList, ref parentGeoId, ViewBag.GeoList);
                    ViewBag.LoadMapName = parentGeoId;
                }
            }
            else if (com.ChartType > 3)//判断是E图（数值，饼图等）
            {
                ES_BIEChartModel chartData = new ES_BIEChartModel();
                ES_BIComponentBLL.InitEChartData(com, ViewBag.CTable, ref chartData);
                ViewBag.EChart = chartData;
            }
            return PartialView("_ToolZoom");
        }


        public ActionResult LoadToolViewData()
        {
            LoadComponentData();
            return PartialView("_ToolViewData");
        }

        /// <summary>
        /// Uses the same partial view as LoadToolViewData.
        /// </summary>
        public ActionResult DrillData()
        {
            LoadComponentData();
            return PartialView("_ToolViewData");
        }


        public ActionResult LoadColor()
        {
            LoadComponentData();
            return PartialView("_CEColor");
        }

        public ActionResult LoadColorBg()
        {
            LoadComponentData();

            return PartialView("_CEColorBg");
        }

        public ActionResult LoadColorFld()
        {
            LoadComponentData();

            return PartialView("_CEColorFld");
        }

        public ActionResult LoadColorFont()
        {
            LoadComponentData();

            return PartialView("_CEColorFont");
        }

        public ActionResult LoadAxisMaxFld()
        {
            LoadComponentData();

            return PartialView("_CEAxisMaxFld");
        }
    }
}
