/*
 * Business-layer access to front-end filter records, each call routed to ES_BIAnalyseFilterDAL
 * with the database name from ES_ApplicationBLL.GetDBName(). Update first regenerates the
 * component's SQL and runs it as a trial query; only when that succeeds does it save the component
 * and then insert or update its filter record.
 */
using System.Collections.Generic;
using MiviBex.Model;
using MiviBex.DAL;
using System.Runtime.CompilerServices;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 前端过滤BLL
    /// </summary>
    public class ES_BIAnalyseFilterBLL
    {
        #region 操作
        #region 插入记录(RetInfo Add(MiviBex.Model.ES_BIAnalyseFilterModel model))
        /// <summary>
        /// Null FilterCond and RuleSpec become empty strings before the insert.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static RetInfo Add(MiviBex.Model.ES_BIAnalyseFilterModel model)
        {
            model.FilterCond = model.FilterCond ?? string.Empty;
            model.RuleSpec = model.RuleSpec ?? string.Empty;
            return MiviBex.DAL.ES_BIAnalyseFilterDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 修改记录(RetInfo Update(ES_BIComponentModel component, ES_SesLogModel user))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static RetInfo Update(ES_BIComponentModel component, ES_SesLogModel user)
        {
            //生成SQL语句
            component.SQLTxt = ES_BIComponentBLL.GenSQLTxt(component);
            //临时查询
            string errStr = "";
            // System variables in the generated SQL are resolved for this user before the trial
            // run.
            string sql = ES_BITableBLL.ProcSystemVar(component.SQLTxt, user);
            // The returned table is discarded; the call only checks that the SQL runs, reporting
            // failure through errStr, with title plus Cid passed as the query's label.
            ES_BIComponentDAL.GetTable(component.Title + " Cid:" + component.CId, sql, ES_ApplicationBLL.GetDBName(), user, ref errStr);
            if (!string.IsNullOrWhiteSpace(errStr))
            {
                // Any non-blank error returns code 101 with the message, before the component or
                // filter is saved.
                return new RetInfo(101, errStr);
            }
            ES_BIComponentBLL.Update(component);

            // Whether a filter row exists for this CId chooses insert or update; both call the DAL
            // directly, so FilterCond and RuleSpec are not defaulted as in Add.
            ES_BIAnalyseFilterModel _filter = Get(new ES_BIAnalyseFilterModel { CId = component.CId });
            if (_filter == null)
                return MiviBex.DAL.ES_BIAnalyseFilterDAL.Add(component.AnalyseFilter, ES_ApplicationBLL.GetDBName());
            else
                return MiviBex.DAL.ES_BIAnalyseFilterDAL.Update(component.AnalyseFilter, ES_ApplicationBLL.GetDBName());

        }
        #endregion

        #region 根据CId删除相关记录(int DeleteByCId(int CId))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int DeleteByCId(int CId)
        {
            return MiviBex.DAL.ES_BIAnalyseFilterDAL.DeleteByCId(CId, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 根据条件查找单条记录(ES_BIAnalyseFilterModel Get(ES_BIAnalyseFilterModel model))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIAnalyseFilterModel Get(ES_BIAnalyseFilterModel model)
        {
            return MiviBex.DAL.ES_BIAnalyseFilterDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 根据条件查找全部记录(List<ES_BIAnalyseFilterModel> GetList(ES_BIAnalyseFilterModel model))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BIAnalyseFilterModel> GetList(ES_BIAnalyseFilterModel model)
        {
            return MiviBex.DAL.ES_BIAnalyseFilterDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
        #endregion
        #endregion
    }
}
