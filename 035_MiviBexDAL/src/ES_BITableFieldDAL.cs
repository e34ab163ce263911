/*
 * Stores and reads ES_BITableField rows. Each row links a BI table (TableId) to a field in
 * ES_DataField (FldId) and carries a Rename, a formula, SumMode, an order and source ids. Every
 * statement is built here and run through DBWrapper against the database named by dbName. Failures
 * are logged and come back as 0 or null instead of exceptions; the one exception is Update's null
 * check. The reads left-join ES_DataField, and GetList also attaches each link's field object.
 * SyncInit and SyncEnd form a pair: SyncInit clears NewFldId on every row, and SyncEnd later
 * deletes rows that still have no NewFldId if their table's TabDtType is not 1 or their
 * SrcReNodeId is not 0.
 */
using System;
using System.Text;
using System.Collections.Generic;
using MiviBex.Common;
using MiviBex.Model;
using Newtonsoft.Json;
using System.Data.SqlClient;
using System.Data.Common;

namespace MiviBex.DAL
{
    public class ES_BITableFieldDAL
    {
        #region 基本方法
        /// <summary>
        /// 增加一条数据
        /// </summary>
        public static int Add(ES_BITableFieldModel model, string dbName)
        {
            int result = 0;
            StringBuilder strSql = new StringBuilder();
            strSql.Append("insert into ES_BITableField ");
            strSql.Append("(TableId,FldId,Rename,CalFormula,SumMode,OrderNum,GeoType,SrcTableFldId,SrcReNodeId)");
            strSql.Append(" values ");
            strSql.Append("(@TableId,@FldId,@Rename,@CalFormula,@SumMode,@OrderNum,@GeoType,@SrcTableFldId,@SrcReNodeId);");
            // This runs in the same batch as the insert, so SCOPE_IDENTITY() reads the new row's
            // identity. TableFldId is not supplied, and a failure is logged and returned as 0.
            strSql.Append("select SCOPE_IDENTITY()");

            try
            {
                result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("add ES_BITableField error,model id is:" + model.TableFldId + " model is: " + JsonConvert.SerializeObject(model), ex);
            }

            return result;
        }
        /// <summary>
        /// 更新一条数据
        /// </summary>
        public static int Update(ES_BITableFieldModel model,string dbName)
        {
            int result = 0;
            if (model == null)
            {
                throw new  ArgumentNullException("model","model is null when Update ES_BITableField");
            }
            StringBuilder strSql = new StringBuilder();
            strSql.Append("update ES_BITableField set ");
          
            // Zero or blank properties count as "not supplied" and leave the stored column alone.
            // SumMode is the exception: it is written for any value above -1, so 0 is stored,
            // while -1 or below keeps the old value. CalFormula is always written, so a null
            // formula overwrites the stored one.
            if (model.TableId!=0)
            {
                strSql.Append("TableId = @TableId, ");
            }
            if (model.FldId != 0)
            {
                strSql.Append("FldId = @FldId, ");
            }
            if (!string.IsNullOrWhiteSpace(model.Rename))
            {
                strSql.Append("Rename = @Rename, ");
            }
            strSql.Append("CalFormula = @CalFormula, ");
            if (model.SumMode> -1)
            {
                strSql.Append("SumMode = @SumMode, ");
            }
            if (model.OrderNum != 0)
            {
                strSql.Append("OrderNum = @OrderNum, ");
            }
            if (model.GeoType != 0)
            {
                strSql.Append("GeoType = @GeoType, ");
            }

            if (model.SrcTableFldId != 0)
            {
                strSql.Append("SrcTableFldId = @SrcTableFldId, ");
            }
            if (model.SrcReNodeId != 0)
            {
                strSql.Append("SrcReNodeId = @SrcReNodeId, ");
            }   


             // This removes the ", " after the last assignment. CalFormula is always appended, so
             // there is always one to remove. Example: a model with only TableFldId set, a blank
             // Rename and SumMode 0 gives "update ES_BITableField set CalFormula = @CalFormula,
             // SumMode = @SumMode where TableFldId=@TableFldId;".
             strSql.Remove(strSql.Length - 2, 2);
             strSql.Append(" where TableFldId=@TableFldId;");
            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Update ES_BITableField error,model id is:" + model.TableFldId + " model is: " + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }
        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int TableFldId, string dbName)
        {
            string strSql = "DELETE  FROM ES_BITableField where TableFldId=@TableFldId";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { TableFldId = TableFldId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("delete ES_BITableField error.model id is:" + TableFldId,  ex);
            }
            return 0;
        }

