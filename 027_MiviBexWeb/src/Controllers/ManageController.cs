/*
 * Serves a management page and the partial views it loads. Index needs a cached session log and
 * then has InitModel fill ViewBag with data chosen by the requested view name. The other actions
 * read ids from the request and return partials for editing a theme or data source, listing a data
 * source's native tables, and preparing table registration. DSourceTList and DSourceTReg connect
 * with the current user's connection string and read native table data through ESDataSourceRepo.
 * Exceptions raised while the native table data is read render the shared Help/Msg view with the
 * exception message.
 */
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Mvc;

namespace MiviBex.Web.Controllers
{
    public class ManageController : BaseController
    {
        /// <summary>
        /// The view name picks what goes into ViewBag. Any name without its own case, including
        /// null and "_Style", loads the theme list.
        /// </summary>
        private void InitModel(string view)
        {
            int pageId = MiviBex.Common.ConvertHelper.ToInt32(Request["pageId"]);
            // Page ids below 1 are raised to 1, so 0 or -3 both become 1.
            pageId = pageId < 1 ? 1 : pageId;

            ViewBag.User = BaseInfo.UserModel;

            switch (view)
            {
                case "_Folder":
                    ViewBag.ZNodes = ES_BIDashBoardBLL.GetZNode();
                    break;
                case "_DSource":
                    ViewBag.ZNodes = ES_DataSourceBLL.GetZNode();
                    ViewBag.DBMSType = (int)DBFactory.DBMSType;
                    break;
                case "_WaterMark":
                    ViewBag.WaterMark = ES_BIWaterMarkBLL.Get(new ES_BIWaterMarkModel() { Id = 1 });
                    break;
                case "_Setting":
                    ViewBag.Setting = ES_BISettingBLL.Get();
                    break;
                case "_Style":
                default:
                    ViewBag.List = ES_BIThemeBLL.GetList(null);
                    break;
            }
        }

        /// <summary>
        /// When ES_SesLogBLL.GetByCache returns null, the localized message R65521 is shown through
        /// Help/Msg and InitModel is never run.
        /// </summary>
        public ActionResult Index(string view)
        {
            var user=ES_SesLogBLL.GetByCache();
            if (user == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521");
                return View("~/Views/Help/Msg.cshtml");
            }

            InitModel(view);
            return View();
        }

        public ActionResult StyleInfo()
        {
            // A themeId of zero or less gets a fresh model from ES_BIThemeModel.Init, so the
            // partial can serve both creating and editing a theme.
            int themeId = ConvertHelper.ToInt32(Request["themeId"]);
            if (themeId > 0)
            {
                ViewBag.Theme = ES_BIThemeBLL.Get(new ES_BIThemeModel() { ThemeId = themeId });
            }
            else
            {
                ViewBag.Theme = ES_BIThemeModel.Init();
            }
            return PartialView("_StyleInfo");
        }

        public ActionResult LoadColor()
        {
            return PartialView("~/Views/Analysis/_CEColor.cshtml");
        }

        public ActionResult DSourceInfo()
        {
            var dsId = ConvertHelper.ToInt32(Request["dsId"]);
            // As with themes, an id of zero or less yields an empty model for a new data source.
            ViewBag.DataSource = dsId > 0 ? ES_DataSourceBLL.Get(new ES_DataSourceModel() { DsId = dsId }) : new ES_DataSourceModel();
            return PartialView("_DSourceInfo");
        }

        /// <summary>
        /// Lists the data source's native tables together with their registration state. When dsId
        /// is zero or less, only SearchTxt is set and the partial renders without a list.
        /// </summary>
        public ActionResult DSourceTList() {
            var dsId = ConvertHelper.ToInt32(Request["dsId"]);
            if (dsId > 0)
            {
                var ds = ES_DataSourceBLL.Get(new ES_DataSourceModel() { DsId = dsId });
                ViewBag.DS = ds;

                var rp = new ESDataSourceRepo();
                rp.Connect(BaseInfo.UserModel.Conn, "", "");
                var dbType = CLDBCommon.DBMSTypes.DBMS_SQLSERVER;
                var msg = "";
                var tables = ES_DataTableBLL.GetList(new ES_DataTableModel() { DsId = dsId });
                var list = new List<ES_DataTableModel>();
                try
                {
                    // Each native table is matched by name against the RealName of tables already
                    // registered for this dsId. A match supplies DtName and sets IsReg. Type "T"
                    // gives IsView 0 and any other type gives 1.
                    foreach (var ddt in rp.GetNativeTables(ds.DsName, ref dbType, ref msg))
                    {
                        var de = tables.FirstOrDefault(o => o.RealName == ddt.Name);
                        list.Add(new ES_DataTableModel() { 
                            DtName=de!=null?de.DtName:"",
                            IsView = ddt.type == "T" ? 0 : 1,
                            Schem = ddt.schem,
                            IsReg = de != null,
                            RealName=ddt.Name
                        });
                    }
                    ViewBag.List = list;
                }
                catch (Exception ex) {
                    ViewBag.Msg = ex.Message;
                    return PartialView("~/Views/Help/Msg.cshtml");
                }
            }
            ViewBag.SearchTxt = ConvertHelper.ToString(Request["searchTxt"]);

            return PartialView("_DSourceTList");
        }

