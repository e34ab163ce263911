/*
 * Static wrappers over ES_BILinkAgeManualFldDAL for ES_BILinkAgeManualFldModel records. Each call
 * forwards the model or key together with the database name from ES_ApplicationBLL.GetDBName(0)
 * and returns the DAL's result unchanged. No defaults are applied on Add.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public class ES_BILinkAgeManualFldBLL
    {
        

        #region 基本方法

        /// <summary>
        /// 增加一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BILinkAgeManualFldModel model)
        {
            return ES_BILinkAgeManualFldDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BILinkAgeManualFldModel model)
        {
            return ES_BILinkAgeManualFldDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int ManualId)
        {
            // The key passed on is a ManualId, not a field row's own id. ES_BILinkageBLL.Delete
            // calls this once for each manual record with a given CId, clearing that record's
            // field rows before the manual rows themselves are deleted.
            return ES_BILinkAgeManualFldDAL.Delete(ManualId, ES_ApplicationBLL.GetDBName(0));
        }
        
        /// <summary>
        /// 得到一个对象
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BILinkAgeManualFldModel Get(ES_BILinkAgeManualFldModel model)
        {
            return ES_BILinkAgeManualFldDAL.Get(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 获取列表
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BILinkAgeManualFldModel> GetList(ES_BILinkAgeManualFldModel model)
        {
            return ES_BILinkAgeManualFldDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
        }
        #endregion
        
        
    }
}
