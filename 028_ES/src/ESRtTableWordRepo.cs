/*
 * Stores and loads report table definitions and their field rows, and creates, changes and drops
 * the physical database table each definition describes. Init_ declares the schema: a main ES_Rtts
 * row, a one-to-one ES_DataTable row joined by DtId, and one-to-many ES_Rtfs field rows joined by
 * RttId. GetBO and SetBO copy between those rows and ESRtTableWord objects. The public methods
 * allocate ids, then save inside a BeginTrans/CommitTrans/EndTrans bracket. The shared
 * ESRtFieldWordRepo writes the individual field rows, so every Connect/JoinTrans override first
 * connects the base and then puts that repo on the same accessor or transaction.
 */
using System;
using CLDBCommon;

/// <summary>
/// Repository for report table definitions; its Connect and JoinTrans members hide the base ones
/// with new, so calls made through a BOSet-typed reference go to the base versions and leave the
/// field repo unconnected.
/// </summary>
public class ESRtTableWordRepo:BOSet
{
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        // The base connect must run first, because the field repo then joins this object's
        // transaction; without that join, field saves would run outside the table's transaction.
        base.Connect(st, otherDB, localDbKey);
        m_oRteWordRepo.JoinTrans(this);
    }

    public new void Connect(IDBAccessor dba)
    {
        base.Connect(dba);
        // Passes m_oDba, the accessor the base just stored, so the field repo shares the same
        // connection.
        m_oRteWordRepo.Connect(m_oDba);
    }

    public new void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
        // The local connection is opened by the base, and the field repo is then joined to the
        // resulting accessor.
        m_oRteWordRepo.JoinTrans(m_oDba);
    }

    public new void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        // Joins the field repo to m_oDba after the base has taken over dba, so both objects commit
        // together.
        m_oRteWordRepo.JoinTrans(m_oDba);
    }

    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        // Here the field repo joins the same operator x directly, not this object.
        m_oRteWordRepo.JoinTrans(x);
    }

    /// <summary>
    /// Declares the schema once per instance. The main table is ES_Rtts, read through ES_v_Rtts;
    /// RttId is its identity key; ES_DataTable is attached one-to-one on DtId; ES_Rtfs is attached
    /// one-to-many on RttId. The names declared here are the column names GetBO, SetBO and the
    /// filters use, so a rename must be made in all of them.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_Rtts", "ES_v_Rtts", "", "", "", "");
        // The trailing true marks RttId as the key; RtId on the next line passes false and is
        // capped at 0x14 (20) characters.
        AddFldInMain("RttId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        //主键
        AddFldInMain("RtId", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0x14, false);
        AddFldInMain("SheetId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        //页
        AddFldInMain("DtId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        //数据表
        AddFldInMain("OccurNo", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // Style holds an int cast to and from CESEnum_TabStyle in GetBO and SetBO.
        AddFldInMain("Style", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        //表格布局形式
        AddFldInMain("Extendable", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("Extendable1", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("IfHidden", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("Num", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // Alias is capped at 200 characters and also becomes the alias of the view table in
        // GetBOsForView.
        AddFldInMain("Alias", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInMain("HasGrp", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("Required", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("UpdTime", ESDataTypes.dt_datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

        // SysFldOrd holds the text UpdateOrd builds for negative ordering ids, such as "3:<order
        // type>:fillDate".
        AddFldInMain("SysFldOrd", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);

        // Alternate key on the pair RtId,DtId, so a data table appears once per RtId.
        MainTable.AddAk("RtId,DtId", 0);
        //非存储字段
        AddFldInMain("DtName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("RealName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("State", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("DsId", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("DsName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("RefName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("SupportTrans", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("BuiltIn", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("RtName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("SheetName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);

        // The data table row is attached with Enum_SaveAction.none; Add names it explicitly when
        // it has to be inserted.
        AddSubTable("ES_DataTable", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2One, "", "");

        // DtId carries the key flag true in the data table row.
        AddFldInSub("ES_DataTable", "DtId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_DataTable", "DtName", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        // State 1 means the physical table exists; CreateTable sets it, UnCreateTable clears it,
        // and GetBO reads it back as Created.
        AddFldInSub("ES_DataTable", "State", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // CreDate is written only for a new data table row (DtId_0 == 0) in SetBO.
        AddFldInSub("ES_DataTable", "CreDate", ESDataTypes.dt_datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_DataTable", "RealName", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0x100);
        AddFldInSub("ES_DataTable", "RefName", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0x100);
        AddFldInSub("ES_DataTable", "CreUId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_DataTable", "CreUName", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInSub("ES_DataTable", "UpdUId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_DataTable", "UpdUName", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInSub("ES_DataTable", "UpdTime", ESDataTypes.dt_datetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

        // Joins ES_DataTable to the main row on DtId, with no delete action on either side.
        AddFk("ES_DataTable", "DtId", "DtId", Enum_DelAction.none, Enum_DelAction.none);

        // Field rows are declared with Enum_SaveAction.add and read through the ES_v_Rtfs view.
        AddSubTable("ES_Rtfs", "ES_v_Rtfs", "", "", false, Enum_SaveAction.add, Enum_RelaType.One2Many, "", "");

        // RtfId is the key of a field row; UntreatedFldId and both UpdateFlds overloads assign it
        // when it is 0.
        AddFldInSub("ES_Rtfs", "RtfId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);

        AddFldInSub("ES_Rtfs", "RtId", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0x14, false);
        AddFldInSub("ES_Rtfs", "SheetId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");


        // FldId maps to ESRtFieldWord.BaseFldId; UntreatedFldId allocates it for new fields that
        // lack one.
        AddFldInSub("ES_Rtfs", "FldId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "RttId", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        //外键
        AddFldInSub("ES_Rtfs", "RtfNo", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        //字段在表中 的序号
        AddFldInSub("ES_Rtfs", "DataRng", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        // Rf, Rt, Cf and Ct are declared but not read or written by the methods below.
        AddFldInSub("ES_Rtfs", "Rf", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "Rt", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "Cf", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "Ct", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");


        // FullName and FldAlias are stored here; FldAlias becomes the field alias in
        // GetBOsForView.
        AddFldInSub("ES_Rtfs", "FullName", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInSub("ES_Rtfs", "FldAlias", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInSub("ES_Rtfs", "HeadMark", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // From here on, the fields declared with the extra true argument and empty display names
        // (FldName, RealName, BaseType, L, D, IfPk, InnerType) are only read back. L and D feed
        // BaseType2DataType as length and decimals.
        AddFldInSub("ES_Rtfs", "FldName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);

        AddFldInSub("ES_Rtfs", "RealName", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_Rtfs", "BaseType", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_Rtfs", "L", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_Rtfs", "D", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_Rtfs", "IfPk", ESDataTypes.dt_int, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_Rtfs", "InnerType", ESDataTypes.dt_string, "", "", 0, false, CESEnum_SysId.none, true);
        // UpdTime in the field rows is declared without a display name and without the extra flag.
        AddFldInSub("ES_Rtfs", "UpdTime", ESDataTypes.dt_datetime, "", "");
        AddFldInSub("ES_Rtfs", "IfHidden", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "OrdNo", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "OrdType", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "GrpNo", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_Rtfs", "GrpOrdType", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // GrpSortFlds is sized 4000 characters to hold the text after the colon of one UpdateGrp
        // entry.
        AddFldInSub("ES_Rtfs", "GrpSortFlds", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000*2);
        // DataFormat and DFApplyToStdList are written only by UpdateField; SetBO does not touch
        // them.
        AddFldInSub("ES_Rtfs", "DataFormat", ESDataTypes.dt_string, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        AddFldInSub("ES_Rtfs", "DFApplyToStdList", ESDataTypes.dt_int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

        // Field rows reference the main row by RttId, with Enum_DelAction.cascade as the first
        // delete action.
        AddFk("ES_Rtfs", "RttId", "RttId", Enum_DelAction.cascade, Enum_DelAction.none);

    }

    /// <summary>
    /// Builds one table object from main row rowIndex and the field rows loaded alongside it. It is
    /// marked ExistsInDB, and Id_0 and Name_0 are set to the loaded values, so later saves can tell
    /// changed keys and names from unchanged ones.
    /// </summary>
    private ESRtTableWord GetBO(int rowIndex = 0)
    {
        ESRtTableWord bo = new ESRtTableWord();
        bo.ExistsInDB = true;
        bo.Id = MainTable.GetFldValue<int>("RttId", rowIndex);
        bo.Id_0 = bo.Id;
        bo.RtId = MainTable.GetFldValue<string>("RtId", rowIndex);
        bo.SheetId = MainTable.GetFldValue<int>("SheetId", rowIndex);
        bo.SheetName = MainTable.GetFldValue<string>("SheetName", rowIndex);

        bo.DtId = MainTable.GetFldValue<int>("DtId", rowIndex);
        bo.Style = (CESEnum_TabStyle)MainTable.GetFldValue<int>("Style", rowIndex);
        // Int flags become booleans only when the column equals exactly 1; 0, null and other
        // values all give false.
        bo.ExtDownward = (MainTable.GetFldValue<int>("Extendable", rowIndex) == 1);
        bo.ExtRightward = (MainTable.GetFldValue<int>("Extendable1", rowIndex) == 1);
        bo.Hidden = (MainTable.GetFldValue<int>("IfHidden", rowIndex) == 1);
        bo.Num = MainTable.GetFldValue<int>("Num", rowIndex);
        bo.Alias = MainTable.GetFldValue<string>("Alias", rowIndex);
        bo.Required = (MainTable.GetFldValue<int>("Required", rowIndex) == 1);
        // Name comes from DtName, the data table name returned by the view, not from Alias.
        bo.Name = MainTable.GetFldValue<string>("DtName", rowIndex);
        bo.RealName = MainTable.GetFldValue<string>("RealName", rowIndex);
        // Created reflects the data table State column, where 1 means the physical table has been
        // built.
        bo.Created = MainTable.GetFldValue<int>("State", rowIndex) == 1;
        bo.SupportTrans = MainTable.GetFldValue<int>("SupportTrans", rowIndex);
        bo.Name_0 = bo.Name;
        bo.SysFldOrd = MainTable.GetFldValue<string>("SysFldOrd", rowIndex);

        ESRtFieldWord rtf = null;
        BOTable boSubTable = null;
        // Every loaded field row is scanned and only those whose RttId equals this table's Id are
        // kept. When GetList loaded several tables, each call picks out its own fields from the
        // same sub table.
        boSubTable = SubTable("ES_Rtfs");
        for (int j = 0; j < boSubTable.RecordNum; j++)
        {
            if (boSubTable.GetFldValue<int>("RttId", j) == bo.Id)
            {
                rtf = new ESRtFieldWord();
                rtf.ExistsInDB = true;
                rtf.Id = boSubTable.GetFldValue<int>("RtfId", j);
                rtf.Id_0 = rtf.Id;
                rtf.Name = boSubTable.GetFldValue<string>("FldName", j);
                rtf.RealName = boSubTable.GetFldValue<string>("RealName", j);
                rtf.RtId = boSubTable.GetFldValue<string>("RtId", j);
                
                rtf.SheetId = boSubTable.GetFldValue<int>("SheetId", j);

                rtf.BaseFldId = boSubTable.GetFldValue<int>("FldId", j);
                rtf.RttId = boSubTable.GetFldValue<int>("RttId", j);

                rtf.RtfNo = boSubTable.GetFldValue<int>("RtfNo", j);

                rtf.BaseType = (CESEnum_BaseType)boSubTable.GetFldValue<int>("BaseType", j);

                rtf.L = boSubTable.GetFldValue<int>("L", j);
                rtf.D = boSubTable.GetFldValue<int>("D", j);

                rtf.OrdNo = boSubTable.GetFldValue<int>("OrdNo", j);
                rtf.OrdType = (CESEnum_OrdType)boSubTable.GetFldValue<int>("OrdType", j);
                rtf.GrpNo = boSubTable.GetFldValue<int>("GrpNo", j);
                rtf.GrpOrdType = (CESEnum_OrdType)boSubTable.GetFldValue<int>("GrpOrdType", j);
                rtf.GrpSortFlds = boSubTable.GetFldValue<string>("GrpSortFlds", j);
                rtf.Hidden = boSubTable.GetFldValue<int>("IfHidden", j) == 1;

                // Fields are keyed by both name and id, which ItemById in UpdateOrd and UpdateGrp
                // relies on.
                bo.Fields.Add(rtf.Name, rtf, rtf.Id);
            }
        }
        return bo;
    }

    /// <summary>
    /// Copies a table object into the main row rowIndex, the data table row and one ES_Rtfs row per
    /// field, ready for Add, Update, Add2DB or Update2DB. The three-argument SetFldValue calls pass
    /// the current and the original key, so an update can find the stored row by its old value.
    /// </summary>
    private void SetBO(ESRtTableWord bo, int rowIndex = 0)
    {
        // Refreshes the object through the connection state before its values are read.
        bo.RefreshDesigner_(m_oConnState);

        // Clears earlier values so columns not set below do not carry over from a previous call.
        MainTable.ClearValues();
        MainTable.SetFldValue("RttId", bo.Id, bo.Id_0, rowIndex);
        MainTable.SetFldValue("RtId", bo.RtId, rowIndex);
        MainTable.SetFldValue("SheetId", bo.SheetId, rowIndex);
        MainTable.SetFldValue("DtId", bo.DtId, rowIndex);
        MainTable.SetFldValue("Style", (int)bo.Style, rowIndex);
        MainTable.SetFldValue("Extendable", bo.ExtDownward ? 1 : 0, rowIndex);
        MainTable.SetFldValue("Extendable1", bo.ExtRightward ? 1 : 0, rowIndex);
        MainTable.SetFldValue("IfHidden", bo.Hidden ? 1 : 0, rowIndex);
        MainTable.SetFldValue("Num", bo.Num, rowIndex);
        MainTable.SetFldValue("Alias", bo.Alias, rowIndex);
        MainTable.SetFldValue("HasGrp", bo.HasGrp ? 1 : 0, rowIndex);
        MainTable.SetFldValue("Required", bo.Required ? 1 : 0, rowIndex);
     
        // RtId and DtId are set again here, RtId with itself as the original and DtId with DtId_0
        // as the original.
        MainTable.SetFldValue("RtId", bo.RtId, bo.RtId, rowIndex);
        MainTable.SetFldValue("DtId", bo.DtId, bo.DtId_0, rowIndex);

        BOTable boSubTable = null;
        boSubTable = SubTable("ES_DataTable");
        boSubTable.SetFldValue("DtId", bo.DtId, bo.DtId_0, rowIndex);
        boSubTable.SetFldValue("DtName", bo.Name, bo.Name_0, rowIndex);
        boSubTable.SetFldValue("State", bo.Created ? 1 : 0, rowIndex);
        // Only a data table row that has never been saved (DtId_0 == 0) gets a creation date. The
        // value is the DBMS's own current-time function text, marked plainText so the database
        // evaluates it; it is not sent as a literal.
        if (bo.DtId_0 == 0) boSubTable.SetFldValue("CreDate", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, dba.DBMSType), rowIndex, false, null, Enum_FldValueState.plainText);

        boSubTable.SetFldValue("RealName", bo.RealName, rowIndex);
        // UpdTime is stamped the same way on every save.
        boSubTable.SetFldValue("UpdTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, dba.DBMSType), rowIndex, false, null, Enum_FldValueState.plainText);

        BOTable boSubTable1 = SubTable("ES_Rtfs");
        // Field rows are rebuilt from scratch, so row j always matches Fields[j] and no stale rows
        // survive.
        boSubTable1.ClearValues();
        ESRtFieldWord rtf;
        for (int j = 0; j < bo.Fields.Count; j++)
        {
            rtf = bo.Fields[j];
            boSubTable1.SetFldValue("RtfId", rtf.Id, rtf.Id_0, j);
            boSubTable1.SetFldValue("FldName", rtf.Name, rtf.Name_0, j);
            boSubTable1.SetFldValue("RealName", rtf.RealName, j);
            boSubTable1.SetFldValue("RtId", rtf.RtId, j);
            boSubTable1.SetFldValue("SheetId", rtf.SheetId,j);
            boSubTable1.SetFldValue("FldId", rtf.BaseFldId, j);
            boSubTable1.SetFldValue("RttId", rtf.RttId, j);
            boSubTable1.SetFldValue("RtfNo", rtf.RtfNo,j);
            boSubTable1.SetFldValue("BaseType", (int)rtf.BaseType, j);
            boSubTable1.SetFldValue("L", rtf.L, j);
            boSubTable1.SetFldValue("D", rtf.D, j);

            boSubTable1.SetFldValue("OrdNo", rtf.OrdNo, j);
            boSubTable1.SetFldValue("OrdType", (int)rtf.OrdType, j);
            boSubTable1.SetFldValue("GrpNo", rtf.GrpNo, j);
            boSubTable1.SetFldValue("GrpOrdType", (int)rtf.GrpOrdType, j);
            boSubTable1.SetFldValue("GrpSortFlds", rtf.GrpSortFlds, j);
            boSubTable1.SetFldValue("IfHidden", rtf.Hidden ? 1 : 0, j);
        }
    }

    /// <summary>
    /// Field repository shared by this object; every connect and join override keeps it on the same
    /// accessor so field saves join the table's transaction.
    /// </summary>
    ESRtFieldWordRepo m_oRteWordRepo = new ESRtFieldWordRepo();
    public ESRtTableWordRepo()
    {
        // The field initializer above runs before this body, so the field repo exists before Init_
        // builds the schema.
        Init_();
    }

    /// <summary>
    /// Builds an unconnected-to-store BOTable that describes one table for viewing. A nonzero dtId
    /// is applied as the main-row RttId filter; otherwise the field rows are filtered by rtfId.
    /// Returns null when GetOne finds nothing. The result has one field per loaded field row, typed
    /// through BaseType2DataType from BaseType, L and D, with IfPk == 1 marking key fields.
    /// </summary>
    internal BOTable GetBOsForView(int dtId = 0, int rtfId = 0)
    {        
        ClearValuesAndFilter();
        // flag is passed as GetOne's fourth argument and is true only when dtId was given.
        bool flag = !(dtId == 0);
        BOTable rte = SubTable("ES_Rtfs");
        if (dtId!=0)
        {
            MainTable.SetFilter("RttId", dtId);
        }
        else
        {
            rte.SetFilter("RtfId", rtfId);
        }

        if (!GetOne(false, "", "", flag))
        {
            return null;
        }
        BOTable bo = new BOTable();
        // The view table is named from DtName with Alias as its alias, taken from the single
        // loaded main row.
        bo.SetTableName(MainTable.GetFldText("DtName", 0), "", MainTable.GetFldText("Alias", 0), "", "");
        for (int i=0;i< rte.RecordNum;i++)
        { 
            bo.AddField(rte.GetFldText("FldName", i), DBHelper.BaseType2DataType((CESEnum_BaseType)rte.GetFldValue<int>("BaseType", i), rte.GetFldValue<int>("L", i), rte.GetFldValue<int>("D", i)), rte.GetFldText("FldAlias", i), "", rte.GetFldValue<int>("L", i), rte.GetFldValue<int>("IfPk", i) == 1);
        }

        // The result is connected with this repo's connection state, so callers can query it
        // straight away.
        bo.Connect(m_oConnState);
        return bo;
    }

    /// <summary>
    /// Loads every table row with the given RtId, converts each with GetBO, and asks the field repo
    /// to load fields onto the set with true as the second argument. Returns null if GetList fails;
    /// an RtId with no rows yields an empty set.
    /// </summary>
    public ESRtTablesWord GetRtTablesOnRt(string rtId)
    {
        ESRtTablesWord tables = new ESRtTablesWord();
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", rtId);
        if (!GetList(true, false))
        {
            return null;
        }
        ESRtTableWord table = null;
        // Tables are keyed by Name and Id; GetBO has already attached the field rows loaded with
        // the list.
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            table = GetBO(i);
            tables.Add(table.Name, table, table.Id);

        }
        m_oRteWordRepo.LoadFieldsOnTables(ref tables, true);
        return tables;
    }

    /// <summary>
    /// Inserts a new table definition with its fields in one transaction. A new data table id is
    /// drawn only when DtId is 0, and only then is ES_DataTable named for insertion. A fresh RttId
    /// is always drawn. Fields are then given ids and saved one by one through the field repo. On
    /// commit the object is refreshed from the database.
    /// </summary>
    public bool Add(ref ESRtTableWord x)
    {
        bool flag = false;
        try
        {
            string subTable = "";

            if (x.DtId == 0)
            {
                subTable = "ES_DataTable";
                x.DtId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDtId, 1);
            }
            x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRttId, 1);
            // RealName starts equal to Name for a new table.
            x.RealName = x.Name;
            ClearValues();
            SetBO(x, 0);
            // Field rows built by SetBO are discarded so that Add inserts only the main and data
            // table rows; fields are saved after ids are assigned.
            SubTable("ES_Rtfs").ClearValues();
            BeginTrans(ref flag);
            if (!Add(false, subTable, true)) return false;
            // Runs after the main insert so x.Id and x.DtId are final when copied onto fields that
            // lack them.
            UntreatedFldId(ref x);
            int i = 0;
            ESRtFieldWord f = null;
            for (i = 0; i < x.Fields.Count; i++)
            {
                f = x.Fields[i];
                // The second argument false is the created-table flag passed to the field repo's
                // Save; any field failure copies the repo's error here and returns false before
                // commit.
                if (!m_oRteWordRepo.Save(ref f, false, false))
                {
                    SetErr(m_oRteWordRepo.ErrInfo);
                    return false;
                }
            }
            // CommitTrans is reached only if every step succeeded; early returns leave the commit
            // to be skipped and EndTrans in finally still runs.
            bool flag2 = CommitTrans(ref flag);
            if (flag2)
            {
                x.RefreshByDB_();
            }
            return flag2;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESRtTableWord.Add: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Loads one table whose RttId equals dtId, plus its fields through the field repo (second
    /// argument false). Returns null when no row matches.
    /// </summary>
    private ESRtTableWord GetBOByDtId0(int dtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RttId", dtId);
        if (!GetOne(false, "", "", true))
        {
            return null;
        }
        ESRtTableWord rte = GetBO();
        m_oRteWordRepo.LoadFieldsOnTables(ref rte, false);
        return rte;
    }

    /// <summary>
    /// Saves fields of x through the field repo inside a transaction, after assigning ids to fields
    /// whose Id is 0. With newOnly true, fields already marked ExistsInDB are skipped. The physical
    /// table is treated as created only if a table named x.Name exists and x.Created is set.
    /// </summary>
    public bool UpdateFlds(ref ESRtTableWord x, bool newOnly = false, IDBAccessor dba = null)
    {
        bool flag = false;
        try
        {
            // Checks by table name before the transaction starts.
            bool existsInDB = DBHelper.CheckTableExists(m_oDba, x.Name);
            UntreatedFldId(ref x);
            BeginTrans(ref flag);
            ESRtFieldWord rtf = null;
            for (int i = 0; i < x.Fields.Count; i++)
            {
                rtf = x.Fields[i];
                if (!newOnly || !rtf.ExistsInDB)
                {
                    if (!m_oRteWordRepo.Save(ref rtf, existsInDB && x.Created, false))
                    {
                        SetErr(m_oRteWordRepo.ErrInfo);
                        return false;
                    }
                }
            }
            return CommitTrans(ref flag);
        }
        catch (Exception e)
        {
            SetErr("Error in ESRtTableWord.UpdateFlds: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Gives every field with Id 0 a new RtfId and, if it lacks one, a new FldId, and fills missing
    /// RttId, DtId and RtId from the table. The value returned by GetSysId is used as the first of
    /// a block of untreatedNum ids. Example: two new fields and a return of 500 for RtfId give ids
    /// 500 and 501. The FldId block is only advanced for new fields whose BaseFldId is 0, so part
    /// of it can go unused.
    /// </summary>
    private void UntreatedFldId(ref ESRtTableWord bo)
    {
        int untreatedNum=0;
        foreach (ESRtFieldWord rt in bo.Fields)
        {
            if (rt.Id == 0)
            {
                untreatedNum++;
            }            
        }
        // With no new fields no ids are drawn, and existing fields keep their RttId, DtId and RtId
        // as they are.
        if (untreatedNum == 0) return;
        int fldId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdFldId, untreatedNum);
        int rtfId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRtfId, untreatedNum);
        foreach (ESRtFieldWord rt in bo.Fields)
        {
            // Table links are filled for every field, new or old, so fields attached before the
            // table had ids still point at it.
            if (rt.RttId == 0)
            {
                rt.RttId = bo.Id;
            }
            if (rt.DtId == 0)
            {
                rt.DtId = bo.DtId;
            }
            if (string.IsNullOrEmpty (rt.RtId))
            {
                rt.RtId = bo.RtId;
            }
            if (rt.Id == 0)
            {
                if (rt.BaseFldId == 0)
                {
                    rt.BaseFldId = fldId;
                    fldId++;
                }
                rt.Id = rtfId;
                // Registers the new id in the collection's id index so ItemById can find the
                // field.
                bo.Fields.AddId(rtfId,rt.Name);
                rtfId++;
            }
        }
    }

    /// <summary>
    /// Returns the tables matching the filter, each with its fields, or null if GetList fails or an
    /// exception is caught. Each criterion is applied only when set: a non-empty RtId, CreatedOnly
    /// (State = 1), ExcludeHidden (IfHidden = 0), and nonzero Style or SheetId. An all-default
    /// filter lists every table.
    /// </summary>
    public ESRtTablesWord GetAll(CESType_FilterRtTable filter, bool withFlds = true)
    {
        try
        {
            ESRtTablesWord tables = new ESRtTablesWord();
            ClearValuesAndFilter();
            if (!string.IsNullOrEmpty(filter.RtId))
            {
                MainTable.SetFilter("RtId", filter.RtId);
            }
            if (filter.CreatedOnly)
            {
                MainTable.SetFilter("State", 1);
            }
            if (filter.ExcludeHidden)
            {
                MainTable.SetFilter("IfHidden", 0);
            }
            if (filter.Style != 0)
            {
                MainTable.SetFilter("Style", filter.Style, "=");
            }
            if (filter.SheetId != 0)
            {
                MainTable.SetFilter("SheetId", filter.SheetId, "=");
            }
            if (!GetList(true, false))
            {
                return null;
            }
            ESRtTableWord table = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                table = GetBO(i);
                tables.Add(table.Name, table, table.Id);
                
            }
            // Fields are loaded through the field repo with false as the second argument, which
            // differs from GetRtTablesOnRt.
            m_oRteWordRepo.LoadFieldsOnTables(ref tables, false);
            return tables;
        }
        catch (Exception e)
        {
            SetErr("Error in ESRtTableWord.GetAll: " + e.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    /// <summary>
    /// Inserts or updates one table definition and keeps the physical table in step with x.Created.
    /// A row is new when it is not ExistsInDB or its Id is 0. With withField the field rows are
    /// saved with it. When dba is given, this object and the field repo join the caller's
    /// transaction and no commit is made here; the caller must commit.
    /// </summary>
    public bool Save(ref ESRtTableWord x, bool withField= false, IDBAccessor dba=null)
    {
        bool flag = false;
        try
        {
            // Existence of the physical table is read before any change, and later decides between
            // creating and dropping it.
            bool existsInDB = DBHelper.CheckTableExists(m_oDba, x.Name);
            if (dba != null)
            {
                JoinTrans(dba);
            }
            ESRtFieldWord rtf;
            bool saveMain = false;
            saveMain = !x.ExistsInDB || (x.Id == 0);
            if (saveMain && x.Id == 0)
            {
                x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRttId, 1);
            }
            bool shallSave1By1;
            int i;
            // Before SetBO runs, new fields get RtfIds and every field is pointed at x.Id, so the
            // rows SetBO writes carry the final keys.
            if (withField)
            {
                shallSave1By1 = false;
                for (i = 0; i < x.Fields.Count; i++)
                {
                    rtf = x.Fields[i];
                    shallSave1By1 = !rtf.ExistsInDB || (rtf.Id == 0);
                    if (shallSave1By1 && rtf.Id == 0)
                    {
                        rtf.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRtfId, 1);
                    }
                    rtf.RttId = x.Id;
                }
            }
            SetBO(x, 0);
            bool succ = false;
            BeginTrans(ref flag);
            if (saveMain)
            {
                if (withField)
                {
                    // Add with withField writes the main row and its subtables together; without
                    // it only the main row is inserted.
                    succ = Add(false, "", true);
                }
                else
                {
                    succ = MainTable.Add2DB(-1, "", true);
                }
                if (x.Created)
                {
                    // For a new definition already flagged Created, the physical table is built
                    // immediately; failure returns false.
                    if (!Create(ref x)) return false;
                }
            }
            else
            {
                if (withField)
                {
                    // Updates the main row, then the two-argument UpdateFlds overload saves the
                    // fields, including deletion of stored fields no longer in x.Fields.
                    succ = Update(false, "", false);
                    if (!UpdateFlds(ref x, dba)) return false;
                }
                else
                {
                    succ = MainTable.Update2DB(-1);
                }
                if (x.Created)
                {
                    // The physical table is built only when Created is set and no table of that
                    // name exists yet. When Created is false, an existing physical table is
                    // dropped through UnCreateTable.
                    if (!existsInDB)
                    {
                        Create(ref x);
                    }
                }
                else if ((existsInDB))
                {
                    UnCreateTable(ref x);
                }
            }
            // succ reflects the main-row write only; Create and UpdateFlds report their own
            // failures by returning earlier.
            if (!succ)
            {
                return false;
            }
            succ = true;
            // Commits only when this call owns the transaction; with a caller's dba the caller
            // decides.
            if (dba == null)
            {
                succ = CommitTrans(ref flag);
            }
            return succ;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESRtTableWord.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Saves all fields of x and deletes stored field rows of this table that are no longer in
    /// x.Fields, in one transaction. With dba given, the work joins the caller's transaction. The
    /// same Save call also receives the created-table flag existsInDB &amp;&amp; x.Created and true
    /// as the last argument.
    /// </summary>
    public bool UpdateFlds(ref ESRtTableWord x, IDBAccessor dba = null)
    {
        bool flag = false;
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }
            bool existsInDB = DBHelper.CheckTableExists(m_oDba, x.Name);
            int untreatedNum = 0;
                        // Counts fields with Id 0 so one block of RtfIds can be reserved.
                        int i = 0;
            for (i = 0; i < x.Fields.Count; i++)
            {
                if (x.Fields[ i].Id==0)
                {
                    untreatedNum++;
                }
            }
            int rtfId = 0;
            if (untreatedNum > 0)
            {
                // Ids here are drawn through m_oConnState rather than m_oDba; unlike
                // UntreatedFldId, BaseFldId, DtId and RtId are left as they are.
                rtfId=DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdRtfId, untreatedNum);
                for (i = 0; i < x.Fields.Count; i++)
                {
                    if (x.Fields[i].Id == 0)
                    {
                        x.Fields[i].Id = rtfId;
                        x.Fields[i].RttId = x.Id;
                        rtfId++;
                    }
                }
            }
            string delFlds = "", rNames="";
            // Must run after new ids are assigned, because it lists stored fields whose RtfId is
            // not among the current ids.
            delFlds = DelFlds(x, ref rNames);
            // A separate field repo joined to m_oDba writes the fields and deletions in this
            // method.
            ESRtFieldWordRepo ctrlrteRepo = new ESRtFieldWordRepo();
            ctrlrteRepo.JoinTrans(m_oDba);
            BeginTrans(ref flag);
            ESRtFieldWord rtf;
            for (i = 0; i < x.Fields.Count; i++)
            {
                rtf = x.Fields[i];
                if (!ctrlrteRepo.Save(ref rtf, existsInDB && x.Created, true))
                {
                    SetErr(ctrlrteRepo.ErrInfo);
                    return false;
                }
            }
            if (!string.IsNullOrEmpty(delFlds))
            {
                // Removes the listed field rows, also passing their real names, inside the same
                // transaction.
                if (!ctrlrteRepo.Delete(x, delFlds, rNames))
                {
                    SetErr(ctrlrteRepo.ErrInfo);
                    return false;
                }
            }
            bool succ = true;
            succ = CommitTrans(ref flag);
            return succ;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }

    }

    /// <summary>
    /// Returns the RtfIds, comma-joined, of stored field rows for x.Id that are absent from
    /// x.Fields, and sets rNames to their RealNames. Example: stored fields 1, 2 and 3 and current
    /// fields 1 and 3 give "2". With no current fields only the RttId filter applies, so every
    /// stored field is returned. Returns "" when nothing is to be removed. A failed query throws
    /// ESDBException.
    /// </summary>
    private string DelFlds(ESRtTableWord x, ref string rNames)
    {
        BOTable boSubTable = SubTable("ES_Rtfs");
        boSubTable.ClearValuesAndFilter();
        boSubTable.SetFilter("RttId", (object)x.Id);
        if (x.Fields.Count > 0)
        {
            // Builds a "not in" filter: the first id creates it and AddValue2Filter appends the
            // others.
            boSubTable.SetFilter("RtfId", x.Fields[0].Id, "not in");
            for (int k = 1; k < x.Fields.Count; k++)
            {
                boSubTable.AddValue2Filter("RtfId", x.Fields[k].Id);
            }
        }
        // Only RtfId and RealName are read, which is all this method returns.
        if (!boSubTable.GetList(false, "RtfId,RealName"))
        {
            throw new ESDBException(boSubTable.ErrDescription);
        }
        if (boSubTable.RecordNum == 0) return "";
        string delFlds = boSubTable.GetFldText("RtfId", 0);
        for (int k = 1; k < boSubTable.RecordNum; k++)
        {
            delFlds = delFlds+ ","+ boSubTable.GetFldText("RtfId", k);
        }
        rNames = boSubTable.LinkFldValue("RealName", "", ",");
        return delFlds;
    }

    /// <summary>
    /// Updates only RtfNo, IfHidden, DataFormat and DFApplyToStdList of one field row, keyed by Id
    /// with Id_0 as original. When the physical table exists (rt.Created) and the field definition
    /// changed, the column is also modified from Name_0 to Name with InnerType. A caller's dba
    /// means no commit here.
    /// </summary>
    public bool UpdateField(ESRtTableWord rt, ref ESRtFieldWord x, IDBAccessor dba = null)
    {
        bool flag = false;
        try
        {
            if (dba != null)
            {
                JoinTrans(dba);
            }
            BOTable boSubTable = SubTable("ES_Rtfs");
            boSubTable.ClearValuesAndFilter();
            boSubTable.SetFldValue("RtfId", x.Id, x.Id_0);
            boSubTable.SetFldValue("RtfNo", x.RtfNo);
            boSubTable.SetFldValue("IfHidden", x.Hidden ? 1 : 0);
            boSubTable.SetFldValue("DataFormat", x.DataFormat);
            boSubTable.SetFldValue("DFApplyToStdList",x.DFApplyToStdList?1:0);

            bool succ = false;
            BeginTrans(ref flag);
            // The last argument limits the update to these four columns, so other columns of the
            // row keep their stored values.
            if (!boSubTable.Update2DB(-1, "", "RtfNo,IfHidden,DataFormat,DFApplyToStdList"))
            {
                return false;
            }
            if (rt.Created && x.DefChanged_)
            {
                DBHelper.ModifyFldType(m_oDba, rt.Name, x.Name_0, x.Name, x.InnerType);
            }
            succ = true;
            if (dba == null)
            {
                succ = CommitTrans(ref flag);
            }
            return succ;
        }
        catch (Exception e)
        {
            SetErr("Error in ESRtTableWord.UpdateField: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Deletes the definition matching rtId and x.DtId, then drops the physical table named x.Name,
    /// all in the caller's dba transaction, which is joined first. This method commits itself.
    /// </summary>
    public bool Delete(string rtId, IDBAccessor dba, ESRtTableWord x)
    {
        bool flag = false;
        try
        {
            JoinTrans(dba);
            BeginTrans(ref flag);
            MainTable.ClearFilter();
            MainTable.SetFilter("RtId", rtId);
            // Both filters are needed: the main table's alternate key is RtId plus DtId.
            MainTable.SetFilter("DtId", (object)x.DtId);
            if (!Delete(true, false, true))
            {
                return false;
            }
            DBHelper.DropTable(dba, x.Name);
            bool flag2 = CommitTrans(ref flag);
            return flag2;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESRtTableWord.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }

    /// <summary>
    /// Builds the physical table in its own transaction bracket and sets x.Created only after a
    /// successful commit. Exceptions are caught inside CreateTable, not here.
    /// </summary>
    public bool Create(ref ESRtTableWord x)
    {
        bool isTransed = false;
        bool succ = false;
        try
        {
            BeginTrans(ref isTransed);
            succ = CreateTable(x);
            if (!succ) return false;
            succ = CommitTrans(ref isTransed);
            if (succ)
            {
                x.Created = true;
            }
            return succ;
        }
        finally
        {
            EndTrans(isTransed);
        }
    }

    /// <summary>
    /// Builds the table from TableBO, marks the data table row State = 1, and adds index
    /// "&lt;name&gt;_idx1" on the sysRcId and sysWiId system fields. The name is the table name
    /// passed through SqlHelper.RemoveBrackets, followed by _idx1. Every failure is recorded with
    /// SetErr and returns false.
    /// </summary>
    private bool CreateTable(ESRtTableWord bo)
    {
        try
        {
            BOTable x = TableBO(bo);
            // The built table joins this object's transaction so the DDL and the State update
            // commit together.
            x.JoinTrans(m_oDba);
            bool flag = x.Create(false, -1);
            if (!flag)
            {
                SetErr(x.ErrInfo);
                return false;
            }
            BOTable boSubTable = SubTable("ES_DataTable");
            boSubTable.ClearValues();
            // DtId is passed as both current and original value to address the existing row; only
            // State is written.
            boSubTable.SetFldValue("DtId", bo.DtId, bo.DtId);
            boSubTable.SetFldValue("State", 1);
            if (!boSubTable.Update2DB(-1, "", "State"))
            {
                SetErr(boSubTable.ErrInfo);
                return false;
            }
            string pk = SqlHelper.SysFldName(CESEnum_SysFld.sysRcId)+","+ SqlHelper.SysFldName(CESEnum_SysFld.sysWiId);
            DBHelper.CreateIndex(m_oDba, x.TableName, string.Format("{0}_{1}", SqlHelper.RemoveBrackets(x.TableName,m_oDba.DBMSType), "idx1"), pk);
            return flag;
        }
        catch (Exception e)
        {
            SetErr("Error in ESRtTableWord.Create: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Describes the physical table: one column per field, with type from BaseType, L and D, key
    /// and identity flags from the field, and InnerType, followed by seven system columns. Four
    /// string system columns of length 20 (sysRcId, sysRc1, sysWiId, sysRtId) come first, then
    /// three int columns (sysRn, sysCn, sysChanged).
    /// </summary>
    private BOTable TableBO(ESRtTableWord w)
    {
        BOTable bo = new BOTable();
        bo.SetTableName(w.Name);
        ESDataTypes fldType = ESDataTypes.dt_string;
        bool isPk = false;
        bool indentity = false;
        foreach (ESRtFieldWord f in w.Fields)
        {
            fldType =DBHelper.BaseType2DataType(f.BaseType, f.L, f.D);
            isPk = f.IsPk;
            indentity = f.IsIdentity;
            bo.AddField(f.Name, fldType, "", "", f.L, isPk, CESEnum_SysId.none, false,
                "", "", 0, false, true, "", f.D,f.InnerType,"",false,indentity);
        }

        bo.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRcId), ESDataTypes.dt_string, "", "", 20);
        bo.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRc1), ESDataTypes.dt_string, "", "", 20);
        bo.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), ESDataTypes.dt_string, "", "", 20);
        bo.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRtId), ESDataTypes.dt_string, "", "", 20);
        bo.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRn), ESDataTypes.dt_int, "", "");
        bo.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysCn), ESDataTypes.dt_int, "", "");
        bo.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysChanged), ESDataTypes.dt_int, "", "");
        return bo;
    }

    /// <summary>
    /// Drops the physical table and sets State = 0, clearing x.Created on commit. It returns true
    /// without doing anything when no table of that name exists and x.Created is already false.
    /// </summary>
    public bool UnCreateTable(ref ESRtTableWord x)
    {
        var existsInDB = DBHelper.CheckTableExists(m_oDba, x.Name);
        if (!existsInDB && (!x.Created))
        {
            return true;
        }
        bool isTransed = false;
        try
        {
            BeginTrans(ref isTransed);
            DBHelper.DropTable(m_oDba, x.Name);
            BOTable boSubTable = SubTable("ES_DataTable");
            boSubTable.SetFldValue("DtId", x.DtId, x.DtId);
            boSubTable.SetFldValue("State", 0);
            boSubTable.Update2DB(-1, "", "State");
            bool succ = CommitTrans(ref isTransed);
            if (succ)
            {
                x.Created = false;
            }
            return succ;
        }
        catch (Exception e)
        {
            SetErr("Error in ESRtTableWord.UnCreateTable: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(isTransed);
        }
    }

    /// <summary>
    /// Rewrites field ordering from ordDesc, a comma list of field ids where a colon after an id
    /// means descending; text after the colon is ignored. Example: "12,7:,-1" gives field 12 OrdNo
    /// 1 ascending, field 7 OrdNo 2 descending, and SysFldOrd "3:&lt;int of
    /// descending&gt;:fillDate". Every field is reset first, so fields not listed lose their order.
    /// A non-numeric id throws, and the catch reports it.
    /// </summary>
    public bool UpdateOrd(ESRtTableWord t, string ordDesc)
    {
        bool flag = false;
        try
        {
            string sysFldOrd = "";
            foreach (ESRtFieldWord f2 in t.Fields)
            {
                f2.OrdNo = 0;
                f2.OrdType = CESEnum_OrdType.eOrderByNone;
            }
            if (!string.IsNullOrEmpty(ordDesc))
            {
                string[] ord = ordDesc.Split(new char[1] { ',' });
                string fld = "";
                CESEnum_OrdType od = CESEnum_OrdType.eOrderByNone;
                int dp = 0;
                ESRtFieldWord f = null;
                for (int i = 0; i < ord.Length; i++)
                {
                    dp = ord[i].IndexOf(':');      //dp>=0 desc
                    if (dp >= 0)
                    {
                        fld = ord[i].Substring(0, dp);
                        od = CESEnum_OrdType.eOrderByDesc;
                    }
                    else
                    {
                        fld = ord[i];
                        od = CESEnum_OrdType.eOrderByAsc;
                    }
                    // Negative ids name pseudo fields kept in SysFldOrd instead of on a field;
                    // only -1 (fillDate) is handled, and other negatives are skipped, though they
                    // still take a position number.
                    if (int.Parse(fld) < 0)
                    {
                        switch (int.Parse(fld))
                        {
                            case -1:
                                Pubfunc.f_appItemToList((i + 1) + ":" + (int)od + ":fillDate", ref sysFldOrd, ",", false);
                                break;
                            default:
                                break;
                        }
                    }
                    else
                    {
                        f = t.Fields.ItemById(int.Parse(fld));
                        // OrdNo is the 1-based position in ordDesc, counting pseudo fields too.
                        f.OrdNo = i + 1;
                        f.OrdType = od;
                    }
                }

            }

            BeginTrans(ref flag);
            // Field order columns are written through the field repo before the main row's
            // SysFldOrd, in the same transaction.
            m_oRteWordRepo.UpdateOrdAndGrpOrFilter(t.Fields, "OrdNo,OrdType");
            MainTable.ClearValuesAndFilter();
            MainTable.SetFilter("RttId", t.Id);
            MainTable.SetFldValue("RttId", t.Id, t.Id);
            MainTable.SetFldValue("SysFldOrd", sysFldOrd);
            // Updates only SysFldOrd on the row filtered by RttId.
            if (!MainTable.Update2DB(-1, "RttId", "SysFldOrd"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            bool succ = CommitTrans(ref flag);
            return succ;
        }
        catch (Exception e)
        {
            SetErr("Error in ESRtTable.UpdateOrd: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }

    }

    /// <summary>
    /// Rewrites grouping from grpDesc, a comma list of "id:sortFields" entries. Example: "12:a,7:b"
    /// gives field 12 GrpNo 1 with GrpSortFlds "a", and field 7 GrpNo 2 with "b". All fields are
    /// reset first and GrpOrdType is always none. An entry without a colon makes Substring(0, -1)
    /// throw, which the catch reports. HasGrp is 1 exactly when grpDesc is non-empty.
    /// </summary>
    public bool UpdateGrp(ESRtTableWord t, string grpDesc)
    {
        bool flag = false;
        try
        {
            foreach (ESRtFieldWord f2 in t.Fields)
            {
                f2.GrpNo = 0;
                f2.GrpOrdType = CESEnum_OrdType.eOrderByNone;
                f2.GrpSortFlds = "";
            }
            bool hasGrp = false;
            if (!string.IsNullOrEmpty(grpDesc))
            {
                hasGrp = true;
                string[] grp = grpDesc.Split(new char[1] { ',' });
                string fldId = "";
                int dp = 0;
                ESRtFieldWord f = null;
                for (int i = 0; i < grp.Length; i++)
                {
                    dp = grp[i].IndexOf(':');
                        // Because entries are split on commas, the sort-field text after the colon
                        // cannot itself contain a comma.
                        fldId = grp[i].Substring(0, dp);
                        f = t.Fields.ItemById(int.Parse(fldId));
                        f.GrpNo = i+1;
                        f.GrpOrdType = CESEnum_OrdType.eOrderByNone;
                        f.GrpSortFlds = grp[i].Substring(dp + 1);
                }

            }

            BeginTrans(ref flag);
            ClearValues();
            MainTable.SetFldValue("RttId", t.Id, t.Id);
            MainTable.SetFldValue("HasGrp", hasGrp?1:0);
            if (!MainTable.Update2DB(-1, "", "HasGrp"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            m_oRteWordRepo.UpdateOrdAndGrpOrFilter(t.Fields, "GrpNo,GrpOrdType,GrpSortFlds");
            // Must follow the HasGrp update inside the same transaction, because its subquery
            // reads ES_Rtts.HasGrp.
            UpdTmpHasGrp(t.RtId);
            bool succ = CommitTrans(ref flag);
            return succ;
        }
        catch (Exception e)
        {
            SetErr("Error in ESRtTable.UpdateGrp: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(flag);
        }

    }

    /// <summary>
    /// Sets ES_Tmp.HasGrp for rows with this RtId to the HasGrp of the first visible, created table
    /// of that RtId, ordered by Num, then Style, then RttId, or to 0 when there is none, and stamps
    /// UpdTime. MySQL uses LIMIT 1, SQL Server uses UPDATE…FROM with isNull and getdate(), and
    /// other systems use top 1 with now(). The RtId is bound as the single ? parameter.
    /// </summary>
    private void UpdTmpHasGrp(string rtId)
    {
        string sql;
        if (m_oDba.DBMSType == DBMSTypes.dbmsMySql)
        {
            sql = "update ES_Tmp a set a.HasGrp = COALESCE((select b.HasGrp from ES_Rtts b,ES_Datatable c where b.RtId = a.RtId and c.DtId = b.DtId and c.State = 1 and b.IfHidden = 0 order by b.Num,b.Style,b.RttId limit 1),0 ),UpdTime=now() where a.RtId = ?";
        }
        else if (m_oDba.DBMSType != DBMSTypes.dbmsSqlserver)
        {
            sql = "update ES_Tmp a set a.HasGrp = COALESCE((select top 1 b.HasGrp from ES_Rtts b,ES_Datatable c where b.RtId = a.RtId and c.DtId = b.DtId and c.State = 1 and b.IfHidden = 0 order by b.Num,b.Style,b.RttId),0 ),UpdTime=now() where a.RtId = ?";
        }
        else
        {
            sql = "update a set a.HasGrp = isNull((select top 1 b.HasGrp from ES_Rtts b,ES_Datatable c where b.RtId = a.RtId and c.DtId = b.DtId and c.State = 1 and b.IfHidden = 0 order by b.Num,b.Style,b.RttId),0 ),UpdTime=getdate() from ES_Tmp a where a.RtId = ?";
        }
        cESParams pars = new cESParams();
        pars.SetText(0, "rtId", rtId);
        m_oDba.ExecSql(ref sql, pars);
    }
}
