/*
 * Reads and writes rows of the ES_BIGeo table through static methods that build SQL text with
 * @-named placeholders and pass it, with a model or anonymous object supplying the values, to
 * DBWrapper for the database named by dbName. Update, Get and GetList build their statements piece
 * by piece. They add a SET column or WHERE filter only for properties that hold a non-zero or
 * non-blank value. Each DBWrapper call is wrapped in a catch that logs through LogHelper, with the
 * model serialized to JSON, and then returns 0 or null. Callers therefore see the same result for
 * a failure as for no matching rows. The class keeps no state between calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.DAL
{
    /// <summary>
    /// 世界区域数据访问
    /// </summary>
    public class ES_BIGeoDAL
    {
        /// <summary>
        ///新增区域
        /// </summary>
        /// <param name="model">区域实体</param>
        /// <param name="dbName">dbname</param> 
        /// <returns>新增量</returns>
        public static int Add(MiviBex.Model.ES_BIGeoModel model, string dbName)
        {
            // Stays 0 when AddModel throws, so a failed insert returns 0 rather than propagating
            // the exception.
            int resultCount = 0;
            // All eight columns are always inserted, including GeoId, so the caller must supply
            // the key; zero or blank properties are written as they are, not skipped.
            StringBuilder strSql = new StringBuilder("INSERT INTO `ES_BIGeo` (GeoId,GeoName,ParentGeoId,GeoType,Lat,Lng,MapName,ShortName) VALUES (@GeoId,@GeoName,@ParentGeoId,@GeoType,@Lat,@Lng,@MapName,@ShortName)");
            try
            {
                resultCount = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The exception is logged, not rethrown; the JSON dump of the whole model records
                // exactly what was being inserted.
                LogHelper.Error("新增异常区域Id：" + model.GeoId + "区域json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return resultCount;
        }

        /// <summary>
        /// 更新数据
        /// </summary>
        /// <param name="model">区域实体</param>
        /// <param name="dbName">dbname</param> 
        /// <returns>更新数量</returns>
        public static int Update(MiviBex.Model.ES_BIGeoModel model, string dbName)
        {
            int resultCount = 0;
            // This is the only check in the class that throws instead of logging; a null model
            // would otherwise fail on the property reads below.
            if (model == null)
            {
                throw new ArgumentNullException("更新对象传入null", "area");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("UPDATE `ES_BIGeo` SET ");
            // Each assignment is added only when its property holds a value, so zero or blank
            // fields keep their stored values; Update cannot set a column to 0 or to an empty
            // string.
            if (!string.IsNullOrWhiteSpace(model.GeoName))
            {
                strSql.Append("GeoName=@GeoName, ");
            }
            if (model.ParentGeoId != 0)
            {
                strSql.Append("ParentGeoId=@ParentGeoId, ");
            }
            if (model.GeoType != 0)
            {
                strSql.Append("GeoType=@GeoType, ");
            }
            // The test is != 0, not > 0, so negative latitudes and longitudes are still written.
            if (model.Lat != 0)
            {
                strSql.Append("Lat=@Lat, ");
            }
            if (model.Lng != 0)
            {
                strSql.Append("Lng=@Lng, ");
            }
            if (!string.IsNullOrWhiteSpace(model.MapName))
            {
                strSql.Append("MapName=@MapName, ");
            }
            if (!string.IsNullOrWhiteSpace(model.ShortName))
            {
                strSql.Append("ShortName=@ShortName, ");
            }

            // Every fragment ends in ", ", so removing the last two characters drops the trailing
            // separator. For example, with GeoName and Lat set, "SET GeoName=@GeoName, Lat=@Lat, "
            // becomes "SET GeoName=@GeoName, Lat=@Lat".
            strSql.Remove(strSql.Length - 2, 2);

            // GeoId is never in the SET list, so it is only the row selector; a model whose GeoId
            // matches no row updates nothing, and 0 is returned.
            strSql.Append(" WHERE GeoId=@GeoId");
            try
            {
                resultCount = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("更新异常区域Id：" + model.GeoId + "区域json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return resultCount;
        }

        /// <summary>
        /// 根据主键删除数据
        /// </summary>
        /// <param name="GeoId">主键ID</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>删除数量</returns>
        public static int Delete(int GeoId, string dbName)
        {
            // The key goes in as the @GeoId parameter, not into the SQL text itself.
            string strSql = "DELETE FROM `ES_BIGeo` WHERE GeoId = @GeoId";

            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { GeoId = GeoId });

            }
            catch (Exception ex)
            {
                // A failed delete is logged with the key only, and falls through to return 0.
                LogHelper.Error("删除主键为：" + GeoId, ex);
            }

            return 0;
        }

        /// <summary>
        /// 根据区域ID获取区域实体
        /// </summary>
        /// <param name="GeoId">主键id</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>区域实体</returns>
        public static MiviBex.Model.ES_BIGeoModel Get(int GeoId, string dbName)
        {
            // Hands off to the model-based Get with only GeoId assigned; a GeoId of 0 or less adds
            // no GeoId filter there.
            return Get(new MiviBex.Model.ES_BIGeoModel() { GeoId = GeoId }, dbName);
        }

        /// <summary>
        /// 获取区域实体
        /// </summary>
        /// <param name="model">查询条件</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>区域实体</returns>
        public static MiviBex.Model.ES_BIGeoModel Get(MiviBex.Model.ES_BIGeoModel model, string dbName)
        {
            // "WHERE 1=1" lets each filter be appended as " AND …" without tracking whether it is
            // the first; with a null model, or no filled properties, the query has no conditions
            // at all.
            StringBuilder strSql = new StringBuilder("SELECT * FROM ES_BIGeo WHERE 1=1");
            if (model != null)
            {
                // Filters use > 0, unlike Update's != 0, so a negative GeoType, Lat or Lng is
                // never used as a condition.
                if (model.GeoId > 0)
                {
                    strSql.Append(" AND GeoId=@GeoId");
                }
                if (!string.IsNullOrWhiteSpace(model.GeoName))
                {
                    strSql.Append(" AND GeoName=@GeoName");
                }
                if (model.ParentGeoId > 0)
                {
                    strSql.Append(" AND ParentGeoId=@ParentGeoId");
                }
                if (model.GeoType > 0)
                {
                    strSql.Append(" AND GeoType=@GeoType");
                }
                if (model.Lat > 0)
                {
                    strSql.Append(" AND Lat=@Lat");
                }
                if (model.Lng > 0)
                {
                    strSql.Append(" AND Lng=@Lng");
                }
                if (!string.IsNullOrWhiteSpace(model.MapName))
                {
                    strSql.Append(" AND MapName=@MapName");
                }
                if (!string.IsNullOrWhiteSpace(model.ShortName))
                {
                    strSql.Append(" AND ShortName=@ShortName");
                }
            }
            try
            {
                // The same model supplies the values for whichever placeholders were added above.
                return DBWrapper.GetModel<MiviBex.Model.ES_BIGeoModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // model may be null here, hence the null-conditional read of GeoId.
                LogHelper.Error("获取异常区域Id：" + model?.GeoId + "区域json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 根据条件获取区域LIST
        /// </summary>
        /// <param name="model">查询条件</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>区域实体LIST</returns>
        public static List<MiviBex.Model.ES_BIGeoModel> GetList(MiviBex.Model.ES_BIGeoModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder("SELECT * FROM ES_BIGeo WHERE 1=1");
            if (model != null)
            {
                if (model.GeoId > 0)
                {
                    strSql.Append(" AND GeoId=@GeoId");
                }
                if (!string.IsNullOrWhiteSpace(model.GeoName))
                {
                    strSql.Append(" AND GeoName=@GeoName");
                }
                // Unlike Get, this uses >= 0, so a ParentGeoId of 0 still adds a filter. With
                // ParentGeoId 0, only rows whose ParentGeoId is 0 are returned. Only a negative
                // value leaves parents unfiltered.
                if (model.ParentGeoId >= 0)
                {
                    strSql.Append(" AND ParentGeoId=@ParentGeoId");
                }
                if (model.GeoType > 0)
                {
                    strSql.Append(" AND GeoType=@GeoType");
                }
                if (model.Lat > 0)
                {
                    strSql.Append(" AND Lat=@Lat");
                }
                if (model.Lng > 0)
                {
                    strSql.Append(" AND Lng=@Lng");
                }
                if (!string.IsNullOrWhiteSpace(model.MapName))
                {
                    strSql.Append(" AND MapName=@MapName");
                }
                if (!string.IsNullOrWhiteSpace(model.ShortName))
                {
                    strSql.Append(" AND ShortName=@ShortName");
                }
            }
            try
            {
                // The filter logic matches Get except for ParentGeoId, and all matching rows are
                // returned as a list.
                return DBWrapper.GetList<MiviBex.Model.ES_BIGeoModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("查询列表异常区域Id：" + model?.GeoId + "区域json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // Returns null, not an empty list, when the query throws, so callers must check for
            // null.
            return null;
        }
    }
}
