/*
 * Defines data-field records and the tables that own them, and stores field rows through a BOSet
 * repository. ESDBFieldWord keeps current values next to "_0" snapshots that RefreshByDB_ fills,
 * and later comparisons against these snapshots show what changed since the last load or save.
 * ESDBFieldWordRepo declares the main field table, a one-to-one standard table and three dependent
 * tables in Init_. It reads a row into a field with GetDBFieldAndStd_. Save writes a field back:
 * it assigns an id when Id is 0, adds or updates the main row, replaces the standard row through
 * UpdateStd, and commits before refreshing the snapshots. ESDBTableWord groups fields with a
 * snapshot list, which GetDelFieldIds uses to find dropped ids, and ESDBTablesWord looks tables up
 * and exports field standards as XML.
 */
using System;
using CLDBCommon;
using System.Xml;

public class ESDBFieldWord : BOItem
{
    int id = 0;
    public int Id
    {
        get { return id; }
        internal set { id = value; }
    }

    /// <summary>
    /// Snapshot of Id taken by RefreshByDB_; Save passes it together with Id when it writes FldId.
    /// </summary>
    int id_0 = 0;
    public int Id_0
    {
        get { return id_0; }
        internal set { id_0 = value; }
    }

    string name_0;
    public string Name_0
    {
        get { return name_0; }
        internal set { name_0 = value; }
    }

    string innerType_0;
    public string InnerType_0
    {
        get { return innerType_0; }
        internal set { innerType_0 = value; }
    }

    public string DtName = "";

    public string Name = "";

    public string DataType = "";

    /// <summary>
    /// Defaults to esBaseTypeNum; the repository stores it as a Long and casts the integer back on
    /// read.
    /// </summary>
    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;

    public string InnerType = "";

    public string PicType = "";

    public int DtId = 0; //属于哪个表单类

    public int No = 0;

    public int L = 0;

    public string Expr = ""; //表达式，如sum(a,b,c)，或ESF.dosomething(c,f)
    
    public bool NotNull = false;

    public bool IsPk = false;

    string realName;
    public string RealName
    {
        get { return realName; }
        set { realName = value; }
    }

    public string StdName = "";
    public int StdId = 0;

    public string StdXml_ = "";

    public CESEnum_StdType StdType;//-1:none, 1:frmStd, 2:httpStd, 3:fileStd, 4:rownumStd

    public string ListFill = "";

    public string ListFillDesc = "";

    // The field as the web's word forms read it: its code (the column), and a list filled from the user's
    // information ("(F):id") as linked to the user's input. A default value, read-only flag and option filter are
    // not kept by this version.
    public string Code { get { return RealName; } }
    /// <summary>
    /// Only a ListFill that begins with "(F)", in any letter case, gives LinkInput; for example
    /// "(f):id" does, while "" or "X(F)" gives None.
    /// </summary>
    public CESEnum_SysVar IsSysVar { get { return ListFill.StartsWith("(F)", StringComparison.OrdinalIgnoreCase) ? CESEnum_SysVar.LinkInput : CESEnum_SysVar.None; } }
    public string DefaultValue = "";
    public bool ReadOnly;
    public string SValid = "";

    bool isPk_0 = false;
    public bool IsPk_0
    {
        get { return isPk_0; }
        internal set { isPk_0 = value; }
    }

    bool isIdentity_0 = false;
    public bool IsIdentity
    {
        get { return isIdentity_0; }
        internal set { isIdentity_0 = value; }
    }

    /// <summary>
    /// Copies Name, InnerType and IsPk into their snapshots, so modiDesign_v reads false until one
    /// of those three changes again. IsIdentity and the other fields have no snapshot.
    /// </summary>
    internal override void RefreshByDB_()
    {
        Id_0 = Id;
        Name_0 = Name;
        InnerType_0 = InnerType;
        IsPk_0 = IsPk;
        ExistsInDB = true;
    }

    internal bool modiDesign_v
    {
        get
        {
            // For example, Name "Qty" against Name_0 "Amount" gives true. A change to DataType,
            // No, L or Expr alone leaves this false.
            bool isModi = Name != Name_0 || InnerType != InnerType_0 || IsPk != IsPk_0;
            return isModi;
        }
    }
}

public class ESDBFieldsWord : BOList<ESDBFieldWord>
{
    public void Add(ESDBFieldWord f)
    {
        // Passes Name as the key and Id alongside it. Add_NotAddKey below goes straight to the
        // base Add without either.
        Add(f.Name, f, f.Id);
    }

