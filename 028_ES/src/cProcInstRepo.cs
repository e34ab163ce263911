public partial class cProcInstRepo : BOSet1
{
	/// <summary>
	/// Declares the schema of the set in one pass: the ES_WfCase main table, then fourteen
	/// sub-tables, each followed by its fields and, for three of them, an AddFk link. Every
	/// statement is a call to the base class's SetMainTable, AddFldInMain, AddSubTable, AddFldInSub
	/// or AddFk. Sub-table fields and links name their table by string, so each AddSubTable call
	/// comes before the fields that use its name, and the strings must match exactly. In every
	/// table, each BInt and DateTime field passes 0 in the numeric argument; only WString fields
	/// ever get a non-zero value there.
	/// </summary>
	protected override void Init_()
	{
		//主表
		base.SetMainTable("ES_WfCase", "", "", "", "", "");
		// PiId is the only main-table field with true in the boolean right after the numeric
		// argument. It is also the field that the ES_WorkItem and ES_v_WiLinkDesc sub-tables are
		// tied to by AddFk below, so renaming it means changing both AddFk calls as well. All five
		// main fields pass the same ES_HomeInfo_Id display-name lookup, so they share one label.
		base.AddFldInMain("PiId", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		// PId is the main-table field that ES_v_WfSelfAclUser is linked on through its own AddFk.
		// It is declared BInt both here and in that view, and it is also carried as a BInt by
		// ES_v_WiList.
		base.AddFldInMain("PId", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("InitDate", CLDBCommon.ESDataTypes.DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		// InitUser is a BInt id, the same type used for the person ids (CreBy, ComBy, CheckoutBy,
		// RtnBy) in ES_WorkItem.
		base.AddFldInMain("InitUser", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		// The main table's State is a separate definition from the State fields that several
		// sub-tables declare under their own names; ES_SmQSend spells its field in lowercase as
		// state.
		base.AddFldInMain("State", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		//主表结束

		//一对多的子表
		//1
		base.AddSubTable("ES_WorkItem", "", "", "", false, BOSet.Enum_SaveAction.add, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_WorkItem and ES_WiTodo are the only sub-tables registered with Enum_SaveAction.add
		// and linked with a cascade delete action; every other sub-table passes
		// Enum_SaveAction.none. WiId is the only ES_WorkItem field flagged true after the numeric
		// argument, and it is the field ES_WiTodo hangs from. Like the main table, and unlike
		// every later sub-table, ES_WorkItem fields reuse the ES_HomeInfo_Id display-name lookup.
		base.AddFldInSub("ES_WorkItem", "WiId", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "RcId", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "TId", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// This PiId is the child side of the AddFk at the end of this block, which pairs it with
		// the main table's PiId. Both are WString with 20 as the numeric argument, so a change to
		// one declaration has to be made to the other as well if the two are to stay alike.
		base.AddFldInSub("ES_WorkItem", "PiId", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "WiType", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "State", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "CreBy", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// Each person is stored as a BInt id plus a WString name given 50, and CreBy and ComBy
		// each get a second _A pair of the same shape directly after them.
		base.AddFldInSub("ES_WorkItem", "CreByName", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "CreBy_A", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "CreByName_A", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "CreDate", CLDBCommon.ESDataTypes.DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "DlDate", CLDBCommon.ESDataTypes.DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "WiDesc", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "ComBy", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "ComByName", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "ComBy_A", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "ComByName_A", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "ComDate", CLDBCommon.ESDataTypes.DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "CheckoutBy", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "CheckoutByName", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// CheckoutBySesId is a WString given 20, unlike the 50 used for the name fields around it.
		base.AddFldInSub("ES_WorkItem", "CheckoutBySesId", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// State1 sits beside State, and both are BInt. The pair is repeated in ES_v_WiList and
		// ES_v_NextWi_1, while ES_v_WiAutoCommit carries only State1.
		base.AddFldInSub("ES_WorkItem", "State1", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "RtnBy", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "RtnByName", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "RtnTime", CLDBCommon.ESDataTypes.DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "RmdTime", CLDBCommon.ESDataTypes.DateTime, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "IsFirst", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "Temp1", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WorkItem", "AutoCommit", CLDBCommon.ESDataTypes.BInt, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// RemindText is the only WString in ES_WorkItem that is given 0 rather than 20, 50 or 500
		// in the numeric argument. The same 0 is used for EmBody in ES_MailQ and ImBody in ES_ImQ.
		base.AddFldInSub("ES_WorkItem", "RemindText", CLDBCommon.ESDataTypes.WString, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// Ties ES_WorkItem to the main table by PiId on both sides, passing Enum_DelAction.cascade
		// and then Enum_DelAction.none. This five-argument form names no parent table, whereas the
		// six-argument call in the next block names ES_WorkItem explicitly.
		base.AddFk("ES_WorkItem", "PiId", "PiId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
		//1 end
		//2
		base.AddSubTable("ES_WiTodo", "", "", "", false, BOSet.Enum_SaveAction.add, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_WiTodo has just two fields, and both carry the true flag after the numeric argument;
		// it is the only table in this method where more than one field has that flag. Each row
		// pairs a WiId with a UserId. Its display names are empty strings rather than the
		// ES_HomeInfo_Id lookup.
		base.AddFldInSub("ES_WiTodo", "WiId", CLDBCommon.ESDataTypes.WString, "", "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_WiTodo", "UserId", CLDBCommon.ESDataTypes.BInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// This six-argument AddFk names ES_WorkItem as the parent, so ES_WiTodo is joined to a
		// work item by WiId rather than to the main table. ES_WorkItem is registered in the block
		// above, before this call refers to it. With cascade passed here too, the declared chain
		// runs from the main table to ES_WorkItem and then to ES_WiTodo.
		base.AddFk("ES_WorkItem", "ES_WiTodo", "WiId", "WiId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
		//2 end
		//3
		base.AddSubTable("ES_v_WiList", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_v_WiList is registered with Enum_SaveAction.none, and none of its fields carries the
		// flag after the numeric argument. Every field passes 0 in the numeric argument, WString
		// fields included. It repeats many ES_WorkItem fields and adds others such as TName,
		// TaskName and RtId. No AddFk is declared for it here.
		base.AddFldInSub("ES_v_WiList", "RcId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "WiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "TName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "TaskName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "CreByName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "CreBy", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "CreDate", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "WiDesc", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "DlDate", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "ComDate", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "State", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "State1", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "TId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "PId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// Both PId and PiId are declared in this view, so a row carries the main table's BInt PId
		// as well as its WString PiId.
		base.AddFldInSub("ES_v_WiList", "PiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "WiType", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "ComBy", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "ComByName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// CheckOutBy and CheckOutByName are written with a capital O here, while ES_WorkItem uses
		// CheckoutBy. Each table's field names are separate string literals, so renaming the field
		// in one table does not change it in the other.
		base.AddFldInSub("ES_v_WiList", "CheckOutBy", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "CheckOutByName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// RtId is declared in ES_v_WiList, ES_v_NextWi_1 and ES_v_WiAutoCommit but not in
		// ES_WorkItem.
		base.AddFldInSub("ES_v_WiList", "RtId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "IfReadOnly", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "ComByName_A", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "RtnBy", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "RtnByName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "RtnTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "IsFirst", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "RmdTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// IfRemind, ReUnit, ReNum, DelFlag, HasGrp, LogoutAfterCommit and SaveRetData are declared
		// only in this view among all the tables in this method. AutoCommit, by contrast, also
		// appears in ES_WorkItem.
		base.AddFldInSub("ES_v_WiList", "IfRemind", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "ReUnit", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "ReNum", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "DelFlag", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "HasGrp", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "AutoCommit", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "LogoutAfterCommit", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "SaveRetData", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiList", "RemindText", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//3 end
		//4
		base.AddSubTable("ES_v_NextWi_1", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// Beside WiId, this view carries a second id field, PrevWiId, where ES_v_PrevWi below uses
		// NextWi, so each row holds two work-item ids. Neither view has an AddFk in this method.
		// This view repeats State, State1, IsFirst, IfReadOnly and RtId from ES_v_WiList.
		base.AddFldInSub("ES_v_NextWi_1", "PrevWiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "WiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "WiType", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "State", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "State1", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "ComByName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "IsFirst", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "IfReadOnly", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_NextWi_1", "RtId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//4 end
		//5
		base.AddSubTable("ES_v_PrevWi", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// Like ES_v_WiList and ES_v_WiAutoCommit, this view carries TName next to TId, while
		// ES_WorkItem holds TId alone.
		base.AddFldInSub("ES_v_PrevWi", "NextWi", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_PrevWi", "WiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_PrevWi", "WiType", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_PrevWi", "TId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_PrevWi", "TName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_PrevWi", "State", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//5 end
		//6
		base.AddSubTable("ES_v_WfSelfAclUser", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_v_WfSelfAclUser pairs the main table's BInt PId with a UserId.
		base.AddFldInSub("ES_v_WfSelfAclUser", "PId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WfSelfAclUser", "UserId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// Passes Enum_DelAction.none for both actions. Unlike the ES_WorkItem and ES_WiTodo links,
		// this link declares no cascade.
		base.AddFk("ES_v_WfSelfAclUser", "PId", "PId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
		//6 end
		//7
		base.AddSubTable("ES_v_WiLinkDesc", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_v_WiLinkDesc holds PrevWiId, WiId and LinkDesc for each PiId, the same pair of
		// work-item ids that ES_v_NextWi_1 carries.
		base.AddFldInSub("ES_v_WiLinkDesc", "PiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiLinkDesc", "PrevWiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiLinkDesc", "WiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiLinkDesc", "LinkDesc", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// This is the same five-argument form used for ES_WorkItem, joined on PiId, but it passes
		// none for both actions instead of cascade.
		base.AddFk("ES_v_WiLinkDesc", "PiId", "PiId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);
		//7 end
		//8
		base.AddSubTable("ES_v_WfStarter", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_v_WfStarter has the same PiId field as ES_v_WiLinkDesc, together with UserId, DeptId
		// and OrgId. Even so, no AddFk is declared for it in this method.
		base.AddFldInSub("ES_v_WfStarter", "PiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WfStarter", "UserId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WfStarter", "DeptId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WfStarter", "OrgId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//8 end
		//9
		base.AddSubTable("ES_v_WfStarterByRc", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_v_WfStarterByRc holds three WString fields, PiId, CreByName and RcId, and has no
		// AddFk.
		base.AddFldInSub("ES_v_WfStarterByRc", "PiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WfStarterByRc", "CreByName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WfStarterByRc", "RcId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//9 end
		//10
		base.AddSubTable("ES_v_WiUserInfo", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_v_WiUserInfo has the same three BInt ids as ES_v_WfStarter but no PiId. None of its
		// fields shares a name with a main-table field.
		base.AddFldInSub("ES_v_WiUserInfo", "UserId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiUserInfo", "DeptId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiUserInfo", "OrgId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//10 end
		//11
		base.AddSubTable("ES_SmQSend", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "ESSystem", "");
		// The three queue tables, ES_SmQSend, ES_MailQ and ES_ImQ, are the only sub-tables that
		// pass ESSystem as the argument after the relation type; all the others pass an empty
		// string there. smId is the only field in the whole method with true in the boolean after
		// CESEnum_SysId.none, and it also carries the flag after the numeric argument.
		base.AddFldInSub("ES_SmQSend", "smId", CLDBCommon.ESDataTypes.BInt, "", "", 0, true, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "appId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "smType", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "creTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "mobilePhone", CLDBCommon.ESDataTypes.WString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "smText", CLDBCommon.ESDataTypes.WString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// relaId is a WString given 20, the value ES_WorkItem uses for its WiId and PiId fields.
		base.AddFldInSub("ES_SmQSend", "relaId", CLDBCommon.ESDataTypes.WString, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "UserId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "userName", CLDBCommon.ESDataTypes.WString, "", "", 300, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "pri", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// The closing fields, state, sendTime, errCount and errDesc, follow a pattern that
		// ES_MailQ repeats with State, sendTime and sendResult, and ES_ImQ with State, SendTime
		// and ErrDesc.
		base.AddFldInSub("ES_SmQSend", "state", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "sendTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "errCount", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_SmQSend", "errDesc", CLDBCommon.ESDataTypes.WString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//11 end
		//12
		base.AddSubTable("ES_MailQ", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "ESSystem", "");
		// EmId is the only ES_MailQ field flagged after the numeric argument. MailTo, given 2000,
		// has the largest numeric argument in this method.
		base.AddFldInSub("ES_MailQ", "EmId", CLDBCommon.ESDataTypes.WString, "", "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "AppId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "CreTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "EmType", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "MailTo", CLDBCommon.ESDataTypes.WString, "", "", 2000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "EmSubject", CLDBCommon.ESDataTypes.WString, "", "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "EmBody", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// WiId and rcId are WString fields given 20, the same value as WiId and RcId in
		// ES_WorkItem, yet no AddFk links this queue to any other table here.
		base.AddFldInSub("ES_MailQ", "WiId", CLDBCommon.ESDataTypes.WString, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "State", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "sendTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "sendResult", CLDBCommon.ESDataTypes.WString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_MailQ", "rcId", CLDBCommon.ESDataTypes.WString, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//12 end
		//13
		base.AddSubTable("ES_ImQ", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "ESSystem", "");
		// ES_ImQ is the only queue table in which no field has the flag after the numeric
		// argument, and like the other queues it has no AddFk.
		base.AddFldInSub("ES_ImQ", "CreTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "UserId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "TaskId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "AppId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "ImBody", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "UserName", CLDBCommon.ESDataTypes.WString, "", "", 300, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "UserLogin", CLDBCommon.ESDataTypes.WString, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "SendTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "SourceType", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// SourceType is a BInt paired with SourceId, a WString given 50. Target and FromDisp below
		// form a similar BInt and WString pair, with FromDisp also given 50.
		base.AddFldInSub("ES_ImQ", "SourceId", CLDBCommon.ESDataTypes.WString, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "State", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "ErrDesc", CLDBCommon.ESDataTypes.WString, "", "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "Target", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_ImQ", "FromDisp", CLDBCommon.ESDataTypes.WString, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//13 end
		//14
		base.AddSubTable("ES_v_WiAutoCommit", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// ES_v_WiAutoCommit, the last sub-table, combines AutoCommitType, ExecRuleQry and CondSpec
		// with work-item fields such as RtId, RcId, WiId, TId, State1 and ComBy. Like the other
		// ES_v_ tables, it uses Enum_SaveAction.none, empty display names and 0 in every numeric
		// argument. No AddFk is declared for it.
		base.AddFldInSub("ES_v_WiAutoCommit", "AutoCommitType", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "RtId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "RcId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "WiId", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "TId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "TName", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "UserId", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "WiDesc", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "State1", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "ComBy", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "ExecRuleQry", CLDBCommon.ESDataTypes.BInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		base.AddFldInSub("ES_v_WiAutoCommit", "CondSpec", CLDBCommon.ESDataTypes.WString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		//14 end
	}
}
