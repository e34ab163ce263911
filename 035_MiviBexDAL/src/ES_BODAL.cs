/*
 * Builds parameterized SQL for the ES_BO table and passes each statement, with the model or an
 * anonymous object as its parameter source, to DBWrapper for insert, update, delete, single-row
 * read and list read. Update and both reads assemble their text from whichever model properties
 * hold a non-default value, so one ES_BOModel acts as both data carrier and filter. Each database
 * call is wrapped so that an exception is logged through LogHelper with the table, operation and a
 * JSON copy of the input, and the method then returns 0 or null. The one exception raised on
 * purpose is Update's ArgumentNullException for a null model, thrown before any SQL is built.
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
    public class ES_BODAL
    {
        /// <summary>
        /// 增加一个业务对象
        /// </summary>
        public static int Add(ES_BOModel model, string dbName)
        {
            // Stays 0 when AddModel throws, so callers see 0 rather than an exception on a failed
            // insert.
            int rlt = 0;

            // The column list and the @-parameter list must keep the same order and count; each
            // @name matches an ES_BOModel property name.
            StringBuilder sqlStr = new StringBuilder("INSERT INTO ES_BO(  ObjId,ObjName,ObjType,ClassId,OpType,ObjNo,QryOnly,CreUId,CreUName,CreTime,UpdUId,UpdUName,UpdTime ) VALUES ");
                sqlStr.Append("(  @ObjId,@ObjName,@ObjType,@ClassId,@OpType,@ObjNo,@QryOnly,@CreUId,@CreUName,@CreTime,@UpdUId,@UpdUName,@UpdTime");
                sqlStr.Append(")");

            try
            {
                rlt = DBWrapper.AddModel(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The full model is serialized into the log entry so the failed row can be
                // inspected afterwards.
                LogHelper.Error("Table: ES_BO, Type: Insert, Id="+ model.ObjId + ", Data:" + JsonConvert.SerializeObject(model), ex);
            }

            return rlt;
        }

        /// <summary>
        /// 根据实体类的键修改信息。修改实体类model中的所有属性值
        /// 应至少指定一个查询条件。未赋值的条件项目不加入查询。
        /// </summary>
        public static int Update(ES_BOModel model, string dbName)
        {
            int rlt = 0;

            // Null is rejected before the SQL is assembled; this is the only exception Update lets
            // escape.
            if (model == null)
            {
                throw new ArgumentNullException("model", "待修改ES_BO数据为空。");
            }

            /***** 构造SQL *****/
            StringBuilder sqlStr = new StringBuilder();
            sqlStr.Append("UPDATE ES_BO SET ");

                        // ObjId is written in SET and also used as the key in WHERE, so a non-zero
                        // value is just set to itself; with 0 the SET skips it but WHERE still
                        // compares against 0.
                        if ( (model.ObjId != 0)) {
                sqlStr.Append("ObjId=@ObjId, ");
            }
            // Blank or whitespace strings and zero numbers are treated as "not supplied", so this
            // update cannot set a text column to empty or a numeric column to 0, except ClassId.
            if ( (!string.IsNullOrWhiteSpace(model.ObjName))) {
                sqlStr.Append("ObjName=@ObjName, ");
            }
            if ( (model.ObjType != 0)) {
                sqlStr.Append("ObjType=@ObjType, ");
            }
            // ClassId is always written, so a model with ClassId 0 stores 0. This also guarantees
            // at least one "col=@col, " fragment, so the trim below always removes a real comma.
            sqlStr.Append("ClassId=@ClassId, ");
            if ( (model.OpType != 0)) {
                sqlStr.Append("OpType=@OpType, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.ObjNo))) {
                sqlStr.Append("ObjNo=@ObjNo, ");
            }
            if ( (model.QryOnly != 0)) {
                sqlStr.Append("QryOnly=@QryOnly, ");
            }
            if ( (model.CreUId != 0)) {
                sqlStr.Append("CreUId=@CreUId, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.CreUName))) {
                sqlStr.Append("CreUName=@CreUName, ");
            }
            // DateTime.MinValue is the default for an unassigned DateTime, so it marks the
            // timestamp as not supplied.
            if ( (model.CreTime != DateTime.MinValue)) {
                sqlStr.Append("CreTime=@CreTime, ");
            }
            if ( (model.UpdUId != 0)) {
                sqlStr.Append("UpdUId=@UpdUId, ");
            }
            if ( (!string.IsNullOrWhiteSpace(model.UpdUName))) {
                sqlStr.Append("UpdUName=@UpdUName, ");
            }
            if ( (model.UpdTime != DateTime.MinValue)) {
                sqlStr.Append("UpdTime=@UpdTime, ");
            }

            // Drops the trailing ", " left by the last appended column. For example, with ObjId=5
            // and ObjName="A" set, "SET ObjId=@ObjId, ObjName=@ObjName, ClassId=@ClassId, "
            // becomes "... ClassId=@ClassId" before the WHERE clause is added.
            sqlStr.Remove(sqlStr.Length - 2, 2);
            sqlStr.Append(" WHERE  ObjId = @ObjId");

            try
            {
                // Whatever UpdateModel returns is passed straight back; it remains 0 if the call
                // throws.
                rlt = DBWrapper.UpdateModel(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Table: ES_BO, Type: Update, Id=" + model.ObjId +", Data:"+ JsonConvert.SerializeObject(model), ex);
            }

            return rlt;
        }

        /// <summary>
        /// 删除一个对象
        /// </summary>
        public static int Delete(Int32 objId, string dbName)
        {
            string sql = "DELETE FROM ES_BO WHERE  ObjId = @ObjId";
            // The anonymous object's property name must match the @ObjId placeholder.
            var info = new { ObjId = objId };
            try
            {
                return MiviBex.Common.DBWrapper.DeleteModel(sql, dbName, info);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Table: ES_BO, Type: Delete, Id = " + objId, ex);
            }

            // Reached only after an exception has been logged, so 0 here means the delete failed.
            return 0;
        }

        /// <summary>
        /// 获得数据实体
        /// </summary>
        public static ES_BOModel Get(ES_BOModel model, string dbName)
        {
            // "WHERE 1=1" lets every optional condition start with " AND" whether or not any came
            // before it. With a null model no condition is added and the statement spans the whole
            // table.
            StringBuilder sqlStr = new StringBuilder("SELECT ObjId, ObjName, ObjType, ClassId, OpType, ObjNo, QryOnly, CreUId, CreUName, CreTime, UpdUId, UpdUName, UpdTime FROM ES_BO WHERE 1=1 ");
            if (model != null)
            {

                // The filters use "> 0" where Update uses "!= 0", so a negative number is ignored
                // here but would be written by Update.
                if (model.ObjId > 0) {
                    sqlStr.Append(" AND ObjId = @ObjId");
                }
                if (!String.IsNullOrWhiteSpace(model.ObjName) ) {
                    sqlStr.Append(" AND ObjName = @ObjName");
                }
                if (model.ObjType > 0) {
                    sqlStr.Append(" AND ObjType = @ObjType");
                }
                if (model.ClassId > 0) {
                    sqlStr.Append(" AND ClassId = @ClassId");
                }
                if (model.OpType > 0) {
                    sqlStr.Append(" AND OpType = @OpType");
                }
                if (!String.IsNullOrWhiteSpace(model.ObjNo) ) {
                    sqlStr.Append(" AND ObjNo = @ObjNo");
                }
                if (model.QryOnly > 0) {
                    sqlStr.Append(" AND QryOnly = @QryOnly");
                }
                if (model.CreUId > 0) {
                    sqlStr.Append(" AND CreUId = @CreUId");
                }
                // CreTime and UpdTime are never used as filters, even when set.
                if (!String.IsNullOrWhiteSpace(model.CreUName) ) {
                    sqlStr.Append(" AND CreUName = @CreUName");
                }
                
                if (model.UpdUId > 0) {
                    sqlStr.Append(" AND UpdUId = @UpdUId");
                }
                if (!String.IsNullOrWhiteSpace(model.UpdUName) ) {
                    sqlStr.Append(" AND UpdUName = @UpdUName");
                }
            }

            try
            {
                // The same model that supplied the conditions also supplies the parameter values
                // for the @names.
                return MiviBex.Common.DBWrapper.GetModel<MiviBex.Model.ES_BOModel>(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // model?.ObjId keeps the log call working when Get was called with a null model.
                MiviBex.Common.LogHelper.Error("Table: ES_BO, Type: Get, Id=" + model?.ObjId + ", Data:" + JsonConvert.SerializeObject(model), ex);
            }

            return null;
        }

        /// <summary>
        /// 获得数据列表
        /// </summary>
		public static List<ES_BOModel> GetList(ES_BOModel model, string dbName)
        {
            // Uses the same filter rules as Get, but the result is a list and no ORDER BY is
            // applied, so row order is left to the database.
            StringBuilder sqlStr = new StringBuilder("SELECT ObjId, ObjName, ObjType, ClassId, OpType, ObjNo, QryOnly, CreUId, CreUName, CreTime, UpdUId, UpdUName, UpdTime FROM ES_BO WHERE 1=1 ");
            if (model != null)
            {
				
                if (model.ObjId > 0) {
                    sqlStr.Append(" AND ObjId = @ObjId");
                }
                if (!String.IsNullOrWhiteSpace(model.ObjName) ) {
                    sqlStr.Append(" AND ObjName = @ObjName");
                }
                if (model.ObjType > 0) {
                    sqlStr.Append(" AND ObjType = @ObjType");
                }
                if (model.ClassId > 0) {
                    sqlStr.Append(" AND ClassId = @ClassId");
                }
                if (model.OpType > 0) {
                    sqlStr.Append(" AND OpType = @OpType");
                }
                if (!String.IsNullOrWhiteSpace(model.ObjNo) ) {
                    sqlStr.Append(" AND ObjNo = @ObjNo");
                }
                if (model.QryOnly > 0) {
                    sqlStr.Append(" AND QryOnly = @QryOnly");
                }
                if (model.CreUId > 0) {
                    sqlStr.Append(" AND CreUId = @CreUId");
                }
                if (!String.IsNullOrWhiteSpace(model.CreUName) ) {
                    sqlStr.Append(" AND CreUName = @CreUName");
                }
                
                if (model.UpdUId > 0) {
                    sqlStr.Append(" AND UpdUId = @UpdUId");
                }
                if (!String.IsNullOrWhiteSpace(model.UpdUName) ) {
                    sqlStr.Append(" AND UpdUName = @UpdUName");
                }
            }

            try
            {
                return MiviBex.Common.DBWrapper.GetList<MiviBex.Model.ES_BOModel>(sqlStr.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Table: ES_BO, Type: Get, Id=" + model?.ObjId + ", Data:" + JsonConvert.SerializeObject(model), ex);
            }

            // Null here means the query threw and was logged.
            return null;
        }

    }
}
