/*
 * Reads and writes rows of the ES_BITableGeoMatch table, keyed by TableFldId, through static
 * methods that each take the target database name. Insert and select SQL comes from sqlMap by key,
 * while update and delete SQL is built here. Every call then goes to DBWrapper, with the model
 * supplying values for the @-named placeholders. Errors are logged with the model serialized to
 * JSON and turned into 0 or null, so callers see a failure only through the return value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.DAL
{
    /// <summary>
    /// 描述:地理位置匹配表数据访问类
    /// </summary>
    public class ES_BITableGeoMatchDAL
    {
        /// <summary>
        ///  新增地理位置匹配表
        /// </summary>
        /// <param name="model">地理位置匹配表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>是否成功</returns>
        public static int Add(ES_BITableGeoMatchModel model, string dbName)
        {
            // Stays 0 when DBWrapper throws, so 0 doubles as the failure signal; otherwise it
            // holds what DBWrapper.AddModel returns.
            int isSucceed = 0;

            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableGeoMatch_Add"));

            try
            {
                isSucceed = DBWrapper.AddModel(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableGeoMatchDAL.Add执行异常，TableFldId=" + model.TableFldId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return isSucceed;
        }

        /// <summary>
        ///  更新地理位置匹配表
        /// </summary>
        /// <param name="model">地理位置匹配表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>是否成功</returns>
        public static int Update(ES_BITableGeoMatchModel model, string dbName)
        {
            int isSucceed = 0;

            // The null check comes before any SQL is built because the builder below reads model
            // fields directly.
            if (model == null)
                throw new ArgumentNullException("model", "更新对象不能为null");

            StringBuilder sbSql = new StringBuilder();
            sbSql.Append("update ES_BITableGeoMatch set ");
            // A GeoId of 0 counts as not given and leaves the column untouched; e.g. GeoId=7 with
            // TableFldId=12 yields 'update ES_BITableGeoMatch set  GeoId=@GeoId WHERE 1=1  and
            // TableFldId=@TableFldId'.
            if (model.GeoId != 0) sbSql.Append(" GeoId=@GeoId , ");
            // Drops the ', ' that trails the last appended assignment, so the SET list ends before
            // WHERE.
            sbSql.Remove(sbSql.Length - 2, 2);
            sbSql.Append(" WHERE 1=1 ");

            // The WHERE clause always keys on the model's TableFldId, whatever its value.
            sbSql.Append(" and TableFldId=@TableFldId");

            try
            {
                isSucceed = DBWrapper.UpdateModel(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableGeoMatchDAL.Update执行异常，TableFldId=" + model.TableFldId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }

            return isSucceed;
        }

        /// <summary>
        /// 根据地理位置匹配表对象删除地理位置匹配表
        /// </summary>
        /// <param name="model">地理位置匹配表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>是否成功</returns>
        public static int Delete(ES_BITableGeoMatchModel model, string dbName)
        {
            // Deletes by TableFldId alone; every other field of the passed model is ignored.
            string sql = "delete from ES_BITableGeoMatch where TableFldId=@TableFldId";
            try
            {
                return DBWrapper.DeleteModel(sql, dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableGeoMatchDAL.Delete执行异常：" + model, ex);
            }
            return 0;
        }

        /// <summary>
        ///  获取地理位置匹配表实体对象
        /// </summary>
        /// <param name="TableFldId">this.TableFldId</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>地理位置匹配表实体</returns>
        public static ES_BITableGeoMatchModel Get(Int32 TableFldId, string dbName)
        {
            // Wraps the id in an otherwise empty model so the filter logic below applies; an id of
            // 0 or less adds no filter.
            return Get(new ES_BITableGeoMatchModel { TableFldId = TableFldId }, dbName);
        }

        /// <summary>
        ///  获取地理位置匹配表实体对象
        /// </summary>
        /// <param name="model">地理位置匹配表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>地理位置匹配表实体</returns>
        public static ES_BITableGeoMatchModel Get(ES_BITableGeoMatchModel model, string dbName)
        {
            // Every appended clause starts with 'and', so the mapped text must end in a WHERE
            // condition they can extend.
            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableGeoMatch_Get"));
            if (model != null)
            {
                // Only positive ids and non-blank names act as filters; a null model adds none and
                // is passed on as a null parameter object.
                if (model.TableFldId > 0) sbSql.Append(" and TableFldId=@TableFldId ");
                if (!string.IsNullOrWhiteSpace(model.UserGeoName)) sbSql.Append(" and UserGeoName=@UserGeoName ");
                if (model.GeoId > 0) sbSql.Append(" and GeoId=@GeoId ");
            }

            try
            {
                return DBWrapper.GetModel<ES_BITableGeoMatchModel>(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableGeoMatchDAL.Get执行异常，TableFldId=" + model?.TableFldId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        ///  获取地理位置匹配表实体对象列表
        /// </summary>
        /// <param name="model">地理位置匹配表实体</param>
        /// <param name="dbName">数据库名称</param>
        /// <returns>地理位置匹配表实体列表</returns>
        public static List<ES_BITableGeoMatchModel> GetList(ES_BITableGeoMatchModel model, string dbName)
        {
            StringBuilder sbSql = new StringBuilder(sqlMap.GetSQL("ESETL_ES_BITableGeoMatch_Get"));
            if (model != null)
            {
                if (model.TableFldId > 0) sbSql.Append(" and TableFldId=@TableFldId ");
                if (!string.IsNullOrWhiteSpace(model.UserGeoName)) sbSql.Append(" and UserGeoName=@UserGeoName ");
                if (model.GeoId > 0) sbSql.Append(" and GeoId=@GeoId ");
            }

            try
            {
                // Uses the same mapped query and filters as Get, but returns every matching row
                // rather than one model.
                return DBWrapper.GetList<ES_BITableGeoMatchModel>(sbSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableGeoMatchDAL.Get执行异常，TableFldId=" + model?.TableFldId + "，传入参数：" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // null, not an empty list, marks failure, so callers must tell it apart from no
            // matches.
            return null;
        }
    }
}
