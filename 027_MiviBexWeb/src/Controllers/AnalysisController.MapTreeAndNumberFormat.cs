/*
 * Serves partial views for an analysis editor: each action reads integer query values from
 * Request, looks up records through the BLL classes, puts the results in ViewBag and renders a
 * partial view. LoadCEMapTree filters the geography list down to the children of the requested geo
 * for a dropdown tree. LoadCENumFMT and LoadCEFldStyle resolve an analysis field by its id and add
 * either its base type or its component's chart type. LoadToolFilter hands its data loading to
 * LoadComponentData.
 */
using Newtonsoft.Json;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Data;
using System.Linq;
using System.Web.Mvc;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {
        /// <summary>
        /// load dropdown tree of cemap 
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadCEMapTree()
        {
            int geoId = ConvertHelper.ToInt32(Request["geoId"]);
            int geoType = ConvertHelper.ToInt32(Request["geoTypeSel"]);
            int selGeoId = ConvertHelper.ToInt32(Request["selGeoId"]);
            var geolist = ES_BIGeoBLL.GetList(null).OrderBy(o => o.GeoId).ToList();


            //check if view selection
            if (geoType == 2 && GeoTrans.ContainsKey(geoId))
                geoId = GeoTrans[geoId];

            // Keeps only direct children of geoId, using the GeoTrans-mapped id when geoType is 2.
            geolist = geolist.Where(o => o.ParentGeoId == geoId).ToList();


            // Type 0 shows only children with ids below 1000, while every other type shows only
            // children above 1000.
            if (geoType == 0) //base province and city
            {
                ViewBag.ZNode = ES_BIGeoBLL.GetZNode(geolist.Where(o => o.GeoId < 1000).ToList(),
                    selGeoId);
            }
            else
            {
                // Builds a label from the geo's own name and then its parent's name, looking both
                // up among records with GeoType 1 or 2. For example, geo "X" with parent "Y" gives
                // "X-Y", and a missing parent gives just "X" after the trailing dash is trimmed.
                if (geoId > 100000)
                {
                    //add province and city level
                    string strTree = "";
                    var allgeoList = ES_BIGeoBLL.GetList(null).Where(o => o.GeoType > 0 && o.GeoType < 3).ToList();
                    var geo = allgeoList.FirstOrDefault(o => o.GeoId == geoId);
                    if (geo != null)
                    {
                        strTree = strTree + geo.GeoName + "-";
                        geo = allgeoList.FirstOrDefault(o => o.GeoId == geo.ParentGeoId);
                        if (geo != null)
                        {
                            strTree = strTree + geo.GeoName + "-";
                        }

                        ViewBag.ParentGeoName = strTree.TrimEnd('-');
                    }
                }
                geolist = geolist.Where(o => o.GeoId > 1000).ToList();
                geolist = geolist.Where(o => o.ParentGeoId == geoId).ToList();
                ViewBag.ZNode = ES_BIGeoBLL.GetZNode(geolist, selGeoId);
            }

            return PartialView("_CEMapTree");
        }


        /// <summary>
        /// inject number format info to page
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadCENumFMT()
        {
            int afid = ConvertHelper.ToInt32(Request["afid"]);

            ES_BIAnalyseFldModel aFld = ES_BIAnalyseFldBLL.Get(new ES_BIAnalyseFldModel() { AFId = afid });
            ViewBag.AFld = aFld;

            // A TableFldId of -1 marks a calculated field, so there is no table field to look up.
            // Its base type is 1 when SumMode is positive and 2 otherwise.
            if (aFld.TableFldId == -1)
            {
                //calculate field
                if (aFld.SumMode > 0)
                    ViewBag.BaseType = 1;
                else
                    ViewBag.BaseType = 2;
            }
            else
            {
                // For a table-backed field, the base type comes from the data field behind it,
                // which takes two lookups: first the table field, then the data field.
                ES_BITableFieldModel fld = ES_BITableFieldBLL.Get(new ES_BITableFieldModel() { TableFldId = aFld.TableFldId });

                //get data field info
                ES_DataFieldModel df = ES_DataFieldBLL.Get(
                    new ES_DataFieldModel()
                    {
                        FldId = fld.FldId
                    });

                ViewBag.BaseType = df.BaseType;
            }


            return PartialView("_CENumFMT");
        }

        /// <summary>
        /// inject style info to page
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadCEFldStyle()
        {
            int afid = ConvertHelper.ToInt32(Request["afid"]);

            ViewBag.AFld = ES_BIAnalyseFldBLL.Get(new ES_BIAnalyseFldModel() { AFId = afid });

            // ViewBag.AFld is dynamic, so CId is resolved at runtime to find the component that
            // owns the field.
            ES_BIComponentModel cfld = ES_BIComponentBLL.Get(new ES_BIComponentModel()
            {
                CId = ViewBag.AFld.CId
            });
            ViewBag.ChartType = cfld.ChartType;

            return PartialView("_CEFldStyle");
        }


        /// <summary>
        /// load control panel for analysis filter
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadToolFilter()
        {
            // Runs before rendering so that anything it places in ViewBag is ready when
            // _ToolFilter renders.
            LoadComponentData();

            return PartialView("_ToolFilter");
        }

    }
}
