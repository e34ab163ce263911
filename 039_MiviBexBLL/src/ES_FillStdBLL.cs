/*
 * Static, read-only access to the single-cell fill requirement conditions. Each method forwards
 * its argument to the same-named ES_FillStdDAL method, adds the database name read from
 * ES_ApplicationBLL.GetDBName() on that call, and returns the result unchanged. No state is kept,
 * so the calls can come in any order.
 */
using System.Collections.Generic;
using System.Web;
using MiviBex.Model;
using MiviBex.Common;
namespace MiviBex.BLL
{
    /// <summary>
    /// 大纲填报单个格进行填报要求条件
    /// </summary>
	public class ES_FillStdBLL 
	{
		#region  成员方法

        /// <summary>
        /// 根据模型获取大纲填报单个格进行填报要求条件对象
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报单个格进行填报要求条件对象</returns>
        public static ES_FillStdModel Get(ES_FillStdModel model)
        {
            // Which fields of the model act as filters, and what a null model gives, is decided by
            // ES_FillStdDAL.
            return MiviBex.DAL.ES_FillStdDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }


        /// <summary>
        /// 按模型条件获取大纲填报单个格进行填报要求条件列表
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报单个格进行填报要求条件列表</returns>
        public static List<ES_FillStdModel> GetList(ES_FillStdModel model)
        {
            return MiviBex.DAL.ES_FillStdDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据对象Id获取大纲填报单个格进行填报要求条件对象
        /// </summary>
        /// <param name="objId">对象Id</param>
        /// <returns>大纲填报单个格进行填报要求条件对象</returns>
        public static ES_FillStdModel Get(int objId)
        {
            return MiviBex.DAL.ES_FillStdDAL.Get(objId, ES_ApplicationBLL.GetDBName());
        }


        /// <summary>
        /// 按对象Id获取大纲填报单个格进行填报要求条件列表
        /// </summary>
        /// <param name="objId">视图Id</param>
        /// <param name="stdType">条件类型</param>
        /// <returns>大纲填报单个格进行填报要求条件列表</returns>
        public static List<ES_FillStdModel> GetListByObjId(int objId, int stdType = 0)
        {
            // stdType defaults to 0 and is passed through unchanged, so a caller that omits it
            // queries condition type 0.
            return MiviBex.DAL.ES_FillStdDAL.GetListByObjId(objId, stdType, ES_ApplicationBLL.GetDBName());
        }

		#endregion  成员方法
    }
}
