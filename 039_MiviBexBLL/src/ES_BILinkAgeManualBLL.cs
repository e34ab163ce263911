/*
 * Static wrappers over ES_BILinkAgeManualDAL for ES_BILinkAgeManualModel records, each passing the
 * database name from ES_ApplicationBLL.GetDBName(0). Besides single-row CRUD, DeleteByCId removes
 * all records sharing a CId rather than one record by its own id. ES_BILinkageBLL.Delete calls it
 * after it has cleared the field rows of each such record, which makes this class one step of that
 * cascade.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public class ES_BILinkAgeManualBLL
    {
        

        #region 基本方法

        /// <summary>
        /// 增加一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BILinkAgeManualModel model)
        {
            // A null ManualName becomes an empty string before the insert, and the caller's model
            // is changed in place; Update does not apply this default.
            model.ManualName = model.ManualName ?? string.Empty;
            return ES_BILinkAgeManualDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BILinkAgeManualModel model)
        {
            return ES_BILinkAgeManualDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int id)
        {
            return ES_BILinkAgeManualDAL.Delete(id, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 根据联动关系id进行删除
        /// </summary>
        /// <param name="CId">联动关系Id</param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int DeleteByCId(int CId)
        {
            // Deletes by CId. A caller that also holds field rows keyed by ManualId must list and
            // remove those first, as ES_BILinkageBLL.Delete does, because once this runs the
            // ManualIds can no longer be looked up by CId.
            return ES_BILinkAgeManualDAL.DeleteByCId(CId, ES_ApplicationBLL.GetDBName(0));
        }
        
        /// <summary>
        /// 得到一个对象
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BILinkAgeManualModel Get(ES_BILinkAgeManualModel model)
        {
            return ES_BILinkAgeManualDAL.Get(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 获取列表
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BILinkAgeManualModel> GetList(ES_BILinkAgeManualModel model)
        {
            // ES_BILinkageBLL fills ManualList through this method, filtering on both CId and
            // DesCId.
            return ES_BILinkAgeManualDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
        }
        #endregion
        
        
    }
}
