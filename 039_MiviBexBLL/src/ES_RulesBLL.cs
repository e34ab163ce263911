/*
 * Static, read-only access to the outline fill restriction rules. Each method forwards to the
 * same-named ES_RulesDAL method with the database name from ES_ApplicationBLL.GetDBName(), fetched
 * on each call, and returns what the data layer gives back.
 */
using System.Collections.Generic;
using System.Web;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 大纲填报限定条件
    /// </summary>
	public class ES_RulesBLL 
	{
		#region  成员方法

        /// <summary>
        /// 根据模型获取大纲填报限定条件对象
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报限定条件对象</returns>
        public static ES_RulesModel Get(ES_RulesModel model)
        {
            return MiviBex.DAL.ES_RulesDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }


        /// <summary>
        /// 按模型条件获取大纲填报限定条件列表
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报限定条件列表</returns>
        public static List<ES_RulesModel> GetList(ES_RulesModel model)
        {
            return MiviBex.DAL.ES_RulesDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据对象Id获取大纲填报限定条件列表
        /// </summary>
        /// <param name="objId">视图Id</param>
        /// <returns>大纲填报限定条件列表</returns>
        public static List<ES_RulesModel> GetListByObjId(int objId)
        {
            // objId is not range-checked here, so 0 or a negative id reaches the data layer as
            // given.
            return MiviBex.DAL.ES_RulesDAL.GetListByObjId(objId, ES_ApplicationBLL.GetDBName());
        }
		#endregion  成员方法
    }
}
