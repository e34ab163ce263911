/*
 * Maps field-definition rows of ES_DataField to ESDBField objects and back, and keeps the physical
 * columns of a data table in step with those definitions. Init_ declares the main-table columns,
 * an alternate key and the dependent sub-tables with their foreign keys. GetPlainBO_ turns a
 * loaded row into an ESDBField, and SetPlainBO_ writes one back into row 0. Save writes that row
 * and, when asked, adds, drops, retypes or renames the matching column in the data table and in
 * its "_wi" and "_bak" companions, all in one transaction. The query methods clear filters, set
 * new ones, load rows and convert each one; ESDBTables adds linear lookups by id and name.
 */
using System;
using CLDBCommon;
using System.Collections.Generic;
using System.Web;

public class ESDBFieldRepo : BOSet
{
	/// <summary>
	/// Init_ runs here, so the column and sub-table definitions exist before any get, set or save
	/// touches MainTable.
	/// </summary>
	public ESDBFieldRepo()
	{
		Init_();
	}
	
	/// <summary>
	/// 指明二次开发用户可访问的表及相关控制
	/// </summary>
	protected override void Init_()
	{
	    SetMainTable("ES_DataField", "ES_v_DataField");
	    AddFldInMain("FldId", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), isPk: true);
        AddFldInMain("DataType", ESDataTypes.DbNVarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), strLen: 100);
        AddFldInMain("DtId", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("FldName", ESDataTypes.DbNVarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), strLen: 100);
        AddFldInMain("FldNo", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("BaseType", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("InnerType", ESDataTypes.DbNVarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), strLen: 20);
        AddFldInMain("IsIdentity", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("NotNull", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("RealName", ESDataTypes.DbNVarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), strLen: 200);
        AddFldInMain("IfPk", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("PicType", ESDataTypes.DbNVarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), strLen: 8);
        AddFldInMain("L", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("Expr", ESDataTypes.DbNVarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), strLen: 1000);
        AddFldInMain("IsVirtual", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("DataEncrypt", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("DataDecrypt", ESDataTypes.DbInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("UpdTime", ESDataTypes.DbDateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("DataFormat", ESDataTypes.DbNVarChar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), strLen: 4000);
        //临时使用的字段，不映射到数据存储中
        AddFldInMain("FldRealName", ESDataTypes.DbNVarChar, isReadonly: true);
        AddFldInMain("IsPk", ESDataTypes.DbInt, isReadonly: true);
        AddFldInMain("DtName", ESDataTypes.DbNVarChar, isReadonly: true);

	    // DtId plus FldName form the alternate key, so one field name can appear only once within
	    // a data table.
	    MainTable.AddAk("DtId,FldName");
		#region ES_IdxFld 1-n 
	    AddSubTable("ES_IdxFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
	    AddFldInSub("ES_IdxFld", "IdxId", ESDataTypes.DbInt, isPk: true);
	    AddFldInSub("ES_IdxFld", "FldId", ESDataTypes.DbInt, isPk: true);
	    // The first delete action is cascade, so index rows go with the field; the referencing
	    // tables below use restrict instead.
	    AddFk("ES_IdxFld", "FldId", "FldId", Enum_DelAction.cascade, Enum_DelAction.none);
		#endregion
		#region ES_v_DataFieldRef 1-n 
	    AddSubTable("ES_v_DataFieldRef", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
	    AddFldInSub("ES_v_DataFieldRef", "ObjId", ESDataTypes.DbInt, isPk: true);
	    AddFldInSub("ES_v_DataFieldRef", "RefType", ESDataTypes.DbInt, isPk: true);
	    AddFldInSub("ES_v_DataFieldRef", "RefId", ESDataTypes.DbInt, isPk: true);
	    AddFldInSub("ES_v_DataFieldRef", "RefName", ESDataTypes.DbInt, isPk: true);
	    AddFldInSub("ES_v_DataFieldRef", "RtId", ESDataTypes.DbNVarChar, isPk: true);
	    AddFldInSub("ES_v_DataFieldRef", "RtName", ESDataTypes.DbNVarChar, isPk: true);
	    // The main-table FldId maps to ObjId in the reference view, not to a column named FldId.
	    AddFk("ES_v_DataFieldRef", "FldId", "ObjId", Enum_DelAction.restrict, Enum_DelAction.none);
		#endregion
		#region ES_RuleRel_DtFld 1-n 
	    AddSubTable("ES_RuleRel_DtFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
	    AddFldInSub("ES_RuleRel_DtFld", "RuleId", ESDataTypes.DbNVarChar, strLen: 20, isPk: true);
	    AddFldInSub("ES_RuleRel_DtFld", "FldId", ESDataTypes.DbInt, isPk: true);
	    AddFk("ES_RuleRel_DtFld", "FldId", "FldId", Enum_DelAction.restrict, Enum_DelAction.none);
		#endregion
		#region ES_URuleFill 1-n 
	    AddSubTable("ES_URuleFill", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
	    AddFldInSub("ES_URuleFill", "RuleId", ESDataTypes.DbNVarChar, strLen: 20, isPk: true);
	    AddFldInSub("ES_URuleFill", "FldIdDest", ESDataTypes.DbInt, isPk: true);
	    AddFk("ES_URuleFill", "FldId", "FldIdDest", Enum_DelAction.restrict, Enum_DelAction.none);
		#endregion
		#region ES_StdFld 1-n 
	    AddSubTable("ES_StdFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
	    AddFldInSub("ES_StdFld", "FldId", ESDataTypes.DbInt, isPk: true);
	    AddFldInSub("ES_StdFld", "StdId", ESDataTypes.DbInt, isPk: true);
	    AddFk("ES_StdFld", "FldId", "FldId", Enum_DelAction.restrict, Enum_DelAction.none);
		#endregion
		#region ES_WordStd 1-1
	    AddSubTable("ES_WordStd", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One);
	    AddFldInSub("ES_WordStd", "FldId", ESDataTypes.DbInt, isPk: true);
	    AddFldInSub("ES_WordStd", "StdId", ESDataTypes.DbInt, isPk: true);
	    AddFk("ES_WordStd", "FldId", "FldId", Enum_DelAction.cascade, Enum_DelAction.none);
		#endregion
	}

    /// <summary>
    /// Reads row iRow into a new ESDBField and marks it ExistsInDB, so a later Save updates it
    /// instead of adding it. Flag columns count as true only when they hold exactly 1; a stored 2
    /// reads as false. Columns that were not part of the select come back with default values.
    /// </summary>
    private ESDBField GetPlainBO_(int iRow = 0)
	{
		ESDBField ret = new ESDBField();
		ret.ExistsInDB = true;
        ret.Id = MainTable.GetFldValue<int>("FldId", iRow);
        ret.DataType = MainTable.GetFldValue<string>("DataType", iRow);
        ret.DtId = MainTable.GetFldValue<int>("DtId", iRow);
        ret.Name = MainTable.GetFldValue<string>("FldName", iRow);
        ret.No = MainTable.GetFldValue<int>("FldNo", iRow);
        // The stored int is cast to the enum without a range check.
        ret.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", iRow);
        ret.InnerType = MainTable.GetFldValue<string>("InnerType", iRow);
        ret.IsIdentity = MainTable.GetFldValue<int>("IsIdentity", iRow) == 1;
        ret.NotNull = MainTable.GetFldValue<int>("NotNull", iRow) == 1;
        ret.RealName = MainTable.GetFldValue<string>("RealName", iRow);
        ret.IsPk = MainTable.GetFldValue<int>("IfPk", iRow)==1;
        ret.PicType = MainTable.GetFldValue<string>("PicType", iRow);
        ret.L = MainTable.GetFldValue<int>("L", iRow);
        ret.Expr = MainTable.GetFldValue<string>("Expr", iRow);
        ret.IsVirtual = MainTable.GetFldValue<int>("IsVirtual", iRow)==1;
        ret.DataEncrypt = MainTable.GetFldValue<int>("DataEncrypt", iRow)==1;
        // The loaded encrypt and decrypt flags are copied into the _0 properties, which keep them
        // as the values originally read.
        ret.DataEncrypt_0 = ret.DataEncrypt;
        ret.DataDecrypt = MainTable.GetFldValue<int>("DataDecrypt", iRow)==1;
        ret.DataDecrypt_0 = ret.DataDecrypt;
        ret.DataFormat = MainTable.GetFldValue<string>("DataFormat", iRow);
        return ret;
	}

    /// <summary>
    /// Always writes row 0. FldId, DtId, FldName and IsVirtual are passed with a second value (the
    /// _0 original where one exists), while the other columns are written with checkValueType.
    /// </summary>
    private void SetPlainBO_(ref ESDBField plain, DBMSTypes dBMSType)
	{
        int iRow = 0;
        MainTable.SetFldValue("FldId", plain.Id, plain.Id_0, iRow);
        MainTable.SetFldValue("DataType", plain.DataType, iRow, checkValueType: true);
        MainTable.SetFldValue("DtId", plain.DtId, plain.DtId, iRow);
        MainTable.SetFldValue("FldName", plain.Name, plain.Name_0, iRow);
        MainTable.SetFldValue("FldNo", plain.No, iRow, checkValueType: true);
        MainTable.SetFldValue("BaseType", plain.BaseType, iRow, checkValueType: true);
        MainTable.SetFldValue("InnerType", plain.InnerType, iRow, checkValueType: true);
        MainTable.SetFldValue("IsIdentity", plain.IsIdentity?1:0, iRow, checkValueType: true);
        MainTable.SetFldValue("NotNull", plain.NotNull?1:0, iRow, checkValueType: true);
        MainTable.SetFldValue("RealName", SqlHelper.AddSquareBrackets(plain.RealName, dBMSType), iRow, checkValueType: true);
        // The bracketed name is copied back into the caller's object so that it matches the stored
        // value, which is why plain is passed by ref.
        plain.RealName = SqlHelper.AddSquareBrackets(plain.RealName, dBMSType);
        MainTable.SetFldValue("IfPk", plain.IsPk ? 1 : 0, iRow, checkValueType: true);
        MainTable.SetFldValue("PicType", plain.PicType, iRow, checkValueType: true);
        MainTable.SetFldValue("L", plain.L, iRow, checkValueType: true);
        MainTable.SetFldValue("Expr", plain.Expr, iRow, checkValueType: true);
        MainTable.SetFldValue("IsVirtual", plain.IsVirtual?1:0, plain.IsVirtual_0 ? 1 : 0, iRow);
        MainTable.SetFldValue("DataEncrypt", plain.DataEncrypt?1:0, iRow, checkValueType: true);
        MainTable.SetFldValue("DataDecrypt", plain.DataDecrypt?1:0, iRow, checkValueType: true);
        MainTable.SetFldValue("DataFormat", plain.DataFormat, iRow, checkValueType: true);
	}
    /// <param name="tabCreated">当创建表、重命名表时，应为false，避免循环调用</param>
    public bool Save(ref ESDBField x, DBMSTypes dBMSTypes, bool tabCreated = false, IDBAccessor dba = null)
    {
        // Records whether this call started the transaction, so CommitTrans and EndTrans only
        // finish a transaction this call owns.
        bool transCreatedHere = false;
        try {
            // When an outer accessor is given, the work joins that caller's transaction.
            if (dba != null) JoinTrans(dba);
            // A field counts as new if it was never loaded from the database or still has Id 0.
            // For example, a loaded field whose Id is 0 still takes the Add branch.
            bool bAdd = !x.ExistsInDB || x.Id == 0;
            if (bAdd) {
                // A new id is drawn from the system id source only when none is set, so a
                // caller-chosen id for a new field is kept.
                if (x.Id == 0) x.Id = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdFldId);
            }
            // The row values, including the bracketed RealName, are set before the transaction
            // starts; the Add or Update below writes them.
            SetPlainBO_(ref x, dBMSTypes);
            BeginTrans(ref transCreatedHere);
            if (bAdd) {
                // A failed Add returns false at once. The finally block still calls EndTrans.
                if (!Add(false, "", true)) {
                    return false;
                }
                // 创建存储空间
                if (tabCreated && !x.IsVirtual) {
                    DBHelper.AddFld(this.m_oDba, x.DtName, x.Name, x.InnerType);
                    // An identity field gets plain "int" in the companion tables, where the main
                    // table uses InnerType.
                    string sTemp = x.IsIdentity ? "int" : x.InnerType;
                    DBHelper.AddFld(this.m_oDba, x.DtName + "_wi", x.Name, sTemp);
                    DBHelper.AddFld(this.m_oDba, x.DtName + "_bak", x.Name, sTemp);
                }
            }
            else
            {
                if (!Update()) {
                    return false;
                }
                // 修改存储空间
                if (tabCreated)
                {
                    // When the virtual flag changes, becoming real adds the column to all three
                    // tables and becoming virtual drops it from all three.
                    if (x.IsVirtual != x.IsVirtual_0)
                    {
                        if (!x.IsVirtual){
                            DBHelper.AddFld(this.m_oDba, x.DtName, x.Name, x.InnerType);
                            string sTemp = x.IsIdentity ? "int" : x.InnerType;
                            DBHelper.AddFld(this.m_oDba, x.DtName + "_wi", x.Name, sTemp);
                            DBHelper.AddFld(this.m_oDba, x.DtName + "_bak", x.Name, sTemp);
                        } else {
                            DBHelper.DropFlds(this.m_oDba, x.DtName, x.Name);
                            DBHelper.DropFlds(this.m_oDba, x.DtName + "_wi", x.Name);
                            DBHelper.DropFlds(this.m_oDba, x.DtName + "_bak", x.Name);
                        }
                    }
                    if (x.IsStructChanged && !x.IsVirtual)  // 实存域，数据类型修改和名称修改
                    {
                        if (!x.IsIdentity){ // 标识字段可以修改名称，但不能修改类型
                            // In the main table the column is non-null when NotNull or IsPk is
                            // set; the companion tables follow NotNull only.
                            DBHelper.ModifyFldType(this.m_oDba, x.DtName, x.Name_0, x.Name, x.InnerType, x.NotNull||x.IsPk);
                            DBHelper.ModifyFldType(this.m_oDba, x.DtName + "_wi", x.Name_0, x.Name, x.InnerType, x.NotNull);
                            DBHelper.ModifyFldType(this.m_oDba, x.DtName + "_bak", x.Name_0, x.Name, x.InnerType, x.NotNull);
                        }
                        // An identity field is renamed only when its inner type is unchanged. If
                        // the type changed, neither branch touches its columns.
                        if (x.IsIdentity&&x.InnerType==x.InnerType_0) {
                            DBHelper.ModifyFldName(this.m_oDba, x.DtName, x.Name_0, x.Name);
                            DBHelper.ModifyFldName(this.m_oDba, x.DtName + "_wi", x.Name_0, x.Name);
                            DBHelper.ModifyFldName(this.m_oDba, x.DtName + "_bak", x.Name_0, x.Name);
                        }
                    }

                }
            }
            if (!CommitTrans(ref transCreatedHere)) {
                return false;
            }
            // The object is reloaded from the database only when the transaction was not started
            // by another caller.
            if (!this.m_bInTransTriggerByOther) {
                x.RefreshByDB_();
            }
            return true;
        }
        catch (Exception eSrr) {
            SetErr("Error in ESDBField.Save: " + eSrr.Message);
            return false;
        } 
        finally {
            // Runs on every exit path, including the early false returns and exceptions.
            EndTrans(transCreatedHere);
        }

    }

    /// <param name="dtId">数据集编号</param>
    /// <param name="fldIds">要删除的字段编号，格式：id1,id2,id3...如果不指定或为空白字符串，则删除该数据集的所有字段</param>
    public bool Delete(int dtId, string fldIds = "")
    {
        MainTable.ClearFilter();
        MainTable.SetFilter("DtId", dtId);
        if (!string.IsNullOrEmpty(fldIds)) {
            string[] arr = fldIds.Split(',');
            MainTable.SetFilter("FldId", int.Parse(arr[0]), "in");
            for (int i = 1; i < arr.Length; i++) {
                MainTable.AddValue2Filter("FldId", int.Parse(arr[i]));
            }
        }
        return Delete(true, true, true);
    }
    /// <summary>
    /// Returns the non-virtual fields of one data table in FldNo order, loading only FldId,
    /// FldName, BaseType and IsVirtual, so the other properties keep their defaults. Entries are
    /// keyed by field name. Returns null when the list load fails or throws.
    /// </summary>
    public ESDBFields GetAllSimple(int dtId)
	{
        ESDBFields ret;
        try {
            ret = new ESDBFields();
            ClearValuesAndFilter();
            MainTable.SetFilter("DtId", dtId);
            MainTable.SetFilter("IsVirtual", 0);
            if (!GetList(true, false, "FldNo", true, "FldId,FldName,BaseType,IsVirtual"))
                return null;
            for (int i = 0; i < MainTable.RecordNum; i++) {
                ESDBField plain = this.GetPlainBO_(i);
                ret.Add(plain.Name, plain, 0);
            }
        }
        catch (Exception eSrr) {
            SetErr("Error in ESDBField.GetAllSimple: " + eSrr.Message);
            ret = null;
        }
        return ret;
	}
    /// <param name="fldIds">字段编号</param>
    public ESDBFields GetList(string fldIds)
    {
        ESDBFields ret;
        try {
            ret = new ESDBFields();
            if (string.IsNullOrEmpty(fldIds))
                return ret;
            ClearValuesAndFilter();
            string sFldList = MainTable.FldNames(EnumFldPrefix.none, asAlias: true);
            string sqlSelect = "select " + sFldList;
            sqlSelect += " from " + MainTable.ViewName;
            var strs = fldIds.Split(',');
            string sTmp = "";
            for (int i = 0; i < strs.Length; i++) {
                // Each item goes through int.Parse before it is placed into the SQL text, so only
                // integers reach the where clause. A bad item throws, and the catch turns that
                // into a null result.
                Pubfunc.f_appItemToList(("FldId = "+int.Parse(strs[i])), ref sTmp, " or ", false);
            }
            sqlSelect += " where "+sTmp;
            var rs = m_oDba.ExecQuery(sqlSelect);
            MainTable.GetListFromRs(rs);
            for (int i = 0; i < MainTable.RecordNum; i++) {
                ESDBField plain = this.GetPlainBO_(i);
                // Entries are keyed as "DtId.Id"; for example, field 12 of data table 4 gets the
                // key "4.12".
                ret.Add(plain.DtId+"."+plain.Id, plain, plain.Id);
            }
        }
        catch (Exception eSrr) {
            SetErr("Error in ESDBField.GetList: " + eSrr.Message);
            ret = null;
        }
        return ret;
    }
    /// <summary>
    /// Lists every field whose BaseType is esBaseTypeFpTmp, across all data tables, ordered by
    /// FldName. Entries are added without an explicit key, and null is returned on failure.
    /// </summary>
    public ESDBFields GetAllFpTmpFields()
	{
		ESDBFields ret;
		try {
            ret = new ESDBFields();
            ClearValuesAndFilter();
            MainTable.SetFilter("BaseType", (int)CESEnum_BaseType.esBaseTypeFpTmp);
            if (!GetList(true, false, "FldName", true, "FldId,FldName,BaseType,DtId,DtName")) return null;
            for (int i = 0; i < MainTable.RecordNum; i++) {
                ESDBField plain = this.GetPlainBO_(i);
                ret.Add(plain);
            }
        } 
        catch (Exception eSrr){
            SetErr("Error in ESDBField.GetAllFpTmpFields: " + eSrr.Message);
            ret = null;
        }
        return ret;
	}
    /// <summary>
    /// Clears the loaded values, writes x into row 0 and updates it through dtName. Unlike Save, it
    /// reports failure by calling ThrowError with the table's error text instead of returning
    /// false.
    /// </summary>
    internal void UpdateOneField(ESDBField x, string dtName)
    {
        ClearValues();
        SetPlainBO_(ref x, m_oDba.DBMSType);
        if (!MainTable.Update2DB(-1, "", dtName))
        {
            ThrowError(MainTable.ErrInfo);
        }
    }

}
public class CESType_DtDesignerACI
{
    /// <summary>
    /// 授权用户或角色编号
    /// </summary>
    public Int32 UserId;
    public bool Rewrite;    // 供授权分配外的改写权限
    public bool Map;        // 是否可以发布该数据集
    private Int32 _userId;
    /// <summary>
    /// The setter is internal, so only code in the same assembly can record the user id originally
    /// loaded.
    /// </summary>
    public Int32 UserId_0
    {
        get { return this._userId; }
        internal set { this._userId = value; }
    }
    /// <summary>
    /// Qry starts as true, while Rewrite and Map start as false.
    /// </summary>
    public bool Qry=true;
}
/// <summary>
/// 访问ES_DtDesignerAcl的数据
/// </summary>
public class ESDtDesignerAcl : BOList<CESType_DtDesignerACI>
{
}
public class ESDBTable : cPureDt
{
    /// <summary>
    /// Kept as empty strings by default, not null.
    /// </summary>
    public string MapByRtIds = "";    // 用于显示哪些规范的图层使用了它。
    public string MapByRtNames = "";
    /// <summary>The cluster and the description the data-source table list shows.</summary>
    public int ClusterId;
    public string Description = "";
    public ESDBTable()
        : base()
    {
    }
}
public class ESDBTables : BOList<ESDBTable>
{
    /// <summary>
    /// Linear scan that returns the first table with a matching Id, or null.
    /// </summary>
    public ESDBTable FindId(int id)
    {
        foreach (ESDBTable dt in this)  {
            if (dt.Id == id) return dt;
        }
        return null;
    }
    /// <summary>
    /// 根据名称查找<see cref="ESDBTable"/>的实例，找不到时按实际名称查找
    /// </summary>
    /// <param name="key">名称或实际名称</param>
    public new ESDBTable Item(string key)
    {
        ESDBTable x = base.Item(key);
        if(x==null) for (int i= 0;i< this.Count; i++)
        {
            // Uses the integer overload of Item, so the scan runs in list order and the first
            // match wins.
            if (this.Item(i).RealName == key)
            {
                x = this.Item(i);
                break;
            }
        }
        return x;
    }
    /// <summary>
    /// Does nothing when oldKey is absent. Otherwise the table is removed, renamed and re-added
    /// under the new key with its Id. RealName follows the new name only when DsId is 0 and the
    /// table is not BuiltIn.
    /// </summary>
    internal void ChangeKey(string oldKey, string value)
    {
        if (!this.ContainsKey(oldKey)) return;
        ESDBTable tmp = this.Item(oldKey);
        this.Remove(oldKey);
        tmp.Name = value;
        if (tmp.DsId == 0 && !tmp.BuiltIn) {
            tmp.RealName = value;
        }
        this.Add(value, tmp, tmp.Id);
    }
    public ESDBField FindFld(String dtName, String fldName)
    {
        // Returns null for a null or empty name. If several tables share dtName, each is searched
        // in turn until a field matches.
        if (String.IsNullOrEmpty(dtName)|| String.IsNullOrEmpty(fldName)) return null;
        ESDBField ret = null;
        foreach (ESDBTable dt in this)
        {
            if (dt.Name != dtName) continue;
            foreach (ESDBField fld in dt.Fields)
            {
                if (fld.Name != fldName) continue;
                ret = fld;
                break;
            }
            if (ret != null) break;
        }
        return ret;
    }
    /// <summary>
    /// Searches every table's fields and returns the first match for the id, or null.
    /// </summary>
    public ESDBField FindFld(int fldId)
    {
        foreach (ESDBTable dt in this){
            foreach (ESDBField fld in dt.Fields){
                if (fld.Id == fldId) return fld;
            }
        }
        return null;
    }
}
public class CESType_FilterTable
{
    public string fdsName = "";
    public string dtIds = "";
    public string rtId = "";
    public bool createdOnly;
    /// <summary>
    /// Unlike the string fields above, dtNames starts as null rather than an empty string.
    /// </summary>
    public string dtNames;
    public bool canMapOnly;
    public bool simpleInfo;
    public bool noView;
    public int tableType;
    public int dsId;
}
