/*
 * Static wrapper around ES_BITableReNodeDAL for ES_BITableReNode records, with the database name
 * from ES_ApplicationBLL.GetDBName(). Most methods forward their input unchanged. GetList also
 * fills each returned node's NodeTable by calling ES_BITableBLL.Get with the node's NodeTableId.
 * The list therefore comes back with its table models attached, at the cost of one extra lookup
 * per row.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System.Collections.Generic;

namespace MiviBex.BLL
{
    /// <summary>
    /// ES_BITableReNode业务逻辑类
    /// </summary>
    public class ES_BITableReNodeBLL
    {
        /// <summary>
        /// 新增记录
        /// </summary>
        /// <param name="model">待新增的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Add(ES_BITableReNodeModel model)
        {
            return ES_BITableReNodeDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">待更新的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Update(ES_BITableReNodeModel model)
        {
            return ES_BITableReNodeDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID删除记录
        /// </summary>
        /// <param name="id">待删除的记录ID</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Delete(int id)
        {
            return ES_BITableReNodeDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除全部记录
        /// </summary>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int DeleteAll()
        {
            return ES_BITableReNodeDAL.DeleteAll(ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据表Id删除节点记录
        /// </summary>
        public static int DeleteByTableId(int tableId)
        {
            // Removes all node records tied to the given table id in one DAL call.
            return ES_BITableReNodeDAL.DeleteByTableId(tableId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID获取记录
        /// </summary>
        /// <param name="model">待获取的</param>
        /// <returns>请求的记录</returns>
        public static ES_BITableReNodeModel Get(ES_BITableReNodeModel model)
        {
            // Unlike GetList, this returns the record without loading its NodeTable.
            return ES_BITableReNodeDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取记录列表
        /// </summary>
        /// <returns>记录列表</returns>
        public static List<ES_BITableReNodeModel> GetList(ES_BITableReNodeModel model)
        {
            // The list comes from the DAL first; tables are attached to it afterwards.
            var tmp = ES_BITableReNodeDAL.GetList(model, ES_ApplicationBLL.GetDBName());
            // A null result skips the loop and is returned as null, so callers must allow for it.
            if (tmp != null)
            {
                foreach (var item in tmp)
                {
                    // One table lookup runs per node, and each lookup asks GetDBName again. For
                    // example, three nodes mean one list query plus three ES_BITableBLL.Get calls.
                    // If a lookup finds nothing, NodeTable holds whatever that Get returns.
                    item.NodeTable = ES_BITableBLL.Get(new ES_BITableModel { TableId = item.NodeTableId });
                }
            }
            return tmp;
        }
    }
}
