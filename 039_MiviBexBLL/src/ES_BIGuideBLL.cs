/*
 * Static wrappers for ES_BIGuideModel records. Every method forwards its argument to ES_BIGuideDAL
 * with the database name from ES_ApplicationBLL.GetDBName(0). Add is the only method that changes
 * the model first, by defaulting its CreateTime.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public class ES_BIGuideBLL
    {
        

        #region 基本方法

        /// <summary>
        /// 增加一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BIGuideModel model)
        {
            // A CreateTime earlier than the cutoff built here, including the DateTime default of
            // an unset field, is replaced with the current local time. Any later value is kept.
            // The caller's model is updated in place, so after Add it holds the time that was
            // used.
            model.CreateTime = model.CreateTime < new DateTime(1970,1,1)
                                ?
                               DateTime.Now
                                :
                               model.CreateTime;
            return ES_BIGuideDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BIGuideModel model)
        {
            // Update applies no CreateTime default, so an unset CreateTime is passed to the DAL
            // unchanged.
            return ES_BIGuideDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int id)
        {
            return ES_BIGuideDAL.Delete(id, ES_ApplicationBLL.GetDBName(0));
        }
        
        /// <summary>
        /// 得到一个对象
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIGuideModel Get(ES_BIGuideModel model)
        {
            return ES_BIGuideDAL.Get(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 获取列表
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BIGuideModel> GetList(ES_BIGuideModel model)
        {
            return ES_BIGuideDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
        }
        #endregion
        
        
    }
}
