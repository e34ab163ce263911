/*
 * Maps rows of ES_DataTable and its related sub-tables to ESDBTableWord objects and back, on top
 * of the BOSet base. Init_ declares the main table, its fields, the sub-tables and their links.
 * Reads filter the main table and load the requested sub-tables, then build each object through
 * it_, which takes fields (with their ES_WordStd data) and route lists from sub-table rows already
 * in memory, matched by DtId. Writes go the other way: tb_ copies an object into the tables, then
 * Save runs Add or Update and UpdateFlds in one transaction, using ESDBFieldWordRepo for field
 * rows. GetAll can attach export descriptions of linked dropdowns, trees and lists, and
 * FromXml_Std imports those from XML and then saves every table in the set. The tables are shared
 * state between calls, which is why methods start with ClearValues, ClearValuesAndFilter or
 * ClearFilter.
 */
using CLDBCommon;
using System;

/// <summary>
/// Holds the main table ES_DataTable plus eight declared sub-tables; methods read and write through
/// MainTable and SubTable(name) rather than through fields of their own.
/// </summary>
public class ESDBTableWordRepo : BOSet
{
    /// <summary>
    /// 构造函数
    /// </summary>
    public ESDBTableWordRepo()
    {
        // The table layout must exist before any read or write, so the constructor calls Init_
        // once.
        Init_();
    }

