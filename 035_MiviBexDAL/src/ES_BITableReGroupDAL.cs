/*
 * Builds and runs parameterized SQL for ES_BITableReGroup through DBWrapper against the named
 * database. Each row belongs to a table (TableId) and carries a group index, filter condition,
 * rule spec and margin. Writes return the helper's integer result and reads return models. Any
 * failure after the argument check is logged through LogHelper and turned into 0 or null. Get and
 * GetList filter on GroupId and TableId when positive and on FilterCond and RuleSpec when not
 * blank, with the model as the parameter source. DeleteByTableId drops all groups of one table in
 * one statement.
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
    /// 数仓--分组语句之间的关系的数据访问类:ES_BITableReGroup
    /// </summary>
    public class ES_BITableReGroupDAL
    {
        /// <summary>
        /// 增加一条数据
        /// </summary>  
        public static int Add(ES_BITableReGroupModel model, string dbName)
        {
            // result stays 0 if the insert throws.
            int result = 0;
            StringBuilder strSql = new StringBuilder();
            strSql.Append("Insert into ES_BITableReGroup(");
            // GroupId is not in the column list; the trailing select @@IDENTITY returns the
            // identity value produced by the insert, which the helper turns into the result.
            strSql.Append("TableId,GroupIndex,FilterCond,RuleSpec,Margin");
            strSql.Append(") values (");
            strSql.Append("@TableId,@GroupIndex,@FilterCond,@RuleSpec,@Margin");
            strSql.Append(") select @@IDENTITY");

            try
            {
                result = DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // Logs the GroupId, which is normally still unset on a new model, plus the full
                // model as JSON.
                LogHelper.Error("Add ES_BITableReGroup error. model:" + model.GroupId+". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        public static int Update( ES_BITableReGroupModel model, string dbName)
        {
            int result = 0;
            // A null model throws ArgumentNullException before the try block, so it is neither
            // logged nor swallowed.
            if (model == null){
                throw new ArgumentNullException("Update ES_BITableReGroup model", "model is null");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("Update ES_BITableReGroup set ");
                    // TableId is written only when nonzero, so 0 keeps the stored table id.
                    if (model.TableId != 0)
                    {
                        strSql.Append("TableId=@TableId,") ;//表编号                                     
                    }
 // GroupIndex is written unconditionally, so a model with GroupIndex 0 sets the stored index to 0.
 strSql.Append("GroupIndex=@GroupIndex,");//分组下标 
 // Appends an empty string, leaving the SQL unchanged.
 strSql.Append("");
                    // Margin is written only when it holds non-whitespace text, and FilterCond and
                    // RuleSpec never appear in this SET list. Example: TableId=0, GroupIndex=2,
                    // blank Margin gives "set GroupIndex=@GroupIndex,".
                    if (!string.IsNullOrWhiteSpace(model.Margin))
                    {
                        strSql.Append("Margin=@Margin,") ;//分组的边界关键字（关键字片段中用~分隔）                                     
                    }

                // Strips the trailing comma; because GroupIndex is always present, the SET list is
                // never empty. The example above becomes "set GroupIndex=@GroupIndex".
                strSql.Remove(strSql.Length-1,1);
            // The row is chosen by the model's GroupId, so it must hold the existing key.
            strSql.Append(" where GroupId=@GroupId ");

            try
            {
                result = DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Update ES_BITableReGroup error. model:" + model.GroupId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        public static int Delete(int GroupId, string dbName)
        {
            int result = 0;
            // Deletes one group by its key and returns the helper result, or 0 on error.
            string sql=@"delete from ES_BITableReGroup where GroupId=@GroupId";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, new { GroupId =  GroupId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("Delete ES_BITableReGroup error.GroupId:"+ GroupId, ex);
            }
            return result;
        }

        /// <summary>
        /// 删除全部数据
        /// </summary>
        public static int DeleteAll(string dbName)
        {
            int result = 0;
            // Unconditional delete of every group in the named database.
            string sql=@"delete from ES_BITableReGroup";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                LogHelper.Error("DeleteAll ES_BITableReGroup error.", ex);
            }
            return result;
        }

        /// <summary>
        /// 根据TableId 删除
        /// </summary>
        public static int DeleteByTableId(int TableId, string dbName)
        {
            int result = 0;
            // Removes every group of the table in one statement, for example all groups of TableId
            // 12 whatever their GroupIndex.
            string sql=@"delete from ES_BITableReGroup where TableId=@TableId";

            try
            {
                result = DBWrapper.DeleteModel(sql, dbName, new { TableId =  TableId });
            }
            catch (Exception ex)
            {
                LogHelper.Error("Delete ES_BITableReGroup error.TableId:"+ TableId, ex);
            }
            return result;
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableReGroupModel Get(int GroupId, string dbName)
        {
            // Builds a probe model with GroupId set, so the other overload filters by GroupId when
            // it is positive.
            var model = new ES_BITableReGroupModel();
            model.GroupId = GroupId;
            return Get(model, dbName);
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static ES_BITableReGroupModel Get(ES_BITableReGroupModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            // Also reads IntervalFunc and IntervalFuncName, which Add and Update do not write.
            strSql.Append(@"select GroupId,TableId,GroupIndex,FilterCond,RuleSpec,Margin,IntervalFunc,IntervalFuncName from ES_BITableReGroup");
                // "1=1" lets each filter be added as " and ..."; a null model, or one with no
                // usable values, leaves the query unfiltered.
                strSql.Append(@" where 1=1 ");
                if (model != null){
                    if (model.GroupId > 0){
                    strSql.Append(" and GroupId=@GroupId");
                    }
                    if (model.TableId > 0){
                    strSql.Append(" and TableId=@TableId");
                    }
                    // String filters apply only when the value is not null, empty or whitespace,
                    // and then match exactly. Example: TableId=12 with RuleSpec "a" gives "where
                    // 1=1  and TableId=@TableId and RuleSpec=@RuleSpec".
                    if (!string.IsNullOrWhiteSpace(model.FilterCond)){
                    strSql.Append(" and FilterCond=@FilterCond");
                    }
                    if (!string.IsNullOrWhiteSpace(model.RuleSpec)){
                    strSql.Append(" and RuleSpec=@RuleSpec");
                    }
            }


            try
            {
                // Any exception is logged and null is returned.
                return DBWrapper.GetModel<ES_BITableReGroupModel>(strSql.ToString(),dbName, model);
            }
            catch (Exception ex)
            {
                // model?.GroupId keeps a null model from throwing again inside the handler.
                LogHelper.Error("Get ES_BITableReGroup error. model:" + model?.GroupId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }

        /// <summary>
        /// 得到一个对象实体
        /// </summary>
        public static List<ES_BITableReGroupModel> GetList(ES_BITableReGroupModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(@"select GroupId,TableId,GroupIndex,FilterCond,RuleSpec,Margin,IntervalFunc,IntervalFuncName from ES_BITableReGroup");
                // Uses the same filter rules as Get, so a null model lists every group.
                strSql.Append(@" where 1=1 ");
                if (model != null){
                    if (model.GroupId > 0){
                    strSql.Append(" and GroupId=@GroupId");
                    }
                    if (model.TableId > 0){
                    strSql.Append(" and TableId=@TableId");
                    }
                    if (!string.IsNullOrWhiteSpace(model.FilterCond)){
                    strSql.Append(" and FilterCond=@FilterCond");
                    }
                    if (!string.IsNullOrWhiteSpace(model.RuleSpec)){
                    strSql.Append(" and RuleSpec=@RuleSpec");
                    }
            }

            try
            {
                // Returns null, not an empty list, when the query fails.
                return DBWrapper.GetList<ES_BITableReGroupModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Get ES_BITableReGroup error. model:" + model?.GroupId + ". json:" + Newtonsoft.Json.JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }
    }
}
