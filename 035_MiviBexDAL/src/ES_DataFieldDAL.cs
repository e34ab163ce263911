/*
 * Builds parameterized SQL for the ES_DataField table and hands it to DBWrapper for insert,
 * update, delete by FldId or by DtId, single-row read and two list reads. Update and the
 * model-based reads include only the model properties that hold a non-default value, so one
 * ES_DataFieldModel is both data carrier and filter. The model-based GetList sorts by FldNo; the
 * other overload returns every column of the rows for one DtId. Every database call catches its
 * exception, logs it with LogHelper, and returns 0 or null. Update alone throws, for a null model,
 * before it builds any SQL.
 */
using System;
using System.Collections.Generic;
using System.Text;
using MiviBex.Common;
using MiviBex.Model;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// 数据访问层
    /// </summary>
    public class ES_DataFieldDAL
    {
        /// <summary>
        /// 增加一个数据字段信息
        /// </summary>
        public static int Add(ES_DataFieldModel model, string dbName)
        {
            // Remains 0 if AddModel throws, so a failed insert shows up as 0.
            int rlt = 0;

            // All fifteen columns are inserted. The order and count here must match the
            // @-parameter list on the next line, and each @name must match an ES_DataFieldModel
            // property.
            StringBuilder sqlStr = new StringBuilder("INSERT INTO ES_DataField(  FldId,DataType,DtId,FldName,FldNo,BaseType,InnerType,isIdentity,NotNull,RealName,IfPk,IdxId,PicType,L,expr ) VALUES ");
                sqlStr.Append("(  @FldId,@DataType,@DtId,@FldName,@FldNo,@BaseType,@InnerType,@isIdentity,@NotNull,@RealName,@IfPk,@IdxId,@PicType,@L,@expr");
                sqlStr.Append(")");

            try
            {
                rlt = DBWrapper.AddModel(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The failed model is logged as JSON together with its FldId.
                LogHelper.Error("Table: ES_DataField, Type: Insert, Id="+ model.FldId + ", Data:" + JsonConvert.SerializeObject(model), ex);
            }

            return rlt;
        }

        /// <summary>
        /// 根据实体类的键修改信息。修改实体类model中的所有属性值
        /// 应至少指定一个查询条件。未赋值的条件项目不加入查询。
        /// </summary>
        public static int Update(ES_DataFieldModel model, string dbName)
        {
            int rlt = 0;

            // Rejecting null first means this ArgumentNullException is the only exception Update
            // raises.
            if (model == null)
            {
                throw new ArgumentNullException("model", "待修改ES_DataField数据为空。");
            }

            /***** 构造SQL *****/
            StringBuilder sqlStr = new StringBuilder();
            sqlStr.Append("UPDATE ES_DataField SET ");

                        // FldId is both set and used as the WHERE key; when it is 0 the SET skips
                        // it but WHERE still matches FldId = 0.
                        if ( (model.FldId != 0)) {
                sqlStr.Append("FldId=@FldId, ");
            }
            // Blank strings and zero numbers count as "not supplied", so this method cannot clear
            // a text column or write 0 into any numeric column.
            if ( (!string.IsNullOrWhiteSpace(model.DataType))) {
                sqlStr.Append("DataType=@DataType, ");
            }
            if ( (model.DtId != 0)) {
                sqlStr.Append("DtId=@DtId, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.FldName))) {
                sqlStr.Append("FldName=@FldName, ");
            }
            if ( (model.FldNo != 0)) {
                sqlStr.Append("FldNo=@FldNo, ");
            }
            if ( (model.BaseType != 0)) {
                sqlStr.Append("BaseType=@BaseType, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.InnerType))) {
                sqlStr.Append("InnerType=@InnerType, ");
            }
            // isIdentity, NotNull and IfPk are numeric here, so a value of 0 cannot be written
            // through this method.
            if ( (model.isIdentity != 0)) {
                sqlStr.Append("isIdentity=@isIdentity, ");
            }
            if ( (model.NotNull != 0)) {
                sqlStr.Append("NotNull=@NotNull, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.RealName))) {
                sqlStr.Append("RealName=@RealName, ");
            }
            if ( (model.IfPk != 0)) {
                sqlStr.Append("IfPk=@IfPk, ");
            }
            if ( (model.IdxId != 0)) {
                sqlStr.Append("IdxId=@IdxId, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.PicType))) {
                sqlStr.Append("PicType=@PicType, ");
            }
            if ( (model.L != 0)) {
                sqlStr.Append("L=@L, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.expr))) {
                sqlStr.Append("expr=@expr, ");
            }

            // Removes the trailing ", " of the last fragment. For example, with FldId=7 and
            // FldName="X", "SET FldId=@FldId, FldName=@FldName, " becomes "SET FldId=@FldId,
            // FldName=@FldName", and then " WHERE  FldId = @FldId" is appended.
            sqlStr.Remove(sqlStr.Length - 2, 2);
            sqlStr.Append(" WHERE  FldId = @FldId");

            try
            {
                // Passes back UpdateModel's result; if it throws, the logged failure leaves rlt at
                // 0.
                rlt = DBWrapper.UpdateModel(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Table: ES_DataField, Type: Update, Id=" + model.FldId +", Data:"+ JsonConvert.SerializeObject(model), ex);
            }

            return rlt;
        }

                /// <summary>
        /// 删除一个对象
        /// </summary>
        public static int Delete(Int32 FldId, string dbName)
        {
                        // Removes only the row keyed by this FldId; DeleteByDtId below removes by
                        // DtId instead.
                        string sql = "DELETE FROM ES_DataField WHERE  FldId = @FldId";

            // The anonymous property name FldId must match the @FldId placeholder.
            var info = new { FldId = FldId };
            try
            {
                return MiviBex.Common.DBWrapper.DeleteModel(sql, dbName, info);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Table: ES_DataField, Type: Delete, Id = " + FldId, ex);
            }

            // Returned only after an exception was logged.
            return 0;
        }

        /// <summary>
        /// 删除一个对象
        /// </summary>
        public static int DeleteByDtId(Int32 dtId, string dbName)
        {
            // Removes every field row whose DtId matches, which can be many rows at once.
            string sql = "DELETE FROM ES_DataField WHERE  DtId = @DtId";

            var info = new { DtId = dtId };
            try
            {
                // The value returned by DeleteModel is passed back unchanged.
                return MiviBex.Common.DBWrapper.DeleteModel(sql, dbName, info);
            }
            catch (Exception ex)
            {
                // The logged Id is the DtId, not a FldId.
                MiviBex.Common.LogHelper.Error("Table: ES_DataField, Type: Delete, Id = " + dtId, ex);
            }

            return 0;
        }

        /// <summary>
        /// 获得数据实体
        /// </summary>
        public static ES_DataFieldModel Get(ES_DataFieldModel model, string dbName)
        {
            // "WHERE 1=1" lets each optional filter be added as " AND ..."; a null model adds none
            // and reads the whole table.
            StringBuilder sqlStr = new StringBuilder("SELECT FldId, DataType, DtId, FldName, FldNo, BaseType, InnerType, isIdentity, NotNull, RealName, IfPk, IdxId, PicType, L, expr FROM ES_DataField WHERE 1=1 ");
            if (model != null)
            {

                // Filters use "> 0" and non-blank checks, so zero, negative and whitespace values
                // are ignored as conditions.
                if (model.FldId > 0) {
                    sqlStr.Append(" AND FldId = @FldId");
                }
                if (!String.IsNullOrWhiteSpace(model.DataType) ) {
                    sqlStr.Append(" AND DataType = @DataType");
                }
                if (model.DtId > 0) {
                    sqlStr.Append(" AND DtId = @DtId");
                }
                if (!String.IsNullOrWhiteSpace(model.FldName) ) {
                    sqlStr.Append(" AND FldName = @FldName");
                }
                if (model.FldNo > 0) {
                    sqlStr.Append(" AND FldNo = @FldNo");
                }
                if (model.BaseType > 0) {
                    sqlStr.Append(" AND BaseType = @BaseType");
                }
                if (!String.IsNullOrWhiteSpace(model.InnerType) ) {
                    sqlStr.Append(" AND InnerType = @InnerType");
                }
                if (model.isIdentity > 0) {
                    sqlStr.Append(" AND isIdentity = @isIdentity");
                }
                if (model.NotNull > 0) {
                    sqlStr.Append(" AND NotNull = @NotNull");
                }
                if (!String.IsNullOrWhiteSpace(model.RealName) ) {
                    sqlStr.Append(" AND RealName = @RealName");
                }
                if (model.IfPk > 0) {
                    sqlStr.Append(" AND IfPk = @IfPk");
                }
                if (model.IdxId > 0) {
                    sqlStr.Append(" AND IdxId = @IdxId");
                }
                if (!String.IsNullOrWhiteSpace(model.PicType) ) {
                    sqlStr.Append(" AND PicType = @PicType");
                }
                if (model.L > 0) {
                    sqlStr.Append(" AND L = @L");
                }
                if (!String.IsNullOrWhiteSpace(model.expr) ) {
                    sqlStr.Append(" AND expr = @expr");
                }
            }

            try
            {
                // The model fills the @ parameters that were added above; unused properties are
                // not referenced in the text.
                return MiviBex.Common.DBWrapper.GetModel<MiviBex.Model.ES_DataFieldModel>(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // model?.FldId avoids a second exception in the log call when model is null.
                MiviBex.Common.LogHelper.Error("Table: ES_DataField, Type: Get, Id=" + model?.FldId + ", Data:" + JsonConvert.SerializeObject(model), ex);
            }

            return null;
        }

        /// <summary>
        /// 获得数据列表
        /// </summary>
		public static List<ES_DataFieldModel> GetList(ES_DataFieldModel model, string dbName)
        {
            // Uses the same filter rules as Get but returns all matches.
            StringBuilder sqlStr = new StringBuilder("SELECT FldId, DataType, DtId, FldName, FldNo, BaseType, InnerType, isIdentity, NotNull, RealName, IfPk, IdxId, PicType, L, expr FROM ES_DataField WHERE 1=1 ");
            if (model != null)
            {
				
                if (model.FldId > 0) {
                    sqlStr.Append(" AND FldId = @FldId");
                }
                if (!String.IsNullOrWhiteSpace(model.DataType) ) {
                    sqlStr.Append(" AND DataType = @DataType");
                }
                if (model.DtId > 0) {
                    sqlStr.Append(" AND DtId = @DtId");
                }
                if (!String.IsNullOrWhiteSpace(model.FldName) ) {
                    sqlStr.Append(" AND FldName = @FldName");
                }
                if (model.FldNo > 0) {
                    sqlStr.Append(" AND FldNo = @FldNo");
                }
                if (model.BaseType > 0) {
                    sqlStr.Append(" AND BaseType = @BaseType");
                }
                if (!String.IsNullOrWhiteSpace(model.InnerType) ) {
                    sqlStr.Append(" AND InnerType = @InnerType");
                }
                if (model.isIdentity > 0) {
                    sqlStr.Append(" AND isIdentity = @isIdentity");
                }
                if (model.NotNull > 0) {
                    sqlStr.Append(" AND NotNull = @NotNull");
                }
                if (!String.IsNullOrWhiteSpace(model.RealName) ) {
                    sqlStr.Append(" AND RealName = @RealName");
                }
                if (model.IfPk > 0) {
                    sqlStr.Append(" AND IfPk = @IfPk");
                }
                if (model.IdxId > 0) {
                    sqlStr.Append(" AND IdxId = @IdxId");
                }
                if (!String.IsNullOrWhiteSpace(model.PicType) ) {
                    sqlStr.Append(" AND PicType = @PicType");
                }
                if (model.L > 0) {
                    sqlStr.Append(" AND L = @L");
                }
                if (!String.IsNullOrWhiteSpace(model.expr) ) {
                    sqlStr.Append(" AND expr = @expr");
                }
            }

            // ORDER BY must come after every AND condition, so it is appended only once the
            // filters are complete; rows come back in FldNo order.
            sqlStr.Append(" ORDER BY FldNo");
            try
            {
                return MiviBex.Common.DBWrapper.GetList<MiviBex.Model.ES_DataFieldModel>(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The log entry is labelled "Get" even though it comes from GetList.
                MiviBex.Common.LogHelper.Error("Table: ES_DataField, Type: Get, Id=" + model?.FldId + ", Data:" + JsonConvert.SerializeObject(model), ex);
            }

            // Null signals a failed, logged query.
            return null;
        }
        /// <summary>
        /// This overload filters by DtId only and has no ORDER BY. It selects every column with *,
        /// so the result mapping relies on column names rather than on a fixed list.
        /// </summary>
        public static List<ES_DataFieldModel> GetList(int stdId, string dbName) {

            // The parameter is named @StdId but is compared against the DtId column.
            StringBuilder sqlStr = new StringBuilder("SELECT * FROM ES_DataField WHERE DtId = @StdId");

            try
            {
                // The anonymous object's property StdId must match the @StdId placeholder in the
                // SQL.
                return MiviBex.Common.DBWrapper.GetList<MiviBex.Model.ES_DataFieldModel>(sqlStr.ToString(), dbName, new { StdId = stdId});
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Table: ES_DataField, Type: Get, Id=" + stdId, ex);
            }

            return null;
        }

    }
}
