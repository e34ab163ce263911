/*
 * Maps a Web-API reader rule between its database rows and a cRuleWebApiReader object, and offers
 * add, update, delete, lookups, lists, spec refresh and XML import for it. Init_ declares the
 * ES_Rules main table, read through a view, and eight subtables: a one-to-one detail table, the
 * fill-item table, the target-page table, the request-fill table and four relation tables, each
 * tied to the main row by RuleId with cascading delete. Reads set a filter, call the base GetOne
 * or GetList, then run getBO_fromDR, which copies one main row and the subtable rows whose RuleId
 * matches. Writes regenerate the object's specs, refill the buffers through setBO_toDR and call
 * the base Add or Update inside BeginTrans, CommitTrans and EndTrans. Because setBO_toDR and every
 * query clear the shared buffered values first, loaded rows must be turned into objects before the
 * next write or query runs.
 */
using ProcRules;
#region

using System;
using System.Collections.Generic;
using CLDBCommon;

#endregion

namespace me.es.server.RuleReader2
{
    /// <summary>
    ///     规则-读取WEB
    /// </summary>
    public class cRuleWebApiReaderRepo : cRuleBaseRepo
    {
        #region init

        /// <summary>
        /// The constructor does no work; the whole table layout is declared in the Init_ override
        /// below.
        /// </summary>
        public cRuleWebApiReaderRepo()
        {
        }


