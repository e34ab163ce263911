/*
 * Maps stored rule records between the ES_Rules table, its related sub-tables and views, and
 * cRuleBase objects, and builds listing, ordering, deletion, XML export and import, bulk resave
 * and encryption checks on top of that mapping. Init_ declares the layout from the constructor;
 * the readers set filters through AssignFilter_, fetch rows, and convert each row with _GetBO0,
 * which then collects workflow ids through _GetBO_Wft. _SetBO0 does the reverse for one rule and
 * its relation rows. All methods share the same MainTable and SubTable buffers, and most clear
 * values or filters first, so calls on one instance must not overlap.
 */
using ProcRules;
using com.alvorio.elasticsearch.core;
using me.es.server.RuleReader2;
using ESBaseCore;
using ESTypeDesign;
using System;
using System.Collections.Generic;
using System.Linq;

using CLDBCommon;
using System.Xml;

/// <summary>
/// 更新类规则
/// </summary>
public class cRuleBaseRepo : BOSet
{
    /// <summary>
    /// The base constructor runs first, then Init_ declares every table and field, so MainTable and
    /// each named sub-table exist before any read or write method on this instance touches them.
    /// </summary>
    public cRuleBaseRepo () : base()
    {
        Init_();
    }

    /// <summary>
    /// Declares the schema the rest of the class works against: the main table and its fields, a
    /// two-column key, several sub-tables and views tied on RuleId, and foreign keys that cascade
    /// from the main rule. The field names given here must match the names read in _GetBO0 and
    /// written in _SetBO0 and the filters set in AssignFilter_.
    /// </summary>
    protected override void Init_()
    {
        // The fifth argument names RtId and AppOrder, the same pair that _GetMaxAppOrder reads
        // (filter on RtId, highest AppOrder) and SetRuleOrder rewrites.
        SetMainTable("ES_Rules", "", "", "", "RtId,AppOrder", "");

        // RuleId is the only main-table field passed the trailing true; it is the column every
        // sub-table foreign key below points at, and _SetBO0 and CheckUnique set it together with
        // OldId as its prior value.
        AddFldInMain("RuleId", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "", 20, true);
        AddFldInMain("RtId", CLDBCommon.ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "", 20);
        AddFldInMain("RuleName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_Rules_RuleName),
            "", 100);
        AddFldInMain("RuleDesc", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("RuleType", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("RuleSpec", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("AppOrder", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("Op", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",50);
        AddFldInMain("FilterCond", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("DbType", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        // TIds holds the comma-separated workflow ids from WftIds; _GetBO0 reads it but then lets
        // _GetBO_Wft assign WftIds again from the WftRules rows.
        AddFldInMain("TIds", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",500);
        AddFldInMain("CreTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("CreUId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("CreUName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "", 50);
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "", 50);
        AddFldInMain("Ver", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        // Boolean options are kept as Int columns: _SetBO0 writes 1 or 0, and _GetBO0 reads any
        // nonzero value as true, so a stored 2 or -1 also comes back as true.
        AddFldInMain("UseIsNull", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        // NotAddRcIdRel, NotTriggerWi, ExecCond and the three App flags pass an empty display name
        // instead of a GetDisplayName lookup.
        AddFldInMain("NotAddRcIdRel", CLDBCommon.ESDataTypes.Int, "");

        AddFldInMain("UpdTmpCase", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("UpdWfHisData", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("NotTriggerWi", CLDBCommon.ESDataTypes.Int, "");
        AddFldInMain("RuleRemark", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "", 2000);
        // ReSave is read back differently from the other flags: _GetBO0 treats only the value 1 as
        // true, so a stored 2 reads as false for this field alone.
        AddFldInMain("ReSave", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "");
        AddFldInMain("ExecCond", CLDBCommon.ESDataTypes.Str, "", "", 1500);
        AddFldInMain("AppHide", CLDBCommon.ESDataTypes.Int, "", "");
        AddFldInMain("AppMenu", CLDBCommon.ESDataTypes.Int, "", "");
        AddFldInMain("AppVBA", CLDBCommon.ESDataTypes.Int, "", "");

        // Declares RtId plus RuleName as a key on the main table; CheckUnique fills exactly these
        // two together with RuleId, each with its old value, before asking MainTable to check
        // uniqueness on row 0.
        MainTable.AddAk("RtId,RuleName");

        // The v_AllUpdRules sub-table repeats the main columns and adds destination and option
        // columns (DtIdDest, DsId, UseTrans, RtIdDest, IsRollback, DistinctFromSelf, DtNameDest)
        // found only here; GetAllForHotKey and GetUpdRulesByRt query it directly, and _GetBO0
        // reads the extra columns only when its getURules argument is true.
        AddSubTable(sTABLE_v_AllUpdRules, "", "", "", false);
        AddFldInSub(sTABLE_v_AllUpdRules, "RuleId", CLDBCommon.ESDataTypes.Num, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "RtId", CLDBCommon.ESDataTypes.Num, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "RuleName", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules,"RuleDesc", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "RuleType", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "RuleSpec", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "AppOrder", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "Op", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "FilterCond", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "DbType", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "TIds", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "CreTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "CreUId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "CreUName", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "UpdTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "UpdUId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "UpdUName", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "Ver", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "UseIsNull", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "DtIdDest", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "DsId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "UseTrans", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "RtIdDest", CLDBCommon.ESDataTypes.Num, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "IsRollback", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "NotAddRcIdRel", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "AppHide", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "AppMenu", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "AppVBA", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "DistinctFromSelf", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);

        AddFldInSub(sTABLE_v_AllUpdRules, "UpdTmpCase", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "DtNameDest", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "UpdWfHisData", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "NotTriggerWi", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);

        AddFldInSub(sTABLE_v_AllUpdRules, "RuleRemark", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);

        AddFldInSub(sTABLE_v_AllUpdRules, "ReSave", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub(sTABLE_v_AllUpdRules, "ExecCond", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);

        // The view is tied to the main table on RuleId with none for both actions, whereas the
        // rule-owned tables declared below pass cascade as the first action.
        AddFk(sTABLE_v_AllUpdRules, "RuleId", "RuleId", Enum_DelAction.none, Enum_DelAction.none);

        // WftRules holds one row per rule and workflow id (TId) and is declared with v_WftRules as
        // its second name; _GetBO_Wft reads TId and TName from it, _SetBO0 writes TId rows, and
        // AssignFilter_ filters it on TId.
        AddSubTable(sTABLE_WftRules, sTABLE_v_WftRules);
        AddFldInSub(sTABLE_WftRules, "RuleId", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_WftRules, "TId", CLDBCommon.ESDataTypes.Int);
        AddFldInSub(sTABLE_WftRules, "TName", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub(sTABLE_WftRules, "UpdTime", CLDBCommon.ESDataTypes.DateTime);
        AddFk(sTABLE_WftRules, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);

        // The four RuleRel tables each pair a RuleId with one related id (DtId, FldId, RttId,
        // RtfId); _SetBO0 fills them from the comma lists in x.Rela, one row per id, and each
        // cascades from the main rule.
        AddSubTable(sTABLE_RuleRel_Dt, "", "", "", false);
        AddFldInSub(sTABLE_RuleRel_Dt, "RuleId", CLDBCommon.ESDataTypes.Num, "", "", 20);
        AddFldInSub(sTABLE_RuleRel_Dt, "DtId", CLDBCommon.ESDataTypes.Int);
        AddFldInSub(sTABLE_RuleRel_Dt, "UpdTime", CLDBCommon.ESDataTypes.DateTime);
        AddFk(sTABLE_RuleRel_Dt, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);

        AddSubTable(sTABLE_RuleRel_DtFld, "", "", "", false);
        AddFldInSub(sTABLE_RuleRel_DtFld, "RuleId", CLDBCommon.ESDataTypes.Num, "", "", 20);
        AddFldInSub(sTABLE_RuleRel_DtFld, "FldId", CLDBCommon.ESDataTypes.Int);
        AddFldInSub(sTABLE_RuleRel_DtFld, "UpdTime", CLDBCommon.ESDataTypes.DateTime);
        AddFk(sTABLE_RuleRel_DtFld, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);

        AddSubTable(sTABLE_RuleRel_Rtts, "", "", "", false);
        AddFldInSub(sTABLE_RuleRel_Rtts, "RuleId", CLDBCommon.ESDataTypes.Num, "", "", 20);
        AddFldInSub(sTABLE_RuleRel_Rtts, "RttId", CLDBCommon.ESDataTypes.Int);
        AddFldInSub(sTABLE_RuleRel_Rtts, "UpdTime", CLDBCommon.ESDataTypes.DateTime);
        AddFk(sTABLE_RuleRel_Rtts, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);

        AddSubTable(sTABLE_RuleRel_Rtfs, "", "", "", false);
        AddFldInSub(sTABLE_RuleRel_Rtfs, "RuleId", CLDBCommon.ESDataTypes.Num, "", "", 20);
        AddFldInSub(sTABLE_RuleRel_Rtfs, "RtfId", CLDBCommon.ESDataTypes.Int);
        AddFldInSub(sTABLE_RuleRel_Rtfs, "UpdTime", CLDBCommon.ESDataTypes.DateTime);
        AddFk(sTABLE_RuleRel_Rtfs, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);

        // These tables get only a RuleId foreign key with cascade as the first action and no field
        // declarations, so this class never reads or writes their rows; the key ties them to the
        // main rule record when a rule is deleted through Delete or DelByRt.
        AddFk(sTABLE_RuleQry, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleFill, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleUpd, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_URuleFill, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleDelCase, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleNewCase, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleDelDetail, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleInsDetail, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleInsDT, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_URuleFillRt, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleNewWord, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk("ES_Tmp_OpGroupRules", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleProcedure, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
        AddFk(sTABLE_RuleProcedureParam, "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);

        // Three read-only views used solely by _GetRuleRefInfos, each keyed by RuleId: reference
        // rows with a RefType and destination RtId, auto-commit destinations with a WftId, and
        // plain update destinations.
        AddSubTable(sTABLE_v_RuleUpd_CalcState, "", "", "", false);
        AddFldInSub(sTABLE_v_RuleUpd_CalcState, "RuleId", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_v_RuleUpd_CalcState, "FldIdDest", CLDBCommon.ESDataTypes.Int);
        AddFldInSub(sTABLE_v_RuleUpd_CalcState, "RtIdDest", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_v_RuleUpd_CalcState, "RefType", CLDBCommon.ESDataTypes.Int);

        AddSubTable(sTABLE_v_RuleUpd_AutoCommit, "", "", "", false);
        AddFldInSub(sTABLE_v_RuleUpd_AutoCommit, "RuleId", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_v_RuleUpd_AutoCommit, "RtIdDest", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_v_RuleUpd_AutoCommit, "WftId", CLDBCommon.ESDataTypes.Int);

        AddSubTable(sTABLE_v_RuleUpd_RtIdDest, "", "", "", false);
        AddFldInSub(sTABLE_v_RuleUpd_RtIdDest, "RuleId", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_v_RuleUpd_RtIdDest, "RtId", CLDBCommon.ESDataTypes.Num);

        // 数据加密视图 - 方便取源data_encrypt属性
        AddSubTable(sTABLE_v_URuleFillDataEncrypt, "", "", "", false);
        // Read only by the collection overload of _CheckUpdRtDataEncrypt, which splits SourceExp
        // on dots to find the source field and compares its encryption flag with DataEncryptDest.
        AddFldInSub(sTABLE_v_URuleFillDataEncrypt, "RtId", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_v_URuleFillDataEncrypt, "RuleId", CLDBCommon.ESDataTypes.Num);
        AddFldInSub(sTABLE_v_URuleFillDataEncrypt, "RuleName", CLDBCommon.ESDataTypes.Str);
        AddFldInSub(sTABLE_v_URuleFillDataEncrypt, "FldIdDest", CLDBCommon.ESDataTypes.Int);
        AddFldInSub(sTABLE_v_URuleFillDataEncrypt, "FldNameDest", CLDBCommon.ESDataTypes.Str);
        AddFldInSub(sTABLE_v_URuleFillDataEncrypt, "SourceExp", CLDBCommon.ESDataTypes.Str);
        AddFldInSub(sTABLE_v_URuleFillDataEncrypt, "DataEncryptDest", CLDBCommon.ESDataTypes.Int);
    }

    /// <summary>
    /// Does nothing; the readers here call _GetBO0 directly with a row index and a table choice
    /// instead of going through this hook.
    /// </summary>
    protected override void GetBO_()
    {
        
    }

    /// <summary>
    /// Copies row index of either MainTable or, when getURules is true, the v_AllUpdRules sub-table
    /// into x, then fills the workflow lists. The caller must already have fetched rows into the
    /// chosen table, and index must be below its RecordNum. getURules must match the table that was
    /// actually queried: GetAll passes false, while GetAllForHotKey and GetUpdRulesByRt pass true.
    /// </summary>
    protected void _GetBO0(ref cRuleBase x, int index = 0, bool getURules = false)
    {
        // Marks x as built from a stored row, as opposed to an object created for a new rule.
        x.ExistsInDB = true;

        BOTable otable = getURules ? SubTable(sTABLE_v_AllUpdRules) : MainTable;

        x.RuleId = otable.GetFldValue<string>("RuleId", index, false);
        // OldId keeps the key as loaded, so _SetBO0 and CheckUnique can pass it as the previous
        // value even after RuleId is edited on the object.
        x.OldId = x.RuleId;     // 主键
        x.RtId = otable.GetFldValue<string>("RtId", index, false);
        x.RuleName = otable.GetFldValue<string>("RuleName", index, false);
        // RuleName_0 plays the same role for the name, which is part of the RtId plus RuleName
        // key.
        x.RuleName_0 = x.RuleName;
        x.RuleDesc = otable.GetFldValue<string>("RuleDesc", index, false);
        // RuleType and DbType are stored as integers and cast straight to their enums with no
        // range check, so an unknown number becomes an enum value that matches no named member and
        // falls through every switch on RuleType.
        x.RuleType = (Enum_RuleType)otable.GetFldValue<int>("RuleType", index, false);

        x.RuleSpec = otable.GetFldValue<string>("RuleSpec", index, false);
        x.AppOrder = otable.GetFldValue<int>("AppOrder", index, false);
        x.Op = otable.GetFldValue<string>("Op", index, false);
        x.FilterCond = otable.GetFldValue<string>("FilterCond", index, false);
        x.DbType = (CLDBCommon.DBMSTypes)otable.GetFldValue<int>("DbType", index, false);

        // This TIds value does not survive the method: _GetBO_Wft, called at the end, assigns
        // WftIds again from the loaded WftRules rows.
        x.WftIds = otable.GetFldValue<string>("TIds", index, false);

        x.CreTime = otable.GetFldValue<DateTime>("CreTime", index, false);
        x.CreUid = otable.GetFldValue<int>("CreUId", index, false);
        x.CreUName = otable.GetFldValue<string>("CreUName", index, false);
        x.UpdTime = otable.GetFldValue<DateTime>("UpdTime", index, false);
        x.UpdUid = otable.GetFldValue<int>("UpdUId", index, false);
        x.UpdUName = otable.GetFldValue<string>("UpdUName", index, false);
        x.Ver = otable.GetFldValue<int>("Ver", index, false);

        // Any nonzero value gives true and only 0 gives false, the same for each of the eight
        // flags read this way.
        x.UseIsNull = otable.GetFldValue<int>("UseIsNull", index, false) == 0 ? false : true;
        x.NotAddRcIdRel = otable.GetFldValue<int>("NotAddRcIdRel", index, false) == 0 ? false : true;
        x.AppHide = otable.GetFldValue<int>("AppHide", index, false) == 0 ? false : true;
        x.AppMenu = otable.GetFldValue<int>("AppMenu", index, false) == 0 ? false : true;
        x.AppVBA = otable.GetFldValue<int>("AppVBA", index, false) == 0 ? false : true;
        x.UpdTmpCase = otable.GetFldValue<int>("UpdTmpCase", index, false) == 0 ? false : true;
        x.UpdWfHisData = otable.GetFldValue<int>("UpdWfHisData", index, false) == 0 ? false : true;
        x.NotTriggerWi = otable.GetFldValue<int>("NotTriggerWi", index, false) == 0 ? false : true;

        x.RuleRemark = otable.GetFldValue<string>("RuleRemark", index, false);

        // Only the value 1 counts as true here, unlike the flags above.
        x.ReSave = otable.GetFldValue<int>("ReSave", index, false) == 1;
        x.ExecCond = otable.GetFldValue<string>("ExecCond", index, false);

        // DBMSType2 is taken from dba rather than from the row, so it is the same for every rule
        // read through this instance, independent of the stored DbType.
        x.DBMSType2 = dba.DBMSType;

        // The destination and option columns exist only in v_AllUpdRules, so objects read from
        // MainTable by GetAll are left without these values by this method.
        if (getURules)
        {
            // RtIdDest is taken as text with GetFldText, unlike the typed reads around it, and is
            // later extended by _GetRuleRefInfos-style lists on the same object.
            x.RtIdDest = otable.GetFldText("RtIdDest", index);
            x.DsId = otable.GetFldValue<int>("DsId", index, false);
            x.UseTrans = otable.GetFldValue<int>("UseTrans", index, false);
            x.DtIdDest = otable.GetFldValue<int>("DtIdDest", index, false);
            x.DistinctFromSelf = otable.GetFldValue<int>("DistinctFromSelf", index, false) == 0 ? false : true;
            x.DtNameDest = otable.GetFldValue<string>("DtNameDest", index, false);
        }
        
        // Runs last so WftIds and WftNames reflect whatever WftRules rows are currently loaded in
        // that sub-table; when none were fetched for this rule, both become empty.
        _GetBO_Wft(ref x);
    }

    /// <summary>
    /// Scans every loaded WftRules row and keeps those whose RuleId text equals x.RuleId, so the
    /// cost grows with rules times rows. Example: rows (R1,3,A), (R2,5,B), (R1,7,C) and x.RuleId R1
    /// give WftIds "3,7" and WftNames "A,C". With no matching row both become empty strings.
    /// </summary>
    protected void _GetBO_Wft(ref cRuleBase x)
    {
        string wftIds = "";
        string wftNames = "";

        BOTable otable = SubTable(sTABLE_WftRules);
        for (int i = 0; i < otable.RecordNum; i++)
        {
            if (otable.GetFldText("RuleId", i) != x.RuleId)
            {
                continue;
            }
            // Each match is added with a leading comma, and the first character is removed after
            // the loop, which avoids special-casing the first item.
            wftIds = wftIds + "," + otable.GetFldText("TId", i);
            wftNames = wftNames + "," + otable.GetFldText("TName", i);
        }
        // Both strings grow in the same step, so testing wftIds alone tells that wftNames also
        // starts with a comma and can be trimmed the same way.
        if (!string.IsNullOrEmpty(wftIds))
        {
            wftIds = wftIds.Substring(1);
            wftNames = wftNames.Substring(1);
        }
        x.WftIds = wftIds;
        x.WftNames = wftNames;
    }

    /// <summary>
    /// Does nothing; writing goes through _SetBO0, which takes the rule object explicitly.
    /// </summary>
    protected override void SetBO_()
    {

    }

    /// <summary>
    /// Fills row 0 of the main table and the relation sub-tables from x after clearing all buffered
    /// values; nothing here writes to the database, so a caller must save afterwards. The key and
    /// name are set with the values loaded by _GetBO0 (OldId, RuleName_0) as second values, while
    /// RtId is given itself as both values. Call PrepareSave_ and CheckUnique before this method,
    /// because both clear the same buffers.
    /// </summary>
    protected void _SetBO0(cRuleBase x)
    {
        ClearValues();

        // row is always 0: a single rule occupies the first row of MainTable, and only CreTime
        // uses this variable.
        int row = 0;
        MainTable.SetFldValue("RuleId", x.RuleId, x.OldId);
        MainTable.SetFldValue("RtId", x.RtId, x.RtId);
        MainTable.SetFldValue("RuleName", x.RuleName, x.RuleName_0);
        MainTable.SetFldValue("RuleDesc", x.RuleDesc);
        MainTable.SetFldValue("RuleType", x.RuleType);

        MainTable.SetFldValue("RuleSpec", x.RuleSpec);
        MainTable.SetFldValue("AppOrder", x.AppOrder);
        MainTable.SetFldValue("Op", x.Op);
        MainTable.SetFldValue("FilterCond", x.FilterCond);
        MainTable.SetFldValue("DbType", x.DbType);

        MainTable.SetFldValue("TIds", x.WftIds);

        // DateTime.MinValue means the creation time was never set, as on a freshly created object,
        // so the current time is stamped; otherwise the stored creation time is carried over
        // unchanged.
        if (x.CreTime == DateTime.MinValue)
        {
            MainTable.SetFldValueCurrentTime("CreTime", row);
        }
        else
        {
            MainTable.SetFldValue("CreTime", x.CreTime);
        }
        MainTable.SetFldValue("CreUId", x.CreUid);
        MainTable.SetFldValue("CreUName", x.CreUName);

        // UpdTime is stamped with the current time on every save, so the value in x.UpdTime is
        // never written back.
        MainTable.SetFldValueCurrentTime("UpdTime", 0);
        MainTable.SetFldValue("UpdUId", x.UpdUid);
        MainTable.SetFldValue("UpdUName", x.UpdUName);
        // Ver is written as given; PrepareSave_ is the step that increments it for an existing
        // rule.
        MainTable.SetFldValue("Ver", x.Ver);

        MainTable.SetFldValue("UseIsNull", x.UseIsNull ? 1 : 0);
        MainTable.SetFldValue("NotAddRcIdRel", x.NotAddRcIdRel ? 1 : 0);
        MainTable.SetFldValue("AppHide", x.AppHide ? 1 : 0);
        MainTable.SetFldValue("AppMenu", x.AppMenu ? 1 : 0);
        MainTable.SetFldValue("AppVBA", x.AppVBA ? 1 : 0);

        MainTable.SetFldValue("UpdTmpCase", x.UpdTmpCase ? 1 : 0);
        MainTable.SetFldValue("UpdWfHisData", x.UpdWfHisData ? 1 : 0);
        MainTable.SetFldValue("NotTriggerWi", x.NotTriggerWi ? 1 : 0);

        MainTable.SetFldValue("RuleRemark", x.RuleRemark);

        MainTable.SetFldValue("ReSave", x.ReSave ? 1 : 0);
        MainTable.SetFldValue("ExecCond", x.ExecCond);

        BOTable each = null;
        // WftIds is a comma list of integers and each entry becomes one WftRules row at index i.
        // int.Parse throws on a blank or non-numeric entry, so "3,,7" or a trailing comma stops
        // the preparation with an exception.
        if (!string.IsNullOrEmpty(x.WftIds))
        {
            each = SubTable(sTABLE_WftRules);
            string[] tIds = x.WftIds.Split(',');
            for (int i = 0; i < tIds.Length; i++)
            {
                each.SetFldValue("TId", int.Parse(tIds[i]), i);
                each.SetFldValue("RuleId", x.RuleId, i);
            }
        }

        // 加入子表
        if (!string.IsNullOrEmpty(x.Rela.RelaRtts))
        {
            // Each non-empty relation list in x.Rela fills its own table with the same pattern:
            // one row per id, RuleId repeated, and int.Parse on every entry. An empty or null list
            // adds no rows to that table.
            each = SubTable(sTABLE_RuleRel_Rtts);
            string[] relaIds = x.Rela.RelaRtts.Split(',');
            for (int i = 0; i < relaIds.Length; i++)
            {
                each.SetFldValue("RuleId", x.RuleId, i);
                each.SetFldValue("RttId", int.Parse(relaIds[i]), i);
            }
        }
        if (!string.IsNullOrEmpty(x.Rela.RelaRtfs))
        {
            each = SubTable(sTABLE_RuleRel_Rtfs);
            string[] relaIds = x.Rela.RelaRtfs.Split(',');
            for (int i = 0; i < relaIds.Length; i++)
            {
                each.SetFldValue("RuleId", x.RuleId, i);
                each.SetFldValue("RtfId", int.Parse(relaIds[i]), i);
            }
        }
        if (!string.IsNullOrEmpty(x.Rela.RelaDataTables))
        {
            each = SubTable(sTABLE_RuleRel_Dt);
            string[] relaIds = x.Rela.RelaDataTables.Split(',');
            for (int i = 0; i < relaIds.Length; i++)
            {
                each.SetFldValue("RuleId", x.RuleId, i);
                each.SetFldValue("DtId", int.Parse(relaIds[i]), i);
            }
        }
        if (!string.IsNullOrEmpty(x.Rela.RelaDataFields))
        {
            each = SubTable(sTABLE_RuleRel_DtFld);
            string[] relaIds = x.Rela.RelaDataFields.Split(',');
            for (int i = 0; i < relaIds.Length; i++)
            {
                each.SetFldValue("RuleId", x.RuleId, i);
                each.SetFldValue("FldId", int.Parse(relaIds[i]), i);
            }
        }
    }

    /// <summary>
    /// 检查是否唯一
    /// </summary>
    /// <param name="msg">错误信息</param>
    public bool CheckUnique(cRuleBase x, ref string msg)
    {
        // 准备关键字
        ClearValues();

        MainTable.SetFldValue("RuleId", x.RuleId, x.OldId);
        MainTable.SetFldValue("RtId", x.RtId, x.RtId);
        MainTable.SetFldValue("RuleName", x.RuleName, x.RuleName_0);

        bool b = MainTable.CheckUnique(0, false);
        if (!b)
        {
            SetErr(MainTable.ErrInfo);

            msg = GetErrMsg((int)CESEnum_ErrId.csx0033, x.RuleName);
        }

        return b;
    }

    /// <summary>
    /// 计算当前最大的AppOrder
    /// </summary>
    private int _GetMaxAppOrder(string rtDestIds)
    {
        MainTable.ClearValuesAndFilter();

        MainTable.SetFilter("RtId", rtDestIds);
        if (!MainTable.GetList(false, "AppOrder", "AppOrder desc", false, 1, false))
        {
            throw new ESProgException("Error in cRuleBase._GetMaxAppOrder: " + MainTable.ErrDescription);
        }

        // No rows yields 0, so the first rule under an RtId gets AppOrder 1 from PrepareSave_.
        if (MainTable.RecordNum == 0)
        {
            return 0;
        }

        return MainTable.GetFldValue<int>("AppOrder", 0, false);
    }

    /// <summary>
    /// Tells new from existing by RuleId alone: an empty id means a new rule, so a system id is
    /// drawn and the rule is placed after the current highest AppOrder of its RtId; a non-empty id
    /// only bumps Ver by one. Example: orders 1 to 4 under one RtId give a new rule AppOrder 5.
    /// Must run before _SetBO0, since _GetMaxAppOrder clears MainTable.
    /// </summary>
    protected void PrepareSave_(ref cRuleBase x)
    {
        if (string.IsNullOrEmpty(x.RuleId))
        {
            // The new id comes from DBHelper.GetSysId_s for CESEnum_SysId.SysIdRuleId through
            // m_oDba, not from the rule table.
            x.RuleId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdRuleId);

            // 编辑最大的AppOrder
            x.AppOrder = _GetMaxAppOrder(x.RtId) + 1;
        }
        else
        {
            // An existing rule keeps its AppOrder and RuleId; only the version number grows, e.g.
            // Ver 3 becomes 4.
            x.Ver = x.Ver + 1;
        }
    }

    /// <summary>
    /// （公共方法）查询条件收集到BO中
    /// </summary>
    /// <param name="filterInMainOnly">是否仅查询主表（即是否用到关联）</param>
    protected void AssignFilter_(CESType_FilterRule filter, ref bool filterInMainOnly, string fromTable = "")
    {
        ClearFilter();

        BOTable queryTable = null;  // 查询时的表
        if (!string.IsNullOrEmpty(fromTable))
        {
            queryTable = SubTable(fromTable);
        }

        // 在主表设置查询条件
        string[] ops = null;

        // RtIds, Ids, Names and RuleType are comma lists applied as IN filters split on ',', the
        // same way on both tables.
        if (!string.IsNullOrEmpty(filter.rtIds))
        {
            MainTable.SetFilterIn("RtId", filter.rtIds, false, ',');
            if (queryTable != null)
            {
                queryTable.SetFilterIn("RtId", filter.rtIds, false, ',');
            }
        }

        if (!string.IsNullOrEmpty(filter.Ids))
        {
            MainTable.SetFilterIn("RuleId", filter.Ids, false, ',');
            if (queryTable != null)
            {
                queryTable.SetFilterIn("RuleId", filter.Ids, false, ',');
            }
        }
        if (!string.IsNullOrEmpty(filter.Names))
        {
            MainTable.SetFilterIn("RuleName", filter.Names, false, ',');
            if (queryTable != null)
            {
                queryTable.SetFilterIn("RuleName", filter.Names, false, ',');
            }
        }

        // Op is matched with like: the first value creates the filter and each further value is
        // added to that same filter. Example: Op "2,5" sets Op like "2", then adds "5" as a second
        // value.
        if (!string.IsNullOrEmpty(filter.Op))
        {
            ops = filter.Op.Split(',');
            MainTable.SetFilter("Op", ops[0], "like");
            if (queryTable != null)
            {
                queryTable.SetFilter("Op", ops[0], "like");
            }
            for (int i = 1; i < ops.Length; i++)
            {
                MainTable.AddValue2Filter("Op", ops[i]);
                if (queryTable != null)
                {
                    queryTable.AddValue2Filter("Op", ops[i]);
                }
            }
        }

        // When the login feature level is at or below JYSW, the WebApiWriter type number is
        // removed from the caller's RuleType list before that list is applied below.
        if (m_oConnState.loginInfo.feature <= (int)Enum_Feature.JYSW)
        {
            Pubfunc.f_removeItemFromList(((int)Enum_RuleType.eRuleWebApiWriter).ToString(),
                ref filter.RuleType);
        }
        if (!string.IsNullOrEmpty(filter.RuleType))
        {
            MainTable.SetFilterIn("RuleType", filter.RuleType, false, ',');
            if (queryTable != null)
            {
                queryTable.SetFilterIn("RuleType", filter.RuleType, false, ',');
            }
        }

        // The workflow condition goes on WftRules only, not on MainTable or fromTable, and
        // switches filterInMainOnly so callers also query that sub-table.
        if (filter.wftId != 0)
        {
            filterInMainOnly = false;
            BOTable otable = SubTable(sTABLE_WftRules);
            otable.SetFilter("TId", filter.wftId);
        }
    }

    /// <summary>
    /// 读取映射的全部规则
    /// </summary>
    public cRules GetAll(CESType_FilterRule filter)
    {
        // 若为新增类规则, 则使用功能键视图 - 以便于查询
        if ((int)filter.SuperRuleType == 2)
        {
            // SuperRuleType 2 routes to the view-based reader, which also reads destination
            // columns and attaches reference lists.
            return GetAllForHotKey(filter);
        }

        ClearValues();

        bool filterInMainOnly = true;   // 是否仅查询主表（若条件中提及子表的字段，需变为false）
        AssignFilter_(filter, ref filterInMainOnly, "");

        // GetList receives filterInMainOnly, which AssignFilter_ turns false when a workflow id
        // was filtered on WftRules.
        if (!GetList(filterInMainOnly, false))
        {
            return null;
        }

        cRules oRules = new cRules();
        cRuleBase one;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            one = new cRuleBase();
            _GetBO0(ref one, i);

            if (!filter.ContainDisabled)
            {
                // A rule counts as disabled when the eDisabled number appears as an item in its Op
                // list, so a rule whose Op holds several numbers is dropped if any one of them is
                // that number.
                if (Pubfunc.f_itemExists(((int)Enum_esRuleOp.eDisabled).ToString(), one.Op))
                {
                    // 过滤掉禁用的
                    continue;
                }
            }

            oRules.Add(one.RuleId, one);
        }

        return oRules;
    }

    /// <summary>
    /// 使用ES_v_AllUpdRules视图查询
    /// </summary>
    internal cRules GetAllForHotKey(CESType_FilterRule filter)
    {
        ClearValues();

        bool filterInMainOnly = true;   // 是否仅查询主表（若条件中提及子表的字段，需变为false）

        string queryTable = sTABLE_v_AllUpdRules;
        AssignFilter_(filter, ref filterInMainOnly, queryTable);
        BOTable otable = SubTable(queryTable);
        // Rows come back sorted by AppOrder ascending with no other ordering applied.
        if (!otable.GetList(false, "", "AppOrder", false, 0, false))
        {
            SetErr(otable.ErrInfo);
            return null;
        }

        // 设置关联
        if (!filterInMainOnly)
        {
            // 子表
            GetSubTableByFilter(sTABLE_WftRules, false, false);
        }

        cRules oRules = new cRules();
        cRuleBase one;
        for (int i = 0; i < otable.RecordNum; i++)
        {
            one = new cRuleBase();
            _GetBO0(ref one, i, true);

            if (!filter.ContainDisabled)
            {
                if (Pubfunc.f_itemExists(((int)Enum_esRuleOp.eDisabled).ToString(), one.Op))
                {
                    // 过滤掉禁用的
                    continue;
                }
            }

            // The view itself is not filtered by workflow, so rules are matched against their own
            // WftIds here. Example: wftId 7 keeps a rule with WftIds "3,7" and drops one with "3"
            // or with an empty list; wftId 0 keeps every rule.
            if (filter.wftId == 0 || Pubfunc.f_itemExists(filter.wftId.ToString(), one.WftIds))
            {
                // 适用所有流程 或 指定流程适用
                oRules.Add(one.RuleId, one);
            }
        }

        // Only eRuleUpd and eRuleInsDetail rules gain reference lists; others are returned as
        // read.
        _GetRuleRefInfos(ref oRules);

        return oRules;
    }

    /// <summary>
    /// （内部调用）取数据回填规则
    /// </summary>
    internal cRules GetUpdRulesByRt(string rtId, int wftId = 0, bool onlyInHotKey = false)
    {
        ClearValues();

        string view = sTABLE_v_AllUpdRules;
        BOTable otable = SubTable(view);
        CESType_FilterRule filter = new CESType_FilterRule();
        filter.rtIds = rtId;
        filter.wftId = wftId;
        filter.RuleType = ((int)Enum_RuleType.eRuleUpd).ToString();
        filter.SuperRuleType = 2;
        // Two separate checks on onlyInHotKey: the first restricts Op to eUpd_Manual, the second
        // turns off ContainDisabled so the loop below skips disabled rules.
        if (onlyInHotKey)
        {
            filter.Op = ((int)Enum_esRuleOp.eUpd_Manual).ToString();
        }
        if (onlyInHotKey)
        {
            filter.ContainDisabled = false;
        }

        bool filterInMainOnly = true;
        AssignFilter_(filter, ref filterInMainOnly, view);

        // The IsRollBack condition is added directly on the view after AssignFilter_, so
        // AssignFilter_ does not clear it.
        otable.SetFilter("IsRollBack", (int)Enum_Married.No);
        if (!otable.GetList(false, "", "", false, 0, false))
        {
            SetErr(otable.ErrInfo);
            return null;
        }

        // 设置关联
        if (!filterInMainOnly)
        {
            // 关联
            if (!GetSubTableByFilter(sTABLE_WftRules, false, false))
            {
                return null;
            }
        }

        cRules oRules = new cRules();
        cRuleBase one;
        for (int i = 0; i < otable.RecordNum; i++)
        {
            one = new cRuleBase();
            _GetBO0(ref one, i, true);

            if (!filter.ContainDisabled)
            {
                if (Pubfunc.f_itemExists(((int)Enum_esRuleOp.eDisabled).ToString(), one.Op))
                {
                    // 过滤掉禁用的
                    continue;
                }
            }

            oRules.Add(one.RuleId, one);
        }

        return oRules;
    }

    /// <summary>
    /// 删除规则
    /// </summary>
    private bool _Delete(string ruleId, int logId, int logRuleName)
    {
        bool trans = false;
        try
        {
            ClearFilter();

            MainTable.SetFilter("RuleId", ruleId);

            BeginTrans(ref trans);

            if (!Delete(true, false, true))
            {
                return false;
            }

            // 设置日志
            if (logId != 0 && logRuleName != 0)
            {
                LogAction(logId, GetErrMsg(logRuleName, ruleId), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            }

            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            SetErr(
                "Error in cRuleBase.Delete: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// Picks the log action and message codes from RuleType, then deletes the main row filtered by
    /// RuleId in one transaction; related rows are tied to it by the cascade keys declared in
    /// Init_. Types with no case leave both codes 0, so the delete still happens but nothing is
    /// logged. The logged message carries the rule name and the entry carries RtId.
    /// </summary>
    public bool Delete(cRuleBase x)
    {
        int logId = 0;
        int logRuleName = 0;
        switch (x.RuleType)
        {
            // Both query types share one log action and message.
            case Enum_RuleType.eRuleQry:
            case Enum_RuleType.eRuleCaxQry:
                logId = (int)CESEnum_LogAction.ua_13_11_RuleQryDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_11r01;
                break;
            case Enum_RuleType.eRuleUpd:
                logId = (int)CESEnum_LogAction.ua_13_14_RuleUpdDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_14r01;
                break;
            case Enum_RuleType.eRuleNewCase:
                logId = (int)CESEnum_LogAction.ua_13_13_RuleNewCaseDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_13r01;
                break;
            case Enum_RuleType.eRuleDelCase:
                logId = (int)CESEnum_LogAction.ua_13_12_RuleDelCaseDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_12r01;
                break;
            case Enum_RuleType.eRuleInsDetail:
                logId = (int)CESEnum_LogAction.ua_13_16_RuleInsDetailDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_16r01;
                break;
            case Enum_RuleType.eRuleDelDetail:
                logId = (int)CESEnum_LogAction.ua_13_15_RuleDelDetailDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_15r01;
                break;
            case Enum_RuleType.eRuleSms:
            case Enum_RuleType.eRuleMail:
            case Enum_RuleType.eRuleMessage:
            // Sms, mail, message and user rules share one log action and message, the same pair
            // used for all four.
            case Enum_RuleType.eRuleUser:
                logId = (int)CESEnum_LogAction.ua_13_18_RuleInsDTDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_18r01;
                break;
            case Enum_RuleType.eRuleNewWord:
                logId = (int)CESEnum_LogAction.ua_13_18_RuleNewWordDelete;
                logRuleName = (int)CESEnum_ErrId.ua13_19r01;
                break;
            case Enum_RuleType.eRuleWebApiWriter:
                logId = (int)CESEnum_LogAction.ua_15_4_WebApiWriterDelete;
                logRuleName = (int)CESEnum_ErrId.ce15r05;
                break;
            case Enum_RuleType.eRuleWebApiReader:
                logId = (int)CESEnum_LogAction.ua_15_5_WebApiReaderDelete;
                logRuleName = (int)CESEnum_ErrId.ce15r07;
                break;
            case Enum_RuleType.eRuleProcedureQry:
                logId = (int)CESEnum_LogAction.ua_15_6_ProcedureQryDelete;
                logRuleName = (int)CESEnum_ErrId.ce15r06;
                break;
            case Enum_RuleType.eRuleProcedureExec:
                logId = (int)CESEnum_LogAction.ua_15_7_ProcedureDelete;
                logRuleName = (int)CESEnum_ErrId.ce15r08;
                break;
            default:
                break;
        }

        bool trans = false;
        try
        {
            ClearFilter();

            // Filters MainTable on RuleId only, after ClearFilter removed any earlier conditions,
            // so exactly this rule's row is targeted.
            MainTable.SetFilter("RuleId", x.RuleId);

            BeginTrans(ref trans);

            if (!Delete(true, false, true))
            {
                return false;
            }

            // 设置日志
            if (logId != 0 && logRuleName != 0)
            {
                LogAction(logId, GetErrMsg(logRuleName, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, x.RtId);
            }

            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            SetErr(
                "Error in cRuleBase.Delete: " + e.Message,
                CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// （内部调用）根据映射删除规则
    /// </summary>
    internal bool DelByRt(string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", rtId);
        return Delete(true, true, true);
    }

    /// <summary>
    /// 查找相关的打印内容
    /// </summary>
    private void _GetRuleRefInfos(ref cRules rules)
    {
        ClearValuesAndFilter();

        string strIds = "";
        foreach (cRuleBase one in rules)
        {
            if (one.RuleType == Enum_RuleType.eRuleUpd || one.RuleType == Enum_RuleType.eRuleInsDetail)
            {
                Pubfunc.f_appItemToList(one.RuleId, ref strIds);
            }
        }
        // No qualifying rule means no query is run and the rules are left unchanged.
        if (strIds == "")
        {
            return;
        }

        // 计算公式
        {
            // The RefType list limits rows to four reference kinds, and each row appends its
            // RtIdDest to the list for its kind. Example: rows (R1, lock, 10), (R1, notice, 11),
            // (R1, lock, 12) leave R1 with 10 and 12 in RtIdDestInLock and 11 in RtIdDestInNotice.
            string refTypes = ((int)Enum_DataRef_RefType.eRefInLockExp).ToString();
            refTypes += "," + ((int)Enum_DataRef_RefType.eRefInLockDeleteExp).ToString();
            refTypes += "," + ((int)Enum_DataRef_RefType.eRefInNoticeExp).ToString();
            refTypes += "," + ((int)Enum_DataRef_RefType.eRefInHidExp).ToString();

            BOTable otable = null;
            otable = SubTable(sTABLE_v_RuleUpd_CalcState);
            otable.SetFilterIn("RuleId", strIds);
            otable.SetFilterIn("RefType", refTypes);
            if (!otable.GetList(false, "", "", false, 0, false))
            {
                ThrowError(otable.ErrInfo);
            }
            string rtIdDest = "";
            cRuleBase one = null;
            string ruleId = "";
            for (int i = 0; i < otable.RecordNum; i++)
            {
                rtIdDest = otable.GetFldText("RtIdDest", i);
                ruleId = otable.GetFldText("RuleId", i);
                if (!rules.ContainsKey(ruleId))
                {
                    continue;
                }
                one = rules.Item(ruleId);

                switch ((Enum_DataRef_RefType)otable.GetFldValue<int>("RefType", i))
                {
                    case Enum_DataRef_RefType.eRefInLockExp:
                        Pubfunc.f_appItemToList(rtIdDest, ref one.RtIdDestInLock);
                        break;
                    case Enum_DataRef_RefType.eRefInLockDeleteExp:
                        Pubfunc.f_appItemToList(rtIdDest, ref one.RtIdDestInLockDelete);
                        break;
                    case Enum_DataRef_RefType.eRefInNoticeExp:
                        Pubfunc.f_appItemToList(rtIdDest, ref one.RtIdDestInNotice);
                        break;
                    case Enum_DataRef_RefType.eRefInHidExp:
                        Pubfunc.f_appItemToList(rtIdDest, ref one.RtIdDestInHid);
                        break;
                    // Other RefType values are already excluded by the filter above; continue just
                    // moves to the next row.
                    default:
                        continue;
                }
            }
        }

        // 自动提交
        {
            BOTable otable = null;
            otable = SubTable(sTABLE_v_RuleUpd_AutoCommit);
            otable.SetFilterIn("RuleId", strIds);
            if (!otable.GetList(false, "", "", false, 0, false))
            {
                ThrowError(otable.ErrInfo);
            }
            string rtIdDest = "";
            string ruleId;
            cRuleBase one = null;
            for (int i = 0; i < otable.RecordNum; i++)
            {
                ruleId = otable.GetFldText("RuleId", i);
                if (!rules.ContainsKey(ruleId))
                {
                    continue;
                }
                one = rules.Item(ruleId);
                rtIdDest = otable.GetFldText("RtIdDest", i);
                // Each auto-commit row adds its destination RtId to RtIdDestAutoCommit of the
                // matching rule.
                Pubfunc.f_appItemToList(rtIdDest, ref one.RtIdDestAutoCommit);
            }
        }

        // 更新表
        {
            BOTable otable = null;
            otable = SubTable(sTABLE_v_RuleUpd_RtIdDest);
            otable.SetFilterIn("RuleId", strIds);
            if (!otable.GetList(false, "", "", false, 0, false))
            {
                ThrowError(otable.ErrInfo);
            }
            string rtIdDest = "";
            string reuleId;
            cRuleBase one = null;
            for (int i = 0; i < otable.RecordNum; i++)
            {
                reuleId = otable.GetFldText("RuleId", i);
                if (!rules.ContainsKey(reuleId))
                {
                    continue;
                }
                one = rules.Item(reuleId);
                rtIdDest = otable.GetFldText("RtId", i);
                // Here the destination comes from the view's RtId column and goes into RtIdDest,
                // adding to the value _GetBO0 read from v_AllUpdRules.
                Pubfunc.f_appItemToList(rtIdDest, ref one.RtIdDest);
            }
        }
    }

    /// <summary>
    /// 把所有类型的更新规则+增加明细规则写到xml中
    /// </summary>
    public bool ToXml(cRules rules, ref string xml)
    {
        XmlDocument doc = new XmlDocument();

        XmlElement xmlElement = doc.CreateElement("Rules");

        // Each type repository connects with this instance's m_oDba and is created once, then
        // reused for every rule of that type.
        cRuleQryRepo qryRepo = new cRuleQryRepo();
        qryRepo.Connect(m_oDba);
        cRuleQry qry = null;

        cRuleUpdRepo updRepo = new cRuleUpdRepo();
        updRepo.Connect(m_oDba);
        cRuleUpd upd = null;

        cRuleNewCaseRepo newCaseRepo = new cRuleNewCaseRepo();
        newCaseRepo.Connect(m_oDba);
        cRuleNewCase newCase = null;

        cRuleDelCaseRepo delCaseRepo = new cRuleDelCaseRepo();
        delCaseRepo.Connect(m_oDba);
        cRuleDelCase delCase = null;

        cRuleInsDetailRepo insDetailRepo = new cRuleInsDetailRepo();
        insDetailRepo.Connect(m_oDba);
        cRuleInsDetail insDetail = null;

        cRuleDelDetailRepo delDetailRepo = new cRuleDelDetailRepo();
        delDetailRepo.Connect(m_oDba);
        cRuleDelDetail delDetail = null;

        cRuleInsDTRepo insDTRepo = new cRuleInsDTRepo();
        insDTRepo.Connect(m_oDba);
        cRuleInsDT dt = null;

        cRuleNewWordRepo newWordRepo = new cRuleNewWordRepo();
        newWordRepo.Connect(m_oDba);
        cRuleNewWord newWord = null;

        cRuleWebApiWriterRepo webApiWriterRepo = new cRuleWebApiWriterRepo();
        webApiWriterRepo.Connect(m_oDba);
        cRuleWebApiWriter webApiWriter = null;

        cRuleWebApiReaderRepo webApiReaderRepo = new cRuleWebApiReaderRepo();
        webApiReaderRepo.Connect(m_oDba);
        cRuleWebApiReader webApiReader = null;

        cRuleProceduresRepo procedureRepo = new cRuleProceduresRepo();
        procedureRepo.Connect(m_oDba);
        cRuleProcedure procedure = null;

        foreach (cRuleBase rule in rules)
        {
            switch (rule.RuleType)
            {
                case Enum_RuleType.eRuleQry:
                case Enum_RuleType.eRuleCaxQry:
                    qry = qryRepo.GetOne(rule.RuleId);
                    if (qry == null)
                    {
                        ThrowError(qryRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(qry.ToXmlElement(doc));
                    break;
                case Enum_RuleType.eRuleUpd:
                    upd = updRepo.GetOne(rule.RuleId);
                    if (upd == null)
                    {
                        ThrowError(updRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(upd.getXmlBySelf(doc));
                    break;
                case Enum_RuleType.eRuleNewCase:
                    // Some GetOne calls pass a second argument (true for new-case, insert-DT and
                    // new-word, false for the two web API types); what it changes lies in those
                    // repositories.
                    newCase = newCaseRepo.GetOne(rule.RuleId, true);
                    if (newCase == null)
                    {
                        ThrowError(newCaseRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(newCase._ExportInXmlStruct(doc));
                    break;
                case Enum_RuleType.eRuleDelCase:
                    delCase = delCaseRepo.GetOne(rule.RuleId);
                    if (delCase == null)
                    {
                        ThrowError(delCaseRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(delCase.GetXmlRuleNode(doc));
                    break;
                case Enum_RuleType.eRuleInsDetail:
                    insDetail = insDetailRepo.GetOne(rule.RuleId);
                    if (insDetail == null)
                    {
                        ThrowError(insDetailRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(insDetail.toXmlNode(doc));
                    break;
                case Enum_RuleType.eRuleDelDetail:
                    delDetail = delDetailRepo.GetOne(rule.RuleId);
                    if (delDetail == null)
                    {
                        ThrowError(delDetailRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(delDetail.GetNodeRet(doc));
                    break;
                case Enum_RuleType.eRuleSms:
                case Enum_RuleType.eRuleMail:
                case Enum_RuleType.eRuleMessage:
                case Enum_RuleType.eRuleUser:
                    dt = insDTRepo.GetOne(rule.RuleId, true);
                    if (dt == null)
                    {
                        ThrowError(insDTRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(dt._SO(doc));
                    break;
                case Enum_RuleType.eRuleNewWord:
                    newWord = newWordRepo.GetOne(rule.RuleId, true);
                    if (newWord == null)
                    {
                        ThrowError(newWordRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(newWord._export(doc));
                    break;
                case Enum_RuleType.eRuleWebApiWriter:
                    webApiWriter = webApiWriterRepo.GetOne(rule.RuleId, false);
                    if (webApiWriter == null)
                    {
                        ThrowError(webApiWriterRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(webApiWriter.m_SaveXml(doc));
                    break;
                case Enum_RuleType.eRuleWebApiReader:
                    webApiReader = webApiReaderRepo.GetOne(rule.RuleId, false);
                    if (webApiReader == null)
                    {
                        ThrowError(webApiReaderRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(webApiReader.GetSpec_Save(doc));
                    break;
                case Enum_RuleType.eRuleProcedureQry:
                case Enum_RuleType.eRuleProcedureExec:
                    procedure = procedureRepo.GetOne(rule.RuleId);
                    if (procedure == null)
                    {
                        ThrowError(procedureRepo.ErrInfo);
                    }
                    xmlElement.AppendChild(procedure._GetRuleXml(doc));
                    break;
            }
        }

        xml = xmlElement.OuterXml;

        return true;
    }

    /// <summary>
    /// 更新类规则的 序列化 xml 反序列化
    /// </summary>
    public bool FromXml(XmlElement rulesNode, string rtId, bool delRules = false)
    {
        if (string.IsNullOrEmpty(rtId))
        {
            return false;
        }

        CESType_FilterRule filter = new CESType_FilterRule();
        filter.rtIds = rtId;
        filter.ContainDisabled = true;
        cRules existRules = GetAll(filter);  // 当前数据库中的规则
        if (existRules == null)
        {
            return false;
        }

        XmlElement xmlRule = null;

        // 先删除有差异的规则
        List<string> removedIds = new List<string>();
        // Each existing rule is looked up as a direct Rule child of rulesNode with the same
        // RuleName attribute; rules not found are deleted from the database, and their ids are
        // removed from existRules only after the loop so the collection is not changed while it is
        // enumerated.
        if (delRules && existRules.Count > 0)
        {
            foreach (cRuleBase rule in existRules)
            {
                xmlRule = (XmlElement)rulesNode.SelectSingleNode(string.Format("Rule[@RuleName='{0}']"
                    , rule.RuleName));
                if (xmlRule == null)
                {
                    // 发现差异
                    removedIds.Add(rule.RuleId);
                    Delete(rule);
                }
            }
            foreach (string ruleId in removedIds)
            {
                existRules.Remove(ruleId);
            }
        }

        // 有些规则可以保留（只是修改下）
        ErrInfo.Reset();

        Enum_RuleType ruleType = Enum_RuleType.eRuleQry;
        cRuleQry qry = null;
        cRuleQryRepo qryRepo;
        cRuleUpd upd = null;
        cRuleUpdRepo updRepo;
        cRuleInsDetail insDetail = null;
        cRuleInsDetailRepo insDetailRepo;
        cRuleDelCase delCase = null;
        cRuleDelCaseRepo delCaseRepo;
        cRuleNewCase newCase = null;
        cRuleNewCaseRepo newCaseRepo;
        cRuleDelDetail delDetail = null;
        cRuleDelDetailRepo delDetailRepo;
        cRuleBase dt = null;
        cRuleInsDTRepo insDTRepo;
        cRuleNewWord newWord = null;
        cRuleNewWordRepo newWordRepo;
        cRuleWebApiWriter webApiWriter = null;
        cRuleWebApiWriterRepo webApiWriterRepo;
        cRuleWebApiReader webApiReader = null;
        cRuleWebApiReaderRepo webApiReaderRepo;
        cRuleProcedure procedure = null;
        cRuleProceduresRepo procedureRepo;

        foreach (XmlElement each in rulesNode.ChildNodes)
        {
            // RuleType defaults to 0 when the attribute is missing, and a type with no case below
            // produces no rule and pushes no error.
            ruleType = (Enum_RuleType)(int)Pubfunc.getNodeAttr(each, "RuleType", 0);

            string ruleName = Pubfunc.getNodeAttr(each, "RuleName");    // 为了查找是否已存在
            cRuleBase oldRule = existRules.Item(ruleName);
            // oldRule is what existRules.Item returns for the element's RuleName; its RuleId, or
            // an empty string when nothing was returned, is the id passed to the import method.
            string ruleId = oldRule == null ? "" : oldRule.RuleId;

            // All results are reset for each element so the if-else chain below can only see the
            // rule imported in this iteration.
            qry = null;
            upd = null;
            insDetail = null;
            delCase = null;
            newCase = null;
            delDetail = null;
            dt = null;
            newWord = null;
            webApiWriter = null;
            webApiReader = null;
            procedure = null;

            switch (ruleType)
            {
                case Enum_RuleType.eRuleQry:
                case Enum_RuleType.eRuleCaxQry:
                    qryRepo = new cRuleQryRepo();
                    // The import repositories connect with m_oConnState, whereas ToXml connects
                    // its repositories with m_oDba.
                    qryRepo.Connect(m_oConnState);
                    qry = qryRepo.ImportFromXml(each, rtId, ruleId) as cRuleQry;
                    if (qry == null)
                    {
                        PushErr(qryRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleUpd:
                    updRepo = new cRuleUpdRepo();
                    updRepo.Connect(m_oConnState);
                    upd = updRepo.ImportFromXml_(each, rtId, ruleId) as cRuleUpd;
                    if (upd == null)
                    {
                        PushErr(updRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleDelDetail:
                    delDetailRepo = new cRuleDelDetailRepo();
                    delDetailRepo.Connect(m_oConnState);
                    delDetail = delDetailRepo._ImportRuleFromEslcxFile(each, rtId, ruleId) as cRuleDelDetail;
                    if (delDetail == null)
                    {
                        PushErr(delDetailRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleInsDetail:
                    insDetailRepo = new cRuleInsDetailRepo();
                    insDetailRepo.Connect(m_oConnState);
                    insDetail = insDetailRepo.ImportOne(each, rtId, ruleId) as cRuleInsDetail;
                    if (insDetail == null)
                    {
                        PushErr(insDetailRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleDelCase:
                    delCaseRepo = new cRuleDelCaseRepo();
                    delCaseRepo.Connect(m_oConnState);
                    delCase = delCaseRepo.__getRuleX(each, rtId, ruleId) as cRuleDelCase;
                    if (delCase == null)
                    {
                        PushErr(delCaseRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleNewCase:
                    newCaseRepo = new cRuleNewCaseRepo();
                    newCaseRepo.Connect(m_oConnState);
                    newCase = newCaseRepo.ImportRule(each, rtId, ruleId) as cRuleNewCase;
                    if (newCase == null)
                    {
                        PushErr(newCaseRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleSms:
                case Enum_RuleType.eRuleMail:
                case Enum_RuleType.eRuleMessage:
                case Enum_RuleType.eRuleUser:
                    insDTRepo = new cRuleInsDTRepo();
                    insDTRepo.Connect(m_oConnState);
                    dt = insDTRepo.ImportFromXml_(each, rtId, ruleId);
                    if (dt == null)
                    {
                        PushErr(insDTRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleNewWord:
                    newWordRepo = new cRuleNewWordRepo();
                    newWordRepo.Connect(m_oConnState);
                    newWord = newWordRepo.Xml2RuleNewWord(each, rtId, ruleId) as cRuleNewWord;
                    if (newWord == null)
                    {
                        PushErr(newWordRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleWebApiWriter:
                    webApiWriterRepo = new cRuleWebApiWriterRepo();
                    webApiWriterRepo.Connect(m_oConnState);
                    webApiWriter = webApiWriterRepo.XmlToRule(each, rtId, ruleId) as cRuleWebApiWriter;
                    if (webApiWriter == null)
                    {
                        PushErr(webApiWriterRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleWebApiReader:
                    webApiReaderRepo = new cRuleWebApiReaderRepo();
                    webApiReaderRepo.Connect(m_oConnState);
                    webApiReader = webApiReaderRepo.FromXE(each, rtId, ruleId) as cRuleWebApiReader;
                    if (webApiReader == null)
                    {
                        PushErr(webApiReaderRepo.ErrInfo);
                    }
                    break;
                case Enum_RuleType.eRuleProcedureQry:
                case Enum_RuleType.eRuleProcedureExec:
                    procedureRepo = new cRuleProceduresRepo();
                    procedureRepo.Connect(m_oConnState);
                    procedure = procedureRepo._Create_cRuleProcedure_FromSXmlNode(each, rtId, ruleId) as cRuleProcedure;
                    if (procedure == null)
                    {
                        PushErr(procedureRepo.ErrInfo);
                    }
                    break;
            }

            // The old entry is removed before the imported one is added under its RuleId; if the
            // import failed, the old entry is still removed and nothing is added back, so that
            // rule gets no new AppOrder below.
            if (oldRule != null)
            {
                // 已处理，删除该规则（是为更新）
                existRules.Remove(ruleId);
            }
            // At most one result is non-null after the reset above, so this chain adds exactly one
            // rule for a successful import and none for a failed one.
            if (qry != null)
            {
                existRules.Add(qry.RuleId, qry);
            }
            else if (upd != null)
            {
                existRules.Add(upd.RuleId, upd);
            }
            else if (newCase != null)
            {
                existRules.Add(newCase.RuleId, newCase);
            }
            else if (delCase != null)
            {
                existRules.Add(delCase.RuleId, delCase);
            }
            else if (insDetail != null)
            {
                existRules.Add(insDetail.RuleId, insDetail);
            }
            else if (delDetail != null)
            {
                existRules.Add(delDetail.RuleId, delDetail);
            }
            else if (dt != null)
            {
                existRules.Add(dt.RuleId, dt);
            }
            else if (newWord != null)
            {
                existRules.Add(newWord.RuleId, newWord);
            }
            else if (webApiWriter != null)
            {
                existRules.Add(webApiWriter.RuleId, webApiWriter);
            }
            else if (webApiReader != null)
            {
                existRules.Add(webApiReader.RuleId, webApiReader);
            }
            else if (procedure != null)
            {
                existRules.Add(procedure.RuleId, procedure);
            }
        }

        // 设置印表顺序
        if (existRules.Count > 0)
        {
            // The position of each RuleId in the joined list becomes its AppOrder. Example:
            // collection order R5, R2, R9 gives AppOrder 1, 2 and 3; a false result from
            // SetRuleOrder ends the import with false.
            string seqRuleIds = string.Join(",", existRules.Select(RuleDelegate));
            if (!SetRuleOrder(seqRuleIds))
            {
                return false;
            }
        }

        return ErrInfo.IsOk();
    }

    /// <summary>
    /// Projects a rule to its RuleId for the Select above.
    /// </summary>
    private static string RuleDelegate(cRuleBase x)
    {
        return x.RuleId;
    }

    /// <summary>
    /// 重存所有规则
    /// </summary>
    public bool ResaveAll()
    {
        ClearErr();

        string rtName = "";
        string ruleName = "";
        bool trans = false;

        try
        {
            // The transaction is opened before the rules are read, so the reads and every Update
            // run inside it.
            BeginTrans(ref trans);

            CESType_FilterRule filter = new CESType_FilterRule();
            filter.ContainDisabled = true;
            cRules rules = GetAll(filter);
            if (rules == null)
            {
                return false;
            }
            if (rules.Count == 0)
            {
                return true;
            }

            cTmpRepo rtTableRepo = new cTmpRepo();
            rtTableRepo.JoinTrans(this);
            // rtTables maps RtId to a template record and is used only to fill rtName for the
            // error message; a rule whose RtId is not in it reports an empty name.
            cTmps rtTables = rtTableRepo.GetAll("", 0, "", true);

            cRuleQryRepo qryRepo = new cRuleQryRepo();
            qryRepo.JoinTrans(this);

            cRuleUpdRepo updRepo = new cRuleUpdRepo();
            updRepo.JoinTrans(this);

            cRuleDelDetailRepo delDetailRepo = new cRuleDelDetailRepo();
            delDetailRepo.JoinTrans(this);

            cRuleInsDetailRepo insDetailRepo = new cRuleInsDetailRepo();
            insDetailRepo.JoinTrans(this);

            cRuleDelCaseRepo delCaseRepo = new cRuleDelCaseRepo();
            delCaseRepo.JoinTrans(this);

            cRuleNewCaseRepo newCaseRepo = new cRuleNewCaseRepo();
            newCaseRepo.JoinTrans(this);

            cRuleInsDTRepo insDTRepo = new cRuleInsDTRepo();
            insDTRepo.JoinTrans(this);

            cRuleNewWordRepo newWordRepo = new cRuleNewWordRepo();
            newWordRepo.JoinTrans(this);

            cRuleWebApiWriterRepo webApiWriterRepo = new cRuleWebApiWriterRepo();
            webApiWriterRepo.JoinTrans(this);

            cRuleWebApiReaderRepo webApiReaderRepo = new cRuleWebApiReaderRepo();
            webApiReaderRepo.JoinTrans(this);

            cRuleProceduresRepo procedureRepo = new cRuleProceduresRepo();
            procedureRepo.JoinTrans(this);

            Enum_RuleType ruleType = Enum_RuleType.eRuleQry;
            cRuleBase each;
            cRuleQry qry;
            cRuleUpd upd;
            cRuleDelDetail delDetail;
            cRuleInsDetail insDetail;
            cRuleDelCase delCase;
            cRuleNewCase newCase;
            cRuleInsDT dt;
            cRuleNewWord newWord;
            cRuleWebApiWriter webApiWriter;
            cRuleWebApiReader webApiReader;
            cRuleProcedure procedure;
            for (int i = 0; i < rules.Count; i++)
            {
                each = rules.Item(i);
                // rtName and ruleName are set before each save so the catch block can name the
                // rule that was being saved when the error occurred.
                rtName = rtTables.ContainsKey(each.RtId) ? rtTables.Item(each.RtId).Name : "";
                ruleName = each.RuleName;
                ruleType = each.RuleType;
                switch (ruleType)
                {
                    case Enum_RuleType.eRuleQry:
                    case Enum_RuleType.eRuleCaxQry:
                        qry = qryRepo.GetOne(each.RuleId);
                        if (!qryRepo.Update(ref qry))
                        {
                            ThrowError(qryRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleUpd:
                        upd = updRepo.GetOne(each.RuleId);
                        if (!updRepo.Update(ref upd))
                        {
                            ThrowError(updRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleDelDetail:
                        delDetail = delDetailRepo.GetOne(each.RuleId);
                        if (!delDetailRepo.Update(ref delDetail))
                        {
                            ThrowError(delDetailRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleInsDetail:
                        insDetail = insDetailRepo.GetOne(each.RuleId);
                        if (!insDetailRepo.Update(ref insDetail))
                        {
                            ThrowError(insDetailRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleDelCase:
                        delCase = delCaseRepo.GetOne(each.RuleId);
                        if (!delCaseRepo.Update(ref delCase))
                        {
                            ThrowError(delCaseRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleNewCase:
                        newCase = newCaseRepo.GetOne(each.RuleId, false);
                        if (!newCaseRepo.Update(ref newCase))
                        {
                            ThrowError(newCaseRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleSms:
                    case Enum_RuleType.eRuleMail:
                    case Enum_RuleType.eRuleMessage:
                    case Enum_RuleType.eRuleUser:
                        dt = insDTRepo.GetOne(each.RuleId, false);
                        if (!insDTRepo.Update(ref dt))
                        {
                            ThrowError(insDTRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleNewWord:
                        newWord = newWordRepo.GetOne(each.RuleId, false);
                        if (!newWordRepo.Update(ref newWord))
                        {
                            ThrowError(newWordRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleWebApiWriter:
                        webApiWriter = webApiWriterRepo.GetOne(each.RuleId, false);
                        if (!webApiWriterRepo.Update(ref webApiWriter))
                        {
                            ThrowError(webApiWriterRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleWebApiReader:
                        webApiReader = webApiReaderRepo.GetOne(each.RuleId, false);
                        if (!webApiReaderRepo.Update(ref webApiReader))
                        {
                            ThrowError(webApiReaderRepo.ErrInfo);
                        }
                        break;
                    case Enum_RuleType.eRuleProcedureQry:
                    case Enum_RuleType.eRuleProcedureExec:
                        procedure = procedureRepo.GetOne(each.RuleId);
                        if (!procedureRepo.Update(ref procedure))
                        {
                            ThrowError(procedureRepo.ErrInfo);
                        }
                        break;
                    // Rule types with no case are left unsaved and do not stop the loop.
                    default:
                        break;
                }
            }

            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            // Resource 43503 supplies a message with two @ placeholders filled by rtName and
            // ruleName, and the exception text is appended to it.
            string msg = ResourceExternal.ErrMsg(ResourceExternal.LoadResString("43503", "保存 @ 模板的表间公式 @ 出现错误:"), rtName, ruleName) + e.Message;
            SetErr(msg, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// 设置应用排序
    /// </summary>
    public bool SetRuleOrder(string ruleIds)
    {
        if (string.IsNullOrEmpty(ruleIds))
        {
            return true;
        }
        // Only values are cleared, not filters, and rows are filled by index, one per id.
        MainTable.ClearValues();
        string[] rids = ruleIds.Split(',');
        for (int i = 0; i < rids.Length; i++)
        {
            MainTable.SetFldValue("RuleId", rids[i], rids[i], i);
            MainTable.SetFldValue("AppOrder", i + 1, i);
        }

        bool trans = false;
        try
        {
            BeginTrans(ref trans);
            if (!MainTable.Update2DB(-1, "", "AppOrder"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            LogAction((int)CESEnum_LogAction.ua_13_20_SetRuleAppOrder
                , GetErrMsg((int)CESEnum_ErrId.ua13_20))
                ;

            return CommitTrans(ref trans);
        }
        catch (Exception e)
        {
            SetErr(
                "Error in cRuleBaseRepo.SetRuleOrder: " + e.Message
                , CESEnum_ErrType.Customed);
            // Unlike the other methods here, the catch rolls back explicitly before finally calls
            // EndTrans.
            RollbackTrans(ref trans);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// 表间公式 - 加密字段检查
    /// </summary>
    internal void _CheckFillRtDataEncrypt(cRuleNewCase rule)
    {
        string tableId = rule.RtId;
        // The rule's own RtId and its destination RtIds are merged into one list, so one lookup
        // loads every table a mapping can refer to.
        Pubfunc.f_appItemToList(rule.RtIdDest, ref tableId);// 新增去重

        ESRtTableRepo dtRepo = new ESRtTableRepo();
        dtRepo.Connect(st);
        CESType_FilterRtTable filterDt = new CESType_FilterRtTable();
        filterDt.RtId = tableId;
        ESRtTables dts = dtRepo.GetAll(filterDt, true, false, false, false);
        // Nothing to check when none of those tables can be loaded; the method simply returns.
        if (dts == null || dts.Count == 0)
        {
            return;
        }

        string[] exprs;
        string tableName, fldName;
        ESRtField fldDest, fldSrc;
        CESType_URuleFillRt fillOne;
        for (int i = 0; i < rule.FillManner.Count; i++)
        {
            fillOne = rule.FillManner.Item(i);
            fldDest = dts.FindFld(fillOne.RtfIdDest);
            if (fldDest == null)
            {
                continue;
            }
            tableName = "";
            fldName = "";
            // Two parts give table and field; three parts are accepted only when the first equals
            // the el24 message text, and then the last two are used. Example: "Orders.Amount"
            // gives table Orders and field Amount. Any other shape leaves both empty, so no source
            // field is found.
            exprs = fillOne.Expr.Split('.');
            if (exprs.Length == 2)
            {
                tableName = exprs[0];
                fldName = exprs[1];
            }
            else if (exprs.Length == 3 && exprs[0] == GetErrMsg((int)CESEnum_ErrId.el24))
            {
                tableName = exprs[1];
                fldName = exprs[2];
            }

            fldSrc = dts.FindFld(tableName, fldName);
            if (fldSrc == null)
            {
                // A missing source is only an error when the destination is encrypted; otherwise
                // the mapping is skipped.
                if (fldDest.DataEncrypt)
                {
                    ThrowError(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("rxxx1", "表间公式 @ 中的目的字段 @ 的填充方式需是另一个已设置为加密的字段"), rule.RuleName, fldDest.Name));
                }
                continue;
            }
            // A mismatch in either direction throws, whether the source or the destination is the
            // encrypted side.
            if (fldDest.DataEncrypt != fldSrc.DataEncrypt)
            {
                ThrowError(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("rxxx", "表间公式 @ 中的目的字段 @ 与填充字段 @ 的加密属性不一致，不能填充"), rule.RuleName, fldDest.Name, string.Format("{0}.{1}", tableName, fldName)));
            }
        }
    }

    /// <summary>
    /// 数据回填 - 加密字段检查
    /// </summary>
    internal void _CheckUpdRtDataEncrypt(cRuleBase rule, cURule_SetManner fillManner)
    {
        ESRtTableRepo dtRepo = new ESRtTableRepo();
        dtRepo.Connect(st);

        string tableIds = "";
        if (rule.RuleType == Enum_RuleType.eRuleInsDetail)
        {
            tableIds = rule.RtIdDest;

        }
        else if (rule.RuleType == Enum_RuleType.eRuleUpd)
        {
            // The text MapNames returns for DtIdDest is used as the RtId list for the table filter
            // below.
            tableIds = dtRepo.MapNames(rule.DtIdDest);
        }
        else
        {
            return;
        }

        if (tableIds == "")
        {
            return;
        }
        Pubfunc.f_appItemToList(rule.RtId, ref tableIds);// 新增去重

        CESType_FilterRtTable filterDt = new CESType_FilterRtTable();
        filterDt.RtId = tableIds;
        ESRtTables dts = dtRepo.GetAll(filterDt, true, false, false, false);
        if (dts == null || dts.Count == 0)
        {
            return;
        }

        // Distinct DtIds of the loaded RtId tables; example: tables on DtIds 4, 4 and 9 give
        // "4,9".
        string dbIds = string.Join(",", dts.Select(x => x.DtId).Distinct());
        CESType_FilterTable filterDb = new CESType_FilterTable();
        filterDb.dtIds = dbIds;
        filterDb.tableType = (int)CESEnum_UserTableType.usrTable;
        filterDb.noView = true;
        ESDBTableRepo fromRepo = new ESDBTableRepo();
        fromRepo.Connect(st);
        ESDBTables dbs = fromRepo.GetAll(filterDb, true, false);
        if (dbs == null)
        {
            ThrowError(fromRepo.ErrInfo);
        }
        if (dbs.Count == 0)
        {
            return;
        }

        string[] exprs;
        string tableName, fldName;
        ESDBField fldDest, fldSrc;
        CESType_URuleFill fillOne;
        for (int i = 0; i < fillManner.Count; i++)
        {
            fillOne = fillManner.Item(i);
            // Destination fields are found by their id in the database tables, not by name.
            fldDest = dbs.FindFld(fillOne.FldIdDest);
            if (fldDest == null)
            {
                continue;
            }
            tableName = "";
            fldName = "";
            exprs = fillOne.Expr.Split('.');
            if (exprs.Length == 2)
            {
                tableName = exprs[0];
                fldName = exprs[1];
            }
            else if (exprs.Length == 3 && exprs[0] == GetErrMsg((int)CESEnum_ErrId.el24))
            {
                tableName = exprs[1];
                fldName = exprs[2];
            }

            fldSrc = dbs.FindFld(tableName, fldName);
            if (fldSrc == null)
            {
                if (fldDest.DataEncrypt)
                {
                    ThrowError(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("rxxx1", "表间公式 @ 中的目的字段 @ 的填充方式需是另一个已设置为加密的字段"), rule.RuleName, fldDest.Name));
                }
                continue;
            }
            if (fldDest.DataEncrypt != fldSrc.DataEncrypt)
            {
                ThrowError(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("rxxx", "表间公式 @ 中的目的字段 @ 与填充字段 @ 的加密属性不一致，不能填充"), rule.RuleName, fldDest.Name, string.Format("{0}.{1}", tableName, fldName)));
            }
        }
    }

    /// <summary>
    /// 数据回填 - 加密字段检查
    /// </summary>
    internal void _CheckUpdRtDataEncrypt(cRules rules)
    {
        if (rules == null || rules.Count == 0)
        {
            return;
        }

        string tableDestIds = "";
        string ruleIds = "";
        foreach (cRuleBase rule in rules)
        {
            if (rule.RuleType == Enum_RuleType.eRuleUpd || rule.RuleType == Enum_RuleType.eRuleInsDetail
                || rule.RuleType == Enum_RuleType.eRuleNewCase)
            {
                Pubfunc.f_appItemToList(rule.RtIdDest, ref tableDestIds);
                Pubfunc.f_appItemToList(rule.RuleId, ref ruleIds);
            }
        }

        if (string.IsNullOrEmpty(tableDestIds))
        {
            return;
        }

        // Only the first rule's RtId is added, so the collection is expected to hold rules of a
        // single RtId.
        Pubfunc.f_appItemToList(rules[0].RtId, ref tableDestIds);// 新增去重

        ESRtTableRepo dtRepo = new ESRtTableRepo();
        dtRepo.Connect(st);

        CESType_FilterRtTable filterDt = new CESType_FilterRtTable();
        filterDt.RtId = tableDestIds;
        ESRtTables dts = dtRepo.GetAll(filterDt, true, false, false, false);
        if (dts == null || dts.Count == 0)
        {
            return;
        }

        string dtIdDests = string.Join(",", dts.Select(x => x.DtId).Distinct());
        CESType_FilterTable filterDb = new CESType_FilterTable();
        filterDb.dtIds = dtIdDests;
        filterDb.tableType = (int)CESEnum_UserTableType.usrTable;
        filterDb.noView = true;
        ESDBTableRepo fromRepo = new ESDBTableRepo();
        fromRepo.Connect(st);
        ESDBTables dbs = fromRepo.GetAll(filterDb, true, false);
        if (dbs == null)
        {
            ThrowError(fromRepo.ErrInfo);
        }
        if (dbs.Count == 0)
        {
            return;
        }

        BOTable otable = SubTable(sTABLE_v_URuleFillDataEncrypt);
        // The view is cleared of values and filters on its own before the RuleId filter, since
        // other methods share this sub-table buffer.
        otable.ClearValuesAndFilter();
        otable.SetFilterIn("RuleId", ruleIds);
        if (!otable.GetList(true, "", "", false, 0, false))
        {
            ThrowError(otable.ErrInfo);
        }
        if (otable.RecordNum == 0)
        {
            return;
        }

        string[] exprs;
        string ruleName = "";
        bool dataEncryptDest = false;
        string fldNameDest = "";
        string sourceExp = "";
        string tableName, fldName;
        ESDBField fldSrc;
        for (int i = 0; i < otable.RecordNum; i++)
        {
            ruleName = otable.GetFldValue<string>("RuleName", i);
            // Only the value 1 counts as an encrypted destination; any other value reads as not
            // encrypted.
            dataEncryptDest = otable.GetFldValue<int>("DataEncryptDest", i) == 1;
            sourceExp = otable.GetFldValue<string>("SourceExp", i);
            fldNameDest = otable.GetFldValue<string>("FldNameDest", i);

            tableName = "";
            fldName = "";
            // The same expression parsing as the single-rule checks, applied to SourceExp from the
            // view row.
            exprs = sourceExp.Split('.');
            if (exprs.Length == 2)
            {
                tableName = exprs[0];
                fldName = exprs[1];
            }
            else if (exprs.Length == 3 && exprs[0] == GetErrMsg((int)CESEnum_ErrId.el24))
            {
                tableName = exprs[1];
                fldName = exprs[2];
            }

            fldSrc = dbs.FindFld(tableName, fldName);
            if (fldSrc == null)
            {
                // A source that cannot be resolved is an error only for an encrypted destination;
                // otherwise the row is skipped.
                if (dataEncryptDest)
                {
                    ThrowError(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("rxxx1", "表间公式 @ 中的目的字段 @ 的填充方式需是另一个已设置为加密的字段"), ruleName, fldNameDest));
                }
                continue;
            }
            // A differing flag throws with the rule name, destination field name and the
            // table.field source that was compared.
            if (dataEncryptDest != fldSrc.DataEncrypt)
            {
                ThrowError(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("rxxx", "表间公式 @ 中的目的字段 @ 与填充字段 @ 的加密属性不一致，不能填充"), ruleName, fldNameDest, string.Format("{0}.{1}", tableName, fldName)));
            }
        }
    }
}
