/*
 * Loads a BI chart component by the request's "cid" and prepares it for the chart editing views.
 * LoadComponentData fetches the component and its dashboard, applies dynamic, drill and linkage
 * filters from request parameters, rebuilds the SQL when analysed fields lack table mappings, runs
 * the query into ViewBag.CTable and gathers the grouped components. ChartEdit and LoadDgnRename
 * call it before rendering.
 */
using Newtonsoft.Json;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Web;
using System.Web.Mvc;

namespace MiviBex.Web.Controllers
{
    public partial class AnalysisController : BaseAuthController
    {

        ES_BIComponentModel LoadComponentData()
        {
            //加载组件
            HttpRequestBase rq = GetRequest();
            int cId = rq["cid"].ToInt32();
            ES_BIComponentModel m = ES_BIComponentBLL.Get(new ES_BIComponentModel() { CId = cId });
            ViewBag.Component = m;

            //加载看板
            ViewBag.Board = ES_BIDashBoardBLL.Get(new ES_BIDashBoardModel() { ObjId = m.ObjId });

            //处理动态过滤
            ES_BIComponentBLL.GetDynamicFilter(m, rq["filterWhere"]);

            /*处理下钻过滤*/
            int drillSkip = (rq["drillSkip"] ?? "-1").ToInt32();
            // A true "reset" forces drillSkip to 0, so SkipDrillFilter runs even when no drillSkip
            // was sent, whose default of -1 skips it.
            if (rq["reset"].ToBoolean())
            {
                drillSkip = 0;
            }
            if (drillSkip > -1)
            {
                ES_BIComponentBLL.SkipDrillFilter(m, drillSkip);
            }
            //下钻过滤，判断是否跳过过滤条件
            ES_BIComponentBLL.GetDrillFilter(m, rq["drillData"]);

            /*处理联动过滤条件*/
            ES_BIComponentBLL.GetLinkageFilter(m, rq["linkageData"]);

            //处理字段不存在的情况
            if (m.Table != null && m.AnalyseFldList.Where(o => o.BITableField == null).Count() > 0)
            {
                //如果分析字段表字段没有构建映射，则需要重新生成SQLTxt
                m.SQLTxt = ES_BIComponentBLL.GenSQLTxt(m);
                // The rebuilt SQL is saved first, then the stored rows of unmapped fields with
                // TableFldId > 0 are deleted; the in-memory AnalyseFldList still holds them.
                ES_BIComponentBLL.Update(m);

                //删除数据库分析字段映射未构建的数据项
                foreach (ES_BIAnalyseFldModel fld in m.AnalyseFldList.Where(o => o.BITableField == null && o.TableFldId > 0))
                {
                    ES_BIAnalyseFldBLL.Delete(fld.AFId);
                }
            }

            //绘制图表需要得到的数据，若未绑定全部数据时，最多只获取100条记录
            if ((rq["edit"].ToInt32() == 1 || rq.RawUrl.Contains("ChartEdit")) && !m.DTFullData || rq.RawUrl.Contains("Prepare/Design"))
            {
                // Since && binds tighter than ||, the query is capped at 100 rows when editing
                // (edit=1 or a ChartEdit URL) without DTFullData, and on any Prepare/Design URL.
                m.SQLTxt = m.SQLTxt.ToSqlTop(100);
            }
            string errMsg = "";
            // GetTable can write an error text into errMsg, which the view receives as
            // ViewBag.ErrMsg.
            ViewBag.CTable = ES_BIComponentBLL.GetTable(m, BaseInfo.UserModel, ref errMsg);
            ViewBag.ErrMsg = errMsg;

            //children comList
            if (m.ParentCId > 0)
            {
                List<ES_BIComponentModel> comList = ES_BIComponentBLL.GetList(new ES_BIComponentModel() { ParentCId = m.ParentCId }, false);
                List<ES_BIComponentModel> childList = comList.Where(o => o.ParentCId != o.CId).ToList();
                // The group's head, whose ParentCId equals its own CId, goes to index 0 ahead of
                // the others; if none matches, null is inserted there.
                childList.Insert(0, comList.FirstOrDefault(o => o.ParentCId == o.CId));
                ViewBag.ChildComList = childList;
            }
            ViewBag.NotDesign = rq["notDesign"] == null ? "0" : rq["notDesign"];
            return m;
        }


        public ActionResult ChartEdit()
        {
            ES_SesLogModel s = ES_SesLogBLL.GetByCache();
            if (s == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521", "请从单点登录进入，如果使用的单点登录，请联系系统管理员"); return View("~/Views/Help/Msg.cshtml");
            }

            //加载组件
            ES_BIComponentModel m = LoadComponentData();

            // The permission check runs after LoadComponentData, so the query has already executed
            // before a denied user is shown the message page.
            if (!ES_DtDesignAclBLL.AclOfAnalysis(m.TableId, BaseInfo.UserModel))
            {
                ViewBag.Msg = EnumExtensions.GetDescription(ErrCode.ID_Data_Not_Exist, true); return View("~/Views/Help/Msg.cshtml");
            }
            return View();
        }

        public ActionResult SaveAsBoard()
        {
            return PartialView("_DgnSaveAs");
        }

        public ActionResult LoadDgnRename()
        {
            ES_BIComponentModel m = LoadComponentData();
            int afid = Request["afid"].ToInt32();
            // If no analysed field has this afid, ViewBag.Field is null.
            ViewBag.Field = m.AnalyseFldList.FirstOrDefault(o => o.AFId == afid);
            ViewBag.Component = m;

            return PartialView("_DgnRename");
        }
    }
}
