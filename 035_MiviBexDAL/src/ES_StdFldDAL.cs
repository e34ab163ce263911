/*
 * Reads rows of the table named by ES_StdFldModel.Tablename from the database named by dbName,
 * either filtered by the set fields of a sample model or filtered by a single StdId value. Get and
 * the model-based GetList build the same WHERE clause and differ only in calling
 * DBWrapper.GetModel or DBWrapper.GetList. GetListByStdId and GetListByObjId both compare the
 * StdId column with their argument, binding it under different parameter names. Each method
 * catches any exception, logs it with LogHelper.Error and returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.DAL
{
    public class ES_StdFldDAL
    {
        /// <summary>
        /// 得到属性
        /// </summary>
        public static ES_StdFldModel Get(ES_StdFldModel model, string dbName)
        {
            // WHERE 1=1 is always true, letting every optional filter below start with " AND"
            // whether or not it is the first one.
            StringBuilder strSql = new StringBuilder("SELECT * FROM " + ES_StdFldModel.Tablename + " WHERE 1=1");
            // A null model adds no conditions, so the query reads every row of the table.
            if (model != null)
            {
                // Numeric fields filter only when greater than zero and DispName only when not
                // null or whitespace, so unset values impose no condition. For example, StdId=12,
                // DispName="Total" and all else 0 gives "WHERE 1=1 AND StdId=@StdId AND
                // DispName=@DispName".
                if (model.FldId > 0) strSql.Append(" AND FldId=@FldId");
                if (model.StdId > 0) strSql.Append(" AND StdId=@StdId");
                // Op is bracket-quoted so the database reads it as a column identifier.
                if (model.Op > 0) strSql.Append(" AND [Op]=@Op");
                if (model.IsReturn > 0) strSql.Append(" AND IsReturn=@IsReturn");
                if (model.OrdType > 0) strSql.Append(" AND OrdType=@OrdType");
                if (model.GrpInList > 0) strSql.Append(" AND GrpInList=@GrpInList");
                if (model.HiddenInList > 0) strSql.Append(" AND HiddenInList=@HiddenInList");
                if (!string.IsNullOrWhiteSpace(model.DispName)) strSql.Append(" AND DispName=@DispName");
                if (model.Num > 0) strSql.Append(" AND Num=@Num");
                if (model.IsFilter > 0) strSql.Append(" AND IsFilter=@IsFilter");
                if (model.TreeId > 0) strSql.Append(" AND TreeId=@TreeId");
                if (model.TreeFldId > 0) strSql.Append(" AND TreeFldId=@TreeFldId");
                if (model.DispTotal > 0) strSql.Append(" AND DispTotal=@DispTotal");
            }
            try 
            {
                // The model is passed as the parameter source, so each @name placeholder is filled
                // from the model property of the same name.
                return DBWrapper.GetModel<ES_StdFldModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex) 
            {
                // The log entry records FldId and the whole model serialized to JSON.
                LogHelper.Error(string.Format("FldId={0},获取报表ES_StdFldModel表行数据失败:{1}", model.FldId,
                    Newtonsoft.Json.JsonConvert.SerializeObject(model)), ex); 
            }
            // Reached only after an exception, so null signals a failed query to the caller.
            return null;
        }
        /// <summary>
        /// 得到属性列表
        /// </summary>
        public static List<ES_StdFldModel> GetList(ES_StdFldModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder("SELECT * FROM " + ES_StdFldModel.Tablename + " WHERE 1=1");
            if (model != null)
            {
                // Same conditions as Get, but the query result is returned as a list rather than
                // as one model.
                if (model.FldId > 0) strSql.Append(" AND FldId=@FldId");
                if (model.StdId > 0) strSql.Append(" AND StdId=@StdId");
                if (model.Op > 0) strSql.Append(" AND [Op]=@Op");
                if (model.IsReturn > 0) strSql.Append(" AND IsReturn=@IsReturn");
                if (model.OrdType > 0) strSql.Append(" AND OrdType=@OrdType");
                if (model.GrpInList > 0) strSql.Append(" AND GrpInList=@GrpInList");
                if (model.HiddenInList > 0) strSql.Append(" AND HiddenInList=@HiddenInList");
                if (!string.IsNullOrWhiteSpace(model.DispName)) strSql.Append(" AND DispName=@DispName");
                if (model.Num > 0) strSql.Append(" AND Num=@Num");
                if (model.IsFilter > 0) strSql.Append(" AND IsFilter=@IsFilter");
                if (model.TreeId > 0) strSql.Append(" AND TreeId=@TreeId");
                if (model.TreeFldId > 0) strSql.Append(" AND TreeFldId=@TreeFldId");
                if (model.DispTotal > 0) strSql.Append(" AND DispTotal=@DispTotal");
            }
            try 
            {
                return DBWrapper.GetList<ES_StdFldModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex) 
            {
                LogHelper.Error(string.Format("FldId={0},获取报表ES_StdFldModel表行数据失败:{1}", model.FldId,
                    Newtonsoft.Json.JsonConvert.SerializeObject(model)), ex); 
            }
            return null;
        }
        /// <summary>
        /// 得到属性列表
        /// </summary>
        public static List<ES_StdFldModel> GetListByStdId(int stdId, string dbName)
        {
            // Only StdId is filtered; other columns are not considered.
            StringBuilder strSql = new StringBuilder("SELECT * FROM " + ES_StdFldModel.Tablename + " WHERE StdId =@StdId");
            try
            {
                // The anonymous object's StdId property supplies the @StdId placeholder.
                return DBWrapper.GetList<ES_StdFldModel>(strSql.ToString(), dbName, new { StdId = stdId });
            }
            catch (Exception ex)
            {
                // The log message carries stdId, and null is returned below.
                LogHelper.Error("获取标准列出错" + stdId, ex);
            }
            return null;
        }
        /// <summary>
        /// 根据查询表id查询报告字典
        /// </summary>
        public static List<ES_StdFldModel> GetListByObjId(int objId, string dbName)
        {
            // The condition is on the StdId column, with objId bound as @ObjId, so for the same
            // number this returns the same rows as GetListByStdId.
            StringBuilder strSql = new StringBuilder("SELECT * FROM " + ES_StdFldModel.Tablename + " WHERE StdId =@ObjId");
            try
            {
                // The anonymous object's property is named ObjId to match the @ObjId placeholder
                // in the query text.
                return DBWrapper.GetList<ES_StdFldModel>(strSql.ToString(), dbName, new { ObjId = objId });
            }
            catch (Exception ex)
            {
                // The log message carries objId, and null is returned below.
                LogHelper.Error("获取索引模型列出错" + objId, ex);
            }
            return null;
        }
    }
}
