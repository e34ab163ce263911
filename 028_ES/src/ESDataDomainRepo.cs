/*
 * Maps data-domain records between the ES_DataDomain table and ESDataDomain objects through the
 * BOSet table machinery. The constructor runs Init_, which registers the main fields and three sub
 * tables. ES_DomainMatch holds the match patterns and is saved with the domain. ES_DataField is
 * linked by a restrict key and is changed only by explicit calls. ES_v_Rtfs is read for reference
 * listings. Reads set a filter, fetch rows and turn each row into an object with GetBO. Save fills
 * the tables through SetBO, then adds, or updates inside a transaction where Mod_DomainAttr
 * carries a name or type change to the fields using the domain and to their physical columns.
 */
using System;
using CLDBCommon;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

/// class ESDataDomainRepo
/// table ES_DataDomain, primary key DomainName

public class ESDataDomainRepo : BOSet
{
	/// <summary>
	/// Error codes are offsets from this base, so can_not_delete_bcz_been_used_by_field evaluates
	/// to 4400 + 6 = 4406.
	/// </summary>
	private const int ErrorBase = 4400;

	/// <summary>
	/// The member value is passed to AddRestrictFk as the error reported when a delete meets a
	/// referencing field row.
	/// </summary>
	private enum ESDomainError
	{	can_not_delete_bcz_been_used_by_field = ErrorBase + 6,

		Undefined = -1
	}


	/// <summary>
	/// a BO repository have one data member for the main bo and several list<> for sub(s) bo<br/>
	/// the main bo and the sub can be dynamically loaded for performance reason
	/// </summary>
	private ESDataDomain _BO = new ESDataDomain();

	/// <summary>
	/// The table and field layout must be registered before any filter or value call, so the
	/// constructor does it first.
	/// </summary>
	public ESDataDomainRepo()
	{
		Init_();
	}

	//////////////////////////////////////////////
	/// BO initialization part (overriding base class virtual functions)
	//////////////////////////////////////////////

