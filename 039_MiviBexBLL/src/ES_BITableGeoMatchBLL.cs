/*
 * Static business-layer wrappers pass geo-match records to the data layer for add, update, delete,
 * get and list, always using the database name from ES_ApplicationBLL.GetDBName(0). Listing also
 * gives each record a bracketed label naming its parent and grandparent geo entries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MiviBex.Model;
using MiviBex.DAL;

namespace MiviBex.BLL
{
    public class ES_BITableGeoMatchBLL
    {
        public static int Add(ES_BITableGeoMatchModel model)
        {
            // A null UserGeoName is stored as an empty string; Update does no such replacement.
            model.UserGeoName = model.UserGeoName ?? string.Empty;
            return ES_BITableGeoMatchDAL.Add(model,ES_ApplicationBLL.GetDBName(0));
        }

        public static int Update(ES_BITableGeoMatchModel model)
        {
            return ES_BITableGeoMatchDAL.Update(model,ES_ApplicationBLL.GetDBName(0));
        }

        public static int Delete(ES_BITableGeoMatchModel model)
        {
            return ES_BITableGeoMatchDAL.Delete(model,ES_ApplicationBLL.GetDBName(0));
        }

        public static ES_BITableGeoMatchModel Get(ES_BITableGeoMatchModel model)
        {
            return ES_BITableGeoMatchDAL.Get(model,ES_ApplicationBLL.GetDBName(0));
        }

        public static List<ES_BITableGeoMatchModel> GetList(ES_BITableGeoMatchModel model)
        {
            List<ES_BITableGeoMatchModel> modelList = ES_BITableGeoMatchDAL.GetList(model,ES_ApplicationBLL.GetDBName(0));

            // Geo entries with GeoType strictly between 0 and 3 are loaded once before the loop,
            // so each parent lookup runs in memory.
            List<ES_BIGeoModel> _BIGeoModels = ES_BIGeoBLL.GetList(null).Where(b => b.GeoType > 0 && b.GeoType < 3).ToList();

            foreach (var m in modelList)
            {
                m.ParentGeoName = "";
                // Only records with GeoId above 100000 and a positive ParentGeoId get a label;
                // others keep the empty string.
                if (m.GeoId > 100000 && m.ParentGeoId > 0)
                {
                    var pGeo = _BIGeoModels.FirstOrDefault(o => o.GeoId == m.ParentGeoId);
                    if (pGeo != null)
                    {
                        m.ParentGeoName = m.ParentGeoName + pGeo.GeoName + "-";

                        // The lookup climbs exactly one more level, to the grandparent.
                        var pp = _BIGeoModels.FirstOrDefault(o => o.GeoId == pGeo.ParentGeoId);
                        if (pp != null)
                            m.ParentGeoName = m.ParentGeoName + pp.GeoName + "-";
                    }
                }

                // Parent "A" and grandparent "B" build "A-B-", which becomes "(A-B)".
                if (!string.IsNullOrWhiteSpace(m.ParentGeoName))
                    m.ParentGeoName = "(" + m.ParentGeoName.TrimEnd(new[] {'-'}) + ")";
            }
            return modelList;
        }
    }
}
