/*
 * Static wrapper around ES_BITableReFldDAL for ES_BITableReFld records. Every method forwards its
 * input untouched and adds the database name from ES_ApplicationBLL.GetDBName(), which is looked
 * up again on each call. The class adds no checks, defaults or cross-record work of its own, and
 * it holds no state.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System.Collections.Generic;

namespace MiviBex.BLL
{
    /// <summary>
    /// ES_BITableReFld业务逻辑类
    /// </summary>
    public class ES_BITableReFldBLL
    {
        /// <summary>
        /// 新增记录
        /// </summary>
        /// <param name="model">待新增的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Add(ES_BITableReFldModel model)
        {
            return ES_BITableReFldDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">待更新的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Update(ES_BITableReFldModel model)
        {
            return ES_BITableReFldDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID删除记录
        /// </summary>
        /// <param name="id">待删除的记录ID</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Delete(int id)
        {
            // The id is neither validated nor looked up first; whether a missing record counts as
            // a failure is left to the DAL's result code.
            return ES_BITableReFldDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除全部记录
        /// </summary>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int DeleteAll()
        {
            // Removes every ES_BITableReFld row in the database, not only those of one table.
            return ES_BITableReFldDAL.DeleteAll(ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID获取记录
        /// </summary>
        /// <param name="model">待获取的</param>
        /// <returns>请求的记录</returns>
        public static ES_BITableReFldModel Get(ES_BITableReFldModel model)
        {
            // The caller fills a model with the lookup values instead of passing an id.
            return ES_BITableReFldDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取记录列表
        /// </summary>
        /// <returns>记录列表</returns>
        public static List<ES_BITableReFldModel> GetList(ES_BITableReFldModel model)
        {
            // The model acts as the query filter and goes to the DAL as given.
            return ES_BITableReFldDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
