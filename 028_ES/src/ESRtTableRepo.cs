/*
 * Maps rows of the ES_Rtts definition table to ESRtTable objects and back, and manages the
 * physical database tables, indexes, temp tables and cross-tab views those definitions describe.
 * Init_ declares the main table and its sub tables for the BOSet base. GetBO_ and SetBO_ copy
 * values between the row buffers and an ESRtTable. The write methods wrap their work in
 * BeginTrans, CommitTrans and an EndTrans in finally, and hand field rows to the private
 * rtFieldRepo, which the hiding Connect and JoinTrans methods keep on the same accessor or
 * transaction. Because MainTable and the sub tables keep filters and values between calls, most
 * read paths first clear them.
 */
using System;
using System.Collections.Generic;
using System.Linq;

/// <summary>
/// One instance owns one set of BOSet row buffers plus one ESRtFieldRepo. Calls on the same
/// instance therefore overwrite each other's filters and values, so it should not be used by two
/// callers at once.
/// </summary>
public class ESRtTableRepo : BOSet
{
	/// <summary>
	/// `new` hides the BOSet method rather than overriding it. The rtFieldRepo step only runs when
	/// the call is made through an ESRtTableRepo-typed reference; a BOSet-typed reference reaches
	/// the base method alone.
	/// </summary>
	public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
	{
		base.Connect(st, otherDB, localDbKey);
		// The field repository joins this repository's transaction instead of opening its own, so
		// field rows saved by Add, UpdateFlds and the rest commit or roll back together with the
		// table rows.
		rtFieldRepo.JoinTrans(this);
	}
	/// <summary>
	/// For an existing accessor, the field repository is connected to the same accessor rather than
	/// enlisted in a transaction.
	/// </summary>
	public new void Connect(CLDBCommon.IDBAccessor dba)
	{
		base.Connect(dba);
		// Placed after base.Connect so that m_oDba already refers to the accessor the base call
		// just took on.
		rtFieldRepo.Connect(m_oDba);
	}
	/// <summary>
	/// Connects to a local database by key or file name. The field repository then joins the
	/// accessor the base call set up.
	/// </summary>
	public new void ConnectLocal(string key = "", string fileName = "")
	{
		base.ConnectLocal(key, fileName);
		rtFieldRepo.JoinTrans(m_oDba);
	}
	/// <summary>
	/// Enlists in an outside accessor's transaction. The field repository follows through m_oDba
	/// once the base call has taken over dba.
	/// </summary>
	public new void JoinTrans(CLDBCommon.IDBAccessor dba)
	{
		base.JoinTrans(dba);
		rtFieldRepo.JoinTrans(m_oDba);
	}
	/// <summary>
	/// Enlists in another operator's transaction. The field repository is given the same operator
	/// object, not this repository's accessor.
	/// </summary>
	public new void JoinTrans(BaseDBOperator x)
	{
		base.JoinTrans(x);
		rtFieldRepo.JoinTrans(x);
	}
	/// <summary>
	/// Declares the schema the BOSet base uses for all reads and writes. The main table is ES_Rtts,
	/// read through the ES_v_Rtts view, with "Num,Style,DtId" as the sort order GetList(true...)
	/// relies on. It then declares sub tables for the data-table record, field rows, workflow
	/// presence, rule references, designer rights and attached fields. Changing a field name here
	/// means changing every GetFldValue and SetFldValue string in this class to match.
	/// </summary>
	protected override void Init_()
	{
		SetMainTable("ES_Rtts", "ES_v_Rtts", "", "", "Num,Style,DtId", "");
		// RttId is the only main field declared with the key flag (the sixth argument true).
		// SetBO_ and UpdateOrd pass it with an old-value argument to pick the row being written.
		AddFldInMain("RttId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("RtId", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("SheetId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("DtId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("OccurNo", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("Style", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("Extendable", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("Extendable1", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("IfHidden", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("Num", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("Alias", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("HasGrp", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("Required", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.esDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SysFldOrd", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("ShowType", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("StatisticPos", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("StatisticType", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("LabelColor", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // The columns after this point are declared with the eighth argument true. They are values
        // GetBO_ reads (DtName, RealName, State, DsId and so on), but SetBO_ never writes them to
        // the main table. DtName, State and RealName are written through the ES_DataTable sub
        // table instead.
        AddFldInMain("NotSaveEmptyVal", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // The alternate key RtId+DtId means one data table can appear at most once within a single
        // RtId. Another RtId may still reuse the same DtId, which FromXml relies on when it shares
        // a data table.
        MainTable.AddAk("RtId,DtId");
		AddFldInMain("DtName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("RealName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("State", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("DsId", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("DsName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("RefName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("SupportTrans", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("BuiltIn", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("RtName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("SheetName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		AddFldInMain("DBmsType", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
		// One-to-one record of the physical data table, joined on DtId (see the foreign key
		// below). Its State column is set to 1 by CreateTable and back to 0 by UnCreateTable, and
		// GetBO_ turns State == 1 into Created.
		AddSubTable("ES_DataTable", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
		AddFldInSub("ES_DataTable", "DtId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "DtName", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "State", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// CreDate is declared here but only written for a brand-new data table; see the DtId_0
		// test in SetBO_.
		AddFldInSub("ES_DataTable", "CreDate", CLDBCommon.ESDataTypes.esDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "RealName", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "RefName", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "CreUId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "CreUName", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "UpdUId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "UpdUName", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataTable", "UpdTime", CLDBCommon.ESDataTypes.esDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFk("ES_DataTable", "DtId", "DtId", Enum_DelAction.none, Enum_DelAction.none);
		// One-to-many field rows, read through ES_v_Rtfs. MakeTabTable uses this sub table as a
		// filter and column source, CreateTempTable lists its rows directly, and RefreshDtRng_
		// writes SheetId and range columns through it.
		AddSubTable("ES_Rtfs", "ES_v_Rtfs", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		AddFldInSub("ES_Rtfs", "RtfId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "RtId", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "SheetId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "FldId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "RttId", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "HeadMark", CLDBCommon.ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "FldAlias", CLDBCommon.ESDataTypes.esChars, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "FldName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "RealName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "BaseType", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		// L and D are the length and decimals later passed to DBHelper.BaseType2DataType to choose
		// a column type.
		AddFldInSub("ES_Rtfs", "L", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "D", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "IfPk", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "InnerType", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "IsIdentity", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "DataEncrypt", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		// DataRng holds the range text, and Rf, Rt, Cf, Ct hold the four bounds that
		// xlFunc.rngBound derives from it in RefreshDtRng_ and that ValidRng compares.
		AddFldInSub("ES_Rtfs", "DataRng", CLDBCommon.ESDataTypes.esChars, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "Rf", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "Rt", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "Cf", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "Ct", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_Rtfs", "UpdTime", CLDBCommon.ESDataTypes.esDatetime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// The cascade action on RttId means a delete through this BOSet is set to remove the
		// table's field rows along with the ES_Rtts row.
		AddFk("ES_Rtfs", "RttId", "RttId", Enum_DelAction.cascade, Enum_DelAction.none);
		// Only used by HasCanBeModifiedTasks_ to test whether any ES_WorkFlow row exists for the
		// RtId.
		AddSubTable("ES_WorkFlow", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		AddFldInSub("ES_WorkFlow", "RtId", CLDBCommon.ESDataTypes.esChars, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFk("ES_WorkFlow", "RtId", "RtId", Enum_DelAction.none, Enum_DelAction.none);
		// Read by RfTabUsedInRules_. Any row for a RttId blocks UnCreateTable and stops Delete
		// from dropping the physical table.
		AddSubTable("ES_v_RtfMatchOnSameFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		AddFldInSub("ES_v_RtfMatchOnSameFld", "FldId", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_RtfMatchOnSameFld", "FldName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_RtfMatchOnSameFld", "RtfId", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_RtfMatchOnSameFld", "RttId", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_RtfMatchOnSameFld", "RtId1", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_RtfMatchOnSameFld", "RtName1", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// Used only as a filter table in GetAllForDesigner. UserId plus the Qry, ReWrite, Map and
		// Dgn flags restrict which tables a designer sees.
		AddSubTable("ES_v_TmpDesigner", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		AddFldInSub("ES_v_TmpDesigner", "UserId", CLDBCommon.ESDataTypes.esInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_TmpDesigner", "RtId", CLDBCommon.ESDataTypes.esInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_TmpDesigner", "UserName", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_TmpDesigner", "Qry", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_TmpDesigner", "ReWrite", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_TmpDesigner", "Map", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_v_TmpDesigner", "Dgn", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFk("ES_v_TmpDesigner", "RtId", "RtId", Enum_DelAction.none, Enum_DelAction.none);
		// The rule sub tables are linked to this table through RttIdDest with cascade, and to the
		// rule tables through RuleId with cascade, so deleting a table definition is set to take
		// its dependent rule rows with it.
		AddSubTable("ES_RuleQry", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
		AddFldInSub("ES_RuleQry", "RuleId", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_RuleQry", "RttIdDest", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFk("ES_RuleQry", "RttId", "RttIdDest", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleQry", "ES_Rules", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleQry", "ES_RuleFill", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleQry", "ES_RuleRel_Dt", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleQry", "ES_RuleRel_DtFld", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddSubTable("ES_RuleWebApiReader", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
		AddFldInSub("ES_RuleWebApiReader", "RuleId", CLDBCommon.ESDataTypes.esChars, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_RuleWebApiReader", "RttIdDest", CLDBCommon.ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFk("ES_RuleWebApiReader", "RttId", "RttIdDest", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleWebApiReader", "ES_Rules", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleWebApiReader", "ES_RuleFill", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleWebApiReader", "ES_RuleRel_Dt", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleWebApiReader", "ES_RuleRel_DtFld", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		AddFk("ES_RuleWebApiReader", "ES_URuleFillRt", "RuleId", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
		// Attached-field rows declare no columns of their own here, only the cascading link on
		// RttId.
		AddSubTable("ES_AttchFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One, "", "");
		AddFk("ES_AttchFld", "RttId", "RttId", Enum_DelAction.cascade, Enum_DelAction.none);
	}
	/// <summary>
	/// Builds an ESRtTable from one buffered main-table row. It records Id_0, DtId_0 and Name_0 as
	/// snapshots of the loaded key values; SetBO_ passes them as old values and Update compares
	/// Name_0 to detect a rename. ExistsInDB is set to true because the data came from a read.
	/// </summary>
	private ESRtTable GetBO_(int rowNum = 0)
	{
		ESRtTable x = new ESRtTable();
		x.ExistsInDB = true;
		x.Id = MainTable.GetFldValue<int>("RttId", rowNum, false);
		x.Id_0 = x.Id;
		x.RtId = MainTable.GetFldValue<string>("RtId", rowNum, false);
		x.SheetId = MainTable.GetFldValue<int>("SheetId", rowNum, false);
		x.SheetName = MainTable.GetFldValue<string>("SheetName", rowNum, false);
		x.DtId = MainTable.GetFldValue<int>("DtId", rowNum, false);
		x.DtId_0 = x.DtId;
		x.Style = (CESEnum_TabStyle)MainTable.GetFldValue<int>("Style", rowNum, false);
		// These flags are true only for a stored 1, while Required below is true for any non-zero
		// value. A stored 2 therefore reads as false for Extendable but true for Required.
		x.ExtDownward = (MainTable.GetFldValue<int>("Extendable", rowNum, false) == 1);
		x.ExtRightward = (MainTable.GetFldValue<int>("Extendable1", rowNum, false) == 1);
		x.Hidden = (MainTable.GetFldValue<int>("IfHidden", rowNum, false) == 1);
		x.Num = MainTable.GetFldValue<int>("Num", rowNum, false);
		x.Alias = MainTable.GetFldValue<string>("Alias", rowNum, false);
		x.Required = (MainTable.GetFldValue<int>("Required", rowNum, false) != 0);
		x.Name = MainTable.GetFldValue<string>("DtName", rowNum, false);
		x.Name_0 = x.Name;
		x.RealName = MainTable.GetFldValue<string>("RealName", rowNum, false);
		x.DbRefName = MainTable.GetFldValue<string>("RefName", rowNum, false);
		x.DsId = MainTable.GetFldValue<int>("DsId", rowNum, false);
		// Created mirrors the data table's State column: 1 means the physical table has been built
		// by CreateTable.
		x.Created = MainTable.GetFldValue<int>("State", rowNum, false) == 1;
		x.SupportTrans = MainTable.GetFldValue<int>("SupportTrans", rowNum, false);
		x.RtName = MainTable.GetFldValue<string>("RtName", rowNum, false);
		x.FdsDbmsType = (CLDBCommon.DBMSTypes)MainTable.GetFldValue<int>("DbmsType", rowNum, false);
        x.SysFldOrd = MainTable.GetFldValue<string>("SysFldOrd", rowNum, false);
        x.ShowType = (CESEnum_CrossTabShowType)MainTable.GetFldValue<int>("ShowType", rowNum, false);
        x.StatisticPos = (CESEnum_StatisticPos)MainTable.GetFldValue<int>("StatisticPos", rowNum, false);
        x.StatisticType = (CESEnum_StatisticType)MainTable.GetFldValue<int>("StatisticType", rowNum, false);
        x.LabelColor = MainTable.GetFldValue<int>("LabelColor", rowNum, false);
        x.NotSaveEmptyVal = (MainTable.GetFldValue<int>("NotSaveEmptyVal", rowNum, false) == 1);
        // DBMSType2 comes from the current accessor, not from the DbmsType column read just above,
        // which goes into FdsDbmsType.
        x.DBMSType2 = dba.DBMSType;
        return x;
	}
	/// <summary>
	/// Writes an ESRtTable into the row buffers of the main table and the ES_DataTable sub table at
	/// rowNum, ready for Add or Update. The overloads that take two values pass the current value
	/// and its loaded snapshot, for example DtId and DtId_0, so the base can find the stored row
	/// even when the key has changed.
	/// </summary>
	private void SetBO_(ESRtTable x, int rowNum = 0)
	{
		// Called before any value is written, so the designer information is refreshed from
		// m_oConnState before the row is built.
		x.RefreshDesigner_(m_oConnState);
		MainTable.SetFldValue("RttId", x.Id, x.Id_0, rowNum, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("RtId", x.RtId, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("SheetId", x.SheetId, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("DtId", x.DtId, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("Style", (int)x.Style, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("Extendable", x.ExtDownward ? 1 : 0, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("Extendable1", x.ExtRightward ? 1 : 0, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("IfHidden", x.Hidden ? 1 : 0, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("Num", x.Num, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("Alias", x.Alias, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		// HasGrp is written here but not read back by GetBO_. UpdateGrp is the other writer of
		// this column.
		MainTable.SetFldValue("HasGrp", x.HasGrp ? 1 : 0, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("Required", x.Required ? 1 : 0, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		// RtId and DtId are set a second time with explicit old-value arguments. For DtId the old
		// value is DtId_0, which differs from DtId once Add or MapToTable has assigned a new id.
		MainTable.SetFldValue("RtId", x.RtId, x.RtId, rowNum, null, Enum_FldValueState.normal, true, false);
		MainTable.SetFldValue("DtId", x.DtId, x.DtId_0, rowNum, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("SysFldOrd", x.SysFldOrd, rowNum, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("ShowType", (int)x.ShowType, rowNum,  false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("StatisticPos", (int)x.StatisticPos, rowNum,  false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("StatisticType", (int)x.StatisticType, rowNum, false, null, Enum_FldValueState.normal, true, false);
        // A LabelColor of 0 is stored as -1, so 0 never reaches the column. FromXml also defaults
        // a missing attribute to -1.
        MainTable.SetFldValue("LabelColor", x.LabelColor==0?-1:x.LabelColor, rowNum, false, null, Enum_FldValueState.normal, true, false);
        MainTable.SetFldValue("NotSaveEmptyVal", x.NotSaveEmptyVal ? 1 : 0, rowNum, false, null, Enum_FldValueState.normal, true, false);
        // The data-table row gets the physical-table facts that the main table does not store:
        // name (with Name_0 as the old value), created state, RealName and update time.
        BOTable tb = SubTable("ES_DataTable");
		tb.SetFldValue("DtId", x.DtId, x.DtId_0, rowNum, null, Enum_FldValueState.normal, true, false);
		tb.SetFldValue("DtName", x.Name, x.Name_0, rowNum, null, Enum_FldValueState.normal, true, false);
		tb.SetFldValue("State", x.Created ? 1 : 0, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		// A DtId_0 of 0 means the data table did not exist when the object was loaded, so only
		// then is the creation time stamped. Existing tables keep their CreDate.
		if (x.DtId_0 == 0)
		{
			// The plainText state marks the value as SQL text rather than a literal, so the
			// server-side date function that dbFuncSpec returns for the current DBMS is what gets
			// stored.
			tb.SetFldValue("CreDate", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, dba.DBMSType), rowNum,  false, null, Enum_FldValueState.plainText, true, false);
		}
		tb.SetFldValue("RealName", x.RealName, rowNum,  false, null, Enum_FldValueState.normal, true, false);
		tb.SetFldValue("UpdTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, dba.DBMSType), rowNum,  false, null, Enum_FldValueState.plainText, true, false);
	}
	/// <summary>
	/// Created with the repository. The hiding Connect and JoinTrans methods above keep it on this
	/// repository's accessor or transaction.
	/// </summary>
	private ESRtFieldRepo rtFieldRepo = new ESRtFieldRepo();
	/// <summary>
	/// Init_ runs in the constructor, so every instance has its schema declared before any other
	/// call.
	/// </summary>
	public ESRtTableRepo()
	{
		Init_();
	}
	/// <summary>
	/// Builds an unconnected-to-data BOTable whose name and alias come from the table definition
	/// and whose columns come from its field rows. A non-zero rttIdOrWhse selects the main row by
	/// RttId and asks GetOne for design data. A zero value filters the ES_Rtfs sub table by RtfId =
	/// dtId and names ES_Rtfs as the table GetOne reads. Returns null when GetOne fails.
	/// </summary>
	internal BOTable MakeTabTable(int rttIdOrWhse = 0, int dtId = 0)
	{
		// Clears leftover filters from earlier calls on this instance; otherwise they would be
		// combined with the new ones.
		ClearValuesAndFilter();
		string tabName = "";
		bool tableDesign = rttIdOrWhse != 0;
		BOTable filterTb = SubTable("ES_Rtfs");
		if (rttIdOrWhse != 0)
		{
			MainTable.SetFilter("RttId", rttIdOrWhse);
		}
		else
		{
			tabName = "ES_Rtfs";
			filterTb.SetFilter("RtfId", dtId);
		}
		if (!GetOne(false, tabName, "", tableDesign ,false))
		{
			return null;
		}
		BOTable tbNew = new BOTable();
		tbNew.SetTableName(MainTable.GetFldText("DtName"),"",MainTable.GetFldText("Alias"));
		// Each field row becomes one column. Its type comes from BaseType, L and D through
		// BaseType2DataType, L is also passed as the length, FldAlias becomes the caption, and
		// IfPk == 1 marks key columns.
		for (int i = 0; i <= filterTb.RecordNum - 1; i++)
		{
			tbNew.AddField(filterTb.GetFldText("FldName", i), DBHelper.BaseType2DataType((CESEnum_BaseType)filterTb.GetFldValue<int>("BaseType", i, false), filterTb.GetFldValue<int>("L", i, false), filterTb.GetFldValue<int>("D", i, false)), filterTb.GetFldText("FldAlias", i), "", filterTb.GetFldValue<int>("L", i, false), (filterTb.GetFldValue<int> ("IfPk", i, false) == 1));
		}
		// Connected to m_oConnState so the caller can read or write through the returned table
		// directly.
		tbNew.Connect(m_oConnState);
		return tbNew;
	}
	/// <summary>
	/// Copies the field definitions of one table (dtId is used as the RttId filter) into a new temp
	/// table on dba. It then fills that table from a local source table "T{dtId}" holding rows
	/// whose kk column equals rcIdFldName. Columns are named "F" + RtfId on both sides, which is
	/// what lets the copy loop match them by name. Returns false with an error set on any failure;
	/// ESUserInputException is the one exception that propagates.
	/// </summary>
	internal bool CreateTempTable(CLDBCommon.IDBAccessor dba, int dtId, string rcIds = "", string rcIdFldName = "", bool notIncludingRecordNo = false, int tabNo = -1, bool ordered = true, string localDbKey = "", bool withCn = false, bool dataCanBeAdded = false, int recordNumPreAdd = -1, bool dataEncrypted = false)
	{
		try
		{
			// This local hides the field of the same name for the rest of the method. An empty
			// localDbKey falls back to the accessor's db value.
			string m_sLocalDbKey = localDbKey == "" ? dba.db : localDbKey;
            ConnectLocal(m_sLocalDbKey);
            ClearValuesAndFilter();
			BOTable rtfTb = SubTable("ES_Rtfs");
			rtfTb.SetFilter("RttId", dtId);
			// A comma list such as "12,15" becomes RtfId in (12, 15): SetFilter opens the "in"
			// list with the first id and AddValue2Filter appends the rest. A non-numeric entry
			// makes int.Parse throw, and the general catch turns that into false.
			if (!string.IsNullOrEmpty(rcIds))
			{
				string[] rcIdArr = rcIds.Split(',');
				rtfTb.SetFilter("RtfId", int.Parse(rcIdArr[0]), "in");
				for (int i = 1; i <= rcIdArr.Length - 1; i++)
				{
					rtfTb.AddValue2Filter("RtfId", int.Parse(rcIdArr[i]));
				}
			}
			// The column list limits the read to what the table build needs. RtId is taken from
			// the first row afterwards, so all listed fields are expected to belong to one RtId.
			if (!rtfTb.GetList(false,"RtfId,RtId,BaseType,InnerType,D,L,FldName,IsIdentity,DataEncrypt", "", false, 0, false))
			{
				SetErr(rtfTb.ErrInfo);
				return false;
			}
			BOTable tb = new BOTable();
			BOTable tb0 = new BOTable();
			string rtId = rtfTb.GetFldText("RtId");
			// The target name comes from RulePubFunc for a temp table of this RtId and dtId under
			// the current DBMS type.
			string tbName = RulePubFunc.GetTabAlias_(enum_fromTableType.tbTempTable, rtId, dtId, "", dba.DBMSType);
			// tabNo 1 adds "_rn" and 2 adds "_cn" to the target name. Other values, including the
			// default -1, leave it unchanged.
			switch(tabNo)
			{
				case 1:
					tbName += "_rn";
					break;
				case 2:
					tbName += "_cn";
					break;
			}
			tb.SetTableName(tbName);
			// The source name is "T" + dtId, plus "_" + tabNo for any tabNo of 0 or more. With
			// dtId 42, tabNo -1 gives "T42" and tabNo 1 gives "T42_1".
			string tbName0 = "T" + dtId.ToString();
			if (tabNo >= 0)
			{
				tbName0 += "_" + tabNo.ToString();
			}
			tb0.SetTableName(tbName0);
			// kk is the source table's grouping column; it is filtered on below and has no
			// counterpart in the target.
			tb0.AddField("kk", CLDBCommon.ESDataTypes.esChars);
			string fldName = "";
			string innerType = "";
			string collate = "";
			CLDBCommon.ESDataTypes fldType = CLDBCommon.ESDataTypes.esChars;
			int id = 0;
			bool numberTypeField = true;
			int L = 0;
			for (int i = 0; i <= rtfTb.RecordNum - 1; i++)
			{
				id = rtfTb.GetFldValue<int>("RtfId", i, false);
				fldName = "F" + id.ToString();
				innerType = rtfTb.GetFldText("InnerType", i);
				CESEnum_BaseType baseType = (CESEnum_BaseType)rtfTb.GetFldValue<int>("BaseType", i, false);
				L = rtfTb.GetFldValue<int>("L", i, false);
				fldType = DBHelper.BaseType2DataType((CESEnum_BaseType)rtfTb.GetFldValue<int>("BaseType", i, false), L, rtfTb.GetFldValue<int>("D", i, false));
				// Collation is only added to character columns. MYSQL gets none, MYOL gets
				// utf8_general_ci, and every other DBMS type gets database_default, so a char
				// column on a non-MySQL server becomes "collate database_default".
				if (dba.DBMSType == CLDBCommon.DBMSTypes.MYSQL)
				{
					collate = "";
				}
				else if (dba.DBMSType == CLDBCommon.DBMSTypes.MYOL)
				{
					collate = fldType == CLDBCommon.ESDataTypes.esChars?" collate utf8_general_ci ":"";
				}
				else
				{
					collate = fldType == CLDBCommon.ESDataTypes.esChars?" collate database_default ":"";
				}
				// True for every base type except number and date. The value is handed to the
				// source table's AddField as its last argument.
				numberTypeField = baseType != CESEnum_BaseType.esBaseTypeNum && baseType != CESEnum_BaseType.esBaseTypeDate;
				// The target column takes the field name as caption, the length, inner type,
				// collation, identity flag and the DataEncrypt flag. The source column only needs
				// type and identity to be read.
				tb.AddField(fldName, fldType, rtfTb.GetFldValue<string>("FldName", i, false), "", L, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, innerType, collate, false, rtfTb.GetFldValue<int> ("IsIdentity", i, false) == 1, true, true, "", false, rtfTb.GetFldValue<int>("DataEncrypt", i, false) == 1);
				tb0.AddField(fldName, fldType, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, rtfTb.GetFldValue<int> ("IsIdentity", i, false) == 1, numberTypeField);
			}
			// When set, both tables gain an integer "rn" column, and ordering of the source read
			// is switched off below.
			if (notIncludingRecordNo)
			{
				tb.AddField("rn", CLDBCommon.ESDataTypes.esInteger);
				tb0.AddField("rn", CLDBCommon.ESDataTypes.esInteger);
			}
            // withCn adds an integer "cn" column to both tables so the copy loop finds a matching
            // source column.
            if (withCn)
            {
                tb.AddField("cn", CLDBCommon.ESDataTypes.esInteger);
                tb0.AddField("cn", CLDBCommon.ESDataTypes.esInteger);
            }
            bool ifOrder = ordered;
			if (notIncludingRecordNo)
			{
				ifOrder = false;
			}
			tb0.ConnectLocal(m_sLocalDbKey);
			string filter2 = "kk";
			// The source rows are selected by kk equal to the value passed in rcIdFldName.
			tb0.SetFilter(filter2, rcIdFldName,"=");
			// With ifOrder true the rows come back ordered by rn, which fixes their position in
			// the target since the copy is index-for-index.
			if (!tb0.GetList(ifOrder, "", "rn"))
			{
				SetErr(tb0.ErrInfo);
				return false;
			}
			// The target joins dba's transaction before Create, so the table creation and the
			// inserts below run on the caller's accessor.
			tb.JoinTrans(dba);
			if (!tb.Create(true, recordNumPreAdd))
			{
				SetErr(tb.ErrInfo);
				return false;
			}
			// Row i of the source becomes row i of the target. Every target field name must exist
			// in tb0.Flds; both tables are built from the same loop plus the same rn and cn
			// columns, so they match.
			for (int i = 0; i <= tb0.RecordNum - 1; i++)
			{
				foreach (string fld in tb.Flds.Keys)
				{
                    // Values are encrypted on the way in only when the caller says the data should
                    // be encrypted and that column was declared with DataEncrypt.
                    if (dataEncrypted && tb.Flds[fld].Encrypted)
                    {
                        tb.SetFldValue(fld, DBHelper.DataEncryptSM4(tb0.Flds[fld].Value(i, false)), i, false, null, Enum_FldValueState.normal, true, false, true);
                    }
                    else
                    {
                        tb.SetFldValue(fld, tb0.Flds[fld].Value(i, false), i, false, null, Enum_FldValueState.normal, true, false, true);
                    }
				}
			}
			// An empty source with dataCanBeAdded still yields one blank target row, so the temp
			// table is never empty in that case.
			if (tb0.RecordNum == 0 && dataCanBeAdded)
			{
				tb.AddNewRecord(1);
			}
			// Add2DB writes all buffered rows; recordNumPreAdd is the same value Create received.
			if (!tb.Add2DB(-1, "", false, recordNumPreAdd))
			{
				SetErr(tb.ErrInfo);
				return false;
			}
            return true;
		}
		catch (ESUserInputException ex)
		{
			throw ex;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTableFactory.CreateTempTable: " + ex.Message);
			return false;
		}
	}
	/// <summary>
	/// Returns every table definition of one RtId, keyed by table name, with fields loaded (virtual
	/// ones only when withVirtual is set). Returns null if the list read fails.
	/// </summary>
	public ESRtTables GetRtTablesOnRt(string rtId,bool withVirtual=false)
	{
		ESRtTables x = new ESRtTables();
		ClearValuesAndFilter();
		MainTable.SetFilter("RtId", rtId);
		// The first argument true asks for the declared sort order, so tables come back in Num,
		// Style, DtId order.
		if (!GetList(true, false, "", false, "", "", false, false))
		{
			return null;
		}
		ESRtTable y = null;
		for (int i = 0; i <= MainTable.RecordNum - 1; i++)
		{
			y = GetBO_(i);
			x.Add(y.Name,y, y.Id);
		}
		// Fields are loaded for all tables at once after the definitions, rather than per table.
		rtFieldRepo.LoadFields(ref x, true, withVirtual);
		return x;
	}
	/// <summary>
	/// Inserts a new table definition with its fields and, when createIt is set, builds the
	/// physical table in the same transaction. A DtId of 0 means a new data table: a DtId is
	/// allocated and "ES_DataTable" is named so the base Add also inserts the data-table row. A
	/// non-zero DtId reuses an existing data table. On success the object is refreshed from the
	/// database and Created is set to createIt.
	/// </summary>
	public bool Add(ref ESRtTable x, bool createIt = false)
	{
		bool inTrans = false;
		try
		{
            x.DBMSType2 = m_oDba.DBMSType;
            string tabName = "";
			if (x.DtId == 0)
			{
				tabName = "ES_DataTable";
				// GetSysId draws ids through m_oDba, before BeginTrans is called below.
				x.DtId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDtId);
			}
			// A new RttId is always allocated, so any Id already on x is replaced.
			x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRttId);
			if (!x.InLinkServer)
			{
				// Outside a linked server, the physical name is the table name itself. A
				// linked-server table keeps the RealName it came with.
				x.RealName = x.Name;
			}
			// Clears row buffers (not filters) so SetBO_ writes into an empty row 0.
			ClearValues();
			SetBO_(x);
			BeginTrans(ref inTrans);
			if (!Add(false, tabName,true))
			{
				return false;
			}
			// New fields get their ids only after the table row is in place, so AssignSysData can
			// copy x.Id into each field's RttId.
			AssignSysData(ref x);
			// Update fields
			ESRtField fld = null;
			for (int i = 0; i <= x.Fields.Count - 1; i++)
			{
				fld = x.Fields[i];
				// The second argument is true when an existing data table was reused, false when
				// the data table is new.
				if (!rtFieldRepo.Save(ref fld, string.IsNullOrEmpty(tabName),false))
				{
					SetErr(rtFieldRepo.ErrInfo);
					return false;
				}
			}
			string SQL = "";
			// A second pass is needed because a field may depend on one saved later in the first
			// pass. Only after every Save does the depended-on field have its Id. For example,
			// field B with MergeDependFldName "A" produces "update ES_Rtfs set MergeDependFld =
			// <A.Id> ... where RtfId = <B.Id>".
			for (int i = 0; i <= x.Fields.Count - 1; i++)
			{
				fld = x.Fields.Item(i);
				if (!string.IsNullOrEmpty(fld.MergeDependFldName))
				{
					ESRtField fld2 = x.Fields.Item(fld.MergeDependFldName);
					SQL = string.Format("update ES_Rtfs set MergeDependFld = {0}, UpdTime=getdate() where RtfId = {1}",fld2.Id, fld.Id);
					// getdate() is the SQL Server spelling. For the MySQL-family types it is
					// swapped for now() before the statement runs.
					if(dba.DBMSType==CLDBCommon.DBMSTypes.MYSQL || dba.DBMSType==CLDBCommon.DBMSTypes.MYOL)
					{
						SQL=SQL.Replace("getdate()","now()");
					}
					m_oDba.ExecSql(ref SQL);
				}
			}

            // CreateTable runs inside the same transaction, so a failure to build the physical
            // table also abandons the definition rows.
            if (createIt)
            {
                if (!CreateTable(x))
                {
                    return false;
                }
            }
            bool res = CommitTrans(ref inTrans);
            if(res)
            {
                // Only reached after a successful commit, so the object is not marked as stored or
                // created when the transaction failed.
                x.RefreshByDB_();
                x.Created = createIt;
            }
            return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.Add: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Returns true when at least one ES_WorkFlow row exists for the table's RtId, and false when
	/// there are none or the read fails. Callers use it to decide whether the "_wi" twin table is
	/// also built.
	/// </summary>
	private bool HasCanBeModifiedTasks_(ESRtTable t)
	{
		BOTable tb = SubTable("ES_WorkFlow");
		// Values are cleared before filtering, but the filter is set fresh each call, so repeated
		// calls do not stack filters.
		tb.ClearValues();
		tb.SetFilter("RtId", t.RtId);
		if (!tb.GetOne())
		{
			return false;
		}
		return tb.RecordNum > 0;
	}
	/// <summary>
	/// Builds the physical table for an already stored definition in its own transaction. Created
	/// is set only after a successful commit.
	/// </summary>
	public bool Create(ref ESRtTable x)
	{
        bool inTrans = false;
        try
        {
            BeginTrans(ref inTrans);
            bool res = CreateTable(x);
            if (!res)
            {
                return false;
            }
            res = CommitTrans(ref inTrans);
            if (res)
            {
                x.Created = true;
            }
            return res;
        }
        finally
        {
            EndTrans(inTrans);
        }
	}
	/// <summary>
	/// Creates the physical table described by x, marks the data-table row as created (State = 1)
	/// and adds its indexes. Because a "_wi" twin is only made when the RtId has workflow rows,
	/// HasCanBeModifiedTasks_ is asked before anything is created. Errors come back as false with
	/// the message set; ThrowError calls from CreateTable_wi_ land in this catch.
	/// </summary>
	private bool CreateTable(ESRtTable x)
	{

        try
        {
            bool hasCanBeModifiedTasks = HasCanBeModifiedTasks_(x);
            BOTable tb = GetTable_(x, "");
            // The physical table is created on this repository's accessor, inside the caller's
            // transaction.
            tb.JoinTrans(m_oDba);
            bool res = tb.Create(false, -1);
            if (!res)
            {
                SetErr(tb.ErrInfo);
                return false;
            }
            BOTable tabData = SubTable("ES_DataTable");
            tabData.ClearValues();
            // DtId is passed as both new and old value to identify the row, and Update2DB is
            // limited to the State column.
            tabData.SetFldValue("DtId", x.DtId, x.DtId, 0, null, Enum_FldValueState.normal, true, false);
            tabData.SetFldValue("State", 1);
            if (!tabData.Update2DB(-1, "", "State"))
            {
                SetErr(tabData.ErrInfo);
                return false;
            }

            // Index names are built from the table name with brackets removed, for example
            // "[Orders]" gives "Orders_idx1". idx1 covers the case and workflow-item system
            // columns together and idx2 the workflow-item column alone.
            string iflds = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + "," + SqlHelper.SysFldName(CESEnum_SysFld.sysWiId);
            DBHelper.CreateIndex(m_oDba, tb.TableName, $"{SqlHelper.RemoveBrackets(tb.TableName,m_oDba.DBMSType)}_{"idx1"}", iflds, false, false, true);

            DBHelper.CreateIndex(m_oDba, tb.TableName, $"{SqlHelper.RemoveBrackets(tb.TableName,m_oDba.DBMSType)}_{"idx2"}", SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), false, false, true);
            // The sysRn row-number index is only added to non-simple tables.
            if (x.Style != CESEnum_TabStyle.simple)
            {
                DBHelper.CreateIndex(m_oDba, tb.TableName, $"{SqlHelper.RemoveBrackets(tb.TableName,m_oDba.DBMSType)}_{"idxrn"}", SqlHelper.SysFldName(CESEnum_SysFld.sysRn), false, false, true);
            }

            if (hasCanBeModifiedTasks)
            {
                CreateTable_wi_(x);
            }
            return res;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESRtTable.Create: " + ex.Message);
            return false;
        }
	}
	/// <summary>
	/// Builds the "_wi" twin with the same two indexes as the main table. Failures are thrown
	/// rather than returned, so the caller's catch handles them.
	/// </summary>
	private void CreateTable_wi_(ESRtTable x)
	{
		BOTable tb = GetTable_(x, "_wi");
		tb.JoinTrans(m_oDba);
		bool res = tb.Create(false, -1);
		if (!res)
		{
			ThrowError(tb.ErrInfo);
		}
		string iflds = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + "," + SqlHelper.SysFldName(CESEnum_SysFld.sysWiId);
		DBHelper.CreateIndex(m_oDba, tb.TableName, $"{SqlHelper.RemoveBrackets(tb.TableName,m_oDba.DBMSType)}_{"idx1"}", iflds, false, false, true);
		DBHelper.CreateIndex(m_oDba, tb.TableName, $"{SqlHelper.RemoveBrackets(tb.TableName,m_oDba.DBMSType)}_{"idx2"}", SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), false, false, true);
	}
	/// <summary>
	/// Describes the physical columns of a table as a BOTable. With no suffix, a non-empty RefName
	/// is used as the table name; otherwise the name is Name + suffix (for example "Orders_wi").
	/// Virtual fields get no column, and the system columns are always appended at the end.
	/// </summary>
	private BOTable GetTable_(ESRtTable x, string suffix = "")
	{
		BOTable tb = new BOTable();
		if (x.RefName != "" && suffix == "")
		{
			tb.SetTableName(x.RefName);
		}
		else
		{
			tb.SetTableName(x.Name + suffix);
		}
		// real table structure
		CLDBCommon.ESDataTypes fldType = CLDBCommon.ESDataTypes.esChars;
		bool ifPk = false;
		bool ifIdentity = false;
		foreach (ESRtField fld in x.Fields)
		{
            if (!fld.IsVirtual)
            {
                fldType = DBHelper.BaseType2DataType(fld.BaseType, fld.L, fld.D);
                ifPk = fld.IsPk;
                ifIdentity = fld.IsIdentity;
                // For a suffixed (workflow) table, identity columns become plain integers and
                // neither primary-key nor identity flags are kept. Rows copied in from the main
                // table can then carry their original identity values, and duplicates are not
                // rejected by a key.
                if (suffix != "")
                {
                    // wi table
                    if (fld.IsIdentity)
                    {
                        fldType = CLDBCommon.ESDataTypes.esInteger;
                    }

                    ifPk = false; 
                    ifIdentity = false;
                }

                tb.AddField(fld.Name, fldType, "", "", fld.L, ifPk, CESEnum_SysId.none, false, "", "", 0, false, true, "", fld.D, fld.InnerType, "", false, ifIdentity);
            }
		}
		// add system fields
		tb.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRcId), CLDBCommon.ESDataTypes.esChars, "", "", 20);
        tb.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRc1), CLDBCommon.ESDataTypes.esChars, "", "", 20);
        tb.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), CLDBCommon.ESDataTypes.esChars, "", "", 20);
		tb.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRtId), CLDBCommon.ESDataTypes.esChars, "", "", 20);
		tb.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRn), CLDBCommon.ESDataTypes.esInteger, "", "", 0);
		tb.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysCn), CLDBCommon.ESDataTypes.esInteger);
		tb.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysChanged), CLDBCommon.ESDataTypes.esInteger);
		return tb;
	}
	/// <summary>
	/// Drops the physical tables of a definition while keeping the definition and its fields, then
	/// sets Created to false after commit. If no physical table exists and the object is not marked
	/// created, there is nothing to do and true is returned. Use by a link table or by rules blocks
	/// the operation with error 24134 or 24136. The checks run before BeginTrans.
	/// </summary>
	public bool UnCreateTable(ref ESRtTable x)
	{
		bool tabExist = DBHelper.CheckTableExists(m_oDba, x.Name);
		if (!tabExist && !x.Created)
		{
			return true;
		}
		bool inTrans = false;
		try
		{
			// if used in LinkTable, deny
			ESDataRef cdr = new ESDataRef();
			cdr.JoinTrans(m_oDba);
			if (!cdr.CanDelete_(ESCore3.Enum_DataRef_ObjType.eObjIsDT, x.DtId.ToString(), true, true))
			{
				SetErr(24134, new string[]{x.Name});
				return false;
			}
			// if used in Rules, jump out
			string stRef = "";
			if (RfTabUsedInRules_(x.Id, ref stRef))
			{
				SetErr(24136, CESEnum_ErrType.Customed, new string[]{stRef});
				return false;
			}

			BeginTrans(ref inTrans);
            // Only tables of the local data source (DsId 0) are dropped. For other sources the
            // definition is detached but their tables are left alone.
            if (x.DsId == 0)
            {
                DropTables_(x.Name);
            }

			// Index definitions stored for the data table are removed along with it.
			ESDBIndexRepo dbIndex = new ESDBIndexRepo();
			dbIndex.JoinTrans(m_oDba);
			if (!dbIndex.Delete(x.DtId))
			{
				SetErr(dbIndex.ErrInfo);
				return false;
			}

			BOTable tb01 = SubTable("ES_DataTable");
			tb01.SetFldValue("DtId", x.DtId, x.DtId, 0, null, Enum_FldValueState.normal, true, false);
			tb01.SetFldValue("State", 0);
			// Only State is updated, back to 0, and the result of this update is not checked.
			tb01.Update2DB(-1, "", "State");

			bool res = CommitTrans(ref inTrans);
			if (res)
			{
				x.Created = false;
			}
			return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.UnCreateTable: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Drops the main table and its "_wi" and "_bak" companions; Update renames the same three
	/// names.
	/// </summary>
	private void DropTables_(string tabName)
	{
		DBHelper.DropTable(m_oDba, tabName);
		DBHelper.DropTable(m_oDba, tabName + "_wi");
		DBHelper.DropTable(m_oDba, tabName + "_bak");
	}
	/// <summary>
	/// Loads one definition by RttId with its fields. Returns null if the read fails.
	/// </summary>
	public ESRtTable GetOne(int rttId)
	{
		ClearValuesAndFilter();
		MainTable.SetFilter("RttId", rttId);
		if (!GetOne(false, "", "",true))
		{
			return null;
		}
		ESRtTable x = GetBO_();
		rtFieldRepo.LoadFields(ref x);
		return x;
	}
	/// <summary>
	/// Looks up a table by its template RtId and data-table name. Error 23800 is set when no row
	/// matches, and the result is then null.
	/// </summary>
	internal ESRtTable GetBO_onRtIdRttName(string rtId, string rttName)
	{
		ClearValuesAndFilter();
		MainTable.SetFilter("RtId", rtId);
		MainTable.SetFilter("DtName", rttName);
		if (!GetOne(false, "", "",true))
		{
			return null;
		}
		if (MainTable.RecordNum == 0)
		{
			SetErr(23800, new string[]{ rttName });
			return null;
		}
		ESRtTable tb = GetBO_();
		rtFieldRepo.LoadFields(ref tb);
		return tb;
	}
	/// <summary>
	/// Finds a table definition by name anywhere. When unequalToRtId is given, that RtId is
	/// excluded. A missing row returns null without setting an error. FromXml uses this to find a
	/// same-named table from another template and share its data table.
	/// </summary>
	internal ESRtTable GetRttOnName(string rttName, string unequalToRtId = "")
	{
		ClearValuesAndFilter();
		MainTable.SetFilter("DtName", rttName);
		if (!string.IsNullOrEmpty(unequalToRtId))
		{
			MainTable.SetFilter("RtId", unequalToRtId, "<>");
		}
		if (!GetOne(false, "", "",true))
		{
			return null;
		}
		if (MainTable.RecordNum == 0)
		{
			return null;
		}
		ESRtTable tb = GetBO_();
		rtFieldRepo.LoadFields(ref tb);
		return tb;
	}
	/// <summary>
	/// Returns the RtIds of every definition that uses data table dtId, joined by LinkFldValue. An
	/// empty string covers both a failed read and no users.
	/// </summary>
	internal string MapNames(int dtId)
	{
		ClearValuesAndFilter();
		MainTable.SetFilter("DtId", dtId);
        if (!GetList(true, false, "", true, "RtId"))
        {
            return "";
        }
        if (MainTable.RecordNum == 0)
        {
            return "";
        }
		return MainTable.LinkFldValue("RtId");
	}
	private CLDBCommon.IESRecordset MakeSqlFilterData_(ESRtTable rttCur, int dataMode, ref int recordCount, ref string recordLimits, ref string orderFldName, string rcIds = "", string rcId = "", int beginNo = 0, int endNo = 0, string conditionStr = "", string columnsXml = "", CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByNone, string keyWords = "")
	{
		string fromClause = String.Format("{0} dt", rttCur.RefName);
		string whereClause = string.Format("{0}.ExcelServerRtId='{1}'", rttCur.RefName, rttCur.RtId);
		if (!string.IsNullOrEmpty(rcId))
		{
			whereClause += string.Format(" and dt.ExcelServerRcId='{0}'", rcId);
		}
		string descFlds = "";
		string prtFld = "";
		bool forPrt = false;
		string condBase = "";
		rttCur.JoinENull("dt", ref prtFld, ref forPrt, ref condBase, st.dbmsType);
		bool joinRepCaseTb = false;
		if (!string.IsNullOrEmpty(columnsXml))
		{
			ConvertXmlToSql_(columnsXml, "rep", condBase, ref whereClause, ref joinRepCaseTb, keyWords);
		}
		if (joinRepCaseTb)
		{
			fromClause += " inner {0} join ES_RepCase rep on {1}.ExcelServerRcId=rep.RcId";
			fromClause = string.Format(fromClause, rttCur.JoinTypeStr, rttCur.RefName);
			whereClause += " and rep.State=1";
		}
		if (!string.IsNullOrEmpty(orderFldName))
		{
			// the client asked to order the data
			descFlds = SqlHelper.AddSquareBrackets(orderFldName,m_oDba.DBMSType);
			descFlds += ordType == CESEnum_OrdType.eOrderByAsc?" asc" :" desc";
		}
		if (!string.IsNullOrEmpty(conditionStr))
		{
			CESType_DataFilterCond cond = rttCur.GetConfigFilter(conditionStr);
			string filterClause = RulePubFunc.Filter2WhereClause(m_oDba, cond);
			if(!string.IsNullOrEmpty(filterClause))
			{
                Pubfunc.f_appItemToList(filterClause, ref whereClause, " and ");
			}
		}
        return null;
	}
	/// <summary>
	/// Turns an XML column spec into a select list and may extend the where clause. Each child
	/// element gives an output name (fldName attribute) and a source (inner text). A source of
	/// "datatable" appends orderField to the list; any other source is read from the rep table
	/// alias and sets joinRepCaseTb. With keyWords, rcdesc and widesc sources add numbered
	/// like-conditions joined by " or ", and the group is appended to the where clause with " and
	/// ".
	/// </summary>
	private string ConvertXmlToSql_(string xml, string tabName, string orderField, ref string whereClause, ref bool joinRepCaseTb, string keyWords = "")
	{
		System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
		doc.LoadXml(xml);
		System.Xml.XmlElement root = doc.DocumentElement;
		string fldName = "";
		string fld = "";
		string fldList = "";
		string fldType = "";
		string str1 = "";
		CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
		int index1 = -1;
		// orderField is lower-cased once and each fldName is lower-cased before the membership
		// test, so the match ignores case.
		orderField = orderField.ToLower();
		foreach (System.Xml.XmlElement node in root.ChildNodes)
		{
			fldName = node.GetAttribute("fldName");
			// Names that appear in orderField get the "ExcelServer_" prefix as their output alias,
			// so they do not share a name with the orderField columns.
			if (Pubfunc.f_itemExists(fldName.ToLower(), orderField))
			{
				fldName = "ExcelServer_" + fldName;
			}
			fldType = node.InnerText;
			if (fldType.ToLower() == "datatable")
			{
				Pubfunc.f_appItemToList(orderField, ref fldList);
			}
			else
			{
				joinRepCaseTb = true;
				switch (fldType.ToLower())
				{
					case "lockstate":
						// Lock states 0 and anything unlisted give an empty string, 1 and 2 give
						// message 23804, and 3 and 4 give message 23805.
						fld = "(case {0}.lockstate when 0 then N'' when 1 then N'{1}' when 2 then N'{1}' when 3 then N'{2}' when 4 then N'{2}' else N'' end)";
						// The N'' Unicode literal prefix is SQL Server syntax, so it is stripped
						// for every other DBMS type.
						if (st.dbmsType != CLDBCommon.DBMSTypes.MSSQL)
						{
							fld = fld.Replace("N'", "'");
						}
						fld = string.Format(fld, tabName, GetErrMsg(23804), GetErrMsg(23805));
						break;
					case "crebyname":
						// When RtnBy is non-zero the RtnByName value is shown instead of the
						// creator name; credate below does the same with RtnTime.
						fld = "(case when {0}.RtnBy<>0 then {0}.RtnByName else {0}.creByName end)";
						fld = string.Format(fld, tabName);
						break;
					case "credate":
						fld = "(case when {0}.RtnBy<>0 then {0}.RtnTime else {0}.CreDate end)";
						fld = string.Format(fld, tabName);
						break;
					case "widesc":
						// SQL Server concatenates with +, other types use CONCAT. Either way the
						// state-1 label is put in front of wiDesc.
						if (st.dbmsType == CLDBCommon.DBMSTypes.MSSQL)
						{
                            fld = "(case {0}.state1 when 2 then N'{1}' when 1 then N'{2}' else N'' end) +{0}.wiDesc";
                        }
						else
						{
                            fld = "CONCAT((case {0}.state1 when 2 then '{1}' when 1 then '{2}' else '' end),{0}.wiDesc)";
                        }
						fld = string.Format(fld, tabName, GetErrMsg(23806), GetErrMsg(23807));
						break;
					default:
						fld = tabName + "." + fldType;
						break;
				}
				Pubfunc.f_appItemToList(fld + " as " + SqlHelper.AddSquareBrackets(fldName, st.dbmsType), ref fldList);

				if (!string.IsNullOrEmpty(keyWords))
				{
					if (fldType.ToLower() == "rcdesc" || fldType.ToLower() == "widesc")
					{
						index1 = index1 + 1;
						// Each keyword-searchable column gets its own numbered placeholder, so two
						// columns produce <@cond_0> and <@cond_1>, and the conditions are or-ed
						// together.
						Pubfunc.f_appItemToList(string.Format("{0}.{1} like <@cond_{2}> ESCAPE '''' ", tabName, fldType, index1), ref str1, " or ");
					}
				}
			}
		}
		if (!string.IsNullOrEmpty(keyWords))
		{
			// The collected conditions go through SqlHelper.MakeSql for the current DBMS and are
			// wrapped in parentheses so the " or " group stays intact when appended with " and ".
			str1 = "(" + SqlHelper.MakeSql(str1, parameters, st.dbmsType, "", false, false) + ")";
			Pubfunc.f_appItemToList(str1, ref whereClause, " and ");
		}
		return fldList;
	}
	/// <summary>
	/// Deletes stored case rows from the table's RefName, restricted to the listed ExcelServerRcId
	/// values when rcIds is given. With ifWf, the same parameters are also applied to the "_wi"
	/// twin of the table name. When rcIds is empty no column condition is placed in parameters.
	/// </summary>
	internal void CleanCaseData(ESRtTable x, CLDBCommon.IDBAccessor dba, string rcIds = "", bool ifWf = false)
	{
		string sql = x.RefName;
		CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
		if (!string.IsNullOrEmpty(rcIds))
		{
			DBHelper.SetCol(ref parameters, "ExcelServerRcId", rcIds);
		}
		dba.DeleteTable(sql, parameters,null, null, x.SupportTrans);
		if (!ifWf)
		{
			return;
		}
		sql = x.Name + "_wi";
		dba.DeleteTable(SqlHelper.AddSquareBrackets(sql,dba.DBMSType), parameters, null,null,null);
	}
	/// <summary>
	/// Saves all fields of a stored table, or only fields not yet in the database when newOnly is
	/// set, in one transaction. The primary key is dropped before field saves and recreated
	/// afterwards when PkChanged reports a new key list, named "pk_" + DtId. After commit, a new
	/// field triggers SetupTrackTable so rule delete specs see the change.
	/// </summary>
	public bool UpdateFlds(ref ESRtTable x, bool newOnly = false, CLDBCommon.IDBAccessor dba = null, bool baseNoChg=false)
	{
		bool inTrans = false;
		try
		{
            x.DBMSType2 = m_oDba.DBMSType;
            // New fields receive their Id, RttId, DtId and RtId before anything is saved.
            AssignSysData(ref x);
			BeginTrans(ref inTrans);
			string pkl = "";
			bool definePK = x.PkChanged(ref pkl);
			// The old key is dropped first so that changing column types or key membership during
			// the saves does not run into the existing constraint.
			if (definePK)
			{
				DBHelper.DropPk(m_oDba, x.Name);
			}
			// Update fields
			ESRtField fld = null;
			for (int i = 0; i <= x.Fields.Count - 1; i++)
			{
				fld = x.Fields[i];
				if (newOnly && fld.ExistsInDB)
				{

				}
				else
				{
					if (fld.IsVirtual)
					{
						// A field that has just become virtual has no column to sort or group on.
						// Its order and group settings are cleared in the object and written to
						// those four columns first.
						if (fld.IsVirtual_0 != fld.IsVirtual && (fld.OrdType != CESEnum_OrdType.eOrderByNone || !string.IsNullOrEmpty(fld.GrpSortFlds)))
						{
							// virtual changed, so ordno and grporder should be removed also
							fld.OrdNo = 0;
							fld.OrdType = CESEnum_OrdType.eOrderByNone;
							fld.GrpNo = 0;
							fld.GrpSortFlds = "";
							rtFieldRepo.UpdateFields(fld, "OrdNo,OrdType,GrpNo,GrpSortFlds");
						}
					}
					// baseNoChg and x.Created are passed through to the field repository
					// unchanged.
					if (!rtFieldRepo.Save(ref fld,baseNoChg,x.Created))
					{
						SetErr(rtFieldRepo.ErrInfo);
						return false;
					}
                }
			}
			// The new key is built only when a non-empty column list came back; an empty list
			// leaves the table without a primary key.
			if (definePK && !string.IsNullOrEmpty(pkl))
			{
				DBHelper.CreatePk(m_oDba, x.Name, "pk_" + x.DtId.ToString(), pkl);
			}
			bool createTrackTable = false;
			foreach (ESRtField fld2 in x.Fields)
			{
				// AssignSysData has already given new fields a non-zero Id, so the Id_0 snapshot
				// is what still marks them as new.
				if (fld2.Id_0 == 0) // new field
				{
					createTrackTable = true;
				}
			}
			bool res = CommitTrans(ref inTrans);
			if (res)
			{
				// Runs after commit and on its own connection (see SetupTrackTable), so its work
				// is not part of the transaction above.
				if (createTrackTable)
				{
					SetupTrackTable(x.DtId.ToString());
				}
			}
			return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.UpdateFlds: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Follows the same steps as UpdateFlds: assign ids, drop and rebuild a changed key, save
	/// fields, reset order and group data for newly virtual fields, and refresh track data after
	/// commit. The only difference is that DBMSType2 is not set from the accessor.
	/// </summary>
	public bool UpdateAttchFlds(ref ESRtTable x, bool newOnly = false, CLDBCommon.IDBAccessor dba = null, bool baseNoChg = false)
	{
		bool inTrans = false;
		try
		{
			AssignSysData(ref x);
			BeginTrans(ref inTrans);
			string pkl = "";
			bool definePK = x.PkChanged(ref pkl);
			if (definePK)
			{
				DBHelper.DropPk(m_oDba, x.Name);
			}
			// Update fields
			ESRtField fld = null;
			for (int i = 0; i <= x.Fields.Count - 1; i++)
			{
				fld = x.Fields[i];
				if (newOnly && fld.ExistsInDB)
				{

				}
				else
				{
					if (fld.IsVirtual)
					{
						if (fld.IsVirtual_0 != fld.IsVirtual && (fld.OrdType != CESEnum_OrdType.eOrderByNone || !string.IsNullOrEmpty(fld.GrpSortFlds)))
						{
							// virtual changed, so ordno and grporder should be removed also
							fld.OrdNo = 0;
							fld.OrdType = CESEnum_OrdType.eOrderByNone;
							fld.GrpNo = 0;
							fld.GrpSortFlds = "";
							rtFieldRepo.UpdateFields(fld, "OrdNo,OrdType,GrpNo,GrpSortFlds");
						}
					}
					if (!rtFieldRepo.Save(ref fld, baseNoChg, x.Created))
					{
						SetErr(rtFieldRepo.ErrInfo);
						return false;
					}
				}
			}
			if (definePK && !string.IsNullOrEmpty(pkl))
			{
				DBHelper.CreatePk(m_oDba, x.Name, "pk_" + x.DtId.ToString(), pkl);
			}
			bool createTrackTable = false;
			foreach (ESRtField fld2 in x.Fields)
			{
				if (fld2.Id_0 == 0) // new field
				{
					createTrackTable = true;
				}
			}
			bool res = CommitTrans(ref inTrans);
			if (res)
			{
				if (createTrackTable)
				{
					SetupTrackTable(x.DtId.ToString());
				}
			}
			return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.UpdateFlds: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Points a table definition at an existing data table instead of creating one. A missing RttId
	/// is allocated, and a missing DtId is taken from dtId. isNew is only true when both ids were
	/// zero on entry. In that case the definition row is inserted without a data-table row, and a
	/// "_wi" table is built when the RtId has workflow rows. Fields are then saved with baseNoChg
	/// true and the created flag false.
	/// </summary>
	public bool MapToTable(ref ESRtTable x,int dtId)
	{
		bool inTrans = false;
		try
		{
            x.DBMSType2 = m_oDba.DBMSType;
            // Computed before the ids are filled in below; afterwards both would be non-zero.
            bool isNew = (x.DtId == 0 && x.Id == 0);
			if (x.Id == 0)
			{
				x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRttId);
			}
			if (x.DtId == 0)
			{
				x.DtId = dtId;
			}
			ClearValues();
			SetBO_(x);
			BeginTrans(ref inTrans);
			// For an existing definition only the field saves below run. The row values set by
			// SetBO_ are not written back.
			if (isNew)
			{
				if (!Add(false, "",true))
				{
					return false;
				}
				// create table
				bool hasCanBeModifiedTasks = HasCanBeModifiedTasks_(x);
				if (hasCanBeModifiedTasks)
				{
					BOTable tb = GetTable_(x, "_wi");
					tb.JoinTrans(m_oDba);
					if (!tb.Create(false, -1))
					{
						SetErr(tb.ErrInfo);

						return false;
					}
				}
			}
			AssignSysData(ref x);
			// Update fields
			ESRtField fld = null;
			for (int i = 0; i <= x.Fields.Count - 1; i++)
			{
				fld = x.Fields[i];
				if (!rtFieldRepo.Save(ref fld, true, false))
				{
					SetErr(rtFieldRepo.ErrInfo);

					return false;
				}
			}
			bool res = CommitTrans(ref inTrans);
            if (res)
            {
                x.RefreshByDB_();
            }
            return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.Add: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Removes the listed field ids of this RtId from the workflow log-field settings, inside this
	/// repository's transaction.
	/// </summary>
	private void DeleteWEfldLog_(string rtId, string rtfIds)
	{
		MbFuncInfoRepository wefLog = new MbFuncInfoRepository(st);
		wefLog.JoinTrans(m_oDba);
		wefLog.DeleteFlds(rtId, rtfIds);
	}
	/// <summary>
	/// Removes attached-field bindings to the listed field ids, inside this repository's
	/// transaction.
	/// </summary>
	private void DeleteWaFldRt_(string rtId, string rtfIds)
	{
		ESAttchFieldRepo wfRt = new ESAttchFieldRepo();
		wfRt.JoinTrans(m_oDba);
		wfRt.DeleteBindFlds(rtId, rtfIds);
	}
	/// <summary>
	/// Deletes the listed field ids of a table and cleans up workflow log and attachment bindings
	/// to them, all in one transaction. Ids not found on x are left out of the delete set, though
	/// the full list still goes to the two cleanup helpers. After commit, the in-memory fields and
	/// bound attached fields are removed using the id list the field repository reports back, and
	/// track data is refreshed. An empty rtfIds returns true at once.
	/// </summary>
	public bool DeleteFlds(ref ESRtTable x, string rtfIds)
	{
		bool inTrans = false;
		try
		{
			if (string.IsNullOrEmpty(rtfIds))
			{
				return true;
			}
			string[] rtfIdArr = rtfIds.Split(',');
			int id = 0;
			ESRtField fld = null;
			ESRtFields flds = new ESRtFields();
			for (int i = 0; i <= rtfIdArr.Length - 1; i++)
			{
				id = int.Parse(rtfIdArr[i]);
				fld = x.Fields.ItemById(id);
				if (fld != null)
				{
					flds.Add(fld.Name, fld, fld.Id);
				}
			}
			string rtfIds0 = "";
			BeginTrans(ref inTrans);
			// Delete the log field in wf
			DeleteWEfldLog_(x.RtId, rtfIds);
			DeleteWaFldRt_(x.RtId, rtfIds);
			// The third argument is true for tables that are not on the local data source. rtfIds0
			// receives the ids that were actually deleted.
			bool res = rtFieldRepo.DeleteFields(flds, ref rtfIds0, !(x.DsId == 0));
			if (!res)
			{
				// The rollback happens before the throw, so the catch below only records the
				// message and returns false.
				RollbackTrans(ref inTrans);
				ThrowError(rtFieldRepo.ErrInfo);
			}
			res = CommitTrans(ref inTrans);
			if (res)
			{
				// The in-memory cleanup uses rtfIds0, the repository's own report, rather than the
				// caller's list.
				rtfIdArr = rtfIds0.Split(',');
				for (int i = 0; i <= rtfIdArr.Length - 1; i++)
				{
					id = int.Parse(rtfIdArr[i]);
					x.Fields.RemoveById(id);
					ESAttchField wfRtFld = x.AttchFields.FirstOrDefault(b => b.BindRtfId == id);
					if (wfRtFld != null)
					{
						x.AttchFields.Remove(wfRtFld);
					}
				}
				SetupTrackTable(x.DtId.ToString());
			}
			return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.DeleteFlds: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Finds rules whose expressions refer to data table dtId. When there are any, it refreshes the
	/// stored specs of both delete-case and delete-detail rule repositories for those rule ids. It
	/// connects through m_oConnState rather than joining this repository's transaction, and the
	/// callers in this class only invoke it after their commit succeeded. Errors are thrown.
	/// </summary>
	private void SetupTrackTable(string dtId)
	{
		ESDataRef cercdr = new ESDataRef();
		cercdr.Connect(m_oConnState);
		ESDataRefList actTables = cercdr._GetRefList(Enum_DataRef_RefType.eRefInRuleExp, dtId, "", "", "");
		if (actTables == null)
		{
			ThrowError(cercdr.ErrInfo);
		}
		if (actTables.Count == 0)
		{
			return;
		}
		// The reference ids are joined into a comma list so each repository is refreshed once for
		// all affected rules.
		string actIds = "";
		foreach (ESDataRefItem actData in actTables)
		{
			Pubfunc.f_appItemToList(actData.RefId, ref actIds, ",");
		}
		cRuleDelCaseRepo actRepo = new cRuleDelCaseRepo();
		actRepo.Connect(m_oConnState);
		if (!actRepo.RefreshSpec_(actIds, "", ""))
		{
			ThrowError(actRepo.ErrInfo);
		}
		cRuleDelDetailRepo ardRepo = new cRuleDelDetailRepo();
		ardRepo.Connect(m_oConnState);
		if (!ardRepo.RefreshSpec_(actIds, "", ""))
		{
			ThrowError(ardRepo.ErrInfo);
		}
	}
	/// <summary>
	/// Public delete. It first refuses, with error 24103, when other objects still refer to this
	/// table definition, then deletes by id.
	/// </summary>
	public bool Delete(ESRtTable x)
	{
		ESDataRef cercdr = new ESDataRef();
		cercdr.JoinTrans(m_oDba);
		if (!cercdr.CanDelete_(ESCore3.Enum_DataRef_ObjType.eObjIsRT, x.Id.ToString(), true, false))
		{
			SetErr(24103, new string[]{ x.Name });
			return false;
		}
		return Delete(x.Id, x.DtId, x.Name, x.DsId);
	}
	/// <summary>
	/// Deletes the definition row (field rows follow through the cascade declared in Init_). When
	/// no rule still refers to the table and its data source is local (dsId 0), it also deletes the
	/// data-table definition and drops the physical tables. Otherwise the data table and its tables
	/// are kept.
	/// </summary>
	internal bool Delete(int rttId, int dtId, string dtName, int dsId = 0)
	{
		bool inTrans = false;
		try
		{
			// Only the filter is cleared; the RttId filter set next selects the row the base
			// Delete removes.
			ClearFilter();
			MainTable.SetFilter("RttId", rttId);
			BeginTrans(ref inTrans);
			if (!Delete(true, false, true))
			{
				return false;
			}
			string usedInRules = "";
			bool usedInRule = RfTabUsedInRules_(rttId, ref usedInRules);
            if (!usedInRule && dsId == 0)
            {
                ESDBTableRepo dbTable = new ESDBTableRepo();
                dbTable.JoinTrans(m_oDba);
                if (!dbTable.Delete(dtId))
                {
                    SetErr(dbTable.ErrInfo);
                    return false;
                }
                DropTables_(dtName);
            }
            bool res = CommitTrans(ref inTrans);
			return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.Delete: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Deletes every table definition of one RtId through Delete, inside one outer transaction. The
	/// list of RttId, DtId, DtName and DsId is read before the transaction starts. A failure on any
	/// table returns false before CommitTrans is reached.
	/// </summary>
	internal bool DeleteAll_(string rtId)
	{
		// delete both real data table and track table data
		ClearValuesAndFilter();
		MainTable.SetFilter("RtId", rtId);
		if (!MainTable.GetList(false, "RttId,DtId,DtName,DsId"))
		{
			SetErr(MainTable.ErrInfo);
			return false;
		}
		bool inTrans = false;
		try
		{
			BeginTrans(ref inTrans);
			int rttId = 0;
			int dtId = 0;
			int dsId = 0; 
			string dtName = "";
			for (int i = 0; i < MainTable.RecordNum; i++)
			{
				rttId = MainTable.GetFldValue<int>("RttId", i);
				dtId = MainTable.GetFldValue<int>("DtId", i);
				dtName = MainTable.GetFldValue<string>("DtName", i);
				dsId = MainTable.GetFldValue<int>("DsId", i);
				if (!Delete(rttId, dtId, dtName, dsId))
				{
					return false;
				}
			}

			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.DeleteAll_: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Writes the definition row and the data-table row (DtName, State, RealName and UpdTime, keyed
	/// by DtId). When a created, local table's name has changed, it renames the physical table with
	/// its "_wi" and "_bak" companions in the same transaction: Name_0 "Orders" and Name "Orders2"
	/// rename Orders, Orders_wi and Orders_bak.
	/// </summary>
	public bool Update(ref ESRtTable x)
	{
        bool inTrans = false;
		try
		{
			ClearValues();
			SetBO_(x);
			BeginTrans(ref inTrans);
			if (!Update(true, "",false,""))
			{
				return false;
			}
			BOTable tab = SubTable("ES_DataTable");
			// Failure here returns false without setting an error of its own.
			if (!tab.Update2DB(-1, "DtId","DtName,State,RealName,UpdTime"))
			{
				return false;
			}
			// rename
            if (x.DsId == 0 && x.Name != x.Name_0 && x.Created)
            {
                DBHelper.RenameTable(m_oDba, x.Name_0, x.Name);
                DBHelper.RenameTable(m_oDba, x.Name_0 + "_wi", x.Name + "_wi");
                DBHelper.RenameTable(m_oDba, x.Name_0 + "_bak", x.Name + "_bak");
            }
            bool res = CommitTrans(ref inTrans);
			return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.Update: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Replaces the sort settings of a table. ordDesc is a comma list of field ids; a ':' after an
	/// id means descending, no colon means ascending. Negative ids -1, -2 and -3 stand for system
	/// sort keys, saved into SysFldOrd as "position:ordType:key". For example "12,15:,-1" gives
	/// field 12 OrdNo 1 ascending, field 15 OrdNo 2 descending, and SysFldOrd
	/// "3:&lt;asc&gt;:fillDate". Every field is reset first, so fields not listed lose their
	/// ordering.
	/// </summary>
	public bool UpdateOrd(ESRtTable t, string ordDesc)
	{
		bool inTrans = false;
		try
		{
			string sysOrd = "";
			foreach (ESRtField fld in t.Fields)
			{
				fld.OrdNo = 0;
				fld.OrdType = CESEnum_OrdType.eOrderByNone;
			}
			if (!string.IsNullOrEmpty(ordDesc))
			{
				string[] ordDescArr = ordDesc.Split(',');
				string fldId = "";
				CESEnum_OrdType ordType0 = CESEnum_OrdType.eOrderByNone;
				int i1 = 0;
				ESRtField fld = null;
				for (int i = 0; i <= ordDescArr.Length - 1; i++)
				{
					// Only the presence of ':' matters; anything after it is ignored, and the id
					// is the text before it.
					i1 = ordDescArr[i].IndexOf(':');
					if (i1 >= 0)
					{
						fldId = ordDescArr[i].Substring(0, i1);
						ordType0 = CESEnum_OrdType.eOrderByDesc;
					}
					else
					{
						fldId = ordDescArr[i];
						ordType0 = CESEnum_OrdType.eOrderByAsc;
					}
					if (int.Parse(fldId) < 0)
					{
						// Negative ids other than -1, -2 and -3 match no case and are skipped
						// without taking an order position.
						switch (int.Parse(fldId))
						{
							case -1:
								// DateOfFill
								Pubfunc.f_appItemToList((i + 1) + ":" + (int)ordType0 + ":fillDate", ref sysOrd);
								break;
							case -2:
								// LastDateOfFill
								Pubfunc.f_appItemToList((i + 1) + ":" + (int)ordType0 + ":lstFillDate", ref sysOrd);
								break;
							case -3:
								// lastPrintTime
								Pubfunc.f_appItemToList((i + 1) + ":" + (int)ordType0 + ":printTime", ref sysOrd);
								break;
						}
						continue;
					}
					fld = t.Fields.ItemById(int.Parse(fldId));
					fld.OrdNo = i + 1;
					fld.OrdType = ordType0;
				}
			}
			BeginTrans(ref inTrans);
			// Both the field order columns and the SysFldOrd column are written inside one
			// transaction.
			rtFieldRepo.UpdateFields(t.Fields, "OrdNo,OrdType");
			MainTable.ClearValuesAndFilter();
			MainTable.SetFilter("RttId", t.Id);
			// RttId is passed as both new and old value so Update2DB, limited to SysFldOrd,
			// targets this table's row.
			MainTable.SetFldValue("RttId", t.Id, t.Id, 0, null, Enum_FldValueState.normal, true, false);
			MainTable.SetFldValue("SysFldOrd", sysOrd);
			if (!MainTable.Update2DB(-1, "RttId", "SysFldOrd"))
			{
				SetErr(MainTable.ErrInfo);
				return false;
			}
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.UpdateOrd: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Replaces the grouping of a table. grpDesc is a comma list of "fieldId:sortFields" entries;
	/// list position gives GrpNo, and the text after the colon becomes GrpSortFlds. For example
	/// "7:s1,9:" gives field 7 GrpNo 1 with "s1" and field 9 GrpNo 2 with "". Each entry needs a
	/// colon: IndexOf returns -1 otherwise, Substring throws, and the catch returns false. HasGrp
	/// on the definition row is 1 whenever grpDesc is non-empty.
	/// </summary>
	public bool UpdateGrp(ESRtTable t, string grpDesc)
	{
		bool inTrans = false;
		try
		{
			// All grouping is cleared first, so fields missing from grpDesc end up ungrouped.
			foreach (ESRtField fld in t.Fields)
			{
				fld.GrpNo = 0;
				fld.GrpOrdType = CESEnum_OrdType.eOrderByNone;
				fld.GrpSortFlds = "";
			}
			bool hasGrp = false;
			if (!string.IsNullOrEmpty(grpDesc))
			{
				hasGrp=true;
				string[] grpDescArry = grpDesc.Split(',');
				string fldId = "";
				int i1 = 0;
				ESRtField fld = null;
				for (int i = 0; i <= grpDescArry.Length - 1; i++)
				{
					i1 = grpDescArry[i].IndexOf(':');
					fldId = grpDescArry[i].Substring(0, i1);
					fld = t.Fields.ItemById(int.Parse(fldId));
					fld.GrpNo = i + 1;
					fld.GrpOrdType = CESEnum_OrdType.eOrderByNone;
					fld.GrpSortFlds = grpDescArry[i].Substring(i1 + 1);
				}

			}
			BeginTrans(ref inTrans);
			ClearValues();
			MainTable.SetFldValue("RttId", t.Id, t.Id, 0, null, Enum_FldValueState.normal, true, false);
			MainTable.SetFldValue("HasGrp", hasGrp ? 1 : 0);
			MainTable.Update2DB(-1, "", "HasGrp");
			rtFieldRepo.UpdateFields(t.Fields, "GrpNo,GrpOrdType,GrpSortFlds");
			// refresh related table
			UpdateHasGrpInTmpTable_(t.RtId);
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.UpdateGrp: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Sets ES_Tmp.HasGrp for one RtId to the HasGrp value of its first created, visible table in
	/// Num, Style, RttId order, or 0 when none qualifies. MYOL uses "limit 1", SQL Server uses its
	/// update-from form with isNull and getdate(), and other types use "top 1" with COALESCE and
	/// now(). The single "?" is bound to rtId.
	/// </summary>
	private void UpdateHasGrpInTmpTable_(string rtId)
	{
		string SQL = "";
		if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.MYOL)
		{
			SQL = "update ES_Tmp a set a.HasGrp = COALESCE((select b.HasGrp from ES_Rtts b,ES_Datatable c where b.RtId = a.RtId and c.DtId = b.DtId and c.State = 1 and b.IfHidden = 0 order by b.Num,b.Style,b.RttId limit 1),0 ),UpdTime=now() where a.RtId = ?";
		}
		else if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSSQL)
		{
			SQL = "update ES_Tmp a set a.HasGrp = COALESCE((select top 1 b.HasGrp from ES_Rtts b,ES_Datatable c where b.RtId = a.RtId and c.DtId = b.DtId and c.State = 1 and b.IfHidden = 0 order by b.Num,b.Style,b.RttId),0 ),UpdTime=now() where a.RtId = ?";
		}
		else
		{
			SQL = "update a set a.HasGrp = isNull((select top 1 b.HasGrp from ES_Rtts b,ES_Datatable c where b.RtId = a.RtId and c.DtId = b.DtId and c.State = 1 and b.IfHidden = 0 order by b.Num,b.Style,b.RttId),0 ),UpdTime=getdate() from ES_Tmp a where a.RtId = ?";
		}
		CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
		parameters.SetText(0,"rtId",rtId);
		m_oDba.ExecSql(ref SQL, parameters);
	}
	/// <summary>
	/// Applies sheet and cell-range changes from the designer. sheetIds is "rttId:sheetId,...";
	/// rngDescs is "rtfId:range,...". Sheet ids are written to both ES_Rtts and ES_Rtfs, and ranges
	/// are parsed into bounds and written to ES_Rtfs. errRttNames receives human-readable change
	/// messages (23814 for sheets, 23811 for ranges). Returns true when both lists are empty.
	/// </summary>
	internal bool RefreshDtRng_(ref string errRttNames, string sheetIds, string rngDescs, string rtId)
	{
		if (string.IsNullOrEmpty(sheetIds) && string.IsNullOrEmpty(rngDescs))
		{
			return true;
		}
		bool inTrans = false;
		try
		{
			// update ES_Rtfs
            ESRtTables rtts = GetAll(rtId, true, false, false, false);
			string rttNames = "";
			string RtfIdsChanged = "";
			string rtfIds = "";
			Dictionary<int, int> idSheetIdMap = new Dictionary<int, int>();
			string[] fs1;
			int idx = 0;
			string fldName = "";
			BOTable rtfTb = SubTable("ES_Rtfs");
			fs1 = sheetIds.Split(',');
			int id = 0;
			int sheetId0 = 0;
			BeginTrans(ref inTrans);
			MainTable.ClearValues();
			rtfTb.ClearValues();
			for (int i = 0; i <= fs1.Length - 1; i++)
			{
				fldName = fs1[i];
				// Empty entries, such as those from a trailing comma, are skipped.
				if (fldName != "")
				{
					// save new mapping of rttId and sheetId
					idx = fldName.IndexOf(':');
					// Text before ':' is the table id and text after it the sheet id, so "5:2"
					// maps RttId 5 to sheet 2. A later entry for the same id replaces the earlier
					// one in the map.
					id = int.Parse(fldName.Substring(0, idx));
					sheetId0 = int.Parse(fldName.Substring(idx + 1));
					ESRtTable rtt = rtts.ItemById(id);
					if (rtt != null)
					{
						if (!idSheetIdMap.ContainsKey(id))
						{
							idSheetIdMap.Add(id, sheetId0);
						}
						else
						{
							idSheetIdMap[id] = sheetId0;
						}
					}
					MainTable.SetFldValue("RttId", id, id, i);
					MainTable.SetFldValue("SheetId", sheetId0,i);
					rtfTb.SetFldValue("RttId", id,id, i);
					rtfTb.SetFldValue("SheetId", sheetId0, i);
				}
			}
			if (!MainTable.Update2DB(-1, "", "SheetId"))
			{
				ThrowError(MainTable.ErrInfo);
			}
			// The field rows are updated by RttId, so every field of a table moves to the table's
			// new sheet.
			if (!rtfTb.Update2DB(-1, "RttId", "SheetId"))
			{
				ThrowError(rtfTb.ErrInfo);
			}
			foreach (ESRtTable rtt in rtts)
			{
				// A message is produced only for tables whose stored SheetId differs from the new
				// one.
				if (idSheetIdMap.ContainsKey(rtt.Id) && rtt.SheetId != idSheetIdMap[rtt.Id])
				{
					Pubfunc.f_appItemToList(GetErrMsg(23814, rtt.Name, rtt.SheetId.ToString(), idSheetIdMap[rtt.Id].ToString()), ref rttNames, ",\n");
				}
			}
			int Rf = 0;
			int Cf = 0;
			int Rt = 0;
			int Ct = 0;
			ESRtField fld0 = null;
			string oldRegion = "";
			fs1 = rngDescs.Split(',');
			rtfTb.ClearValues();
			for (int i = 0; i <= fs1.Length - 1; i++)
			{
				fldName = fs1[i];
				if (fldName != "")
				{
					idx = fldName.IndexOf(':');
					id = int.Parse(fldName.Substring(0, idx));
					fldName = fldName.Substring(idx + 1);
					// rngBound turns the range text into the four bounds Rf, Cf, Rt, Ct. Text it
					// cannot parse raises ESCustomedException with its message, which the first
					// catch stores.
					if (!xlFunc.rngBound(fldName, ref Rf, ref Cf, ref Rt, ref Ct))
					{
						throw new ESCustomedException(xlFunc.errMsg);
					}
					rtfTb.SetFldValue("RtfId", id, id, i);
					rtfTb.SetFldValue("DataRng", fldName, i);
					rtfTb.SetFldValue("Rf", Rf, i);
					rtfTb.SetFldValue("Cf", Cf, i);
					rtfTb.SetFldValue("Rt", Rt, i);
					rtfTb.SetFldValue("Ct", Ct, i);
					// rtId is set with an old value so the later Update2DB can match rows on both
					// rtid and rtfid.
					rtfTb.SetFldValue("rtId", rtId, rtId, i);
					Pubfunc.f_appItemToList(id.ToString(),ref rtfIds);
					fld0 = rtts.FindFld(id);
					if (fld0 != null)
					{
						oldRegion = fld0.DataRng;
						// An ordinal comparison means any change of case in the range text also
						// counts as a change.
						if (string.CompareOrdinal(oldRegion,fldName) != 0)
						{
							// update mirror
							fld0.Rf = Rf;
							fld0.Cf = Cf;
							fld0.Rt = Rt;
							fld0.Ct = Ct;
							fld0.DataRng = fldName;
							Pubfunc.f_appItemToList(GetErrMsg(23811, fld0.Name, oldRegion, fldName), ref rttNames, ",\n");
							Pubfunc.f_appItemToList(fld0.Name,ref RtfIdsChanged);
						}
					}
				}
			}			
			// deleted fields
			foreach (ESRtTable rtt in rtts)
			{
				foreach (ESRtField fld in rtt.Fields)
				{
					if (!Pubfunc.f_itemExists(fld.Id.ToString(), rtfIds))
					{
						Pubfunc.f_appItemToList(fld.Name, ref RtfIdsChanged);
					}
				}
			}
            // Each table is validated with the new bounds already in the mirror. On the first
            // failing table, errRttNames gets message 23812 with the changed field names and the
            // error text, and the method returns true before the range update and before
            // CommitTrans, leaving EndTrans to close the transaction.
            for (int i = 0; i <= rtts.Count - 1; i++)
            {
                if (!ValidFldsRng(rtts.Item(i)))
                {
                    errRttNames = GetErrMsg(23812, RtfIdsChanged, ErrDescription);
					return true;
                }
            }
            // Reached only when every table passed, so the collected change messages become the
            // output.
            errRttNames = rttNames;
            if (!rtfTb.Update2DB(-1, "rtid,rtfid", "DataRng,Rf,Cf,Rt,Ct"))
			{
				ThrowError(rtfTb.ErrInfo);
			}
			bool res = CommitTrans(ref inTrans);
			return res;
		}
		catch (ESCustomedException ex)
		{
			SetErr(ex);

			return false;
		}
		catch (Exception ex)
		{
			SetErr("Error in RtTable.RefreshDtRng_: " + ex.Message);

			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Checks that the field ranges of one table fit its layout. Cross tables are checked in all
	/// three orientations (0, 1, 2) and stop at the first failure; other styles make one call with
	/// orientation 0, which ValidRng routes by style. Simple tables always pass. The reason for a
	/// failure is left in m_err.
	/// </summary>
	public bool ValidFldsRng(ESRtTable t)
	{
		bool res = true;
		if (t.Style == CESEnum_TabStyle.cross)
		{
			if (!ValidRng(t, 0))
			{
				return false;
			}
			if (!ValidRng(t, 1))
			{
				return false;
			}
			if (!ValidRng(t, 2))
			{
				return false;
			}
		}
		else
		{
			res = ValidRng(t,0);
		}
		return res;
	}
	/// <summary>
	/// Validates field bounds for one orientation. Row orientation (byRow, or cross with 1): every
	/// row-head field must span more than one row, share Rf and Rt with the first one, and not
	/// overlap any earlier one, or the data field, in columns. Column orientation is the same with
	/// rows and columns swapped. For cross tables fields are sorted by HeadMark: 0 data, 1 row
	/// heads, 2 column heads.
	/// </summary>
	private bool ValidRng(ESRtTable t, int orientation = 0)
	{
		if (t.Style == CESEnum_TabStyle.simple)
		{
			return true;
		}
		int i = 0;
		int fldsCount = t.Fields.Count;
		int j = 0;
		ESRtField fldData = null;
		ESRtField fldFR0 = null;
		ESRtField fldFC0 = null;
		ESRtField fld2 = null;
		ESRtField fld = null;
		List<int> arrNR = new List<int>();
		List<int> arrNC = new List<int>();
		if (t.Style == CESEnum_TabStyle.cross)
		{
			i = 0;
			for (; i <= fldsCount - 1; i++)
			{
				if (t.Fields.Item(i).HeadMark == 0)
				{
					fldData = t.Fields.Item(i);
				}
				else if (t.Fields.Item(i).HeadMark == 1)
				{
					if (fldFR0 == null)
					{
						fldFR0 = t.Fields.Item(i);
					}
					arrNR.Add(i);
				}
				else if (t.Fields.Item(i).HeadMark == 2)
				{
					if (fldFC0 == null)
					{
						fldFC0 = t.Fields.Item(i);
					}
					arrNC.Add(i);
				}
			}
		}
		else if (t.Style == CESEnum_TabStyle.byRow)
		{
			// For byRow and byCol tables the first field is the reference all others are compared
			// to.
			fldFR0 = t.Fields.Item(0);
		}
		else if (t.Style == CESEnum_TabStyle.byCol)
		{
			fldFC0 = t.Fields.Item(0);
		}
		if (t.Style == CESEnum_TabStyle.cross & orientation == 0)
		{
			if (fldData.Rf != fldFR0.Rf | fldData.Rt != fldFR0.Rt)
			{
				m_err.SetError(-35769, GetErrMsg(35769, fldData.Name, fldFR0.Name), "", CESEnum_ErrType.Customed);
			}
			if (fldData.Cf != fldFC0.Cf | fldData.Ct != fldFC0.Ct)
			{
				m_err.SetError(-35770, GetErrMsg(35770, fldData.Name, fldFC0.Name), "", CESEnum_ErrType.Customed);
			}
			return true;
		}
		if (t.Style == CESEnum_TabStyle.byRow | orientation == 1)
		{
			if (t.Style == CESEnum_TabStyle.cross)
			{
				fldsCount = arrNR.Count;
			}
			// i counts from 1 so that Item(i - 1) and arrNR[i - 1] are zero-based, and the inner
			// loop compares field i only with the fields before it.
			i = 1;
			for (; i <= fldsCount; i++)
			{
				if (t.Style == CESEnum_TabStyle.cross)
				{
					fld2 = t.Fields.Item(arrNR[i - 1]);
				}
				else
				{
					fld2 = t.Fields.Item(i - 1);
				}
				if (fld2.Rf == fld2.Rt)
				{
					m_err.SetError(-35771, GetErrMsg(35771, fld2.Name), "", CESEnum_ErrType.Customed);
					return false;
				}
				if (fldFR0.Rf != fld2.Rf | fldFR0.Rt != fld2.Rt)
				{
					m_err.SetError(-35772, GetErrMsg(35772, fldFR0.Name, fld2.Name), "", CESEnum_ErrType.Customed);
					return false;
				}
				if (i > 1)
				{
					j = 1;
					for (; j <= i - 1; j++)
					{
						if (t.Style == CESEnum_TabStyle.cross)
						{
							fld = t.Fields.Item(arrNR[j - 1]);
						}
						else
						{
							fld = t.Fields.Item(j - 1);
						}
						// & binds tighter than |, so this reads (fld left of fld2) or (fld right
						// of fld2). Example: fld columns 1 to 2 and fld2 columns 3 to 3 give 1<3
						// and 2<3, which is disjoint and passes. fld2 columns 2 to 4 fails both
						// sides and sets error 35773.
						if (!(fld.Cf < fld2.Cf & fld.Ct < fld2.Cf | fld.Cf > fld2.Ct & fld.Ct > fld2.Ct))
						{
							m_err.SetError(-35773, GetErrMsg(35773, fld.Name, fld2.Name), "", CESEnum_ErrType.Customed);
							return false;
						}
					}
				}
				if (t.Style == CESEnum_TabStyle.cross)
				{
					// In cross tables the data field must also stay clear of each row-head field's
					// columns.
					fld = fldData;
					if (!(fld.Cf < fld2.Cf & fld.Ct < fld2.Cf | fld.Cf > fld2.Ct & fld.Ct > fld2.Ct))
					{
						m_err.SetError(-35773, GetErrMsg(35773, fld.Name, fld2.Name), "", CESEnum_ErrType.Customed);
						return false;
					}
				}
			}
			return true;
		}
		if (t.Style == CESEnum_TabStyle.byCol | orientation == 2)
		{
			if (t.Style == CESEnum_TabStyle.cross)
			{
				fldsCount = arrNC.Count;
			}
			i = 1;
			for (; i <= fldsCount; i++)
			{
				if (t.Style == CESEnum_TabStyle.cross)
				{
					fld2 = t.Fields.Item(arrNC[i - 1]);
				}
				else
				{
					fld2 = t.Fields.Item(i - 1);
				}
				if (fld2.Cf == fld2.Ct)
				{
					m_err.SetError(-35774, GetErrMsg(35774, fld2.Name), "", CESEnum_ErrType.Customed);
					return false;
				}
				if (fldFC0.Cf != fld2.Cf | fldFC0.Ct != fld2.Ct)
				{
					m_err.SetError(-35775, GetErrMsg(35775, fldFC0.Name, fld2.Name), "", CESEnum_ErrType.Customed);
					return false;
				}
				if (i > 1)
				{
					j = 1;
					for (; j <= i - 1; j++)
					{
						if (t.Style == CESEnum_TabStyle.cross)
						{
							fld = t.Fields.Item(arrNC[j - 1]);
						}
						else
						{
							fld = t.Fields.Item(j - 1);
						}
						// The row-range version of the overlap test used above for columns.
						if (!(fld.Rf < fld2.Rf & fld.Rt < fld2.Rf | fld.Rf > fld2.Rt & fld.Rt > fld2.Rt))
						{
							m_err.SetError(-35776, GetErrMsg(35776, fld.Name, fld2.Name), "", CESEnum_ErrType.Customed);
							return false;
						}
					}
				}
				if (t.Style == CESEnum_TabStyle.cross)
				{
					fld = fldData;
					if (!(fld.Rf < fld2.Rf & fld.Rt < fld2.Rf | fld.Rf > fld2.Rt & fld.Rt > fld2.Rt))
					{
						m_err.SetError(-35776, GetErrMsg(35776, fld.Name, fld2.Name), "", CESEnum_ErrType.Customed);
						return false;
					}
				}
			}
			return true;
		}
		return true;
	}
	/// <summary>
	/// Duplicates all rows of case fromRcId as rows of case toRcId in the same table, keeping RtId,
	/// WiId, Rn and Cn. Parameters bind in order of appearance: the "?" in the select list takes
	/// toRcId and the one in the where clause takes fromRcId, which is why they are added in that
	/// order.
	/// </summary>
	internal void CopyToRcId_(ESRtTable t, string fromRcId, string toRcId, CLDBCommon.IDBAccessor dba)
	{
		string flds = t.GetSqlInsertFldNames(true);
		string SQL = "";
		CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
		SQL = "insert into {0}({1},ExcelServerRtId,ExcelServerRcId,ExcelServerWiId,ExcelServerRn,ExcelServerCn) select {1},ExcelServerRtId,?,ExcelServerWiId,ExcelServerRn,ExcelServerCn from {0} where ExcelServerRcId=?";
		SQL = string.Format(SQL, t.RefName, flds);
		DBHelper.SetCol(ref parameters, "toRcId", toRcId);
		DBHelper.SetCol(ref parameters, "fromRcId", fromRcId);
		dba.ExecSql(ref SQL, parameters);
	}
	/// <summary>
	/// Applies field properties from a table XML node to the matching fields of t, then replaces
	/// t's attached fields with those in the XML. Fields are matched by name, and names not in t
	/// are skipped. Field import problems are collected rather than stopping the run; they are
	/// pushed as errors and the method returns false. Other failures are caught and also return
	/// false.
	/// </summary>
	public bool FldPropFromSXml(string tabNodeXml, string folder, ref ESRtTable t,string replaceDtName="")
	{
		try
		{
			System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
			doc.LoadXml(tabNodeXml);
			System.Xml.XmlElement root = doc.DocumentElement;
			System.Xml.XmlElement flds = (System.Xml.XmlElement)root.SelectSingleNode("Fields");
			if (flds.ChildNodes.Count == 0)
			{
				return true;
			}
			ESRtField fld = null;
			string fldName = "";
			bool fldErr = false;
			// The field repository is switched to m_oConnState here, so its later calls no longer
			// share this repository's accessor or transaction.
			rtFieldRepo.Connect(m_oConnState);
			string picCondIds = "";
            foreach (System.Xml.XmlElement node in flds.ChildNodes)
            {
				fldName = Pubfunc.getNodeAttr(node, "Name", "");
				if (t.Fields.ContainsKey(fldName))
				{
					fld = t.Fields.Item(fldName);
					if (fld != null)
					{
						rtFieldRepo.ImportFromXml(node, ref fld, t.Name, doc, folder, ref fldErr,replaceDtName);
						if (!string.IsNullOrEmpty(fld.NotNullCond.Cond))
						{
							Pubfunc.f_appItemToList(fld.Id.ToString(),ref picCondIds);
						}
					}
				}
			}
			if (!string.IsNullOrEmpty(picCondIds))
			{
				// fld is the last matched field at this point. Its RttId identifies the table,
				// since every matched field belongs to t.
				rtFieldRepo.UpdateNotNullConds(fld.RttId, picCondIds, replaceDtName);
			}
			if (fldErr)
			{
				PushErr(rtFieldRepo.ErrInfo);
			}
			// The attachment repository connects through st on its own. Every existing attached
			// field is deleted before the XML ones are loaded, so the end state matches the XML.
			ESAttchFieldRepo wefRepo = new ESAttchFieldRepo();
			wefRepo.Connect(st);
			foreach (ESAttchField wa in t.AttchFields)
			{
				wefRepo.Delete(wa.Id);
			}
			t.AttchFields.Clear();
			System.Xml.XmlElement wfFlds = (System.Xml.XmlElement)root.SelectSingleNode("AttchFields");
			if (wfFlds != null)
			{
				ESAttchField wa;
				ESRtField bwfFld;
				ESRtField bfld;
				foreach (System.Xml.XmlElement node in wfFlds.ChildNodes)
				{
					wa = ESAttchField.Load_BO_Xml(node, t.RtId, t.Id, t);
					t.AttchFields.Add(wa);
					// Attached fields not bound to a table field carry their own link settings. A
					// scratch ESRtField reads them, and the link type and links are copied over
					// when a link is present.
					if (wa.BindRtfId == 0)
					{
						bfld = new ESRtField();
						bfld.RtId = t.RtId;
						bwfFld = bfld;
						rtFieldRepo.ReadLinksFromXml(node, ref bwfFld, t.Name, doc);
						if (bwfFld.LinkType != Enum_LinkType.enolink)
						{
							wa.LinkType = bwfFld.LinkType;
							wa.FldLinks.AddRange(bwfFld.FldLinks);
						}
					}
				}
				if (t.AttchFields.Count > 0)
				{
					if (!wefRepo.Save(t.AttchFields))
					{
						fldErr = true;
						PushErr(wefRepo.ErrInfo);
					}
				}
			}
			return !fldErr;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTableRepo.FldPropFromSXml: " + ex.Message);
			return false;
		}
	}
	/// <summary>
	/// Imports one table definition from XML and stores it, adding it when x.Id is 0 and otherwise
	/// updating the row and its fields, all in one transaction. Data domains named by the fields
	/// that do not exist yet are created first. An "OldName" attribute marks a renamed table. A
	/// same-named table found in another template through GetRttOnName supplies a shared DtId and
	/// the BaseFldIds of new fields.
	/// </summary>
	public bool FromXml(System.Xml.XmlElement tabNode, ref ESRtTable x,bool ifCreated=true)
	{
		System.Xml.XmlElement node = null;
		// Only Field elements that carry a dataType child are checked for domains.
		System.Xml.XmlNodeList dataTypeNodes = tabNode.SelectNodes("Fields/Field/dataType");
		if (dataTypeNodes.Count > 0)
		{
			string newDataTypeNames = "";
			for (int i = 0; i <= dataTypeNodes.Count - 1; i++)
			{
				node = (System.Xml.XmlElement)dataTypeNodes.Item(i);
				Pubfunc.f_appItemToList(node.GetAttribute("Name"), ref newDataTypeNames);
			}
			// check exists
			ESDataDomainRepo dataDomainRepo = new ESDataDomainRepo();
			dataDomainRepo.Connect(m_oConnState);
			ESDataDomains srcDataDomains = dataDomainRepo.GetAll(newDataTypeNames);
			string domainName = "";
			ESDataDomain dataDomain = null;
			for (int i = 0; i <= dataTypeNodes.Count - 1; i++)
			{
				node = (System.Xml.XmlElement)dataTypeNodes.Item(i);
				domainName = Pubfunc.getNodeAttr(node, "Name", "");
				// Existing domains are left as they are; only unknown names are created from the
				// node's attributes.
				if (!srcDataDomains.ContainsKey(domainName))
				{
					dataDomain = new ESDataDomain();
					dataDomain.Name = domainName;
					dataDomain.BaseType = (CESEnum_BaseType)Pubfunc.getNodeAttr(node, "BaseType", 0);
					dataDomain.DataDec = Pubfunc.getNodeAttr(node, "DataDec", 0);
					dataDomain.DataLen = Pubfunc.getNodeAttr(node, "DataLen", 0);
					dataDomain.Description = Pubfunc.getNodeAttr(node, "description", "");
					dataDomain.InnerType = Pubfunc.getNodeAttr(node, "InnerType", "");
					dataDomain.MatchPattern = Pubfunc.getNodeAttr(node, "MatchPattern", "");
					dataDomain.OtherCanDesign = Pubfunc.getNodeAttr(node, "otherCanDesign", 0) == 1;
					dataDomain.PreDefined = Pubfunc.getNodeAttr(node, "PreDefined", 0) == 1;
					dataDomain.IsIdentity = Pubfunc.getNodeAttr(node, "isIdentity", 0) == 1;
					if (!dataDomainRepo.Save(ref dataDomain))
					{
						ThrowError(dataDomainRepo.ErrInfo);
					}
				}
			}
		}
        #region update
        x.Name = Pubfunc.getNodeAttr(tabNode, "Name", "");
        x.RealName = Pubfunc.getNodeAttr(tabNode, "RealName", "");
        x.Alias = Pubfunc.getNodeAttr(tabNode, "Alias", "");
        x.Num = Pubfunc.getNodeAttr(tabNode, "Num", 0);
        x.SheetId = Pubfunc.getNodeAttr(tabNode, "SheetId", 0);
        x.Style = (CESEnum_TabStyle)Pubfunc.getNodeAttr(tabNode, "Style", 0);
        x.ExtDownward = (Pubfunc.getNodeAttr(tabNode, "Extendable", 0) == 1);
        x.ExtRightward = (Pubfunc.getNodeAttr(tabNode, "Extendable1", 0) == 1);
        x.Hidden = (Pubfunc.getNodeAttr(tabNode, "IfHidden", 0) == 1);
        x.Required = (Pubfunc.getNodeAttr(tabNode, "Required", 0) == 1);
        x.Name_0 = Pubfunc.getNodeAttr(tabNode, "OldName", "");
        // A non-empty OldName means the XML came from a table that was renamed.
        bool dtRenamed = x.Name_0 != "";
        x.SysFldOrd = Pubfunc.getNodeAttr(tabNode, "SysFldOrd", "");
        x.ShowType = (CESEnum_CrossTabShowType)Pubfunc.getNodeAttr(tabNode, "ShowType", 0);
        x.StatisticPos = (CESEnum_StatisticPos)Pubfunc.getNodeAttr(tabNode, "StatisticPos", 0);
        x.StatisticType = (CESEnum_StatisticType)Pubfunc.getNodeAttr(tabNode, "StatisticType", 0);
        x.LabelColor = Pubfunc.getNodeAttr(tabNode, "LabelColor",-1);
        x.NotSaveEmptyVal = Pubfunc.getNodeAttr(tabNode, "NotSaveEmptyVal", 0) == 1;
        x.DT.IsView = Pubfunc.getNodeAttr(tabNode, "IsView", 0) == 1;
        x.DT.BuiltIn = Pubfunc.getNodeAttr(tabNode, "BuiltIn", 0) == 1;
        x.DT.CanMap = Pubfunc.getNodeAttr(tabNode, "IfCanMap", 0) == 1;
        x.DT.ReadOnly = Pubfunc.getNodeAttr(tabNode, "IfReadOnly", 0) == 1;
        bool creTable = false;
        // Renamed but with the same name: the DtId from the XML is kept and nothing is created.
        // Actually renamed: the table is created only if the caller allows it (ifCreated) and the
        // XML state is 1. Not renamed: creation follows state == 1 alone.
        if (dtRenamed)
        {
            if (x.Name == x.Name_0)
            {
                creTable = false;
                x.DtId = Pubfunc.getNodeAttr(tabNode, "DtId", 0);
            }
            else
            {
                creTable = ifCreated && Pubfunc.getNodeAttr(tabNode, "state", 0) == 1;
            }
        }
        else
        {
            creTable = Pubfunc.getNodeAttr(tabNode, "state", 0)==1;
        }
        // Looks for a table with the same name under a different RtId. When found, x takes over
        // its DtId and so shares its data table.
        ESRtTable tab0 = GetRttOnName(x.Name, x.RtId);
        if (tab0 != null)
        {
            if (tab0.RtId != x.RtId)
            {
                x.DtId = tab0.DtId;
            }
        }
        #endregion
        int id = 0;
		bool isNew = false;
		ESRtField fld = null;
		string fldName = "";
		System.Xml.XmlElement flds = (System.Xml.XmlElement)tabNode.SelectSingleNode("Fields");

		foreach (System.Xml.XmlElement node1 in flds.ChildNodes)
		{
			isNew = false;
			fldName = Pubfunc.getNodeAttr(node1, "Name", "");
			// Existing fields are taken out of the collection, refreshed from the node, and added
			// back; names not yet in x become new fields tied to the table's DtId, name and
			// RefName.
			if (x.Fields.ContainsKey(fldName))
			{
				fld = x.Fields.Item(fldName);
				x.Fields.Remove(fldName);
			}
			else
			{
				isNew = true;
				fld = new ESRtField();
				fld.DtId = x.DtId;
				fld.DtName = x.Name;
				fld.DtRefName = x.RefName;
			}
            // The BaseFldId is captured before m_Read, which reads the node and may replace it, so
            // the old value can be put back for unchanged fields.
            id = fld.BaseFldId;
			fld.m_Read(node1);
			// A really renamed table starts all its fields with BaseFldId 0. New fields copy the
			// BaseFldId of the same-named field of the shared table, or 0 when there is none.
			// Existing fields keep the id captured before m_Read. A 0 lets AssignSysData hand out
			// a fresh base id later.
			if (dtRenamed)
			{
				if (x.Name != x.Name_0)
				{
                    fld.BaseFldId = 0;
				}
			}
			else if (isNew)
			{
                if (tab0 != null)
                {
                    if (tab0.Fields.ContainsKey(fld.Name))
                    {
                        fld.BaseFldId = tab0.Fields.Item(fld.Name).BaseFldId;
                    }
                    else
                    {
                        fld.BaseFldId = 0;
                    }
                }
                else
                {
                    fld.BaseFldId = 0; // the field is new added
                }
			}
			else
			{
				fld.BaseFldId = id; // unchanged
			}
			x.Fields.Add(fld);
		}

		bool inTrans = false;
		try
		{
			BeginTrans(ref inTrans);
			bool res = false;
			if (x.Id == 0)
			{
				// A new definition goes through Add, which creates the physical table when
				// creTable is set.
				res = Add(ref x,creTable);
			}
			else
			{
				res = Update(ref x);
				if (!res)
				{
					ThrowError(ErrInfo);
				}
				// baseNoChg is true when a same-named table from another template was found, so
				// fields are saved as belonging to that shared data table.
				res = UpdateFlds(ref x, false, null, !(tab0==null));
                if (res)
                {
                    x.RefreshByDB_();
                }
            }
			if (!res)
			{
				ThrowError(ErrInfo);
			}
			res = CommitTrans(ref inTrans);
			return res;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTableRepo.FromXml: " + ex.Message);
            // Rolled back here explicitly. EndTrans in finally still gets the flag.
            RollbackTrans(ref inTrans);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Hands out ids to fields whose Id is 0 and fills missing RttId, DtId and RtId from the table.
	/// It reserves noOfNewFields ids in one GetSysId call per kind and counts up from the returned
	/// value. For example, with 3 new fields and a returned RtfId of 900, the fields get 900, 901
	/// and 902. BaseFldIds are only taken for new fields with BaseFldId 0, so part of that block
	/// can go unused. Nothing is reserved when there are no new fields.
	/// </summary>
	private void AssignSysData(ref ESRtTable b)
	{
		int noOfNewFields = 0;
		foreach (ESRtField fld in b.Fields)
		{
			if (fld.Id == 0)
			{
				noOfNewFields++;
			}
		}
		if (noOfNewFields == 0)
		{
			return;
		}
		int fldId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdFldId, noOfNewFields);
		int rtfId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRtfId, noOfNewFields);
		foreach (ESRtField fld in b.Fields)
		{
			if (fld.RttId == 0)
			{
				fld.RttId = b.Id;
			}
			if (fld.DtId == 0)
			{
				fld.DtId = b.DtId;
			}
			if (string.IsNullOrEmpty(fld.RtId))
			{
				fld.RtId = b.RtId;
			}
			if (fld.Id == 0)
			{
				if (fld.BaseFldId == 0)
				{
					fld.BaseFldId = fldId;
					fldId++;
				}
				fld.Id = rtfId;
				// The collection's id index is updated along with the field, so lookups by the new
				// id work afterwards.
				b.Fields.AddId(rtfId,fld.Name);
				rtfId++;
			}
		}
	}
    /// <summary>
    /// Lists table definitions matching the filter, optionally with fields, attached fields and
    /// export details. A comma list in RtId becomes an "in" filter. Keys are the table name, or
    /// "Name(RtName)" when more than one RtId was asked for or defaultUniqueKey is set, since the
    /// same name can occur under several templates, as in "Orders(Sales)". Returns null on failure.
    /// </summary>
    public ESRtTables GetAll(CESType_FilterRtTable filter, bool withFlds = true, bool getMoreInfo2Export = false, bool getAttchFlds = false,bool defaultUniqueKey=false)
	{
		try
		{
			ESRtTables x = new ESRtTables();
			ClearValuesAndFilter();
			if (!string.IsNullOrEmpty(filter.RtId))
			{
				string[] vals = filter.RtId.Split(',');
				MainTable.SetFilter("RtId", vals[0], "in");
				for (int i = 1; i <= vals.Length - 1; i++)
				{
					MainTable.AddValue2Filter("RtId", vals[i]);
				}
			}
			if (filter.CreatedOnly)
			{
				MainTable.SetFilter("State", 1);
			}
            if(filter.ExcludeHidden)
            {
                MainTable.SetFilter("IfHidden", 0);
            }
            // A Style equal to unknown means no style filter.
            if (filter.Style != (int)CESEnum_TabStyle.unknown)
            {
                MainTable.SetFilter("Style", filter.Style);
            }
            if(filter.SheetId != 0)
            {
                MainTable.SetFilter("SheetId", filter.SheetId);
            }
            if (!GetList(true))
            {
                return null;
            }
			ESRtTable tb = null;
			string key = "";
			for (int i = 0; i <= MainTable.RecordNum - 1; i++)
			{
				tb = GetBO_(i);
				key = tb.Name;
				// multiRt depends only on the filter, so it comes out the same for every row.
				bool multiRt = false;
				if (!string.IsNullOrEmpty(filter.RtId))
				{
					string[] vals = filter.RtId.Split(',');
					multiRt = vals.Length > 1;
				}
				if (multiRt || defaultUniqueKey)
				{
					key = key + "(" + tb.RtName + ")";
				}
				x.Add(key,tb, tb.Id);
			}
            if (withFlds)
            {
                // Virtual fields are included unless only created tables were asked for.
                rtFieldRepo.LoadFields(ref x, false, !filter.CreatedOnly);
            }
            // Attached fields are loaded for either request, since the export details also resolve
            // their links.
            if (getMoreInfo2Export || getAttchFlds)
            {
                ESAttchFieldRepo wefRepo = new ESAttchFieldRepo();
                wefRepo.JoinTrans(this);
                wefRepo.GetAll(x);
            }
			if (getMoreInfo2Export)
			{
				for (int i = 0; i <= x.Count - 1; i++)
				{
					tb = x.Item(i);
					GetMoreInfo4Export_(ref tb, x);
				}
			}
			return x;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.GetAll: " + ex.Message);
			return null;
		}
	}
    /// <summary>
    /// Shortcut that builds a filter from rtId and createdOnly. defaultUniqueKey stays false, so
    /// keys are plain names unless rtId lists several templates.
    /// </summary>
    public ESRtTables GetAll(string rtId, bool withFlds = true, bool createdOnly = false, bool getMoreInfo2Export = false, bool getAttchFlds = false)
    {
        CESType_FilterRtTable filter = new CESType_FilterRtTable();
        filter.RtId = rtId;
        filter.CreatedOnly = createdOnly;
        return GetAll(filter, withFlds, getMoreInfo2Export,getAttchFlds);
    }

	/// <summary>
	/// Lists every definition that uses data table name dtName, across templates, keyed
	/// "Name(RtName)". No fields are loaded.
	/// </summary>
	internal ESRtTables GetRtts_(string dtName)
	{
		try
		{
			ESRtTables x = new ESRtTables();
			ClearValuesAndFilter();
			MainTable.SetFilter("DtName", dtName);
			if (!GetList(true))
			{
				return null;
			}
			ESRtTable tb = null;
			string key = "";
			for (int i = 0; i <= MainTable.RecordNum - 1; i++)
			{
				tb = GetBO_(i);
				key = tb.Name + "(" + tb.RtName + ")";
				x.Add(key,tb, tb.Id);
			}
			return x;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.GetAll: " + ex.Message);
			return null;
		}
	}
	/// <summary>
	/// Connect switches this repository, and through the hiding Connect its field repository, to
	/// the local accessor. The switch persists after this call.
	/// </summary>
	public ESRtTables GetAll_Local(string rtId, CLDBCommon.IDBAccessor localdba,CESEnum_TabStyle style= CESEnum_TabStyle.unknown, bool createdOnly = false,bool getAttchFlds=false,bool excludeHidden=false)
	{
		Connect(localdba);
        CESType_FilterRtTable filter = new CESType_FilterRtTable();
        filter.RtId = rtId;
        if (style != CESEnum_TabStyle.unknown)
        {
            filter.Style = (int)style;
        }
        filter.ExcludeHidden = excludeHidden;
        filter.CreatedOnly = createdOnly;
		return GetAll(filter,true,false,getAttchFlds);
	}
	/// <summary>
	/// Lists tables the designer user may work with. The designer view is filtered on UserId and on
	/// whichever of Qry, ReWrite and Map are requested, and the list is read without the declared
	/// sort. Keys are "Name(RtName)", and no fields are loaded.
	/// </summary>
	public ESRtTables GetAllForDesigner(int designerId,bool qry=false,bool rewrite=false,bool map=false)
	{
		ESRtTables x = new ESRtTables();
		ClearValuesAndFilter();
		try
		{
			BOTable designerTb = SubTable("ES_v_TmpDesigner");
			designerTb.SetFilter("UserId", designerId);
			if(qry)
			{
				designerTb.SetFilter("Qry", 1);
			}
			if (rewrite)
			{
				designerTb.SetFilter("ReWrite", 1);
			}
			if (map)
			{
				designerTb.SetFilter("Map", 1);
			}
   
            if (!GetList(false))
            {
                return null;
            }
			ESRtTable tb = null;
			for (int i = 0; i <= MainTable.RecordNum - 1; i++)
			{
				tb = GetBO_(i);
				x.Add(tb.Name + "(" + tb.RtName + ")",tb, tb.Id);
			}
			return x;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.GetAllForDesigner: " + ex.Message);
			return null;
		}
	}
	/// <summary>
	/// Returns true and puts the first row's RtName1 into rules when the match view has any row for
	/// rttId. Read errors are thrown.
	/// </summary>
	private bool RfTabUsedInRules_(int rttId, ref string rules)
	{
		BOTable tbNew = SubTable("ES_v_RtfMatchOnSameFld");
		tbNew.ClearValuesAndFilter();
		tbNew.SetFilter("RttId", rttId);
		if (!tbNew.GetList(false,"RtName1", "", false, 1))
		{
			ThrowError(tbNew.ErrInfo);
		}
		bool usedInRules = false;
		if (tbNew.RecordNum > 0)
		{
			usedInRules = true;
			rules = tbNew.GetFldText("RtName1");
		}
		return usedInRules;
	}
	/// <summary>
	/// Removes workflow data for one id: it deletes rows from the "_wi" table whose RtId system
	/// column equals the value passed as sessionId, then blanks the WiId system column on
	/// main-table rows with that RtId whose WiId is not already empty.
	/// </summary>
	private void DelAllFld_(ESRtTable t, string sessionId)
	{
		string fldNm = SqlHelper.SysFldName(CESEnum_SysFld.sysRtId);
		BOTable tab_wi = GetTable_(t, "_wi");
		tab_wi.JoinTrans(m_oDba);
		tab_wi.SetFilter(fldNm, sessionId);
		if (!tab_wi.Delete(true, 0, -1))
		{
			ThrowError(tab_wi.ErrInfo);
		}
		BOTable tab = GetTable_(t,"");
		tab.JoinTrans(m_oDba);
		string fldNm0 = SqlHelper.SysFldName(CESEnum_SysFld.sysWiId);
		tab.SetFilter(fldNm0, "", "<>");
		// UpdateByFilter writes only the WiId column, with the value set here, to every row
		// matching both filters.
		tab.SetFldValue(fldNm0, "");
		tab.SetFilter(fldNm, sessionId);
		if (!tab.UpdateByFilter(fldNm0))
		{
			ThrowError(tab.ErrInfo);
		}
	}
	/// <summary>
	/// Clears workflow data from every created table of an RtId in one transaction, passing rtId as
	/// the match value for DelAllFld_. A failed list read is thrown and becomes false. A template
	/// without tables returns true.
	/// </summary>
	internal bool RemoveWfOnRt_(string rtId)
	{
		bool inTrans = false;
		try
		{
			ESRtTables ts = GetAll(rtId);
			if (ts == null)
			{
				ThrowError(ErrInfo);
			}
			if (ts.Count == 0)
			{
				return true;
			}
			BeginTrans(ref inTrans);
			foreach (ESRtTable t in ts)
			{
				if (t.Created)
				{
					DelAllFld_(t, rtId);
				}
			}
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.RemoveWf: " + ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	internal bool RefreshSpecs(ref ESRtTables ts, string rtfIds)
	{
		return rtFieldRepo.RefreshSpecs(ref ts, rtfIds);
	}
	/// <summary>Reloads the list specs of the fields of x that have a standard and writes the fields into dba.</summary>
	internal void repairFldListfill_(ESRtTable x, CLDBCommon.IDBAccessor dba)
	{
		string rtfIds = "";
		foreach (ESRtField f in x.Fields)
			if (f.FldStdList.Count > 0)
				Pubfunc.f_appItemToList(f.Id.ToString(), ref rtfIds, ",");
		if (string.IsNullOrEmpty(rtfIds))
			return;
		ESRtTables ts = new ESRtTables();
		ts.Add(x);
		// || short-circuits, so when RefreshSpecs fails UpdateFlds is not run. Either failure
		// throws with the current error.
		if (!RefreshSpecs(ref ts, rtfIds) || !UpdateFlds(ref x, false, dba))
			ThrowError(ErrInfo);
	}
	/// <summary>
	/// Builds the local scratch tables for a table on dba. Non-cross tables get only the data
	/// table. Cross tables also get row-head and column-head tables, each with an index, and a view
	/// "T" + Id that combines the three into one row per kk, rn and cn.
	/// </summary>
	internal void Create_BigTempTable_(ESRtTable t, CLDBCommon.IDBAccessor dba)
	{
		// create the temp table
		BOTable tb = new BOTable();
		tb = t.GetBOTableForCross(0);
		tb.Connect(dba);
		if (!tb.Create(true, -1))
		{
			ThrowError(tb.ErrInfo);
		}
		if (t.Style != CESEnum_TabStyle.cross)
		{
			return;
		}
		// create index
		string SQL = "";
		// The index name is idx_ followed by the table name, so re-running for the same table
		// reuses the name.
		string stuffIdxSql = "create index idx_{0} on {0} ({1})";
		CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
		SQL = string.Format(stuffIdxSql, tb.TableName, "kk,rn,mark,cn");
		dba.ExecSql(ref SQL, parameters);

		BOTable rb = t.GetBOTableForCross(1);
		rb.Connect(dba);
		if (!rb.Create(true, -1))
		{
			ThrowError(rb.ErrInfo);
		}
		SQL = string.Format(stuffIdxSql, rb.TableName, "kk,rn,mark,rn0");
		dba.ExecSql(ref SQL, parameters);

		BOTable cb = t.GetBOTableForCross(2);
		cb.Connect(dba);
		if (!cb.Create(true, -1))
		{
			ThrowError(cb.ErrInfo);
		}
		SQL = string.Format(stuffIdxSql, cb.TableName, "kk,rn,mark,rn0");
		dba.ExecSql(ref SQL, parameters);
		// create view
		string vwName = "T" + t.Id.ToString();
		SQL = "drop view if exists " + vwName;
		dba.ExecSql(ref SQL, parameters);
		string flds = "";
		string fldMap1 = "";
		string fldMap2 = "";
		string flds1 = "";
		string flds2 = "";
		string flds0 = "";
		// For each HeadMark kind two lists are built: real columns from the D, R or C alias, and
		// the same names as nulls. Every branch of the union then lists row-head, column-head and
		// data columns in the same order.
		foreach (ESRtField fld in t.Fields)
		{
			switch (fld.HeadMark)
			{
				case 0:
					Pubfunc.f_appItemToList(string.Format("{0}.F{1} as F{1}", "D", fld.Id), ref flds0, ",");
					Pubfunc.f_appItemToList(string.Format("null as F{0}", fld.Id), ref flds1, ",");
					break;
				case 1:
					Pubfunc.f_appItemToList(string.Format("{0}.F{1} as F{1}", "R", fld.Id), ref flds, ",");
					Pubfunc.f_appItemToList(string.Format("null as F{0}", fld.Id), ref flds2, ",");
					break;
				case 2:
					Pubfunc.f_appItemToList(string.Format("{0}.F{1} as F{1}", "C", fld.Id), ref fldMap1, ",");
					Pubfunc.f_appItemToList(string.Format("null as F{0}", fld.Id), ref fldMap2, ",");
					break;
			}
		}
		string rtbSql = rb.TableName + " as R";
		string cbSql = cb.TableName + " as C";
		string tbSql = tb.TableName + " as D";
		// The six union branches cover: row heads with data whose column has no column head;
		// column heads with data whose row has no row head; data with neither; row heads of a kk
		// with no data and no column heads (cn 1); column heads of a kk with no data and no row
		// heads (rn 1); and every row-head and column-head pair of a kk with its data, if any.
		// UNION without ALL removes duplicate rows.
		SQL = "select R.kk, R.rn, D.cn,"+flds+","+fldMap2+","+ flds0;
		SQL += " from " + rtbSql + " left outer join "+ tbSql + " on R.kk=D.kk and R.rn=D.rn";
		SQL += " where D.cn is not null and not exists(select 1 from " + cbSql + " where C.kk=D.kk and C.rn=D.cn)";
		SQL += " union";
		SQL += " select C.kk, D.rn, C.rn as cn,"+flds2+","+fldMap1+","+ flds0;
		SQL += " from " + cbSql + " left outer join "+ tbSql + " on C.kk=D.kk and C.rn=D.cn";
		SQL += " where D.rn is not null and not exists(select 1 from " + rtbSql + " where R.kk=D.kk and R.rn=D.rn)";
		SQL += " union";
		SQL += " select kk,rn,cn,"+flds2+","+fldMap2+","+ flds0;
		SQL += " from " + tbSql;
		SQL += " where not exists(select 1 from " + rtbSql + " where R.kk=D.kk and R.rn=D.rn)";
		SQL += " and not exists(select 1 from " + cbSql + " where C.kk=D.kk and C.rn=D.cn)";
		SQL += " union";
		SQL += " select kk,rn,1 as cn,"+flds+","+fldMap2+","+ flds1;
		SQL += " from " + rtbSql;
		SQL += " where not exists(select 1 from " + tbSql + " where D.kk=R.kk)";
		SQL += " and not exists(select 1 from " + cbSql + " where C.kk=R.kk)";
		SQL += " union";
		SQL += " select kk,1 as rn,rn as cn,"+flds2+","+fldMap1+","+ flds1;
		SQL += " from " + cbSql;
		SQL += " where not exists(select 1 from " + tbSql + " where D.kk=C.kk)";
		SQL += " and not exists(select 1 from " + rtbSql + " where C.kk=R.kk)";
		SQL += " union";
		SQL += " select R.kk, R.rn, C.rn as cn,"+flds+","+fldMap1+","+ flds0;
		SQL += " from " + rtbSql + " cross join " + cbSql + " on R.kk=C.kk";
		SQL += " left outer join " + tbSql + " on R.kk=D.kk and R.rn=D.rn and C.kk=D.kk and C.rn=D.cn";
		SQL = "create view if not exists " + vwName + " as " + SQL;
		dba.ExecSql(ref SQL, parameters);
	}
	/// <summary>
	/// Session-scoped version of the cross scratch tables on this repository's accessor, inside a
	/// transaction. The three tables come from GetBOTableForCross with the session id "S" + sesId,
	/// and the view is named "&lt;session&gt;_T&lt;Id&gt;". Errors roll back and return false.
	/// </summary>
	public bool CreateBigCrossTable(ESRtTable x)
	{
		bool inTrans = false;
		try
		{
			BeginTrans(ref inTrans);
			string sessionId = "S" + st.loginInfo.sesId;
			// create the temp table
			BOTable tb = new BOTable();
			tb = x.GetBOTableForCross(0, sessionId);
			tb.JoinTrans(m_oDba);
			if (!tb.Create(true, -1))
			{
				ThrowError(tb.ErrInfo);
			}
			// create index
			string SQL = "";
			string stuffIdxSql = "create index idx_{0} on {0} ({1})";
			SQL = string.Format(stuffIdxSql, tb.TableName, "kk,rn,cn");
			m_oDba.ExecSql(ref SQL);

			BOTable rb = new BOTable();
			rb = x.GetBOTableForCross(1,sessionId);
			rb.JoinTrans(m_oDba);
			if (!rb.Create(true, -1))
			{
				ThrowError(rb.ErrInfo);
			}
			SQL = string.Format(stuffIdxSql, rb.TableName, "kk,rn");
			m_oDba.ExecSql(ref SQL);

			BOTable cb = new BOTable();
			cb = x.GetBOTableForCross(2,sessionId);
			cb.JoinTrans(m_oDba);
			if (!cb.Create(true, -1))
			{
				ThrowError(cb.ErrInfo);
			}
			SQL = string.Format(stuffIdxSql, cb.TableName, "kk,rn");
			m_oDba.ExecSql(ref SQL);

			string vwName = sessionId + "_T" + x.Id.ToString();
			// SQL Server has no "drop view if exists" here, so the view is looked up in sysobjects
			// first.
			if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSSQL)
			{
				SQL = string.Format("drop view if exists {0}", vwName);
			}
			else
			{
				SQL = string.Format("if exists(select * from sysobjects where xType='V' and name=N'{0}') drop view {0}", vwName);
			}
			m_oDba.ExecSql(ref SQL);

			string flds = "";
			string fldMap0 = "";
			string fldMap1 = "";
			string fldMap2 = "";
			string fldsC = "";
			string flds1 = "";
			string flds2 = "";
			string flds0 = "";
			string flds01 = "";
			// Three lists per HeadMark kind: aliased real columns, null placeholders, and bare
			// names used in the last branch's subquery.
			foreach (ESRtField fld in x.Fields)
			{
				switch (fld.HeadMark)
				{
					case 0:
						Pubfunc.f_appItemToList(string.Format("{0}.F{1} as F{1}", "D", fld.Id), ref flds0, ",");
						Pubfunc.f_appItemToList(string.Format("null as F{0}", fld.Id), ref flds2, ",");
						Pubfunc.f_appItemToList(string.Format("F{0}", fld.Id), ref fldMap0, ",");
						break;
					case 1:
						Pubfunc.f_appItemToList(string.Format("{0}.F{1} as F{1}", "R", fld.Id), ref flds, ",");
						Pubfunc.f_appItemToList(string.Format("null as F{0}", fld.Id), ref flds1, ",");
						Pubfunc.f_appItemToList(string.Format("F{0}", fld.Id), ref fldMap2, ",");
						break;
					case 2:
						Pubfunc.f_appItemToList(string.Format("{0}.F{1} as F{1}", "C", fld.Id), ref fldMap1, ",");
						Pubfunc.f_appItemToList(string.Format("null as F{0}", fld.Id), ref flds01, ",");
						Pubfunc.f_appItemToList(string.Format("F{0}", fld.Id), ref fldsC, ",");
						break;
				}
			}
			string rtbSql = rb.TableName + " as R";
			string cbSql = cb.TableName + " as C";
			string tbSql = tb.TableName + " as D";
			SQL = "select R.kk, R.rn, D.cn," + flds + "," + flds01 + "," + flds0;
			SQL += " from " + rtbSql + " left outer join " + tbSql+ " on R.kk=D.kk and R.rn=D.rn";
			SQL += " where D.cn is not null and not exists(select 1 from " + cbSql + " where C.kk=D.kk and C.rn=D.cn)";
			SQL += " union";
			SQL += " select C.kk, D.rn, C.rn as cn," + flds1 + "," + fldMap1 + "," + flds0;
			SQL += " from " + cbSql + " left outer join " + tbSql + " on C.kk=D.kk and C.rn=D.cn";
			SQL += " where D.rn is not null and not exists(select 1 from " + rtbSql + " where R.kk=D.kk and R.rn=D.rn)";
			SQL += " union";
			SQL += " select kk,rn,cn," + flds1 + "," + flds01 + "," + flds0;
			SQL += " from " + tbSql;
			SQL += " where not exists(select 1 from " + rtbSql + " where R.kk=D.kk and R.rn=D.rn)";
			SQL += " and not exists(select 1 from " + cbSql + " where C.kk=D.kk and C.rn=D.cn)";
			SQL += " union";
			SQL += " select kk,rn,1 as cn," + flds + "," + flds01 + "," + flds2;
			SQL += " from " + rtbSql;
			SQL += " where not exists(select 1 from " + tbSql + " where D.kk=R.kk)";
			SQL += " and not exists(select 1 from " + cbSql + " where C.kk=R.kk)";
			SQL += " union";
			SQL += " select kk,1 as rn,rn as cn," + flds1 + "," + fldMap1 + "," + flds2;
			SQL += " from " + cbSql;
			SQL += " where not exists(select 1 from " + tbSql + " where D.kk=C.kk)";
			SQL += " and not exists(select 1 from " + rtbSql + " where C.kk=R.kk)";
			SQL += " union";
			// The last branch builds every row-head and column-head pair of a kk in a subquery
			// first, then left-joins data on kk, rn and cn, so pairs without data still appear
			// with null data columns.
			SQL += " select RC.kk, RC.rn, RC.cn as cn,"+fldMap2+","+fldsC+", "+fldMap0;
			SQL += " from";
			SQL += " (select R.kk, R.rn, C.rn as cn,"+fldMap2+","+fldsC;
			SQL += "    from " + rtbSql + " cross join " + cbSql + " where R.kk=C.kk) RC";
			SQL += " left outer join " + tbSql + " on RC.kk=D.kk and RC.rn=D.rn and RC.cn=D.cn";
			SQL = "create view " + vwName + " as " + SQL;

			m_oDba.ExecSql(ref SQL);
			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in cESM.CreateBigCrossTable: " + ex.Message);
			RollbackTrans(ref inTrans);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Drops the three session tables and the session view made by CreateBigCrossTable, then
	/// commits on the accessor. The names built here, "&lt;session&gt;_T&lt;Id&gt;_0" to "_2", must
	/// match what GetBOTableForCross produced. A drop failure is thrown.
	/// </summary>
	public void RemoveBigCrossTable(ESRtTable x)
	{
		string sessionId = "S" + st.loginInfo.sesId;
		string sql = "";
		for (int i = 0; i <= 2; i++)
		{
			BOTable tb = new BOTable();
			string tabName = sessionId + "_T" + x.Id.ToString() + "_" + i;
			tb.SetTableName(tabName);
			tb.JoinTrans(m_oDba);
			if (!tb.Drop())
			{
				ThrowError(tb.ErrInfo);
			}
		}
		string vwName = sessionId + "_T" + x.Id.ToString();
		if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSSQL)
		{
			sql = string.Format("drop view if exists {0}", vwName);
		}
		else
		{
			sql = string.Format("if exists(select * from sysobjects where xType='V' and name=N'{0}') drop view {0}", vwName);
		}
		m_oDba.ExecSql(ref sql);
		m_oDba.CommitTrans();
	}
	/// <summary>
	/// Creates one session-scoped run table from GetEpRunTable with an index on kk and rn, in a
	/// transaction.
	/// </summary>
	public bool CreateBigDetailTable(ESRtTable x)
	{
		bool inTrans = false;
		try
		{
			BeginTrans(ref inTrans);
			string sessionId = "S" + st.loginInfo.sesId;
			// create the temp table
			BOTable tb = new BOTable();
			tb = x.GetEpRunTable(sessionId);
			tb.JoinTrans(m_oDba);
			if (!tb.Create(true, -1))
			{
				ThrowError(tb.ErrInfo);
			}

			string SQL = "";
			string stuffIdxSql = "create index idx_{0} on {0} ({1})";
			SQL = string.Format(stuffIdxSql, tb.TableName, "kk,rn");
			m_oDba.ExecSql(ref SQL);

			return CommitTrans(ref inTrans);
		}
		catch (Exception ex)
		{
			SetErr("Error in cESM.CreateDetailCrossTable: " + ex.Message);
			RollbackTrans(ref inTrans);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
	/// <summary>
	/// Drops the session table "&lt;session&gt;_T&lt;Id&gt;", which must match the name
	/// GetEpRunTable gave, then commits on the accessor.
	/// </summary>
	public void RemoveBigDetailTable(ESRtTable x)
	{
		string sessionId = "S" + st.loginInfo.sesId;
		BOTable tb = new BOTable();
		string tabName = sessionId + "_T" + x.Id.ToString();
		tb.SetTableName(tabName);
		tb.JoinTrans(m_oDba);
		if (!tb.Drop())
		{
			ThrowError(tb.ErrInfo);
		}
		m_oDba.CommitTrans();
	}
	/// <summary>
	/// Describes a scratch table for a table definition. The name is "T" + Id; cross tables add "_"
	/// + p1 and the description D, R or C for p1 0, 1, 2. For example Id 42 and p1 1 give "T42_1"
	/// with R. Columns are "F" + field id, limited to fields whose HeadMark equals p1 for cross
	/// tables, plus kk, rn and mark, then rn0 for cross head tables or cn otherwise.
	/// </summary>
	internal BOTable GetTempTable_(ESRtTable t, int p1 = 0)
	{
		string tabName = "T" + t.Id.ToString();
		string desc = "";
		if (t.Style == CESEnum_TabStyle.cross)
		{
			tabName = tabName + "_" + p1.ToString();
			switch (p1)
			{
				case 0:
					desc = "D"; // detail
					break;
				case 1:
					desc = "R";
					break;
				case 2:
					desc = "C";
					break;
			}
		}
		// table object
		BOTable tbNew = new BOTable();
		tbNew.SetTableName(tabName, "", "", desc);
		foreach (ESRtField fld in t.Fields)
		{
			if (t.Style != CESEnum_TabStyle.cross || fld.HeadMark == p1)
			{
				tbNew.AddField("F" + fld.Id.ToString(), DBHelper.BaseType2DataType(fld.BaseType, fld.L, fld.D));
			}
		}
		tbNew.AddField("kk", CLDBCommon.ESDataTypes.esChars);
		tbNew.AddField("rn", CLDBCommon.ESDataTypes.esInteger);
		tbNew.AddField("mark", CLDBCommon.ESDataTypes.esInteger);
		if (t.Style == CESEnum_TabStyle.cross && p1 != 0)
		{
			tbNew.AddField("rn0", CLDBCommon.ESDataTypes.esInteger);
		}
		else
		{
			tbNew.AddField("cn", CLDBCommon.ESDataTypes.esInteger);
		}
		return tbNew;
	}
	/// <summary>
	/// Entry by template id. It loads the template's tables on the given accessor, or on one
	/// created for m_sLocalDbKey, and hands over to the table-collection version. GetAll_Local
	/// connects this repository to that accessor.
	/// </summary>
	internal void GetExcelScriptData_(string rtId, string rtfIds, string rcId, ref System.Collections.Generic.Dictionary<string, object> dataDict, bool addDtBefore=false,CLDBCommon.IDBAccessor dba=null)
	{
        CLDBCommon.IDBAccessor dba0 = dba;
        if(dba0 == null)
        {
            dba0 = DBHelper.CreateDba2Local(m_sLocalDbKey);
        }
        ESRtTables ts = GetAll_Local(rtId, dba0);
		GetExcelScriptData_(ts, rtfIds, rcId, ref dataDict, addDtBefore,dba0);
	}
	/// <summary>
	/// Groups the requested field ids by table. For example "5,6,9", where 5 and 6 belong to table
	/// 3 and 9 to table 4, gives {3: "5,6", 4: "9"}. Then one read per table is made. Ids not found
	/// in ts are dropped.
	/// </summary>
	internal void GetExcelScriptData_(ESRtTables ts, string rtfIds, string rcId, ref System.Collections.Generic.Dictionary<string, object> dataDict, bool addDtBefore = false, CLDBCommon.IDBAccessor dba = null)
	{
        string[] rtfIdArr = rtfIds.Split(',');
        int id = 0;
		ESRtField fld = null;
		ESRtTable tab = null;

		Dictionary<int, string> rttIdFldIdsDict = new Dictionary<int, string>();
		for (int i = 0; i <= rtfIdArr.Length - 1; i++)
		{
			id = int.Parse(rtfIdArr[i]);
			fld = ts.FindFld(id);
			if (fld != null)
			{
				int rttId = fld.RttId;
				tab = ts.ItemById(rttId);
				if (!rttIdFldIdsDict.ContainsKey(rttId))
				{
					rttIdFldIdsDict.Add(rttId, id.ToString());
				}
				else
				{
					rttIdFldIdsDict[rttId] += "," + id.ToString();
				}
			}
		}
        CLDBCommon.IDBAccessor dba0 = dba;
        if(dba0 == null)
        {
            dba0 = DBHelper.CreateDba2Local(m_sLocalDbKey);
        }
        foreach (int rttId in rttIdFldIdsDict.Keys)
		{
			tab = ts.ItemById(rttId);
			GetExcelScriptData_(tab, rttIdFldIdsDict[rttId], rcId, ref dataDict, addDtBefore, dba0);
		}
	}
	/// <summary>
	/// Reads the requested "F" columns for rows whose kk equals rcId and stores each value in
	/// dataDict. The key is the column name, prefixed with "T&lt;Id&gt;." when addDtBefore is set.
	/// When several rows match, their values are joined with commas under the same key.
	/// </summary>
	internal void GetExcelScriptData_(ESRtTable tabParent, string rtfIds, string rcId, ref System.Collections.Generic.Dictionary<string, object> dataDict, bool addDtBefore = false, CLDBCommon.IDBAccessor dba = null)
	{
        CLDBCommon.IDBAccessor dba0 = dba;
        if (dba0 == null)
        {
            dba0 = DBHelper.CreateDba2Local(m_sLocalDbKey);
        }
        BOTable tab = tabParent.GetBOTable();
        tab.Connect(dba0);
		tab.SetFilter("kk", rcId, "=");
		// "5,6" becomes "F5,F6", the column list of the read.
		string fldList = "F" + rtfIds.Replace(",",",F");
		CLDBCommon.IESRecordset rs = null;
		try
		{
			rs = tab.GetRs(false, fldList, "", 0, false, false, false);
            string fldKey = "";
            object dataVal = "";
            while (!rs.eof)
            {
                for (int ifld = 0; ifld < rs.fieldCount; ifld++)
                {
                    fldKey = (addDtBefore ? "T" + tabParent.Id.ToString() + "." : "") + rs.get_fieldName(ifld);
                    dataVal = rs.get_fields(ifld, System.Reflection.Missing.Value);
                    if(rs.get_fieldType(ifld) == CLDBCommon.ESDataTypes.esDatetime&&dataVal!=null)
                    {
                        // The field id is the column name without its leading "F". A pure-date
                        // field keeps the text before the first space; a pure-time field keeps the
                        // second space-separated piece.
                        if(tabParent.Fields.ItemById(int.Parse(rs.get_fieldName(ifld).Substring(1))).TimeFmt == CESEnum_TimeFmt.pureDate)
                        {
                            dataVal = dataVal.ToString().Split(' ')[0];
                        }
                        else if(tabParent.Fields.ItemById(int.Parse(rs.get_fieldName(ifld).Substring(1))).TimeFmt == CESEnum_TimeFmt.pureTime)
                        {
                            dataVal = dataVal.ToString().Split(' ')[1];
                        }
                    }
                    if (!dataDict.ContainsKey(fldKey))
                    {
                        dataDict.Add(fldKey, dataVal);
                    }
                    else
                    {
                        dataDict[fldKey] = string.Concat(dataDict[fldKey], ",", dataVal);
                    }
                }
                rs.MoveNext();
            }
		}
		catch (Exception ex)
		{
			ThrowError("Error in ESRtTable.GetLocalData: " + ex.Message);
		}
		finally
		{
			// The empty using block disposes rs on the way out; a null rs is skipped by the using
			// statement.
			using (rs)
			{
			}
		}
	}
	/// <summary>
	/// Produces the XML of the given tables. For web output it first collects, per field, the ids
	/// of the rules that fill it, taking rtId from the first table when none is given. That map is
	/// passed to the collection's GenerateXML.
	/// </summary>
	public string GenerateXML(ESRtTables tabs, bool forWeb=false,int wtfId=0,string fldsHasAuth="",string rtId="",string fldIdsHasAutoIdBeforeSave="")
	{
        Dictionary<string, string> rgpFillDefs = new Dictionary<string, string>();
        if (forWeb && tabs.Count > 0)
        {
            if(string.IsNullOrEmpty(rtId) && tabs.Count>0)
            {
                rtId = tabs.Item(0).RtId;
            }
            rtFillDefs4Web(rgpFillDefs, rtId, wtfId);
        }
        return tabs.GenerateXML(forWeb, fldsHasAuth, fldIdsHasAutoIdBeforeSave, rgpFillDefs);
    }
	/// <summary>
	/// Fills rgpFillDefs with "F&lt;RtfId&gt;" keys mapped to comma lists of RuleIds, taken from
	/// two rule sources joined by UNION. Rows are ordered by table, field and rule AppOrder, so
	/// each list follows application order. With wtfId &gt; 0 both parts are also limited to rules
	/// attached to that workflow template. The query runs on an accessor created for m_sLocalDbKey.
	/// </summary>
	private void rtFillDefs4Web(Dictionary<string, string> rgpFillDefs, string rtId, int wtfId)
	{
		CLDBCommon.IESRecordset rs = null;
		try
		{
			string SQL = "";
			// AND binds tighter than OR in SQL, so the second op pattern only counts when
			// StartCondSpec also contains "F" followed by the field's RtfId.
			string SQL0 = "select rf.rttId,rf.rtfId,r.ruleId,rf.style,rf.headmark,r.AppOrder" +
			" From ES_v_rtfs rf, ES_RuleRel_Rtfs rela, ES_v_RuleQry r " +
			"where r.rtId=? and r.ruleType in(" + (int)enum_frm_qry_ruleType.val + "," + (int)enum_frm_qry_ruleType.valexp + "," + (int)enum_frm_qry_ruleType.valchk + "," + (int)enum_frm_qry_ruleType.webApiReader + ") and (r.op like ? or r.op like ? and r.StartCondSpec like '%F'||rf.RtfId||'%')  " +
			" and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid ";
			CLDBCommon.cESParams p0 = new CLDBCommon.cESParams();
			p0.SetText(0, "rtId", rtId);
            p0.SetText(1, "op", "%"+1+"%");
            p0.SetText(2, "op", "%"+(int)enum_Rule_RuleOp.refID+"%");
			if (wtfId > 0)
			{
				SQL0 += "and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) ";
                p0.SetInt(3, "tId", wtfId);
			}
			SQL0 += " union ";
			// uninvolved workflow
			SQL0 += " select rf.RttId, rf.RtfId, r.RuleId, rf.Style, rf.HeadMark, r.AppOrder";
			SQL0 += " from ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_AllUpdRules r";
			SQL0 += " where r.rtId=?";
            SQL0 += " and r.op like ? ";
			SQL0 += " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid ";
			if (wtfId > 0)
			{
                // Parameter positions shift with wtfId: with it the second part uses 4, 5, 6 after
                // the workflow id at 3; without it the second part starts at 3.
                p0.SetText(4, "rtId", rtId);
                p0.SetText(5, "op", "%"+5+"%");
				SQL0 += " and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId)";
                p0.SetInt(6, "tId", wtfId);
            }
			else
			{
                p0.SetText(3, "rtId", rtId);
                p0.SetText(4, "op", "%"+5+"%");
            }
			SQL = @"select RttId,RtfId,RuleId,Style,HeadMark,AppOrder from (" + SQL0 + ") q";
			SQL += " order by q.rttId,q.rtfId,q.appOrder";
            var dba0 = DBHelper.CreateDba2Local(m_sLocalDbKey);
            rs = dba0.ExecQuery(SQL, p0);
            if (rs.eof)
			{
				return;
			}
			while (!rs.eof)
			{
				// Column 1 is RtfId and column 2 RuleId in the outer select.
				string key = "F" + rs.get_fieldsInt(1).ToString();
				if (rgpFillDefs.ContainsKey(key))
				{
					string val = rgpFillDefs[key] + "," + rs.get_fieldsText(2);
					rgpFillDefs[key] = val;
				}
				else
				{
					rgpFillDefs.Add(key, rs.get_fieldsText(2));
				}
				rs.MoveNext();
			}
		}
		catch (Exception saveEx)
		{
			throw saveEx;
		}
		finally
		{
            using (rs)
            {
                if (rs != null)
                {
                    rs.Close();
                }
            }
		}
	}
	/// <summary>
	/// Replaces ids with names throughout one table so its export can be read in another system:
	/// lookup-table and field names, link parameters and URL placeholders, data-domain properties,
	/// descriptions of standards, signature bindings and barcode bindings. ts must hold the tables
	/// of the same template, since field and table ids are looked up there. Unresolvable link
	/// parameters are removed, and other missing lookups throw.
	/// </summary>
	private void GetMoreInfo4Export_(ref ESRtTable t,ESRtTables ts)
	{
		t.OpMergeFld();
		// init
		ESDBTableRepo edtrepo = new ESDBTableRepo();
		edtrepo.Connect(m_oDba);
		ESDBTable edt = null;
        ESDBField fld0 = null;
        foreach (ESRtField fld in t.Fields)
		{
			// A non-zero FpTmpTable is a data-table id. Its name and the names of the linked and
			// display fields are copied into the export-only m_ properties.
			if (fld.FpTmpTable != 0)
			{
				edt = edtrepo.GetOne(fld.FpTmpTable, true, false,false);
				if (edt == null)
				{
					ThrowError(edtrepo.ErrInfo);
				}
				fld.m_FpTmpTable = edt.Name;
				fld0 = edt.Fields.ItemById(fld.FpTmpFldId);
				if (fld0 != null)
				{
					fld.m_FpTmpFld = fld0.Name;
				}
				fld0 = edt.Fields.ItemById(fld.ShowFld);
				if (fld0 != null)
				{
					fld.m_ShowFld = fld0.Name;
				}
			}
		}
		// replace ids of link parameters with real names
		Dictionary<string, ESRtTables> dict = new Dictionary<string, ESRtTables>();
		ESRtTables fotherTs = null;
		Dictionary<ESRtFldLinks, Enum_LinkType> _links = new Dictionary<ESRtFldLinks, Enum_LinkType>();
		foreach (ESRtField fld in t.Fields)
		{
			if (fld.LinkType != Enum_LinkType.enolink)
			{
				_links.Add(fld.FldLinks, fld.LinkType);
			}
		}
		foreach (ESAttchField fld in t.AttchFields)
		{
			if (fld.LinkType != Enum_LinkType.enolink)
			{
				_links.Add(fld.FldLinks, fld.LinkType);
			}
		}
		// Linked templates are loaded once each into dict, keyed by LinkRtId, before any parameter
		// is rewritten. URL and net-disk links need no other template.
		foreach (ESRtFldLinks _links1 in _links.Keys)
		{
			switch (_links[_links1])
			{
				case Enum_LinkType.eLinkToURL:
					break;

				case Enum_LinkType.eLinkToNetDisk:
					break;

				default:
					foreach (ESRtFldLink lk in _links1)
					{
						if (!dict.ContainsKey(lk.LinkRtId))
						{
							fotherTs = GetAll(lk.LinkRtId, true, false, false);
							dict.Add(lk.LinkRtId, fotherTs);
						}
					}
					break;
			}
		}
		int fldId0 = 0;
		int rtId = 0;
        string newExp = "";
        ESRtField fld2 = null;
        ESRtField fldLinked = null;
        foreach (ESRtFldLinks _links1 in _links.Keys)
		{
			Enum_LinkType aLinkType = _links[_links1];
			foreach (ESRtFldLink lk in _links1)
			{
				lk.LinkParaRaw = "";
				// Each parameter "left=right" has its right id resolved among this template's
				// fields and its left id among the linked template's. A parameter that cannot be
				// resolved is removed from LinkPara, and the rest are collected into LinkParaRaw.
				foreach (string s in lk.LinkPara.Split(','))
                {
                    newExp = s;
                    ParseLinkPara_(newExp, ref fldId0, ref rtId);
					fld2 = ts.FindFld(rtId);
					if (fld2 == null)
					{
						Pubfunc.f_removeItemFromList(newExp, ref lk.LinkPara);
						continue;
					}
					// Replace acts on the text, so id 23 with field Orders.Qty turns "17=23" into
					// "17=Orders.Qty".
					newExp = newExp.Replace(rtId.ToString(), fld2.DtName + "." + fld2.Name);
					switch (aLinkType)
					{
						case Enum_LinkType.eLinkToURL:
							break;

						case Enum_LinkType.eLinkToNetDisk:
							break;

						default:
							fotherTs = dict[lk.LinkRtId];
							fldLinked = fotherTs.FindFld(fldId0);
							if (fldLinked == null)
							{
								Pubfunc.f_removeItemFromList(newExp, ref lk.LinkPara);
								continue;
							}
							newExp = newExp.Replace(fldId0.ToString(), fldLinked.DtName + "." + fldLinked.Name);
							break;
					}
					Pubfunc.f_appItemToList(newExp, ref lk.LinkParaRaw);
				}
			}
			if (aLinkType == Enum_LinkType.eLinkToURL)
			{
				string link2Url = _links1[0].LinkToUrl;
				string newLinkToUrl = "";
				// Placeholders "{id}" in the URL of the first link are swapped for
				// "{Table.Field}": "a{12}b" becomes "a{Orders.No}b". The scan restarts after the
				// opening brace just rewritten.
				if (link2Url.Contains("{"))
				{
					int p0 = link2Url.IndexOf("{");
					int p1 = 0;
					while (p0 > -1)
					{
						p1 = link2Url.IndexOf("}",p0);
						newLinkToUrl = link2Url.Substring(p0, p1 - p0+1);
						newLinkToUrl = newLinkToUrl.Substring(1,newLinkToUrl.Length-2);
						fld2 = ts.FindFld(int.Parse(newLinkToUrl));
						link2Url = link2Url.Substring(0, p0 + 1) + (fld2.DtName+"."+fld2.Name) + link2Url.Substring(p1);
						p0 = link2Url.IndexOf("{", p0 + 1);
					}
				}
				_links1[0].LinkToUrlDesc = link2Url;
			}
		}
        ESDataDomainRepo dataDomainRepo = new ESDataDomainRepo();
        dataDomainRepo.Connect(m_oConnState);
        ESDataDomains dataDomains = dataDomainRepo.GetAll("");
        ESDataDomain dataDomain = null;
        // Fields whose DataType names a known domain get that domain's length, decimals and
        // descriptive flags copied onto their DBField.
        foreach (ESRtField fld in t.Fields)
        {
            dataDomain = dataDomains.Item(fld.DataType);
            if (dataDomain != null)
            {
                fld.DBField.DataDec = dataDomain.DataDec;
                fld.DBField.DataLen = dataDomain.DataLen;
                fld.DBField.Description = dataDomain.Description;
                fld.DBField.MatchPattern = dataDomain.MatchPattern;
                fld.DBField.OtherCanDesign = dataDomain.OtherCanDesign;
                fld.DBField.PreDefined = dataDomain.PreDefined;
            }
        }
        //Standards
        {
            string autoIds = "";
            string dropDowns = "";
            string treeIds = "";
            string listIds = "";
            string bardcodeIds = "";
            string formCtlIds = "";
            // Standard ids are first gathered per kind so each repository is queried once with a
            // comma list. Dynamic standards add their tree and list entries.
            foreach (ESRtField fld in t.Fields)
            {
                switch (fld.StdType)
                {
                    case CESEnum_StdType.stdAutoId:
                        {
                            Pubfunc.f_appItemToList(fld.StdId.ToString(), ref autoIds);
                            break;
                        }
                    case CESEnum_StdType.stdDropdown:
                        {
                            Pubfunc.f_appItemToList(fld.StdId.ToString(), ref dropDowns);
                            break;
                        }
                    case CESEnum_StdType.stdList:
                        {
                            Pubfunc.f_appItemToList(fld.StdId.ToString(), ref listIds);
                            break;
                        }
                    case CESEnum_StdType.stdTree:
                        {
                            Pubfunc.f_appItemToList(fld.StdId.ToString(), ref treeIds);
                            break;
                        }
                    case CESEnum_StdType.stdDynamic:
                        {
                            foreach(ESRtFldStd _std in fld.FldStdList)
                            {
                                switch (_std.StdType)
                                {
                                    case CESEnum_StdType.stdTree:
                                        {
                                            Pubfunc.f_appItemToList(_std.StdId.ToString(), ref treeIds);
                                            break;
                                        }
                                    case CESEnum_StdType.stdList:
                                        {
                                            Pubfunc.f_appItemToList(_std.StdId.ToString(), ref listIds);
                                            break;
                                        }
                                }
                            }
                            break;
                        }
                    case CESEnum_StdType.std2dBarcode:
                        {
                            Pubfunc.f_appItemToList(fld.StdId.ToString(), ref bardcodeIds);
                            break;
                        }
                    case CESEnum_StdType.stdFormControl:
                        {
                            Pubfunc.f_appItemToList(fld.StdId.ToString(), ref formCtlIds);
                            break;
                        }
                }
            }
            ESStdAutoIds auts = new ESStdAutoIds();
            if (!string.IsNullOrEmpty(autoIds))
            {
                ESStdAutoIdRepo stdAutoIdRepo = new ESStdAutoIdRepo();
                stdAutoIdRepo.Connect(m_oDba);
                auts = stdAutoIdRepo.GetAll(autoIds, false);
                if (auts == null)
                {
                    ThrowError(stdAutoIdRepo.ErrInfo);
                }
            }
            ESStdDropdowns dws = new ESStdDropdowns();
            if (!string.IsNullOrEmpty(dropDowns))
            {
                ESStdDropdownRepo stdDropdownRepo = new ESStdDropdownRepo();
                stdDropdownRepo.Connect(m_oDba);
                dws = stdDropdownRepo.GetAll(dropDowns);
                if (dws == null)
                {
                    ThrowError(stdDropdownRepo.ErrInfo);
                }
            }
            ESStdLists lsts = new ESStdLists();
            if (!string.IsNullOrEmpty(listIds))
            {
                CESType_FilterDropdown f2 = new CESType_FilterDropdown();
                f2.Ids = listIds;
                ESStdListRepo stdListRepo = new ESStdListRepo();
                stdListRepo.Connect(m_oDba);
                lsts = stdListRepo.GetAll(f2,true,false);
                if (lsts == null)
                {
                    ThrowError(stdListRepo.ErrInfo);
                }
                // Lists grouped as GrpOther can refer to trees from their list fields. Those tree
                // ids are added before trees are loaded below.
                foreach(ESStdList _list in lsts)
                {
                    if(_list.GrpType == CESEnum_ListGrpType.GrpOther)
                    {
                        for(int iFld = 0; iFld < _list.CountListFld; iFld++)
                        {
                            if(_list.ListFld(iFld).TreeId != 0)
                            {
                                Pubfunc.f_appItemToList(_list.ListFld(iFld).TreeId.ToString(), ref treeIds);
                            }
                        }
                    }
                }
            }
            ESStdTrees trees = new ESStdTrees();
            if (!string.IsNullOrEmpty(treeIds))
            {
                ESStdTreeRepo stdTreeRepo = new ESStdTreeRepo();
                stdTreeRepo.Connect(m_oDba);
                CESType_FilterDropdown filter2 = new CESType_FilterDropdown();
                filter2.Ids = treeIds;
                trees = stdTreeRepo.GetAll(filter2, true, false);
                if (trees == null)
                {
                    ThrowError(stdTreeRepo.ErrInfo);
                }
            }
            ESStd2dBarCodes bcs = new ESStd2dBarCodes();
            if (!string.IsNullOrEmpty(bardcodeIds))
            {
                ESStd2dBarCodeRepo std2dBarCodeRepo = new ESStd2dBarCodeRepo();
                std2dBarCodeRepo.Connect(m_oConnState);
                bcs = std2dBarCodeRepo.GetByIds(bardcodeIds);
                if (std2dBarCodeRepo.ErrNumber != 0)
                {
                    ThrowError(std2dBarCodeRepo.ErrInfo);
                }
            }
            ESStdFormControls frmctls = new ESStdFormControls();
            if(!string.IsNullOrEmpty(formCtlIds))
            {
                ESStdFormControlRepo stdFormCtlRepo = new ESStdFormControlRepo();
                stdFormCtlRepo.Connect(m_oDba);
                frmctls = stdFormCtlRepo.GetAll(formCtlIds);
                if (frmctls == null)
                {
                    ThrowError(stdFormCtlRepo.ErrInfo);
                }
            }
            ESStdList std = null;
            foreach (ESRtField fld in t.Fields)
            {
                foreach(ESRtFldStd _std in fld.FldStdList)
                {
                    switch (_std.StdType)
                    {
                        case CESEnum_StdType.stdAutoId:
                            {
                                if(auts.ContainsId(_std.StdId))
                                {
                                    _std.StdDesc = auts.ItemById(_std.StdId).ToExportDesc();
                                }
                                break;
                            }
                        case CESEnum_StdType.stdDropdown:
                            {
                                if (dws.ContainsId(_std.StdId))
                                {
                                    _std.StdDesc = dws.ItemById(_std.StdId).ToExportDesc();
                                }
                                break;
                            }
                        case CESEnum_StdType.stdTree:
                            {
                                if(trees.ContainsId(_std.StdId))
                                {
                                    _std.StdDesc = trees.ItemById(_std.StdId).ToExportDesc();
                                }
                                break;
                            }
                        case CESEnum_StdType.stdList:
                            {
                                if(lsts.ContainsId(_std.StdId))
                                {
                                    std = lsts.ItemById(_std.StdId);
                                    _std.StdDesc = std.ToExportDesc(trees);
                                    // List fill mappings are also turned into names by
                                    // caseNodeFlds.
                                    _std.ListFillDesc = caseNodeFlds(_std.ListFill, std, t);
                                }
                                break;
                            }
                        case CESEnum_StdType.std2dBarcode:
                            {
                                if(bcs.ContainsId(_std.StdId))
                                {
                                    _std.StdDesc = bcs.ItemById(_std.StdId).ToExportDesc(st.loginInfo.workDir);
                                }
                                break;
                            }
                        case CESEnum_StdType.stdSignature:
                            {
                                if(!string.IsNullOrEmpty(_std.FldSign.BindRtfIds))
                                {
                                    // BindRtfIds is "rttId.rtfId" entries separated by "||". Each
                                    // is turned into "Table.Field" and appended to BindRtfNames
                                    // with the same separator.
                                    string[] _refs = _std.FldSign.BindRtfIds.Split(new string[] { "||" }, StringSplitOptions.RemoveEmptyEntries);
                                    int rttId = 0;
                                    int rtfId = 0;
                                    foreach(string ref0 in _refs)
                                    {
                                        rttId = int.Parse((ref0.Split('.'))[0]);
                                        rtfId = int.Parse((ref0.Split('.'))[1]);
                                        Pubfunc.f_appItemToList(ts.ItemById(rttId).Name+"."+ts.ItemById(rttId).Fields.ItemById(rtfId).Name,ref _std.FldSign.BindRtfNames, "||");
                                    }
                                }
                                break;
                            }
                        case CESEnum_StdType.stdFormControl:
                            {
                                if(frmctls.ContainsId(_std.StdId))
                                {
                                    _std.StdDesc = frmctls.ItemById(_std.StdId).ToExportDesc();
                                }
                                break;
                            }
                    }
                }
            }
            foreach(ESRtField fld in t.Fields)
            {
                if(fld.HasBindFld)
                {
                    fld2 = null;
                    foreach(ESRtFldStd _std in fld.FldStdList)
                    {
                        foreach(ESRtFldStd_BindTo bdTo in _std.BindList)
                        {
                            fld2 = ts.FindFld(bdTo.BindRtfId);
                            if(fld2 != null)
                            {
                                bdTo.BindDtName = fld2.DtName;
                            }
                        }
                    }
                    // For a 2D barcode linked to another template, each binding's Content gets the
                    // name of the other template's table holding that part id as a prefix.
                    if(fld.StdType==CESEnum_StdType.std2dBarcode && fld.FldStdList[0].LinkType != CesEnum_2dBarcodeLinkType.None)
                    {
                        fotherTs = GetRtTablesOnRt(fld.FldStdList[0].LinkRtId);
                        foreach(ESRtFldStd_BindTo bdTo in fld.FldStdList[0].BindList)
                        {
                            ESRtTable foreigh1 = fotherTs.Find(b => b.Fields.Exists(c => c.Id == bdTo.PartId));
                            if(foreigh1 != null)
                            {
                                bdTo.Content = foreigh1.Name + "." + bdTo.Content;
                            }
                        }
                    }
                }
            }
        }
	}
	/// <summary>
	/// Parses a link parameter "left=right[:target]". The part after ':' is ignored, the left
	/// number goes to fldid and the right number to rtId. For example "17=23:x" gives 17 and 23.
	/// Without '=' both stay 0, and TryParse also leaves 0 for text that is not a number.
	/// </summary>
	private void ParseLinkPara_(string exprTemplate, ref int fldid, ref int rtId)
	{
		fldid = 0;
		rtId = 0;
		int i1 = -1;
		i1 = exprTemplate.IndexOf(':');
		if (i1 >= 0)
		{
			// delete target of reference
			exprTemplate = exprTemplate.Substring(0,i1);
		}
		i1 = exprTemplate.IndexOf('=');
		if (i1 < 0)
		{
			return;
		}
		string tabFld1 = exprTemplate.Substring(0, i1);
		string tabFld2 = exprTemplate.Substring(i1 + 1);
        int.TryParse(tabFld1, out fldid);
        int.TryParse(tabFld2, out rtId);
	}
	/// <summary>
	/// Converts a list fill mapping "listFld[:order]-&gt;rtfId,..." to names. For example
	/// "3:1-&gt;57" becomes "Code:1-&gt;Qty" when list field 3 is named Code and table field 57 is
	/// named Qty. The order suffix keeps its colon, and ids that are not found are left as numbers.
	/// An empty input gives "".
	/// </summary>
	private string caseNodeFlds(string s,ESStdList std,ESRtTable t)
    {
        if(string.IsNullOrEmpty(s))
        {
            return "";
        }
        string s0 = "";
        string[] s1 = s.Split(',');
        string s2 = "";
        string s3 = "";
        int index1 = -1;
        string sOrder = "";
        int fldIdFill = 0;
		for (int i = 0; i < s1.Length; i++)
        {
            Pubfunc.SplitStr(s1[i], "->", ref s2, ref s3);
            index1 = s2.IndexOf(":");
            if (index1 < 0)
            {
                sOrder = "";
            }
            else
            {
                sOrder = s2.Substring(index1);
                s2 = s2.Substring(0, index1);
            }
            int.Parse(s2);
			if(std.ListFld(s2)!=null)
			{
				s2 = std.ListFld(s2).FldName;
			}
			fldIdFill = int.Parse(s3);
			if(t.Fields.ContainsId(fldIdFill))
			{
				s3 = t.Fields.ItemById(fldIdFill).Name;
			}
            Pubfunc.f_appItemToList(string.Format("{0}{1}->{2}", s2,sOrder, s3), ref s0, ",");
        }
        return s0;
    }
	/// <summary>
	/// Queues one select per created table with fields and runs them as a batch on a new accessor
	/// built from m_oConnState. That accessor is handed back through dba, where the batch results
	/// can be read. Each select lists the RealNames of non-virtual fields (none with sysFldsOnly)
	/// plus the case, row and column system columns, for rows of rtId. With rcIds, rows are limited
	/// to those cases and ordered by case and row.
	/// </summary>
	public bool GetRtData(ref CLDBCommon.IDBAccessor dba, string rtId, ESRtTables rtts, bool sysFldsOnly = false,string rcIds="")
	{
		ESRtTable t = null;
		string SQL = "";
		CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
		// Parameters bind in order of appearance: RtId first for ExcelServerRtId=?, then one RcId
		// per "?" in the in-list. "a,b" gives "in (?,?)".
		DBHelper.SetCol(ref parameters, "RtId", rtId);
		string rcIdList = "";
		if (!string.IsNullOrEmpty(rcIds))
		{
			string[] rcIdArr = rcIds.Split(',');
			for (int i = 0; i < rcIdArr.Length; i++)
			{
				rcIdList += (i == 0 ? "?" : ",?");
				DBHelper.SetCol(ref parameters, "RcId" + i.ToString(), rcIdArr[i]);
			}
		}

		string fldList = "";
		try
		{
			dba = DBHelper.CreateDba(m_oConnState);
			dba.BeginQueryBatch();
			for (int iRtt = 0; iRtt <= rtts.Count - 1; iRtt++)
			{
				t = rtts.Item(iRtt);
				if (t.Created && t.Fields.Count != 0)
				{
					fldList = "";
					if (!sysFldsOnly)
					{
						foreach (ESRtField fld in t.Fields)
						{
							if (!fld.IsVirtual)
							{
								Pubfunc.f_appItemToList(fld.RealName, ref fldList);
							}
						}
						if (!string.IsNullOrEmpty(fldList))
						{
							fldList = fldList + ",";
						}
					}
					fldList += "ExcelServerRcId,ExcelServerRn,ExcelServerCn";
					SQL = "select {0} from {1} where ExcelServerRtId=?";
					if(!string.IsNullOrEmpty(rcIds))
					{
						SQL += " and ExcelServerRcId in (" + rcIdList + ")";
						SQL += " order by ExcelServerRcId, ExcelServerRn";
					}
					SQL = string.Format(SQL, fldList, t.RefName);
					dba.ExecQuery(SQL, parameters);
				}
			}
			dba.ExecQueryBatch();
			return true;
		}
		catch (Exception ex)
		{
			SetErr("Error in ESRtTable.GetRtData: " + ex.Message);
			return false;
		}
	}
	/// <summary>
	/// Replaces the stored rows of one case rcId in one table with data, one dictionary per row
	/// keyed by field id plus optional "rn" and "cn". Simple tables take only the first entry. When
	/// a row already exists, the fields present in that entry are updated in place; otherwise all
	/// rows of the case are deleted and reinserted. With a workflow, the WiId is kept from existing
	/// rows or read from the case record.
	/// </summary>
	public bool UpdateRtData(ESRtTable rtt, string rtId, string rcId,bool hasWf, List<Dictionary<string, string>> data)
	{
        ClearErr();
        bool inTrans = false;
		try
		{
			BeginTrans(ref inTrans);
			BOTable repCaseTb = rtt.GetExcuBOTable(m_oDba.DBMSType, "", true);
			repCaseTb.JoinTrans(this);
			repCaseTb.SetFilter("ExcelServerRcId", rcId,"=");
			bool rowAlreadyExists = false;
			string wiId = "";
			int rcIdNum = data.Count;
			if (rtt.Style != CESEnum_TabStyle.simple)
			{
				if (!repCaseTb.GetList(false, "", "ExcelServerRn,ExcelServerCn"))
				{
					ThrowError(repCaseTb.ErrInfo);
				}
				// The row buffer is grown or shrunk to exactly data.Count rows, so row i of data
				// lands in buffer row i.
				if (rcIdNum > repCaseTb.RecordNum)
				{
					repCaseTb.AddNewRecord(rcIdNum - repCaseTb.RecordNum);
				}
				else if (rcIdNum < repCaseTb.RecordNum)
				{
					repCaseTb.RemoveRecord(rcIdNum, repCaseTb.RecordNum - rcIdNum);
				}
				if (hasWf && repCaseTb.RecordNum>0)
				{
					wiId = repCaseTb.GetFldText("ExcelServerWiId", 0);
				}
			}
			else
			{
				rcIdNum = 1;
				if (!repCaseTb.GetOne("ExcelServerWiId", false))
				{
					ThrowError(repCaseTb.ErrInfo);
				}
				rowAlreadyExists = repCaseTb.RecordNum>0;
				if (hasWf && repCaseTb.RecordNum>0)
				{
					wiId = repCaseTb.GetFldText("ExcelServerWiId", 0);
				}
			}
			if(hasWf && string.IsNullOrEmpty(wiId))
			{
				cRepCaseRepo caseRepo = new cRepCaseRepo();
				caseRepo.Connect(st);
				cRepCase _case = caseRepo.GetOne(rcId);
				if (_case == null)
				{
					ThrowError(caseRepo.ErrInfo);
				}
				wiId = _case.WiId;
			}
			string fldListNeedBeUpdatedOnlyIfAllInsertedYet = "";
			string fldList = "";
			// The system columns always belong to the insert list; the field names follow.
			string ignoredFlds = "ExcelServerRtId,ExcelServerRcId,ExcelServerRn,ExcelServerCn,ExcelServerWiId,ExcelServerCHG,ExcelServerRC1";
			Pubfunc.f_appItemToList(ignoredFlds,ref fldList);
			object fullName = null;
			int rowNum = 0;
			int rn = 0;
			int cn = 0;
			bool ifEncrypt = false;
			Dictionary<string, string> dict;
			for (int i = 0; i <= rcIdNum - 1; i++)
			{
				dict = data[i];
				// Without "rn" rows are numbered 1, 2, 3 in data order; without "cn" the column
				// number is 0.
				if (dict.ContainsKey("rn"))
				{
					rn = int.Parse(dict["rn"]);
				}
				else
				{
					rn = rowNum + 1;
				}
				if (dict.ContainsKey("cn"))
				{
					cn = int.Parse(dict["cn"]);
				}
				else
				{
					cn = 0;
				}
				repCaseTb.SetFldValue("ExcelServerRtId", rtId, rowNum);
				repCaseTb.SetFldValue("ExcelServerRcId", rcId, rowNum);
				repCaseTb.SetFldValue("ExcelServerRn", rn, rowNum);
				repCaseTb.SetFldValue("ExcelServerCn", cn, rowNum);
				repCaseTb.SetFldValue("ExcelServerWiId", wiId, rowNum);
				repCaseTb.SetFldValue("ExcelServerCHG", 0, rowNum);
				repCaseTb.SetFldValue("ExcelServerRC1", "", rowNum);
				foreach (ESRtField fld in rtt.Fields)
				{
					if (!fld.IsIdentity && !fld.IsVirtual) // identity field is not allowed to set value
					{
						// The column lists are built from the first row only, so every row is
						// written with the columns the first row had.
						if (i == 0)
						{
							// all rows should have the same columns
							Pubfunc.f_appItemToList(fld.Name, ref fldList);
							if (dict.ContainsKey(fld.Id.ToString()))
							{
								Pubfunc.f_appItemToList(fld.Name, ref fldListNeedBeUpdatedOnlyIfAllInsertedYet);
							}
						}
						if (dict.ContainsKey(fld.Id.ToString()))
						{
							fullName = dict[fld.Id.ToString()];
							if(fullName==null)
							{
								// Null text, picture and link values are stored as empty strings;
								// other types keep null.
								if(fld.BaseType == CESEnum_BaseType.esBaseTypeString||fld.BaseType == CESEnum_BaseType.esBaseTypePic||fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
								{
									fullName = "";
								}
							}
							if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate && fld.TimeFmt == CESEnum_TimeFmt.pureTime && fullName!=null)
							{
								DateTime tm;
								// A pure-time value has its date part pinned to 30 Dec 1899,
								// keeping only hours, minutes and seconds. A value already in 1899
								// is left alone.
								if(DateTime.TryParse(fullName.ToString(), out tm) && tm.Year!=1899)
								{
									fullName = new DateTime(1899, 12, 30, tm.Hour, tm.Minute, tm.Second);
								}
							}
							ifEncrypt = false;
							if(fld.DataEncrypt)
							{
								// Only text and long-text fields flagged DataEncrypt are
								// encrypted, and the flag is passed on to SetFldValue.
								if(fld.BaseType == CESEnum_BaseType.esBaseTypeString||fld.BaseType == CESEnum_BaseType.esBaseTypeNText)
								{
									ifEncrypt = true;
									fullName = DBHelper.DataEncryptSM4(fullName);
								}
							}
							repCaseTb.SetFldValue(fld.Name, fullName, rowNum,  false, null, Enum_FldValueState.normal, true,ifEncrypt, true);
						}
					}
				}
				rowNum += 1;
			}
			// Only a simple table with an existing row is updated in place, and only for the
			// fields the data supplied.
			if (rtt.Style == CESEnum_TabStyle.simple && rowAlreadyExists!=false)
			{
				if (!repCaseTb.UpdateByFilter(fldListNeedBeUpdatedOnlyIfAllInsertedYet,rtt.SupportTrans))
				{
					ThrowError(repCaseTb.ErrInfo);
				}
			}
			else
			{
				if (!repCaseTb.Delete(true, 0, rtt.SupportTrans))
				{
					ThrowError(repCaseTb.ErrInfo);
				}
				if (!repCaseTb.Add2DB(-1, fldList, false,rtt.SupportTrans))
				{
					ThrowError(repCaseTb.ErrInfo);
				}
			}
			if (!CommitTrans(ref inTrans))
			{
				ThrowError(repCaseTb.ErrInfo);
			}
			return true;
		}
		catch (Exception ex)
		{
			SetErr(ex.Message);
			RollbackTrans(ref inTrans);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
		}
	}
    /// <summary>
    /// Writes the same field values into many cases of a template at once, then stamps the last
    /// filler on each case and logs the action. data maps field id to value. Ids not found in rtts
    /// are dropped, and encrypted text fields are encrypted first. Case ids are processed in
    /// batches of 2000. Empty rcIds or data returns true without work.
    /// </summary>
    public bool BatchUpdCaseData(string rtId, ESRtTables rtts, string rcIds, int userId, string userName, Dictionary<int, string> data)
    {
        ClearErr();
        if (string.IsNullOrEmpty(rcIds))
        {
            return true;
        }
        if(data==null || data.Count == 0)
        {
            return true;
        }
        bool inTrans = false;
        try
        {
            BeginTrans(ref inTrans);

            cTmpRepo tempRepo = new cTmpRepo();
            tempRepo.Connect(st);
            cTmp tmpTable = tempRepo.GetOne(rtId);
            if (tmpTable == null)
            {
                ThrowError(tempRepo.ErrInfo);
            }

            ESRtField tmpFld = null;
            Dictionary<int, string> data4Upd = new Dictionary<int, string>();
            string dataCol = "";
            foreach (int fldId in data.Keys)
            {
                tmpFld = rtts.FindFld(fldId);
                if (tmpFld != null)
                {
                    if (!tmpFld.IsVirtual)
                    {
                        if(tmpFld.BaseType==CESEnum_BaseType.esBaseTypeString || tmpFld.BaseType==CESEnum_BaseType.esBaseTypeNText)
                        {
                            if(tmpFld.DataEncrypt)
                            {
                                dataCol = DBHelper.DataEncryptSM4(data[fldId]);
                                // An encrypted value longer than the field length is refused with
                                // ESUserInputException 10105 before anything is written.
                                if (tmpFld.L > 0 && dataCol.Length > tmpFld.L)
                                {
                                    throw new ESUserInputException(10105,new string[] {tmpFld.Name,tmpFld.L.ToString(),dataCol});
                                }
                                data4Upd.Add(fldId, DBHelper.DataEncryptSM4(data[fldId]));
                                continue;
                            }
                        }
                    }
                    data4Upd.Add(fldId, data[fldId]);
                }
            }
            data = data4Upd;
            bool hasWf = tempRepo.hasWorkflow(rtId);
            string[] rcIdArr = rcIds.Split(',');
            string fldList = "";
            BOTable tabUpdate = null;
            BOTable wiTab = null;
            int batchStart = 0;
            foreach(ESRtTable t in rtts)
            {
                if(t.Created)
                {
                    batchStart = 0;
                    fldList = "";
                    tabUpdate = t.GetExcuBOTable(m_oDba.DBMSType, "",true);
                    tabUpdate.JoinTrans(this);
                    if (hasWf)
                    {
                        wiTab = t.GetExcuBOTable(m_oDba.DBMSType, "_wi", true);
                        wiTab.JoinTrans(this);
                    }
                    // Values go into row 0 of the table object and are applied to every matched
                    // case by UpdateByFilter. Identity and virtual fields are never written.
                    foreach (ESRtField f in t.Fields)
                    {
                        if (!f.IsVirtual && !f.IsIdentity&&data.ContainsKey(f.Id))
                        {
                            Pubfunc.f_appItemToList(f.Name, ref fldList);
                            tabUpdate.SetFldValue(f.Name, data[f.Id],0);
						    if (hasWf)
						    {
							    wiTab.SetFldValue(f.Name, data[f.Id],0);
						    }
                        }
                    }
                    if (!string.IsNullOrEmpty(fldList))
                    {
                        for (int i = 0; i < rcIdArr.Length; i++)
                        {
                            // The first id of each batch opens a new "in" filter and the rest are
                            // appended. The update runs every 2000 ids and at the last one, so
                            // 4500 ids give batches of 2000, 2000 and 500.
                            if (batchStart == 0)
                            {
                                tabUpdate.SetFilter("ExcelServerRcId", rcIdArr[i], "in");
                                if (hasWf)
                                {
                                    wiTab.SetFilter("ExcelServerRcId", rcIdArr[i], "in");
                                }
                            }
                            else
                            {
                                tabUpdate.AddValue2Filter("ExcelServerRcId", rcIdArr[i]);
                                if (hasWf)
                                {
                                    wiTab.AddValue2Filter("ExcelServerRcId", rcIdArr[i]);
                                }
                            }
                            batchStart++;
                            if (batchStart == 2000 || i == rcIdArr.Length - 1)
                            {
                                if (!tabUpdate.UpdateByFilter(fldList))
                                {
                                    ThrowError(tabUpdate.ErrInfo);
                                }
                                if (hasWf&& !wiTab.UpdateByFilter(fldList))
                                {
                                    ThrowError(wiTab.ErrInfo);
                                }
                                batchStart = 0;
                            }
                        }
                    }
                }
            }
            string SQL = "update ES_RepCase set lstFiller=?,lstFillerName=?,lstFillDate=?";
            string SQLBase = SQL;
            CLDBCommon.cESParams p0 = null;
            string rcIds1 = "";
            // The same batching for the case stamp: parameters 0 to 2 are filler id, name and
            // time, and 3 onward are the case ids, matching the "RcId = ?" terms joined with " or
            // ".
            for (int b = 0; b < rcIdArr.Length; b += 2000)
            {
                int cnt = Math.Min(2000, rcIdArr.Length - b);
                rcIds1 = "";
                for(int i = 0;i < cnt;i++)
                {
                    rcIds1 += (i == 0 ? "" : " or ") + "RcId = ?";
                }
                SQL = SQLBase + " where " + rcIds1;
                p0 = new CLDBCommon.cESParams();
                p0.SetInt(0, "lstFiller", userId);
                p0.SetText(1, "lstFillerName", userName);
                p0.SetDate(2, "lstFillDate", DateTime.Now);
                for (int i = 0; i < cnt; i++)
                {
                    p0.SetText(3 + i, "RcId", rcIdArr[b + i]);
                }
                if (!m_oDba.ExecSql(ref SQL, p0))
                {
                    ThrowError(m_oDba.errDescription);
                }
            }
			// Text for resource R23813, with the literal as fallback, is used for one log entry
			// per case and one summary entry holding the template name and the id list.
			string opDesp = ResourceExternal.LoadResString("R23813", "批量修改表单");
			for (int i = 0; i < rcIdArr.Length; i++)
            {
                DBHelper.LogAction(m_oDba, st, opDesp, opDesp, rtId, rcIdArr[i], "", CESEnum_LogType.UserOperation);
            }
			string personContent = "";
			personContent = tmpTable.RtName + "," + rcIds;
            DBHelper.LogAction(m_oDba, st, opDesp, personContent, rtId, "", "", CESEnum_LogType.UserOperation);
            return CommitTrans(ref inTrans);
        }
        catch (Exception ex)
        {
            SetErr(ex.Message);
            RollbackTrans(ref inTrans);
            return false;
        }
        finally
        {
            EndTrans(inTrans);
        }
    }
	/// <summary>
	/// Applies encryption changes to the stored data of a table's fields in one transaction. On
	/// success the _0 snapshots take the new flags. On failure, the finally block puts the fields'
	/// DataEncrypt and DataDecrypt back to their snapshots and writes those two columns in a second
	/// transaction. Errors there are only recorded.
	/// </summary>
	public bool EncryptChange(ref ESRtTable t)
	{
        ClearErr();
        bool inTrans = false;
		bool done = false;
		try
		{
			BeginTrans(ref inTrans);
			rtFieldRepo.EncryptFields(t.Name, t.Fields, Enum_DataEncrypt_TriggerType.ByEncryptChange);
			done = CommitTrans(ref inTrans);
			return done;
		}
		catch (Exception ex)
		{
			RollbackTrans(ref inTrans);
			SetErr(ex.Message);
			return false;
		}
		finally
		{
			EndTrans(inTrans);
			// done is set only by a successful commit, so an exception and a failed commit both
			// lead to the restore branch.
			if(done)
			{
				foreach(ESRtField fld in t.Fields)
				{
					fld.DataEncrypt_0 = fld.DataEncrypt;
					fld.DataDecrypt_0 = fld.DataDecrypt;
				}
			}
			else
			{
                try
                {
                    BeginTrans(ref inTrans);
                    ESDBFieldRepo ESDbFldRepo = new ESDBFieldRepo();
                    ESDbFldRepo.JoinTrans(this);
                    ESDBField ESDbFld = null;
                    foreach (ESRtField fld in t.Fields)
                    {
                        // Only fields whose flag actually changed are restored and written back.
                        if (fld.DataEncrypt != fld.DataEncrypt_0)
                        {
                            fld.DataEncrypt = fld.DataEncrypt_0;
                            fld.DataDecrypt = fld.DataDecrypt_0;
                            ESDbFld = fld.DBField;
                            ESDbFldRepo.UpdateOneField(ESDbFld,"DataEncrypt,DataDecrypt");
                        }
                    }
                    CommitTrans(ref inTrans);
                }
                catch(Exception ex)
                {
                    SetErr(ex.Message);
                }
                finally
                {
                    EndTrans(inTrans);
                }
			}
		}
	}
}
