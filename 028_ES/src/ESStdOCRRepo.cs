/*
 * Loads OCR templates from a main table and an OCR parts child table into ESStdOCR objects. Init_
 * declares the columns and the one-to-many link on StdId. Each GetOne overload clears any earlier
 * filter, filters the main table by id or by name, loads, and passes row 0 to Get_BO, which
 * collects that template's parts. Connect and both JoinTrans overloads pass the same accessor or
 * operator to the two owned helper repositories, so all three work through one connection.
 */
using CLDBCommon;

public class ESStdOCRRepo : BOSet
{
	//OCR中用到的表格
	ESFillStdRepo m_ParamRepo = new ESFillStdRepo();
	ESDBIndexRepo m_IdxRepo = new ESDBIndexRepo();
	/// <summary>
	/// OCRRepo
	/// </summary>
	public ESStdOCRRepo()
	{
		// Init_ runs in the constructor, so the table layout is declared before any Connect or
		// GetOne call on this object.
		this.Init_();
	}

	#region override functions
	/// <summary>
	/// base.Connect(st): ESSubParamRepo,ESSubParamRepo,ESSubStdBaseRepo使用一个连接进行处理
	/// </summary>
	/// <param name="st"></param>
	/// <param name="otherDB"></param>
	/// <param name="localDbKey"></param>
	public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
	{
		base.Connect(st, otherDB, localDbKey);
		// The helpers are joined only after base.Connect, so they receive m_oDba as it stands once
		// the base has connected.
		m_ParamRepo.JoinTrans(m_oDba);//使用一个连接进行处理
		m_IdxRepo.JoinTrans(m_oDba);
	}

	/// <summary>
	/// 处理跟DBA内容
	/// </summary>
	/// <param name="dba"></param>
	public override void JoinTrans(IDBAccessor dba)
	{
		base.JoinTrans(dba);
		m_ParamRepo.JoinTrans(dba);//使用一个连接进行处理
		m_IdxRepo.JoinTrans(dba);
	}

	/// <summary>
	/// 处理跟BaseDBOperator类内容
	/// </summary>
	/// <param name="x"></param>
	public override void JoinTrans(BaseDBOperator x)
	{
		// As in the IDBAccessor overload, the base joins first and then both helpers receive the
		// same operator.
		base.JoinTrans(x);
		m_ParamRepo.JoinTrans(x);//使用一个连接进行处理
		m_IdxRepo.JoinTrans(x);
	}

	/// <summary>
	/// SetMainTable
	/// </summary>
	protected override void Init_()
	{
		//表格的初始化
		SetMainTable("ES_FillStd", "ES_v_StdOCR");

		// StdId is the only main field passed true in the sixth argument; every other main field
		// passes false there.
		AddFldInMain("StdId", ESDataTypes.DtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);

		AddFldInMain("StdName", ESDataTypes.DtNVARCHAR, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("StdType", ESDataTypes.DtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("CreUId", ESDataTypes.DtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("CreUName", ESDataTypes.DtNVARCHAR, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("CreTime", ESDataTypes.DtDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("UpdUId", ESDataTypes.DtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("UpdUName", ESDataTypes.DtNVARCHAR, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("UpdTime", ESDataTypes.DtDateTime, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("OtherCanUpd", ESDataTypes.DtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("ClassId", ESDataTypes.DtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("OcrName", ESDataTypes.DtNVARCHAR, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		AddFldInMain("OcrType", ESDataTypes.DtInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false);
		// Neither StdName nor StdType is registered alone; AddAk is given the pair, so one name
		// can appear with different types.
		MainTable.AddAk("StdName,StdType");

		//子表的初始化 和关系的处理
		AddSubTable("ES_OCRParts", "", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "StdId,PartId");
		// StdId and PartId are the two part fields passed true in the seventh argument, matching
		// the "StdId,PartId" list given to AddSubTable.
		AddFldInSub("ES_OCRParts", "StdId", ESDataTypes.DtInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_OCRParts", "PartId", ESDataTypes.DtInt, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_OCRParts", "PartName", ESDataTypes.DtNVARCHAR, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		AddFldInSub("ES_OCRParts", "PartType", ESDataTypes.DtInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
		// Links ES_OCRParts.StdId to the main StdId, with Enum_DelAction.cascade as the first
		// action and none as the second.
		AddFk("ES_OCRParts", "StdId", "StdId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
	}

	/// <summary>
	/// Get_BO
	/// </summary>
	/// <param name="row"></param>
	/// <returns></returns>
	ESStdOCR Get_BO(int row = 0)
	{
		// Builds one template from main row "row" and attaches the loaded part rows whose StdId matches it. It is marked
		// as already stored, and Id_0 keeps the loaded id.
		ESStdOCR StdBO = new ESStdOCR();
		StdBO.ExistsInDB = true;
		StdBO.Id = this.MainTable.GetFldValue<int>("StdId", row);

		StdBO.Id_0 = StdBO.Id;
		StdBO.Name = this.MainTable.GetFldValue<string>("StdName", row);
		StdBO.OCRType = (CESEnum_OCRType)MainTable.GetFldValue<int>("OCRType", row);
		StdBO.OCRName = MainTable.GetFldValue<string>("OCRName", 0);

		BOTable partTable = SubTable("ES_OCRParts");
		// Every loaded part row is scanned, and rows for other templates are skipped. For example,
		// with part rows whose StdId values are 5, 7 and 5, and Id = 5, two parts are added in
		// load order.
		for (int i = 0; i < partTable.RecordNum; i++)
		{
			if (partTable.GetFldValue<int>("StdId", i) != StdBO.Id)
			{
				continue;
			}
			ESOCRPart part = new ESOCRPart();
			part.PartId = partTable.GetFldValue<int>("PartId", i);
			part.PartName = partTable.GetFldValue<string>("PartName", i);
			part.PartType = partTable.GetFldValue<int>("PartType", i);
			StdBO.ResultParts.Add(part);
		}
		return StdBO;
	}
	#endregion

	/// <summary>
	/// GetOne
	/// </summary>
	/// <param name="id"></param>
	/// <returns></returns>
	public ESStdOCR GetOne(int id)
	{
		// Clearing first keeps an earlier id or name filter from narrowing this lookup.
		ClearValuesAndFilter();
		MainTable.SetFilter("StdId", id);

		bool bGetOne = GetOne();
		// Both failure paths give null: the load returning false, or a load that finds no row.
		if (bGetOne == false)
		{
			return null;
		}
		if (MainTable.RecordNum == 0)
		{
			return null;
		}

		ESStdOCR idxBO = Get_BO();
		return idxBO;
	}

	/// <summary>
	/// GetOne
	/// </summary>
	/// <param name="name"></param>
	/// <returns></returns>
	public ESStdOCR GetOne(string name)
	{
		this.ClearValuesAndFilter();
		// Because only the StdName,StdType pair goes to AddAk, several rows can share a name; row
		// 0 is then the one returned.
		this.MainTable.SetFilter("StdName", name, "=");

		bool isGetOne = this.GetOne();
		if (!isGetOne)
		{
			return null;
		}

		if (this.MainTable.RecordNum == 0)
		{
			
			return null;
		}

		ESStdOCR result = this.Get_BO(0);
		return result;
	}
}
