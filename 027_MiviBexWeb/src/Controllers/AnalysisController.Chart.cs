/*
 * Renders one BI component as a partial view, choosing the view by the component's ChartType. Type
 * 8 becomes a map, any other type above 3 an ECharts chart, and types 3 or lower a table (type 2 a
 * pivot table). Every branch works from the DataTable held in ViewBag.CTable, which is read after
 * LoadComponentData runs.
 */
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Mvc;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        public ActionResult LoadCEChart()
        {
            ES_BIComponentModel component = LoadComponentData();
            if (component.ChartType == 8)
            {
                ES_BIEChartModel eChart = new ES_BIEChartModel();
                ES_BIComponentBLL.InitEChartData(component, ViewBag.CTable, ref eChart);
                ViewBag.EChart = eChart;
                ViewBag.GeoList = BLL.ES_BIGeoBLL.GetList().Where(o => o.GeoType == 1 || o.GeoType == 2).OrderBy(o => o.GeoName).ToList();
                // The first row-axis field is used as the geographic field; without one bound to a
                // table field, Series and LoadMapName stay unset.
                var geoFld = component.AnalyseFldList.FirstOrDefault(o => o.Axis == (int)AnalyseAxisType.Row);
                if (geoFld != null && geoFld.BITableField != null)
                {
                    var matchList = BLL.ES_BITableGeoMatchBLL.GetList(new Model.ES_BITableGeoMatchModel() { TableFldId = geoFld.BITableField.TableFldId });
                    // Starting map id, passed by ref so GetEChartMapSeries can replace it; the
                    // final value is what the view loads as LoadMapName.
                    string geoId = "100000";
                    ViewBag.Series = ES_BIComponentBLL.GetEChartMapSeries(component, ViewBag.CTable, matchList, ref geoId, ViewBag.GeoList);
                    ViewBag.LoadMapName = geoId;
                }
                return PartialView("_DgnMap");
            }
            else if (component.ChartType > 3)
            {
                ES_BIEChartModel eChart = new ES_BIEChartModel();
                ES_BIComponentBLL.InitEChartData(component, ViewBag.CTable, ref eChart);
                ViewBag.EChart = eChart;
                return PartialView("_DgnChart");
            }
            else
            {
                // 表格查询数据
                int pageId = ConvertHelper.ToInt32(Request["pageId"]);
                ES_BIComponentStyle style = component != null ? component.GetStylesJson() : new ES_BIComponentStyle();
                int pageCount = 0;
                DataTable dt = ViewBag.CTable;
                // 表格数据分页
                if (style.ChartPageSize > 0)
                {
                    // Paging runs only for a positive page size; otherwise pageCount stays 0 and
                    // the whole table is shown.
                    dt = dt.Page(pageId, ref pageCount, style.ChartPageSize);
                }
                ViewBag.PageCount = pageCount;
                ViewBag.DataTable = dt;
                // 透视图
                if (component.ChartType == 2)
                {
                    // The pivot is built from the possibly paged table, then serialized to JSON
                    // for the view.
                    List<Dictionary<string, object>> pvtList = ES_BIComponentBLL.GetPivotJSON(dt, (ES_BIComponentModel)ViewBag.Component);
                    ViewBag.TableJson = ConvertHelper.ToJson(pvtList);
                    ViewBag.PvtFld = Request["pvtFld"];
                    ViewBag.PageCount = pageCount;
                    return PartialView("_DgnTable_Pivot");
                }
                else
                {
                    return PartialView("_DgnTable");
                }
            }
        }

    }
}