        /// <summary>
        /// 按表删除数据
        /// </summary>
        public static int DeleteByTableId(int TableId, string dbName)
        {
            // This removes every field link of one table. ES_BITableDAL.Delete removes only the
            // table row itself.
            string strSql = "DELETE  FROM ES_BITableField where TableId=@TableId";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { TableId  = TableId  });
            }
            catch (Exception ex)
            {
                LogHelper.Error("DeleteByTableId ES_BITableField error.model id is:" + TableId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 按表和源节点删除数据
        /// </summary>
        public static int DeleteByTableId(int TableId, int srcReNodeId, string dbName)
        {
              // From one table, this removes the links whose ES_DataField field belongs to node
              // srcReNodeId and whose Rename is also used by a field of another node with DimOrMea
              // 0 and IsClientSqlField 0. Example: if nodes 3 and 5 both have a field renamed
              // "Amount" and node 5's field has both flags at 0, calling with srcReNodeId 3 drops
              // the link to node 3's Amount.
              string  strSql= 
@"DELETE FROM ES_BITableField where  TableId=@TableId and FldId in (
select Id from ES_DataField where ReNodeId = @SrcReNodeId and Rename  in (select Rename from ES_DataField where ReNodeId<>@SrcReNodeId and DimOrMea = 0  and IsClientSqlField = 0))";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, new { TableId = TableId, SrcReNodeId = srcReNodeId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("DeleteByTableId ES_BITableField error.model id is:" + TableId, ex);
            }
            return 0;
        }
             

