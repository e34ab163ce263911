/*
 * Static, read-only access to the single-cell fill restriction conditions. Each method passes its
 * argument and the current database name from ES_ApplicationBLL.GetDBName() to the matching
 * ES_RuleFillDAL method and returns the result unchanged. Nothing is cached between calls.
 */
using System.Collections.Generic;
using System.Web;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 大纲填报单个格进行填报限定条件
    /// </summary>
	public class ES_RuleFillBLL 
	{
		#region  成员方法

        /// <summary>
        /// 根据模型获取大纲填报单个格进行填报限定条件对象
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报单个格进行填报限定条件对象</returns>
        public static ES_RuleFillModel Get(ES_RuleFillModel model)
        {
            return MiviBex.DAL.ES_RuleFillDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }


        /// <summary>
        /// 按模型条件获取大纲填报单个格进行填报限定条件列表
        /// </summary>
        /// <param name="model">查询条件模型</param>
        /// <returns>大纲填报单个格进行填报限定条件列表</returns>
        public static List<ES_RuleFillModel> GetList(ES_RuleFillModel model)
        {
            return MiviBex.DAL.ES_RuleFillDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }

        /// <summary>
        /// 根据ruleId获取大纲填报单个格进行填报限定条件列表
        /// </summary>
        /// <param name="ruleId">限定条件Id</param>
        /// <returns>大纲填报单个格进行填报限定条件列表</returns>
        public static List<ES_RuleFillModel> GetListByRuleId(string ruleId)
        {
            // The rule id is a string and is forwarded as is, with no trimming or empty check at
            // this layer.
            return MiviBex.DAL.ES_RuleFillDAL.GetListByRuleId(ruleId, ES_ApplicationBLL.GetDBName());
        }
		#endregion  成员方法
    }
}
