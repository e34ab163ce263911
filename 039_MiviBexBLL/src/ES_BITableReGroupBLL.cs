/*
 * Static wrapper around ES_BITableReGroupDAL for ES_BITableReGroup records. Every call passes the
 * database name from ES_ApplicationBLL.GetDBName(). Only Add changes its input: it fills two
 * nullable text fields before the insert. DeleteByTableId clears all groups tied to one table in a
 * single DAL call, apart from the whole-table DeleteAll.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System.Collections.Generic;

namespace MiviBex.BLL
{
    /// <summary>
    /// ES_BITableReGroup业务逻辑类
    /// </summary>
    public class ES_BITableReGroupBLL
    {
        /// <summary>
        /// 新增记录
        /// </summary>
        /// <param name="model">待新增的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Add(ES_BITableReGroupModel model)
        {
            // A null FilterCond or RuleSpec becomes an empty string before the insert. The change
            // is made on the caller's own object, so it stays visible after the call. Update has
            // no such step, so a null in either field still reaches the DAL on update.
            model.FilterCond = model.FilterCond ?? string.Empty;
            model.RuleSpec = model.RuleSpec ?? string.Empty;
            return ES_BITableReGroupDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">待更新的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Update(ES_BITableReGroupModel model)
        {
            // Forwards the model exactly as it is, without the null-to-empty step that Add
            // applies.
            return ES_BITableReGroupDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID删除记录
        /// </summary>
        /// <param name="id">待删除的记录ID</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Delete(int id)
        {
            return ES_BITableReGroupDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除全部记录
        /// </summary>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int DeleteAll()
        {
            return ES_BITableReGroupDAL.DeleteAll(ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据表Id删除相关分组记录
        /// </summary>
        public static int DeleteByTableId(int tableId)
        {
            // The caller passes the table's id rather than group ids, so the groups do not have to
            // be listed and deleted one by one.
            return ES_BITableReGroupDAL.DeleteByTableId(tableId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID获取记录
        /// </summary>
        /// <param name="model">待获取的</param>
        /// <returns>请求的记录</returns>
        public static ES_BITableReGroupModel Get(ES_BITableReGroupModel model)
        {
            return ES_BITableReGroupDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取记录列表
        /// </summary>
        /// <returns>记录列表</returns>
        public static List<ES_BITableReGroupModel> GetList(ES_BITableReGroupModel model)
        {
            // The model works as the filter for the query.
            return ES_BITableReGroupDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
