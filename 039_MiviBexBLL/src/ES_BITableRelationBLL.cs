/*
 * Static wrapper around ES_BITableRelationDAL for ES_BITableRelation records. Each method forwards
 * its input untouched and adds the database name from ES_ApplicationBLL.GetDBName(), read fresh on
 * every call. Besides the id-based and whole-table deletes, DeleteByTableId clears all relations
 * linked to one table id. No state is held, and the class sets no defaults and performs no checks.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System.Collections.Generic;

namespace MiviBex.BLL
{
    /// <summary>
    /// ES_BITableRelation业务逻辑类
    /// </summary>
    public class ES_BITableRelationBLL
    {
        /// <summary>
        /// 新增记录
        /// </summary>
        /// <param name="model">待新增的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Add(ES_BITableRelationModel model)
        {
            return ES_BITableRelationDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">待更新的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Update(ES_BITableRelationModel model)
        {
            return ES_BITableRelationDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID删除记录
        /// </summary>
        /// <param name="id">待删除的记录ID</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Delete(int id)
        {
            // The id is passed straight through; any check that it exists is left to the DAL.
            return ES_BITableRelationDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除全部记录
        /// </summary>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int DeleteAll()
        {
            // Deletes every relation in the database, not only those of a single table.
            return ES_BITableRelationDAL.DeleteAll(ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据表Id删除相关关系记录
        /// </summary>
        public static int DeleteByTableId(int tableId)
        {
            // Takes a table id rather than a relation id, so all relations tied to that table go
            // in one call.
            return ES_BITableRelationDAL.DeleteByTableId(tableId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID获取记录
        /// </summary>
        /// <param name="model">待获取的</param>
        /// <returns>请求的记录</returns>
        public static ES_BITableRelationModel Get(ES_BITableRelationModel model)
        {
            // The lookup values come inside a model, whose set fields reach the DAL as given.
            return ES_BITableRelationDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取记录列表
        /// </summary>
        /// <returns>记录列表</returns>
        public static List<ES_BITableRelationModel> GetList(ES_BITableRelationModel model)
        {
            // The model works as the query filter.
            return ES_BITableRelationDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
