/*
 * Builds and runs parameterized SQL for ES_BITableRelation through DBWrapper against the named
 * database. Each row records a relation of type ReType between a left and a right group/node pair
 * within one table. Add, Update, Get and the deletes follow the pattern of the other DAL classes:
 * SET entries and filters depend on which model values are nonzero or positive, and failures are
 * logged and turned into 0 or null. GetList left-joins ES_BITableReFld on ReId and folds the
 * joined rows, so each relation comes back once with its field pairs collected in ReFldList.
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
    /// 数仓--数据源表至模型的关系的数据访问类:ES_BITableRelation
    /// </summary>
    public class ES_BITableRelationDAL
    {
        /// <summary>
        /// 增加一条数据
        /// </summary>  
        public static int Add(ES_BITableRelationModel model, string dbName)
        {
            // result stays 0 when the insert throws.
            int result = 0;
            StringBuilder strSql = new StringBuilder();
            strSql.Append("Insert into ES_BITableRelation(");
            // ReId is not inserted, and neither are LAlias, ExamType and RAlias, which the selects
            // read; the trailing select @@IDENTITY returns the identity value produced by the
            // insert.
            strSql.Append("TableId,LGroupId,LNodeId,ReType,RGroupId,RNodeId");
            strSql.Append(") values (");
            strSql.Append("@TableId,@LGroupId,@LNodeId,@ReType,@RGroupId,@RNodeId");
            strSql.Append(") select @@IDENTITY");

            try
            {
                result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // Logs the ReId and the full model as JSON for the failing insert.
                LogHelper.Error("Add ES_BITableRelation error. model:" + model.ReId+". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        public static int Update( ES_BITableRelationModel model, string dbName)
        {
            int result = 0;
            // A null model throws before any SQL is built, outside the logging try block.
            if (model == null){
                throw new ArgumentNullException("Update ES_BITableRelation model", "model is null");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("Update ES_BITableRelation set ");
                    // Each column enters the SET list only when nonzero, so 0 means "leave as is"
                    // and no column can be set to 0 through this method. Example: TableId=4,
                    // ReType=2, all others 0 gives "set TableId=@TableId,ReType=@ReType,".
                    if (model.TableId != 0)
                    {
                        strSql.Append("TableId=@TableId,") ;//表编号                                     
                    }

                    if (model.LGroupId != 0)
                    {
                        strSql.Append("LGroupId=@LGroupId,") ;//左端分组下标                                     
                    }

                    if (model.LNodeId != 0)
                    {
                        strSql.Append("LNodeId=@LNodeId,") ;//左端节点下标                                     
                    }

                    if (model.ReType != 0)
                    {
                        strSql.Append("ReType=@ReType,") ;//关系类型（one to one, one to many, many to one）                                     
                    }

                    if (model.RGroupId != 0)
                    {
                        strSql.Append("RGroupId=@RGroupId,") ;//右端分组下标                                     
                    }

                    if (model.RNodeId != 0)
                    {
                        strSql.Append("RNodeId=@RNodeId,") ;//右端节点下标                                     
                    }

                // Removes the trailing comma, giving "set TableId=@TableId,ReType=@ReType" for the
                // example above.
                strSql.Remove(strSql.Length-1,1);
            // The row is chosen by ReId, which must hold the existing key.
            strSql.Append(" where ReId=@ReId ");

            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Update ES_BITableRelation error. model:" + model.ReId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int ReId, string dbName)
        {
            int result = 0;
            // Deletes one relation; the ES_BITableReFld rows that share its ReId are not touched
            // here and are removed by ES_BITableReFldDAL.Delete.
            string sql=@"delete from ES_BITableRelation where ReId=@ReId";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, new { ReId =  ReId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("Delete ES_BITableRelation error.ReId:"+ ReId, ex);
            }
            return result;
        }

        /// <summary>
        /// 删除全部数据
        /// </summary>
        public static int DeleteAll(string dbName)
        {
            int result = 0;
            // Clears every relation in the named database, with no filter.
            string sql=@"delete from ES_BITableRelation";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("DeleteAll ES_BITableRelation error.", ex);
            }
            return result;
        }

        /// <summary>
        /// 根据TableId 删除
        /// </summary>
        public static int DeleteByTableId(int TableId, string dbName)
        {
            int result = 0;
            // Deletes all relations of one table at once, for example every row with TableId 4;
            // their field pairs stay in ES_BITableReFld.
            string sql=@"delete from ES_BITableRelation where TableId=@TableId";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, new { TableId =  TableId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("Delete ES_BITableRelation error.TableId:"+ TableId, ex);
            }
            return result;
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableRelationModel Get(int ReId, string dbName)
        {
            // Builds a probe model with ReId set, which the filtering overload then uses.
            var model = new ES_BITableRelationModel();
            model.ReId = ReId;
            return Get(model, dbName);
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableRelationModel Get(ES_BITableRelationModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            // Also reads LAlias, ExamType and RAlias, which this class's Add and Update do not
            // write.
            strSql.Append(@"select ReId,TableId,LGroupId,LNodeId,LAlias,ReType,RGroupId,RNodeId,ExamType,RAlias from ES_BITableRelation");
                // "1=1" lets each positive value add an " and" filter; with nothing positive the
                // select is unfiltered. Example: TableId=4, LGroupId=1 gives "where 1=1  and
                // TableId=@TableId and LGroupId=@LGroupId".
                strSql.Append(@" where 1=1 ");
                if (model != null){
                    if (model.ReId > 0){
                    strSql.Append(" and ReId=@ReId");
                    }
                    if (model.TableId > 0){
                    strSql.Append(" and TableId=@TableId");
                    }
                    if (model.LGroupId > 0){
                    strSql.Append(" and LGroupId=@LGroupId");
                    }
                    if (model.LNodeId > 0){
                    strSql.Append(" and LNodeId=@LNodeId");
                    }
                    if (model.ReType > 0){
                    strSql.Append(" and ReType=@ReType");
                    }
                    if (model.RGroupId > 0){
                    strSql.Append(" and RGroupId=@RGroupId");
                    }
                    if (model.RNodeId > 0){
                    strSql.Append(" and RNodeId=@RNodeId");
                    }
            }


            try
            {
                // Any exception is logged and null is returned.
                return DBWrapper.GetModel<ES_BITableRelationModel>(strSql.ToString(),dbName, model);
            }
            catch (Exception ex)
            {
                // model?.ReId avoids a second exception when the model is null.
                LogHelper.Error("Get ES_BITableRelation error. model:" + model?.ReId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 得到对象列表-包含检索关系
        /// </summary>
        public static List<ES_BITableRelationModel> GetList(ES_BITableRelationModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            // TR.ReId comes first and TRF.ReId starts the field columns; that second ReId is where
            // the "ReId" split given below divides each row into a relation model and a field
            // model.
            strSql.Append(@"select TR.ReId,TR.TableId,TR.LGroupId,TR.LNodeId,TR.LAlias,TR.ReType,TR.RGroupId,TR.RNodeId,TR.ExamType,TR.RAlias,TRF.ReId,TRF.LTableFldId,TRF.RTableFldId ");
            // The left join keeps relations that have no field pairs, and such a relation yields
            // one row whose field columns are all null.
            strSql.Append(" from ES_BITableRelation TR left join ES_BITableReFld TRF on TRF.ReId = TR.ReId");
            strSql.Append(@" where 1=1 ");
            // Filters carry the TR. prefix because both tables have a ReId column; as in Get, only
            // positive values filter.
            if (model != null){
                if (model.ReId > 0){
                    strSql.Append(" and TR.ReId=@ReId");
                    }
                if (model.TableId > 0){
                    strSql.Append(" and TR.TableId=@TableId");
                    }
                if (model.LGroupId > 0){
                    strSql.Append(" and TR.LGroupId=@LGroupId");
                    }
                if (model.LNodeId > 0){
                    strSql.Append(" and TR.LNodeId=@LNodeId");
                    }
                if (model.ReType > 0){
                    strSql.Append(" and TR.ReType=@ReType");
                    }
                if (model.RGroupId > 0){
                    strSql.Append(" and TR.RGroupId=@RGroupId");
                    }
                if (model.RNodeId > 0){
                    strSql.Append(" and TR.RNodeId=@RNodeId");
                    }
            }

            try
            {
                // Maps each ReId to the single model kept for that relation, so the joined rows of
                // one relation collapse into one entry.
                var lookUp = new Dictionary<int, ES_BITableRelationModel>();
                // The outer AsList result is discarded; the call makes the mapping lambda run over
                // the joined rows and fill lookUp. The arguments after the lambda pass the model
                // as the parameter source and split each row at the "ReId" column.
                DBWrapper.AsList<ES_BITableRelationModel>(DBWrapper.Query<ES_BITableRelationModel, ES_BITableReFldModel, ES_BITableRelationModel>(strSql.ToString(), dbName,
                (r, f) => 
                {
                    // When a field row exists, its ReId equals the relation's by the join
                    // condition, so this copy leaves the key as it was.
                    if (f != null)
                        r.ReId = f.ReId;
                    ES_BITableRelationModel r2;
                    // The first row for a ReId stores its relation model; later rows add to that
                    // stored instance r2, and their own r is dropped.
                    if (!lookUp.TryGetValue(r.ReId, out r2)){
                        lookUp.Add(r.ReId, r2 = r);
                    }
                    // A field pair is kept only when both field ids are positive, which skips the
                    // null field part of a relation with no pairs and any half-filled pair.
                    // Example: relation 7 with field rows (7,3,9) and (7,5,0) yields one model
                    // whose ReFldList holds only the 3→9 pair.
                    if (f != null && f.LTableFldId > 0 && f.RTableFldId > 0)
                        r2.ReFldList.Add(f);
                    return r; 
                },
                model, null, true, "ReId", null, null));

                // The result is built from the dictionary, one model per distinct ReId, not from
                // the raw joined rows.
                return DBWrapper.AsList<ES_BITableRelationModel>(lookUp.Values);
            }
            catch (Exception ex)
            {
                // Any failure in the query or in the mapping is logged and ends in a null return.
                LogHelper.Error("Get ES_BITableRelation error. model:" + model?.ReId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }
    }
}
