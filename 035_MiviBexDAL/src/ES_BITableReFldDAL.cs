/*
 * Builds and runs parameterized SQL for the ES_BITableReFld table through the DBWrapper helpers.
 * Each row links a relation (ReId) to a pair of left and right table field ids, and every method
 * takes the target database name. Add, Update and the deletes return the helper's integer result.
 * Each method logs a thrown exception through LogHelper and returns 0 or null instead of
 * rethrowing. Get and GetList match a column only when its model value is positive, and the model
 * supplies the named parameters; ES_BITableRelationDAL.GetList joins these rows onto relations by
 * ReId.
 */
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MiviBex.DAL
{
    /// <summary>
    /// 数仓--表间字段关联的数据访问类:ES_BITableReFld
    /// </summary>
    public class ES_BITableReFldDAL
    {
        /// <summary>
        /// 增加一条数据
        /// </summary>  
        public static int Add(ES_BITableReFldModel model, string dbName)
        {
            // result stays 0 when the insert throws, so 0 is what callers see on failure.
            int result = 0;
            StringBuilder strSql = new StringBuilder();
            strSql.Append("Insert into ES_BITableReFld(");
            strSql.Append("ReId,LTableFldId,RTableFldId");
            strSql.Append(") values (");
            strSql.Append("@ReId,@LTableFldId,@RTableFldId");
            // In SQL Server, "select @@IDENTITY" in the same batch returns the identity value
            // produced by the insert as a result row, and AddModel turns that into the return
            // value.
            strSql.Append(") select @@IDENTITY");

            try
            {
                result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The log entry carries the ReId and a JSON copy of the whole model, so the
                // failing values can be read back from the log.
                LogHelper.Error("Add ES_BITableReFld error. model:" + model.ReId+". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        public static int Update( ES_BITableReFldModel model, string dbName)
        {
            int result = 0;
            // Unlike Add, a null model throws here before any SQL is built, and this exception is
            // outside the logging try block.
            if (model == null){
                throw new ArgumentNullException("Update ES_BITableReFld model", "model is null");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("Update ES_BITableReFld set ");
                    // A column enters the SET list only when its value is nonzero, so 0 leaves the
                    // column unchanged while negative values are still written. Example: ReId=5,
                    // LTableFldId=3, RTableFldId=0 gives "set
                    // ReId=@ReId,LTableFldId=@LTableFldId,".
                    if (model.ReId != 0)
                    {
                        strSql.Append("ReId=@ReId,") ;//关系编号                                     
                    }

                    if (model.LTableFldId != 0)
                    {
                        strSql.Append("LTableFldId=@LTableFldId,") ;//左表字段编号                                     
                    }

                    if (model.RTableFldId != 0)
                    {
                        strSql.Append("RTableFldId=@RTableFldId,") ;//右表字段编号                                     
                    }

                // Drops the trailing comma left by the last assignment, turning the example above
                // into "set ReId=@ReId,LTableFldId=@LTableFldId" before the where clause.
                strSql.Remove(strSql.Length-1,1);
            // The row to update is chosen by the model's ReId, so it must hold the existing key.
            strSql.Append(" where ReId=@ReId ");

            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Update ES_BITableReFld error. model:" + model.ReId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int ReId, string dbName)
        {
            int result = 0;
            // Removes every field pair stored under this ReId, since several rows can share one
            // relation id.
            string sql=@"delete from ES_BITableReFld where ReId=@ReId";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, new { ReId =  ReId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("Delete ES_BITableReFld error.ReId:"+ ReId, ex);
            }
            return result;
        }

        /// <summary>
        /// 删除全部数据
        /// </summary>
        public static int DeleteAll(string dbName)
        {
            int result = 0;
            // There is no where clause, so this clears the whole table in the given database.
            string sql=@"delete from ES_BITableReFld";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("DeleteAll ES_BITableReFld error.", ex);
            }
            return result;
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableReFldModel Get(int ReId, string dbName)
        {
            // Builds a probe model with only ReId set, so the other overload filters by ReId alone
            // when it is positive.
            var model = new ES_BITableReFldModel();
            model.ReId = ReId;
            return Get(model, dbName);
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableReFldModel Get(ES_BITableReFldModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(@"select ReId,LTableFldId,RTableFldId from ES_BITableReFld");
                // "1=1" lets each optional filter start with " and"; a null model, or one with no
                // positive values, gives an unfiltered select. Example: ReId=5 alone gives "where
                // 1=1  and ReId=@ReId".
                strSql.Append(@" where 1=1 ");
                if (model != null){
                    if (model.ReId > 0){
                    strSql.Append(" and ReId=@ReId");
                    }
                    if (model.LTableFldId > 0){
                    strSql.Append(" and LTableFldId=@LTableFldId");
                    }
                    if (model.RTableFldId > 0){
                    strSql.Append(" and RTableFldId=@RTableFldId");
                    }
            }


            try
            {
                // Any exception is logged and ends in null, so a null return can come from a
                // failure as well as from the helper.
                return DBWrapper.GetModel<ES_BITableReFldModel>(strSql.ToString(),dbName, model);
            }
            catch (Exception ex)
            {
                // model?.ReId keeps a null model from throwing a second time inside the handler.
                LogHelper.Error("Get ES_BITableReFld error. model:" + model?.ReId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static List<ES_BITableReFldModel> GetList(ES_BITableReFldModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(@"select ReId,LTableFldId,RTableFldId from ES_BITableReFld");
                // Uses the same optional-filter rule as Get, so passing null or an empty model
                // lists every row.
                strSql.Append(@" where 1=1 ");
                if (model != null){
                    if (model.ReId > 0){
                    strSql.Append(" and ReId=@ReId");
                    }
                    if (model.LTableFldId > 0){
                    strSql.Append(" and LTableFldId=@LTableFldId");
                    }
                    if (model.RTableFldId > 0){
                    strSql.Append(" and RTableFldId=@RTableFldId");
                    }
            }

            try
            {
                // Returns null rather than an empty list when the query throws, so callers must
                // check for null.
                return DBWrapper.GetList<ES_BITableReFldModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Get ES_BITableReFld error. model:" + model?.ReId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }
    }
}