        /// <summary>
        /// 删除全部数据
        /// </summary>
        public static int DeleteAll(string dbName)
        {
            // There is no WHERE clause, so every link row of every table is removed.
            string strSql = "DELETE  FROM ES_BITableField ";
            try
            {
                return DBWrapper.DeleteModel(strSql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("DeleteAll ES_BITableField error", ex);
            }
            return 0;
        }
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableFieldModel Get(int TableFldId, string dbName)
        {
            // Delegates to the model overload with only TableFldId set.
            return Get(new ES_BITableFieldModel { TableFldId = TableFldId }, dbName);
        }
        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableFieldModel Get(ES_BITableFieldModel model, string dbName)
        {
            // The left join keeps links whose FldId has no ES_DataField row; the B columns are
            // null for those rows.
            StringBuilder sb = new StringBuilder(
 @"SELECT TableFldId,A.TableId,A.FldId,A.Rename,CalFormula,SumMode,A.OrderNum,GeoType,SrcTableFldId,SrcReNodeId,
B.TableId,B.Alias,B.Rename,B.DimOrMea,B.ReNodeId,B.Ref,B.FldType,B.DeriveSource,B.ParentFldId,
B.FldFormat,B.FldLen,B.OrderNum,B.TrimTail,B.TimeFormat,B.UpdateUserId,B.UpdateUser,B.UpdateTime,B.PivotDisplay,B.Visible,B.PrimaryFld,
B.DimLevel,B.RefDes,B.IsCalculateField,B.IsClientSqlField,B.IsCustomGroup,B.IsSpatialField
from ES_BITableField A left join ES_DataField   B on A.FldId = B.Id where 1=1 ");
            if (model != null)
            {
                if (model.TableFldId > 0)
                {
                    sb.Append(" and TableFldId = @TableFldId");
                }
                if (model.TableId > 0)
                {
                    sb.Append(" and A.TableId = @TableId");
                }
                if (model.FldId > 0)
                {
                    sb.Append(" and A.FldId = @FldId");
                }
                if (!string.IsNullOrWhiteSpace(model.Rename))
                {
                    sb.Append(" and A.Rename = @Rename");
                }

                if (!string.IsNullOrWhiteSpace(model.CalFormula))
                {
                    sb.Append(" and CalFormula = @CalFormula");
                }

                // SumMode, OrderNum and GeoType filter only when above 0. SrcTableFldId and
                // SrcReNodeId filter on any non-zero value, negatives included.
                if (model.SumMode > 0)
                {
                    sb.Append(" and SumMode = @SumMode");
                }
                if (model.OrderNum > 0)
                {
                    sb.Append(" and A.OrderNum = @OrderNum");
                }
                if (model.GeoType > 0)
                {
                    sb.Append(" and GeoType = @GeoType");
                }
                if (model.SrcTableFldId != 0)
                {
                    sb.Append(" and SrcTableFldId = @SrcTableFldId");
                }
                if (model.SrcReNodeId != 0)
                {
                    sb.Append(" and SrcReNodeId = @SrcReNodeId");
                }    
            }
            try
            {
                return DBWrapper.GetModel<ES_BITableFieldModel>(sb.ToString(), dbName, model);               
            }
            catch (Exception ex)
            {
                LogHelper.Error("Get ES_BITableField error,model id is:" + model?.TableFldId + " model is: " + JsonConvert.SerializeObject(model), ex);
                return null;
            }
        }
        
        /// <summary>
        /// 得到对象实体列表
        /// </summary>
        public static List<ES_BITableFieldModel> GetList(ES_BITableFieldModel model, string dbName)
        {
            StringBuilder sb = new StringBuilder(
@"SELECT TableFldId,A.TableId,A.FldId,A.Rename,CalFormula,SumMode,A.OrderNum,GeoType,SrcTableFldId,SrcReNodeId,
B.*,B.TableId,B.Alias,B.Rename,B.DimOrMea,B.ReNodeId,B.Ref,B.FldType,B.DeriveSource,B.ParentFldId,
B.FldFormat,B.FldLen,B.OrderNum,B.TrimTail,B.TimeFormat,B.Source, B.IsCalculateField,B.IsClientSqlField,B.PrimaryFld,B.UpdateUserId,B.UpdateUser,B.UpdateTime,B.PivotDisplay,B.Visible, B.DimLevel,B.ParentFldId,B.RefDes,A.SrcTableFldId
from ES_BITableField A left join ES_DataField   B on A.FldId = B.Id where 1=1 ");
            if (model != null)
            {
                // Only TableFldId and TableId narrow this list. Unlike Get, the other model
                // properties are ignored.
                if (model.TableFldId > 0)
                {
                    sb.Append(" and TableFldId = @TableFldId");
                }
                if (model.TableId > 0)
                {
                    sb.Append(" and A.TableId = @TableId");
                }
            }
            try
            {
                // Each row yields a link and an ES_DataFieldModel. The lambda attaches the field
                // object as DataField and copies its FldId onto the link, or sets 0 when no field
                // object comes back for the row.
                List<ES_BITableFieldModel> result = DBWrapper.AsList<ES_BITableFieldModel>(DBWrapper.Query<ES_BITableFieldModel, ES_DataFieldModel, ES_BITableFieldModel>(sb.ToString(), dbName,
                    (ES_BITableFieldModel s, ES_DataFieldModel a) => { s.DataField = a; s.FldId = s.DataField == null ? 0 : s.DataField.FldId; return s; }, model, null, true, "FldId,FldId"));
                return result;
            }
            catch (Exception ex)
            {
                LogHelper.Error("GetList ES_BITableField error,model id is:" + model?.TableFldId + " model is: " + JsonConvert.SerializeObject(model), ex);
                return null;
            }
        }
        #endregion

        /// <summary>
        /// 开始数据集合同步
        /// </summary>
        public static int SyncInit(string dbName)
        {
            // This clears NewFldId on every row, so it must run before the sync step that sets
            // NewFldId on the rows to keep. SyncEnd deletes qualifying rows whose NewFldId is
            // still null.
            string sql = @"Update ES_BITableField set NewFldId = null";
            try
            {
               return DBWrapper.UpdateModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("SyncInit ES_BITableField error", ex);
            }
            return 0;
        }

        /// <summary>
        ///  数据集合同步结束
        /// </summary>
        public static int SyncEnd(string dbName)
        {
            // A row whose table has TabDtType 1 and whose SrcReNodeId is 0 is kept even without a
            // NewFldId. Example: a row with SrcReNodeId 4 is deleted when its NewFldId is null,
            // even in a TabDtType 1 table.
            string sql =
@"delete from ES_BITableField where NewFldId is null and 
(TableId in (select TableId from ES_BITable where TabDtType<>1) or SrcReNodeId<>0)";

            try
            {
                // The DELETE runs through UpdateModel, and its result is passed on, or 0 after a
                // logged failure.
                return  DBWrapper.UpdateModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("SyncEnd ES_BITableField error", ex);
            }
            return 0;
        }
    }
}