    public void Add_NotAddKey(ESDBFieldWord f)
    {
        base.Add(f);
    }
}

/// <summary>
/// 表单类定义仓库
/// </summary>
public class ESDBFieldWordRepo : BOSet
{
    public ESDBFieldWordRepo() 
    {
        // The schema has to be declared before any read or write, so the constructor does it right
        // away.
        Init_();
    }

    /// <summary>
    /// Declares the schema: the ES_DataField main table, then ES_WordStd, ES_IdxFld,
    /// ES_v_DataFieldRef and ES_RuleRel_DtFld, each linked by field id. The column names here are
    /// the ones that GetDBFieldAndStd_, SetMainTable_DbFld and UpdateStd read and write.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_DataField", "ES_v_DataField");
        AddFldInMain("FldId", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("DataType", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("DtId", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("FldName", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        
        AddFldInMain("FldNo", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("BaseType", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("InnerType", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain("IsIdentity", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("NotNull", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("RealName", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInMain("IfPk", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("PicType", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 8);
        AddFldInMain("L", CLDBCommon.ESDataTypes.Long, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("Expr", CLDBCommon.ESDataTypes.Text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);

        // These three columns take an extra trailing true argument that the stored columns above
        // do not. Of them, GetDBFieldAndStd_ reads none.
        AddFldInMain("FldRealName", CLDBCommon.ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("IsPk", CLDBCommon.ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("DtName", CLDBCommon.ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, true);

        // Registers DtId and FldName together as a key, so the pair names one field row within its
        // owning table.
        MainTable.AddAk("DtId,FldName", 0);

        // At most one standard row per field. It holds the StdId and ListFill that UpdateStd
        // rewrites.
        AddSubTable("ES_WordStd", "ES_v_WordStd", "", "", true, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2One);
        AddFldInSub("ES_WordStd", "FldId", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFldInSub("ES_WordStd", "StdId", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFldInSub("ES_WordStd", "ListFill", CLDBCommon.ESDataTypes.Text, "", "", 4000);
        AddFldInSub("ES_WordStd", "UpdTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0);

        AddFldInSub("ES_WordStd", "StdName", CLDBCommon.ESDataTypes.Text, "", "", 100, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_WordStd", "StdType", ESDataTypes.Long, "", "", 0, false, CESEnum_SysId.none, true);

        AddFk("ES_DataField", "ES_WordStd", "FldId", "FldId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        AddSubTable("ES_IdxFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        AddFldInSub("ES_IdxFld", "IdxId", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFldInSub("ES_IdxFld", "FldId", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFk("ES_IdxFld", "FldId", "FldId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        AddSubTable("ES_v_DataFieldRef", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        AddFldInSub("ES_v_DataFieldRef", "ObjId", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFldInSub("ES_v_DataFieldRef", "RefType", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFldInSub("ES_v_DataFieldRef", "RefId", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFldInSub("ES_v_DataFieldRef", "RefName", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFldInSub("ES_v_DataFieldRef", "RtId", CLDBCommon.ESDataTypes.Text, "", "", 0);
        AddFldInSub("ES_v_DataFieldRef", "RtName", CLDBCommon.ESDataTypes.Text, "", "", 0);
        AddFk("ES_v_DataFieldRef", "FldId", "ObjId", BOSet.Enum_DelAction.restrict, BOSet.Enum_DelAction.none);

        AddSubTable("ES_RuleRel_DtFld", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        AddFldInSub("ES_RuleRel_DtFld", "RuleId", CLDBCommon.ESDataTypes.Text, "", "", 20);
        AddFldInSub("ES_RuleRel_DtFld", "FldId", CLDBCommon.ESDataTypes.Long, "", "", 0);
        AddFk("ES_RuleRel_DtFld", "FldId", "FldId", BOSet.Enum_DelAction.restrict, BOSet.Enum_DelAction.none);
    }

    /// <summary>
    /// Builds a field from main-table record index and marks it as already in the database. It then
    /// scans ES_WordStd for the first row with the same FldId. If none matches, StdId stays 0 and
    /// ListFill stays empty.
    /// </summary>
    private ESDBFieldWord GetDBFieldAndStd_(int index = 0)
    {
        ESDBFieldWord f = new ESDBFieldWord();
        f.ExistsInDB = true;
        f.Id = MainTable.GetFldValue<int>("FldId", index);
        f.DataType = MainTable.GetFldValue<string>("DataType", index);
        f.DtId = MainTable.GetFldValue<int>("DtId", index);
        f.Name = MainTable.GetFldValue<string>("FldName", index);
        f.No = MainTable.GetFldValue<int>("FldNo", index);
        f.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", index);
        f.InnerType = MainTable.GetFldValue<string>("InnerType", index);
        // Flags are stored as Long, and only exactly 1 reads as true, so 0, 2 or -1 all read as
        // false.
        f.IsIdentity = MainTable.GetFldValue<int>("IsIdentity", index) == 1;
        f.NotNull = MainTable.GetFldValue<int>("NotNull", index) == 1;
        f.RealName = MainTable.GetFldValue<string>("RealName", index);
        f.IsPk = MainTable.GetFldValue<int>("IfPk", index) == 1;
        f.PicType = MainTable.GetFldValue<string>("PicType", index);
        f.L = MainTable.GetFldValue<int>("L", index);
        f.Expr = MainTable.GetFldValue<string>("Expr", index);

        BOTable tbSt = null;
        tbSt = SubTable("ES_WordStd");
        for (int k = 0; k < tbSt.RecordNum; k++)
        {
            if (f.Id == tbSt.GetFldValue<int>("FldId", k))
            {
                f.StdId = tbSt.GetFldValue<int>("StdId", k);
                f.StdName = tbSt.GetFldValue<string>("StdName", k);
                f.StdType = (CESEnum_StdType)tbSt.GetFldValue<int>("StdType", k);
                f.ListFill = tbSt.GetFldValue<string>("ListFill", k);
                break;
            }
        }
        return f;
    }

    /// <summary>
    /// Fills record 0 of the main table from f after RefreshDesigner_ has run on it. Save calls
    /// this before it opens its transaction.
    /// </summary>
    private void SetMainTable_DbFld(ESDBFieldWord f)
    {
        f.RefreshDesigner_(m_oConnState);

        int i = 0;
        MainTable.SetFldValue("FldId", f.Id, f.Id_0, i);
        MainTable.SetFldValue("DataType", f.DataType, i);
        MainTable.SetFldValue("DtId", f.DtId, f.DtId, i);
        MainTable.SetFldValue("FldName", f.Name, f.Name_0, i);
        MainTable.SetFldValue("FldNo", f.No, i);
        MainTable.SetFldValue("BaseType", f.BaseType, i);
        MainTable.SetFldValue("InnerType", f.InnerType, i);
        MainTable.SetFldValue("IsIdentity", f.IsIdentity ? 1 : 0, i);
        MainTable.SetFldValue("NotNull", f.NotNull ? 1 : 0, i);
        // The real name is wrapped in square brackets according to the DBMS type of the current
        // accessor.
        MainTable.SetFldValue("RealName", SqlHelper.AddSquareBrackets(f.RealName, this.m_oDba.DBMSType), i);
        MainTable.SetFldValue("IfPk", f.IsPk ? 1 : 0, i);
        MainTable.SetFldValue("PicType", f.PicType, i);
        MainTable.SetFldValue("L", f.L, i);
        MainTable.SetFldValue("Expr", f.Expr, i);

        // The standard row is set here only when StdId is positive. UpdateStd later deletes it and
        // writes it again in any case.
        if (f.StdId > 0)
        {
            BOTable tbSt = SubTable("ES_WordStd");
            tbSt.SetFldValue("StdId", f.StdId, 0);
            tbSt.SetFldValue("FldId", f.Id, 0);
            tbSt.SetFldValue("ListFill", f.ListFill, 0);
        }
    }

    /// <summary>
    /// Saves one field. If dba is given, the call joins that accessor's transaction. Any failure
    /// returns false, and an exception is recorded through SetErr. The finally block always calls
    /// EndTrans with the flag that says whether this call opened the transaction. x.RefreshByDB_
    /// runs only after a successful commit, so the snapshots keep their old values after a failure.
    /// </summary>
    public bool Save(ref ESDBFieldWord x, IDBAccessor dba = null)
    {
        bool beginedTrans = false;
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }

            // A field counts as new when it is not marked as existing or its Id is 0. For example,
            // Id 5 with ExistsInDB false is added and keeps id 5, while Id 0 is first given a
            // system id.
            bool isAdd = !x.ExistsInDB || x.Id == 0;

            if (isAdd)
            {
                if (x.Id == 0 && x.Id == 0)
                {
                    x.Id = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdFldId, 1, "");
                }
            }

            SetMainTable_DbFld(x);

            // BeginTrans comes only after the id is assigned and the row is filled. beginedTrans
            // records whether this call opened the transaction.
            BeginTrans(ref beginedTrans);
            if (isAdd)
            {
                if (!Add())
                {
                    return false;
                }
            }
            else
            {
                if (!Update())
                {
                    return false;
                }
            }

            // UpdateStd runs its own BeginTrans/CommitTrans pair while the transaction started
            // above is still open.
            if (!UpdateStd(x))
            {
                return false;
            }

            if (!CommitTrans(ref beginedTrans))
            {
                return false;
            }
            x.RefreshByDB_();

            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBFieldWord.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(beginedTrans);
        }
    }

    /// <summary>
    /// Replaces the field's standard row by deleting first and then inserting. Every ES_WordStd row
    /// with this FldId is removed, and a new row is written only when StdId is positive, so a StdId
    /// of 0 clears the standard.
    /// </summary>
    public bool UpdateStd(ESDBFieldWord x)
    {
        bool beginedTrans = false;
        try
        {
            BeginTrans(ref beginedTrans);
            BOTable tb = SubTable("ES_WordStd");
            tb.ClearFilter();
            tb.SetFilter("FldId", x.Id);
            if (!tb.Delete())
            {
                return false;
            }

            if (x.StdId > 0)
            {
                // Clears earlier values and the FldId filter, so the insert carries only the three
                // values set next.
                tb.ClearValuesAndFilter();
                tb.SetFldValue("StdId", x.StdId, 0);
                tb.SetFldValue("FldId", x.Id, 0);
                tb.SetFldValue("ListFill", x.ListFill, 0);
                if (!tb.Add2DB())
                {
                    return false;
                }
            }

            if (!CommitTrans(ref beginedTrans))
            {
                return false;
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBFieldWord.UpdateStd: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(beginedTrans);
        }
    }

    /// <summary>
    /// Deletes the field rows of table dtId. fldIds narrows the delete to a comma-separated id
    /// list: "3,7,9" gives FldId in (3,7,9), and an empty string deletes every field of that table.
    /// An empty entry such as "3,,7" makes int.Parse throw, and this method does not catch it.
    /// </summary>
    public bool Delete(int dtId, string fldIds = "")
    {
        MainTable.ClearFilter();
        MainTable.SetFilter("DtId", dtId);
        if (!string.IsNullOrEmpty(fldIds))
        {
            string[] arrayId = fldIds.Split(',');
            MainTable.SetFilter("FldId", int.Parse(arrayId[0]), "in");
            for (int i = 1; i < arrayId.Length; i++)
            {
                MainTable.AddValue2Filter("FldId", int.Parse(arrayId[i]));
            }
        }
        return Delete();
    }

    /// <summary>
    /// Deletes every standard row of fldId inside its own transaction. If the delete fails, the
    /// table's error text is copied into this set's error.
    /// </summary>
    public bool RemoveStds(int fldId)
    {
        bool beginedTrans = false;
        try
        {
            BeginTrans(ref beginedTrans);
            BOTable tb = SubTable("ES_WordStd");
            tb.Connect(m_oDba);
            tb.SetFilter("FldId", fldId);
            if (!tb.Delete())
            {
                SetErr(tb.ErrInfo);
                return false;
            }
            return CommitTrans(ref beginedTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESDBFieldWord.RemoveStds: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(beginedTrans);
        }
    }
}

public class ESDBTableWord : BOItem
{
    /// <summary>
    /// 全局唯一标示
    /// </summary>
    int id = 0;
    public int Id
    {
        get { return id; }
        internal set { id = value; }
    }

    /// <summary>
    /// RefreshByDB_ sets this, and each field's Id_0 and Name_0, from the current values.
    /// </summary>
    int id_0 = 0; //用于表单类的修改判断
    public int Id_0
    {
        get { return id_0; }
        internal set { id_0 = value; }
    }

    string name_0; //用于表单类的修改判断
    public string Name_0
    {
        get { return name_0; }
        internal set { name_0 = value; }
    }

    public string Name = "";

    public string ViewClassPath = "";

    public bool CanMap = true;

    public string MapByRtIds = "";

    public string MapByRtNames = "";

    public bool Created = false;

    public bool IsView = false; //是否经过加工的视图，不是物理存储的表

    public int Style = 0; //1:frm, 2:grid

    public string RealName = "";

    /// <summary>
    /// Fields is the working list. Fields_0 below is rebuilt from it on each refresh, and
    /// GetDelFieldIds compares the two.
    /// </summary>
    protected ESDBFieldsWord m_lFields = new ESDBFieldsWord();

    public ESDBFieldsWord Fields
    {
        get { return m_lFields; }
        set { m_lFields = value; }
    }

    protected ESDBFieldsWord m_lFields_0 = new ESDBFieldsWord();
    internal ESDBFieldsWord Fields_0
    {
        get { return m_lFields_0; }
        set { m_lFields_0 = value; }
    }

    bool isReadOnly_0 = false;
    public bool ReadOnly
    {
        get { return isReadOnly_0; }
        internal set { isReadOnly_0 = value; }
    }

    bool isBuiltIn_0 = false;
    public bool BuiltIn
    {
        get { return isBuiltIn_0; }
        internal set { isBuiltIn_0 = value; }
    }

    ESDtDesignerAcl acl = new ESDtDesignerAcl();
    public ESDtDesignerAcl Acl
    {
        get { return acl; }
        set { acl = value; }
    }

    /// <summary>
    /// Marks the table as stored and takes snapshots of Id and Name. It then clears Fields_0 and
    /// adds each current field back under its name and id, setting that field's Id_0 and Name_0
    /// along the way. InnerType_0 and IsPk_0 are not touched here.
    /// </summary>
    internal override void RefreshByDB_()
    {
        this.ExistsInDB = true;
        Id_0 = Id;
        Name_0 = Name;

        Fields_0.Clear();
        foreach (ESDBFieldWord f in Fields)
        {
            f.Id_0 = f.Id;
            f.Name_0 = f.Name;
            Fields_0.Add(f.Name, f, f.Id);

            // Registers the field's id with Fields when that id is not already there.
            if (!Fields.ContainsId(f.Id))
            {
                Fields.AddId(f.Id, f.Name);
            }
        }
    }

    /// <summary>
    /// Lists, comma-separated, the ids in Fields_0 that Fields no longer contains, in the format
    /// the repository's Delete accepts. For example, Fields_0 ids 3, 7 and 9 with Fields ids 3 and
    /// 9 give "7". If nothing was removed, the result is "".
    /// </summary>
    internal string GetDelFieldIds()
    {
        string fieldIds = "";
        foreach (ESDBFieldWord f in Fields_0)
        {
            if (!Fields.ContainsId(f.Id))
            {
                if (!string.IsNullOrEmpty(fieldIds))
                {
                    fieldIds += ",";
                }
                fieldIds += f.Id.ToString();
            }
        }
        return fieldIds;
    }
}

public class ESDBTablesWord : BOList<ESDBTableWord>
{
    /// <summary>
    /// Linear scan that returns the first table whose Id matches, or null if none does.
    /// </summary>
    public ESDBTableWord FindId(int id)
    {
        foreach (ESDBTableWord d in this)
        {
            if (d.Id == id)
            {
                return d;
            }
        }
        return null;
    }

    /// <summary>
    /// Tries the list's own key lookup first. On a miss it falls back to the first table whose
    /// RealName equals key, and returns null if neither finds one.
    /// </summary>
    public new ESDBTableWord Item(string key)
    {
        ESDBTableWord d = base.Item(key);
        if (d == null)
        {
            for (int i = 0; i < Count; i++)
            {
                if (Item(i).RealName == key)
                {
                    d = Item(i);
                    break;
                }
            }
        }
        return d;
    }

    /// <summary>
    /// Emits one wordStd element for each field with a nonzero StdId, across all tables, carrying
    /// the table name, field name, standard name, the numeric StdType and ListFillDesc. A non-empty
    /// StdXml_ is parsed and appended as a child element. The result is the root element's markup,
    /// which is "&lt;wordStds /&gt;" when no field has a standard.
    /// </summary>
    public string ToXml_Std()
    {
        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
        XmlElement eStds = doc.CreateElement("wordStds");

        XmlElement eStd = null;
        ESDBFieldWord f = null;

        for (int i = 0; i < Count; i++)
        {
            for (int j = 0; j < Item(i).Fields.Count; j++)
            {
                f = Item(i).Fields.Item(j);

                if (f.StdId != 0)
                {
                    eStd = doc.CreateElement("wordStd");

                    eStd.SetAttribute("TableName", Item(i).Name);
                    eStd.SetAttribute("FldName", f.Name);
                    eStd.SetAttribute("StdName", f.StdName);
                    eStd.SetAttribute("StdType", ((int)f.StdType).ToString());
                    eStd.SetAttribute("ListFillDesc", f.ListFillDesc);

                    if (!string.IsNullOrEmpty(f.StdXml_)) // 设计器使用
                    {
                        doc.LoadXml(f.StdXml_);
                        eStd.AppendChild(doc.DocumentElement);
                    }

                    eStds.AppendChild(eStd);
                }
            }
        }

        return eStds.OuterXml;
    }
}
