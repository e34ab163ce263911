/*
 * Reads and writes rows of the ES_BITable table through DBWrapper: each method builds one SQL
 * statement and passes it, the dbName database key and a parameter object to DBWrapper. The read
 * methods start from "where 1=1" so that each filter can begin with "and", and they add a filter
 * only for the model properties that are set. Caught failures are written to LogHelper and come
 * back as 0 or null. GetTable and GenDataView also hand the exception message back through errMsg.
 * GenDataView and DropDataView create and drop a SQL view named after a table, and
 * FixInvalidClassId fills missing ClassId values from ES_BITableClass.
 */
using System;
using System.Data;
using System.Text;
using System.Collections.Generic;
using MiviBex.Common;
using MiviBex.Model;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// All members are static and keep no state between calls, so the dbName passed on each call is
    /// the only thing that picks the database.
    /// </summary>
    public class ES_BITableDAL
    {
        #region 基本方法
        /// <summary>
        /// 增加一条数据
        /// </summary>
        public static int Add(ES_BITableModel model, string dbName)
        {
            // This stays 0 if the insert throws, because the catch below only logs the error and
            // does not rethrow.
            int result = 0;
            StringBuilder strSql = new StringBuilder();

            strSql.Append("insert into ES_BITable ");
            strSql.Append("(ClassId,DtId,TableName,BuiltIn,ObjId,TabDtType,DBType,CreateUserId,CreateUser,CreateTime,ModUserId,ModUser,ModTime)");
            strSql.Append(" values ");
            strSql.Append("(@ClassId,@DtId,@TableName,@BuiltIn,@ObjId,@TabDtType,@DBType,@CreateUserId,@CreateUser,@CreateTime,@ModUserId,@ModUser,@ModTime);");
            // This runs in the same batch as the insert, so SCOPE_IDENTITY() reads the identity
            // value that this insert generated. TableId is not in the column list, so the database
            // assigns it.
            strSql.Append("select SCOPE_IDENTITY()");

            try
            {
                result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("add ES_BITable error,model id is:" + model.TableId+" model is: "+  JsonConvert.SerializeObject(model), ex);
            }

            return result;
        }
        /// <summary>
        /// 更新一条数据
        /// </summary>
        public static int Update(ES_BITableModel model, string dbName)
        {
            int result = 0;
            // A null model is rejected before any SQL is built. Every other failure is logged and
            // reported as 0.
            if (model == null)
            {
                throw new ArgumentNullException("model","model is null when update ES_BITable");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("update ES_BITable set ");
            // A blank or zero property counts as "not supplied", so its column keeps its stored
            // value. This means TableName, BuiltIn, ObjId (0 or less), DBType, CreateUserId and
            // CreateUser cannot be set to empty or 0 here. DtId, TabDtType and the three Exist
            // columns are always written.
            if (!string.IsNullOrWhiteSpace(model.TableName))
            {
                strSql.Append("TableName = @TableName, ");
            }
            strSql.Append("DtId = @DtId, ");
            if (model.BuiltIn != 0)
            {
                strSql.Append("BuiltIn = @BuiltIn, ");
            }
            strSql.Append("TabDtType = @TabDtType, ");
            if (model.ObjId > 0)
            {
                strSql.Append("ObjId = @ObjId, ");
            }
            strSql.Append("IsExist = @IsExist, ");
            strSql.Append("ExistTime = @ExistTime, ");
            strSql.Append("ExistMsg = @ExistMsg, ");
            if (model.DBType != 0)
            {
                strSql.Append("DBType = @DBType, ");
            }
            if (model.CreateUserId != 0)
            {
                strSql.Append("CreateUserId = @CreateUserId, ");
            }
            if (!string.IsNullOrWhiteSpace(model.CreateUser))
            {
                strSql.Append("CreateUser = @CreateUser, ");
            }
            // Every assignment ends in ", ", and this removes the last one. The always-written
            // columns guarantee there is one to remove. Example: with all optional properties
            // blank, the SET list ends with "ExistMsg = @ExistMsg" before the where clause.
            strSql.Remove(strSql.Length - 2, 2);
            // model.TableId picks the row to change. TableId itself is never written.
            strSql.Append(" where TableId=@TableId;");
            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("update ES_BITable error,model id is:" + model.TableId + " model is: " + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }
        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int TableId, string dbName)
        {
            // This removes one table row by key. The field rows in ES_BITableField that carry this
            // TableId are not touched here.
            string strSql = "DELETE  FROM ES_BITable where TableId=@TableId";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { TableId = TableId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("delete ES_BITable error,model id is:" + TableId,  ex);
            }
            return 0;
        }

        /// <summary>
        /// 删除全部数据
        /// </summary>
        public static int DeleteAll(string dbName)
        {
            // There is no WHERE clause and no parameter, so every row of ES_BITable is removed.
            string strSql = "DELETE   FROM ES_BITable  ";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("DeleteAll ES_BITable error", ex);
            }
            return 0;
        }
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableModel TableNameIsExist(ES_BITableModel model, string dbName)
        {
            // This works as a duplicate-name check and returns a row with the same TableName if
            // one exists. Example: TableId 7 with TableName "Sales" finds another row named Sales
            // but never row 7 itself. With a null model or a blank name, the name filter is
            // dropped and any row can match.
            StringBuilder sb = new StringBuilder(" select * from ES_BITable where 1=1");
            if (model != null)
            {
                if(model.TableId>0)
                {
                    sb.Append(" and not TableId = @TableId "); //编辑时存在
                }
                if (!string.IsNullOrWhiteSpace(model.TableName))
                {
                    sb.Append(" and TableName = @TableName");
                }
            }
            try
            {
                return DBWrapper.GetModel<ES_BITableModel>(sb.ToString(),dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("TableNameIsExist ES_BITable error, model id is:" + model?.TableId + "; model is: " + JsonConvert.SerializeObject(model), ex);
                return null;
            }
        }
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableModel Get(int TableId, string dbName)
        {
            // Delegates to the model overload with only TableId set.
            return Get(new ES_BITableModel { TableId = TableId }, dbName);
        }



        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableModel Get(ES_BITableModel model, string dbName)
        {
            // The left join keeps tables whose ClassId has no ES_BITableClass row; dtName is null
            // for those rows.
            StringBuilder sb = new StringBuilder("SELECT A.*,B.dtName from ES_BITable A left JOIN ES_BITableClass B on A.ClassId=B.ClassId where 1=1 ");
            if (model != null)
            {
                // Rows with a DelTime are excluded only when a model is passed. A null model adds
                // no filter at all.
                sb.Append("AND A.DelTime is null ");
                if (model.TableId > 0)
                {
                    sb.Append(" and A.TableId = @TableId");
                }
                if (!string.IsNullOrWhiteSpace(model.TableName))
                {
                    sb.Append(" and TableName = @TableName");
                }
                if (model.ClassId > 0)
                {
                    sb.Append(" and A.ClassId = @ClassId");
                }
                if (model.DtId > 0)
                {
                    sb.Append(" and A.DtId = @DtId");
                }
                if (model.ObjId > 0)
                {
                    sb.Append(" and A.ObjId = @ObjId");
                }
            }
            try
            {
                return DBWrapper.GetModel<ES_BITableModel>(sb.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("get ES_BITable error,model id is:" + model?.TableId + " model is: " + JsonConvert.SerializeObject(model), ex);
                return null;
            }
        }
        /// <summary>
        /// 得到对象实体列表
        /// </summary>
        public static List<ES_BITableModel> GetList(ES_BITableModel model, string dbName)
        {
            // This uses the same join as Get, but rows with a DelTime are not excluded here.
            StringBuilder sb = new StringBuilder("SELECT A.*,B.dtName from ES_BITable A left JOIN ES_BITableClass B on A.ClassId=B.ClassId where 1=1 ");
            if (model != null)
            {
                if (model.TableId > 0)
                {
                    sb.Append(" and TableId = @TableId");
                }
                if (!string.IsNullOrWhiteSpace(model.TableName))
                {
                    sb.Append(" and TableName = @TableName");
                }
                // Unlike the other filters, this one also applies on 0. A model with ClassId 0
                // lists only rows whose ClassId is 0, and a negative ClassId lists every class.
                if (model.ClassId >=0)
                {
                    sb.Append(" and A.ClassId = @ClassId");
                }            
            }          
            try
            {
                return DBWrapper.GetList<ES_BITableModel>(sb.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("get ES_BITable error,model id is:" + model?.TableId + " model is: " + JsonConvert.SerializeObject(model), ex);
                return null;
            }
        }
        #endregion

        /// <summary>
        /// 获取数据表
        /// </summary>
        public static DataTable GetTable(string tableName, string sql, string dbName, ES_SesLogModel user, ref string errMsg)
        {
            try
            {
                // The caller's SQL runs as given. CreateDataReader exposes the returned data, and
                // DataTable.Load copies it into a table named tableName. The using block disposes
                // the reader once loading is done.
                using (var rs = DBWrapper.ExecuteReader(sql, dbName, tableName).CreateDataReader())
                {
                    DataTable dt = new DataTable(tableName);
                    dt.Load(rs);
                    return dt;
                }                    
            }
            catch (Exception ex)
            {
                // errMsg is written only on failure; on success it keeps the value the caller
                // passed in.
                errMsg = ex.Message;
                LogHelper.Error("GetTable ES_BITable error,tableName is：" + tableName + "    sql is:" + sql  , ex);
                return null;
            }
            
        }

        /// <summary>
        /// 删除数据视图
        /// </summary>
        /// <param name="viewName"></param>
        public static void DropDataView(string viewName, string dbName)
        {
            try
            {
                // The view name is joined straight into the statement, so it must be a valid SQL
                // identifier. A failure is only logged, and the caller is not told.
                DBWrapper.Execute("DROP VIEW " + viewName, dbName);
            }
            catch (Exception ex)
            {
                LogHelper.Error("DropDataView error,  viewName is:" + viewName,  ex);
            }           
        }

        /// <summary>
        /// 生成数据视图
        /// </summary>
        public   static void GenDataView(ES_BITableModel model, string dbName, ref string errMsg)
        {
            try
            {               
                // DataView must hold the complete SELECT that becomes the view body. CREATE VIEW
                // fails when a view with this name already exists, so an existing view has to be
                // removed with DropDataView before it is generated again.
                string sql = "Create view " + model.TableName + " As " + model.DataView;
                DBWrapper.Execute(sql, dbName);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                LogHelper.Error("GenDataView error, model is:" + JsonConvert.SerializeObject(model) ,  ex);
            }
       }


        /// <summary>
        /// 更正错误的 classId字段
        /// </summary>      
        public static int FixInvalidClassId(string dbName)
        {
            // This sets a null ClassId to the class row whose StatType equals the table's
            // TabDtType and whose DtId matches. The EXISTS clause limits the update to rows that
            // have such a class row, so unmatched rows are neither changed nor counted. If more
            // than one class row matches, the subquery makes the statement fail, and that failure
            // is logged and returned as 0.
            string sql = @"Update ES_BITable set ClassId = (select B.ClassId from ES_BITableClass B where B.StatType=ES_BITable.TabDtType and B.DtId = ES_BITable.DtId) 
where ClassId is null and exists 
(select B.ClassId from ES_BITableClass B where B.StatType=ES_BITable.TabDtType and B.DtId = ES_BITable.DtId)";
            int eff = 0;
            try
            {
                // eff stays 0 if Execute throws.
                eff = DBWrapper.Execute(sql.ToString(), dbName);
            }
            catch (Exception ex)
            {
                LogHelper.Error("ES_BITableDAL FixInvalidClassId error.", ex);
            }

            return eff;
        }
    }
}
