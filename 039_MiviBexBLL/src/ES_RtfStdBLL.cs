/*
 * Static, read-only access to the multi-cell fill restriction conditions. Every method hands its
 * argument and the database name from ES_ApplicationBLL.GetDBName(), fetched at call time, to the
 * same-named ES_RtfStdDAL method and returns its result as is. The class holds no state.
 */
using System.Collections.Generic;
using System.Web;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 大纲填报多个格进行填报限定条件
    /// </summary>
    public class ES_RtfStdBLL
	{
		#region  成员方法

		/// <summary>
        /// 根据模型获取大纲填报多个格进行填报限定条件对象
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报多个格进行填报限定条件对象</returns>
        public static ES_RtfStdModel Get(ES_RtfStdModel model)
        {
            return MiviBex.DAL.ES_RtfStdDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }


        /// <summary>
        /// 按模型条件获取大纲填报多个格进行填报限定条件列表
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报多个格进行填报限定条件列表</returns>
        public static List<ES_RtfStdModel> GetList(ES_RtfStdModel model)
        {
            return MiviBex.DAL.ES_RtfStdDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
        /// <summary>
        /// 按对象Id条件获取大纲填报多个格进行填报限定条件列表
        /// </summary>
        /// <param name="objId">对象Id</param>
        /// <returns>大纲填报多个格进行填报限定条件列表</returns>
        public static List<ES_RtfStdModel> GetListByObjId(int objId)
        {
            // Only objId narrows this query; unlike the single-cell requirement list there is no
            // condition-type argument.
            return MiviBex.DAL.ES_RtfStdDAL.GetListByObjId(objId, ES_ApplicationBLL.GetDBName());
        }
		#endregion  成员方法
    }
}
