/*
 * Saves or previews a KPI definition posted as JSON, and deletes a stored KPI. SaveKpi copies the
 * posted settings onto a new or loaded MbKpi and rebuilds its items: targets first, then group
 * fields, numbered in one sequence. Either way the result is cached under the database name and
 * KPI id.
 */
using System;
using System.Collections.Generic;
using System.Web.Mvc;
using ESBasic;
using System.Web;
using EsWeb.Models;
using System.Data.Common;
using EsWeb.Utility;


namespace EsWeb.Controllers
{
    public partial class MbFuncController : MbFormBaseController
    {
        /// <summary>
        /// KPI
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveKpi()
        {
            // saveToDb equal to 1 writes to the database; any other value only builds the spec in
            // memory.
            var saveToDb = ConvertHelper.ToInt32(Request["saveToDb"]);
            var kpi = ConvertHelper.ToJsonObj<PostKpi>(Request["PostStr"]);
            var repoMk = new MbKpiRepository(st);
            var mbKpi = new MbKpi() { Items = new List<MbKpiItem>() };
            if (kpi.id > 0)
            {
                // A positive id edits the stored KPI; its old items are cleared below and rebuilt
                // from the post.
                mbKpi = repoMk.GetOne(kpi.id);
            }
            mbKpi.KPId = kpi.id;
            mbKpi.ChartType = kpi.chart;
            mbKpi.DataScope = kpi.dataScope;
            mbKpi.FilterDesc = kpi.filterDesc;
            mbKpi.FilterSpec = kpi.filterSpec;
            mbKpi.RtId = kpi.rtId;
            mbKpi.Title = kpi.name;
            mbKpi.DataScope = kpi.dataScope;
            mbKpi.Dts = kpi.dts;
            mbKpi.JoinCond = LinkCondParam.ToXml(kpi.joinCond);
            mbKpi.Items.Clear();
            var ordNum = 1;
            if (mbKpi.IsStdQry)
            {
                var repoQry = new ESQryRepo();
                repoQry.Connect(st);
                repoQry.GetOne(int.Parse(kpi.rtId), true, 0, false);
            }
            else
            {
                var repoRtt = new ESRtTableRepo();
                repoRtt.Connect(st);
                repoRtt.GetAll(kpi.rtId, true, false, false, false);
            }
            var fldId = 0;
            // Targets become items of type 1, with the statistic looked up from the operation name
            // and 0 when it is unknown.
            foreach (var target in kpi.targets)
            {
                fldId = 0;
                if (!string.IsNullOrWhiteSpace(target.dtName) && !string.IsNullOrWhiteSpace(target.fullName) && target.fullName != "*")
                {
                    // The field id is the part after the first dot of fldLongId, for example
                    // "5.23" gives 23.
                    fldId = int.Parse(target.fldLongId.Split('.')[1]);
                }
                else
                {
                    // A target without a table or field, or with "*", is turned into a record
                    // count with field id 0.
                    target.op = "recCount";
                }
                mbKpi.Items.Add(new MbKpiItem()
                {
                    KPId = 0,
                    FldId = fldId,
                    ItemType = 1,
                    StaticType = !MbKpiRepository.OpDicInt.ContainsKey(target.op) ? 0 : MbKpiRepository.OpDicInt[target.op],
                    GrpType = 0,
                    ItemId = 0,
                    OrdNum = ordNum,
                    FullName = target.fullName,
                    OrdType = (CESEnum_OrdType)target.ordType
                });
                // OrdNum runs on from targets into group fields, so two targets and one group
                // field are numbered 1, 2 and 3.
                ordNum++;
            }
            //分组字段
            foreach (var gf in kpi.grpFlds)
            {
                fldId = 0;
                if (!string.IsNullOrWhiteSpace(gf.dtName) && !string.IsNullOrWhiteSpace(gf.fullName) && gf.fullName != "*")
                {
                    fldId = int.Parse(gf.fldLongId.Split('.')[1]);
                }
                // Group fields become items of type 2, with their time cycle mapped to a group
                // type and 0 when the cycle is unknown.
                mbKpi.Items.Add(new MbKpiItem()
                {
                    KPId = 0,
                    FldId = fldId,
                    ItemType = 2,
                    StaticType = 0,
                    GrpType = !MbKpiRepository.GrpDicInt.ContainsKey(gf.tmCycle) ? 0 : MbKpiRepository.GrpDicInt[gf.tmCycle],
                    ItemId = 0,
                    OrdNum = ordNum,
                    FullName = gf.fullName,
                    OrdType = (CESEnum_OrdType)gf.ordType
                });
                ordNum++;
            }
            if (saveToDb == 1)
            {
                if (!repoMk.Save(ref mbKpi))
                {
                    EchoError(repoMk);
                }
            }
            else
            {
                // In preview mode the spec is built from the database connection without saving,
                // so a new KPI keeps id 0.
                mbKpi.GetSpec_(st);
            }
            // The cache is written even when saving failed, under a key such as "MbKpi-db1-7".
            WebCache.Set<MbKpi>("MbKpi-" + st.db + "-" + mbKpi.KPId, mbKpi);
            return Api(new ans<int>(mbKpi.KPId));
        }

        /// <summary>
        /// Loads the KPI named by the KPId request value and deletes it, reporting the repository
        /// error if the delete fails.
        /// </summary>
        public ApiResult DelKpi()
        {
            var kpId = ConvertHelper.ToInt32(Request["KPId"]);
            var repoMk = new MbKpiRepository(st);
            var mbKpi = repoMk.GetOne(kpId);
            if (!repoMk.Delete(mbKpi))
            {
                EchoError(repoMk);
            }
            return Api();
        }
    }
}
