/*
 * Static pass-through layer for BI component jump records: each method hands its model or id
 * unchanged to the matching ES_BIComponentJumpDAL method, together with the database name from
 * ES_ApplicationBLL.GetDBName(). The class holds no state and needs no call order.
 */
using System.Collections.Generic;

using MiviBex.Common;
using System.Data.SqlClient;
using MiviBex.Model;
using MiviBex.DAL;


namespace MiviBex.BLL
{
    /// <summary>
    /// BI_组件跳转业务逻辑
    /// </summary> 
    public class ES_BIComponentJumpBLL
    {
        #region  基础方法

        /// <summary>
        /// 添加BI_组件跳转
        /// </summary>
        /// <param name="model">BI_组件跳转</param>
        /// <returns>BI_组件跳转标识</returns>
        public static int Add(ES_BIComponentJumpModel model)
        {
            // The database name is fetched on every call, not cached, so each call uses whatever
            // GetDBName returns at that moment.
            return ES_BIComponentJumpDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 修改BI_组件跳转
        /// </summary>
        /// <param name="model">BI_组件跳转</param> 
        /// <returns>是否成功</returns>
        public static int Update(ES_BIComponentJumpModel model)
        {
            // The int comes straight from the DAL, with no conversion to a success flag here.
            return ES_BIComponentJumpDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 删除BI_组件跳转
        /// </summary>
        /// <param name="id">BI_组件跳转标识</param> 
        /// <returns>是否成功</returns>
        public static int Delete(int id)
        {
            return ES_BIComponentJumpDAL.Delete(id, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据BI_组件跳转标识，获得一个BI_组件跳转实例
        /// </summary>
        /// <param name="model">BI_组件跳转</param> 
        /// <returns>BI_组件跳转实例</returns>
        public static ES_BIComponentJumpModel Get(ES_BIComponentJumpModel model)
        {
            // A whole model is passed, not just an id; the DAL decides which fields are used to
            // match.
            return ES_BIComponentJumpDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 通过条件获得多个BI_组件跳转实例
        /// </summary>
        /// <param name="model">BI_组件跳转</param> 
        /// <returns>BI_组件跳转集合</returns>
        public static List<ES_BIComponentJumpModel> GetList(ES_BIComponentJumpModel model)
        {
            // The model acts as the filter and is passed through unchanged.
            return ES_BIComponentJumpDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }


        #endregion
    }
}