	protected override void Init_()
	{
		// Registers ES_DataDomain together with ES_v_DataDomain; the remaining text arguments are
		// left empty.
		base.SetMainTable("ES_DataDomain", "ES_v_DataDomain", "", "", "", "");

		// DomainName is the only main field registered with true in the sixth argument, and it is
		// the key named in the class header. Almost every field reuses the ES_HomeInfo_Id display
		// name; IsOCR is the exception.
		base.AddFldInMain("DomainName", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, true,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		// DomainId is a numeric id that Save allocates from the system id sequence; GetOne(int)
		// looks a domain up by it.
		base.AddFldInMain("DomainId", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, 
				   false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

		base.AddFldInMain("BaseType", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("InnerType", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		// L and D are read into DataLen and DataDec by GetBO, and Save feeds them into the
		// computed inner type.
		base.AddFldInMain("L", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("D", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("Remark", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

		// MatchPattern stores a comma-separated list; SetBO also splits it into one ES_DomainMatch
		// row per piece.
		base.AddFldInMain("MatchPattern", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);


		base.AddFldInMain("PreDefined", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

		base.AddFldInMain("CreUId", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("CreUName", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("CreateTime", CLDBCommon.ESDataTypes.TypeDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.TypeDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("OtherCanUpd", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("IsIdentity", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

		base.AddFldInMain("IsUrl", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("FileSizeLimit", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("FileExt", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("Is2dBarcode", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("IsSignature", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("IsOCR", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_DataDomain_IsOCR), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("TimeFmt", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("LocType", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("IsMulti", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("IgnoreChar", CLDBCommon.ESDataTypes.TypeString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
		base.AddFldInMain("AutoCompress", CLDBCommon.ESDataTypes.TypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
				   CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

		// sys created
		base.AddFldInMain("BeenUsed", CLDBCommon.ESDataTypes.TypeInt, "", "", 0, false,
				   CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

		// sub table
        base.AddSubTable("ES_DomainMatch", "", "", "", true,
			BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");

		// The match sub table is registered with the add_upd save action, so the rows SetBO writes
		// are saved with the main row. Pattern is declared with length 20, and each piece gains a
		// % on both sides, e.g. "ab" becomes "%ab%".
		AddFldInSub("ES_DomainMatch", "DomainName", CLDBCommon.ESDataTypes.TypeString,
				   "", "", 100, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DomainMatch", "Pattern", CLDBCommon.ESDataTypes.TypeString,
				   "", "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DomainMatch", "UpdTime", CLDBCommon.ESDataTypes.TypeDateTime,
				   "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        // Both delete actions are cascade, and Delete relies on this to remove a domain's match
        // rows with it.
        AddFk("ES_DomainMatch", "DomainName", "DomainName", Enum_DelAction.cascade, Enum_DelAction.cascade);


		// sub table
        base.AddSubTable("ES_DataField", "ES_v_DataField", GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", false,
			BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		// The field sub table uses save action none, so Save never writes it on its own;
		// Mod_DomainAttr updates it explicitly. Its DataType column holds the domain name.
		AddFldInSub("ES_DataField", "DataType", CLDBCommon.ESDataTypes.TypeString, 
			GetDisplayName( Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "BaseType", CLDBCommon.ESDataTypes.TypeInt, 
			GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "InnerType", CLDBCommon.ESDataTypes.TypeString, 
			GetDisplayName( Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "L", CLDBCommon.ESDataTypes.TypeInt, 
			GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// TabRealName, FldRealName and IsPk are what Mod_DomainAttr reads to find the physical
		// column to alter.
		AddFldInSub("ES_DataField", "TabRealName", CLDBCommon.ESDataTypes.TypeString, 
			"", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "FldRealName", CLDBCommon.ESDataTypes.TypeString, 
			GetDisplayName( Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "State", CLDBCommon.ESDataTypes.TypeInt, 
			"", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "IsView", CLDBCommon.ESDataTypes.TypeInt, 
			"", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "BuiltIn", CLDBCommon.ESDataTypes.TypeInt, 
			"", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "DsId", CLDBCommon.ESDataTypes.TypeInt, 
			"", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "IsPk", CLDBCommon.ESDataTypes.TypeInt, 
			"", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "NotNull", CLDBCommon.ESDataTypes.TypeInt, 
			"", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
		AddFldInSub("ES_DataField", "UpdTime", CLDBCommon.ESDataTypes.TypeDateTime,
			GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        // Links main DomainName to field DataType as a restricting reference, reported with error
        // 4406.
        AddRestrictFk("ES_DataField", (int)ESDomainError.can_not_delete_bcz_been_used_by_field, "DomainName", "DataType");

		// The ES_v_Rtfs sub table is only queried, by GetRefInfo, to list where a domain is
		// referenced.
		AddSubTable("ES_v_Rtfs", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
		AddFldInSub("ES_v_Rtfs", "RtName", CLDBCommon.ESDataTypes.TypeString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("ES_v_Rtfs", "DtName", CLDBCommon.ESDataTypes.TypeString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("ES_v_Rtfs", "FldName", CLDBCommon.ESDataTypes.TypeString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("ES_v_Rtfs", "DataType", CLDBCommon.ESDataTypes.TypeString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
	}

	/// <summary>
	/// Caches the object built from row 0 of the current result into _BO.
	/// </summary>
	protected override void GetBO_()
	{
		_BO = GetBO(0);
	}

	/// <summary>
	/// builds a domain object from the main table row at the given position
	/// </summary>
	/// <param name="beginPos"></param>
	/// <returns></returns>
	private ESDataDomain GetBO(int beginPos = 0)
	{
		// ExistsInDB is set to true, so Save treats an object obtained here as an update unless
		// its Id is 0.
		ESDataDomain qry = new ESDataDomain();
		qry.ExistsInDB = true;

		qry.Name = MainTable.GetFldValue<string>("DomainName", beginPos);
		// Name_0 and InnerType_0 snapshot the loaded values. SetBO passes each pair to the table,
		// and Mod_DomainAttr compares them to detect a rename or a type change.
		qry.Name_0 = qry.Name;
		qry.Id = MainTable.GetFldValue<int>("DomainId", beginPos);

		qry.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", beginPos);
		qry.InnerType = MainTable.GetFldValue<string>("InnerType", beginPos);
		qry.InnerType_0 = qry.InnerType;
		qry.DataLen = MainTable.GetFldValue<int>("L", beginPos);
		qry.DataDec = MainTable.GetFldValue<int>("D", beginPos);
		qry.Description = MainTable.GetFldValue<string>("Remark", beginPos);
		qry.MatchPattern = MainTable.GetFldValue<string>("MatchPattern", beginPos);
		// Integer flags become booleans only when they equal exactly 1, so a stored 2 reads as
		// false.
		qry.PreDefined = MainTable.GetFldValue<int>("PreDefined", beginPos)== 1;

		qry.CreUid = MainTable.GetFldValue<int>("CreUId", beginPos);
		qry.CreUName = MainTable.GetFldValue<string>("CreUName", beginPos);
		qry.CreTime = MainTable.GetFldValue<System.DateTime>("CreateTime", beginPos);
		qry.UpdUid = MainTable.GetFldValue<int>("UpdUId", beginPos);
		qry.UpdUName = MainTable.GetFldValue<string>("UpdUName", beginPos);
		qry.UpdTime = MainTable.GetFldValue<System.DateTime>("UpdTime", beginPos);
		qry.OtherCanDesign = MainTable.GetFldValue<int>("OtherCanUpd", beginPos) == 1;
		qry.IsIdentity = MainTable.GetFldValue<int>("IsIdentity", beginPos) == 1;

		qry.IsUrl = MainTable.GetFldValue<int>("IsUrl", beginPos) == 1;
		qry.FileSizeLimit = MainTable.GetFldValue<string>("FileSizeLimit", beginPos);
		qry.FileExt = MainTable.GetFldValue<string>("FileExt", beginPos);
		qry.Is2dBarcode = MainTable.GetFldValue<int>("Is2dBarcode", beginPos) == 1;
		qry.IsSignature = MainTable.GetFldValue<int>("IsSignature", beginPos) == 1;
		qry.IsOCR = MainTable.GetFldValue<int>("IsOCR", beginPos) == 1;
		qry.TimeFmt = (CESEnum_TimeFmt)MainTable.GetFldValue<int>("TimeFmt", beginPos);
		qry.LocType = (CESEnum_LocType)MainTable.GetFldValue<int>("LocType", beginPos);
		qry.IsMulti = MainTable.GetFldValue<int>("IsMulti", beginPos) == 1;

		// BeenUsed is read into Used, but SetBO writes no value for it.
		qry.Used = MainTable.GetFldValue<int>("BeenUsed", beginPos) == 1;
		qry.IgnoreChar = MainTable.GetFldValue<string>("IgnoreChar", beginPos);
		qry.AutoCompress = MainTable.GetFldValue<int>("AutoCompress", beginPos) == 1;
		return qry;
	}

	/// <summary>
	/// (used by save) it copy the data in main class with given http parameters, <br/>
	/// if with sub class, it should call this api first, then call other sub set api for sub-class's data
	/// </summary>
	/// <param name="x"></param>
	/// <param name="rowId"></param>
	private void SetBO(ESDataDomain x, int rowId = 0)
	{
		// Clears prior values and filters so nothing left from an earlier query or save leaks into
		// this write.
		ClearValuesAndFilter();

		// The key is given both the new and the old name, so an update can locate the row by its
		// old name while storing the new one.
		MainTable.SetFldValue("DomainName", x.Name, x.Name_0, rowId);
		MainTable.SetFldValue("DomainId", x.Id, rowId);
		MainTable.SetFldValue("BaseType", (int)x.BaseType, rowId);
		MainTable.SetFldValue("InnerType", x.InnerType, x.InnerType_0, rowId);
		MainTable.SetFldValue("L", x.DataLen, rowId);
		MainTable.SetFldValue("D", x.DataDec, rowId);
		MainTable.SetFldValue("Remark", x.Description, rowId);
		MainTable.SetFldValue("PreDefined", x.PreDefined ? 1 : 0, rowId);

		MainTable.SetFldValue("CreUId", x.CreUid, rowId);
		MainTable.SetFldValue("CreUName", x.CreUName, rowId);
		MainTable.SetFldValue("CreateTime", x.CreTime, rowId);
		MainTable.SetFldValue("UpdUId", x.UpdUid, rowId);
		MainTable.SetFldValue("UpdUName", x.UpdUName, rowId);
		MainTable.SetFldValue("UpdTime", x.UpdTime, rowId);
		MainTable.SetFldValue("OtherCanUpd", x.OtherCanDesign ? 1 : 0, rowId);

		MainTable.SetFldValue("IsIdentity", x.IsIdentity ? 1 : 0, rowId);
		MainTable.SetFldValue("IsUrl", x.IsUrl ? 1 : 0, rowId);
		MainTable.SetFldValue("FileSizeLimit", x.FileSizeLimit, rowId);
		MainTable.SetFldValue("FileExt", x.FileExt, rowId);
		MainTable.SetFldValue("Is2dBarcode", x.Is2dBarcode ? 1 : 0, rowId);
		MainTable.SetFldValue("IsSignature", x.IsSignature ? 1 : 0, rowId);
		MainTable.SetFldValue("IsOCR", x.IsOCR ? 1 : 0, rowId);
		MainTable.SetFldValue("TimeFmt", x.TimeFmt, rowId);
		MainTable.SetFldValue("LocType", x.LocType, rowId);
		MainTable.SetFldValue("IsMulti", x.IsMulti, rowId);

		MainTable.SetFldValue("IgnoreChar", x.IgnoreChar, rowId);
		MainTable.SetFldValue("AutoCompress", x.AutoCompress ? 1 : 0, rowId);
		MainTable.SetFldValue("MatchPattern", x.MatchPattern, rowId);


		BOTable sub;
		// An empty pattern writes no match rows. For example, "ab,cd" produces row 0 (Name,
		// "%ab%") and row 1 (Name, "%cd%").
		if (x.MatchPattern != "")
		{
			sub = SubTable("ES_DomainMatch");
			string[] pts = x.MatchPattern.Split(',');
			
			for (int i = 0; i < pts.Length; i++)
			{
				sub.SetFldValue("DomainName", x.Name, i);
				sub.SetFldValue("Pattern", "%" + pts[i] + "%", i);
			}
		}

		sub = SubTable("ES_DataField");
	}

	/// <summary>
	/// check domain existence
	/// </summary>
	/// <param name="name"></param>
	/// <returns></returns>
	public bool CheckUnique(string name)
	{
		// Only values are cleared here, not filters, before the name is set for the uniqueness
		// check.
		ClearValues();

		MainTable.SetFldValue("DomainName", name);
		return MainTable.CheckUnique();
	}

	/// <summary>
	/// select one
	/// </summary>
	/// <param name="id"></param>
	/// <returns></returns>
	public ESDataDomain GetOne(int id)
	{
		ClearValuesAndFilter();

		// Returns null when no row has this id.
		MainTable.SetFilter("DomainId", id);
		if (GetOne() == false)
			return null;

		return GetBO(0);
	}

	/// <summary>
	/// select one by name or by match pattern
	/// </summary>
	/// <param name="nameOrPattern"></param>
	/// <param name="byName">byName or byPattern</param>
	/// <returns></returns>
	public ESDataDomain GetOne(string nameOrPattern, bool byName = true)
	{
		ClearValuesAndFilter();

		// The fourth argument to GetOne is true for a lookup by name and false for a lookup by
		// pattern.
		bool senior = true;

		if (byName)
		{
			MainTable.SetFilter("DomainName", nameOrPattern);
		}
		else
		{
			BOTable sub = SubTable("ES_DomainMatch");
			// The relike operator is applied to the stored patterns, which SetBO wrapped in %
			// signs.
			sub.SetFilter("Pattern", nameOrPattern, "relike");

			senior = false;
		}

		// When several rows qualify, only the first row is turned into an object.
		if (GetOne(false, "", "", senior) == false)
			return null;

		return GetBO(0);
	}


	/// <summary>
	/// (overriding base class virtual function)<br/>
	/// save new bo to db, if bo is existed in db (already does a get), it changed to be a update
	/// </summary>
	/// <returns></returns>
	public bool Save(ref ESDataDomain x)
	{
		// bTrans records whether this call opened a transaction. The finally block always passes
		// it to EndTrans, including on the early returns after a failed Update or Mod_DomainAttr,
		// which skip CommitTrans.
		bool bTrans = false;
		try
		{
			// For a domain that is not predefined, InnerType is rebuilt from BaseType, DataLen,
			// DataDec and the DBMS type. A predefined domain keeps its stored InnerType.
			if (x.PreDefined == false)
				x.InnerType = DBHelper.TypeSpec(x.BaseType, x.DataLen, x.DataDec, m_oDba.DBMSType);
			
			// prepare valid ID for the instance of sub to be saved
			bool adding = !x.ExistsInDB || x.Id == 0;
			// A domain not loaded from the database, or one with Id 0, is new. It takes one id
			// from the SysIdDataDomainId sequence before SetBO, so DomainId is written with the
			// row.
			if (adding == true)
			{
				int id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDataDomainId, 1);
				x.Id = id;
			}
			// SetBO must run after InnerType and Id are final, because it copies them into the
			// table.
			SetBO(x);

			bool bb = false;
			// The add path calls Add directly without opening a transaction here.
			if (adding == true)		// new
				bb = Add();
			else
			{
				// The main-row update and the field changes share one transaction, so they commit
				// together or not at all.
				BeginTrans(ref bTrans);
				bb = Update();
				if (bb == false)
					return false;

				bb = Mod_DomainAttr(x);
				if (bb == false)
					return false;

				bb = CommitTrans(ref bTrans);
			}


			// The saved-state snapshot is taken only after a successful add or commit.
			if (bb)
				x.RefreshByDB_();

			// On success x now holds its refreshed saved state; on failure it is returned
			// unchanged beyond Id and InnerType.
			return bb;
		}
		catch (Exception ex)
		{
			// Any exception is reported as a customised error with this prefix, and Save returns
			// false.
			SetErr("Error in DataDomain.Save: " + ex.Message, CESEnum_ErrType.Customed);
			return false;
		}
		finally
		{
			EndTrans(bTrans);
		}
	}

	/// <summary>
	/// the input param b should be correct both old value and new
	/// </summary>
	/// <param name="b"></param>
	/// <returns></returns>
	private bool Mod_DomainAttr(ESDataDomain b)
	{
		// A change that keeps both the name and InnerType, such as editing only Remark, needs no
		// field or column changes.
		if (b.InnerType == b.InnerType_0 && b.Name == b.Name_0)
			return true;

		try
		{
			// first alter the domain related fields
			BOTable sub = SubTable("ES_DataField");
			sub.ClearValues();

			int pos = 0;
			// DataType receives the new and old name, so every field row of the old domain is
			// rewritten to the new name and the new type values.
			sub.SetFldValue("DataType", b.Name, b.Name_0, pos);
			sub.SetFldValue("BaseType", b.BaseType, pos);
			sub.SetFldValue("InnerType", b.InnerType, pos);
			sub.SetFldValue("L", b.DataLen, pos);

			// The update is keyed by DataType and limited to the four columns set above; a failure
			// copies the sub table's error.
			bool bb = sub.Update2DB(-1, "DataType", "DataType,BaseType,InnerType,L");
			if (bb == false)
			{
				SetErr(sub.ErrInfo);
				return false;
			}

            
			// find fields that are using this domain, for changing the field type in the user contents db
			sub.ClearValues();
			
			// Limits the column changes to fields that are not built in, are not views, have State
			// 1, have DsId 0 and whose updated InnerType differs from the old one.
			sub.SetFilter("DataType", b.Name);
			sub.SetFilter("BuiltIn", 0);
			sub.SetFilter("IsView", 0);
			sub.SetFilter("State", 1);

			sub.SetFilter("DsId", 0);

			// When only the name changed, InnerType equals InnerType_0, so this filter matches
			// nothing and no columns are altered.
			sub.SetFilter("InnerType", b.InnerType_0, "<>");

			// A failed list returns false without setting an error here.
			bb = sub.GetList(false, "TabRealName,FldRealName,IsPk");
			if (bb == false)
				return false;

			string tab = "";
			string fld = "";
			bool isPk = false;
			for (int i = 0; i < sub.RecordNum; i++)
			{
				tab = sub.GetFldText("TabRealName", i);
				fld = sub.GetFldText("FldRealName", i);

				// Brackets are stripped according to the DBMS type, through dba rather than
				// m_oDba.
				fld = SqlHelper.RemoveBrackets(fld, dba.DBMSType);

				isPk = sub.GetFldValue<int>("IsPk", i) == 1;

				// Each matching field is altered in its table and in the same-named tables with
				// suffixes _wi and _bak. For table T that is T, T_wi and T_bak, keeping the column
				// name and primary-key flag and applying the new InnerType.
				DBHelper.ModifyFldType(m_oDba, tab, fld, fld, b.InnerType, isPk);

				DBHelper.ModifyFldType(m_oDba, tab + "_wi", fld, fld, b.InnerType, isPk);

				DBHelper.ModifyFldType(m_oDba, tab + "_bak", fld, fld, b.InnerType, isPk);
			}

			return true;
		}
		catch(Exception ex)
		{
			// An exception is recorded and false is returned, so Save ends its transaction without
			// committing.
			SetErr(ex);
			return false;
		}

	}

	/// <summary>
	/// new style error handle
	/// </summary>
	/// <returns></returns>
	public bool Delete(string name)
	{
		// Deletes by name. The restrict link to ES_DataField registered in Init_ carries error
		// 4406.
		ClearValuesAndFilter();

		MainTable.SetFilter("DomainName", name);

		// left the sub data to be deleted by dbms's cascade deletion
		return Delete(true, true, true);
	}

	/// <summary>
	/// lists the places where the given domain is referenced
	/// </summary>
	/// <param name="name"></param>
	/// <returns></returns>
	public IESRecordset GetRefInfo(string name)
	{
		// Only this sub table's values and filters are cleared. The result lists RtName, DtName
		// and FldName for fields whose DataType equals the name, ordered by RtName.
		BOTable sub = SubTable("ES_v_Rtfs");
		sub.ClearValuesAndFilter();

		sub.SetFilter("DataType", name);

		IESRecordset rs = sub.GetRs(true, "RtName,DtName,FldName", 
                    "RtName", 0, false, false, false);
        return rs;
	}

	/// <summary>
	/// 
	/// </summary>
	/// <param name="names">comma separated domain names, empty for all</param>
	/// <returns></returns>
	public ESDataDomains GetAll(string names = "")
	{
		// Returns null, not an empty collection, when the list query fails.
		ESDataDomains arr = new ESDataDomains();
		ClearValuesAndFilter();
		// An empty or null names string applies no name filter, so all domains are listed.
		if( !string.IsNullOrEmpty(names))
			MainTable.SetFilterIn("DomainName", names);

        // Logins with a feature level below 5 see only domains whose IsSignature is 0.
        if (m_oConnState.loginInfo.feature < 5)
            MainTable.SetFilter("IsSignature", (int)0);

		// Rows come back ordered by IsIdentity, Predefined descending, BaseType and DomainId, and
		// the collection keeps that order.
		if (MainTable.GetList(false, "", "IsIdentity,Predefined desc,BaseType,DomainId") == false)
		{
			SetErr(MainTable.ErrInfo);
			return null;
		}

		
		for (int i = 0; i < MainTable.RecordNum; i++)
		{
			ESDataDomain t = GetBO(i);
			// Each domain is added under both its name and its id.
			arr.Add(t.Name, t, t.Id);
		}

		return arr;
	}
}

/// <summary>
/// Holds one reference record. ObjType defaults to eObjIsDT, and the text fields start as empty
/// strings rather than null.
/// </summary>
internal class DataRefItem
{
	public int Id;
	public Enum_DataRef_RefType RefType;
	public CommonLib.Enum_DataRef_ObjType ObjType = CommonLib.Enum_DataRef_ObjType.eObjIsDT;
	public string ObjName = "";
	public string TabName = "";
	public string FldName = "";
	public string Remark = "";
}

/// <summary>
/// A typed BOList of DataRefItem entries.
/// </summary>
internal class DataRefList : BOList<DataRefItem>
{
}
