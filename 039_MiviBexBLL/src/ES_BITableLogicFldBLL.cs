/*
 * Thin static layer over ES_BITableLogicFldDAL for ES_BITableLogicFld records. Each method passes
 * its argument unchanged to the DAL method of the same name, together with the database name that
 * ES_ApplicationBLL.GetDBName() returns at that moment. No state is held here, so calls may come
 * in any order.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System.Collections.Generic;

namespace MiviBex.BLL
{
    /// <summary>
    /// ES_BITableLogicFld业务逻辑类
    /// </summary>
    public class ES_BITableLogicFldBLL
    {
        /// <summary>
        /// 新增记录
        /// </summary>
        /// <param name="model">待新增的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Add(ES_BITableLogicFldModel model)
        {
            return ES_BITableLogicFldDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 更新记录
        /// </summary>
        /// <param name="model">待更新的记录</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Update(ES_BITableLogicFldModel model)
        {
            return ES_BITableLogicFldDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID删除记录
        /// </summary>
        /// <param name="LogicId">待删除的记录ID</param>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int Delete(int LogicId)
        {
            // The id goes to the DAL as given; nothing here checks that it is positive or that a
            // matching record exists.
            return ES_BITableLogicFldDAL.Delete(LogicId, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除全部记录
        /// </summary>
        /// <returns>操作结果代码:为0表示成功</returns>
        public static int DeleteALL()
        {
            // Clears the whole table rather than a filtered set; the DAL method is spelled
            // DeleteALL, unlike DeleteAll in the sibling classes.
            return ES_BITableLogicFldDAL.DeleteALL(ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ID获取记录
        /// </summary>
        /// <param name="model">待获取的</param>
        /// <returns>请求的记录</returns>
        public static ES_BITableLogicFldModel Get(ES_BITableLogicFldModel model)
        {
            // Lookup values travel inside a model rather than as a bare id, so whichever fields
            // the caller fills reach the DAL unchanged.
            return ES_BITableLogicFldDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 获取记录列表
        /// </summary>
        /// <returns>记录列表</returns>
        public static List<ES_BITableLogicFldModel> GetList(ES_BITableLogicFldModel model)
        {
            // The same model type serves as the filter here, so an empty model passes no field
            // values.
            return ES_BITableLogicFldDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
    }
}
