/*
 * Static data access for the watermark table, with an update by Id and a read. Each method builds
 * its SQL text with @-named parameters and passes it, with the model and database identifier, to
 * DBWrapper. Errors from DBWrapper are logged together with the model as JSON and then swallowed,
 * so callers get 0 or null instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// 水印表
    /// </summary>
    public class ES_BIWaterMarkDAL
    {
        #region 更新信息
        /// <summary>
        /// 更新信息
        /// </summary>
        /// <param name="model">实体model</param>
        /// <param name="dbName">数据库标识</param>
        /// <returns>更新结果；出错时返回0</returns>
        public static int Update(ES_BIWaterMarkModel model, string dbName)
        {
            // Stays 0 when DBWrapper throws, so a zero result can mean either no row matched or a
            // logged failure.
            int result = 0;
            if (null == model)
            {
                // Thrown before the try block, so this error reaches the caller rather than being
                // logged and swallowed.
                throw new ArgumentNullException("model", " Parameter cannot be empty；参数不能为空!");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("Update ES_BIWaterMark set ");
            strSql.Append("F_AppId=@F_AppId,");
            strSql.Append("F_AppName=@F_AppName,");
            strSql.Append("F_WaterMarkContent=@F_WaterMarkContent,");
            strSql.Append("F_Enable=@F_Enable,");
            strSql.Append("F_LastModifyTime=@F_LastModifyTime,");
            strSql.Append("F_LastModifyUserId=@F_LastModifyUserId, ");
            // Strips the trailing ", " left after the last assignment, turning
            // "F_LastModifyUserId=@F_LastModifyUserId, " into
            // "F_LastModifyUserId=@F_LastModifyUserId" before the where clause. F_CreateTime is
            // not in the list, so it is never changed.
            strSql.Remove(strSql.Length - 2, 2);
            strSql.Append(" where F_Id=@F_Id");
            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Update：" + model.Id + "\r\n" + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }
        #endregion

        /// <summary>
        /// 获取信息
        /// </summary>
        /// <param name="model">实体model</param>
        /// <param name="dbName">数据库标识</param>
        /// <returns>信息</returns>
        public static ES_BIWaterMarkModel Get(ES_BIWaterMarkModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder(@"select F_Id as Id, F_AppId as AppId, F_AppName as AppName, F_WaterMarkContent as WaterMarkContent, F_Enable as Enable, F_LastModifyTime as LastModifyTime, F_LastModifyUserId as LastModifyUserId, F_CreateTime as CreateTime from ES_BIWaterMark ");
            // A null model or an Id of 0 or less adds no filter, so the query runs against the
            // whole table.
            if (null != model && model.Id > 0)
            {
                strSql.Append("where F_Id=@F_Id");
            }
            try
            {
                return DBWrapper.GetModel<ES_BIWaterMarkModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Get：" + (null != model ? model.Id.ToString() : string.Empty) + "\r\n" + JsonConvert.SerializeObject(model), ex);
            }
            // Reached only after a logged exception.
            return null;
        }
    }
}
