/*
 * Builds parameterised SQL for the ES_BITableReNode table and passes it to DBWrapper for insert,
 * update, delete and lookup, with the model or an anonymous object as the parameter source. Each
 * method takes the target database name from the caller rather than from a shared setting. Update
 * and the lookups assemble their statements piece by piece, adding only the clauses whose model
 * fields hold a value, so each @name in the text must match a model property name. Database errors
 * are logged through LogHelper and returned as 0 or null instead of being thrown; only a null
 * model in Update throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    /// 组件表格数据关联关系表(简化版) 数据访问类NodeId
    /// </summary>
    public class ES_BITableReNodeDAL
    {
        /// <summary>
        /// 添加 组件表格数据关联关系表(简化版)
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(MiviBex.Model.ES_BITableReNodeModel model,string dbName)
        {
            // Stays 0 if AddModel throws, so callers see 0 when the insert fails.
            int result = 0;
            StringBuilder strSql = new StringBuilder();
            strSql.Append("insert into ES_BITableReNode( ");
            strSql.Append(" GroupId, TableId, NodeTableId,PageId,Margin,Padding,Style)");
            strSql.Append(" values ( ");
            // select @@IDENTITY runs in the same batch after the insert, so the statement also
            // yields the new row's identity value; NodeId itself is not in the column list.
            strSql.Append(" @GroupId, @TableId, @NodeTableId,@PageId,@Margin,@Padding,@Style);select @@IDENTITY");

            try
            {
                result = MiviBex.Common.DBWrapper.AddModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Add model is faild!NodeId:" + model.NodeId + " model:" + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 更新 组件表格数据关联关系表(简化版)
        /// </summary>
        /// <param name="model"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(MiviBex.Model.ES_BITableReNodeModel model, string dbName)
        {
            int result = 0;

            // Checked before any SQL is built, and thrown rather than logged like the database
            // errors below.
            if (null == model)
            {
                throw new ArgumentNullException("model", "更新的对象不能为null");
            }

            StringBuilder strSql = new StringBuilder();
            strSql.Append("update ES_BITableReNode set ");
            // GroupId is always set, which guarantees the SET list has at least one entry before
            // the trailing comma is cut. PageId, Padding and Style are never written by this
            // method.
            strSql.Append(" GroupId = @GroupId,");
            // A TableId or NodeTableId of 0, or a blank or whitespace-only Margin, leaves that
            // column unchanged.
            if (model.TableId != 0)
            {
                strSql.Append(" TableId = @TableId,");
            }
            if (model.NodeTableId != 0)
            {
                strSql.Append(" NodeTableId = @NodeTableId,");
            }
            if (!string.IsNullOrWhiteSpace(model.Margin))
            {
                strSql.Append(" Margin = @Margin,");
            }
            // Drops the comma left by the last appended assignment. For example, with only TableId
            // non-zero the text becomes "update ES_BITableReNode set GroupId = @GroupId, TableId =
            // @TableId" before the where clause is added.
            strSql.Remove(strSql.Length - 1, 1);
            strSql.Append(" where NodeId = @NodeId ");
            
            try
            {
                result = MiviBex.Common.DBWrapper.UpdateModel(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Update model is faild!NodeId:" + model.NodeId + " model:" + JsonConvert.SerializeObject(model), ex);
            }
            return result;
        }

        /// <summary>
        /// 删除 组件表格数据关联关系表(简化版)
        /// </summary>
        /// <param name="NodeId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int NodeId, string dbName)
        {
            string sql = @"delete from ES_BITableReNode where NodeId=@NodeId";
            try
            {
				// A thrown error is logged and turns into 0, which callers cannot tell apart from
				// a delete that matched no row.
				return MiviBex.Common.DBWrapper.DeleteModel(sql, dbName, new { NodeId = NodeId });
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Delete model is faild!NodeId:" + NodeId, ex);
            }
            return 0;
        }

        /// <summary>
        /// 删除 组件表格数据关联关系表(简化版)
        /// </summary>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int DeleteAll(string dbName)
        {
            string sql = @"delete from ES_BITableReNode";
            try
            {
				// No where clause, so every row of ES_BITableReNode in the given database is
				// removed.
				return MiviBex.Common.DBWrapper.DeleteModel(sql, dbName, null);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Delete model is faild!NodeId:", ex);
            }
            return 0;
        }

        /// <summary>
        /// 根据 报表表格配置 删除对应 组件表格数据关联关系表(简化版)
        /// </summary>
        /// <param name="tableId"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int DeleteByTableId(int tableId, string dbName)
        {
            string sql = @"delete from ES_BITableReNode where TableId=@TableId";
            try
            {
                // Removes all link rows that share the given TableId, however many there are.
                return MiviBex.Common.DBWrapper.DeleteModel(sql, dbName, new { TableId = tableId });
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("Delete model is faild!TableId:" + tableId, ex);
            }
            return 0;
        }


        /// <summary>
        /// 获取model
        /// </summary>
        /// <param name="NodeId"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MiviBex.Model.ES_BITableReNodeModel Get(int NodeId, string dbName)
        {
            // Wraps the id in a model so the filtered overload does the work; an id of 0 or less
            // adds no filter at all.
            return Get(new MiviBex.Model.ES_BITableReNodeModel { NodeId = NodeId }, dbName);
        }
        /// <summary>
        /// 获取model
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MiviBex.Model.ES_BITableReNodeModel Get(MiviBex.Model.ES_BITableReNodeModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder(@"select
NodeId,GroupId,TableId,NodeTableId,PageId,Margin,Padding,Style
from ES_BITableReNode where 1=1");

            // "where 1=1" lets every condition start with " and". Each filter is added only for a
            // positive id, so with a null model or all ids at 0 the query runs over the whole
            // table.
            if (null != model)
            {
                if (model.NodeId > 0)
                {
                    strSql.Append(" and NodeId = @NodeId ");
                }
                if (model.GroupId > 0)
                {
                    strSql.Append(" and GroupId = @GroupId ");
                }
                if (model.TableId > 0)
                {
                    strSql.Append(" and TableId = @TableId ");
                }
                if (model.NodeTableId > 0)
                {
                    strSql.Append(" and NodeTableId = @NodeTableId ");
                }
            }

            try
            {
                // The same model supplies the values for the @ parameters appended above.
                return MiviBex.Common.DBWrapper.GetModel<MiviBex.Model.ES_BITableReNodeModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("GetModel is faild!NodeId:" + model.NodeId + " model:" + JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }
        /// <summary>
        /// 获取List
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<MiviBex.Model.ES_BITableReNodeModel> GetList(MiviBex.Model.ES_BITableReNodeModel model, string dbName)
        {
            StringBuilder strSql = new StringBuilder(@"select
NodeId,GroupId,TableId,NodeTableId,PageId,Margin,Padding,Style
from ES_BITableReNode where 1=1");

            // Uses the same filter rules as the single-row Get, but every matching row is
            // returned.
            if (null != model)
            {
                if (model.NodeId > 0)
                {
                    strSql.Append(" and NodeId = @NodeId ");
                }
                if (model.GroupId > 0)
                {
                    strSql.Append(" and GroupId = @GroupId ");
                }
                if (model.TableId > 0)
                {
                    strSql.Append(" and TableId = @TableId ");
                }
                if (model.NodeTableId > 0)
                {
                    strSql.Append(" and NodeTableId = @NodeTableId ");
                }
            }

            try
            {
                return MiviBex.Common.DBWrapper.GetList<MiviBex.Model.ES_BITableReNodeModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                MiviBex.Common.LogHelper.Error("GetList is faild!NodeId:" + model.NodeId + " model:" + JsonConvert.SerializeObject(model), ex);
            }
            return null;
        }


    }
}