    /// <summary>
    /// 初始化
    /// </summary>
    protected override void Init_()
    {
        // Registers ES_DataTable as the main table with ES_v_DataTable as its second name; the
        // field names declared below are the names the read and write methods pass to GetFldValue
        // and SetFldValue.
        SetMainTable("ES_DataTable", "ES_v_DataTable", "", "", "", "");
        // DtId is the only main-table field passed true in the seventh argument; it is the key
        // that GetOne, Delete and the sub-table links below use.
        AddFldInMain("DtId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DsId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DtName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("State", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // it_ reads CreDate into CreTime; tb_ writes it from CreTime only for rows already in the
        // database and from a database time function for new ones.
        AddFldInMain("CreDate", ESDataTypes.ESDT_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("RealName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Schem", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Catalog", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("RefName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // IsView is filtered on by GetAll when filter.noView is set; it_ reads it as a flag where
        // only 1 means true.
        AddFldInMain("IsView", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("IfReadOnly", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("IfCanMap", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("BuiltIn", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("CreUId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("CreUName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UpdUId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UpdUName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("UpdTime", ESDataTypes.ESDT_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        // The last five main-table fields, FDsId through Path, take an empty display name and true
        // in the eighth argument; tb_ never writes them, it_ reads only Path, and GetAll filters
        // on FDsName.
        AddFldInMain("FDsId", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("FDsName", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("DbmsType", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("SupportTrans", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        AddFldInMain("Path", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
        // DtName is an alternate key; CheckDtExist tests uniqueness on it and GetOne(string)
        // filters on it.
        MainTable.AddAk("DtName", 0);
        // ES_DataField rows hold the fields of each table; is_Fields turns them into ESDBFieldWord
        // objects and tb_ writes them back. It is the only sub-table given a final argument, the
        // list DtId,FldNo.
        AddSubTable("ES_DataField", "ES_v_DataField", "", "", true, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "DtId,FldNo");
        // FldId carries CESEnum_SysId.SysIdFldId, the same id kind UpdateFlds requests from
        // DBHelper.GetSysId for fields whose Id is still 0.
        AddFldInSub("ES_DataField", "FldId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.SysIdFldId, false, "", true, "", false, false, false,false);
        AddFldInSub("ES_DataField", "DataType", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false,false);
        AddFldInSub("ES_DataField", "DtId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "FldName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "FldNo", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "BaseType", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "InnerType", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "IsIdentity", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "NotNull", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "RealName", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "IfPk", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "IdxId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "PicType", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 8, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "L", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "Expr", ESDataTypes.ESDT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "UpdTime", ESDataTypes.ESDT_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "DtName", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_DataField", "FldFullName", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        // Links the main DtId to ES_DataField.DtId, with cascade as the first delete action.
        AddFk("ES_DataField", "DtId", "DtId", Enum_DelAction.cascade, Enum_DelAction.none);
        
        // ES_DtDesignAcl is the only sub-table declared with Enum_SaveAction.add_upd; tb_ fills it
        // from x.Acl.
        AddSubTable("ES_DtDesignAcl", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "");
        // UserId and DtId both pass true in the seventh argument, the position DtId holds in the
        // main table.
        AddFldInSub("ES_DtDesignAcl", "UserId", ESDataTypes.ESDT_Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DtDesignAcl", "DtId", ESDataTypes.ESDT_Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DtDesignAcl", "Qry", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DtDesignAcl", "ReWrite", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DtDesignAcl", "Map", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_DtDesignAcl", "UpdTime", ESDataTypes.ESDT_DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_DtDesignAcl", "DtId", "DtId", Enum_DelAction.cascade, Enum_DelAction.none);
        
        AddSubTable("ES_IdxTable", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_IdxTable", "DtId", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // ES_IdxTable is linked by DtId with cascade, like ES_DataField and ES_DtDesignAcl.
        AddFk("ES_IdxTable", "DtId", "DtId", Enum_DelAction.cascade, Enum_DelAction.none);
        // ES_v_DataTableRef links to the main table through ObjId rather than DtId, and uses
        // restrict as the first delete action.
        AddSubTable("ES_v_DataTableRef", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_DataTableRef", "ObjId", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DataTableRef", "RefType", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DataTableRef", "RefId", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DataTableRef", "RefName", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DataTableRef", "RtId", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DataTableRef", "RtName", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_v_DataTableRef", "DtId", "ObjId", Enum_DelAction.restrict, Enum_DelAction.none);
        // ES_v_Rtts lists route entries per DtId; iv_MapByRtNames_Ids builds MapByRtIds and
        // MapByRtNames from it, and GetAll can filter on its RtId.
        AddSubTable("ES_v_Rtts", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_Rtts", "DtId", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_Rtts", "RtId", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_Rtts", "RtName", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_v_Rtts", "DtId", "DtId", Enum_DelAction.none, Enum_DelAction.none);
        // ES_v_DtOnSameRt holds two tables per row (DtId1 and DtId2); only DtId1 is linked to the
        // main table.
        AddSubTable("ES_v_DtOnSameRt", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_DtOnSameRt", "RtId", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtId1", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtName1", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "State1", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtId2", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "DtName2", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtOnSameRt", "State2", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_v_DtOnSameRt", "DtId", "DtId1", Enum_DelAction.none, Enum_DelAction.none);
        // This view spells the column Rewrite and adds Dgn, while ES_DtDesignAcl, which tb_
        // writes, uses ReWrite.
        AddSubTable("ES_v_DtDesignAcl", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_v_DtDesignAcl", "UserId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "DtId", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Qry", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Rewrite", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Map", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_v_DtDesignAcl", "Dgn", ESDataTypes.ESDT_Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_v_DtDesignAcl", "DtId", "DtId", Enum_DelAction.none, Enum_DelAction.none);
        // ES_WordStd is the one One2One sub-table; each row ties a field (FldId) to a
        // classification (StdId). is_Fields reads StdId, StdName, StdType and ListFill from it.
        AddSubTable("ES_WordStd", "ES_v_WordStd", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2One, "", "");
        AddFldInSub("ES_WordStd", "FldId", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_WordStd", "StdId", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_WordStd", "StdName", ESDataTypes.ESDT_String, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_WordStd", "StdType", ESDataTypes.ESDT_Int32, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        // ListFill holds comma-separated pairs a->b of a list-field id and a data-field id;
        // iw_ListFillDesc renders them by name and FromXml_Std parses the named form back.
        AddFldInSub("ES_WordStd", "ListFill", ESDataTypes.ESDT_String, "", "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_WordStd", "UpdTime", ESDataTypes.ESDT_DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        //字段级纯展示字段与数据字段的级联关系
        AddFk("ES_DataField", "ES_WordStd", "FldId", "FldId", Enum_DelAction.cascade, Enum_DelAction.none);
    }

    /// <summary>
    /// 从第n行数据获取业务对象
    /// </summary>
    /// <param name="n"></param>
    /// <returns></returns>
    private ESDBTableWord it_(int n = 0)
    {
        // Builds an object from main-table row n. it_ runs no query, so the caller must already
        // have loaded that row and, for fields and route maps, the matching sub-tables.
        ESDBTableWord x = new ESDBTableWord();
        // Marked as loaded so Save treats it as an update unless its Id is 0.
        x.ExistsInDB = true;
        x.Id = MainTable.GetFldValue<int>("DtId", n);
        // The _0 copies keep the values as read; tb_ passes them to SetFldValue next to the
        // current values, and Save compares Name with Name_0 to decide on a rename.
        x.Id_0 = x.Id;
        x.Name = MainTable.GetFldValue<string>("DtName", n);
        x.Name_0 = x.Name;
        // Stored flags are integers and only 1 maps to true, so 0, 2 or any other value reads as
        // false.
        x.Created = MainTable.GetFldValue<int>("State", n) == 1;
        x.CreTime = MainTable.GetFldValue<DateTime>("CreDate", n);
        x.RealName = MainTable.GetFldValue<string>("RealName", n);
        x.IsView = MainTable.GetFldValue<int>("IsView", n) == 1;
        x.ReadOnly = MainTable.GetFldValue<int>("IfReadOnly", n) == 1;
        x.CanMap = MainTable.GetFldValue<int>("IfCanMap", n) == 1;
        x.BuiltIn = MainTable.GetFldValue<int>("BuiltIn", n) == 1;
        x.CreUid = MainTable.GetFldValue<int>("CreUId", n);
        x.CreUName = MainTable.GetFldValue<string>("CreUName", n);
        x.UpdUid = MainTable.GetFldValue<int>("UpdUId", n);
        x.UpdUName = MainTable.GetFldValue<string>("UpdUName", n);
        x.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", n);
        // Path, one of the fields declared without a display name, becomes ViewClassPath.
        x.ViewClassPath = MainTable.GetFldValue<string>("Path", n);
       
        // Fields and route maps come from sub-table rows already in memory, filtered by this
        // table's DtId.
        is_Fields(ref x);

        // 映射
        iv_MapByRtNames_Ids(ref x);

        return x;
    }

    /// <summary>
    /// 设置字段
    /// </summary>
    /// <param name="x"></param>
    private void is_Fields(ref ESDBTableWord x)
    {
        // Fields is cleared first, so a second call such as GetFlds_ after GetOne replaces the
        // list instead of appending to it.
        x.Fields.Clear();
        ESDBFieldWord oFld;
        //先取字段信息
        BOTable subFd = SubTable("ES_DataField");
        // GetAll requests ES_WordStd together with the fields; GetOne_ and GetFlds_ do not request
        // it.
        BOTable tbStd = SubTable("ES_WordStd");
        // Every loaded field row is scanned and rows whose DtId matches are kept, because GetAll
        // loads the fields of all tables into one sub-table; field order follows row order.
        for (int i = 0; i < subFd.RecordNum; i++)
        {
            if (subFd.GetFldValue<int>("DtId", i) == x.Id)
            {
                oFld = new ESDBFieldWord();
                oFld.DtId = subFd.GetFldValue<int>("DtId", i);
                oFld.Id = subFd.GetFldValue<int>("FldId", i);
                oFld.Id_0 = oFld.Id;
                oFld.Name = subFd.GetFldValue<string>("FldName", i);
                oFld.Name_0 = oFld.Name;
                oFld.RealName = subFd.GetFldValue<string>("RealName", i);
                oFld.No = subFd.GetFldValue<int>("FldNo", i);
                oFld.DataType = subFd.GetFldValue<string>("DataType", i);
                // BaseType is cast directly from the stored integer to the enum.
                oFld.BaseType = (CESEnum_BaseType)subFd.GetFldValue<int>("BaseType", i);
                oFld.InnerType = subFd.GetFldValue<string>("InnerType", i);
                oFld.InnerType_0 = oFld.InnerType;
                oFld.IsIdentity = subFd.GetFldValue<int>("IsIdentity", i) == 1;
                oFld.NotNull = subFd.GetFldValue<int>("NotNull", i) == 1;
                // IsPk_0 keeps the key flag as read, alongside the current IsPk.
                oFld.IsPk = subFd.GetFldValue<int>("IfPk", i) == 1;
                oFld.IsPk_0 = oFld.IsPk;
                oFld.PicType = subFd.GetFldValue<string>("PicType", i);
                oFld.L = subFd.GetFldValue<int>("L", i);
                oFld.Expr = subFd.GetFldValue<string>("Expr", i);
                oFld.ExistsInDB = true;
                
                //分类纯展示信息
                for (int j = 0; j < tbStd.RecordNum; j++)
                {
                    if (tbStd.GetFldValue<int>("FldId", j) == oFld.Id)
                    {
                        oFld.StdId = tbStd.GetFldValue<int>("StdId", j);
                        oFld.StdName = tbStd.GetFldValue<string>("StdName", j);
                        oFld.StdType = (CESEnum_StdType)tbStd.GetFldValue<int>("StdType", j);
                        oFld.ListFill = tbStd.GetFldValue<string>("ListFill", j);
                        break;
                    }
                }

                // Added under both its name and its id; lookups by name (Fields.Item) and by id
                // (ContainsId, ItemById) elsewhere in this class use these keys.
                x.Fields.Add(oFld.Name, oFld, oFld.Id);
            }
        }
    }

    /// <summary>
    /// 取得映射关系
    /// </summary>
    /// <param name="x"></param>
    private void iv_MapByRtNames_Ids(ref ESDBTableWord x)
    {
        BOTable subRtt = SubTable("ES_v_Rtts");
        // Both strings are reset so the object never keeps route maps from before this call.
        x.MapByRtIds = "";
        x.MapByRtNames = "";
        for (int i = 0; i < subRtt.RecordNum; i++)
        {
            if (subRtt.GetFldValue<int>("DtId", i) == x.Id)
            {
                // Each match prepends a comma; with RtId rows 7 and 9 the id string becomes
                // ",7,9".
                x.MapByRtIds += "," + subRtt.GetFldText("RtId", i);
                x.MapByRtNames += "," + subRtt.GetFldText("RtName", i);
            }
        }
        // Strips the leading comma from both strings, so ",7,9" becomes "7,9". Both strings gain
        // one entry per match, so checking the id string is enough; with no match both stay empty.
        if (!string.IsNullOrEmpty(x.MapByRtIds))
        {
            x.MapByRtIds = x.MapByRtIds.Substring(1);
            x.MapByRtNames = x.MapByRtNames.Substring(1);
        }
    }

    /// <summary>
    /// 把业务对象内的数据集设置给BO的n行
    /// </summary>
    /// <param name="x"></param>
    /// <param name="n"></param>
    private void tb_(ESDBTableWord x, int n = 0)
    {
        // Clears held values before this object's values are written into row n and the
        // sub-tables.
        ClearValues();
        // RefreshDesigner_ runs before any value is copied, so whatever it changes on x is what
        // gets written.
        x.RefreshDesigner_(m_oConnState);

        // SetFldValue receives both the value as read (Id_0, Name_0) and the current value for the
        // key and the name.
        MainTable.SetFldValue("DtId", x.Id,x.Id_0, n);
        MainTable.SetFldValue("DtName", x.Name,x.Name_0, n);
        // State is written as 1 or 0 from Created, the reverse of it_, which treats only 1 as
        // created.
        MainTable.SetFldValue("State", x.Created ? 1 : 0, n);
        MainTable.SetFldValue("RealName", x.RealName, n);
        // IsView and BuiltIn are passed as they are, while the other flags are turned into 1 or 0
        // here.
        MainTable.SetFldValue("IsView", x.IsView, n);
        MainTable.SetFldValue("IfReadOnly", x.ReadOnly ? 1 : 0, n);
        MainTable.SetFldValue("IfCanMap", x.CanMap ? 1 : 0, n);
        MainTable.SetFldValue("BuiltIn", x.BuiltIn, n);
        MainTable.SetFldValue("CreUId", x.CreUid, n);
        MainTable.SetFldValue("CreUName", x.CreUName, n);
        // A new row takes its creation time from the database function text, passed as plain text;
        // an existing row keeps CreTime as read.
        if (!x.ExistsInDB)
        {
            MainTable.SetFldValue("CreDate", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), n, valueState: Enum_FldValueState.plainText);
        }
        else
        {
            MainTable.SetFldValue("CreDate", x.CreTime, n);
        }
        MainTable.SetFldValue("UpdUId", x.UpdUid, n);
        MainTable.SetFldValue("UpdUName", x.UpdUName, n);
        // UpdTime is always set from the database function, so the stored update time is the time
        // of this save, not x.UpdTime.
        MainTable.SetFldValue("UpdTime", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), n, valueState: Enum_FldValueState.plainText);

        //ES_DataField
        BOTable subFd = SubTable("ES_DataField");
        // New rows are appended after any rows the sub-table already holds: with n0 = 2 and three
        // fields, rows 2, 3 and 4 are written.
        int n0 = subFd.RecordNum;
        int realn = 0;
        ESDBFieldWord oFld;
        CESType_DtDesignerACI oAcl;
        for (int i = 0; i < x.Fields.Count; i++)
        {
            oFld = x.Fields[i];
            realn = n0 + i;
            subFd.SetFldValue("FldId", oFld.Id,oFld.Id_0, realn);
            subFd.SetFldValue("DataType", oFld.DataType, realn);
            // DtId is taken from x.Id rather than from the field, so every written field row
            // points at this table, including fields whose DtId was never set.
            subFd.SetFldValue("DtId", x.Id, realn);
            subFd.SetFldValue("FldName", oFld.Name, oFld.Name_0, realn);
            subFd.SetFldValue("FldNo", oFld.No, realn);
            subFd.SetFldValue("BaseType", oFld.BaseType, realn);
            subFd.SetFldValue("InnerType", oFld.InnerType, oFld.InnerType_0, realn);
            subFd.SetFldValue("IsIdentity", oFld.IsIdentity ? 1 : 0, realn);
            subFd.SetFldValue("NotNull", oFld.NotNull ? 1 : 0, realn);
            subFd.SetFldValue("RealName", oFld.RealName, realn);
            subFd.SetFldValue("IfPk", oFld.IsPk ? 1 : 0, realn);
            subFd.SetFldValue("PicType", oFld.PicType, realn);
            subFd.SetFldValue("L", oFld.L, realn);
            subFd.SetFldValue("Expr", oFld.Expr, realn);
        }

        //ES_DtDesignAcl
        subFd = SubTable("ES_DtDesignAcl");
        // The same local now holds the ACL sub-table; n0 is read again so its rows are appended
        // the same way.
        n0 = subFd.RecordNum;
        for (int i = 0; i < x.Acl.Count; i++)
        {
            realn = n0 + i;
            oAcl = x.Acl[i];
            subFd.SetFldValue("UserId", oAcl.UserId, oAcl.UserId_0, realn);
            // DtId is written with both Id and Id_0, like the main-table key.
            subFd.SetFldValue("DtId", x.Id, x.Id_0, realn);
            subFd.SetFldValue("Qry", oAcl.Qry ? 1 : 0, realn);
            subFd.SetFldValue("ReWrite", oAcl.Rewrite? 1 : 0, realn);
            subFd.SetFldValue("Map", oAcl.Map ? 1 : 0, realn);
        }
    }

    /// <summary>
    /// 根据DtId获取文档表信息
    /// </summary>
    /// <param name="dtId"></param>
    /// <returns></returns>
    public ESDBTableWord GetOne(int dtId, bool withFlds = true, bool withRts = false)
    {
        // Clears values and filters left by earlier calls so only the DtId filter applies.
        ClearValuesAndFilter();
        MainTable.SetFilter("DtId", dtId);
        return GetOne_(withFlds, withRts);
    }

    /// <summary>
    /// 根据文档表名称获取文档表信息
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    public ESDBTableWord GetOne(string name, bool withFlds = true, bool withRts = false)
    {
        ClearValuesAndFilter();
        // Matches by exact DtName, the alternate key.
        MainTable.SetFilter("DtName", name);
        return GetOne_(withFlds, withRts);
    }

    /// <summary>
    /// 执行某个【GetOne】
    /// </summary>
    /// <returns></returns>
    private ESDBTableWord GetOne_(bool withFlds = true, bool withRts = false)
    {
        // Builds the list of sub-tables to load: withFlds and withRts both true give
        // "ES_DataField,ES_v_Rtts" once the leading comma is cut, both false give an empty list.
        string subIds = "";
        if (withFlds)
        {
            subIds += ",ES_DataField";
        }
        if (withRts)
        {
            subIds += ",ES_v_Rtts";
        }
        if (!string.IsNullOrEmpty(subIds))
        {
            subIds = subIds.Substring(1);
        }
        // The base GetOne loads the filtered row and the listed sub-tables; a false result returns
        // null without setting an error here.
        bool found = GetOne(false, subIds);
        if (!found) return null;
        // A successful query can still match no row; that case sets error 24100 before returning
        // null.
        if (MainTable.RecordNum == 0)
        {
            SetErr(24100);
            return null;
        }
        // Only row 0 is converted; any further matching rows are ignored.
        ESDBTableWord x = it_(0);
        return x;
    }

    /// <summary>
    /// 根据数据库信息获取字段并赋值给x的Fields
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    #region public bool GetFlds_(ref ESDBTableWord x)
    public bool GetFlds_(ref ESDBTableWord x)
    {
        //先取字段信息
        BOTable subFd = SubTable("ES_DataField");
        // Reloads only the ES_DataField rows for x.Id, sorted by FldNo, so x.Fields comes back in
        // field-number order; the main table is not touched.
        subFd.ClearValuesAndFilter();
        subFd.SetFilter("DtId", x.Id);
        if (!subFd.GetList(false, "", "FldNo"))
        {
            // The sub-table's error is copied to this object so callers see it through this
            // repository.
            SetErr(subFd.ErrInfo);
            return false;
        }
        is_Fields(ref x);
        return true;
    }
    #endregion
    
    /// <summary>
    /// 更新字段
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool UpdateFlds(ref ESDBTableWord x, bool newOnly = false, bool commit = true)
    {
        // trans records whether this call opened the transaction; EndTrans in finally receives it
        // on every exit path, including the early returns.
        bool trans = false;
        try
        {
            //取Sysid
            int n2get = 0;
            int i = 0;
            // Counts fields still without an id so all new ids can be requested with one GetSysId
            // call.
            for (i = 0; i < x.Fields.Count; i++)
            {
                if (x.Fields[i].Id == 0)
                {
                    n2get++;
                }
            }
            if (n2get > 0)
            {
                // The returned value is used as the first of n2get consecutive ids: with three new
                // fields and 500 returned, they get 500, 501 and 502 in list order. Only these new
                // fields get DtId set here, and all of this happens before any transaction is
                // opened.
                int sys0 = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdFldId, n2get);
                for (i = 0; i < x.Fields.Count; i++)
                {
                    if (x.Fields[i].Id == 0)
                    {
                        x.Fields[i].Id = sys0;
                        x.Fields[i].DtId = x.Id;
                        sys0++;
                    }
                }
            }

            //先取要删除的字段
            string delIds = _getIdsOfFieldToDel(x);


            //开始准备数据
            ESDBFieldWordRepo repo = new ESDBFieldWordRepo();
            // The field repository joins this object's accessor before BeginTrans, so its saves
            // and deletes share the transaction. delIds was computed just above from the stored
            // rows, after new ids were assigned, so those ids are in its exclusion list.
            repo.JoinTrans(m_oDba);
            // With commit false the caller owns the transaction (Save passes false), and this
            // method neither begins nor commits one.
            if (commit)
            {
                BeginTrans(ref trans);
            }

            //处理字段
            ESDBFieldWord oFld;
            string pk = "";
            for (i = 0; i < x.Fields.Count; i++)
            {
                //准备字段信息
                oFld = x.Fields[i];

                if (oFld.IsPk)
                {
                    pk += "," + oFld.RealName;
                }

                // newOnly true saves only fields not yet in the database, false saves every field;
                // Save passes true for a new table and false for an update.
                if (!newOnly || !oFld.ExistsInDB)
                {
                    // The first failed save stops the loop and returns false; fields saved before
                    // it are left to EndTrans in finally.
                    if (!repo.Save(ref oFld,m_oDba))
                    {
                        SetErr(repo.ErrInfo);
                        return false;
                    }
                }
            }
            if (!string.IsNullOrEmpty(pk))
            {
                pk = pk.Substring(1);
            }



            //删除要删除的字段
            if (!string.IsNullOrEmpty(delIds) && !repo.Delete(x.Id, delIds))
            {
                // Deletion runs only when stored fields exist that are no longer in x.Fields, and
                // only after all saves succeeded.
                SetErr(repo.ErrInfo);
                return false;
            }

            bool bSuc = true;
            if(commit)
            {
                // Committed only when this call opened the transaction.
                bSuc = CommitTrans(ref trans);
            }
            return bSuc;
        }
        catch (Exception e)
        {
            // Exceptions, including the ESDBException thrown by _getIdsOfFieldToDel, become an
            // error and a false result.
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    //取得要删除的字段信息
    private string _getIdsOfFieldToDel(ESDBTableWord x)
    {
        // Finds stored fields of x.Id whose FldId is not in x.Fields: with fields 10 and 11 in x
        // and stored rows 10, 11, 12 and 15, the result is "12,15".
        BOTable subFd = SubTable("ES_DataField");
        subFd.ClearValuesAndFilter();
        subFd.SetFilter("DtId", x.Id);
        // With no fields in x no FldId filter is set, so every stored field of the table is
        // returned for deletion.
        if (x.Fields.Count > 0)
        {
            // The first id sets the not in filter and each further id is added to the same value
            // list.
            subFd.SetFilter("FldId", x.Fields[0].Id, "not in");
            for(int i=1;i<x.Fields.Count;i++)
            {
                subFd.AddValue2Filter("FldId", x.Fields[i].Id);
            }
        }

        // Only FldId is fetched; a failed query throws instead of returning, so callers must catch
        // it.
        if (!subFd.GetList(false, "FldId", ""))
        {
            throw new ESDBException(subFd.ErrDescription);
        }
        // No stale field gives an empty string, which UpdateFlds takes as nothing to delete.
        if (subFd.RecordNum == 0) return "";
        else
        {
            // Ids are joined with commas in row order.
            string s = subFd.GetFldText("FldId", 0);
            for(int i=1;i<subFd.RecordNum;i++)
            {
                s += "," + subFd.GetFldText("FldId", i);
            }
            return s;
        }
    }

    /// <summary>
    /// 保存
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool Save(ref ESDBTableWord x, bool withFlds = true,CLDBCommon.IDBAccessor dba = null)
    {
        // trans flags whether BeginTrans below opened a transaction, for EndTrans in finally.
        bool trans = false;
        try
        {
            // A supplied accessor is joined so this save runs inside the caller's transaction.
            if (dba != null)
            {
                JoinTrans(dba);
            }

            // An object is added when it was never loaded or has no id: one with ExistsInDB false
            // and Id 25 is added under 25, while Id 0 first gets a new DtId from GetSysId.
            bool toAdd = !x.ExistsInDB || x.Id == 0;
            //ID为0时是新增
            if (toAdd && x.Id == 0)
            {
                // The new DtId is requested through m_oDba, while UpdateFlds requests field ids
                // through m_oConnState.
                x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDtId, 1);
            }

            //处理主表
            tb_(x, 0);
            // tb_ has already filled the tables from x before the transaction starts.
            bool bSuc = false;
            // One transaction covers the main-table write, the field writes and any rename;
            // UpdateFlds gets commit false so it stays inside it.
            BeginTrans(ref trans);
            if (toAdd)
            {
                //新增
                bSuc = Add(false);

                //新增字段
                if (bSuc && withFlds)
                {
                    // For a new table only fields not yet in the database are saved.
                    bSuc = UpdateFlds(ref x, true, false);
                }
            }
            else
            {
                //更新
                bSuc = Update(false);
                // A failed Update returns at once, so field writes and the rename are skipped.
                if(!bSuc)
                {
                    //出错！！
                    return false;
                }
                
                //更新字段
                if (withFlds)
                {
                    // For an existing table every field is saved and stored fields missing from x
                    // are deleted.
                    bSuc = UpdateFlds(ref x, false, false);
                }

                //如果名称改变，则应该改名
                if(x.Name!=x.Name_0 && x.Created)
                {
                    // A rename is issued only when the table is marked created (State 1) and the
                    // name differs from the one read.
                    DBHelper.RenameTable(m_oDba, x.Name_0, x.Name);
                }
            }

            // Covers a failed Add as well as a failed UpdateFlds; nothing is committed and finally
            // runs EndTrans.
            if (!bSuc)
            {
                return false;
            }

            bSuc = CommitTrans(ref trans);
            if (bSuc)
            {
                // x is refreshed only after a successful commit.
                x.RefreshByDB_();
            }
            return bSuc;
        }
        catch (Exception e)
        {
            // Exceptions become a custom error whose text names ESDBTableWord.Save.
            SetErr("Error in ESDBTableWord.Save: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// 删除数据
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    #region public bool Delete(int id)
    public bool Delete(int id)
    {
        bool trans = false;
        try
        {
            //其他表
            ESDBFieldWordRepo repo = new ESDBFieldWordRepo();
            // Field rows are deleted through ESDBFieldWordRepo joined to this accessor, so they
            // share the transaction opened next.
            repo.JoinTrans(m_oDba);
            
            //开始事务
            BeginTrans(ref trans);

            //删字段
            if(!repo.Delete(id, ""))
            {
                // Fields go first and the main row second; a failure here returns before the
                // main-table delete.
                SetErr(repo.ErrInfo);
                return false;
            }

            //删主表
            MainTable.ClearFilter();
            // ClearFilter before SetFilter limits the base Delete to this DtId alone.
            MainTable.SetFilter("DtId", id);
            // Base delete over the filtered rows; its own error is kept, so nothing is set here.
            if (!Delete(true, false, true))
            {
                return false;
            }

            bool bSuc = CommitTrans(ref trans);

            return bSuc;
        }
        catch (Exception e)
        {
            SetErr("Error in ESDBTableWord.Delete: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }
    #endregion

    /// <summary>
    /// 检查表是否存在
    /// </summary>
    /// <param name="dtName"></param>
    /// <returns></returns>
    public bool CheckDtExist(string dtName)
    {
        // Only DtName is set on the cleared main table before CheckKeyUnique checks it, and the result is
        // negated.
        MainTable.ClearValues();
        MainTable.SetFldValue("DtName", dtName);
        return !MainTable.CheckKeyUnique("DtName", 0, false);
    }

    /// <summary>
    /// 获取当前满足条件的所有文档表信息
    /// </summary>
    /// <returns></returns>
    public ESDBTablesWord GetAll(CESType_FilterTable filter, bool withFlds = true, bool withRts = false, bool getMoreInfo2Export=false)
    {
        try
        {
            // Starts from cleared values and filters; each option set on filter adds one filter to
            // the main table or to ES_v_Rtts.
            ClearValuesAndFilter();
            ESDBTablesWord x = new ESDBTablesWord();
        
            //取简单字段还是完整信息
            string getFields = "";
            // simpleInfo limits the requested columns to DtId and DtName; an empty string passes
            // no column list.
            if (filter.simpleInfo)
            {
                getFields = "DtId,DtName";
            }
            //排除视图
            if (filter.noView)
            {
                MainTable.SetFilter("IsView", 0);
            }
            if(filter.createdOnly)
            {
                // createdOnly keeps rows with State 1, the value it_ reads as Created.
                MainTable.SetFilter("State", 1);
            }
            if(!string.IsNullOrEmpty(filter.fdsName))
            {
                MainTable.SetFilter("FDsName", filter.fdsName);
            }
            if(!string.IsNullOrEmpty(filter.rtId))
            {
                // The route filter is set on the ES_v_Rtts sub-table rather than on the main
                // table.
                BOTable subRtt = SubTable("ES_v_Rtts");
                subRtt.SetFilter("RtId", filter.rtId);
            }
            if (!string.IsNullOrEmpty(filter.dtNames))
            {
                // A comma list becomes an in filter: "A,B,C" sets DtName in A and then adds B and
                // C. Names are not trimmed, so "A, B" looks for " B".
                string[] names = filter.dtNames.Split(',');
                MainTable.SetFilter("DtName", names[0],"in");
                for(int i=1;i<names.Length;i++)
                {
                    MainTable.AddValue2Filter("DtName", names[i]);
                }
            }
            if (filter.canMapOnly)
            {
                MainTable.SetFilter("IfCanMap", 1);
            }

            //筛选条件
            switch(filter.tableType)
            {
                // tableType 1 keeps rows with BuiltIn 0 and DsId 0, 2 keeps BuiltIn 1, 3 keeps
                // BuiltIn 0 with DsId not 0; any other value adds no type filter.
                case 1://用户自建
                    MainTable.SetFilter("BuiltIn", 0);
                    MainTable.SetFilter("DsId", 0);
                    break;
                case 2://系统自建
                    MainTable.SetFilter("BuiltIn", 1);
                    break;
                case 3://外部导入
                    MainTable.SetFilter("BuiltIn", 0);
                    MainTable.SetFilter("DsId", 0, "<>");
                    break;
            }
            // Set after the type switch, on the same DsId field that cases 1 and 3 filter.
            if(filter.dsId > 0)
            {
                MainTable.SetFilter("DsId", filter.dsId);
            }

            string subs = "";
            if (withFlds)
            {
                // Fields are loaded together with ES_WordStd so is_Fields can attach
                // classification data; routes come from ES_v_Rtts.
                subs += ",ES_DataField,ES_WordStd";
            }
            if (withRts)
            {
                subs += ",ES_v_Rtts";
            }
            if (!string.IsNullOrEmpty(subs))
            {
                subs = subs.Substring(1);
            }

            // Rows are ordered by DtName, and the fourth argument is true only when no sub-table
            // is requested. A failed load returns null without setting an error here.
            if (!GetList(false, false, "DtName", string.IsNullOrEmpty(subs), getFields, subs, false))
            {
                return null;
            }
            ESDBTableWord oDbTable;
            // Each row becomes an object keyed by name and id; sub-table rows of all tables are in
            // memory at once, which is why is_Fields and iv_MapByRtNames_Ids match on DtId.
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                oDbTable = it_(i);
                x.Add(oDbTable.Name, oDbTable, oDbTable.Id);
            }

            //是否要获取导出需要的关联的其他信息
            if(getMoreInfo2Export)
            {
                // Runs after all objects are built, since it reads their Fields.
                iw_MoreInfo2Export(ref x);
            }

            return x;
        }
        catch (Exception e)
        {
            // Exceptions become a custom error whose text names ESDBTablesWord.GetAll, and the
            // result is null.
            SetErr("Error in ESDBTablesWord.GetAll: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// 补全文档表的分类信息
    /// </summary>
    /// <param name="dts"></param>
    private void iw_MoreInfo2Export(ref ESDBTablesWord dts)
    {
        // First pass: collects the StdIds used by fields into one comma list per kind (dropdown,
        // tree, list); fields with StdId 0 or another type add nothing.
        string dtds = "", gtds = "", lsds = "";
        foreach(ESDBTableWord dt in dts)
        {
            foreach(ESDBFieldWord fd in dt.Fields)
            {
                if (fd.StdId != 0)
                {
                    switch(fd.StdType)
                    {
                        case CESEnum_StdType.stdDropdown:
                            // f_appItemToList appends the id to the list with the given separator.
                            Pubfunc.f_appItemToList(fd.StdId.ToString(), ref dtds, ",");
                            break;
                        case CESEnum_StdType.stdTree:
                            Pubfunc.f_appItemToList(fd.StdId.ToString(), ref gtds, ",");
                            break;
                        case CESEnum_StdType.stdList:
                            Pubfunc.f_appItemToList(fd.StdId.ToString(), ref lsds, ",");
                            break;
                    }
                }
            }
        }

        // Both start empty, so the lookups in the second pass simply miss when nothing of that
        // kind was collected.
        ESStdDropdowns tdls = new ESStdDropdowns();
        ESStdTrees dts_ = new ESStdTrees();
        //数据仅限于定义展开式下拉菜单时所需的量
        CESType_FilterDropdown filter = new CESType_FilterDropdown();
        if (!string.IsNullOrEmpty(dtds))
        {
            // filter.Ids is set, but this dropdown GetAll is called with the id string itself.
            filter.Ids = dtds;
            ESStdDropdownRepo rpsd = new ESStdDropdownRepo();
            ((BOSet)rpsd).Connect(m_oDba);
            tdls = rpsd.GetAll(dtds);
            if(tdls==null)
            {
                // A null result is reported through ThrowError with the repository's error.
                ThrowError(rpsd.ErrInfo);
            }
        }
        {
            // Lists are fetched before trees because GrpOther lists can name trees in their list
            // fields, and those tree ids must be in gtds before the tree query runs.
            ESStdLists ldds = new ESStdLists();
            if (!string.IsNullOrEmpty(lsds))
            {
                filter.Ids = lsds;
                ESStdListRepo rpls = new ESStdListRepo();
                ((BOSet)rpls).Connect(m_oDba);
                // The same filter object is reused, now carrying the list ids.
                ldds = rpls.GetAll(filter, true);
                if (ldds == null)
                {
                    ThrowError(rpls.ErrInfo);
                }
                //看有没有带其他列表过来的，有则再补充需要关联的
                foreach (ESStdList ds in ldds)
                {
                    // Only GrpOther lists contribute; each list field with a non-zero TreeId adds
                    // that tree id.
                    if (ds.GrpType == CESEnum_ListGrpType.GrpOther)
                    {
                        for (int i = 0; i < ds.CountListFld; i++)
                        {
                            if(ds.ListFld(i).TreeId!=0)
                            {
                                Pubfunc.f_appItemToList(ds.ListFld(i).TreeId.ToString(), ref gtds, ",");
                            }
                        }
                    }
                }
            }

            if (!string.IsNullOrEmpty(gtds))
            {
                filter.Ids = gtds;
                ESStdTreeRepo rpsg = new ESStdTreeRepo();
                ((BOSet)rpsg).Connect(m_oDba);
                // Fetches every tree collected from fields and from GrpOther lists in one call.
                dts_ = rpsg.GetAll(filter,true);
                if (dts_ == null)
                {
                    ThrowError(rpsg.ErrInfo);
                }
            }

            // Second pass: attaches export descriptions. A dropdown or tree field whose id was not
            // fetched is skipped by continue, which moves on to the next field.
            foreach (ESDBTableWord dt in dts)
            {
                foreach (ESDBFieldWord fd in dt.Fields)
                {
                    if (fd.StdId != 0)
                    {
                        switch (fd.StdType)
                        {
                            case CESEnum_StdType.stdDropdown:
                                if (!tdls.ContainsId(fd.StdId))
                                {
                                    continue;
                                }
                                // StdXml_ gets the export description of the matching dropdown.
                                fd.StdXml_ = tdls.ItemById(fd.StdId).ToExportDesc();
                                break;
                            case CESEnum_StdType.stdTree:
                                if (!dts_.ContainsId(fd.StdId))
                                {
                                    continue;
                                }
                                fd.StdXml_ = dts_.ItemById(fd.StdId).ToExportDesc();
                                break;
                            case CESEnum_StdType.stdList:
                                if (ldds.ContainsId(fd.StdId))
                                {
                                    // List descriptions receive the fetched tree set, and ListFill
                                    // is rendered by name through iw_ListFillDesc.
                                    fd.StdXml_ = ldds.ItemById(fd.StdId).ToExportDesc(dts_);
                                    fd.ListFillDesc = iw_ListFillDesc(fd.ListFill, ldds.ItemById(fd.StdId), dt);
                                }
                                break;
                        }
                    }
                }
            }
        }
    }

    //计算分类的填充
    private string iw_ListFillDesc(string lf,ESStdList std,ESDBTableWord dt)
    {
        // An empty or null ListFill gives an empty description.
        if(string.IsNullOrEmpty(lf))
        {
            return "";
        }
        string desc = "";
        // Each comma entry has the form a->b with a list-field id and a data-field id, split by
        // Pubfunc.SplitStr.
        string[] lfs = lf.Split(',');

        string sFld = "", sFld0 = "";
        int fldi0 = 0;

        for(int i=0;i<lfs.Length;i++)
        {
            Pubfunc.SplitStr(lfs[i], "->", ref sFld, ref sFld0);
            //分类的列
            int.Parse(sFld);
            // A list-field id that std does not know stays as the id text; otherwise it is
            // replaced by that list field's FldName.
            if (std.ListFld(sFld) != null)
            {
                sFld = std.ListFld(sFld).FldName;
            }

            //数据字段
            fldi0 = int.Parse(sFld0);
            // The data-field id becomes the field name when dt has it, so "3->41" with list field
            // 3 named Code and field 41 named CustNo gives "Code->CustNo"; unknown ids stay
            // numeric.
            if (dt.Fields.ContainsId(fldi0))
            {
                sFld0 = dt.Fields.ItemById(fldi0).Name;
            }

            // Entries are joined with commas through f_appItemToList.
            Pubfunc.f_appItemToList(string.Format("{0}->{1}", sFld, sFld0), ref desc, ",");
        }

        return desc;
    }

    /// <summary>
    /// 从XML恢复分类信息
    /// </summary>
    /// <param name="tmpNode"></param>
    /// <returns></returns>
    #region public bool FromXml_Std(System.Xml.XmlElement tmpNode, ESDBTablesWord x)
    public bool FromXml_Std(System.Xml.XmlElement tmpNode, ESDBTablesWord x)
    {
        // syn becomes true once any classification has been imported; it decides whether tables
        // are saved at the end.
        bool syn = false;
        // Reads the wordStds child of tmpNode; each of its child elements describes the
        // classification of one field.
        System.Xml.XmlElement estDb = (System.Xml.XmlElement)tmpNode.SelectSingleNode("wordStds");

        //1、先保存树形、展开式、sysvar的，然后分类
        System.Xml.XmlNode emStd;
        CESEnum_StdType stdType;
        int stdId=0;
        string stdName = "", tableName = "", fldName = "";
        ESDBTableWord oDt;
        ESDBFieldWord oFd;
        ESStdList eIn = null;
        // x supplies the target tables and fields; entries naming a table or field not in x are
        // skipped.
        foreach (System.Xml.XmlElement node in estDb.ChildNodes)
        {
            tableName = Pubfunc.getNodeAttr(node, "TableName", "");
            fldName = Pubfunc.getNodeAttr(node, "FldName", "");
            if (string.IsNullOrEmpty(tableName) || string.IsNullOrEmpty(fldName))
            {
                continue;
            }

            oDt = x.Item(tableName);
            //表和字段不存在
            if (oDt == null ) continue;
            // Fields are looked up by name, one of the two keys is_Fields registers them under.
            oFd = oDt.Fields.Item(fldName);
            if (oFd == null) continue;

            stdName = Pubfunc.getNodeAttr(node, "StdName", "");
            stdType = (CESEnum_StdType)Pubfunc.getNodeAttr(node, "StdType", 0);

            // The std child holds the definition passed to the importer for this type.
            emStd = node.SelectSingleNode("std");
            // Reset for each entry, so a type that sets nothing leaves 0, which ends the whole
            // import below.
            stdId = 0;
            switch (stdType)
            {
                case CESEnum_StdType.stdDropdown://下拉菜单
                    ESStdDropdownRepo tdle = new ESStdDropdownRepo();
                    // Dropdown and tree importers return the new id, or 0 on failure with their
                    // error copied here.
                    tdle.Connect(m_oConnState, "", "");
                    stdId = tdle.ImportFromXml((System.Xml.XmlElement)emStd, stdName);
                    if (stdId==0)
                    {
                        SetErr(tdle.ErrInfo);
                    }
                    break;
                case CESEnum_StdType.stdTree://树形菜单
                    ESStdTreeRepo tde = new ESStdTreeRepo();
                    tde.Connect(m_oConnState, "", "");
                    stdId = tde.ImportFromXml((System.Xml.XmlElement)emStd, stdName);
                    if (stdId == 0)
                    {
                        SetErr(tde.ErrInfo);
                    }
                    break;
                case CESEnum_StdType.stdSysvar://系统变量
                    ESFillStdRepo fx = new ESFillStdRepo();
                    fx.Connect(m_oDba);
                    CESType_FilterDropdown cdn = new CESType_FilterDropdown();
                    cdn.stdType = CESEnum_StdType.stdSysvar;
                    cdn.Name = stdName;
                    // System variables are looked up rather than imported: an existing one with
                    // the same name supplies its id, and none found leaves stdId 0.
                    ESFillStds fxs = fx.GetAll(cdn);
                    if (fxs == null)
                    {
                        ThrowError(fx.ErrInfo);
                    }
                    //如果同名的系统变量已存在，则返回
                    if (fxs.Count > 0)
                    {
                        // The first match is taken when several share the name.
                        stdId = fxs.Item(0).Id;
                    }
                    break;
                case CESEnum_StdType.stdList://列表分类（会有定义时带入的关联表）
                    ESStdListRepo ldr = new ESStdListRepo();
                    ldr.Connect(m_oConnState, "", "");
                    // eIn is passed by ref and receives the imported list, whose list fields map
                    // names to ids below.
                    stdId = ldr.f_impStdListFromXml((System.Xml.XmlElement)emStd, stdName, ref eIn);
                    if (stdId == 0)
                    {
                        SetErr(ldr.ErrInfo);
                    }
                    // ListFillDesc is the by-name form that iw_ListFillDesc writes; it is turned
                    // back into id pairs for the field's ListFill.
                    var lf = Pubfunc.getNodeAttr(node, "ListFillDesc", "");
                    if (!string.IsNullOrEmpty(lf))
                    {
                        string dc = "";
                        string[] df = lf.Split(',');
                        string s1 = "", s2 = "";
                        int inn, d1, d2;
                        for (int i = 0; i < df.Length; i++)
                        {
                            Pubfunc.SplitStr(df[i], "->", ref s1, ref s2);
                            //取得数据库字段
                            d2 = oDt.Fields.Item(s2) != null ? oDt.Fields.Item(s2).Id : 0;
                            d1 = 0;
                            for (inn = 0; inn < eIn.CountListFld; inn++)
                            {
                                if (eIn.ListFld(inn).FldName == s1)
                                {
                                    d1 = eIn.ListFld(inn).FldId;
                                    break;
                                }
                            }
                            // A pair is kept only when both names resolve: "Code->CustNo" becomes
                            // "3->41" if Code has FldId 3 and CustNo has id 41, otherwise it is
                            // dropped.
                            if (d2 != 0 && d1 != 0)
                            {
                                Pubfunc.f_appItemToList(string.Format("{0}->{1}", d1.ToString(), d2.ToString()), ref dc, ",");
                            }
                        }
                        // ListFill is replaced only when ListFillDesc is present; pairs that did
                        // not resolve are left out, so it may end up empty.
                        oFd.ListFill = dc;
                    }
                    break;
            }

            //保存好本分类，更新关联到表的数据中
            if (stdId == 0)
            {
                // Any entry that ends with stdId 0 stops the method with false, and no table in x
                // is saved.
                return false;
            }
            syn = true;

            // The field keeps the new StdId in memory for the Save calls below.
            oFd.StdId = stdId;
        }

        //再保存所有（因为复杂，可能会与之前发生冲突！）
        if (!syn) return true; // 没有分类信息
        ESDBTableWord sx;

        // Every table in x is saved with its fields, not only those touched by an imported
        // classification; the first failure returns false.
        foreach (ESDBTableWord xy in x)
        {
            // sx copies the loop variable because Save takes its argument by ref, and a foreach
            // iteration variable cannot be passed by ref.
            sx = xy;
            if (!Save(ref sx, true))
            {
                return false;
            }
        }
        return true;
    }
    #endregion

}
