/*
 * Stores and reads ES_BIGuide rows keyed by UserId through static methods that pass SQL with
 * @-named placeholders, plus a model or anonymous object holding the values, to DBWrapper for the
 * database named by dbName. Add writes every column, Update rewrites only Ua and UaAppId, and Get
 * and GetList can filter on UserId alone. Each DBWrapper call is caught, logged through LogHelper
 * with the model as JSON, and turned into 0 or null.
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
    /// 线索
    /// </summary>
    public class ES_BIGuideDAL
    {
        /// <summary>
        ///新增线索数据
        /// </summary>
        /// <param name="model">线索实体</param>
        /// <param name="dbName">dbname</param> 
        /// <returns>新增量</returns>
        public static int Add(MiviBex.Model.ES_BIGuideModel model, string dbName)
        {
            // Remains 0 when the insert throws, which is what callers receive on failure.
            int resultCount = 0;
            // No key column is generated here; UserId is inserted from the model like the other
            // ten columns.
            StringBuilder strSql = new StringBuilder("INSERT INTO `ES_BIGuide` (UserId,Ua,ToUserid,MsgType,TalkerIdHash,RecieveDataId,AddTime,ChatType,AlbumPreInitInfo,UaAppId,IsDel) VALUES (@UserId,@Ua,@ToUserid,@MsgType,@TalkerIdHash,@RecieveDataId,@AddTime,@ChatType,@AlbumPreInitInfo,@UaAppId,@IsDel)");
            try
            {
                resultCount = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // Logs and swallows the exception, so the method returns 0 instead of throwing.
                LogHelper.Error("新增异常线索Id：" + model.UserId + "线索json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return resultCount;
        }

        /// <summary>
        /// 更新数据
        /// </summary>
        /// <param name="model">线索实体</param>
        /// <param name="dbName">dbname</param> 
        /// <returns>更新数量</returns>
        public static int Update(MiviBex.Model.ES_BIGuideModel model, string dbName)
        {
            int resultCount = 0;
            // Throws rather than logs, because the key check below reads model.UserId.
            if (model == null)
            {
                throw new ArgumentNullException("更新对象传入null", "area");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("UPDATE `ES_BIGuide` SET ");
            // Ua and UaAppId are written together when UserId is non-zero; no other column of the
            // row is ever changed by Update.
            if (model.UserId != 0)
            {
                strSql.Append("Ua=@Ua, ");
                strSql.Append("UaAppId=@UaAppId, ");
            }
            // Drops the ", " left after the last assignment, so "SET Ua=@Ua, UaAppId=@UaAppId, "
            // becomes "SET Ua=@Ua, UaAppId=@UaAppId".
            strSql.Remove(strSql.Length - 2, 2);
            // Every row whose UserId matches is updated, and the count of those rows is returned.
            strSql.Append(" WHERE UserId=@UserId");
            try
            {
                resultCount = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("更新异常线索Id：" + model.UserId + "线索json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return resultCount;
        }

        /// <summary>
        /// 根据主键删除数据
        /// </summary>
        /// <param name="UserId">主键ID</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>删除数量</returns>
        public static int Delete(int UserId, string dbName)
        {
            // Removes every row whose UserId matches the argument.
            string strSql = "DELETE FROM `ES_BIGuide` WHERE UserId = @UserId";

            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { UserId = UserId });

            }
            catch (Exception ex)
            {
                // On failure the key is logged and execution falls through to return 0.
                LogHelper.Error("删除主键为：" + UserId, ex);
            }

            return 0;
        }

        /// <summary>
        /// 根据线索ID获取线索实体
        /// </summary>
        /// <param name="UserId">主键id</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>线索实体</returns>
        public static MiviBex.Model.ES_BIGuideModel Get(int UserId, string dbName)
        {
            // Builds a model carrying only UserId and reuses the model-based Get; a UserId of 0 or
            // less produces a query with no filter.
            return Get(new MiviBex.Model.ES_BIGuideModel() { UserId = UserId }, dbName);
        }

        /// <summary>
        /// 获取线索实体
        /// </summary>
        /// <param name="model">查询条件</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>线索实体</returns>
        public static MiviBex.Model.ES_BIGuideModel Get(MiviBex.Model.ES_BIGuideModel model, string dbName)
        {
            // "WHERE 1=1" gives the optional UserId filter a fixed clause to attach to with "
            // AND".
            StringBuilder strSql = new StringBuilder("SELECT * FROM ES_BIGuide WHERE 1=1");
            if (model != null)
            {
                // Other properties of the model are ignored; UserId is the only field this query
                // can filter on.
                if (model.UserId > 0)
                {
                    strSql.Append(" AND UserId=@UserId");
                }
            }
            try
            {
                return DBWrapper.GetModel<MiviBex.Model.ES_BIGuideModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // Uses model?.UserId because model may legitimately be null in this method.
                LogHelper.Error("获取异常线索Id：" + model?.UserId + "线索json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 根据条件获取线索LIST
        /// </summary>
        /// <param name="model">查询条件</param> 
        /// <param name="dbName">dbname</param> 
        /// <returns>线索实体LIST</returns>
        public static List<MiviBex.Model.ES_BIGuideModel> GetList(MiviBex.Model.ES_BIGuideModel model, string dbName)
        {
            // Same query shape as Get: a null model or a UserId of 0 or less selects every row of
            // ES_BIGuide.
            StringBuilder strSql = new StringBuilder("SELECT * FROM ES_BIGuide WHERE 1=1");
            if (model != null)
            {
                if (model.UserId > 0)
                {
                    strSql.Append(" AND UserId=@UserId");
                }
            }
            try
            {
                return DBWrapper.GetList<MiviBex.Model.ES_BIGuideModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("查询列表异常线索Id：" + model?.UserId + "线索json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            // A failed query yields null rather than an empty list.
            return null;
        }
    }
}
