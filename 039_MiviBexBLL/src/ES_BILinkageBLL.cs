/*
 * Static business methods for ES_BILinkageModel records over ES_BILinkageDAL, using the database
 * name from ES_ApplicationBLL.GetDBName(0). Delete cascades: it lists the manual records with the
 * given CId, deletes each one's field rows by ManualId, deletes those manual records by CId, and
 * then deletes the linkage row. Get fills ManualList when asked, and GetListByObjId always does,
 * with manual records matched on both CId and DesCId.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public class ES_BILinkageBLL
    {
        

        #region 基本方法

        /// <summary>
        /// 增加一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BILinkageModel model)
        {
            return ES_BILinkageDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BILinkageModel model)
        {
            return ES_BILinkageDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int CId)
        {
            // The manuals are fetched before anything is deleted, because after DeleteByCId their
            // ManualIds could no longer be found to clear their field rows.
            var manuals = ES_BILinkAgeManualBLL.GetList(new ES_BILinkAgeManualModel
            {
                CId = CId
            });

            foreach (var manual in manuals)
            {
                ES_BILinkAgeManualFldBLL.Delete(manual.ManualId);
            }

            ES_BILinkAgeManualBLL.DeleteByCId(CId);
            // Only the linkage row's delete result is returned; the results of the child deletes
            // are discarded.
            return ES_BILinkageDAL.Delete(CId, ES_ApplicationBLL.GetDBName(0));
        }
        
        /// <summary>
        /// 得到一个对象
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BILinkageModel Get(ES_BILinkageModel model, bool getManual=false)
        {
            var result= ES_BILinkageDAL.Get(model, ES_ApplicationBLL.GetDBName(0));
            // When the DAL finds nothing, null is returned. When getManual is false, ManualList is
            // left as the DAL set it.
            if (result != null)
            {
                if (getManual)
                {
                    result.ManualList = ES_BILinkAgeManualBLL.GetList(new ES_BILinkAgeManualModel
                    {
                        CId = result.CId,
                        DesCId = result.DesCId
                    });
                }
            }
            return result;
        }

        /// <summary>
        /// 获取列表
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BILinkageModel> GetList(ES_BILinkageModel model)
        {
            return ES_BILinkageDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 根据主对象Id获取联动关系
        /// </summary>
        /// <param name="objId"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BILinkageModel> GetListByObjId(int objId)
        {

            // Each returned linkage triggers one more manual-list call, so N linkages make N + 1
            // DAL calls in total.
            var listResult = ES_BILinkageDAL.GetListByObjId(objId, ES_ApplicationBLL.GetDBName(0));
            foreach (var result in listResult)
            {
                result.ManualList = ES_BILinkAgeManualBLL.GetList(new ES_BILinkAgeManualModel
                                    {
                                        CId = result.CId,
                                        DesCId = result.DesCId
                                    });
            }
            return listResult;
           
        }
        #endregion
        
        
    }
}