        /// <summary>
        /// The tables parameter is a JSON list of table names. Exactly one name gives the detailed
        /// single-table mapping, and any other count gives the batch form. The same Count test
        /// picks the partial at the end, even when dsId is zero or less.
        /// </summary>
        public ActionResult DSourceTReg() {
            var dsId = ConvertHelper.ToInt32(Request["dsId"]);
            var tables = ConvertHelper.ToJsonObj<List<string>>(Request["tables"]);

            if (dsId > 0)
            {
                var ds = ES_DataSourceBLL.Get(new ES_DataSourceModel() { DsId = dsId });

                var rp = new ESDataSourceRepo();
                rp.Connect(BaseInfo.UserModel.Conn, "", "");

                #region tableMap info
                ViewBag.DS = ds;

                var dbType = CLDBCommon.DBMSTypes.DBMS_NONE;
                var msg = "";
                var canMap = false;
                var linkName = "";
                
                if (tables.Count == 1)
                {
                    //---------map one table begin-------
                    var nativeTables = rp.GetNativeTables(ds.DsName, ref dbType, ref msg);
                    // If the requested name is not among the native tables, ViewBag.List stays
                    // unset and the partial still renders.
                    var ddt = nativeTables.Where(o => o.Name == tables[0]).FirstOrDefault();
                    if (ddt != null)
                    {
                        try
                        {
                            // Besides returning the column definitions, the call sets linkName and
                            // canMap through the ref arguments.
                            ViewBag.List = rp.GetNativeTabDef(ds.LnkServerName, (CLDBCommon.DBMSTypes)ds.DbmsType, ds.Db, ddt.Name, ddt.schem, ref linkName, ref canMap);

                            ViewBag.LinkName = linkName;
                            ViewBag.DDTable = ddt;
                            ViewBag.CanMap = canMap;
                            ViewBag.HasView = ddt.type=="V";
                        }
                        catch (Exception ex)
                        {
                            ViewBag.Msg = ex.Message;
                            return PartialView("~/Views/Help/Msg.cshtml");
                        }
                    }
                    //---------map one table end---------
                }
                else
                {
                    //---------map tables begin---------
                    var list = new List<TsRegModel>();
                    var regTables = ES_DataTableBLL.GetList(new ES_DataTableModel() { DsId = dsId });
                    ViewBag.HasView = false;
                    ViewBag.CanMap = true;
                    foreach (var ta in tables)
                    {
                        // Each requested name gets a proposed registered name of the data source
                        // name, an underscore and the table name, so "Sales" and "Orders" give
                        // "Sales_Orders".
                        list.Add(new TsRegModel() {
                            DtName = ds.DsName + "_" + ta,
                            RealName = ta
                        });
                    }
                    
                    var nativeTables = rp.GetNativeTables(ds.DsName, ref dbType, ref msg);
                    foreach (var ddt in nativeTables)
                    {
                        // Only native tables whose names were requested are checked. Requested
                        // names with no native match still stay in the list.
                        var de = tables.FirstOrDefault(o => o == ddt.Name);
                        if (de != null)
                        {
                            if (ddt.type == "V")
                            {
                                ViewBag.HasView = true;
                            }
                            try
                            {
                                rp.GetNativeTabDef(ds.LnkServerName, (CLDBCommon.DBMSTypes)ds.DbmsType, ds.Db, ddt.Name, ddt.schem, ref linkName, ref canMap);
                                // ViewBag.CanMap starts true and is only ever set to false. For
                                // three tables where the second reports false, the result is false
                                // whatever the third reports.
                                if (!canMap)
                                {
                                    ViewBag.CanMap = canMap;
                                }
                            }
                            catch (Exception ex)
                            {
                                ViewBag.Msg = ex.Message;
                                return PartialView("~/Views/Help/Msg.cshtml");
                            }
                        }
                    }

                    ViewBag.List = list;
                    //---------map tables end---------
                }
                #endregion

                #region common info
                // The users with role id 3 are passed to both registration partials.
                ViewBag.DgnUser = ES_UserBLL.GetUserListByRoleId(3);
                #endregion
            }

            return PartialView(tables.Count == 1 ? "_DSourceTReg" : "_DSourceTsReg");
        }
    }
}
