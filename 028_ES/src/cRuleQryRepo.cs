/*
 * Maps cRuleQry objects to and from a main table ES_Rules, read through the view ES_v_RuleQry.
 * Related rows live in a one-to-one ES_RuleQry table and in one-to-many fill, workflow and
 * relation tables, all keyed by RuleId. The constructor runs Init_ to declare that schema; _GetBO
 * turns a loaded main row and its matching sub-rows into an object, and _SetBO stages an object
 * back into the tables for base Add, Update or CheckUnique. Add and Update rebuild the object's
 * spec strings, then stage, persist, log and commit in a transaction that may join a caller's
 * accessor. Lookups, staging and helper queries share the same table buffers, so each query first
 * clears values and filters. ConvertAttchFldToRule builds in-memory rules from attached fields and
 * can write them to a local database through Push2Local.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;

/// <summary>
/// Its untyped GetBO_ and SetBO_ hooks throw NotSupportedException, so every read and write goes
/// through the typed _GetBO and _SetBO below.
/// </summary>
public class cRuleQryRepo:BOSet
{
    /// <summary>
    /// Runs from the constructor, and again from ConvertAttchFldToRule after ClearSubTables before
    /// each local push. Main fields given the trailing true argument with CESEnum_SysId.none are
    /// never written into the main table by _SetBO: spec fields such as RttIdDest or TopN go
    /// through the ES_RuleQry sub-table, and DtName and Style are only read. The alternate key on
    /// RtId plus RuleName makes a name unique within one RtId. CheckUnique tests that key, and the
    /// second GetOne overload looks a rule up by the same pair.
    /// </summary>
    protected override void Init_()
    {
        // Main records live in ES_Rules and are read through ES_v_RuleQry; Push2Local later writes
        // the main buffer to both of these names.
        base.SetMainTable("ES_Rules", "ES_v_RuleQry", "", "", "RtId,AppOrder", "");
        //main records
        base.AddFldInMain("RuleId", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        // RtId groups rules: Add numbers AppOrder per RtId, GetAll can filter on a list of RtIds,
        // and DeleteOnRtId removes every rule of one RtId.
        base.AddFldInMain("RtId", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false);
        base.AddFldInMain("RuleName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_Rules_RuleName), "", 100, false);
        base.AddFldInMain("RuleDesc", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // RuleType is stored as an int and cast to Enum_RuleType without a range check; GetAll and
        // RefreshSpec_ filter on its integer codes.
        base.AddFldInMain("RuleType", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInMain("RuleSpec", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        base.AddFldInMain("AppOrder", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // Op holds a comma-separated list of operation codes. GetAll matches it with "like", and
        // drops rules whose list contains the disabled code unless the filter asks for them.
        base.AddFldInMain("Op", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
        base.AddFldInMain("FilterCond", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        base.AddFldInMain("DbType", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        // TIds is read into WftIds, but SetWftIndoAndName always replaces that value with ids
        // rebuilt from the ES_WftRules rows. The stored text therefore never survives _GetBO,
        // while _SetBO still writes it.
        base.AddFldInMain("TIds", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        base.AddFldInMain("CreTime", CLDBCommon.ESDataTypes.esDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInMain("CreUId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInMain("CreUName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        base.AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.esDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        // Ver goes up by one on every Update, and in Add when the rule already carries a RuleId.
        base.AddFldInMain("Ver", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInMain("UseIsNull", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // Read back with != 0, so any nonzero stored value becomes true; _SetBO writes it as 0 or
        // 1.
        base.AddFldInMain("NotAddRcIdRel", CLDBCommon.ESDataTypes.esInt, "");
        base.AddFldInMain("RuleRemark", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
        //sql records
        base.AddFldInMain("FillFirstOp", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // FillFirstOp and UnFilterBeforeClear belong to FillManner, yet they are stored on the
        // main row and not in ES_RuleQry.
        base.AddFldInMain("UnFilterBeforeClear", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        //spec records
        base.AddFldInMain("RttIdDest", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        // Mapped to the object's Dts property, and written back as SDts of the ES_RuleQry row.
        base.AddFldInMain("SDts", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);//引用到的表、字段
        base.AddFldInMain("JoinCond", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("SortFlds", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("InputVars", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("IsDistinct", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("TopN", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        // AppHide, AppMenu and AppVBA are plain main-table flags. _SetBO writes them as 0 or 1,
        // and _GetBO reads them back with == 1.
        base.AddFldInMain("AppHide", CLDBCommon.ESDataTypes.esInt, "");
        base.AddFldInMain("AppMenu", CLDBCommon.ESDataTypes.esInt, "");
        base.AddFldInMain("AppVBA", CLDBCommon.ESDataTypes.esInt, "");
        base.AddFldInMain("ExecCondition", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("ExecConSpec", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("IfClearDataFld", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("IfDelRow", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("FillIfNotMatch", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("FillAtTop", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("IfReOrder", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        // DtName and Style feed FillManner.DtNameDest and DestTabStyle in _GetBO. _SetBO writes
        // neither of them, and Push2Local sets Style itself for the local copy.
        base.AddFldInMain("DtName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("Style", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("DistinctFromSelf", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("HInterval", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("IntervalUnit", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("StartCondText", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("StartCondSpec", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("StopCondText", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("StopCondSpec", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("StopCondJudgeAt", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("CaxDocType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("CaxDts", CLDBCommon.ESDataTypes.esString, "", "", 500, false, CESEnum_SysId.none, true);
        base.AddFldInMain("CaxDtNames", CLDBCommon.ESDataTypes.esString, "", "", 500, false, CESEnum_SysId.none, true);
        base.AddFldInMain("OptimizedManualSelection", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("Optimized", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        // OrdBySpec and OrdBy load into FillManner.DropdownOrdBy and DropdownOrd, not onto the
        // rule itself.
        base.AddFldInMain("OrdBySpec", CLDBCommon.ESDataTypes.esString, "", "", 3000, false, CESEnum_SysId.none, true);
        base.AddFldInMain("OrdBy", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("PageSize", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("IsNullLock", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInMain("IsUnLock", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);


        //Ak
        base.MainTable.AddAk("RtId,RuleName", 0);

        //ES_RuleQry
        base.AddSubTable("ES_RuleQry", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
        // ES_RuleQry is declared One2One, and _SetBO writes a single row for it at index 0,
        // carrying the same spec fields the main view exposes.
        base.AddFldInSub("ES_RuleQry", "RuleId", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        base.AddFldInSub("ES_RuleQry", "RttIdDest", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "SDts", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        base.AddFldInSub("ES_RuleQry", "JoinCond", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
        base.AddFldInSub("ES_RuleQry", "SortFlds", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
        base.AddFldInSub("ES_RuleQry", "InputVars", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        base.AddFldInSub("ES_RuleQry", "IsDistinct", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "TopN", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "ExecCondition", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        base.AddFldInSub("ES_RuleQry", "ExecConSpec", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        base.AddFldInSub("ES_RuleQry", "IfClearDataFld", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "IfDelRow", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "FillIfNotMatch", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "FillAtTop", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "IfReOrder", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "DistinctFromSelf", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "HInterval", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "IntervalUnit", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "StartCondText", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        base.AddFldInSub("ES_RuleQry", "StartCondSpec", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        base.AddFldInSub("ES_RuleQry", "StopCondText", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        base.AddFldInSub("ES_RuleQry", "StopCondSpec", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        base.AddFldInSub("ES_RuleQry", "StopCondJudgeAt", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "CaxDocType", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "CaxDts", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        base.AddFldInSub("ES_RuleQry", "CaxDtNames", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        base.AddFldInSub("ES_RuleQry", "OptimizedManualSelection", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "Optimized", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "OrdBySpec", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 3000);
        base.AddFldInSub("ES_RuleQry", "OrdBy", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "PageSize", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "IsNullLock", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "IsUnLock", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleQry", "UpdTime", CLDBCommon.ESDataTypes.esDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // Deleting a rule cascades into ES_RuleQry; each child table below declares the same
        // cascade foreign key on RuleId.
        base.AddFk("ES_RuleQry", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //ES_RuleFill
        base.AddSubTable("ES_RuleFill", "ES_v_RuleFill", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "Num");
        // Fill rows come through ES_v_RuleFill. The fields flagged with the trailing true, FldName
        // through SpecialBaseType, are read by SetFillManner, are never written by _SetBO, and are
        // filled by hand in Push2Local.
        base.AddFldInSub("ES_RuleFill", "RuleId", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        base.AddFldInSub("ES_RuleFill", "RtfIdDest", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        base.AddFldInSub("ES_RuleFill", "Expr", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 5000);
        base.AddFldInSub("ES_RuleFill", "Op", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleFill", "Ord", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleFill", "Num", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleFill", "Locked", CLDBCommon.ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleFill", "UpdTime", CLDBCommon.ESDataTypes.esDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        base.AddFldInSub("ES_RuleFill", "FldName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInSub("ES_RuleFill", "BaseType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInSub("ES_RuleFill", "HeadMark", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInSub("ES_RuleFill", "SheetId", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInSub("ES_RuleFill", "PicType", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInSub("ES_RuleFill", "SpecialBaseType", CLDBCommon.ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFk("ES_RuleFill", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //ES_WftRules
        base.AddSubTable("ES_WftRules", "ES_v_WftRules", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        // Workflow links hold one row per TId; TName comes only from the view and feeds WftNames.
        base.AddFldInSub("ES_WftRules", "RuleId", CLDBCommon.ESDataTypes.esString, "", "");
        base.AddFldInSub("ES_WftRules", "TId", CLDBCommon.ESDataTypes.esInt, "", "");
        base.AddFldInSub("ES_WftRules", "TName", CLDBCommon.ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        base.AddFldInSub("ES_WftRules", "UpdTime", CLDBCommon.ESDataTypes.esDate, "", "");
        base.AddFk("ES_WftRules", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //ES_RuleRel_Dt
        base.AddSubTable("ES_RuleRel_Dt", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        // The four relation tables hold one row per referenced data table, field, rtt or rtf id.
        // _SetBO fills them from the comma lists in x.Rela, and no read path in this class loads
        // them back into an object.
        base.AddFldInSub("ES_RuleRel_Dt", "RuleId", CLDBCommon.ESDataTypes.esString, "", "", 20);
        base.AddFldInSub("ES_RuleRel_Dt", "DtId", CLDBCommon.ESDataTypes.esInt, "", "");
        base.AddFldInSub("ES_RuleRel_Dt", "UpdTime", CLDBCommon.ESDataTypes.esDate, "", "");
        base.AddFk("ES_RuleRel_Dt", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //ES_RuleRel_DtFld
        base.AddSubTable("ES_RuleRel_DtFld", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        base.AddFldInSub("ES_RuleRel_DtFld", "RuleId", CLDBCommon.ESDataTypes.esString, "", "", 20);
        base.AddFldInSub("ES_RuleRel_DtFld", "FldId", CLDBCommon.ESDataTypes.esInt, "", "");
        base.AddFldInSub("ES_RuleRel_DtFld", "UpdTime", CLDBCommon.ESDataTypes.esDate, "", "");
        base.AddFk("ES_RuleRel_DtFld", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //ES_RuleRel_Rtts
        base.AddSubTable("ES_RuleRel_Rtts", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        base.AddFldInSub("ES_RuleRel_Rtts", "RuleId", CLDBCommon.ESDataTypes.esString, "", "", 20);
        base.AddFldInSub("ES_RuleRel_Rtts", "RttId", CLDBCommon.ESDataTypes.esInt, "", "");
        base.AddFldInSub("ES_RuleRel_Rtts", "UpdTime", CLDBCommon.ESDataTypes.esDate, "", "");
        base.AddFk("ES_RuleRel_Rtts", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        //ES_RuleRel_Rtfs
        base.AddSubTable("ES_RuleRel_Rtfs", "", "", "", false, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        base.AddFldInSub("ES_RuleRel_Rtfs", "RuleId", CLDBCommon.ESDataTypes.esString, "", "", 20);
        base.AddFldInSub("ES_RuleRel_Rtfs", "RtfId", CLDBCommon.ESDataTypes.esInt, "", "");
        base.AddFldInSub("ES_RuleRel_Rtfs", "UpdTime", CLDBCommon.ESDataTypes.esDate, "", "");
        base.AddFk("ES_RuleRel_Rtfs", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }
    protected override void GetBO_()
    {
        throw new NotSupportedException();
    }
    /// <summary>
    /// Builds a cRuleQry from main row index, 0 by default or the loop index when GetAll or
    /// RefreshSpec_ walk several rows. The object is marked ExistsInDB, which later makes
    /// ImportFromXml choose Update instead of Add.
    /// </summary>
    protected cRuleQry _GetBO(int index = 0)
    {
        cRuleQry returnInstance = new cRuleQry();
        returnInstance.ExistsInDB = true;

        returnInstance.RuleId = base.MainTable.GetFldValue<string>("RuleId", index);
        // OldId and RuleName_0 snapshot the loaded values; _SetBO passes them alongside the
        // current RuleId and RuleName.
        returnInstance.OldId = returnInstance.RuleId;
        returnInstance.RtId = base.MainTable.GetFldValue<string>("RtId", index);
        returnInstance.RuleName = base.MainTable.GetFldValue<string>("RuleName", index);
        returnInstance.RuleName_0 = returnInstance.RuleName;
        returnInstance.RuleDesc = base.MainTable.GetFldValue<string>("RuleDesc", index);
        // Integer columns become enums by a direct cast, so an unknown code yields an undefined
        // enum value rather than an error.
        returnInstance.RuleType = (Enum_RuleType)base.MainTable.GetFldValue<int>("RuleType", index);
        returnInstance.RuleSpec = base.MainTable.GetFldValue<string>("RuleSpec", index);
        returnInstance.AppOrder = base.MainTable.GetFldValue<int>("AppOrder", index);
        returnInstance.Op = base.MainTable.GetFldValue<string>("Op", index);
        returnInstance.FilterCond = base.MainTable.GetFldValue<string>("FilterCond", index);
        returnInstance.DbType = (DBMSTypes)base.MainTable.GetFldValue<int>("DbType", index);
        returnInstance.WftIds = base.MainTable.GetFldValue<string>("TIds", index);
        returnInstance.CreTime = base.MainTable.GetFldValue<DateTime>("CreTime", index);
        returnInstance.CreUid = base.MainTable.GetFldValue<int>("CreUId", index);
        returnInstance.CreUName = base.MainTable.GetFldValue<string>("CreUName", index);
        returnInstance.UpdTime = base.MainTable.GetFldValue<DateTime>("UpdTime", index);
        returnInstance.UpdUid = base.MainTable.GetFldValue<int>("UpdUId", index);
        returnInstance.UpdUName = base.MainTable.GetFldValue<string>("UpdUName", index);
        returnInstance.Ver = base.MainTable.GetFldValue<int>("Ver", index);
        // Flags are read in two ways. UseIsNull, NotAddRcIdRel, IsDistinct, Optimized,
        // IsDistinctFromSelf and the FillManner flags use != 0. IsNullLock, IsUnLock, AppHide,
        // AppVBA and AppMenu use == 1. A stored 2 is therefore true for the first group and false
        // for the second, while _SetBO only ever writes 0 or 1.
        returnInstance.UseIsNull = base.MainTable.GetFldValue<int>("UseIsNull", index) != 0;
        returnInstance.NotAddRcIdRel = base.MainTable.GetFldValue<int>("NotAddRcIdRel", index) != 0;
        returnInstance.IsNullLock = (base.MainTable.GetFldValue<int>("IsNullLock", index) == 1);
        returnInstance.IsUnLock = (base.MainTable.GetFldValue<int>("IsUnLock", index) == 1);
        returnInstance.Dts = base.MainTable.GetFldValue<string>("SDts", index);
        returnInstance.JoinCond = base.MainTable.GetFldValue<string>("JoinCond", index);
        returnInstance.SortFlds = base.MainTable.GetFldValue<string>("SortFlds", index);
        returnInstance.InputVars = base.MainTable.GetFldValue<string>("InputVars", index);
        returnInstance.IsDistinct = base.MainTable.GetFldValue<int>("IsDistinct", index) != 0;
        returnInstance.TopN = base.MainTable.GetFldValue<int>("TopN", index);
        returnInstance.AppHide = base.MainTable.GetFldValue<int>("AppHide", index) == 1;
        returnInstance.AppVBA = base.MainTable.GetFldValue<int>("AppVBA", index) == 1;
        returnInstance.ExecCondition = base.MainTable.GetFldValue<string>("ExecCondition", index);
        returnInstance.ExecConSpec = base.MainTable.GetFldValue<string>("ExecConSpec", index);
        returnInstance.AppMenu = base.MainTable.GetFldValue<int>("AppMenu", index) == 1;
        returnInstance.IsDistinctFromSelf = base.MainTable.GetFldValue<int>("DistinctFromSelf", index) != 0;
        returnInstance.HInterval = base.MainTable.GetFldValue<int>("HInterval", index);
        returnInstance.IntervalUnit = (CESEnum_TimeUnit)base.MainTable.GetFldValue<int>("IntervalUnit", index);
        returnInstance.StartCondText = base.MainTable.GetFldValue<string>("StartCondText", index);
        returnInstance.StartCondSpec = base.MainTable.GetFldValue<string>("StartCondSpec", index);
        returnInstance.StopCondText = base.MainTable.GetFldValue<string>("StopCondText", index);
        returnInstance.StopCondSpec = base.MainTable.GetFldValue<string>("StopCondSpec", index);
        returnInstance.StopCondJudgeAt = (CESEnum_RuleQryStopCondJudgeAt)base.MainTable.GetFldValue<int>("StopCondJudgeAt", index);
        returnInstance.CaxDocType = base.MainTable.GetFldValue<int>("CaxDocType", index);
        returnInstance.CaxDts = base.MainTable.GetFldValue<string>("CaxDts", index);
        returnInstance.CaxDtNames = base.MainTable.GetFldValue<string>("CaxDtNames", index);
        returnInstance.Optimized = base.MainTable.GetFldValue<int>("Optimized", index) != 0;
        returnInstance.OptimizedManualSelection = base.MainTable.GetFldValue<int>("OptimizedManualSelection", index);
        returnInstance.PageSize = base.MainTable.GetFldValue<int>("PageSize", index);
        returnInstance.RuleRemark = base.MainTable.GetFldValue<string>("RuleRemark", index);
        // Destination settings go into FillManner rather than onto the rule. They come from the
        // view's spec columns, plus FillFirstOp and UnFilterBeforeClear from the main table.
        returnInstance.FillManner.RttIdDest= base.MainTable.GetFldValue<int>("RttIdDest", index);
        returnInstance.FillManner.DtNameDest = base.MainTable.GetFldValue<string>("DtName", index);
        returnInstance.FillManner.DestTabStyle = (CESEnum_TabStyle)base.MainTable.GetFldValue<int>("Style", index);
        returnInstance.FillManner.IfClearDataFld= base.MainTable.GetFldValue<int>("IfClearDataFld", index) !=0;
        returnInstance.FillManner.IfDelRow= base.MainTable.GetFldValue<int>("IfDelRow", index) != 0;
        returnInstance.FillManner.FillIfNotMatch= base.MainTable.GetFldValue<int>("FillIfNotMatch", index) != 0;
        returnInstance.FillManner.FillAtTop= base.MainTable.GetFldValue<int>("FillAtTop", index) !=0;
        returnInstance.FillManner.IfReOrder= base.MainTable.GetFldValue<int>("IfReOrder", index) != 0;
        returnInstance.FillManner.DropdownOrdBy = base.MainTable.GetFldValue<string>("OrdBySpec", index);
        returnInstance.FillManner.DropdownOrd= (CESEnum_OrdType)base.MainTable.GetFldValue<int>("OrdBy", index);
        returnInstance.FillManner.FillFirstOp= base.MainTable.GetFldValue<int>("FillFirstOp", index) != 0;
        returnInstance.FillManner.UnFilterBeforeClear= base.MainTable.GetFldValue<int>("UnFilterBeforeClear", index) != 0;

        // Order matters here. SetWftIndoAndName overwrites the WftIds read from TIds above.
        // SetFillManner runs after the scalar FillManner settings, so its closing MakeDesc call
        // sees both those settings and the appended items.
        SetWftIndoAndName(ref returnInstance);
        SetFillManner(ref returnInstance);
        return returnInstance;
    }
    /// <summary>
    /// Scans every loaded ES_WftRules row, not only this rule's, because a list load can hold rows
    /// of many rules; only rows with a matching RuleId count. Ids and names are built with a
    /// leading comma that is stripped once at the end: rows with TId 3 and 7 give ",3,7", then
    /// "3,7". With no matching row, both properties become empty strings.
    /// </summary>
    private void SetWftIndoAndName(ref cRuleQry x)
    {
        string ids = "";
        string names = "";

        BOTable wftRules = base.SubTable("ES_WftRules");
        for (int i = 0; i < wftRules.RecordNum; i++)
        {
            if (wftRules.GetFldText("RuleId", i) != x.RuleId)
            {
                continue;
            }
            ids += "," + wftRules.GetFldText("TId", i);
            names += "," + wftRules.GetFldText("TName", i);
        }
        // Both strings gain exactly one comma per matching row. When ids is non-empty, names also
        // starts with a comma, so Substring(1) is valid on it too.
        if (!string.IsNullOrEmpty(ids))
        {
            ids = ids.Substring(1);
            names = names.Substring(1);
        }
        x.WftIds = ids;
        x.WftNames = names;
    }
    /// <summary>
    /// Turns each loaded ES_RuleFill row of this rule into a fill item, in load order, and appends
    /// it to FillManner, view-only columns such as FldName and BaseType included. MakeDesc(true)
    /// runs once, after all items are added.
    /// </summary>
    private void SetFillManner(ref cRuleQry x)
    {
        BOTable rels = base.SubTable("ES_RuleFill");
        for (int i = 0; i < rels.RecordNum; i++)
        {
            if (rels.GetFldText("RuleId", i) != x.RuleId)
            {
                continue;
            }
            ESRuleQry_FillItem item = new ESRuleQry_FillItem();
            item.RtfIdDest = rels.GetFldValue<int>("RtfIdDest", i);
            item.Expr = rels.GetFldValue<string>("Expr", i);
            item.Op = (Enum_RuleFillOp)rels.GetFldValue<int>("Op", i);
            item.Ord= (CESEnum_OrdType)rels.GetFldValue<int>("Ord", i);
            item.Num= rels.GetFldValue<int>("Num", i);
            item.Locked = rels.GetFldValue<int>("Locked", i) == 1;
            item.FldName = rels.GetFldValue<string>("FldName", i);
            item.BaseType = (CESEnum_BaseType)rels.GetFldValue<int>("BaseType", i);
            item.HeadMark = rels.GetFldValue<int>("HeadMark", i);
            item.SheetId= rels.GetFldValue<int>("SheetId", i);
            item.PicType= rels.GetFldValue<string>("PicType", i);
            item.SpecialBaseType = (CESEnum_SpecialBaseType)rels.GetFldValue<int>("SpecialBaseType", i);
            x.FillManner.Add(item);
        }

        x.FillManner.MakeDesc(true);
    }




    protected override void SetBO_()
    {
        throw new NotSupportedException();
    }
    /// <summary>
    /// Stages one rule into the buffers. ClearValues first empties any rows left by an earlier
    /// load. The main row and the ES_RuleQry row then go to index 0, and each list becomes
    /// consecutive rows from 0. Callers follow with base Add, Update or CheckUnique, or Push2Local
    /// copies the buffers out.
    /// </summary>
    protected void _SetBO(cRuleQry x)
    {
        ClearValues();

        int index = 0;
        // RuleId and RuleName get both the current value and the loaded snapshot (OldId,
        // RuleName_0); RtId passes its current value twice.
        base.MainTable.SetFldValue("RuleId", x.RuleId, x.OldId, index);
        base.MainTable.SetFldValue("RtId", x.RtId, x.RtId, index, null);
        base.MainTable.SetFldValue("RuleName", x.RuleName, x.RuleName_0, index);
        base.MainTable.SetFldValue("RuleDesc", x.RuleDesc, index, false);
        base.MainTable.SetFldValue("RuleType", x.RuleType, index, false);
        base.MainTable.SetFldValue("RuleSpec", x.RuleSpec, index, false);
        base.MainTable.SetFldValue("AppOrder", x.AppOrder, index, false);
        base.MainTable.SetFldValue("Op", x.Op, index, false);
        base.MainTable.SetFldValue("FilterCond", x.FilterCond, index, false);
        base.MainTable.SetFldValue("DbType", x.DbType, index, false);
        // WftIds is stored as the TIds text and, below, is also expanded into ES_WftRules rows.
        base.MainTable.SetFldValue("TIds", x.WftIds, index, false);
        base.MainTable.SetFldValue("CreTime", x.CreTime, index, false);
        base.MainTable.SetFldValue("CreUId", x.CreUid, index, false);
        base.MainTable.SetFldValue("CreUName", x.CreUName, index, false);
        base.MainTable.SetFldValue("UpdTime", x.UpdTime, index, false);
        base.MainTable.SetFldValue("UpdUId", x.UpdUid, index, false);
        base.MainTable.SetFldValue("UpdUName", x.UpdUName, index, false);
        base.MainTable.SetFldValue("Ver", x.Ver, index, false);
        base.MainTable.SetFldValue("UseIsNull", x.UseIsNull ? 1 : 0, index, false);
        base.MainTable.SetFldValue("NotAddRcIdRel", x.NotAddRcIdRel ? 1 : 0, index, false);
        base.MainTable.SetFldValue("AppHide", x.AppHide ? 1 : 0, index, false);
        base.MainTable.SetFldValue("AppMenu", x.AppMenu ? 1 : 0, index, false);
        base.MainTable.SetFldValue("AppVBA", x.AppVBA ? 1 : 0, index, false);
        base.MainTable.SetFldValue("RuleRemark", x.RuleRemark, index, false);
        base.MainTable.SetFldValue("FillFirstOp", x.FillManner.FillFirstOp?1:0, index, false);
        base.MainTable.SetFldValue("UnFilterBeforeClear", x.FillManner.UnFilterBeforeClear ? 1 : 0, index, false);

        BOTable subTab = null;
        string[] tids;
        // Each comma-separated part of WftIds becomes one ES_WftRules row: "3,7" gives row 0 with
        // TId 3 and row 1 with TId 7. int.Parse accepts surrounding spaces but throws
        // FormatException on an empty or non-numeric part, as in "3,,7". Add, Update and
        // CheckUnique catch that and report failure. An empty WftIds adds no rows.
        if (!string.IsNullOrEmpty(x.WftIds))
        {
            subTab = base.SubTable("ES_WftRules");
            tids = x.WftIds.Split(',');
            for (int i = 0; i < tids.Length; i++)
            {
                subTab.SetFldValue("TId", int.Parse(tids[i]), i, false);
                subTab.SetFldValue("RuleId", x.RuleId, i, false);
            }
        }

        // The single ES_RuleQry row carries the spec fields. Its RuleId also gets both the current
        // and the old id, the same way as on the main row.
        subTab = base.SubTable("ES_RuleQry");
        subTab.SetFldValue("RuleId", x.RuleId, x.OldId, index);
        subTab.SetFldValue("RttIdDest", x.FillManner.RttIdDest, index, false);
        subTab.SetFldValue("SDts", x.Dts, index, false);
        subTab.SetFldValue("JoinCond", x.JoinCond, index, false);
        subTab.SetFldValue("SortFlds", x.SortFlds, index);
        subTab.SetFldValue("InputVars", x.InputVars, index, false);
        subTab.SetFldValue("IsDistinct", x.IsDistinct ? 1 : 0, index, false);
        subTab.SetFldValue("TopN", x.TopN, index, false);
        subTab.SetFldValue("ExecCondition", x.ExecCondition, index, false);
        subTab.SetFldValue("ExecConSpec", x.ExecConSpec, index, false);
        subTab.SetFldValue("IfClearDataFld", x.FillManner.IfClearDataFld ? 1 : 0, index, false);
        subTab.SetFldValue("IfDelRow", x.FillManner.IfDelRow ? 1 : 0, index, false);
        subTab.SetFldValue("FillIfNotMatch", x.FillManner.FillIfNotMatch ? 1 : 0, index, false);
        subTab.SetFldValue("FillAtTop", x.FillManner.FillAtTop ? 1 : 0, index, false);
        subTab.SetFldValue("IfReOrder", x.FillManner.IfReOrder ? 1 : 0, index, false);
        subTab.SetFldValue("DistinctFromSelf", x.IsDistinctFromSelf ? 1 : 0, index, false);
        subTab.SetFldValue("HInterval", x.HInterval, index, false);
        subTab.SetFldValue("IntervalUnit", (int)x.IntervalUnit, index, false);
        subTab.SetFldValue("StartCondText", x.StartCondText, index, false);
        subTab.SetFldValue("StartCondSpec", x.StartCondSpec, index, false);
        subTab.SetFldValue("StopCondText", x.StopCondText, index, false);
        subTab.SetFldValue("StopCondSpec", x.StopCondSpec, index, false);
        subTab.SetFldValue("StopCondJudgeAt", (int)x.StopCondJudgeAt, index, false);
        subTab.SetFldValue("CaxDocType", x.CaxDocType, index, false);
        subTab.SetFldValue("CaxDts", x.CaxDts, index, false);
        subTab.SetFldValue("CaxDtNames", x.CaxDtNames, index, false);
        subTab.SetFldValue("OptimizedManualSelection", x.OptimizedManualSelection, index, false);
        subTab.SetFldValue("Optimized", x.Optimized ? 1 : 0, index, false);
        subTab.SetFldValue("OrdBySpec", x.FillManner.DropdownOrdBy, index, false);
        subTab.SetFldValue("OrdBy", (int)x.FillManner.DropdownOrd, index, false);
        subTab.SetFldValue("PageSize", x.PageSize, index, false);
        subTab.SetFldValue("IsNullLock", (x.IsNullLock ? 1 : 0), index, false);
        subTab.SetFldValue("IsUnLock", (x.IsUnLock ? 1 : 0), index, false);



        // count starts at -1 and is increased before use, so the first fill item lands on row 0.
        // Only the stored columns are written; FldName, BaseType and the other view columns are
        // left to Push2Local.
        subTab = base.SubTable("ES_RuleFill");
        int count = -1;
        foreach (ESRuleQry_FillItem item in x.FillManner)
        {
            count++;
            subTab.SetFldValue("RuleId", x.RuleId, count, false);
            subTab.SetFldValue("RtfIdDest", item.RtfIdDest, count, false);
            subTab.SetFldValue("Expr", item.Expr, count, false);
            subTab.SetFldValue("Op", item.Op, count, false);
            subTab.SetFldValue("Ord", (int)item.Ord, count, false);
            subTab.SetFldValue("Num", item.Num, count, false);
            subTab.SetFldValue("Locked", item.Locked?1:0, count, false);
        }

        // The four relation lists follow the same pattern as WftIds. Each comma-separated id
        // becomes one row at index 0, 1 and so on, with RuleId repeated, and a non-numeric part
        // makes int.Parse throw.
        if (!string.IsNullOrEmpty(x.Rela.RelaRtts))
        {
            subTab = base.SubTable("ES_RuleRel_Rtts");
            tids = x.Rela.RelaRtts.Split(',');
            for (int i = 0; i < tids.Length; i++)
            {
                subTab.SetFldValue("RuleId", x.RuleId, i, false);
                subTab.SetFldValue("RttId", int.Parse(tids[i]), i, false);
            }
        }
        if (!string.IsNullOrEmpty(x.Rela.RelaRtfs))
        {
            subTab = base.SubTable("ES_RuleRel_Rtfs");
            tids = x.Rela.RelaRtfs.Split(',');
            for (int i = 0; i < tids.Length; i++)
            {
                subTab.SetFldValue("RuleId", x.RuleId, i, false);
                subTab.SetFldValue("RtfId", int.Parse(tids[i]), i, false);
            }
        }
        if (!string.IsNullOrEmpty(x.Rela.RelaDataTables))
        {
            subTab = base.SubTable("ES_RuleRel_Dt");
            tids = x.Rela.RelaDataTables.Split(',');
            for (int i = 0; i < tids.Length; i++)
            {
                subTab.SetFldValue("RuleId", x.RuleId, i, false);
                subTab.SetFldValue("DtId", int.Parse(tids[i]), i, false);
            }
        }
        if (!string.IsNullOrEmpty(x.Rela.RelaDataFields))
        {
            subTab = base.SubTable("ES_RuleRel_DtFld");
            tids = x.Rela.RelaDataFields.Split(',');
            for (int i = 0; i < tids.Length; i++)
            {
                subTab.SetFldValue("RuleId", x.RuleId, i, false);
                subTab.SetFldValue("FldId", int.Parse(tids[i]), i, false);
            }
        }

    }

    /// <summary>
    /// Declares the schema at construction, so GetOne and the other members can run on a new
    /// instance right away.
    /// </summary>
    public cRuleQryRepo()
    {
        Init_();
    }
    
    /// <summary>
    /// Clears values and filters left by earlier calls so they cannot narrow this lookup. Returns
    /// null whenever base.GetOne(false) returns false; otherwise main row 0 becomes the object.
    /// </summary>
    public cRuleQry GetOne(string id)
    {
        ClearValuesAndFilter();
        base.MainTable.SetFilter("RuleId", id);

        if (!base.GetOne(false))
            return null;
        else
        return _GetBO();
    }
    /// <summary>
    /// Looks a rule up by the RtId/RuleName pair that forms the alternate key, so at most one
    /// stored row is expected; returns null when base.GetOne(false) returns false.
    /// </summary>
    public cRuleQry GetOne(string name, string rtId)
    {
        ClearValuesAndFilter();
        base.MainTable.SetFilter("RuleName", name);
        base.MainTable.SetFilter("RtId", rtId);

        if (!base.GetOne(false))
            return null;
        else
        return _GetBO();
    }

    /// <summary>
    /// Saves a rule through base.Add. When Dba is given, the repository joins that accessor's
    /// transaction. BeginTrans sets locTrans, and the finally block hands it to EndTrans on every
    /// exit, including the early returns and the catch. tabNames and fldNames reach only the three
    /// condition specs; the main spec is built with empty replacements.
    /// </summary>
    public bool Add(ref cRuleQry x, CLDBCommon.IDBAccessor Dba = null, string tabNames = "", string fldNames = "")
    {
        bool locTrans = false;
        try
        {
            base.ClearErr();
            if (Dba != null)
            {
                base.JoinTrans(Dba);
            }
            base.BeginTrans(ref locTrans);

            //spec
            string spec = x.GetSpec_(base.m_oConnState, "", "");
            // Spec errors arrive on x.ErrInfo instead of being thrown; they are copied to the
            // repository error so callers read a single error source.
            if (x.ErrInfo.HasError())
            {
                base.SetErr(x.ErrInfo);
                return false;
            }
            x.RuleSpec = spec;

            // Condition specs are rebuilt only when their text is non-empty, so an empty condition
            // keeps whatever spec the object already holds. Update, by contrast, rebuilds all
            // three every time.
            if (!string.IsNullOrEmpty(x.ExecCondition))
            {
                x.ExecConSpec = x.GetExecConSpec(base.m_oConnState, tabNames, fldNames);
                if (x.ErrInfo.HasError())
                {
                    base.SetErr(x.ErrInfo);
                    return false;
                }
            }
            if (!string.IsNullOrEmpty(x.StartCondText))
            {
                x.StartCondSpec = x.GetStartCondSpec(base.m_oConnState, tabNames, fldNames);
                if (x.ErrInfo.HasError())
                {
                    base.SetErr(x.ErrInfo);
                    return false;
                }
            }
            if (!string.IsNullOrEmpty(x.StopCondText))
            {
                x.StopCondSpec = x.GetStopCondSpec(base.m_oConnState, tabNames, fldNames);
                if (x.ErrInfo.HasError())
                {
                    base.SetErr(x.ErrInfo);
                    return false;
                }
            }

            // An empty RuleId gets a fresh id from DBHelper.GetSysId_s. A rule that already has
            // one keeps it, and its Ver goes up by one.
            if (string.IsNullOrEmpty(x.RuleId))
            {
                x.RuleId = DBHelper.GetSysId_s(this.m_oDba, CESEnum_SysId.SysIdRuleId, 1);
            }
            else
            {
                x.Ver += 1;
            }
            // AppOrder is placed after the current maximum for the same RtId: stored orders 1, 2
            // and 5 give 6, and an RtId with no rules gives 0 + 1 = 1. Any AppOrder set on x is
            // overwritten. The helper clears and reuses the main-table buffer, so it has to run
            // before _SetBO stages x.
            x.AppOrder = _GetMaxAppOrder(x.RtId) + 1;

            // Staging fills the buffers that base.Add(false) then writes; a false result returns
            // false with the transaction left to EndTrans.
            _SetBO(x);
            if (!base.Add(false))
            {
                return false;
            }

            // The log entry uses codes 35615 and 35616 with the rule name and RtId, and it is
            // written inside the transaction before the commit.
            LogAction(35615, GetErrMsg(35616, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, x.RtId, "", "");

            // The object is refreshed from the database through RefreshByDB_ only after a
            // successful commit.
            bool ret = base.CommitTrans(ref locTrans);
            if (ret)
            {
                x.RefreshByDB_();
            }
            return ret;
        }
        catch (Exception err)
        {
            // Any exception becomes a customed error and a false result, including ESProgException
            // from _GetMaxAppOrder and FormatException from int.Parse during staging.
            base.SetErr("Error in cRuleQry.Add: " + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            base.EndTrans(locTrans);
        }
    }
    /// <summary>
    /// 获取卡片的最大排序号
    /// </summary>
    private int _GetMaxAppOrder(string RtId)
    {
        // Finds the highest AppOrder among the rules of one RtId by listing that column sorted
        // descending and reading the first row. A failed query throws ESProgException, which Add
        // catches; no rows returns 0. The main-table values and filter are replaced by this
        // query's result.
        base.MainTable.ClearValuesAndFilter();
        base.MainTable.SetFilter("RtId", RtId);
        if (!base.MainTable.GetList(false, "AppOrder", "AppOrder desc",false, 1))
        {
            throw new ESProgException("Error in cRuleQry._GetMaxAppOrder: " + base.MainTable.ErrDescription);
        }
        if (MainTable.RecordNum == 0)
        {
            return 0;
        }
        return base.MainTable.GetFldValue<int>("AppOrder", 0);
    }
    /// <summary>
    /// Rewrites an existing rule. Unlike Add, all four specs are rebuilt every time with the
    /// replacement names passed on, and Ver is always increased; AppOrder and RuleId stay as they
    /// are. Resetting x.ErrInfo first keeps earlier messages from tripping the HasError checks
    /// below.
    /// </summary>
    public bool Update(ref cRuleQry x, CLDBCommon.IDBAccessor Dba = null,string replaceDtName="",string replaceFldNames="")
    {
        bool locTrans = false;
        try
        {
            x.ErrInfo.Reset();
            if (Dba != null)
            {
                base.JoinTrans(Dba);
            }
            base.BeginTrans(ref locTrans);

            x.RuleSpec = x.GetSpec_(m_oConnState, replaceDtName, replaceFldNames);
            if (x.ErrInfo.HasError())
            {
                // When replacement names are given, as on the RefreshSpec_ path, "(RtId,RuleName)"
                // is appended to the message so a failure inside a batch names its rule.
                if (replaceDtName != "" || replaceFldNames != "")
                {
                    x.ErrInfo.AppendErrMsg("(" + x.RtId + "," + x.RuleName + ")");
                }
                base.SetErr(x.ErrInfo);
                return false;
            }

            x.ExecConSpec = x.GetExecConSpec(base.m_oConnState,replaceDtName,replaceFldNames);
            if (x.ErrInfo.HasError())
            {
                base.SetErr(x.ErrInfo);
                return false;
            }

            x.StartCondSpec = x.GetStartCondSpec(base.m_oConnState, replaceDtName, replaceFldNames);
            if (x.ErrInfo.HasError())
            {
                base.SetErr(x.ErrInfo);
                return false;
            }

            x.StopCondSpec = x.GetStopCondSpec(base.m_oConnState, replaceDtName, replaceFldNames);
            if (x.ErrInfo.HasError())
            {
                base.SetErr(x.ErrInfo);
                return false;
            }

            // Ver is increased before staging, so the staged row carries the new version.
            x.Ver +=1;
            _SetBO(x);
            if (!base.Update(false))
            {
                return false;
            }

            // The log entry uses codes 35619 and 35620 with the rule name, written before the
            // commit.
            LogAction(35619, GetErrMsg(35620, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, x.RtId, "", "");

            bool ret = base.CommitTrans(ref locTrans);
            if (ret)
            {
                x.RefreshByDB_();
            }
            return ret;
        }
        catch (Exception err)
        {
            base.SetErr("Error in cRuleQry.Update: " + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            base.EndTrans(locTrans);
        }
    }
    /// <summary>
    /// Deletes one rule, with its child rows going through the cascade foreign keys. RuleName and
    /// RtId are read first, before any transaction starts, because the log entry needs them after
    /// the rows are gone.
    /// </summary>
    public bool Delete(string ruleId, CLDBCommon.IDBAccessor Dba = null)
    {
        bool locTrans =false;
        try
        {
            base.ClearValuesAndFilter();
            base.MainTable.SetFilter("RuleId", ruleId);
            if (!base.MainTable.GetOne("RuleName,RtId", false))
            {
                // When the rule cannot be read, the main table's error goes to ThrowError, and the
                // catch below returns false.
                ThrowError(base.MainTable.ErrInfo);
            }
            string ruleName = base.MainTable.GetFldValue<string>("RuleName", 0);
            string rtId = base.MainTable.GetFldValue<string>("RtId", 0);

            if (Dba != null)
            {
                base.JoinTrans(Dba);
            }
            base.BeginTrans(ref locTrans);

            // The delete runs with the RuleId filter set above still in place. The log is written
            // after CommitTrans, and the commit result is what the method returns.
            if (!base.Delete(true, false))
                return false;

            bool ret = CommitTrans(ref locTrans);

            LogAction(35617, GetErrMsg(35618, ruleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, rtId, "", "");
            return ret;
        }
        catch (Exception err)
        {
            base.SetErr("Error in cRuleQry.Delete: " + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            base.EndTrans(locTrans);
        }
    }
    /// <summary>
    /// Removes every rule whose RtId matches, with their child rows by cascade, in one transaction.
    /// Unlike Delete, it reads nothing first and writes no log entry.
    /// </summary>
    public bool DeleteOnRtId(string rtId, CLDBCommon.IDBAccessor Dba = null)
    {
        bool locTrans = false;
        try
        {
            base.ClearValuesAndFilter();
            base.MainTable.SetFilter("RtId", rtId);
            if (Dba != null)
            {
                base.JoinTrans(Dba);
            }
            base.BeginTrans(ref locTrans);
            if (!base.Delete(true, false))
                return false;

            return base.CommitTrans(ref locTrans);
        }
        catch (Exception err)
        {
            base.SetErr("Error in cRuleQry.DeleteOnRtId: " + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            base.EndTrans(locTrans);
        }
    }
    /// <summary>
    /// Stages x with _SetBO and asks the main table to check its keys, including the RtId/RuleName
    /// alternate key; on failure, msg receives the main table's description. Because _SetBO clears
    /// the buffers, any rule loaded earlier in this repository is discarded.
    /// </summary>
    public bool CheckUnique(cRuleQry x,ref string msg)
    {
        try
        {
            _SetBO(x);
            bool ret = base.MainTable.CheckUnique();
            if (!ret)
            {
                SetErr(base.MainTable.ErrInfo);
                msg = base.MainTable.ErrDescription;
            }
            return ret;
        }
        catch (Exception err)
        {
            base.SetErr("Error in cRuleQry.CheckUnique:" + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }    
    }

    /// <summary>
    /// Imports one rule from an XML element. Given a ruleId, the stored rule is loaded and replaces
    /// the fresh object, so its stored RtId is kept and rtId only serves to find the destination
    /// table; a missing rule returns null. Integer attributes are read with 0 as the default.
    /// </summary>
    internal cRuleBase ImportFromXml(System.Xml.XmlElement node, string rtId, string ruleId="")
    {
        cRuleQry x = new cRuleQry();
        x.RtId = rtId;
        if (!string.IsNullOrEmpty(ruleId))
        {
            x = this.GetOne(ruleId);
            if (x == null)
            {
                return null;
            }
        }
        x.RuleName =Pubfunc.getNodeAttr(node,"RuleName");
        x.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(node, "RuleType", 0);
        x.FilterCond = Pubfunc.getNodeAttr(node, "FilterCond");
        x.Op = Pubfunc.getNodeAttr(node, "Op");
        x.AppOrder = Pubfunc.getNodeAttr(node, "AppOrder",0);
        x.DbType = (CLDBCommon.DBMSTypes)Pubfunc.getNodeAttr(node, "DBType", (int)DBMSTypes.eNone);

        x.JoinCond = Pubfunc.getNodeAttr(node, "JoinCond");
        x.SortFlds = Pubfunc.getNodeAttr(node, "SortFlds");
        x.Dts = Pubfunc.getNodeAttr(node, "DTs");
        x.InputVars = Pubfunc.getNodeAttr(node, "InputVars");
        x.IsDistinct = Pubfunc.getNodeAttr(node, "", 0) != 0;
        x.TopN = Pubfunc.getNodeAttr(node, "TopN", 0);
        x.AppHide = Pubfunc.getNodeAttr(node, "AppHide", 0) != 0;
        x.AppMenu = Pubfunc.getNodeAttr(node, "AppMenu", 0) != 0;
        x.AppVBA = Pubfunc.getNodeAttr(node, "AppVBA", 0) != 0;
        x.ExecCondition = Pubfunc.getNodeAttr(node, "ExecCondition");
        x.UseIsNull = Pubfunc.getNodeAttr(node, "UseIsNull", 0) != 0;
        x.CaxDocType = Pubfunc.getNodeAttr(node, "CaxDocType", 0);
        x.CaxDts = Pubfunc.getNodeAttr(node, "CaxDts");
        x.CaxDtNames= Pubfunc.getNodeAttr(node, "CaxDtNames");
        x.IsDistinctFromSelf = Pubfunc.getNodeAttr(node, "IsDistinctFromSelf", 0) != 0;
        x.HInterval = Pubfunc.getNodeAttr(node, "hInterval", 0);
        x.StartCondText = Pubfunc.getNodeAttr(node, "StartCondText");
        x.IntervalUnit = (CESEnum_TimeUnit)Pubfunc.getNodeAttr(node, "IntervalUnit", 0);
        x.StopCondText = Pubfunc.getNodeAttr(node, "StopCondText");
        x.StopCondJudgeAt = (CESEnum_RuleQryStopCondJudgeAt)Pubfunc.getNodeAttr(node, "StopCondJudgeAt", 0);
        x.OptimizedManualSelection = Pubfunc.getNodeAttr(node, "OptimizedManualSelection", (int)0);
        x.Optimized = Pubfunc.getNodeAttr(node, "Optimized", (int)0) != 0;
        x.NotAddRcIdRel = Pubfunc.getNodeAttr(node, "NotAddRcIdRel", (int)0) != 0;
        x.PageSize = Pubfunc.getNodeAttr(node, "PageSize", (int)0);
        x.IsDistinct = Pubfunc.getNodeAttr(node, "IsDistinct", (int)0) != 0;
        x.IsNullLock = (Pubfunc.getNodeAttr(node, "IsNullLock", (int)0) != 0);
        x.IsUnLock = (Pubfunc.getNodeAttr(node, "IsUnLock", (int)0) != 0);
        
        x.RuleRemark = Pubfunc.getNodeAttr(node, "RuleRemark");

        // Destination settings and fill items come from the child element Manners. Its DtNameDest
        // is resolved among the tables of rtId; an unknown name copies the table repository's
        // error and returns null before anything is saved.
        System.Xml.XmlElement manner = (System.Xml.XmlElement)node.SelectSingleNode("Manners");
        x.FillManner.DtNameDest= Pubfunc.getNodeAttr(manner, "DtNameDest");
        ESRtTableRepo rtTableRepo = new ESRtTableRepo();
        rtTableRepo.Connect(this.m_oDba);
        ESRtTable tab = rtTableRepo.GetBO_onRtIdRttName(rtId, x.FillManner.DtNameDest);
        if (tab == null)
        {
            this.SetErr(rtTableRepo.ErrInfo);
            return null;
        }
        x.FillManner.RttIdDest = tab.Id;

        x.FillManner.IfClearDataFld = Pubfunc.getNodeAttr(manner, "IfClearDataFld", 0) != 0;
        x.FillManner.IfDelRow = Pubfunc.getNodeAttr(manner, "IfDelRow", 0) != 0;
        x.FillManner.FillIfNotMatch = Pubfunc.getNodeAttr(manner, "FillIfNotMatch", 0) != 0;
        x.FillManner.FillAtTop = Pubfunc.getNodeAttr(manner, "FillAtTop", 0) != 0;
        x.FillManner.IfReOrder = Pubfunc.getNodeAttr(manner, "IfReOrder", 0) != 0;
        x.FillManner.DestTabStyle = (CESEnum_TabStyle)Pubfunc.getNodeAttr(manner, "DestTabStyle", 0);
        x.FillManner.DropdownOrdBy = Pubfunc.getNodeAttr(manner, "OrdBySpec");
        x.FillManner.DropdownOrd = (CESEnum_OrdType)Pubfunc.getNodeAttr(manner, "OrdBy", 0);
        x.FillManner.FillFirstOp = Pubfunc.getNodeAttr(manner, "FillFirstOp", (int)0) != 0;
        x.FillManner.UnFilterBeforeClear = Pubfunc.getNodeAttr(manner, "UnFilterBeforeClear", (int)0) != 0;
        // Clear runs after the scalar manner settings are assigned; the loop below then adds items
        // taken from the Manners children.
        x.FillManner.Clear();

        ESRtField tf = null;
        // Each child names a destination field by FldName. Children whose name is not a field of
        // the destination table, or whose field has Id 0, are skipped without error. Child
        // attributes use the lowercase names expr, ord, num and locked, while Op and HeadMark are
        // capitalised.
        foreach (System.Xml.XmlElement rel in manner.ChildNodes)
        {
            if (!tab.Fields.ContainsKey(Pubfunc.getNodeAttr(rel, "FldName")))
            {
                continue;
            }
            tf = tab.Fields.Item(Pubfunc.getNodeAttr(rel, "FldName"));
            if (tf == null || tf.Id==0)
            {
                continue;
            }
            x.FillManner.Add(tf.Id, tf.Name, Pubfunc.getNodeAttr(rel, "expr"), (Enum_RuleFillOp)Pubfunc.getNodeAttr(rel, "Op", 0), (CESEnum_OrdType)Pubfunc.getNodeAttr(rel, "ord", 0), Pubfunc.getNodeAttr(rel, "num", 0), Pubfunc.getNodeAttr(rel, "locked", 0) != 0, tf.BaseType, Pubfunc.getNodeAttr(rel, "HeadMark", 0));

        }
        // Descriptions are rebuilt, first for the manner and then for the whole rule, before
        // saving.
        x.FillManner.MakeDesc(true);
        x.MakeDesc();

        // Objects produced by _GetBO carry ExistsInDB = true, so a rule loaded through ruleId is
        // updated. Otherwise Add saves it, assigning a RuleId when it is empty and the next
        // AppOrder for its RtId. The saved object is returned, or null on failure.
        bool b = false;
        if (x.ExistsInDB)
        {
            b = Update(ref x);
        }
        else
        {
            b = Add(ref x);
        }

        if (!b)
        {
            return null;
        }
        return x;
    }
    /// <summary>
    /// Each non-empty comma list in the filter becomes a multi-value filter: the first value goes
    /// through SetFilter with "in" ("like" for Op), and later values through AddValue2Filter. For
    /// example, rtIds "R1,R2" adds both R1 and R2 as RtId values. RuleType parts are parsed as
    /// integers, so a non-numeric part throws, and this method has no catch.
    /// </summary>
    public cRuleQrys GetAll(CESType_FilterRule filter)
    {
        ClearValuesAndFilter();
        string[] values=null;
        if (!string.IsNullOrEmpty(filter.rtIds))
        {
            values = filter.rtIds.Split(',');
            base.MainTable.SetFilter("RtId", values[0], "in");
            for (int i=1;i<values.Length;i++)
            {
                base.MainTable.AddValue2Filter("RtId", values[i]);
            }
        }
        if (!string.IsNullOrEmpty(filter.Ids))
        {
            values = filter.Ids.Split(',');
            base.MainTable.SetFilter("RuleId", values[0], "in");
            for (int i = 1; i < values.Length; i++)
            {
                base.MainTable.AddValue2Filter("RuleId", values[i]);
            }
        }
        if (!string.IsNullOrEmpty(filter.Names))
        {
            values = filter.Names.Split(',');
            base.MainTable.SetFilter("RuleName", values[0], "in");
            for (int i = 1; i < values.Length; i++)
            {
                base.MainTable.AddValue2Filter("RuleName", values[i]);
            }
        }
       if (!string.IsNullOrEmpty(filter.Op))
        {
            values = filter.Op.Split(',');
            base.MainTable.SetFilter("Op",values[0],"like");
            for (int i = 1; i < values.Length; i++)
            {
                base.MainTable.AddValue2Filter("Op", values[i]);
            }
        }
        if (!string.IsNullOrEmpty(filter.RuleType))
        {
            values = filter.RuleType.Split(',');
            base.MainTable.SetFilter("RuleType", int.Parse(values[0]), "in");
            for (int i = 1; i < values.Length; i++)
            {
                base.MainTable.AddValue2Filter("RuleType", int.Parse(values[i]));
            }
        }
        bool onlyMainTab = true;
        // A nonzero wftId filters the ES_WftRules sub-table on TId and passes false for
        // onlyMainTab, so GetList reads the sub-tables as well.
        if (filter.wftId != 0)
        {
            onlyMainTab = false;
            BOTable subTab = base.SubTable("ES_WftRules");
            subTab.SetFilter("TId", filter.wftId);
        }

        if (!base.GetList(onlyMainTab, false))
        {
            return null;
        }
        cRuleQrys returnInstance = new cRuleQrys();
        cRuleQry x = null;

        // Each loaded main row becomes an object. Unless ContainDisabled is set, rules whose Op
        // list contains the eOpDisabled code are dropped. Results are keyed by RuleId, and a
        // GetList failure returns null rather than an empty set.
        for (int i = 0; i < base.MainTable.RecordNum; i++)
        {
            x = _GetBO(i);
            if (!filter.ContainDisabled)
            {
                if (Pubfunc.f_itemExists(((int)Enum_RuleQryOp.eOpDisabled).ToString(), x.Op, ","))
                {
                    continue;
                }
            }
            returnInstance.Add(x.RuleId, x);
        }
        return returnInstance;
    }
    /// <summary>
    /// 特指某一关联表所能运行卡片的所有查询类规则(不包括公式规则)
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="wftId"></param>
    public cRuleQrys GetAll(string rtId, int wftId=0, bool includeCadReader = false, bool containDisabled = false)
    {
        // Restricts GetAll to one RtId, an optional workflow id and the query rule types, adding
        // eRuleCaxQry only when includeCadReader is true; other rule types are excluded. GetAll
        // clears values and filters again itself.
        ClearValuesAndFilter();

        CESType_FilterRule filter = new CESType_FilterRule();
        filter.rtIds = rtId;
        filter.wftId = wftId;
        filter.ContainDisabled = containDisabled;
       string ruleTps= ((int)Enum_RuleType.eRuleQrySimple).ToString();
       ruleTps += "," + ((int)Enum_RuleType.eRuleQry).ToString();
       ruleTps += "," + ((int)Enum_RuleType.eRuleQrySimple).ToString();
       if (includeCadReader)
       {
           ruleTps += "," + ((int)Enum_RuleType.eRuleCaxQry).ToString();
       }

        filter.RuleType = ruleTps;
        return this.GetAll(filter);
    }

    /// <summary>
    /// 重新生成指定规则的Spec并保存
    /// </summary>
    /// <param name="ids"></param>
    /// <param name="tabNames"></param>
    /// <param name="fldNames"></param>
    /// <returns></returns>
    internal bool RefreshSpec_(string ids, string tabNames="", string fldNames="")
    {
        // Re-saves the chosen rules so their specs are regenerated, passing tabNames and fldNames
        // on to Update. An empty ids returns true without touching the database. Of the listed
        // ids, only rules of the simple and full query types are loaded.
        if (string.IsNullOrEmpty(ids))
        {
            return true;
        }

        try
        {
            ClearValuesAndFilter();
            string[] values = ids.Split(',');
            base.MainTable.SetFilter("RuleId", values[0], "in");
            for (int i = 1; i < values.Length; i++)
            {
                base.MainTable.AddValue2Filter("RuleId", values[i]);
            }
            base.MainTable.SetFilterIn("RuleType", string.Join(",", ((int)Enum_RuleType.eRuleQrySimple).ToString(), ((int)Enum_RuleType.eRuleQry).ToString()),true);

            if (!base.GetList(true, false))
            {
                return false;
            }

            // All rows become objects before any Update runs, because Update stages through
            // _SetBO, which clears the very main-table buffer these rows sit in. Processing stops
            // at the first failed Update, and this method does nothing to undo the rules already
            // updated.
            cRuleQry x = null;
            cRuleQrys datas = new cRuleQrys();
            for (int i = 0; i < base.MainTable.RecordNum; i++)
            {
                x = _GetBO(i);
                datas.Add(x.RuleId, x);
            }

            for (int i = 0; i < datas.Count; i++)
            {
                x = datas.Item(i);
                if (!this.Update(ref x, null, tabNames, fldNames))
                {
                    return false;
                }
            }
            return true;
        }
        catch (Exception err)
        {
            base.SetErr("Error in cRuleQry.RefreshSpec_: " + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }


    /// <summary>
    /// add formula param types
    /// </summary>
    private void AddFmlParamTypes(string exprs, System.Xml.XmlElement node)
    {
        // Adds one param element per distinct {…} token in exprs, in order of first appearance.
        // The non-greedy pattern stops at the first closing brace, so "{a}+{b}+{a}" yields {a} and
        // {b}. Nothing is added when exprs has no braces.
        if (!System.Text.RegularExpressions.Regex.IsMatch(exprs, @"\{.*?\}"))
        {
            return;
        }

        List<string> keys = new List<string>();
        foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(exprs, @"\{.*?\}"))
        {
            if (!keys.Contains(m.Value))
                keys.Add(m.Value);
        }
        // {vDate} and {vNow} get their own basetype and paramsymbol codes. Every other token gets
        // this default pair, which is reset at the top of each pass so one token's codes do not
        // leak into the next.
        string baseType = "2";
        string paramSym = "5";
        foreach (string key in keys)
        {
            baseType = "2";
            paramSym = "5";
            switch (key)
            {
                case "{vDate}":
                    baseType = "3";
                    paramSym = "3";
                    break;
                case "{vNow}":
                    baseType = "3";
                    paramSym = "4";
                    break;

            }

            System.Xml.XmlElement subNode = node.OwnerDocument.CreateElement("param");
            subNode.SetAttribute("paramsymbol", paramSym);
            subNode.SetAttribute("basetype", baseType);
            subNode.SetAttribute("paramname", key);
            node.AppendChild(subNode);
        }
    }
    /// <summary>
    /// Builds query rules from the attached fields of each table. Per table, all compute fields
    /// give one rule with id "_att_compute_" plus the table id. Join fields give one rule per
    /// distinct JoinCond, numbered "_att_join_&lt;tableId&gt;_0", "_1" and so on. Each rule targets
    /// the table itself, clears data fields, sorts last with AppOrder Int32.MaxValue, and carries
    /// an XML spec whose sql attribute is assembled here. The rules are returned, and with
    /// push2Local they are also written locally.
    /// </summary>
    public List<cRuleQry> ConvertAttchFldToRule(ESRtTables tabs,int wftId=0, bool push2Local=false,CLDBCommon.DBMSTypes dBMSTypes = CLDBCommon.DBMSTypes.eNone)
    {
        List<cRuleQry> rets = new List<cRuleQry>();

        IEnumerable<ESAttchField> attchFldList;
        foreach (ESRtTable tab in tabs)
        {
            var lst = tab.AttchFields;
            // Attached fields not bound to a table field (BindRtfId 0) are ignored, and a table
            // with none bound produces no rule.
            attchFldList = lst.Where(b => b.BindRtfId != 0);
            if (attchFldList.Count() == 0)
            {
                continue;
            }

            if (attchFldList.Where(b=>b.AttchType == CESEnum_AttchFldType.ComputeFld).Count() > 0)
            {
                //add computeTable
                cRuleQry cRule = new cRuleQry();
                cRule.RtId = tab.RtId;
                cRule.DtIdDest = tab.DtId;
                cRule.RuleId = "_att_compute_" + tab.Id;
                cRule.WftIds = wftId.ToString();
                cRule.RuleType = Enum_RuleType.eRuleQry;
                cRule.Op = "1," + ((int)Enum_RuleQryOp.eOpCascadeViewData).ToString() + "," + ((int)Enum_RuleQryOp.eOpNoActionByCadReader).ToString();
                cRule.FillManner.RttIdDest = tab.Id;
                cRule.FillManner.DestTabStyle = tab.Style;
                cRule.FillManner.IfClearDataFld = true;
                cRule.AppOrder = Int32.MaxValue;
                System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                System.Xml.XmlElement spec = xmlDoc.CreateElement("spec");
                spec.SetAttribute("usedb", "0");
                // The where-part element is "params" for simple-style tables and "rtts" otherwise.
                // Simple tables receive referenced fields as parameters, while other styles read
                // the table through tabAlias.
                System.Xml.XmlElement wherePart = (System.Xml.XmlElement)(spec.AppendChild(xmlDoc.CreateElement(tab.Style == CESEnum_TabStyle.simple ? "params" : "rtts")));
                string tabAlias = RulePubFunc.GetTabAlias_(enum_fromTableType.tbTempTable, tab.RtId, tab.Id, "", DBMSTypes.eNone);
                System.Xml.XmlElement rttNode = null;
                System.Xml.XmlElement rtfNode = null;
                List<string> fldSqlList = new List<string>();
                List<int> allRtfIds = new List<int>();
                foreach (ESAttchField attch in attchFldList.Where(b=>b.AttchType== CESEnum_AttchFldType.ComputeFld))
                {
                    // Each compute field becomes a locked set-value fill item for its bound field,
                    // with num 1 and no ordering.
                    cRule.FillManner.Add(attch.BindRtfId, attch.Name, attch.AttchExpr, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, 1, true, attch.BaseType);
                    // Each occurrence of the table's real name, wrapped in the brackets SqlHelper
                    // gives for dBMSTypes and followed by a dot, is removed. Qualified references
                    // thus become bare field names that the field loop below can rewrite.
                    string expr = attch.AttchExprSpec.Replace(string.Format("{1}{0}{2}.", tab.RealName,SqlHelper.LeftSquareBrackets(dBMSTypes),SqlHelper.RightSquareBrackets(dBMSTypes)), "");
                    List<int> rtfIds = new List<int>();
                    foreach (ESRtField rtf in tab.Fields)
                    {
                        string rtfName = rtf.RealName;
                        // The name must stand as a whole identifier, so a field whose real name is
                        // contained in another field's name does not match. Every replacement runs
                        // on the same expression string in field order.
                        string rtfPattern = @"(?<!\w)" + System.Text.RegularExpressions.Regex.Escape(rtfName) + @"(?!\w)";
                        if (System.Text.RegularExpressions.Regex.IsMatch(expr, rtfPattern))
                        {
                            // Matched field names are rewritten: for a field with id 12, simple
                            // style gives "<F12>" and other styles give tabAlias followed by
                            // ".F12".
                            expr= tab.Style == CESEnum_TabStyle.simple?System.Text.RegularExpressions.Regex.Replace(expr, rtfPattern, m => string.Format("<F{0}>",rtf.Id)) : System.Text.RegularExpressions.Regex.Replace(expr, rtfPattern, m => string.Format("{0}.F{1}",tabAlias,rtf.Id));

                            //区块
                            if (tab.Style != CESEnum_TabStyle.simple)
                            {
                                // In block tables every referenced field must also be a match key.
                                // A new one becomes an unlocked match-with item wrapped in the
                                // DBMS null function, defaulting to 0 for numeric fields and ''
                                // otherwise; numeric id 12 gives the null function applied to
                                // alias.F12 and 0, selected as F12. A field already among the
                                // items just has its Op switched to match-with.
                                ESRuleQry_FillItem matchFldExist = cRule.FillManner.ItemById(rtf.Id);
                                if (matchFldExist == null)
                                {
                                    //add matchFld
                                    string isnullSql = rtf.BaseType == CESEnum_BaseType.esBaseTypeNum ? "{1}({0},0)" : "{1}({0},'')";
                                    string matchFldSql = string.Format(isnullSql,string.Format("{0}.F{1}", tabAlias, rtf.Id),SqlHelper.IsNullFunc(dBMSTypes));
                                    cRule.FillManner.Add(rtf.Id, rtf.Name, matchFldSql, Enum_RuleFillOp.esFillOpMatchWith, CESEnum_OrdType.eOrderByNone, 1, false, rtf.BaseType);
                                    fldSqlList.Add(string.Format("{0} as F{1}", matchFldSql, rtf.Id));
                                }
                                else
                                {
                                    matchFldExist.Op = Enum_RuleFillOp.esFillOpMatchWith;
                                }
                                // One <t> element per table id is reused, and each referenced
                                // field appends an <f> child carrying its id and name.
                                rttNode = (System.Xml.XmlElement)(wherePart.SelectSingleNode("./t[@id='" + tab.Id + "']"));
                                if (rttNode == null)
                                {
                                    rttNode = (System.Xml.XmlElement)(wherePart.AppendChild(xmlDoc.CreateElement("t")));
                                    rttNode.SetAttribute("id", tab.Id.ToString());
                                }
                                rtfNode = (System.Xml.XmlElement)(rttNode.AppendChild(xmlDoc.CreateElement("f")));
                                rtfNode.SetAttribute("id", rtf.Id.ToString());
                                rtfNode.SetAttribute("name", rtf.Name);
                            }
                            //简表
                            else
                            {
                                // Simple tables instead get a param element per referenced field,
                                // named "<F id>" to match the rewritten expression and described
                                // as "local." plus the field's full name.
                                rtfNode = (System.Xml.XmlElement)(wherePart.AppendChild(xmlDoc.CreateElement("param")));
                                rtfNode.SetAttribute("paramsymbol", "7");
                                rtfNode.SetAttribute("basetype", ((int)rtf.BaseType).ToString());
                                rtfNode.SetAttribute("paramname", string.Format("<F{0}>", rtf.Id));
                                rtfNode.SetAttribute("desc", "local." + rtf.FullName);
                            }

                            rtfIds.Add(rtf.Id);
                        }

                        
                    }
                    // The rewritten expression is selected under the bound field's column name,
                    // for example "expr as F30" for BindRtfId 30.
                    fldSqlList.Add(string.Format("{0} as F{1}",expr,attch.BindRtfId));
                    // RelaRtfs is rebuilt on every compute field from the ids referenced by all
                    // compute fields so far. rtfIds is rebuilt on each pass.
                    allRtfIds.AddRange(rtfIds);
                    cRule.Rela.RelaRtfs = string.Join<int>(",", allRtfIds.Distinct());
                }
                // Block tables also select the alias's rn column and list it in the <t> element as
                // field id 0, named rn.
                if (tab.Style != CESEnum_TabStyle.simple)
                {
                    fldSqlList.Add(string.Format("{0}.rn as rn", tabAlias));
                    rttNode = (System.Xml.XmlElement)(wherePart.SelectSingleNode("./t[@id='" + tab.Id + "']"));
                    if (rttNode == null)
                    {
                        rttNode = (System.Xml.XmlElement)(wherePart.AppendChild(xmlDoc.CreateElement("t")));
                        rttNode.SetAttribute("id", tab.Id.ToString());
                    }
                    rtfNode = (System.Xml.XmlElement)(rttNode.AppendChild(xmlDoc.CreateElement("f")));
                    rtfNode.SetAttribute("id", "0");
                    rtfNode.SetAttribute("name", "rn");
                }

                //add param nodes
                if (tab.Style != CESEnum_TabStyle.simple)
                {
                    // Parameter tokens found in the select list go into a separate params element,
                    // which is placed first in spec only when at least one exists. Simple tables
                    // append them to their existing params where-part.
                    System.Xml.XmlElement paramsNode = xmlDoc.CreateElement("params");
                    AddFmlParamTypes(string.Join(",", fldSqlList), paramsNode);
                    if (paramsNode.ChildNodes.Count > 0)
                    {
                        spec.PrependChild(paramsNode);
                    }
                }
                else
                {
                    AddFmlParamTypes(string.Join(",", fldSqlList), wherePart);
                }
                //sqlpart
                string sql = string.Format("select {0}", string.Join(",", fldSqlList));
                // The sql attribute has the form "select e1 as F1,e2 as F2". Block tables add "
                // from " and the alias; simple tables get no FROM clause. The finished XML becomes
                // RuleSpec.
                if (tab.Style != CESEnum_TabStyle.simple)
                {
                    sql += " from " + tabAlias;
                }
                spec.SetAttribute("sql", sql);
                cRule.RuleSpec = spec.OuterXml;
                rets.Add(cRule);
            }

            //add joinTab
            int currTabIndex = 0;
            // Join rules are numbered per table from 0, in the order the JoinCond groups appear.
            foreach (System.Linq.IGrouping<string, ESAttchField> joinGrps in attchFldList.Where(b=>b.AttchType==CESEnum_AttchFldType.JoinFld).GroupBy(b => b.JoinCond))
            {
                // All fields in a group share JoinCond, so the first one supplies the rule's
                // JoinCond and also its Dt.
                ESAttchField attch = joinGrps.FirstOrDefault();
                cRuleQry cRule = new cRuleQry();
                cRule.RtId = tab.RtId;
                cRule.DtIdDest = tab.DtId;
                cRule.RuleId = "_att_join_" + tab.Id + "_" + (currTabIndex++).ToString();
                cRule.RuleType = Enum_RuleType.eRuleQry;
                cRule.Dts = attch.Dt;
                cRule.JoinCond = attch.JoinCond;
                cRule.WftIds = wftId.ToString();
                cRule.Op = "1," + ((int)Enum_RuleQryOp.eOpCascadeViewData).ToString() + "," + ((int)Enum_RuleQryOp.eOpNoActionByCadReader).ToString();
                cRule.FillManner.RttIdDest = tab.Id;
                cRule.FillManner.DestTabStyle = tab.Style;
                cRule.FillManner.IfClearDataFld = true;
                cRule.AppOrder = Int32.MaxValue;
                System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                System.Xml.XmlElement spec = xmlDoc.CreateElement("spec");
                spec.SetAttribute("usedb", "0");
                System.Xml.XmlElement wherePart = (System.Xml.XmlElement)(spec.AppendChild(xmlDoc.CreateElement(tab.Style == CESEnum_TabStyle.simple ? "params" : "rtts")));
                List<string> fldSqlList = new List<string>();
                string tabAlias = RulePubFunc.GetTabAlias_(enum_fromTableType.tbTempTable, tab.RtId, tab.Id, "", DBMSTypes.eNone);

                foreach (ESAttchField attch1 in joinGrps)
                {
                    // Every join field becomes a locked set-value fill item. When its bound field
                    // exists in the table, SheetId, HeadMark and PicType are copied onto the item
                    // just added.
                    cRule.FillManner.Add(attch1.BindRtfId, attch1.Name,attch1.AttchExpr, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, 1, true, attch1.BaseType);

                    ESRtField tabField = tab.Fields.ItemById(attch1.BindRtfId);
                    if (tabField != null)
                    {
                        ESRuleQry_FillItem fill = cRule.FillManner.ItemById(tabField.Id);
                        fill.SheetId = tabField.SheetId;
                        fill.HeadMark = tabField.HeadMark;
                        fill.PicType = tabField.PicType;
                    }

                    // Join fields are selected with their spec expression unchanged, under F plus
                    // the bound field id.
                    fldSqlList.Add(string.Format("{0} as F{1}",attch1.AttchExprSpec,attch1.BindRtfId));
                }

                List<int> rtfIds = new List<int>();
                //join条件
                List<string> whereCond = new List<string>();
                // The group key is itself XML: each child of its root carries "left" and "right"
                // attributes of the form "table.field". The right-hand field name is looked up by
                // Name in the destination table, and children without a match are skipped. Both
                // attributes need a dot, or the [1] index throws.
                System.Xml.XmlDocument condDoc = new System.Xml.XmlDocument();
                condDoc.LoadXml(joinGrps.Key);
                System.Xml.XmlElement rttNode = null;
                System.Xml.XmlElement rtfNode = null;
                foreach (System.Xml.XmlElement rel in condDoc.DocumentElement.ChildNodes)
                {
                    string keyFldName = rel.GetAttribute("right").Split('.')[1];
                    ESRtField keyField = tab.Fields.FirstOrDefault(b => b.Name == keyFldName);
                    if (keyField == null)
                    {
                        continue;
                    }
                    string isnullSql = keyField.BaseType == CESEnum_BaseType.esBaseTypeNum ? "{1}({0},0)" : "{1}({0},'')";
                    // The left side becomes a bracketed table.field wrapped in the null function,
                    // with the default chosen by the key's type. For example, left "Orders.CustNo"
                    // on a string key gives the null function over the bracketed Orders.CustNo and
                    // ''.
                    string joinFldExpr = string.Format(isnullSql, string.Format("{2}{0}{3}.{2}{1}{3}", rel.GetAttribute("left").Split('.')[0], rel.GetAttribute("left").Split('.')[1],SqlHelper.LeftSquareBrackets(dBMSTypes),SqlHelper.RightSquareBrackets(dBMSTypes)), SqlHelper.IsNullFunc(dBMSTypes));
                    if (tab.Style != CESEnum_TabStyle.simple)
                    {
                        // Block tables compare that expression with the wrapped alias.F<id> of the
                        // key field, and make the key a match-with item selected under its id.
                        // Simple tables compare it with the "<F id>" placeholder and declare that
                        // placeholder as a param.
                        whereCond.Add(string.Format("{0}={1}" ,joinFldExpr,string.Format(isnullSql, string.Format("{0}.F{1}",tabAlias,keyField.Id),SqlHelper.IsNullFunc(dBMSTypes))));

                        ESRuleQry_FillItem matchFldExist = cRule.FillManner.ItemById(keyField.Id);
                        if (matchFldExist == null)
                        {
                            //add matchFld
                            cRule.FillManner.Add(keyField.Id, keyField.Name,joinFldExpr, Enum_RuleFillOp.esFillOpMatchWith, CESEnum_OrdType.eOrderByNone, 1, false, keyField.BaseType);
                            fldSqlList.Add(string.Format("{0} as F{1}",joinFldExpr,keyField.Id));
                        }
                        else
                        {
                            matchFldExist.Op = Enum_RuleFillOp.esFillOpMatchWith;
                        }
                        // rtfIds keeps block-style key fields unique, so each key gets one <f>
                        // element even when several conditions use it.
                        if (!rtfIds.Contains(keyField.Id))
                        {
                            rttNode = (System.Xml.XmlElement)(wherePart.SelectSingleNode("./t[@id='" + tab.Id + "']"));
                            if (rttNode == null)
                            {
                                rttNode = (System.Xml.XmlElement)(wherePart.AppendChild(xmlDoc.CreateElement("t")));
                                rttNode.SetAttribute("id", tab.Id.ToString());
                            }
                            rtfNode = (System.Xml.XmlElement)(rttNode.AppendChild(xmlDoc.CreateElement("f")));
                            rtfNode.SetAttribute("id", keyField.Id.ToString());
                            rtfNode.SetAttribute("name", keyField.Name);
                            rtfIds.Add(keyField.Id);
                        }
                        
                    }
                    else
                    {

                        whereCond.Add(string.Format("{0}={1}", joinFldExpr, string.Format("<F{0}>", keyField.Id)));
                        rtfNode = (System.Xml.XmlElement)(wherePart.AppendChild(xmlDoc.CreateElement("param")));
                        rtfNode.SetAttribute("paramsymbol", "7");
                        rtfNode.SetAttribute("basetype", ((int)keyField.BaseType).ToString());
                        rtfNode.SetAttribute("paramname", string.Format("<F{0}>",keyField.Id));
                        rtfNode.SetAttribute("desc", "local." + keyField.FullName);
                        rtfIds.Add(keyField.Id);

                    }
                }

                if (tab.Style != CESEnum_TabStyle.simple)
                {
                    fldSqlList.Add(string.Format("{0}.rn as rn", tabAlias));
                    rttNode = (System.Xml.XmlElement)(wherePart.SelectSingleNode("./t[@id='" + tab.Id + "']"));
                    if (rttNode == null)
                    {
                        rttNode = (System.Xml.XmlElement)(wherePart.AppendChild(xmlDoc.CreateElement("t")));
                        rttNode.SetAttribute("id", tab.Id.ToString());
                    }
                    rtfNode = (System.Xml.XmlElement)(rttNode.AppendChild(xmlDoc.CreateElement("f")));
                    rtfNode.SetAttribute("id", "0");
                    rtfNode.SetAttribute("name", "rn");
                }

                // RelaRtfs lists the key fields used by the join conditions, in the order they
                // were first added.
                cRule.Rela.RelaRtfs = string.Join<int>(",",rtfIds);

                // Block tables list Dt and the alias side by side so the WHERE conditions join
                // them, while simple tables use Dt alone. Conditions are joined with " and ", and
                // "select distinct" drops repeated rows.
                string tabPart = tab.Style != CESEnum_TabStyle.simple?string.Format("{0},{1}", joinGrps.FirstOrDefault().Dt,tabAlias):joinGrps.FirstOrDefault().Dt;
                string sql = string.Format("select distinct {0} from {1} where {2}",string.Join(",",fldSqlList),tabPart,string.Join(" and ",whereCond));
                spec.SetAttribute("sql", sql);
                cRule.RuleSpec = spec.OuterXml;
                rets.Add(cRule);
            }
        }

        // Before each push, the sub-tables are cleared and the schema is declared again, so every
        // rule is staged against the same layout.
        if (push2Local)
        {
            foreach (cRuleQry x in rets)
            {
                this.ClearSubTables();
                this.Init_();
                Push2Local(x);
            }
        }
        return rets;
    }
    /// <summary>
    /// 写入本地数据库
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    private bool Push2Local(cRuleQry x)
    {
        // Writes one rule into the local database opened with m_sLocalDbKey. Rows with this RuleId
        // are first deleted under every name in the map. The rule is then staged with _SetBO, and
        // for each name a new BOTable gets the staged table's fields and record count and is
        // added. Returns false at the first failed add; exceptions become a customed error.
        try
        {
            this.ConnectLocal(m_sLocalDbKey);
            // Maps each local table or view name to the staged buffer that feeds it. The main
            // buffer serves both ES_Rules and ES_v_RuleQry, and the workflow buffer both
            // ES_v_WftRules and ES_WftRules; ES_RuleQry and three of the relation tables are not
            // among the names.
            Dictionary<string, BOTable> tabMapDic = new Dictionary<string, BOTable>();
            tabMapDic.Add("ES_Rules", this.MainTable);
            tabMapDic.Add("ES_v_RuleQry", this.MainTable);
            tabMapDic.Add("ES_v_RuleFill", this.SubTable("ES_RuleFill"));
            tabMapDic.Add("ES_v_WftRules", this.SubTable("ES_WftRules"));
            tabMapDic.Add("ES_WftRules", this.SubTable("ES_WftRules"));
            tabMapDic.Add("ES_RuleRel_Rtfs", this.SubTable("ES_RuleRel_Rtfs"));
            // Existing local rows for the rule are removed first, so the adds below replace them
            // instead of adding alongside.
            foreach (string key in tabMapDic.Keys)
            {
                // The delete table declares only RuleId, which is all it needs to filter on, and
                // joins m_oDba as each add below does.
                BOTable deltab = new BOTable();
                deltab.SetTableName(key);
                deltab.AddField("RuleId", CLDBCommon.ESDataTypes.esString);
                deltab.SetFilter("RuleId", x.RuleId);
                deltab.JoinTrans(m_oDba);
                deltab.Delete();
            }

            base.ClearErr();
            this._SetBO(x);

            foreach (string key in tabMapDic.Keys)
            {
                BOTable addTab = new BOTable();
                BOTable srcTab = tabMapDic[key];
                // Each add table takes the staged field collection entry by entry, plus the same
                // RecordNum, so it writes the rows _SetBO staged.
                addTab.SetTableName(key);
                foreach (string fld in srcTab.Flds.Keys)
                {
                    addTab.Flds.Add(fld, srcTab.Flds[fld]);
                }
                addTab.RecordNum = srcTab.RecordNum;

                // Only the entry keyed by the main table's view name gets RttIdDest, Style and
                // IfClearDataFld made writable and filled from FillManner on every row, since
                // _SetBO leaves these main-table fields unset. Field entries are looked up by
                // lowercase name.
                if (srcTab == this.MainTable && key == this.MainTable.ViewName)
                {
                    addTab.Flds["RttIdDest".ToLower()].ReadOnly = false;
                    addTab.Flds["Style".ToLower()].ReadOnly = false;
                    addTab.Flds["IfClearDataFld".ToLower()].ReadOnly = false;
                    for (int i = 0; i < addTab.RecordNum; i++)
                    {
                        addTab.SetFldValue("RttIdDest", x.FillManner.RttIdDest, i);
                        addTab.SetFldValue("Style", x.FillManner.DestTabStyle, i);
                        addTab.SetFldValue("IfClearDataFld", x.FillManner.IfClearDataFld, i);
                    }
                }
                // The view-only fill columns are made writable and filled per row from the first
                // fill item whose RtfIdDest matches; a row without a match keeps these columns
                // unset.
                if (key== "ES_v_RuleFill")
                {
                    addTab.Flds["FldName".ToLower()].ReadOnly = false;
                    addTab.Flds["BaseType".ToLower()].ReadOnly = false;
                    addTab.Flds["HeadMark".ToLower()].ReadOnly = false;
                    addTab.Flds["SheetId".ToLower()].ReadOnly = false;
                    addTab.Flds["PicType".ToLower()].ReadOnly = false;
                    addTab.Flds["SpecialBaseType".ToLower()].ReadOnly = false;
                    for (int i = 0; i < addTab.RecordNum; i++)
                    {
                        int fldId = addTab.GetFldValue<int>("RtfIdDest", i);
                        foreach (ESRuleQry_FillItem item in x.FillManner)
                        {
                            if (fldId==item.RtfIdDest)
                            {
                                addTab.SetFldValue("FldName", item.FldName, i);
                                addTab.SetFldValue("BaseType", item.BaseType, i);
                                addTab.SetFldValue("HeadMark", item.HeadMark, i);
                                addTab.SetFldValue("SheetId", item.SheetId, i);
                                addTab.SetFldValue("PicType", item.PicType, i);
                                addTab.SetFldValue("SpecialBaseType", item.SpecialBaseType, i);
                                break;
                            }
                        }
                    }
                }
                addTab.JoinTrans(m_oDba);
                if (!addTab.Add2DB())
                {
                    return false;
                }
            }
            return true;
        }
        catch (Exception err)
        {
            base.SetErr("Error in cRuleQry.Push2Local: " + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

}