        //override
        protected override void Init_()
        {
            //规则表
            SetMainTable("ES_Rules", "ES_v_RuleWebApiReader", "", "", "RtId,AppOrder", "");
            // The main table is ES_Rules, read through the ES_v_RuleWebApiReader view, with the
            // column list RtId,AppOrder passed to SetMainTable. RuleId is the only main column
            // passed true in the sixth argument of AddFldInMain, and it is the column that every
            // subtable's AddFk below links to.
            AddFldInMain("RuleId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // RtId together with RuleName is registered as the main table's alternate key after
            // the field list, which is the same pair that GetOne(name, rtId) filters on and that
            // CheckUnique tests.
            AddFldInMain("RtId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RuleName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_Rules_RuleName), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RuleDesc", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RuleType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RuleSpec", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("AppOrder", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Op", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FilterCond", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DbType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // TIds is written from WftIds on save, but on load getBo_Wft replaces the value read
            // from this column with the list rebuilt from the ES_WftRules rows.
            AddFldInMain("TIds", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreUId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreUName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdUId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdUName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Ver", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // Flag columns such as UseIsNull are stored as integers; setBO_toDR writes 1 or 0 and
            // getBO_fromDR turns them back into bools.
            AddFldInMain("UseIsNull", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RuleRemark", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

            //以下，规则类型专有属性
            AddFldInMain("FillFirstOp", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // FillFirstOp and UnFilterBeforeClear belong to the object's FillManner, yet they are
            // stored on the main row and not in the ES_RuleWebApiReader detail table.
            AddFldInMain("UnFilterBeforeClear", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            #region Query

            // From here on, most columns pass true in the eighth argument, and setBO_toDR never
            // writes any of those to the main row. Most of them are written through the
            // ES_RuleWebApiReader subtable instead, while DtName, Style and WebApiNameDest are
            // only read from the view.
            AddFldInMain("RttIdDest", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("SDts", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("JoinCond", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("InputVars", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsDistinct", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            AddFldInMain("TopN", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            // AppHide, AppMenu and AppVBA are the exceptions in this block: they pass false, are
            // written on the main row as 1 or 0, and are read back with an equals-1 test.
            AddFldInMain("AppHide", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("AppMenu", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            
            AddFldInMain("AppVBA", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

            //可能导致执行规则的条件
            AddFldInMain("ExecCondition", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("ExecConSpec", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            AddFldInMain("IfClearDataFld", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IfDelRow", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FillIfNotMatch", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FillAtTop", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IfReOrder", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            AddFldInMain("DtName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Style", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            AddFldInMain("DistinctFromSelf", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("HInterval", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IntervalUnit", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            AddFldInMain("StartCondText", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StartCondSpec", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            AddFldInMain("StopCondText", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StopCondSpec", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StopCondJudgeAt", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            // OrdBySpec is declared with length 3000, the same length as its copy in the detail
            // subtable, and it holds FillManner.DropdownOrdBy.
            AddFldInMain("OrdBySpec", ESDataTypes.String, "", "", 3000, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("OrdBy", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

            AddFldInMain("IsNullLock", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsUnLock", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            #endregion Query

            #region WebApi
            // WebApiIdDest identifies the target Web API. FromXE resolves it from WebApiNameDest,
            // and GetRefRules filters on its copy in the detail subtable.
            AddFldInMain("WebApiIdDest", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("WebApiNameDest", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            #endregion WebApi

            //主表的"名称，Id"替代键
            MainTable.AddAk("RtId,RuleName");

            #region Query
            //---------------- Query
            //---------------- 规则子表
            AddSubTable("ES_RuleWebApiReader", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);
            // ES_RuleWebApiReader is declared One2One, so each rule has a single detail row, and
            // setBO_toDR always writes it at row 0. It holds the query and fill settings listed in
            // the main block above.
            AddFldInSub("ES_RuleWebApiReader", "RuleId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            AddFldInSub("ES_RuleWebApiReader", "RttIdDest", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "WebApiIdDest", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "SDts", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            AddFldInSub("ES_RuleWebApiReader", "JoinCond", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
            AddFldInSub("ES_RuleWebApiReader", "InputVars", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            AddFldInSub("ES_RuleWebApiReader", "IsDistinct", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "TopN", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

            AddFldInSub("ES_RuleWebApiReader", "ExecCondition", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleWebApiReader", "ExecConSpec", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);

            AddFldInSub("ES_RuleWebApiReader", "IfClearDataFld", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "IfDelRow", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "FillIfNotMatch", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "FillAtTop", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "IfReOrder", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "DistinctFromSelf", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "HInterval", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "IntervalUnit", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

            AddFldInSub("ES_RuleWebApiReader", "StartCondText", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleWebApiReader", "StartCondSpec", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleWebApiReader", "StopCondText", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleWebApiReader", "StopCondSpec", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInSub("ES_RuleWebApiReader", "StopCondJudgeAt", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

            AddFldInSub("ES_RuleWebApiReader", "OrdBySpec", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 3000);
            AddFldInSub("ES_RuleWebApiReader", "OrdBy", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

            AddFldInSub("ES_RuleWebApiReader", "IsNullLock", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
            AddFldInSub("ES_RuleWebApiReader", "IsUnLock", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

            AddFldInSub("ES_RuleWebApiReader", "UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

            // Every subtable is linked to the main row by RuleId with cascade on delete, so Delete
            // only has to filter the main table for the subtable rows to be removed with it.
            AddFk("ES_RuleWebApiReader", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            #endregion Query

            //---------------- ES_RuleFill
            //用户手工编辑的规则
            AddSubTable("ES_RuleFill", "ES_v_RuleFill", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "Num");
            // ES_RuleFill holds one row per fill item and is read through the ES_v_RuleFill view.
            // "Num" is passed as the last argument of AddSubTable, and Num is also a column that
            // is stored for each item.
            AddFldInSub("ES_RuleFill", "RuleId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            AddFldInSub("ES_RuleFill", "RtfIdDest", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_RuleFill", "Expr", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 5000);
            AddFldInSub("ES_RuleFill", "Op", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub("ES_RuleFill", "Ord", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            AddFldInSub("ES_RuleFill", "Num", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleFill", "Locked", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_RuleFill", "UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            // The fill-item columns from FldName through SpecialBaseType pass true in their last
            // argument. getBO_FillManner reads them, but setBO_toDR never writes them.
            AddFldInSub("ES_RuleFill", "FldName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleFill", "BaseType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleFill", "HeadMark", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleFill", "SheetId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_RuleFill", "PicType", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);

            AddFldInSub("ES_RuleFill", "SpecialBaseType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);

            AddFk("ES_RuleFill", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //---------------- ES_WftRules
            AddSubTable("ES_WftRules", "ES_v_WftRules", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            // ES_WftRules holds one row per target page id (TId). TName is only read back, where
            // getBo_Wft joins it into WftNames.
            AddFldInSub("ES_WftRules", "RuleId", ESDataTypes.String, "", "", 0);
            AddFldInSub("ES_WftRules", "TId", ESDataTypes.Int, "", "", 0);
            AddFldInSub("ES_WftRules", "TName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_WftRules", "UpdTime", ESDataTypes.DateTime, "", "", 0);
            AddFk("ES_WftRules", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            #region WebApi
            // ES_URuleFillRt is read through ES_v_URuleFillApi. Only RuleId, RtfIdDest and Expr
            // are written back; TabType, ApiTid, FldName, TabName and BaseType are only read.
            AddSubTable("ES_URuleFillRt", "ES_v_URuleFillApi", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_URuleFillRt", "RuleId", ESDataTypes.String, "", "", 20, false);
            AddFldInSub("ES_URuleFillRt", "RtfIdDest", ESDataTypes.Int, "", "", 0, false);
            AddFldInSub("ES_URuleFillRt", "Expr", ESDataTypes.String, "", "", 3000, false);

            AddFldInSub("ES_URuleFillRt", "TabType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "ApiTid", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "FldName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "TabName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_URuleFillRt", "BaseType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);

            AddFldInSub("ES_URuleFillRt", "UpdTime", ESDataTypes.DateTime, "", "");
            AddFk("ES_URuleFillRt", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            #endregion WebApi

            #region 创建关联子表

            //从属于部对象
            AddSubTable("ES_RuleRel_Dt", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            // The four relation tables are filled by setBO_toDR from the comma-separated lists on
            // the object's Rela. getBO_fromDR never reads them back.
            AddFldInSub("ES_RuleRel_Dt", "RuleId", ESDataTypes.String, "", "", 20, false);
            AddFldInSub("ES_RuleRel_Dt", "DtId", ESDataTypes.Int, "", "", 0, false);
            AddFldInSub("ES_RuleRel_Dt", "UpdTime", ESDataTypes.DateTime, "", "", 0);
            AddFk("ES_RuleRel_Dt", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //从属于表字段
            AddSubTable("ES_RuleRel_DtFld", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_RuleRel_DtFld", "RuleId", ESDataTypes.String, "", "", 20, false);
            AddFldInSub("ES_RuleRel_DtFld", "FldId", ESDataTypes.Int, "", "", 0, false);
            AddFldInSub("ES_RuleRel_DtFld", "UpdTime", ESDataTypes.DateTime, "", "", 0);
            AddFk("ES_RuleRel_DtFld", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //从属于对象表
            AddSubTable("ES_RuleRel_Rtts", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_RuleRel_Rtts", "RuleId", ESDataTypes.String, "", "", 20, false);
            AddFldInSub("ES_RuleRel_Rtts", "RttId", ESDataTypes.Int, "", "", 0, false);
            AddFldInSub("ES_RuleRel_Rtts", "UpdTime", ESDataTypes.DateTime, "", "", 0);
            AddFk("ES_RuleRel_Rtts", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            //从属于对象字段表
            AddSubTable("ES_RuleRel_Rtfs", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many);
            AddFldInSub("ES_RuleRel_Rtfs", "RuleId", ESDataTypes.String, "", "", 20, false);
            AddFldInSub("ES_RuleRel_Rtfs", "RtfId", ESDataTypes.Int, "", "", 0, false);
            AddFldInSub("ES_RuleRel_Rtfs", "UpdTime", ESDataTypes.DateTime, "", "", 0);
            AddFk("ES_RuleRel_Rtfs", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

            #endregion
        }

        //获取BO
        protected override void GetBO_()
        {
            //主表
            base.GetBO_();
        }

        //dr->BO
        cRuleWebApiReader getBO_fromDR(int rowIdx = 0)
        {
            // Builds one rule object from main row rowIdx and from whatever subtable rows match
            // its RuleId. Callers must have run a base GetOne or GetList first, and row 0 is the
            // default.
            cRuleWebApiReader zfrbo = new cRuleWebApiReader();
            // Marking the object as loaded lets FromXE pick Update instead of Add for a rule it
            // fetched with GetOne.
            zfrbo.ExistsInDB = true;
            zfrbo.RuleId = MainTable.GetFldValue<string>("RuleId", rowIdx);
            // OldId and RuleName_0 keep the values as loaded, so that setBO_toDR can pass each new
            // key value together with its old one even after the object has been edited.
            zfrbo.OldId = zfrbo.RuleId;

            zfrbo.RtId = MainTable.GetFldValue<string>("RtId", rowIdx);
            zfrbo.RuleName = MainTable.GetFldValue<string>("RuleName", rowIdx);
            zfrbo.RuleName_0 = zfrbo.RuleName;
            zfrbo.RuleDesc = MainTable.GetFldValue<string>("RuleDesc", rowIdx);
            // Enum properties are plain casts of the stored integers, and no range check is made;
            // an unknown number becomes an undefined enum value rather than an error.
            zfrbo.RuleType = (Enum_RuleType)MainTable.GetFldValue<int>("RuleType", rowIdx);
            zfrbo.RuleSpec = MainTable.GetFldValue<string>("RuleSpec", rowIdx);
            zfrbo.AppOrder = MainTable.GetFldValue<int>("AppOrder", rowIdx);
            zfrbo.Op = MainTable.GetFldValue<string>("Op", rowIdx);
            zfrbo.FilterCond = MainTable.GetFldValue<string>("FilterCond", rowIdx);
            zfrbo.DbType = (DBMSTypes)MainTable.GetFldValue<int>("DbType", rowIdx);
            // This value from the main row is temporary, because getBo_Wft overwrites WftIds
            // further down.
            zfrbo.WftIds = MainTable.GetFldValue<string>("TIds", rowIdx);
            zfrbo.CreTime = MainTable.GetFldValue<DateTime>("CreTime", rowIdx);
            zfrbo.CreUid = MainTable.GetFldValue<int>("CreUId", rowIdx);
            zfrbo.CreUName = MainTable.GetFldValue<string>("CreUName", rowIdx);
            zfrbo.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", rowIdx);
            zfrbo.UpdUid = MainTable.GetFldValue<int>("UpdUId", rowIdx);
            zfrbo.UpdUName = MainTable.GetFldValue<string>("UpdUName", rowIdx);
            zfrbo.Ver = MainTable.GetFldValue<int>("Ver", rowIdx);
            // Flag conversions follow two rules. UseIsNull, IsDistinct, DistinctFromSelf and the
            // FillManner flags use a not-zero test, while IsNullLock, IsUnLock, AppHide, AppVBA
            // and AppMenu use an equals-1 test. A stored 2 therefore reads as true under the first
            // rule and as false under the second.
            zfrbo.UseIsNull = (MainTable.GetFldValue<int>("UseIsNull", rowIdx) != 0);
            zfrbo.IsNullLock = (MainTable.GetFldValue<int>("IsNullLock", rowIdx) == 1);
            zfrbo.IsUnLock = (MainTable.GetFldValue<int>("IsUnLock", rowIdx) == 1);

            //query
            zfrbo.Dts = MainTable.GetFldValue<string>("SDts", rowIdx);
            // SDts is the column behind Dts, the comma-separated list that Add and Update extend
            // into Dts_Resp.
            zfrbo.JoinCond = MainTable.GetFldValue<string>("JoinCond", rowIdx);
            zfrbo.InputVars = MainTable.GetFldValue<string>("InputVars", rowIdx);
            zfrbo.IsDistinct = (MainTable.GetFldValue<int>("IsDistinct", rowIdx) != 0);
            zfrbo.TopN = MainTable.GetFldValue<int>("TopN", rowIdx);
            zfrbo.AppHide = (MainTable.GetFldValue<int>("AppHide", rowIdx) == 1);
            zfrbo.AppVBA = (MainTable.GetFldValue<int>("AppVBA", rowIdx) == 1);

            zfrbo.ExecCondition = MainTable.GetFldValue<string>("ExecCondition", rowIdx);
            zfrbo.ExecConSpec = MainTable.GetFldValue<string>("ExecConSpec", rowIdx);

            zfrbo.AppMenu = (MainTable.GetFldValue<int>("AppMenu", rowIdx) == 1);

            zfrbo.IsDistinctFromSelf = (MainTable.GetFldValue<int>("DistinctFromSelf", rowIdx) != 0);
            zfrbo.HInterval = MainTable.GetFldValue<int>("HInterval", rowIdx);
            // IntervalUnit and StopCondJudgeAt are also unchecked integer casts into their enums.
            zfrbo.IntervalUnit = (CESEnum_TimeUnit)MainTable.GetFldValue<int>("IntervalUnit", rowIdx);

            zfrbo.StartCondText = MainTable.GetFldValue<string>("StartCondText", rowIdx);
            zfrbo.StartCondSpec = MainTable.GetFldValue<string>("StartCondSpec", rowIdx);
            zfrbo.StopCondText = MainTable.GetFldValue<string>("StopCondText", rowIdx);
            zfrbo.StopCondSpec = MainTable.GetFldValue<string>("StopCondSpec", rowIdx);
            zfrbo.StopCondJudgeAt = (CESEnum_RuleQryStopCondJudgeAt)MainTable.GetFldValue<int>("StopCondJudgeAt", rowIdx);

            zfrbo.RuleRemark = MainTable.GetFldValue<string>("RuleRemark", rowIdx);

            //webapi
            zfrbo.WebApiIdDest = MainTable.GetFldValue<int>("WebApiIdDest", rowIdx);
            zfrbo.WebApiNameDest = MainTable.GetFldValue<string>("WebApiNameDest", rowIdx);

            //FillManner

            zfrbo.FillManner.RttIdDest = MainTable.GetFldValue<int>("RttIdDest", rowIdx);
            // The DtName and Style columns exist only in the view, so these two FillManner values
            // are read here but never saved by setBO_toDR.
            zfrbo.FillManner.DtNameDest = MainTable.GetFldValue<string>("DtName", rowIdx);
            zfrbo.FillManner.DestTabStyle = (CESEnum_TabStyle)MainTable.GetFldValue<int>("Style", rowIdx);
            zfrbo.FillManner.IfClearDataFld = (MainTable.GetFldValue<int>("IfClearDataFld", rowIdx) != 0);
            zfrbo.FillManner.IfDelRow = (MainTable.GetFldValue<int>("IfDelRow", rowIdx) != 0);
            zfrbo.FillManner.FillIfNotMatch = (MainTable.GetFldValue<int>("FillIfNotMatch", rowIdx) != 0);
            zfrbo.FillManner.FillAtTop = (MainTable.GetFldValue<int>("FillAtTop", rowIdx) != 0);
            zfrbo.FillManner.IfReOrder = (MainTable.GetFldValue<int>("IfReOrder", rowIdx) != 0);

            // OrdBySpec and OrdBy feed DropdownOrdBy and DropdownOrd on FillManner, and they are
            // written back through the detail subtable.
            zfrbo.FillManner.DropdownOrdBy = MainTable.GetFldValue<string>("OrdBySpec", rowIdx);
            zfrbo.FillManner.DropdownOrd = (CESEnum_OrdType)MainTable.GetFldValue<int>("OrdBy", rowIdx);

            zfrbo.FillManner.FillFirstOp = (MainTable.GetFldValue<int>("FillFirstOp", rowIdx) != 0);
            zfrbo.FillManner.UnFilterBeforeClear = (MainTable.GetFldValue<int>("UnFilterBeforeClear", rowIdx) != 0);

            //WftIds,WftNames
            getBo_Wft(ref zfrbo);

            //FillManner
            getBO_FillManner(ref zfrbo);

            //FillMannerReq
            getBO_FillMannerReq(ref zfrbo);

            // By this point WftIds and WftNames, the FillManner items and the FillMannerReq items
            // have all been filled from the subtables.
            return zfrbo;
        }

        //子表：目标网页Ids
        void getBo_Wft(ref cRuleWebApiReader w)
        {
            // Joins the TId and TName values of the ES_WftRules rows for this rule into two
            // parallel comma lists. For example, rows with TId 3 and 7 build ",3,7", which is
            // trimmed to "3,7". If no row matches, both lists stay empty.
            string ids = "";
            string names = "";
            BOTable dt = SubTable("ES_WftRules");
            for (int i = 0; i < dt.RecordNum; i++)
            {
                // After a GetList the subtable holds rows for every loaded rule, so rows that
                // belong to other rules are skipped.
                if (dt.GetFldText("RuleId", i) != w.RuleId)
                    continue;

                ids += "," + dt.GetFldText("TId", i);
                names += "," + dt.GetFldText("TName", i);
            }

            if (!string.IsNullOrEmpty(ids))
            {
                // Each item was added with a leading comma, so the first character is dropped.
                // Names are trimmed under the ids test, which is safe because both lists get one
                // entry per matching row.
                ids = ids.Substring(1);
                names = names.Substring(1);
            }

            w.WftIds = ids;
            w.WftNames = names;
        }

        //子表：填充规则
        void getBO_FillManner(ref cRuleWebApiReader w)
        {
            // Turns each ES_RuleFill row of this rule into an ESRuleQry_FillItem, adds it to
            // FillManner, and then builds the description once all items are in.
            BOTable dt = SubTable("ES_RuleFill");
            ESRuleQry_FillItem fid = null;
            for (int i = 0; i < dt.RecordNum; i++)
            {
                // The same RuleId filter as in getBo_Wft applies here, because rows of other
                // loaded rules share this subtable.
                if (dt.GetFldText("RuleId", i) != w.RuleId)
                    continue;
                // A new item is created for each row, so no two entries in FillManner share an
                // object.
                fid = new ESRuleQry_FillItem();
                fid.RtfIdDest = dt.GetFldValue<int>("RtfIdDest", i);
                fid.Expr = dt.GetFldValue<string>("Expr", i);
                fid.Op = (Enum_RuleFillOp)dt.GetFldValue<int>("Op", i);
                fid.Ord = (CESEnum_OrdType)dt.GetFldValue<int>("Ord", i);
                fid.Num = dt.GetFldValue<int>("Num", i);
                fid.Locked = (dt.GetFldValue<int>("Locked", i) == 1);
                fid.FldName = dt.GetFldValue<string>("FldName", i);
                fid.BaseType = (CESEnum_BaseType)dt.GetFldValue<int>("BaseType", i);
                fid.HeadMark = dt.GetFldValue<int>("HeadMark", i);
                fid.SheetId = dt.GetFldValue<int>("SheetId", i);
                fid.PicType = dt.GetFldValue<string>("PicType", i);
                fid.SpecialBaseType = (CESEnum_SpecialBaseType)dt.GetFldValue<int>("SpecialBaseType", i);
                w.FillManner.Add(fid);
            }

            // MakeDesc runs only after the loop, so the description covers every item that was
            // added.
            w.FillManner.MakeDesc(true);
        }

        //子表：填充规则-==Request
        //子表：填充规则
        void getBO_FillMannerReq(ref cRuleWebApiReader w)
        {
            // Fills FillMannerReq from the ES_URuleFillRt rows of this rule, keying each item by
            // its destination field id converted to a string.
            BOTable dt = SubTable("ES_URuleFillRt");
            CESType_RuleFillApi_Req fid = null;
            for (int i = 0; i < dt.RecordNum; i++)
            {
                // Here the RuleId is read with GetFldValue<string>, while the other loaders
                // compare GetFldText.
                if (dt.GetFldValue<string>("RuleId", i) != w.RuleId)
                    continue;
                fid = new CESType_RuleFillApi_Req();
                fid.WebApiApiFIdDest = dt.GetFldValue<int>("RtfIdDest", i);
                fid.Expr = dt.GetFldValue<string>("Expr", i);
                fid.WebApiApiTIdDest = dt.GetFldValue<int>("ApiTid", i);
                fid.TabType = (CESEnum_WebApiTabType)dt.GetFldValue<int>("TabType", i);
                fid.WebApiFldName = dt.GetFldValue<string>("FldName", i);
                fid.m_sTabName = dt.GetFldValue<string>("TabName", i);
                fid.BaseType = (CESEnum_BaseType)dt.GetFldValue<int>("BaseType", i);
                // The key is the string form of WebApiApiFIdDest, and the numeric id is passed as
                // well; for field 12 the key is "12".
                w.FillMannerReq.Add(fid.WebApiApiFIdDest.ToString(), fid, fid.WebApiApiFIdDest);
            }
        }

        //SetBO
        protected override void SetBO_()
        {
            //调用主表
            base.SetBO_();
        }

        //BO->dr
        void setBO_toDR(cRuleWebApiReader zfrbo)
        {
            // Loads a rule object into row 0 of the main table and into the subtable rows.
            // ClearValues comes first, so rows left over from an earlier query or rule cannot be
            // saved along with this one.
            ClearValues();
            int rowIdx = 0;
            // The key columns use the overload that takes both the new value and the value as
            // loaded, OldId here. RtId passes the same value for both, so it is written as
            // unchanged.
            MainTable.SetFldValue("RuleId", zfrbo.RuleId, zfrbo.OldId, rowIdx, null);
            MainTable.SetFldValue("RtId", zfrbo.RtId, zfrbo.RtId, rowIdx, null);
            MainTable.SetFldValue("RuleName", zfrbo.RuleName, zfrbo.RuleName_0, rowIdx, null);

            MainTable.SetFldValue("RuleDesc", zfrbo.RuleDesc, rowIdx, false, null);
            MainTable.SetFldValue("RuleType", zfrbo.RuleType, rowIdx, false, null);
            MainTable.SetFldValue("RuleSpec", zfrbo.RuleSpec, rowIdx, false, null);
            MainTable.SetFldValue("AppOrder", zfrbo.AppOrder, rowIdx, false, null);
            MainTable.SetFldValue("Op", zfrbo.Op, rowIdx, false, null);
            MainTable.SetFldValue("FilterCond", zfrbo.FilterCond, rowIdx, false, null);
            MainTable.SetFldValue("DbType", zfrbo.DbType, rowIdx, false, null);
            MainTable.SetFldValue("TIds", zfrbo.WftIds, rowIdx, false, null);
            MainTable.SetFldValue("CreTime", zfrbo.CreTime, rowIdx, false, null);
            MainTable.SetFldValue("CreUId", zfrbo.CreUid, rowIdx, false, null);
            MainTable.SetFldValue("CreUName", zfrbo.CreUName, rowIdx, false, null);
            MainTable.SetFldValue("UpdTime", zfrbo.UpdTime, rowIdx, false, null);
            MainTable.SetFldValue("UpdUId", zfrbo.UpdUid, rowIdx, false, null);
            MainTable.SetFldValue("UpdUName", zfrbo.UpdUName, rowIdx, false, null);
            MainTable.SetFldValue("Ver", zfrbo.Ver, rowIdx, false, null);
            // Bools are stored as 1 or 0. This matches both read rules in getBO_fromDR, because 1
            // passes the not-zero test and the equals-1 test alike.
            MainTable.SetFldValue("UseIsNull", (zfrbo.UseIsNull ? 1 : 0), rowIdx, false, null);
            MainTable.SetFldValue("AppHide", (zfrbo.AppHide ? 1 : 0), rowIdx, false, null);
            MainTable.SetFldValue("AppMenu", (zfrbo.AppMenu ? 1 : 0), rowIdx, false, null);
            MainTable.SetFldValue("AppVBA", (zfrbo.AppVBA ? 1 : 0), rowIdx, false, null);
            MainTable.SetFldValue("RuleRemark", zfrbo.RuleRemark, rowIdx, false, null);
            //以下，规则类型专有属性
            MainTable.SetFldValue("FillFirstOp", (zfrbo.FillManner.FillFirstOp?1:0), rowIdx, false, null);
            MainTable.SetFldValue("UnFilterBeforeClear", (zfrbo.FillManner.UnFilterBeforeClear?1:0), rowIdx, false, null);

            #region Query
            //Wft
            BOTable dt = null;
            // Target-page rows are written only when WftIds is non-empty. Otherwise the subtable
            // stays empty after ClearValues.
            if (!string.IsNullOrEmpty(zfrbo.WftIds))
            {
                dt = SubTable("ES_WftRules");
                string[] ids = zfrbo.WftIds.Split(',');
                for (int i = 0; i < ids.Length; i++)
                {
                    // Each list item is parsed as an int, and row i holds item i. For "3,7" this
                    // gives rows 0 and 1 with TId 3 and 7. An empty or non-numeric item, as in
                    // "3,,7", makes int.Parse throw, and the callers' catch blocks turn that into
                    // a false result.
                    dt.SetFldValue("TId", int.Parse(ids[i]), i);
                    dt.SetFldValue("RuleId", zfrbo.RuleId, i);
                }
            }

            //query
            dt = SubTable("ES_RuleWebApiReader");
            // The One2One detail row also uses the RuleId overload that pairs the new value with
            // OldId.
            dt.SetFldValue("RuleId", zfrbo.RuleId, zfrbo.OldId, rowIdx, null);
            dt.SetFldValue("RttIdDest", zfrbo.FillManner.RttIdDest, rowIdx, false, null);
            dt.SetFldValue("WebApiIdDest", zfrbo.WebApiIdDest, rowIdx, false, null);
            dt.SetFldValue("SDts", zfrbo.Dts, rowIdx, false, null);
            dt.SetFldValue("JoinCond", zfrbo.JoinCond, rowIdx, false, null);
            dt.SetFldValue("InputVars", zfrbo.InputVars, rowIdx, false, null);
            dt.SetFldValue("IsDistinct", (zfrbo.IsDistinct ? 1 : 0), rowIdx, false, null);
            dt.SetFldValue("TopN", zfrbo.TopN, rowIdx, false, null);
            dt.SetFldValue("ExecCondition", zfrbo.ExecCondition, rowIdx, false, null);
            dt.SetFldValue("ExecConSpec", zfrbo.ExecConSpec, rowIdx, false, null);

            dt.SetFldValue("IfClearDataFld", (zfrbo.FillManner.IfClearDataFld ? 1 : 0), rowIdx, false, null);
            dt.SetFldValue("IfDelRow", (zfrbo.FillManner.IfDelRow ? 1 : 0), rowIdx, false, null);
            dt.SetFldValue("FillIfNotMatch", (zfrbo.FillManner.FillIfNotMatch ? 1 : 0), rowIdx, false, null);
            dt.SetFldValue("FillAtTop", (zfrbo.FillManner.FillAtTop ? 1 : 0), rowIdx, false, null);
            dt.SetFldValue("IfReOrder", (zfrbo.FillManner.IfReOrder ? 1 : 0), rowIdx, false, null);

            dt.SetFldValue("DistinctFromSelf", (zfrbo.IsDistinctFromSelf ? 1 : 0), rowIdx, false, null);
            dt.SetFldValue("HInterval", zfrbo.HInterval, rowIdx, false, null);
            dt.SetFldValue("IntervalUnit", (int)zfrbo.IntervalUnit, rowIdx, false, null);

            dt.SetFldValue("StartCondText", zfrbo.StartCondText, rowIdx, false, null);
            dt.SetFldValue("StartCondSpec", zfrbo.StartCondSpec, rowIdx, false, null);
            dt.SetFldValue("StopCondText", zfrbo.StopCondText, rowIdx, false, null);
            dt.SetFldValue("StopCondSpec", zfrbo.StopCondSpec, rowIdx, false, null);
            dt.SetFldValue("StopCondJudgeAt", (int)zfrbo.StopCondJudgeAt, rowIdx, false, null);

            dt.SetFldValue("OrdBySpec", zfrbo.FillManner.DropdownOrdBy, rowIdx, false, null);
            dt.SetFldValue("OrdBy", (int)zfrbo.FillManner.DropdownOrd, rowIdx, false, null);

            dt.SetFldValue("IsNullLock", (zfrbo.IsNullLock ? 1 : 0), rowIdx, false, null);
            dt.SetFldValue("IsUnLock", (zfrbo.IsUnLock ? 1 : 0), rowIdx, false, null);

            dt = SubTable("ES_RuleFill");

            // idx starts at -1 and is raised before each use, so the first fill item lands in row
            // 0 and each later item in the next row.
            int idx = -1;
            foreach (ESRuleQry_FillItem fd in zfrbo.FillManner)
            {
                idx++;
                dt.SetFldValue("RuleId", zfrbo.RuleId, idx, false, null);
                dt.SetFldValue("RtfIdDest", fd.RtfIdDest, idx, false, null);
                dt.SetFldValue("Expr", fd.Expr, idx, false, null);
                // Only RuleId, RtfIdDest, Expr, Op, Ord, Num and Locked are written for each fill
                // item; the view-only columns are left unset.
                dt.SetFldValue("Op", fd.Op, idx, false, null);
                dt.SetFldValue("Ord", (int)fd.Ord, idx, false, null);
                dt.SetFldValue("Num", fd.Num, idx, false, null);
                dt.SetFldValue("Locked", (fd.Locked ? 1 : 0), idx, false, null);
            }

            //关联对象
            if (!string.IsNullOrEmpty(zfrbo.Rela.RelaRtts))
            {
                // The four relation lists are each split on commas and written one id per row,
                // using the same int.Parse rule and position indexing as the target-page rows.
                dt = SubTable("ES_RuleRel_Rtts");
                string[] ids = zfrbo.Rela.RelaRtts.Split(',');
                for (int i = 0; i < ids.Length; i++)
                {
                    dt.SetFldValue("RuleId", zfrbo.RuleId, i);
                    dt.SetFldValue("RttId", int.Parse(ids[i]), i);
                }
            }

            if (!string.IsNullOrEmpty(zfrbo.Rela.RelaRtfs))
            {
                dt = SubTable("ES_RuleRel_Rtfs");
                string[] ids = zfrbo.Rela.RelaRtfs.Split(',');
                for (int i = 0; i < ids.Length; i++)
                {
                    dt.SetFldValue("RuleId", zfrbo.RuleId, i);
                    dt.SetFldValue("RtfId", int.Parse(ids[i]), i);
                }
            }

            if (!string.IsNullOrEmpty(zfrbo.Rela.RelaDataTables))
            {
                dt = SubTable("ES_RuleRel_Dt");
                string[] ids = zfrbo.Rela.RelaDataTables.Split(',');
                for (int i = 0; i < ids.Length; i++)
                {
                    dt.SetFldValue("RuleId", zfrbo.RuleId, i);
                    dt.SetFldValue("DtId", int.Parse(ids[i]), i);
                }
            }

            if (!string.IsNullOrEmpty(zfrbo.Rela.RelaDataFields))
            {
                dt = SubTable("ES_RuleRel_DtFld");
                string[] ids = zfrbo.Rela.RelaDataFields.Split(',');
                for (int i = 0; i < ids.Length; i++)
                {
                    dt.SetFldValue("RuleId", zfrbo.RuleId, i);
                    dt.SetFldValue("FldId", int.Parse(ids[i]), i);
                }
            }
            #endregion Query

            #region WebApi

            // Request-fill items are written by position using Item(i), and only their destination
            // field id and expression are stored.
            dt = SubTable("ES_URuleFillRt");
            CESType_RuleFillApi_Req rfa = null;

            for (int i = 0; i < zfrbo.FillMannerReq.Count; i++)
            {
                rfa = zfrbo.FillMannerReq.Item(i);
                // Every request row repeats the rule key through the overload with the new value
                // and OldId, like the main and detail rows.
                dt.SetFldValue("RuleId", zfrbo.RuleId, zfrbo.OldId, i, null);
                dt.SetFldValue("RtfIdDest", rfa.WebApiApiFIdDest, i, false, null);
                dt.SetFldValue("Expr", rfa.Expr, i, false, null);
            }
            #endregion WebApi
        }

        #endregion SQL/BO convert

        //--------------Methods

        #region add&update

        /// <summary>
        /// 增加一个规则
        /// </summary>
        /// <param name="x"></param>
        /// <param name="dba"></param>
        /// <returns></returns>
        public bool Add(ref cRuleWebApiReader x, IDBAccessor dba = null)
        {
            // Inserts a new rule. It validates the object, loads the target Web API, generates the
            // specs, fills the buffers and inserts everything in one transaction, refreshing the
            // object from the database on success. It returns false and records the error on any
            // failure.
            bool bok = false;

            try
            {
                // When the caller passes an accessor, this repository joins that accessor's
                // transaction instead of working on its own.
                if (dba != null)
                    JoinTrans(dba);

                // Errors left over from an earlier call are reset, so that the HasError checks
                // below only see errors raised by this save.
                x.ErrInfo.Reset();

                //GenSpec_，先检测类型属性的值
                cRuleBase rb = x;
                // A ref parameter needs a variable of exactly the declared type, so the rule is
                // passed through the cRuleBase local rb.
                PrepareSave_(ref rb);

                #region 获取Dest的网页结构（决定参数和响应中有哪些列）、响应表，Clone临时参数表，以辅助查询结构

                // The target Web API and its response tables are loaded through a separate
                // repository connected to st. If GetOne yields null, reading ResponseTabs throws,
                // and the catch below returns false.
                ESWebApiRepo wRepo = new ESWebApiRepo();
                wRepo.Connect(st);
                // ResponseTabs is read right after this line, so the target Web API must be loaded
                // before the specs are generated.
                x.WebApiDest = wRepo.GetOne(x.WebApiIdDest, true);

                //将参数和响应的对象列合并进来。不过参数列由用户保证是对应的（最后的临时参数表会根据实际的查询结构生成）
                x.Dts_Resp = x.Dts;
                // Dts_Resp starts as a copy of Dts, and each response table name is then passed to
                // Pubfunc.f_appItemToList with a comma separator. Strings are immutable, so
                // changing Dts_Resp through ref leaves Dts untouched.
                foreach (ESWebApiTab tab in x.WebApiDest.ResponseTabs)
                    Pubfunc.f_appItemToList(tab.TabName, ref x.Dts_Resp, ",", false);

                // GenSpec_ reports problems through the object's ErrInfo rather than through its
                // return value, so the error check must follow straight after the call.
                x.RuleSpec = x.GenSpec_(m_oConnState);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                //# 可能导致执行规则的条件
                if (!string.IsNullOrEmpty(x.ExecCondition))
                {
                    // The execution, start and stop specs are regenerated only when their
                    // condition text is set. With empty text, the spec keeps whatever value the
                    // object already held.
                    x.ExecConSpec = x.GenExecConSpec_(m_oConnState);
                    if (x.ErrInfo.HasError())
                    {
                        SetErr(x.ErrInfo);
                        return false;
                    }
                }

                if (!string.IsNullOrEmpty(x.StartCondText))
                {
                    x.StartCondSpec = x.GenStartCondSpec_(m_oConnState);
                    if (x.ErrInfo.HasError())
                    {
                        SetErr(x.ErrInfo);
                        return false;
                    }
                }

                if (!string.IsNullOrEmpty(x.StopCondText))
                {
                    x.StopCondSpec = x.GenStopCondSpec_(m_oConnState);
                    if (x.ErrInfo.HasError())
                    {
                        SetErr(x.ErrInfo);
                        return false;
                    }
                }

                #endregion


                //修改。主要是FillManner的desc
                setBO_toDR(x);

                // The buffers were filled before BeginTrans, so spec generation and value copying
                // happen outside the transaction, and only the insert and the log entry run inside
                // it.
                BeginTrans(ref bok);
                // This calls the base Add(bool); returning false here still passes through
                // finally, where EndTrans receives bok.
                if (!Add(false))
                    return false;

                // A fixed error and message number pair is passed to GetErrMsg and LogAction, with
                // the rule name inserted into the message.
                int errNum = 85907;
                int msgNum = 85908;
                LogAction(errNum, GetErrMsg(msgNum, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

                // The object is refreshed from the database only when the commit succeeds, so a
                // failed save leaves it exactly as the caller sent it.
                bool ret = CommitTrans(ref bok);
                if (ret)
                    x.RefreshByDB_();

                return ret;
            }
            catch (Exception ee_)
            {
                // Any exception, including a parse failure inside setBO_toDR, is recorded through
                // SetErr and turned into a false result.
                SetErr("Error in cRuleWebApiReader.Add: " + ee_.Message);
                return false;
            }
            finally
            {
                // EndTrans runs on every exit path, including the early returns made before
                // BeginTrans, with whatever value bok holds at that point.
                EndTrans(bok);
            }
        }

        #endregion add&update

        #region queryEdit

        /// <summary>
        /// 如果取不到返回null
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public cRuleWebApiReader GetOne(string id, bool getDestWebApi = false)
        {
            // Loads one rule by RuleId. It returns null when the base GetOne fails, and the clear
            // step stops filters from an earlier query from narrowing this one.
            ClearValuesAndFilter();
            MainTable.SetFilter("RuleId", id);
            //得到规则信息
            if (!GetOne(false))
            {
                return null;
            }
            // getBO_fromDR reads row 0 along with the subtable rows that the base GetOne loaded.
            cRuleWebApiReader fr = getBO_fromDR();

            if (getDestWebApi)
            {
                // The target Web API is loaded only on request, through a repository connected to
                // m_oConnState.
                ESWebApiRepo wRepo = new ESWebApiRepo();
                wRepo.Connect(m_oConnState);
                fr.WebApiDest = wRepo.GetOne(fr.WebApiIdDest, true);
            }

            return fr;
        }

        /// <summary>
        /// Loads one rule by its alternate key, the rule name within an RtId. It returns null when
        /// nothing matches, and it never loads the target Web API.
        /// </summary>
        public cRuleWebApiReader GetOne(string name, string rtId)
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("RuleName", name);
            MainTable.SetFilter("RtId", rtId);
            //得到规则信息
            if (!GetOne(false))
                return null;

            return getBO_fromDR();
        }

        /// <summary>
        /// Fills the buffers from the object and asks the main table whether row 0 breaks a unique
        /// key. On failure, msg receives the table's error description. Because setBO_toDR clears
        /// the buffers first, any rows loaded earlier are discarded.
        /// </summary>
        public bool CheckUnique(cRuleWebApiReader x, ref string msg)
        {
            try
            {
                ClearErr();
                setBO_toDR(x);
                
                bool bok = MainTable.CheckUnique(0, false);
                if (!bok)
                {
                    SetErr(MainTable.ErrInfo);
                    msg = MainTable.ErrDescription;
                }
                return bok;
            }
            catch (Exception ee_)
            {
                SetErr("Error in cRuleWebApiReaderRepo.CheckUnique:" + ee_.Message);
                return false;
            }
        }

        #endregion queryEdit

        #region Delete

        /// <summary>
        /// 删除规则，根据RuleId
        /// </summary>
        /// <param name="ruleId"></param>
        /// <returns></returns>
        public bool Delete(string ruleId)
        {
            // Deletes one rule by RuleId in its own transaction; the cascade declared in Init_
            // removes its subtable rows along with it. Unlike Add and Update, it cannot join a
            // caller's transaction.
            bool bok = false;

            try
            {
                ClearValuesAndFilter();
                MainTable.SetFilter("RuleId", ruleId);

                BeginTrans(ref bok);
                // This calls the base Delete(bool) on the filtered main table; a false result
                // returns early, and EndTrans in finally receives bok.
                if (!Delete(true))
                    return false;

                #region 写入日志
                // The log entry uses its own error and message number pair, with the rule id
                // placed in the message.
                int errNum = 85909;
                int msgNum = 85910;
                LogAction(errNum, GetErrMsg(msgNum, ruleId), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                #endregion

                bool ret = CommitTrans(ref bok);
                return ret;
            }
            catch (Exception ee_)
            {
                SetErr("Error in cRuleWebApiReader.Delete: " + ee_.Message);
                return false;
            }
            finally
            {
                EndTrans(bok);
            }
        }

        #endregion Delete

        #region Update

        /// <summary>
        /// 修改，根据BO的Id属性
        /// </summary>
        /// <param name="x"></param>
        /// <param name="dba"></param>
        /// <param name="replaceDtName"></param>
        /// <param name="replaceFldNames"></param>
        /// <returns></returns>
        public bool Update(ref cRuleWebApiReader x, IDBAccessor dba = null, string replaceDtName = "", string replaceFldNames = "")
        {
            // Saves changes to an existing rule. It works like Add, except that all four specs are
            // always regenerated and that replaceDtName and replaceFldNames are passed on to each
            // generator.
            bool bok = false;

            try
            {
                // A given accessor is joined exactly as in Add, so RefreshSpec_ can run this
                // without one and let each rule use its own transaction.
                if (dba != null)
                    JoinTrans(dba);

                x.ErrInfo.Reset();

                //首先检测属性的Valid性质，一般各个类可能存在定制属性。比如cRuleQuery的Dts属性不能为空
                cRuleBase rb = x;
                // Validation again goes through a cRuleBase local, because the ref argument must
                // match the parameter type exactly.
                PrepareSave_(ref rb);


                #region 获取Dest的网页结构（决定参数和响应中有哪些列）、响应表，Clone临时参数表，以辅助查询结构

                // The target Web API is reloaded and Dts_Resp rebuilt in the same way as in Add,
                // before any spec is generated.
                ESWebApiRepo wRepo = new ESWebApiRepo();
                wRepo.Connect(st);
                x.WebApiDest = wRepo.GetOne(x.WebApiIdDest, true);

                //将参数和响应的对象列合并进来。不过参数列由用户保证是对应的（最后的临时参数表会根据实际的查询结构生成）
                x.Dts_Resp = x.Dts;
                foreach (ESWebApiTab tab in x.WebApiDest.ResponseTabs)
                    Pubfunc.f_appItemToList(tab.TabName, ref x.Dts_Resp, ",", false);

                // The replace arguments are handed to every spec generator, which lets
                // RefreshSpec_ regenerate stored specs after a table or field rename.
                x.RuleSpec = x.GenSpec_(m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }


                // Unlike Add, there is no empty-text test here, so each generator runs even when
                // its condition text is empty.
                x.ExecConSpec = x.GenExecConSpec_(m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                x.StartCondSpec = x.GenStartCondSpec_(m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                x.StopCondSpec = x.GenStopCondSpec_(m_oConnState, replaceDtName, replaceFldNames);
                if (x.ErrInfo.HasError())
                {
                    SetErr(x.ErrInfo);
                    return false;
                }

                #endregion

                //修改变更表
                setBO_toDR(x);

                BeginTrans(ref bok);
                // This calls the base Update(bool), which writes the buffered row together with
                // its subtable rows.
                if (!Update(false))
                    return false;

                #region 写入日志
                int errNum = 85911;
                int msgNum = 85912;
                LogAction(errNum, GetErrMsg(msgNum, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                #endregion

                bool ret = CommitTrans(ref bok);
                // As in Add, the object is refreshed from the database only after a successful
                // commit.
                if (ret)
                    x.RefreshByDB_();

                return ret;
            }
            catch (Exception ee_)
            {
                SetErr("Error in cRuleWebApiReader.Update: " + ee_.Message);
                return false;
            }
            finally
            {
                EndTrans(bok);
            }
        }

        #endregion Update

        #region refreshSpec

        /// <summary>
        /// Regenerates and saves the specs of the listed Web-API reader rules. An empty list
        /// returns true, and the first rule that fails to update stops the loop with false.
        /// </summary>
        internal bool RefreshSpec_(string ruleIds, string replaceDtName = "", string replaceFldNames = "")
        {
            if (string.IsNullOrEmpty(ruleIds))
                return true;

            //1)根据ruleIds获取规则
            //2)生成


            try
            {
                ClearValuesAndFilter();
                // The id list is split on commas to build an "in" filter. For "R1,R2,R3", R1 opens
                // the filter and R2 and R3 are then added to it.
                string[] rs = ruleIds.Split(',');
                //先设置or
                MainTable.SetFilter("RuleId", rs[0], "in");
                for (int i = 1; i < rs.Length; i++)
                    MainTable.AddValue2Filter("RuleId", rs[i]);

                //然后是设置其他条件
                MainTable.SetFilter("RuleType", (int)Enum_RuleType.eRuleWebApiReader);
                // Ids that belong to other rule types are dropped by the RuleType filter, so they
                // are quietly skipped rather than reported.
                if (!GetList(true))
                    return false;

                cRuleWebApiReader fr = null;
                // All rows become objects before any update runs, because Update calls setBO_toDR,
                // and its ClearValues would wipe the main-table rows that are still being read.
                List<cRuleWebApiReader> rfqs = new List<cRuleWebApiReader>();
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    fr = getBO_fromDR(i);
                    rfqs.Add(fr);
                }

                //批量执行修改
                for (int i = 0; i < rfqs.Count; i++)
                {
                    fr = rfqs[i];
                    // Each rule goes through its own BeginTrans and CommitTrans pair, so a failure
                    // stops the loop without undoing the rules already updated.
                    if (!Update(ref fr, null, replaceDtName, replaceFldNames))
                        return false;
                }

                return true;
            }
            catch (Exception ee_)
            {
                SetErr("Error in cRuleWebApiReader.RefreshSpec_: " + ee_.Message);
                return false;
            }
        }

        #endregion

        #region #other

        /// <summary>
        /// 以只读方式获得一个列表
        /// </summary>
        /// <param name="ruleIds">指定某些规则</param>
        /// <param name="containDisabled">是否包含被临时停用的</param>
        /// <returns></returns>
        public cRuleWebApiReaders GetList(string ruleIds = "", bool containDisabled = false)
        {
            // Returns the rules as a collection, optionally limited to a comma list of ids. Rules
            // whose Op matches the disabled value are left out unless containDisabled is true.
            // Failure returns null.
            try
            {
                ClearValuesAndFilter();
                // The comma-separated ids become a single "in" filter through SetFilterIn.
                if (!string.IsNullOrEmpty(ruleIds))
                    MainTable.SetFilterIn("RuleId", ruleIds, false, ',');

                // Op is a string column, so the disabled enum value is converted to its number as
                // text and excluded with "not like".
                if (!containDisabled)
                    MainTable.SetFilter("Op", ((int)Enum_esRuleOp.eDisabled).ToString(), "not like");

                if (!GetList(true))
                    return null;

                // Each main row is turned into an object along with its own subtable rows. When
                // nothing matches, an empty collection is returned rather than null.
                cRuleWebApiReaders rfqs = new cRuleWebApiReaders();
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    rfqs.Add(getBO_fromDR(i));
                }

                return rfqs;
            }
            catch (Exception ee_)
            {
                SetErr("Error in cRuleWebApiReader.GetList:" + ee_.Message);
                return null;
            }
        }

        /// <summary>
        /// 得到引用指定WebApi的规则
        /// 查得子表
        /// </summary>
        /// <param name="webApiId"></param>
        /// <returns></returns>
        internal cRuleWebApiReaders GetRefRules(int webApiId)
        {
            // Finds every rule whose detail row points at the given Web API, disabled ones
            // included, since no Op filter is set. It returns null on failure.
            try
            {
                ClearValuesAndFilter();
                // The filter is placed on the detail subtable rather than the main table, because
                // the copy of WebApiIdDest that setBO_toDR writes is kept there.
                BOTable rrq = SubTable("ES_RuleWebApiReader");
                rrq.SetFilter("WebApiIdDest", webApiId);
                // The base GetList loads the main rows that match, and getBO_fromDR then reads
                // them along with their subtables.
                if (!GetList(false))
                    return null;
                cRuleWebApiReaders ret = new cRuleWebApiReaders();
                for (int i = 0; i < MainTable.RecordNum; i++)
                    ret.Add(getBO_fromDR(i));

                return ret;
            }
            catch (Exception ee_)
            {
                SetErr("Error in cRuleWebApiReader.GetRefRules:" + ee_.Message);
                return null;
            }
        }

        #region 从文件导入

        /// <summary>
        /// node的值一定合法，xml已经验证过了
        /// 从XML中导入一个对象
        /// </summary>
        /// <param name="node"></param>
        /// <param name="rtId"></param>
        /// <param name="ruleId"></param>
        /// <returns></returns>
        internal cRuleBase FromXE(System.Xml.XmlElement node, string rtId, string ruleId = "")
        {
            //RuleWebApiReader
            //获得参数
            ESWebApis webApis = null;//API列表
            // Imports one rule from an XML element and saves it. With a ruleId, the stored rule is
            // loaded and overwritten; otherwise a new rule is built for rtId. Target names in the
            // XML are resolved to ids, and null is returned when a lookup or the save fails.
            ESWebApiRepo ra = new ESWebApiRepo();
            ra.Connect(st);
            CESType_FilterWebApi filter = new CESType_FilterWebApi();
            // All Web APIs are loaded once with an empty filter, so that both the target name and
            // each request field can be resolved against the same list.
            webApis = ra.GetAll(filter, true);

            cRuleWebApiReader fr = new cRuleWebApiReader();
            fr.RtId = rtId;
            if (!string.IsNullOrEmpty(ruleId))
            {
                // With a ruleId, the fresh object is replaced by the stored rule, so its RtId
                // comes from the database and the rtId argument is not applied to it.
                fr = GetOne(ruleId);
                if (fr == null) 
                    return null;
            }

            // Each attribute is read with a default, "" for text and 0 for numbers, so a missing
            // attribute clears that property rather than keeping the stored value.
            fr.RuleName = Pubfunc.getNodeAttr(node, "RuleName", "");
            fr.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(node, "RuleType", 0);
            fr.FilterCond = Pubfunc.getNodeAttr(node, "FilterCond", "");
            fr.Op = Pubfunc.getNodeAttr(node, "Op", "");
            fr.AppOrder = Pubfunc.getNodeAttr(node, "AppOrder", 0);
            // The attribute names here differ from the column names: DBType feeds DbType, DTs
            // feeds Dts and hInterval feeds HInterval.
            fr.DbType = (CLDBCommon.DBMSTypes)Pubfunc.getNodeAttr(node, "DBType", 0);
            fr.JoinCond = Pubfunc.getNodeAttr(node, "JoinCond", "");
            fr.Dts = Pubfunc.getNodeAttr(node, "DTs", "");
            fr.InputVars = Pubfunc.getNodeAttr(node, "InputVars", "");
            fr.IsDistinct = Pubfunc.getNodeAttr(node, "IsDistinct", 0) != 0;
            fr.TopN = Pubfunc.getNodeAttr(node, "TopN", 0);

            fr.AppHide = Pubfunc.getNodeAttr(node, "AppHide", 0) != 0;
            fr.AppMenu = Pubfunc.getNodeAttr(node, "AppMenu", 0) != 0;

            fr.AppVBA = Pubfunc.getNodeAttr(node, "AppVBA", 0) != 0;
            fr.ExecCondition = Pubfunc.getNodeAttr(node, "ExecCondition", "");
            fr.UseIsNull = Pubfunc.getNodeAttr(node, "UseIsNull", 0) != 0;
            fr.IsDistinctFromSelf = Pubfunc.getNodeAttr(node, "IsDistinctFromSelf", 0) != 0;
            fr.HInterval = Pubfunc.getNodeAttr(node, "hInterval", 0);
            fr.StartCondText = Pubfunc.getNodeAttr(node, "StartCondText", "");
            fr.IntervalUnit = (CESEnum_TimeUnit)Pubfunc.getNodeAttr(node, "IntervalUnit", 0);

            fr.StopCondText = Pubfunc.getNodeAttr(node, "StopCondText", "");
            fr.StopCondJudgeAt = (CESEnum_RuleQryStopCondJudgeAt)Pubfunc.getNodeAttr(node, "StopCondJudgeAt", 0);
            // IsDistinct was already read above, and this second read sets it to the same value
            // again.
            fr.IsDistinct = Pubfunc.getNodeAttr(node, "IsDistinct", 0) != 0;

            fr.IsNullLock = Pubfunc.getNodeAttr(node, "IsNullLock", 0) != 0;
            fr.IsUnLock = Pubfunc.getNodeAttr(node, "IsUnLock", 0) != 0;

            //规则备注
            fr.RuleRemark = Pubfunc.getNodeAttr(node, "RuleRemark", "");

            //api网页，转换为ID
            fr.WebApiNameDest = Pubfunc.getNodeAttr(node, "WebApiNameDest", "");
            // The target Web API is stored by id, so the name from the XML is resolved against the
            // list loaded at the start.
            fr.WebApiIdDest = webApis.Item(fr.WebApiNameDest).Id;

            //填充类型，转换为Id

            //Manners
            System.Xml.XmlElement xe = (System.Xml.XmlElement)node.SelectSingleNode("Manners");
            // The Manners child holds the destination table name, the fill flags and one child
            // element per fill item.
            fr.FillManner.DtNameDest = Pubfunc.getNodeAttr(xe, "DtNameDest", "");

            //根据Dest设置查找是否存在
            ESRtTableRepo rr = new ESRtTableRepo();
            rr.Connect(m_oDba);
            // The destination table is looked up by name within rtId, using a repository connected
            // to m_oDba. If it is not found, its error is copied and null is returned before
            // anything is saved.
            ESRtTable rt = rr.GetBO_onRtIdRttName(rtId, fr.FillManner.DtNameDest);
            if (rt == null)
            {
                SetErr(rr.ErrInfo);
                return null;
            }

            // The table's id, not its name, is what the rule stores as RttIdDest.
            fr.FillManner.RttIdDest = rt.Id;

            //----项目
            fr.FillManner.IfClearDataFld = Pubfunc.getNodeAttr(xe, "IfClearDataFld", 0) != 0;
            fr.FillManner.IfDelRow = Pubfunc.getNodeAttr(xe, "IfDelRow", 0) != 0;
            fr.FillManner.FillIfNotMatch = Pubfunc.getNodeAttr(xe, "FillIfNotMatch", 0) != 0;
            fr.FillManner.FillAtTop = Pubfunc.getNodeAttr(xe, "FillAtTop", 0) != 0;
            fr.FillManner.IfReOrder = Pubfunc.getNodeAttr(xe, "IfReOrder", 0) != 0;
            fr.FillManner.DestTabStyle = (CESEnum_TabStyle)Pubfunc.getNodeAttr(xe, "DestTabStyle", 0);
            fr.FillManner.DropdownOrdBy = Pubfunc.getNodeAttr(xe, "OrdBySpec", "");
            fr.FillManner.DropdownOrd = (CESEnum_OrdType)Pubfunc.getNodeAttr(xe, "OrdBy", 0);
            fr.FillManner.FillFirstOp = Pubfunc.getNodeAttr(xe, "FillFirstOp", 0) != 0;
            fr.FillManner.UnFilterBeforeClear = Pubfunc.getNodeAttr(xe, "UnFilterBeforeClear", 0) != 0;


            //填充清空一下
            fr.FillManner.Clear();
            ESRtField rf = null;
            // The fill items are emptied just before this loop, so a rule loaded by GetOne keeps
            // none of its old items and gets only those in the XML.
            foreach (System.Xml.XmlElement e in xe.ChildNodes)
            {
                //字段不存在时跳过
                if (!rt.Fields.ContainsKey(Pubfunc.getNodeAttr(e, "FldName", "")))
                {
                    continue;
                }

                // An item is kept only if its FldName exists in the destination table with a
                // non-zero id; the rest are skipped without an error.
                rf = rt.Fields.Item(Pubfunc.getNodeAttr(e, "FldName", ""));
                if (rf == null || rf.Id == 0)
                    continue;


                // The field id, name and base type come from the destination table's field, while
                // the expression, operator, order, number, lock flag and HeadMark come from the
                // XML.
                fr.FillManner.Add(rf.Id, rf.Name,
                    Pubfunc.getNodeAttr(e, "expr", ""),
                    (Enum_RuleFillOp)Pubfunc.getNodeAttr(e, "Op", 0),
                    (CESEnum_OrdType)Pubfunc.getNodeAttr(e, "ord", 0),
                    Pubfunc.getNodeAttr(e, "num", 0),
                    Pubfunc.getNodeAttr(e, "locked", 0) != 0,

                    rf.BaseType,
                    Pubfunc.getNodeAttr(e, "HeadMark", 0)
                    );
            }

            // The description is built once, after all accepted items have been added.
            fr.FillManner.MakeDesc(true);

            //---填充规则Req部分
            xe = (System.Xml.XmlElement)node.SelectSingleNode("MannersReq");

            //WebApiApiFIdDest
            //expr
            string fldName = "";

            //先清除以前的
            fr.FillMannerReq.Clear();
            // bt starts as the string base type and is passed by ref to GetApiFId for each request
            // field.
            CESEnum_BaseType bt = CESEnum_BaseType.esBaseTypeString;
            foreach (System.Xml.XmlElement e in xe.ChildNodes)
            {
                fldName = Pubfunc.getNodeAttr(e, "FldName", "");

                // Each request field is resolved by Web API id, table name and field name to a
                // field id, with bt receiving that field's base type.
                int fid = webApis.GetApiFId(fr.WebApiIdDest, Pubfunc.getNodeAttr(e, "TabName", ""), fldName, ref bt);
                // A zero id means the field was not found, and that element is skipped.
                if (fid == 0)
                    continue;

                fr.FillMannerReq.Add(fid, fldName,
                    Pubfunc.getNodeAttr(e, "expr", ""), bt);
            }
            fr.FillMannerReq.MakeDesc();

            // Descriptions are rebuilt for the request items and then for the whole rule before it
            // is saved.
            fr.MakeDesc();

            //保存Add()或Update()
            bool bok = false;
            // ExistsInDB is true only for a rule loaded through GetOne, so an XML rule with an
            // existing id is updated and any other is inserted.
            if (fr.ExistsInDB)
                bok = Update(ref fr);
            else
                bok = Add(ref fr);

            // Add and Update have already recorded the error, so a failed save only needs to
            // return null here.
            if (!bok)
                return null;

            return fr;
        }

        #endregion

        #endregion #other
    }

}
