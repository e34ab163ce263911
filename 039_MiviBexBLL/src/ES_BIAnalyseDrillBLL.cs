/*
 * Business-layer access to drill-through records of BI components: the CRUD methods hand their
 * arguments to ES_BIAnalyseDrillDAL with the database name from ES_ApplicationBLL.GetDBName().
 * SyncDrill rebuilds a component's AnalyseDrillList from the data tables behind its table.
 * Grouping rules yield Type 5 drills and type-4 standards yield Type 4 drills; new ones are
 * inserted through Add and outdated ones removed through Delete. The component's Table, FieldList
 * and AnalyseDrillList must be loaded first, since all matching is done against them in memory.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.DAL;
using System.Runtime.CompilerServices;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 多维穿透BLL
    /// </summary>
    public class ES_BIAnalyseDrillBLL
    {
        #region 操作
        #region 插入记录(int Add(MiviBex.Model.ES_BIAnalyseDrillModel model))
        /// <summary>
        /// Null Name and CodeRange become empty strings before the insert; the int returned by the
        /// DAL is what SyncDrill stores as the new DrillId.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(MiviBex.Model.ES_BIAnalyseDrillModel model)
        {
            model.Name = model.Name ?? string.Empty;
            model.CodeRange = model.CodeRange ?? string.Empty;
            return MiviBex.DAL.ES_BIAnalyseDrillDAL.Add(model, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 修改记录(int Update(MiviBex.Model.ES_BIAnalyseDrillModel model))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(MiviBex.Model.ES_BIAnalyseDrillModel model)
        {
            return MiviBex.DAL.ES_BIAnalyseDrillDAL.Update(model, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 根据drillId删除记录(int Delete(int drillId))
        /// <summary>
        /// SyncDrill calls this for drills whose grouping rule or standard no longer applies.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int drillId)
        {
            return MiviBex.DAL.ES_BIAnalyseDrillDAL.Delete(drillId, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 根据CId删除相关记录(int DeleteByCId(int CId))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int DeleteByCId(int CId)
        {
            return MiviBex.DAL.ES_BIAnalyseDrillDAL.DeleteByCId(CId, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 根据条件查找单条记录(ES_BIAnalyseDrillModel Get(ES_BIAnalyseDrillModel model))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIAnalyseDrillModel Get(ES_BIAnalyseDrillModel model)
        {
            return MiviBex.DAL.ES_BIAnalyseDrillDAL.Get(model, ES_ApplicationBLL.GetDBName());
        }
        #endregion

        #region 根据条件查找全部记录(List<ES_BIAnalyseDrillModel> GetList(ES_BIAnalyseDrillModel model))
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BIAnalyseDrillModel> GetList(ES_BIAnalyseDrillModel model)
        {
            return MiviBex.DAL.ES_BIAnalyseDrillDAL.GetList(model, ES_ApplicationBLL.GetDBName());
        }
        #endregion
        #endregion

        #region 自动同步
        /// <summary>
        /// 自动同步
        /// </summary>
        /// <param name="component">关联组件</param>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void SyncDrill(ES_BIComponentModel component)
        {
            // Collects the rebuilt list: Type 5 drills first, then Type 4, then those with Type
            // below 4.
            List<ES_BIAnalyseDrillModel> list = new List<ES_BIAnalyseDrillModel>();
            #region 多维穿透
            // Drills created below are appended to this working list, so later rules with the same
            // name reuse them.
            List<ES_BIAnalyseDrillModel> AnalyseDrill = component.AnalyseDrillList.Where(b => b.Type == 5).ToList();
            List<ES_BITableReNodeModel> nodeList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel { TableId = component.TableId });
            List<int> dtList = new List<int>();
            // Tables to inspect are the component's own table plus its node tables, skipping ids
            // of 0 or below and removing duplicates.
            if (component.Table.ObjId > 0)
                dtList.Add(component.Table.ObjId);
            if (nodeList.Count > 0)
                dtList.AddRange(nodeList.Where(b => b.NodeTable.ObjId > 0).Select(b => b.NodeTable.ObjId));
            dtList = dtList.Distinct().ToList();
            List<ES_DataTableModel> dtAll = ES_DataTableBLL.GetList(null);
            foreach (int dt in dtList)
            {
                List<ES_RttsModel> flist = ES_RttsBLL.GetList(dt);
                // A table's rules are walked even when none has grouping, so stale auto entries
                // are still deleted here.
                if (flist != null)
                {
                    foreach (ES_RttsModel rtts in flist)
                    {
                        // The first rule whose DtId has no match in dtAll ends the loop over this
                        // table's rules.
                        ES_DataTableModel dtmodel = dtAll.FirstOrDefault(o => o.DtId == rtts.DtId);
                        if (dtmodel == null)
                            break;
                        // The name is the only key linking a rule to an existing drill; for a
                        // table named Orders it is the Btn_Drill text, a colon and Orders.
                        string name = LangHelper.GetString("Btn_Drill") + ":" + dtmodel.DtName;
                        ES_BIAnalyseDrillModel drillModel = AnalyseDrill.FirstOrDefault(o => o.Name == name);
                        if (rtts.HasGrp > 0)
                        {
                            if (drillModel == null)
                            {
                                drillModel = new ES_BIAnalyseDrillModel
                                {
                                    Name = name,
                                    Type = 5,
                                    CId = component.CId,
                                    Auto = true
                                };
                                AnalyseDrill.Add(drillModel);
                            }

                            // Each field of this rule with GrpNo above 0 is looked up in the
                            // component's field list; matches are appended to DrillFldList and any
                            // miss marks the sync incomplete.
                            bool fldsynOk = true;
                            List<ES_RtfsModel> fldList = ES_RtfsBLL.GetListByObjId(dt);
                            foreach (ES_RtfsModel fld in fldList.Where(o => o.GrpNo > 0 && o.RttId == rtts.RttId))
                            {
                                ES_BITableFieldModel fldmodel = component.Table.FieldList.FirstOrDefault(o => o.FldId == fld.FldId);
                                if (fldmodel == null)
                                {
                                    fldsynOk = false;
                                }
                                else
                                {
                                    drillModel.DrillFldList.Add(fldmodel);
                                }
                            }
                            // Only a drill with all grouping fields found and no DrillId yet is
                            // inserted; an incomplete new drill stays in the list unsaved with
                            // DrillId 0.
                            if (fldsynOk && drillModel.DrillId == 0)
                            {
                                drillModel.DrillId = Add(drillModel);

                            }
                        }
                        else if (rtts.HasGrp == 0 && drillModel != null)
                        {
                            // The stored record is removed, but the object stays in AnalyseDrill
                            // and is still added to the result; a negative HasGrp matches neither
                            // branch.
                            Delete(drillModel.DrillId);

                        }
                    }
                }
            }
            list.AddRange(AnalyseDrill);
            #endregion

            #region 标准参照
            // StdIds of all type-4 standards across every inspected table, so a drill is kept if
            // its standard exists on any of them.
            List<ES_FillStdModel> stdlist = new List<ES_FillStdModel>();
            foreach (int dt in dtList)
                stdlist.AddRange(ES_FillStdBLL.GetListByObjId(dt, 4));
            List<int> stdAlls = stdlist.Select(b => b.StdId).ToList();
            //删除无效的多维穿透中的标准
            AnalyseDrill = component.AnalyseDrillList.Where(b => b.Type == 4).ToList();

            // Taken before any inserts, so it lists only standards that already had a drill.
            List<int> stdIdAlls = AnalyseDrill.Select(b => b.StdId).ToList();
            foreach (int dt in dtList)
            {
                List<ES_FillStdModel> findstd = ES_FillStdBLL.GetListByObjId(dt, 4);
                // This check runs once per table, so with several tables Delete can be called
                // repeatedly for one drill.
                foreach (ES_BIAnalyseDrillModel drill in AnalyseDrill)
                {
                    if (!stdAlls.Contains(drill.StdId))//表中未找到关联标准，删除此多维度穿透
                    {
                        Delete(drill.DrillId);

                    }
                }

                foreach (ES_FillStdModel std in findstd)
                {
                    if (!stdIdAlls.Contains(std.StdId))
                    {
                        // When one standard appears under two tables, the first table inserts it
                        // and the second finds it by StdName, since stdIdAlls is not updated.
                        if (AnalyseDrill.FirstOrDefault(o => o.Name == std.StdName) == null)
                        {
                            var drillModel = new ES_BIAnalyseDrillModel
                            {
                                Name = std.StdName,
                                Type = 4,
                                CId = component.CId,
                                StdId = std.StdId
                            };
                            drillModel.DrillId = Add(drillModel);

                            AnalyseDrill.Add(drillModel);
                        }
                    }
                }
            }
            //标准穿透中字段同步
            foreach (ES_BIAnalyseDrillModel drill in AnalyseDrill)
            {
                // Field sync is all-or-nothing: with standard fields A, B, C and only A and B in
                // the table, A and B are added, C misses, and the list is cleared, including
                // earlier fields.
                foreach (ES_StdFldModel fld in ES_StdFldBLL.GetListByStdId(drill.StdId))
                {
                    ES_BITableFieldModel fldmodel = component.Table.FieldList.FirstOrDefault(o => o.FldId == fld.FldId);
                    if (fldmodel != null)
                    {
                        drill.DrillFldList.Add(fldmodel);
                    }
                    else
                    {
                        drill.DrillFldList.Clear();
                        break;
                    }

                }
            }
            list.AddRange(AnalyseDrill);
            #endregion

            // Drills with Type above 5 are not copied, so they drop out of the component's list.
            list.AddRange(component.AnalyseDrillList.Where(b => b.Type < 4));
            // The assignment itself writes nothing; only the Add and Delete calls above reach the
            // database.
            component.AnalyseDrillList = list;

        }
        #endregion
    }

}
