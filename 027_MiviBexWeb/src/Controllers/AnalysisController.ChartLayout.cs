/*
 * Serves the chart-editor panels of the analysis controller as partial views. LoadCLayOut takes a
 * posted component and, when its chart type changes, resets its size and label position. It then
 * copies the edited properties onto the stored component and updates or adds its analysis fields.
 * Finally it reloads the component, regenerates its SQL, and renders the layout with the
 * component's table and the source table data. The source data is kept in PelleLio under a
 * per-table, per-session key for two minutes. The filter, drill and map-match actions start from
 * LoadComponentData and add what each panel needs.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Data;
using System.Security.Policy;
using MiviBex.Model;
using MiviBex.Common;
using MiviBex.BLL;
using System.Drawing.Imaging;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        public ActionResult LoadCLayOut()
        {
            var request = this.GetRequest();
            // cid selects the stored component, while the posted Component JSON carries the edited
            // values that are merged into it below.
            var cid = request["cid"].ToInt32();
            var postComponent = request["Component"].ToJsonObj<ES_BIComponentModel>();

            ES_BIComponentModel component = ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = cid });
            if (component != null && postComponent != null)
            {
                // Size and label position are reset only when the type changes, so a size the user
                // set survives edits that keep the type; for example, switching to Histogram sets
                // size "100" and label position "inside".
                if (component.ChartType != postComponent.ChartType)
                {
                    // Pie-like, progress and line types share small sizes, bar-like types 80–90
                    // and gauges 40; any type not listed here gets "0".
                    switch (postComponent.ChartType)
                    {
                        case (int)EChartType.Circle:
                            component.ChartSize = "70";
                            break;
                        case (int)EChartType.Ring:
                            component.ChartSize = "70";
                            break;
                        case (int)EChartType.Petal:
                            component.ChartSize = "70";
                            break;
                        case (int)EChartType.LineMarker:
                            component.ChartSize = "75";
                            break;
                        case (int)EChartType.Histogram:
                            component.ChartSize = "100";
                            break;
                        case (int)EChartType.Bar:
                            component.ChartSize = "80";
                            break;
                        case (int)EChartType.BarGradient:
                            component.ChartSize = "80";
                            break;
                        case (int)EChartType.Cylinder:
                            component.ChartSize = "80";
                            break;
                        case (int)EChartType.Pyramid:
                            component.ChartSize = "80";
                            break;
                        case (int)EChartType.MultiBar:
                            component.ChartSize = "90";
                            break;
                        case (int)EChartType.StackBar:
                            component.ChartSize = "90";
                            break;
                        case (int)EChartType.ProgressBar:
                            component.ChartSize = "70";
                            break;
                        case (int)EChartType.Gauge:
                            component.ChartSize = "40";
                            break;
                        case (int)EChartType.GaugeR:
                            component.ChartSize = "40";
                            break;
                        default:
                            component.ChartSize = "0";
                            break;
                    }
                    var cstyle = component != null ? component.GetStylesJson() : new ES_BIComponentStyle();
                    // The label position is rewritten only when one was already set, so an empty
                    // position stays empty: Cylinder, MultiBar and StackBar get insideTop,
                    // Histogram gets inside, and every other type gets top.
                    if (!String.IsNullOrWhiteSpace(cstyle.QuotaShowPos))
                    {
                        var sarry = new int[] { (int)EChartType.Cylinder, (int)EChartType.MultiBar, (int)EChartType.StackBar };
                        if (sarry.Any(o => o == postComponent.ChartType))
                        {
                            cstyle.QuotaShowPos = "insideTop";
                        }
                        else if (postComponent.ChartType == (int)EChartType.Histogram)
                        {
                            cstyle.QuotaShowPos = "inside";
                        }
                        else
                        {
                            cstyle.QuotaShowPos = "top";
                        }
                    }
                    // The restyled JSON is written into Styles before the Update below, which
                    // saves it together with the new chart type.
                    component.Styles = cstyle.ToJson();
                }
                // These copies run whether or not the chart type changed.
                component.ChartType = postComponent.ChartType;
                component.Title = postComponent.Title;
                component.TitleHtml = postComponent.TitleHtml;
                component.TableId = postComponent.TableId;
                component.ChartStyle = postComponent.ChartStyle;
                component.ChartColor = postComponent.ChartColor;
                component.DTFullData = postComponent.DTFullData;
                ES_BIComponentBLL.Update(component);//更新组件信息

                // Field processing needs the component's table, because the DateTime checks look
                // fields up in Table.FieldList.
                if (component.Table != null)
                {
                    foreach (var afld in postComponent.AnalyseFldList)
                    {
                        // A positive AFId marks an existing analysis field, which is updated; any
                        // other value is a new field, which is added.
                        if (afld.AFId > 0)
                        {
                            // A date-formatted field drops date grouping, while a field on a
                            // DateTime column that has no grouping falls back to Day.
                            if (afld.FormatType == (int)EAFFormat.Date)
                            {
                                afld.DateGroupType = (int)EDateGroupType.None;
                            }
                            else if (afld.TableFldId > 0)
                            {
                                ES_BITableFieldModel mod = component.Table.FieldList.FirstOrDefault(o => o.TableFldId == afld.TableFldId);
                                if (mod != null && mod.DataField != null)
                                {
                                    if (mod.DataField.BaseType == (int)EDataFieldType.DateTime)
                                    {
                                        if (afld.DateGroupType == (int)EDateGroupType.None)
                                        {
                                            afld.DateGroupType = (int)EDateGroupType.Day;
                                        }
                                    }
                                }
                            }
                            // Only existing fields have Rename passed through
                            // RegexHelper.SqlFilter before saving.
                            afld.Rename = RegexHelper.SqlFilter(afld.Rename);
                            ES_BIAnalyseFldBLL.Update(afld);
                        }
                        else
                        {
                            //除仪表盘外，数值轴上的计数度量改为求和
                            afld.SumMode = component.ChartType != (int)EChartType.GaugeR && component.ChartType != (int)EChartType.GaugeRing && afld.SumMode == (int)ESumMode.Count && afld.Axis == (int)EAxis.Value ? (int)ESumMode.Sum3 : afld.SumMode;
                            // Unlike existing fields, a new field on a DateTime column is always
                            // set to Day grouping, even if it arrived with another grouping.
                            if (afld.TableFldId > 0)
                            {
                                ES_BITableFieldModel mod = component.Table.FieldList.FirstOrDefault(o => o.TableFldId == afld.TableFldId);
                                if (mod != null && mod.DataField != null)
                                {
                                    if (mod.DataField.BaseType == (int)EDataFieldType.DateTime)
                                    {
                                        afld.DateGroupType = (int)EDateGroupType.Day;
                                    }
                                }
                            }
                            else if (afld.TableFldId == -1)
                            {
                                // TableFldId -1 marks a count of all rows; its sum mode and
                                // localized name overwrite whatever the Sum3 rule above produced.
                                afld.SumMode = (int)ESumMode.CountAll;
                                afld.Rename = LangHelper.GetString("R65046");
                            }
                            ES_BIAnalyseFldBLL.Add(afld);
                        }
                    }
                    // DeleteStatus runs once, keyed by component id, after every field has been
                    // added or updated.
                    ES_BIAnalyseFldBLL.DeleteStatus(component.CId);
                }

                //生成SQL
                component = ES_BIComponentBLL.Get(new ES_BIComponentModel { CId = cid });
                // The component is re-read first so the SQL is generated from the fields just
                // saved; the second Update stores that SQL.
                component.SQLTxt = ES_BIComponentBLL.GenSQLTxt(component);//SQL询问
                ES_BIComponentBLL.Update(component);
            }

            // The ErrMsg assignment below runs before the source table load, so ErrMsg reflects
            // only the component table's message.
            string msg = "";
            ViewBag.Component = component;
            
            ViewBag.Board = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel { ObjId = component.ObjId });
            ViewBag.CTable = ES_BIComponentBLL.GetTable(component, BaseInfo.UserModel, ref msg);//组件
            ViewBag.ErrMsg = msg;
            // The key joins the table id and the session id, so each session keeps its own copy of
            // each table's data.
            var backKey = "BackData_" + component.TableId + "_" + Session.SessionID;
            var dt = PelleLio.Get(backKey) as DataTable;
            // On a miss the table is queried and stored for two minutes, so later loads within
            // that window reuse it instead of querying again.
            if (dt == null)
            {
                dt = ES_BITableBLL.GetTable(ES_BITableBLL.Get(new ES_BITableModel { TableId = component.TableId }), BaseInfo.UserModel, ref msg);//表
                PelleLio.Set(backKey, dt, DateTime.Now.AddMinutes(2));
            }
            ViewBag.BITable = dt;
            return PartialView("_CELayOut", ViewBag.Table);
        }

        public ActionResult LoadCEFilter()
        {
            var component = LoadComponentData();
            // The panel receives tree nodes built from the fields of the component's table.
            ViewBag.ZNodes = ES_BITableBLL.GetZNodeWithFldByTableId(component.TableId,true);
            return PartialView("_CEFilter");
        }

        public ActionResult LoadCEDrill()
        {
            LoadComponentData();
            var drillId = Request["drillId"].ToInt32();
            // A missing or non-positive drillId yields a blank model, so the panel opens for a new
            // drill rather than an existing one.
            ViewBag.Drill = drillId>0 ? ES_BIAnalyseDrillBLL.Get(new ES_BIAnalyseDrillModel() {DrillId=drillId}) : new ES_BIAnalyseDrillModel();
            return PartialView("_CEDrill");
        }

        public ActionResult LoadCEMapMatch()
        {
            var component = LoadComponentData();
            var tfldId = Request["tfldId"].ToInt32();
            string msg = "";
            // The whole table is loaded here, then narrowed below to the one column being matched.
            DataTable dt=  ES_BITableBLL.GetTable(component.Table, BaseInfo.UserModel, ref msg);
            var mod = component.Table.FieldList.FirstOrDefault(o => o.TableFldId == tfldId);
            if (mod != null)
            {
                // ToTable with true keeps only the distinct values of the chosen column; if tfldId
                // matches no field, neither CTable nor GeoMatchList is set.
                ViewBag.CTable = dt.DefaultView.ToTable(true, new string[] { ES_BITableBLL.GetFldName(mod) });
                ViewBag.GeoMatchList = ES_BITableGeoMatchBLL.GetList(new ES_BITableGeoMatchModel() { TableFldId = tfldId });
            }
            return PartialView("_CEMapMatch");
        }
    }
}
