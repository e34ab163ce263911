/*
 * Reads rows of the table named by ES_RttsModel.Tablename from the database named by dbName,
 * either filtered by whichever fields of a sample model are set or filtered by ObjId alone. Get
 * and the model-based GetList build the same WHERE clause and differ only in calling
 * DBWrapper.GetModel or DBWrapper.GetList. Each method catches any exception, logs it through
 * LogHelper.Error and returns null instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;

namespace MiviBex.DAL
{
    public class ES_RttsDAL
    {
        /// <summary>
        /// 得到属性
        /// </summary>
        public static ES_RttsModel Get(ES_RttsModel model, string dbName)
        {
            // WHERE 1=1 is always true, so each optional filter below can be appended as " AND
            // ..." without tracking whether it is the first condition.
            StringBuilder strSql = new StringBuilder("SELECT * FROM " + ES_RttsModel.Tablename + " WHERE 1=1");
            // A null model appends no filters, so the query reads every row of the table.
            if (model != null)
            {
                // Numeric fields add a condition only when greater than zero, so 0 or a negative
                // value means no condition on that column, and string fields only when not null or
                // whitespace. For example, RttId=5 with every other field 0 or empty gives "SELECT
                // * FROM <table> WHERE 1=1 AND RttId=@RttId".
                if (model.RttId > 0) strSql.Append(" AND RttId=@RttId");
                if (!string.IsNullOrWhiteSpace(model.RtId)) strSql.Append(" AND RtId=@RtId");
                if (model.SheetId > 0) strSql.Append(" AND SheetId=@SheetId");
                if (model.DtId > 0) strSql.Append(" AND DtId=@DtId");
                if (model.OccurNo > 0) strSql.Append(" AND OccurNo=@OccurNo");
                if (model.Style > 0) strSql.Append(" AND Style=@Style");
                if (model.Extendable > 0) strSql.Append(" AND Extendable=@Extendable");
                if (model.Extendable1 > 0) strSql.Append(" AND Extendable1=@Extendable1");
                if (model.IfHidden > 0) strSql.Append(" AND IfHidden=@IfHidden");
                if (model.Num > 0) strSql.Append(" AND Num=@Num");
                if (!string.IsNullOrWhiteSpace(model.Alias)) strSql.Append(" AND Alias=@Alias");
                if (model.HasGrp > 0) strSql.Append(" AND HasGrp=@HasGrp");
                if (model.Required > 0) strSql.Append(" AND Required=@Required");
            }
            try 
            {
                // The model itself is passed as the parameter source, so each appended @name
                // placeholder takes the model property of the same name.
                return DBWrapper.GetModel<ES_RttsModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The log entry records RttId and the whole model serialized to JSON.
                LogHelper.Error(string.Format("RttId={0},获取报表ES_RttsModel表行数据失败:{1}", model.RttId, 
                    Newtonsoft.Json.JsonConvert.SerializeObject(model)),
                    ex); }
            // Reached only when the query threw, so callers see a failure only as a null result.
            return null;
        }
        /// <summary>
        /// 得到属性列表
        /// </summary>
        public static List<ES_RttsModel> GetList(ES_RttsModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder("SELECT * FROM " + ES_RttsModel.Tablename + " WHERE 1=1");
            if (model != null)
            {
                // Same filter rules as Get, but the query result is returned as a list rather than
                // as one model.
                if (model.RttId > 0) strSql.Append(" AND RttId=@RttId");
                if (!string.IsNullOrWhiteSpace(model.RtId)) strSql.Append(" AND RtId=@RtId");
                if (model.SheetId > 0) strSql.Append(" AND SheetId=@SheetId");
                if (model.DtId > 0) strSql.Append(" AND DtId=@DtId");
                if (model.OccurNo > 0) strSql.Append(" AND OccurNo=@OccurNo");
                if (model.Style > 0) strSql.Append(" AND Style=@Style");
                if (model.Extendable > 0) strSql.Append(" AND Extendable=@Extendable");
                if (model.Extendable1 > 0) strSql.Append(" AND Extendable1=@Extendable1");
                if (model.IfHidden > 0) strSql.Append(" AND IfHidden=@IfHidden");
                if (model.Num > 0) strSql.Append(" AND Num=@Num");
                if (!string.IsNullOrWhiteSpace(model.Alias)) strSql.Append(" AND Alias=@Alias");
                if (model.HasGrp > 0) strSql.Append(" AND HasGrp=@HasGrp");
                if (model.Required > 0) strSql.Append(" AND Required=@Required");
            }
            try 
            {
                return DBWrapper.GetList<ES_RttsModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex) 
            {
                LogHelper.Error(string.Format("RttId={0},获取报表ES_RttsModel表行数据失败:{1}", model.RttId,
                    Newtonsoft.Json.JsonConvert.SerializeObject(model)), ex); 
            }
            return null;
        }
        /// <summary>
        /// 得到属性列表
        /// </summary>
        public static List<ES_RttsModel> GetList(int objId, string dbName)
        {
            // Filters on ObjId alone; no other column is considered.
            StringBuilder strSql = new StringBuilder("SELECT * FROM " + ES_RttsModel.Tablename + " where ObjId = @ObjId ");
            try
            {
                // The anonymous object's ObjId property supplies the value for the @ObjId
                // placeholder.
                return DBWrapper.GetList<ES_RttsModel>(strSql.ToString(), dbName, new { ObjId = objId });
            }
            catch (Exception ex)
            {
                // The log message carries objId, and null is returned below.
                LogHelper.Error("获取对象对应的报告模型" + objId, ex);
            }
            return null;
        }
    }
}
