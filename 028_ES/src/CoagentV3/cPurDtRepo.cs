/*
 * Maps a data-model record (cPureDt) onto a main table ES_DataTable, read through the view
 * ES_v_DataTable, and onto sub-tables for field definitions, design ACL entries, indexes and
 * references. Init_ declares every column and link once. _GetBO0 copies one main-table row into
 * the object and then pulls its field and ACL rows out of the sub-tables by matching DtId. _SetBO0
 * goes the other way and appends field and ACL rows after any rows the sub-tables already hold.
 * _GenId fills in zero ids for the model and its fields; since _SetBO0 writes x.Id and each field
 * Id into the rows, it should run first so the rows carry the allocated numbers.
 */
using System;


namespace CoagentV3
{
    #region 数据模型数据存储和检索类
    /// <summary>
    /// 数据模型数据存储和检索类。 
    /// </summary>
    public class cPurDtRepo : BOSet
    {
        /// <summary>
        /// Declares the main-table schema, its alternate key and four sub-tables with their links
        /// to the main table's DtId. The columns and tables named here are the same strings
        /// _GetBO0, _GetBO_Flds, _GetBO_ACLs and _SetBO0 read and write, so a rename must be made
        /// in both places.
        /// </summary>
        protected override void Init_()
        {
            base.SetMainTable("ES_DataTable", "ES_v_DataTable");
            // DtId is the only main-table column given true in the seventh argument; its value
            // comes from the SysIdDtId sequence in _GenId when the object starts with Id 0.
            AddFldInMain("DtId", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // DsId is both written by _SetBO0 and read by _GetBO0, although _GetBO0 later assigns
            // x.DsId again from FDsId.
            AddFldInMain("DsId", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false); //冗余列
            AddFldInMain("DtName", CLDBCommon.ESDataTypes.text, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("State", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreDate", CLDBCommon.ESDataTypes.Timestamp, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RealName", CLDBCommon.ESDataTypes.text, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Schem", CLDBCommon.ESDataTypes.text, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Catalog", CLDBCommon.ESDataTypes.text, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("RefName", CLDBCommon.ESDataTypes.text, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsView", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IfReadOnly", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IfCanMap", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("BuiltIn", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreUId", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreUName", CLDBCommon.ESDataTypes.text, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.int32, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.text, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.Timestamp, base.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // From here on the columns use an empty display name, zero length and true in the
            // eighth argument, unlike the columns above; _SetBO0 writes none of them and only
            // _GetBO0 reads them.
            AddFldInMain("FDsId", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("FDsName", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DbmsType", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("SupportTrans", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Path", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DataSrc", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsWebApi", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("WebApiClassPath", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);


            // DtName is registered as an alternate key, which matches _SetBO0 passing both Name
            // and the loaded Name_0 for this column.
            MainTable.AddAk("DtName");

            //子表
            /*
             *  //必须修改的地方*begin*：
             *      //1. 子表定义
             *      //2. 建立与其它表之间的关联
             */
            #region 子表
             //********************必须修改的地方***********************

            //数据模型的字段定义表
            AddSubTable("ES_DataField", "ES_v_DataField", "", "", true, BOSet.Enum_SaveAction.add, BOSet.Enum_RelaType.One2Many, "", "DtId,FldNo");
            // FldId is tied to CESEnum_SysId.SysIdFldId, the same sequence _GenId draws from when
            // it numbers new fields in one block.
            AddFldInSub("ES_DataField", "FldId", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.SysIdFldId, false, "", true);
            AddFldInSub("ES_DataField", "DataType", CLDBCommon.ESDataTypes.text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "DtId", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "FldName", CLDBCommon.ESDataTypes.text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "FldNo", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "BaseType", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "InnerType", CLDBCommon.ESDataTypes.text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "IsIdentity", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "NotNull", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "RealName", CLDBCommon.ESDataTypes.text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "IfPk", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "IdxId", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "PicType", CLDBCommon.ESDataTypes.text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 8, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "L", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "Expr", CLDBCommon.ESDataTypes.text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "IsVirtual", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "UpdTime", CLDBCommon.ESDataTypes.Timestamp, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "DataEncrypt", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "DataDecrypt", CLDBCommon.ESDataTypes.int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DataField", "DataFormat", CLDBCommon.ESDataTypes.text, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000, false, CESEnum_SysId.none, false, "", true);
            // DtName and FldFullName are declared in the same style as the read-only main-table
            // columns; neither _GetBO_Flds nor _SetBO0 touches them.
            AddFldInSub("ES_DataField", "DtName", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, true, "", true);
            AddFldInSub("ES_DataField", "FldFullName", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, true, "", true);

            //主表与子表的关联
            AddFk("ES_DataField", "DtId",
                "DtId",
                BOSet.Enum_DelAction.cascade,
                BOSet.Enum_DelAction.none);

            //数据模型ACL表
            AddSubTable("ES_DtDesignAcl", "", "", "", true, BOSet.Enum_SaveAction.add_upd);
            // UserId and DtId are both flagged true in the seventh argument; _GetBO_ACLs keys each
            // entry by UserId, and _SetBO0 writes both columns with their original values.
            AddFldInSub("ES_DtDesignAcl", "UserId", CLDBCommon.ESDataTypes.int32, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DtDesignAcl", "DtId", CLDBCommon.ESDataTypes.int32, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DtDesignAcl", "Qry", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DtDesignAcl", "ReWrite", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DtDesignAcl", "Map", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_DtDesignAcl", "UpdTime", CLDBCommon.ESDataTypes.Timestamp, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFk("ES_DtDesignAcl", "DtId",
                "DtId",
                BOSet.Enum_DelAction.cascade,
                BOSet.Enum_DelAction.none);

            //索引表
            AddSubTable("ES_IdxTable", "", "", "", false, BOSet.Enum_SaveAction.none);
            // Only DtId is declared for the index table; nothing in this class reads or writes its
            // rows, and it is registered with save action none.
            AddFldInSub("ES_IdxTable", "DtId", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFk("ES_IdxTable", "DtId",
                "DtId",
                BOSet.Enum_DelAction.cascade,
                BOSet.Enum_DelAction.none);

            //数据模型引用列表
            AddSubTable("ES_v_DataTableRef", "", "", "", false, BOSet.Enum_SaveAction.none);
            // The reference list also uses save action none and is only declared here; no method
            // in this class copies its rows into or out of the object.
            AddFldInSub("ES_v_DataTableRef", "ObjId", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_DataTableRef", "RefType", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_DataTableRef", "RefId", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_DataTableRef", "RefName", CLDBCommon.ESDataTypes.int32, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_DataTableRef", "RtId", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_DataTableRef", "RtName", CLDBCommon.ESDataTypes.text, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            // Unlike the other sub-tables, this one is linked with AddRestrictFk, which connects
            // its ObjId to the main table's DtId.
            AddRestrictFk("ES_v_DataTableRef", 10120, "DtId", "ObjId");


            #endregion
			/*
             *  //必须修改的地方*end*
             */
		}

        /// <summary>
        /// Fills x from main-table row index (default 0) and marks it as already stored. The
        /// original-value copies Id_0 and Name_0 taken here are what _SetBO0 later passes next to
        /// the current values for the key columns, so they must be set from the loaded row and not
        /// changed by callers.
        /// </summary>
        protected void _GetBO0(ref cPureDt x, int index = 0)
        {
            x.ExistsInDB = true;
            x.Id = MainTable.GetFldValue<int>("DtId", index);
            x.Id_0 = x.Id; //主键原始值
            x.DsId = MainTable.GetFldValue<int>("DsId", index);
            x.Name = MainTable.GetFldValue<string>("DtName", index);
            x.Name_0 = x.Name; //主键原始值
            // Integer flags become booleans by comparison with 1: a stored 1 gives true, and 0 or
            // any other number, such as 2, gives false. The same rule applies to IsView,
            // IfReadOnly, IfCanMap, BuiltIn and IsWebApi.
            x.Created = (MainTable.GetFldValue<int>("State", index) == 1);
            x.CreTime = MainTable.GetFldValue<DateTime>("CreDate", index);
            x.RealName = MainTable.GetFldValue<string>("RealName", index);
            x.Schem = MainTable.GetFldValue<string>("Schem", index);
            x.Catalog = MainTable.GetFldValue<string>("Catalog", index);
            x.LinkName = MainTable.GetFldValue<string>("RefName", index);
            x.IsView = (MainTable.GetFldValue<int>("IsView", index) == 1);
            x.ReadOnly = (MainTable.GetFldValue<int>("IfReadOnly", index) == 1);
            x.CanMap = (MainTable.GetFldValue<int>("IfCanMap", index) == 1); ;
            x.BuiltIn = (MainTable.GetFldValue<int>("BuiltIn", index) == 1); ;
            x.CreUid = MainTable.GetFldValue<int>("CreUId", index);
            x.CreUName = MainTable.GetFldValue<string>("CreUName", index);
            x.UpdUid = MainTable.GetFldValue<int>("UpdUId", index);
            x.UpdUName = MainTable.GetFldValue<string>("UpdUName", index);
            x.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", index);
            x.DsId = MainTable.GetFldValue<int>("FDsId", index);
            x.FdsName = MainTable.GetFldValue<string>("FDsName", index);
            // The stored integer is cast straight to DBMSTypes with no range check.
            x.FdsDbmsType = (CLDBCommon.DBMSTypes)MainTable.GetFldValue<int>("DbmsType", index);
            x.ViewClassPath = MainTable.GetFldValue<string>("Path", index);
            x.DataSrc = MainTable.GetFldValue<string>("DataSrc", index);
            x.IsWebApi = (MainTable.GetFldValue<int>("IsWebApi", index) == 1); ;
            x.WebApiClassPath = MainTable.GetFldValue<string>("WebApiClassPath", index);
            // DBMSType2 is taken from the current connection object dba, not from the row.
            x.DBMSType2 = dba.DBMSType;

            // The child loaders filter sub-table rows by x.Id, so they must run after x.Id has
            // been read above.
            _GetBO_Flds(ref x);
            _GetBO_ACLs(ref x);
        }

        /// <summary>
        /// Rebuilds x.Fields and x.OrgFields from the ES_DataField sub-table. Both collections are
        /// cleared first, so a second call does not duplicate entries. The sub-table may hold rows
        /// for several models; only rows whose DtId equals x.Id are taken, and when none match both
        /// collections end up empty. Each matching row becomes one ESDBField object, and that same
        /// object is passed to both collections under its name and id.
        /// </summary>
        protected void _GetBO_Flds(ref cPureDt x)
        {
            x.Fields.Clear(); x.OrgFields.Clear(); ;
            ESDBField o; //主表记录临时对象
            //字段
            BOTable t = SubTable("ES_DataField");
            for (int i = 0; i < t.RecordNum; i++)
            {
                if (t.GetFldValue<int>("DtId", i) == x.Id)
                {
                    o = new ESDBField();
                    o.ExistsInDB = true;
                    o.DtId = t.GetFldValue<int>("DtId", i);
                    o.Id = t.GetFldValue<int>("FldId", i);
                    // Id_0, Name_0, IsPk_0, DataEncrypt_0 and DataDecrypt_0 record the loaded
                    // state alongside the editable values.
                    o.Id_0 = o.Id;
                    o.Name = t.GetFldValue<string>("FldName", i);
                    o.Name_0 = o.Name;
                    o.RealName = t.GetFldValue<string>("RealName", i);
                    o.No = t.GetFldValue<int>("FldNo", i);
                    o.DataType = t.GetFldValue<string>("DataType", i);
                    o.BaseType = (CESEnum_BaseType)t.GetFldValue<int>("BaseType", i);
                    o.InnerType = t.GetFldValue<string>("InnerType", i);
                    o.IsIdentity = (t.GetFldValue<int>("IsIdentity", i) == 1);
                    o.NotNull = (t.GetFldValue<int>("NotNull", i) == 1);
                    o.IsPk = (t.GetFldValue<int>("IfPk", i) == 1);
                    o.IsPk_0 = o.IsPk;
                    o.PicType = t.GetFldValue<string>("PicType", i);
                    o.L = t.GetFldValue<int>("L", i);
                    o.Expr = t.GetFldValue<string>("Expr", i);
                    o.IsVirtual = (t.GetFldValue<int>("IsVirtual", i) == 1);
                    o.DataEncrypt = (t.GetFldValue<int>("DataEncrypt", i) == 1);
                    o.DataEncrypt_0 = o.DataEncrypt;
                    o.DataDecrypt = (t.GetFldValue<int>("DataDecrypt", i) == 1);
                    o.DataDecrypt_0 = o.DataDecrypt;
                    o.DataFormat = t.GetFldValue<string>("DataFormat", i);
                    // The first collection holds the working set that _SetBO0 writes back; the
                    // second is filled at the same moment with the same objects.
                    x.Fields.Add(o.Name, o, o.Id); x.OrgFields.Add(o.Name, o, o.Id);
                }
            }
        }

        /// <summary>
        /// Rebuilds u.Acl from ES_DtDesignAcl rows whose DtId equals u.Id, keyed by the UserId as a
        /// string (user 42 gives key "42"). Qry, ReWrite and Map turn into true only when stored as
        /// 1. It returns true in every case, including when no rows match and the list stays empty.
        /// </summary>
        private bool _GetBO_ACLs(ref cPureDt u)
        {
            BOTable t = SubTable("ES_DtDesignAcl");
            u.Acl.Clear();
            CESType_DtDesignerACI oACI;
            for (int i = 0; i < t.RecordNum; i++)
            {
                if (t.GetFldValue<int>("DtId", i) == u.Id)
                {
                    oACI = new CESType_DtDesignerACI();
                    oACI.UserId = t.GetFldValue<int>("UserId", i);
                    oACI.UserId_0 = oACI.UserId;
                    oACI.Qry = (t.GetFldValue<int>("Qry", i) == 1);
                    oACI.Rewrite = (t.GetFldValue<int>("ReWrite", i) == 1);
                    oACI.Map = (t.GetFldValue<int>("Map", i) == 1);
                    u.Acl.Add(oACI.UserId.ToString(), oACI);
                }
            }

            return true;
        }

        /// <summary>
        /// Writes x into main-table row index and then appends its fields and ACL entries to the
        /// sub-tables. The key columns DtId and DtName are given both the current and the original
        /// value with state normal, while the other columns use the shorter overload with false.
        /// </summary>
        protected void _SetBO0(cPureDt x, int index = 0)
        {
            MainTable.SetFldValue("DtId", x.Id, x.Id_0, index, null, Enum_FldValueState.normal);
            MainTable.SetFldValue("DsId", x.DsId, index, false);
            MainTable.SetFldValue("DtName", x.Name, x.Name_0, index, null, Enum_FldValueState.normal);
            MainTable.SetFldValue("State", (x.Created == true ? 1 : 0), index, false);
            MainTable.SetFldValue("RealName", x.RealName, index, false);
            MainTable.SetFldValue("Schem", x.Schem, index, false);
            MainTable.SetFldValue("Catalog", x.Catalog, index, false);
            MainTable.SetFldValue("RefName", x.LinkName, index, false);
            MainTable.SetFldValue("IsView", x.IsView, index, false);
            MainTable.SetFldValue("IfReadOnly", (x.ReadOnly == true ? 1 : 0), index, false);
            MainTable.SetFldValue("IfCanMap", (x.CanMap == true ? 1 : 0), index, false);
            MainTable.SetFldValue("BuiltIn", x.BuiltIn, index, false);
            MainTable.SetFldValue("CreUId", x.CreUid, index, false);
            MainTable.SetFldValue("CreUName", x.CreUName, index, false);
            // A new object gets CreDate as the database's current-time function, written as plain
            // text so it is not stored as a literal value; an object loaded from the database
            // keeps its CreTime.
            if (x.ExistsInDB == false)
                MainTable.SetFldValue("CreDate", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), index, false, null, Enum_FldValueState.plainText);
            else
                MainTable.SetFldValue("CreDate", x.CreTime, index);
            MainTable.SetFldValue("UpdUId", x.UpdUid, index, false);
            MainTable.SetFldValue("UpdUName", x.UpdUName, index, false);
            // UpdTime is set to the database's current-time function on every save, whatever
            // x.UpdTime holds.
            MainTable.SetFldValue("UpdTime", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), index, false, null, Enum_FldValueState.plainText);

            //字段表
            BOTable f = this.SubTable("ES_DataField");
            // New rows go after the rows already in the sub-table: with 3 existing rows and 2
            // fields, p is 3 and then 4. Calling this twice without clearing the sub-table
            // therefore appends the same fields twice.
            int k = f.RecordNum, p;
            for (int i = 0; i < x.Fields.Count; i++)
            {
                p = k + i;
                ESDBField e = x.Fields[i];
                f.SetFldValue("FldId", e.Id, e.Id_0, p, null, Enum_FldValueState.normal);
                f.SetFldValue("DataType", e.DataType, p, false);
                // DtId for field rows takes x.Id with no original value, whereas the ACL rows
                // below pass x.Id_0 too.
                f.SetFldValue("DtId", x.Id, p, false);
                f.SetFldValue("FldName", e.Name, e.Name_0, p, null, Enum_FldValueState.normal);
                f.SetFldValue("FldNo", e.No, p, false);
                f.SetFldValue("BaseType", e.BaseType, p, false);
                // InnerType is written with InnerType_0 as its original value, but _GetBO_Flds
                // does not set InnerType_0 when loading.
                f.SetFldValue("InnerType", e.InnerType, e.InnerType_0, p, null, Enum_FldValueState.normal);
                f.SetFldValue("IsIdentity", (e.IsIdentity == true ? 1 : 0), p, false);
                f.SetFldValue("NotNull", (e.NotNull == true ? 1 : 0), p, false);
                // The real column name goes through SqlHelper.AddSquareBrackets for the
                // connection's DBMS type before it is stored; _GetBO_Flds reads RealName back
                // without changing it.
                f.SetFldValue("RealName", SqlHelper.AddSquareBrackets(e.RealName, m_oDba.DBMSType), p, false);
                f.SetFldValue("IfPk", (e.IsPk == true ? 1 : 0), p, false);
                f.SetFldValue("PicType", e.PicType, p, false);
                f.SetFldValue("L", e.L, p, false);
                f.SetFldValue("Expr", e.Expr, p, false);
                f.SetFldValue("IsVirtual", (e.IsVirtual == true ? 1 : 0), p, false);
                f.SetFldValue("DataEncrypt", (e.DataEncrypt == true ? 1 : 0), p, false);
                f.SetFldValue("DataDecrypt", (e.DataDecrypt == true ? 1 : 0), p, false);
                f.SetFldValue("DataFormat", e.DataFormat, p, false);
            }

            //ACL表
            BOTable o = this.SubTable("ES_DtDesignAcl");
            // ACL rows are appended the same way as field rows: position m is the sub-table's
            // existing row count n plus the entry index i.
            int n = o.RecordNum, m;
            for (int i = 0; i < x.Acl.Count; i++)
            {
                m = n + i;
                CESType_DtDesignerACI w = x.Acl[i];
                o.SetFldValue("UserId", w.UserId, w.UserId_0, m, null, Enum_FldValueState.normal);
                o.SetFldValue("DtId", x.Id, x.Id_0, m, null, Enum_FldValueState.normal);
                o.SetFldValue("Qry", (w.Qry == true ? 1 : 0), m, false);
                o.SetFldValue("ReWrite", (w.Rewrite == true ? 1 : 0), m, false);
                o.SetFldValue("Map", (w.Map == true ? 1 : 0), m, false);
            }
        }

        /// <summary>
        /// Assigns database ids where the object still has 0. The model gets one id from SysIdDtId
        /// when x.Id is 0, and any existing id is kept.
        /// </summary>
        protected void _GenId(ref cPureDt x)
        {
            //生成可能的ID号
            if (x.Id == 0)
            {
                x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdDtId, 1); //申请id号
            }

            // Counts the fields that still need an id so that they can all be requested in a
            // single call.
            int n = 0;
            foreach (ESDBField v in x.Fields)
            {
                if (v.Id == 0) n++;
            }
            // One call asks for n field ids and returns m; the loop below hands out m, m+1 and so
            // on. For example, with three fields of which two have Id 0 and m = 500, the first
            // zero field gets 500 and the second gets 501, while the field that already had an id
            // is left alone.
            int m = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdFldId, n); //申请id号
            int j = 0;
            // The second pass walks x.Fields in the same order as the counting pass, so exactly n
            // ids are used and j ends at n.
            foreach (ESDBField v in x.Fields)
            {
                if (v.Id == 0)
                {
                    v.Id = m + j;
                    j++;
                }
            }
        }

    }
}
#endregion
