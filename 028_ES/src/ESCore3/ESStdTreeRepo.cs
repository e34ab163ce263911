/*
 * Maps a tree-shaped standard between an ESStdTree object and a BOSet made of the ES_FillStd main
 * row and the ES_StdTree, ES_StdFld, ES_StdValSet and ES_RTF_STD sub-tables. Init_ declares that
 * schema once, from the constructor. WriteBO copies an object into those tables before a base
 * save, and ReadBO rebuilds objects from whatever rows the last base read loaded. Add, Update,
 * Delete and RefreshSpec wrap the base save in a transaction that two ESDataRef helpers join, so
 * reference records are written together with the tree. CreateLocalData runs the tree's stored
 * query and flattens the result into a local Tree_<id> node table, using one of three build
 * methods chosen by tree style.
 */
using ESBasic;
using ESBasic.ObjectManagement;
using System;
using System.Collections.Generic;


namespace ESCore3
{
    /// <summary>
    /// All table and field setup happens in Init_, so every member that reads or writes rows relies
    /// on the constructor having run it. The row buffers and filters are shared by all methods, so
    /// the read and write methods reset them first, either directly or through WriteBO; otherwise
    /// rows from a previous call would be read or saved again.
    /// </summary>
    public class ESStdTreeRepo: BOSet
    {
        /// <summary>
        /// Message ids for log entries and error texts. Members are cast to int and passed to
        /// LogAction, GetErrMsg and SetErr, with the tree name as the message argument where one is
        /// available.
        /// </summary>
        private enum Enum_MsgId
        {
            //error
            not_found = 37100, 
            //log
            add_logFunc = 37107, 
            add_logDesc = 37108, 
            upd_logFunc = 37109, 
            upd_logDesc = 37110, 
            del_logFunc = 37109, 
            del_logDesc = 37110, 
            //Errmsg
            add_error = 37102, 
            upd_error = 37103, 
            del_error = 37114, 
            Undefined = -1, 
        }
        private const int MsgIdBase = 37100;
        /// <summary>
        /// Declares the schema in a fixed order: the main table first, then each sub-table followed
        /// by its fields and foreign keys. AddFldInSub and AddFk name a sub-table that AddSubTable
        /// must already have created. The field names declared here are the strings ReadBO, WriteBO
        /// and the filters use, so renaming one means changing every string that refers to it.
        /// </summary>
        protected override void Init_()
        {
            #region  主信息
            // Rows are written to ES_FillStd but read through ES_v_StdTree. That is why the main
            // table can also declare columns such as Path, ClassFullName and the tree settings,
            // which only the view supplies.
            SetMainTable("ES_FillStd",          //TableName
                "ES_v_StdTree",                 //ViewName_R
                "", "", "", "");

            // StdId is assigned by Add from DBHelper.GetSysId, not entered by users, and each
            // sub-table links back to it through AddFk.
            AddFldInMain("StdId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // StdName is read back into Name and Name_0 by ReadBO. Together with StdType it forms
            // the alternate key that CheckUnique tests.
            AddFldInMain("StdName", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("StdType", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("BuiltIn", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("BuiltInId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            //DataSource
            AddFldInMain("DsType", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DtId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // Filter holds the tree's own data-table filter text, up to 1500 characters. It is one
            // of the three columns RefreshSpec rewrites.
            AddFldInMain("Filter", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // Expr stores the compiled query spec that ExecuteSpec later runs. Add, Update and
            // RefreshSpec write it after BuildExpSpec has rebuilt x.ExpSpec.
            AddFldInMain("Expr", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            //Creator & Updater
            AddFldInMain("CreUId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreUName", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("CreTime", CLDBCommon.ESDataTypes.esdtTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.esdtTime, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            //Others
            AddFldInMain("OtherCanUpd", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("UseIsNull", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // ClassId links the tree to a standard class. ImportFromXml resolves it from
            // classFullName, and GetAll filters by class through Path instead.
            AddFldInMain("ClassId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("SortFlds", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            //ClassFullName
            AddFldInMain("Path", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("ClassFullName", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("DtName", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            //ES_StdTree表:
            AddFldInMain("Style", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("KeyLen", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("LeafOnly", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("MultiSelect", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("OrdBy", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("Ord", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("SplitChar", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            AddFldInMain("IsDistinct", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);
            
            // Alternate key number 0 covers StdName and StdType. CheckUnique tests it with
            // MainTable.CheckUnique(0), so two trees may share a name only if their StdType
            // differs.
            MainTable.AddAk("StdName,StdType", 0);
            #endregion

            #region ES_StdTree
            // One-to-one sub-table that holds the tree-specific settings. WriteBO fills its row 0
            // alongside the main row.
            AddSubTable("ES_StdTree", "", "", "", false, Enum_SaveAction.add_upd,
                Enum_RelaType.One2One, "", "");

            AddFldInSub("ES_StdTree", "StdId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdTree", "LeafOnly", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdTree", "Style", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdTree", "KeyLen", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdTree", "OrdBy", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdTree", "Ord", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdTree", "SplitChar", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false,false);
            AddFldInSub("ES_StdTree", "UpdTime", CLDBCommon.ESDataTypes.esdtTime, "", "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdTree", "IsDistinct", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            // Cascade on delete ties this row to the main row that Delete removes.
            AddFk("ES_StdTree", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none); 
            #endregion

            #region 数据项
            // One-to-many sub-table of the fields a table-sourced tree uses, each tagged by Op. It
            // is read through ES_v_StdFld, which also supplies FldName, BaseType and RealName.
            // ReadBO assigns grade indexes in the order the rows arrive, and the last argument
            // names StdId,Num, the columns WriteBO fills so that grades are numbered 1, 2, 3 in
            // order.
            AddSubTable("ES_StdFld", "ES_v_StdFld", "", "", true, Enum_SaveAction.add_upd,
                Enum_RelaType.One2Many, "", "StdId,Num");

            AddFldInSub("ES_StdFld", "FldId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdFld", "StdId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            // Op tells ReadBO which role a row plays for the tree's style: grade, code, display,
            // key or parent key.
            AddFldInSub("ES_StdFld", "Op", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdFld", "OrdType", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            // Num is the 1-based grade position for multiflds trees and 0 for the rows of the
            // other styles.
            AddFldInSub("ES_StdFld", "Num", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdFld", "TreeId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdFld", "UpdTime", CLDBCommon.ESDataTypes.esdtTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdFld", "FldName", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdFld", "BaseType", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, true, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdFld", "RealName", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "",
                true, "", false, false, false, false);
            AddFk("ES_StdFld", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none); 
            // A second link runs from the main StdId to this table's TreeId. It uses the
            // setdefault delete action instead of cascade, so rows that point at a tree through
            // TreeId are handled differently from the rows it owns through StdId.
            AddFk("ES_StdFld", "StdId", "TreeId", Enum_DelAction.setdefault, Enum_DelAction.none); 
            #endregion

            #region 备选值
            // One-to-many sub-table of fixed values, for trees whose DsType is 0. Each row carries
            // a key K, a parent key Fk and a display Value, and VNo is the position WriteBO gives
            // the row.
            AddSubTable("ES_StdValSet", "", "", "", true, Enum_SaveAction.add_upd,
                Enum_RelaType.One2Many, "", "VNo");

            AddFldInSub("ES_StdValSet", "StdId", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdValSet", "VNo", CLDBCommon.ESDataTypes.esdtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdValSet", "Value", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdValSet", "K", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdValSet", "Fk", CLDBCommon.ESDataTypes.esdtText, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_StdValSet", "UpdTime", CLDBCommon.ESDataTypes.esdtTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFk("ES_StdValSet", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none); 
            #endregion

            #region 引用数据项
            // Field references are never saved through this set. They are only read, for the
            // reference count, and updated directly by RefreshFldFilters.
            AddSubTable("ES_RTF_STD", "ES_v_RtfStd", "", "", true, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");

            AddFldInSub("ES_RTF_STD", "StdId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "RtfId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, true, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            // Filter is the per-field filter text and FilterSpec its compiled form.
            // RefreshFldFilters rewrites these two columns and no others.
            AddFldInSub("ES_RTF_STD", "Filter", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "FilterSpec", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "FilterSpecListGrp", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            // RtId comes only from ES_v_RtfStd. RefreshFldFilters passes it to BuildExpSpec when
            // it compiles a field filter.
            AddFldInSub("ES_RTF_STD", "RtId", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, true, "",
                true, "", false, false, false, false);
            AddFldInSub("ES_RTF_STD", "UpdTime", CLDBCommon.ESDataTypes.esdtTime, "", "", 0, false, CESEnum_SysId.none, false, "",
                true, "", false, false, false, false);
            AddFk("ES_RTF_STD", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none); 
            #endregion
        }

        /// <summary>
        /// The base object hook is not used by this set. GetOne and GetAll build objects through
        /// ReadBO, which takes a row index so that GetAll can read many trees from one load.
        /// </summary>
        protected override void GetBO_()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Rebuilds one ESStdTree from main row `row` and from whatever sub-table rows the last
        /// load brought in. Sub-table rows are matched by StdId, because a GetAll with details
        /// loads the rows of many trees into the same sub-tables. Fixed-value trees (DsType 0) get
        /// only ValSet filled; all other trees get only their field settings.
        /// </summary>
        private ESStdTree ReadBO(int row = 0)
        {
            ESStdTree tree;
            BOTable table;
            tree = new ESStdTree();
            // ExistsInDB is set because every row read here came from a database load.
            tree.ExistsInDB = true;
            tree.Id = MainTable.GetFldValue<int>("StdId", row, false);
            // Id_0 and Name_0 keep the loaded values. WriteBO passes them to SetFldValue as the
            // original values, next to the current ones.
            tree.Id_0 = tree.Id;
            tree.Name = MainTable.GetFldValue<string>("StdName", row, false);
            tree.Name_0 = tree.Name;
            // Integer flags become true for any nonzero value, except IsDistinct below, which is
            // true only for exactly 1. A stored 2 therefore reads as BuiltIn true but as Distinct
            // false.
            tree.BuiltIn = MainTable.GetFldValue<int>("BuiltIn", row, false) != 0;
            tree.BuiltInId = MainTable.GetFldValue<int>("BuiltInId", row, false);
            tree.Ds.DsType = MainTable.GetFldValue<int>("DsType", row, false);
            tree.Ds.DtId = MainTable.GetFldValue<int>("DtId", row, false);
            tree.Ds.DtFilter = MainTable.GetFldValue<string>("Filter", row, false);
            tree.ExpSpec = MainTable.GetFldValue<string>("Expr", row, false);
            tree.CreUid = MainTable.GetFldValue<int>("CreUId", row, false);
            tree.CreUName = MainTable.GetFldValue<string>("CreUName", row, false);
            tree.CreTime = MainTable.GetFldValue<DateTime>("CreTime", row, false);
            tree.UpdUid = MainTable.GetFldValue<int>("UpdUId", row, false);
            tree.UpdUName = MainTable.GetFldValue<string>("UpdUName", row, false);
            tree.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", row, false);
            tree.OtherCanDesign = MainTable.GetFldValue<int>("OtherCanUpd", row, false) != 0;
            tree.Distinct = MainTable.GetFldValue<int>("IsDistinct", row, false) == 1;
            tree.Ds.UseIsNull = MainTable.GetFldValue<int>("UseIsNull", row, false) != 0;
            tree.ClassId = MainTable.GetFldValue<int>("ClassId", row, false);
            tree.ClassFullName = MainTable.GetFldValue<string>("ClassFullName", row, false);
            tree.Ds.DtName = MainTable.GetFldValue<string>("DtName", row, false);
            // The enum casts are unchecked. An integer with no named member still becomes an enum
            // value, and it then matches no case in the style switches of WriteBO, GetNodesQry and
            // CreateLocalData.
            tree.Style = (CESEnum_TreeStyle)MainTable.GetFldValue<int>("Style", row, false);
            tree.CodeLen = MainTable.GetFldValue<string>("KeyLen", row, false);
            tree.LeafOnly = MainTable.GetFldValue<int>("LeafOnly", row, false) != 0;
            tree.OrdBy = (CESEnum_TreeOrderBy)MainTable.GetFldValue<int>("OrdBy", row, false);
            tree.OrdType = (CESEnum_OrdType)MainTable.GetFldValue<int>("Ord", row, false);
            tree.SplitChar = MainTable.GetFldValue<string>("SplitChar", row, false);
            tree.SortFlds = MainTable.GetFldValue<string>("SortFlds", row, false);

            //RefByFldNum
            table = null;
            table = SubTable("ES_RTF_STD");
            tree.RefByFldNum = table.RecordNum;
            if (tree.Ds.DsType == 0) //固定值
            {
                table = SubTable("ES_StdValSet");
                tree.ValSet.Clear();
                CESType_StdValItem item;
                // Items are appended in the row order of the loaded sub-table. Rows that belong to
                // other trees are skipped by the StdId test.
                for (int k = 0; k < table.RecordNum; k++)
                {
                    if (table.GetFldValue<int>("StdId", k, false) != tree.Id)
                    {
                        continue;
                    }
                    item = new CESType_StdValItem();
                    item.Key = table.GetFldValue<string>("K",k, false);
                    item.Fkey = table.GetFldValue<string>("Fk", k, false);
                    item.Val = table.GetFldValue<string>("Value", k, false);
                    tree.ValSet.Add(item);
                }
            }
            else //物理表
            {
                table = SubTable("ES_StdFld");
                int fldId;
                string fldName;
                CESEnum_StdFldOp op;
                CESEnum_OrdType ordType;
                // gradeIdx starts at -1, so the first grade row of a multiflds tree gets index 0
                // and each following row the next index, whatever its Op or Num.
                int gradeIdx = -1;
                tree.ClearGradeFlds();
                for (int ii = 0; ii < table.RecordNum; ii++)
                {
                    if (table.GetFldValue<int>("StdId", ii, false) != tree.Id)
                    {
                        continue;
                    }
                    fldId = table.GetFldValue<int>("FldId", ii, false);
                    fldName = table.GetFldValue<string>("FldName", ii, false);
                    op = (CESEnum_StdFldOp)table.GetFldValue<int>("Op", ii, false);
                    ordType = (CESEnum_OrdType)table.GetFldValue<int>("OrdType", ii, false); 
                    // Roles are picked by style. multiflds takes every row as a grade. The other
                    // styles take the sfTreeDisp row as the display field. keylens also takes
                    // sfTreeId as the code field, and selfprop takes sfTreeK and sfTreeFk as the
                    // key and parent-key fields. A row whose Op does not fit the style is ignored,
                    // and when two rows share a role the later one wins.
                    if (tree.Style == CESEnum_TreeStyle.multiflds)
                    {
                        gradeIdx++;
                        tree.AddGradeFld(gradeIdx, fldId, fldName, ordType);
                    }
                    if (tree.Style != CESEnum_TreeStyle.multiflds)
                    {
                        if (op == CESEnum_StdFldOp.sfTreeDisp)
                        {
                            tree.DispFldId = fldId;
                            tree.DispFldName = fldName;
                        }
                    }
                    if (tree.Style == CESEnum_TreeStyle.keylens)
                    {
                        if (op == CESEnum_StdFldOp.sfTreeId)
                        {
                            tree.CodeFldId = fldId;
                            tree.CodeFldName = fldName;
                        }
                    }
                    if (tree.Style == CESEnum_TreeStyle.selfprop)
                    {
                        if (op == CESEnum_StdFldOp.sfTreeK)
                        {
                            tree.KeyFldId = fldId;
                            tree.KeyFldName = fldName;
                        }
                        if (op == CESEnum_StdFldOp.sfTreeFk)
                        {
                            tree.FKeyFldId = fldId;
                            tree.FKeyFldName = fldName;
                        }
                    }
                }
            }

            return tree;
        }
        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// Copies an object into row 0 of the main and ES_StdTree tables, and into as many
        /// ES_StdValSet or ES_StdFld rows as the tree needs. ClearValues runs first because the
        /// buffers are shared; rows left from an earlier read or write would otherwise be saved
        /// with this tree. Callers run it after any step that changes x, such as assigning a new
        /// Id, because later changes are not seen by the save.
        /// </summary>
        private void WriteBO(ESStdTree tree)
        {
            BOTable table;
            int row;

            ClearValues();
            row = 0;
            // Id and Name are written together with their _0 originals.
            MainTable.SetFldValue("StdId", tree.Id, tree.Id_0, index: row);
            MainTable.SetFldValue("StdName", tree.Name, tree.Name_0, index: row);
            MainTable.SetFldValue("StdType", tree.StdType, tree.StdType, index: row);
            MainTable.SetFldValue("DsType", tree.Ds.DsType, index: row);
            MainTable.SetFldValue("DtId", tree.Ds.DtId, index: row);
            MainTable.SetFldValue("Filter", tree.Ds.DtFilter, index: row);
            MainTable.SetFldValue("Expr", tree.ExpSpec, index: row);
            MainTable.SetFldValue("CreUId", tree.CreUid, index: row);
            MainTable.SetFldValue("CreUName", tree.CreUName, index: row);
            MainTable.SetFldValue("CreTime", tree.CreTime, index: row);
            MainTable.SetFldValue("UpdUId", tree.UpdUid, index: row);
            MainTable.SetFldValue("UpdUName", tree.UpdUName, index: row);
            MainTable.SetFldValue("UpdTime", tree.UpdTime, index: row);
            MainTable.SetFldValue("OtherCanUpd", tree.OtherCanDesign ? 1 : 0, index: row);
            MainTable.SetFldValue("UseIsNull", tree.Ds.UseIsNull ? 1 : 0, index: row);
            MainTable.SetFldValue("ClassId", tree.ClassId, index: row);
            MainTable.SetFldValue("SortFlds", tree.SortFlds, index: row);

            // The tree settings go to the ES_StdTree row, not to the view-only copies on the main
            // table. The enum values are passed as they are.
            table = SubTable("ES_StdTree");
            table.SetFldValue("StdId", tree.Id, tree.Id_0, index: row);
            table.SetFldValue("LeafOnly", tree.LeafOnly ? 1 : 0, index: row);
            table.SetFldValue("Style", tree.Style, index: row);
            table.SetFldValue("KeyLen", tree.CodeLen, index: row);
            table.SetFldValue("OrdBy", tree.OrdBy, index: row);
            table.SetFldValue("Ord", tree.OrdType, index: row);
            table.SetFldValue("SplitChar", tree.SplitChar, index: row);
            table.SetFldValue("IsDistinct", tree.Distinct ? 1 : 0, index: row);

            // Fixed-value trees write one ES_StdValSet row per item, with VNo equal to the item's
            // position; three items get VNo 0, 1 and 2. The method then returns before any
            // ES_StdFld row is written.
            if (tree.Ds.DsType == 0) //固定值
            {
                table = SubTable("ES_StdValSet");
                for(int k=0; k<tree.ValSet.Count ;k++)
                {
                    table.SetFldValue("StdId", tree.Id, tree.Id_0, index: k);
                    table.SetFldValue("VNo", k, index: k);
                    table.SetFldValue("Value", tree.ValSet[k].Val, index: k);
                    table.SetFldValue("K", tree.ValSet[k].Key, index: k);
                    table.SetFldValue("Fk", tree.ValSet[k].Fkey, index: k);
                }

                return;
            }


            // Writes the ES_StdFld rows that ReadBO later maps back by Op. A change to the Op
            // values or to the set of rows here must be matched in ReadBO.
            table = SubTable("ES_StdFld");
            int fldId = 0;
            string fldName = "";
            CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByNone;
            // m is incremented before each row, so keylens fills rows 0 and 1 and selfprop fills
            // rows 0, 1 and 2.
            int m = -1;
            switch (tree.Style)
            {
                case CESEnum_TreeStyle.multiflds:
                    // multiflds writes one sfTreeGrade row per grade, with Num set to i + 1, so
                    // three grades get Num 1, 2 and 3 in grade order. Each grade's own OrdType
                    // comes back through GradeFld.
                    for (int i = 0; i < tree.GradeFldsCount(); i++)
                    {
                        tree.GradeFld(i, ref fldId, ref fldName, ref ordType);
                        table.SetFldValue("FldId", fldId, index: i);
                        table.SetFldValue("StdId", tree.Id, index: i);
                        table.SetFldValue("Op", CESEnum_StdFldOp.sfTreeGrade, index: i);
                        table.SetFldValue("OrdType", (int)ordType, index: i);
                        table.SetFldValue("Num", i + 1, index: i);
                    }
                    break;
                case CESEnum_TreeStyle.keylens:
                    //id
                    m++;
                    table.SetFldValue("FldId", tree.CodeFldId, index: m);
                    table.SetFldValue("StdId", tree.Id, index: m);
                    table.SetFldValue("Op", CESEnum_StdFldOp.sfTreeId, index: m);
                    // The OrdType column is filled from the ordType variable only on the row that
                    // tree.OrdBy names as the ordering field, and with 0 otherwise.
                    table.SetFldValue("OrdType", tree.OrdBy == CESEnum_TreeOrderBy.classFld ? (int)ordType : 0, index: m);
                    table.SetFldValue("Num", 0, index: m);
                    //disp
                    m++;
                    table.SetFldValue("FldId", tree.DispFldId, index: m);
                    table.SetFldValue("StdId", tree.Id, index: m);
                    table.SetFldValue("Op", CESEnum_StdFldOp.sfTreeDisp, index: m);
                    table.SetFldValue("OrdType", tree.OrdBy == CESEnum_TreeOrderBy.ShowFld ? (int)ordType : 0, index: m);
                    table.SetFldValue("Num",0, index: m);
                    break;

                case CESEnum_TreeStyle.selfprop:
                    //k
                    m++;
                    table.SetFldValue("FldId", tree.KeyFldId, index: m);
                    table.SetFldValue("StdId", tree.Id, index: m);
                    table.SetFldValue("Op", CESEnum_StdFldOp.sfTreeK, index: m);
                    table.SetFldValue("OrdType", tree.OrdBy == CESEnum_TreeOrderBy.classFld ? (int)ordType : 0, index: m);
                    table.SetFldValue("Num", 0, index: m);
                    //fk
                    m++;
                    table.SetFldValue("FldId", tree.FKeyFldId, index: m);
                    table.SetFldValue("StdId", tree.Id, index: m);
                    table.SetFldValue("Op", CESEnum_StdFldOp.sfTreeFk, index: m);
                    table.SetFldValue("OrdType", 0, index: m);
                    table.SetFldValue("Num", 0, index: m);
                    //disp
                    m++;
                    table.SetFldValue("FldId", tree.DispFldId, index: m);
                    table.SetFldValue("StdId", tree.Id, index: m);
                    table.SetFldValue("Op", CESEnum_StdFldOp.sfTreeDisp, index: m);
                    table.SetFldValue("OrdType", tree.OrdBy == CESEnum_TreeOrderBy.ShowFld ? (int)ordType : 0, index: m);
                    table.SetFldValue("Num", 0, index: m);
                    break;
                // Any other style writes no field rows.
                default:
                    break;
            }
        }

        /// <summary>
        /// Records what the tree refers to: eRefInFillStd for the tree itself and eRefInStdFilter
        /// for each field filter. Delete clears both kinds by passing empty lists.
        /// </summary>
        private ESDataRef objectRefRepo = new ESDataRef();
        /// <summary>
        /// Second reference helper. Update and RefreshSpec call it with only the reference type and
        /// the tree id.
        /// </summary>
        private ESDataRef stdFilterRepo = new ESDataRef();

        /// <summary>
        /// Runs Init_ so that the schema exists before Connect or any read or write.
        /// </summary>
        public ESStdTreeRepo()
        {
            this.Init_();
        }
        /// <summary>
        /// Both helpers are joined to the set's accessor after the base connect, so their writes
        /// take part in the transactions that BeginTrans opens here.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, otherDB, "");
            this.objectRefRepo.JoinTrans(m_oDba);
            this.stdFilterRepo.JoinTrans(m_oDba);
        }
        /// <summary>
        /// Joins the helpers the same way Connect does, for a caller that already holds an accessor
        /// and wants this set inside its transaction.
        /// </summary>
        public void JoinTrans(CLDBCommon.IDBAccessor dba)
        {
            base.JoinTrans(dba);
            this.objectRefRepo.JoinTrans(m_oDba);
            this.stdFilterRepo.JoinTrans(m_oDba);
        }
        /// <summary>
        /// This overload hands the operator itself to the helpers instead of m_oDba.
        /// </summary>
        public void JoinTrans(BaseDBOperator x)
        {
            base.JoinTrans(x);
            this.objectRefRepo.JoinTrans(x);
            this.stdFilterRepo.JoinTrans(x);
        }
        /// <summary>
        /// Saves a new tree. For a table-sourced tree (DsType 1) the query spec is rebuilt first.
        /// Then a new id is drawn and the object is copied into the buffers, and one transaction
        /// writes the rows and the eRefInFillStd reference records. Every return and every
        /// exception passes through finally, where EndTrans gets the current inTrans flag. The
        /// object is refreshed from the database only after a successful commit.
        /// </summary>
        public bool Add(ref ESStdTree x)
        {
            bool inTrans;
            int id;
            inTrans = false;

            try
            {
                if (x.Ds.DsType == 1)
                {
                    //不能用x.CheckValidOfUpd了，因为两个指针会使油改变
                    x.BuildExpSpec(m_oConnState, "", "", "", "");
                }
                // The id is drawn and assigned before WriteBO, because WriteBO copies x.Id into
                // the StdId of every row it writes.
                id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdId);
                x.Id = id;
                // RefreshDesigner_ runs before WriteBO, so whatever it changes on x is part of the
                // saved rows.
                x.RefreshDesigner_(m_oConnState);
                WriteBO(x);
                // BeginTrans comes after the spec build and the id lookup, so only the writes
                // below run inside the transaction.
                BeginTrans(ref inTrans);
                if (!Add(false))
                {
                    return false;
                }
                // The references are taken from x.Rela and keyed by the new id as text.
                if (!objectRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(), x.Rela.RelaRtts, x.Rela.RelaRtfs, x.Rela.RelaDataTables,
                    x.Rela.RelaDataFields, ""))
                {
                    SetErr(objectRefRepo.ErrInfo);
                    return false;
                }
                if (!CommitTrans(ref inTrans))
                {
                    return false;
                }
                else
                {
                    x.RefreshByDB_();
                }
                // Logging follows the commit, so a failed add writes no log entry.
                LogAction((int)Enum_MsgId.add_logFunc, GetErrMsg((int)Enum_MsgId.add_logDesc, x.Name));
                
                return true;
            }
            catch (System.Exception ex)
            {
                SetErr((int)Enum_MsgId.add_error, ex.Message, x.Name);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
            }
        }

        /// <summary>
        /// Builds the query spec that lists a tree's nodes, as a simple rule query over the tree's
        /// data table. An extraFilter is wrapped in parentheses. If the tree has its own filter,
        /// the two are joined with the text of GetErrMsg(6306), so A=1 and B=2 give "A=1 &lt;that
        /// text&gt; (B=2)", while an empty tree filter gives "(B=2)". relation is set only when a
        /// spec is produced.
        /// </summary>
        internal string GetNodesQry(ESStdTree tree, ref ESType_RuleRelation relation, string rtId = "", string extraFilter = "")
        {
            cRuleQry qry;

            qry = new cRuleQry();
            // The rule id is set only when one is given; otherwise the query keeps its own value.
            if (!string.IsNullOrEmpty(rtId))
            {
                qry.RtId = rtId;
            }
            qry.RuleName = tree.Name;
            qry.RuleType = Enum_RuleType.eRuleQrySimple;
            qry.Dts = tree.Ds.DtName;
            qry.FilterCond = tree.Ds.DtFilter;
            if (!string.IsNullOrEmpty(extraFilter))
            {
                if (!string.IsNullOrEmpty(qry.FilterCond))
                {
                    qry.FilterCond = qry.FilterCond + " " + GetErrMsg(6306) + " ";
                }
                qry.FilterCond = qry.FilterCond + "(" + extraFilter + ")";
            }
            qry.UseIsNull = tree.Ds.UseIsNull;
            int fldId = 0;
            string fldName = "";
            string dtName = tree.Ds.DtName;
            CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByNone;
            // FillManner is cleared before the columns are added, so the order below is exactly
            // the column order that CreateMultiFldsData reads by position.
            qry.FillManner.Clear();
            switch (tree.Style)
            {
                case CESEnum_TreeStyle.multiflds:
                    for (int i = 0; i < tree.GradeFldsCount(); i++)
                    {
                        tree.GradeFld(i, ref fldId, ref fldName, ref ordType);
                        qry.FillManner.Add(fldId, fldName, dtName + "." + fldName, Enum_RuleFillOp.esFillOpSetVal, ordType, 1, false, CESEnum_BaseType.esBaseTypeString, 0);
                    }
                    break;
                case CESEnum_TreeStyle.keylens:
                    // Only the column named by tree.OrdBy gets the tree's OrdType, and the other
                    // gets eOrderByNone. For keylens, classFld orders by the code column and
                    // ShowFld by the display column.
                    qry.FillManner.Add(tree.CodeFldId, tree.CodeFldName, dtName + "." + tree.CodeFldName, Enum_RuleFillOp.esFillOpSetVal, tree.OrdBy == CESEnum_TreeOrderBy.classFld ? tree.OrdType : CESEnum_OrdType.eOrderByNone, 1, false, CESEnum_BaseType.esBaseTypeString, 0);
                    qry.FillManner.Add(tree.DispFldId, tree.DispFldName, dtName + "." + tree.DispFldName, Enum_RuleFillOp.esFillOpSetVal, tree.OrdBy == CESEnum_TreeOrderBy.ShowFld ? tree.OrdType : CESEnum_OrdType.eOrderByNone, 2, false, CESEnum_BaseType.esBaseTypeString, 0);
                    break;
                case CESEnum_TreeStyle.selfprop:
                    // selfprop aliases its columns fk, k and v, with ids 1 to 3.
                    // CreateSelfPropData reads them by those alias names.
                    qry.FillManner.Add(1, "fk", dtName + "." + tree.FKeyFldName, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, 1, false, CESEnum_BaseType.esBaseTypeString, 0);
                    qry.FillManner.Add(2, "k", dtName + "." + tree.KeyFldName, Enum_RuleFillOp.esFillOpSetVal, tree.OrdBy == CESEnum_TreeOrderBy.classFld ? tree.OrdType : CESEnum_OrdType.eOrderByNone, 2, false, CESEnum_BaseType.esBaseTypeString, 0);
                    qry.FillManner.Add(3, "v", dtName + "." + tree.DispFldName, Enum_RuleFillOp.esFillOpSetVal, tree.OrdBy == CESEnum_TreeOrderBy.ShowFld ? tree.OrdType : CESEnum_OrdType.eOrderByNone, 3, false, CESEnum_BaseType.esBaseTypeString, 0);
                    break;
                default:
                    break;
            }

            // An empty spec signals failure. It becomes an ESUserInputException carrying the
            // query's error text, not a false return, so callers need a catch.
            string spec = qry.GetSpec_(m_oConnState);
            if (string.IsNullOrEmpty(spec))
            {
                throw new ESUserInputException(qry.ErrDescription);
            }
            relation = qry.Rela;
            return spec;
        }
        /// <summary>
        /// Saves changes to an existing tree under its current Id, in the same order of steps as
        /// Add. Inside the same transaction it also recompiles the field filters when the tree's
        /// spec changed, and it refreshes both kinds of reference records. All of this is committed
        /// together, or ended in finally.
        /// </summary>
        public bool Update(ref ESStdTree x)
        {
            bool inTrans;
            inTrans = false;
            try
            {
                string expSpec;
                // The spec is captured before BuildExpSpec recompiles it, so the comparison below sees
                // whether recompiling changed it.
                expSpec = x.ExpSpec;
                if (x.Ds.DsType == 1)
                {
                    //不能用x.CheckValidOfUpd了，因为两个指针会使油改变
                    x.BuildExpSpec(m_oConnState, "", "", "", "");
                }
                x.RefreshDesigner_(m_oConnState);
                WriteBO(x);
                BeginTrans(ref inTrans);
                if (!Update(false))
                {
                    return false;
                }
                // RefreshFldFilters is called after Update has written Expr, so the ExpSpec that RefreshFldFilters overwrites
                // on x is not saved to the main row.
                if (x.ExpSpec != expSpec)
                {
                    // Field filters are rebuilt only when the spec changed. An unchanged spec
                    // leaves the ES_RTF_STD rows untouched.
                    if (!RefreshFldFilters(x, "", "", ""))
                    {
                        return false;
                    }
                }
                // The reference records for the tree itself are refreshed on every update, whether
                // or not the spec changed.
                if (!objectRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(),
                    x.Rela.RelaRtts, x.Rela.RelaRtfs, x.Rela.RelaDataTables, x.Rela.RelaDataFields, ""))
                {
                    SetErr(objectRefRepo.ErrInfo);
                    return false;
                }

                // stdFilterRepo gets only the reference type and the id, with no relation lists.
                if (!stdFilterRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
                {
                    SetErr(stdFilterRepo.ErrInfo);
                    return false;
                }
                if (!CommitTrans(ref inTrans))
                {
                    return false;
                }
                else
                {
                    x.RefreshByDB_();
                }
                // The update is logged only after the commit succeeds.
                LogAction((int)Enum_MsgId.upd_logFunc, GetErrMsg((int)Enum_MsgId.upd_logDesc, x.Name));
                return true;
            }
            catch (System.Exception ex)
            {
                SetErr((int)Enum_MsgId.upd_error, ex.Message, x.Name);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
            }
        }

        /// <summary>
        /// 刷新引用该树的字段上的过滤条件
        /// </summary>
        /// <param name="tree">会改变tree</param>
        /// <param name="rtfIds">,分割</param>
        /// <param name="dtName"></param>
        /// <param name="fldNames"></param>
        /// <returns></returns>
        internal bool RefreshFldFilters(ESStdTree tree, string rtfIds = "", string dtName = "", string fldNames = "")
        {
            // Loads the ES_RTF_STD rows that reference the tree, limited to the ids in rtfIds when
            // given. It recompiles each row's filter against the tree and saves only the Filter
            // and FilterSpec columns. It opens no transaction of its own; Update and RefreshSpec
            // call it after BeginTrans. Each compile overwrites tree.ExpSpec, which is why those
            // callers save the main row first.
            try
            {
                BOTable table;
                string[] ids;
                int i;
                string filter, filterSpec, rtId;
                int filterRtfId;
                table = SubTable("ES_RTF_STD");
                // Clearing values and filter first keeps rows and conditions from an earlier use
                // of this sub-table out of both the load and the save.
                table.ClearValuesAndFilter();
                table.SetFilter("StdId", tree.Id);
                //只刷新指定rtfs的拖放字典引用
                if (!string.IsNullOrEmpty(rtfIds))
                {
                    // rtfIds is a comma list such as "3,7", which becomes RtfId in (3, 7). A
                    // non-numeric or empty entry makes int.Parse throw, and the catch turns that
                    // into a false return.
                    ids = rtfIds.Split(new char[] { ',' });
                    table.SetFilter("RtfId", int.Parse(ids[0]), "in");
                    for (i = 1; i < ids.Length; i++)
                    {
                        table.AddValue2Filter("RtfId", int.Parse(ids[i]));
                    }
                }
                // A failed load copies the table's error and stops before anything is written.
                if (!table.GetList(false))
                {
                    SetErr(table.ErrInfo);
                    return false;
                }
                // The helper is joined again here so that the reference writes below use the set's
                // current accessor.
                objectRefRepo.JoinTrans(m_oDba);
                filter = "";
                filterSpec = "";
                rtId = "";
                filterRtfId = 0;
                for (i = 0; i < table.RecordNum; i++)
                {
                    rtId = table.GetFldText("RtId", i);
                    filter = table.GetFldText("Filter", i);
                    filterRtfId = table.GetFldValue<int>("RtfId", i, false);
                    // A row with no filter has its FilterSpec blanked and records no reference.
                    if (string.IsNullOrEmpty(filter))
                    {
                        filterSpec = "";
                    }
                    else
                    {
                        // Names are replaced only when a table or field name is given. The changed
                        // filter is written back to the row so that the save below stores it.
                        if (!string.IsNullOrEmpty(dtName) || !string.IsNullOrEmpty(fldNames))
                        {
                            filter = RulePubFunc.ReplaceNameInExpr(filter,
                                dtName, fldNames);
                            table.SetFldValue("Filter", filter, index: i);
                        }
                        // The row's RtId and filter go to BuildExpSpec. The code then takes the
                        // compiled result from tree.ExpSpec and the relations from tree.Rela.
                        tree.BuildExpSpec(m_oConnState, rtId, filter, dtName, fldNames);
                        filterSpec = tree.ExpSpec;
                        // The references of each filter are recorded as eRefInStdFilter, keyed by
                        // the tree id and the row's RtfId.
                        objectRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInStdFilter, tree.Id.ToString(), tree.Rela.RelaRtts, tree.Rela.RelaRtfs,
                                tree.Rela.RelaDataTables, tree.Rela.RelaDataFields, filterRtfId.ToString());
                    }
                    table.SetFldValue("FilterSpec", filterSpec, index: i);
                }
                // Only the FilterSpec and Filter columns are listed for the update, so the other
                // columns of these rows stay as loaded.
                if (!table.Update2DB(-1, "", "FilterSpec,Filter"))
                {
                    SetErr(table.ErrInfo);
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch (System.Exception ex)
            {
                // Any exception, including a bad id in rtfIds, is reported as a custom error
                // carrying the exception message.
                SetErr("Error in StdTree.RefreshFilterOnRtf: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }
        /// <summary>
        /// Deletes a tree by id inside one transaction. The main row goes through the base Delete,
        /// the sub-tables are linked to it with cascade, and both reference kinds are cleared by
        /// passing empty lists. The log entry carries no name, because the tree is not loaded here.
        /// </summary>
        public bool Delete(int id)
        {
            bool inTrans;
            inTrans = false;
            try
            {
                // Only the filters are cleared. The StdId filter set next selects the row to
                // delete.
                ClearFilter();
                MainTable.SetFilter("StdId", id);
                BeginTrans(ref inTrans);
                if (!Delete(true, false, true))
                {
                    return false;
                }
                // Empty lists for eRefInFillStd and eRefInStdFilter clear what the tree and its
                // field filters referred to.
                if (!objectRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, id.ToString(), "", "", "", "", ""))
                {
                    SetErr(objectRefRepo.ErrInfo);
                    return false;
                }
                if (!objectRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInStdFilter, id.ToString(), "", "", "", "", ""))
                {
                    SetErr(objectRefRepo.ErrInfo);
                    return false;
                }
                if (!CommitTrans(ref inTrans))
                {
                    return false;
                }
                LogAction((int)Enum_MsgId.del_logFunc, GetErrMsg((int)Enum_MsgId.del_logDesc, ""));
                return true;
            }
            catch (System.Exception ex)
            {
                SetErr((int)Enum_MsgId.del_error, ex.Message);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
            }
        }

        /// <summary>
        /// Loads one tree and its sub-table rows by id. Null is returned both when the read fails
        /// and when no row matches. ClearValuesAndFilter discards whatever the set held before,
        /// including rows written by WriteBO.
        /// </summary>
        public ESStdTree GetOne(int id)
        {
            ESStdTree result;
            result = null;
            ClearValuesAndFilter();
            MainTable.SetFilter("StdId", id);
            if (!GetOne(false, "", "", true, false))
            {
                return null;
            }
            if (MainTable.RecordNum == 0)
            {
                return null;
            }
            result = ReadBO(0);
            return result;
        }
        /// <summary>
        /// Works like the id lookup but filters on StdName alone. Because the alternate key also
        /// includes StdType, several rows can match, and ReadBO(0) takes the first one loaded.
        /// </summary>
        public ESStdTree GetOne(string name)
        {
            ESStdTree result;
            result = null;
            ClearValuesAndFilter();
            MainTable.SetFilter("StdName", name);
            if (!GetOne(false, "", "", true, false))
            {
                return null;
            }
            if (MainTable.RecordNum == 0)
            {
                return null;
            }
            result = ReadBO(0);
            return result;
        }

        /// <summary>
        /// Runs the tree's stored ExpSpec and returns the recordset, or null on failure with the
        /// agent's error copied. Fixed-value trees return null at once without an error;
        /// CreateLocalData sends them to CreateFixedValData before this point. Each call creates
        /// and connects its own cRuleAgent with m_sLocalDbKey, which CreateLocalData sets first.
        /// </summary>
        private CLDBCommon.IESRecordset ExecuteSpec(ESStdTree tree, string rtId, string kk)
        {
            CLDBCommon.IESRecordset result;
            result = null;
            if (tree.Ds.DsType == 0) //fixed
            {
                return result;
            }
            try
            {
                cRuleAgent agent;
                agent = new cRuleAgent();
                agent.Connect(m_oConnState, "", m_sLocalDbKey);
                result = agent.ApplySimple(tree.ExpSpec, 0, 1, "", "", rtId, kk, null, true);
                if (result == null)
                {
                    SetErr(agent.ErrInfo);
                    return null;
                }
                return result;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in StdTree.Execute: " + ex.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        /// <summary>
        /// Checks the object against alternate key 0 (StdName, StdType). As a side effect WriteBO
        /// replaces the set's buffered rows with x. msg is changed only when the check fails.
        /// </summary>
        public bool CheckUnique(ESStdTree x, ref string msg)
        {
            WriteBO(x);
            bool isUnique = MainTable.CheckUnique(0);
            if (!isUnique)
            {
                msg = MainTable.ErrDescription;
            }
            return isUnique;
        }
        
        /// <summary>
        /// Recompiles one tree's spec, optionally renaming a table and fields in its expressions.
        /// In one transaction it saves only Filter, Expr and SortFlds of the main row, then the
        /// field filters and the filter references. An optional accessor is joined first so the
        /// work runs inside the caller's transaction. Failures are raised with ThrowError, the
        /// catch returns false, and finally ends the transaction either way.
        /// </summary>
        public bool RefreshSpec(ESStdTree x, CLDBCommon.IDBAccessor dba = null, string replaceDtName="", string replaceFldNames="")
        {
            bool inTrans;
            inTrans = false;
            try
            {
                if (dba != null)
                {
                    JoinTrans(dba);
                }

                // The spec is compiled before BeginTrans, so a compile error stops the method
                // before a transaction is opened or anything is written.
                x.BuildExpSpec(m_oConnState, "", "", replaceDtName, replaceFldNames);
                MainTable.ClearValues();
                // Only the main table's values are cleared. StdId, passed with itself as the
                // original, identifies the row, and the column list given to Update2DB limits the
                // write to three columns.
                MainTable.SetFldValue("StdId", x.Id, x.Id);
                MainTable.SetFldValue("Filter", x.Ds.DtFilter);
                MainTable.SetFldValue("Expr", x.ExpSpec);
                MainTable.SetFldValue("SortFlds", x.SortFlds);
                BeginTrans(ref inTrans);
                if (!MainTable.Update2DB(-1, "", "Filter,Expr,SortFlds"))
                {
                    ThrowError(MainTable.ErrInfo);
                }
                // The main row is written before RefreshFldFilters, because RefreshFldFilters overwrites x.ExpSpec with field
                // filter specs.
                if (!RefreshFldFilters(x, "", replaceDtName, replaceFldNames))
                {
                    ThrowError(ErrInfo);
                }
                if (!stdFilterRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
                {
                    ThrowError(stdFilterRepo.ErrInfo);
                }
                return CommitTrans(ref inTrans);
            }
            catch (System.Exception ex)
            {
                SetErr("Error in StdList.RefreshSpec: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(inTrans);
            }
        }
        /// <summary>
        /// Fills the local Tree_&lt;id&gt; table for tree x and reports a node count through
        /// nodeCount. m_sLocalDbKey is stored first because CreateLocalTable and ExecuteSpec both
        /// use it. Fixed-value trees copy ValSet directly. Other trees run their spec and are
        /// flattened by the method that matches their style; a style outside the three cases
        /// returns false. rtId and kk are passed to the rule agent unchanged.
        /// </summary>
        public bool CreateLocalData(string localDbKey, ESStdTree x, ref int nodeCount,
            string rtId="", string kk="", CLDBCommon.IDBAccessor localDba = null)
        {
            m_sLocalDbKey = localDbKey;

            //固定值
            if (x.Ds.DsType == 0)
            {
                // Fixed values need no query, so this branch runs before the try and relies on
                // CreateFixedValData's own error handling.
                return CreateFixedValData(x, ref nodeCount, localDba);
            }

            try
            {
                bool ok = false;
                switch (x.Style) 
                {
                    case CESEnum_TreeStyle.multiflds:
                        ok = CreateMultiFldsData(x, ref nodeCount, rtId, kk, localDba);
                        break;
                    case CESEnum_TreeStyle.keylens:
                        ok = CreateKeyLenData(x, ref nodeCount, rtId, kk, localDba);
                        break;
                    case CESEnum_TreeStyle.selfprop:
                        ok = CreateSelfPropData(x, ref nodeCount, rtId, kk, localDba);
                        break;
                }
                return ok;
            }
            catch (System.Exception ex)
            {
                SetErr(ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }
        /// <summary>
        /// Creates an empty node table named after the tree id, with text columns k (node key), v
        /// (display text) and fk (parent key) and integer columns flag and id. It also adds an
        /// ascending index on fk; for stdId 42 that is Tree_42 with index idx_Tree_42. The table
        /// connects to the local database under m_sLocalDbKey unless an accessor is given. If
        /// creation or indexing fails, the table's error is copied and null is returned.
        /// </summary>
        private BOTable CreateLocalTable(int stdId, CLDBCommon.IDBAccessor dba = null)
        {
            BOTable table;
            bool ok;
            table = new BOTable();
            table.SetTableName("Tree_"+ stdId.ToString());
            table.AddField("k", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            table.AddField("v", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            table.AddField("fk", CLDBCommon.ESDataTypes.esdtText, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            table.AddField("flag", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            table.AddField("id", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

            if (dba == null)
            {
                table.ConnectLocal(m_sLocalDbKey);
            }
            else
            {
                table.Connect(dba);
            }

            ok = table.Create();
            if (!ok)
            {
                SetErr(table.ErrInfo);
                return null;
            }
            ok = table.CreateIndex("idx_Tree_"+ stdId.ToString(), "fk asc");
            if (!ok)
            {
                SetErr(table.ErrInfo);
                return null;
            }
            return table;
        }

        /// <summary>
        /// Copies each fixed value into the node table in ValSet order, with flag 0. The Fkey of
        /// each item becomes the fk column. nodeCount is set to the item count whether or not the
        /// insert succeeds.
        /// </summary>
        private bool CreateFixedValData(ESStdTree tree, ref int nodeCount, CLDBCommon.IDBAccessor dba = null)
        {
            try
            {
                BOTable table = CreateLocalTable(tree.Id, dba);
                table.ClearValues();
                int i;
                for (i = 0; i < tree.ValSet.Count; i++)
                {
                    table.SetFldValue("v", tree.ValSet.Item(i).Val, index: i);
                    table.SetFldValue("k", tree.ValSet.Item(i).Key, index: i);
                    table.SetFldValue("fk", tree.ValSet.Item(i).Fkey, index: i);
                    table.SetFldValue("flag", 0, index: i);
                }
                bool ok = table.Add2DB(-1, "", true, -1);
                if (!ok)
                {
                    SetErr(table.ErrInfo);
                }

                nodeCount = tree.ValSet.Count;

                return ok;
            }
            catch (System.Exception ex)
            {
                SetErr("_Execute_fixedVal: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        #region
        /// <summary>
        /// Flattens a multiflds result. Each recordset row is a path of grade values, and each
        /// level becomes a node whose key joins the values down to that level. For a row A, B, C
        /// the nodes are k A, v A, fk empty; then k AB, v B, fk A; then k ABC, v C, fk AB. keyRows
        /// maps each key to its row so that repeated nodes are skipped, and adding a child sets its
        /// parent's flag to 1.
        /// </summary>
        private bool CreateMultiFldsData(ESStdTree tree, ref int nodeCount, string rtId, string kk, CLDBCommon.IDBAccessor dba = null)
        {
            try
            {
                CLDBCommon.IESRecordset rs;
                rs = ExecuteSpec(tree, rtId, kk);
                if ((object)rs == null)
                {
                    return false;
                }
                // The recordset returned by DBHelper.DataDecryptSM4_rs replaces the original
                // before any value is read.
                rs = DBHelper.DataDecryptSM4_rs(rs);
                // The local table is created only after the query has succeeded, so a failed query
                // creates no new table.
                BOTable table = CreateLocalTable(tree.Id, dba);
                if (table == null)
                {
                    return false;
                }

                int gradeCount = tree.GradeFldsCount();
                string[] kParts = new string[gradeCount];
                for (int j = 0; j < gradeCount; j++)
                {
                    kParts[j] = "";
                }
                // i is the index of the last row written, or -1 before the first. The id column
                // stores i + 1, so ids run 1, 2, 3.
                int i = -1;
                string k = "";
                string v = "";
                string fk = "";
                Dictionary<string, int> keyRows = new Dictionary<string, int>();
                while (!rs.eof)
                {
                    for (int j = 0; j < gradeCount; j++)
                    {
                        // Grade j is read by position, so column j must be grade j. GetNodesQry adds the
                        // grade fields to FillManner in the same order.
                        kParts[j] = rs.get_fields(j, "").ToString();//Excel预定适配
                    }

                    for (int j = 0; j < gradeCount; j++)
                    {
                        if (j == 0)
                        {
                            fk = "";
                            k = kParts[j];
                            v = kParts[j];
                        }
                        else
                        {
                            // A deeper level's parent is the key built so far, even when the level
                            // above was skipped. With B empty, the row A, empty, C gives nodes A
                            // and AC, and AC's parent is A.
                            fk = k;
                            k = k + kParts[j];
                            v = kParts[j];
                        }

                        // An empty key, an empty value or a key already present adds no row.
                        if (k != "" && v != "" && !keyRows.ContainsKey(k))
                        {
                            i = i + 1;
                            keyRows.Add(k, i);
                            table.SetFldValue("k", k, index:i);
                            table.SetFldValue("v", v, index:i);
                            table.SetFldValue("fk", fk, index:i);
                            table.SetFldValue("flag", 0, index:i);
                            table.SetFldValue("id", i+1, index: i);//递增id

                            // A skipped level leaves k unchanged, so fk is always either empty or
                            // a key already in keyRows, and every nonempty parent is flagged.
                            if (keyRows.ContainsKey(fk))
                            {
                                table.SetFldValue("flag", 1, index: keyRows[fk]);
                            }
                        }
                    }
                    rs.MoveNext();
                }

                // All rows are inserted in one Add2DB call after the loop.
                bool ok = table.Add2DB(-1, "", true, -1);
                if (!ok)
                {
                    SetErr(table.ErrInfo);
                }
                nodeCount = i;

                return ok;
            }
            catch (System.Exception ex)
            {
                SetErr("ESStdTree._Execute_multiFlds: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }
        #endregion
        /// <summary>
        /// Flattens a keylens result, in which one column holds a hierarchical code whose level
        /// follows from its length. CodeLen lists segment lengths such as "2,2,3", which gives
        /// total lengths 2, 4 and 7. A code of length 4, like 0102, is a level-two node whose
        /// parent is its first two characters, 01; a code of length 3 matches no level and is
        /// skipped.
        /// </summary>
        private bool CreateKeyLenData(ESStdTree tree, ref int nodeCount, string rtId, string kk, CLDBCommon.IDBAccessor dba = null)
        {
            try
            {
                CLDBCommon.IESRecordset rs;
                rs = ExecuteSpec(tree, rtId, kk);
                if ((object)rs == null)
                {
                    return false;
                }
                rs = DBHelper.DataDecryptSM4_rs(rs);

                BOTable table = CreateLocalTable(tree.Id, dba);
                if (table == null)
                {
                    return false;
                }

                // CodeLen is split once, but each entry is parsed again for every row. A
                // non-numeric entry throws and ends in the catch.
                string[] lens = tree.CodeLen.Split(new char[] { ',' });
                string k = "";
                string v = "";
                int lenIdx;
                string id, v_, fk;
                int keylen;
                int keylen_ac;
                int i=-1;
                Dictionary<string, int> keyRows=new Dictionary<string, int>();
                while (!rs.eof)
                {
                    // The recordset can carry columns aliased "k" and "v". When there is no "v"
                    // column, the code and display values are read by the tree's own field names,
                    // which is how GetNodesQry names them for this style.
                    if (rs.TryGetFieldIndex("v") >= 0)
                    {
                        k = rs.get_fields("k", "").ToString();//Excel预定适配
                        v = rs.get_fields("v", "").ToString();
                    }
                    else
                    {
                        k = rs.get_fields(tree.CodeFldName, "").ToString();//Excel预定适配
                        v = rs.get_fields(tree.DispFldName, "").ToString();
                    }

                    // keylen_ac adds up the segment lengths, so the loop finds the level whose
                    // cumulative length equals the code length.
                    keylen = k.Length;
                    keylen_ac = 0;
                    for (lenIdx = 0; lenIdx < lens.Length; lenIdx++)
                    {
                        keylen_ac += int.Parse(lens[lenIdx]);
                        if (keylen == keylen_ac)
                        {
                            id = k;
                            v_ = v;
                            if (lenIdx == 0)
                            {
                                fk = "";
                            }
                            else
                            {
                                // The parent is the code without its last segment. Its length is
                                // keylen minus that segment's length, which equals the previous
                                // cumulative length.
                                fk = k.Substring(0, keylen - int.Parse(lens[lenIdx]));
                            }
                            if (!keyRows.ContainsKey(id))
                            {
                                i = i + 1;
                                keyRows.Add(id, i);
                                table.SetFldValue("k", id, index:i);
                                table.SetFldValue("v", v_, index:i);
                                table.SetFldValue("fk", fk, index:i);
                                table.SetFldValue("flag", 0, index:i);
                                table.SetFldValue("id", i+1, index:i);//递增id

                                // A parent is flagged only if its row was added before this child.
                                // Once it is flagged, its key is dropped from keyRows.
                                if (keyRows.ContainsKey(fk))
                                {
                                    table.SetFldValue("flag", 1, index: keyRows[fk]);
                                    keyRows.Remove(fk);
                                }
                                
                            }
                        }
                    }
                    rs.MoveNext();
                }
                bool ok = table.Add2DB(-1, "", true, -1);
                if (!ok)
                {
                    SetErr(table.ErrInfo);
                }

                nodeCount = i;
                return ok;
            }
            catch (System.Exception ex)
            {
                SetErr("ESStdTree._Execute_keylen: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        /// <summary>
        /// Flattens a selfprop result, in which each row names its own key, display text and parent
        /// key. A child may arrive before its parent, so parent keys not yet seen are kept in
        /// pendingFks and flagged after the loop. For the rows (k 2, fk 1) and then (k 1, fk
        /// empty), key 1 is pending after the first row and gets flag 1 at the end.
        /// </summary>
        private bool CreateSelfPropData(ESStdTree tree, ref int nodeCount, string rtId, string kk, CLDBCommon.IDBAccessor dba = null)
        {
            try
            {
                CLDBCommon.IESRecordset rs;
                rs = ExecuteSpec(tree, rtId, kk);
                if ((object)rs == null)
                {
                    return false;
                }
                rs = DBHelper.DataDecryptSM4_rs(rs);

                BOTable table = CreateLocalTable(tree.Id, dba);
                if (table == null)
                {
                    return false;
                }

                string id = "";
                string v_ = "";
                string fk = "";
                int i=-1;
                Dictionary<string, int> keyRows = new Dictionary<string, int>();
                List<string> pendingFks = new List<string>();
                while (!rs.eof)
                {
                    // For this style GetNodesQry aliases the columns "fk", "k" and "v", so they are read
                    // by those names and not by the tree's field names.
                    id = rs.get_fields("k", "").ToString();//Excel预定适配
                    v_ = rs.get_fields("v", "").ToString();
                    fk = rs.get_fields("fk", "").ToString();
                    // A key that was already added is skipped, so the first row for each key
                    // decides its text and its parent.
                    if (!keyRows.ContainsKey(id))
                    {
                        i = i + 1;
                        keyRows.Add(id, i);
                        table.SetFldValue("k", id, index:i);
                        table.SetFldValue("v", v_, index:i);
                        table.SetFldValue("fk", fk, index:i);
                        table.SetFldValue("flag", 0, index:i);
                        table.SetFldValue("id", i+1, index:i); //递增id

                        if (keyRows.ContainsKey(fk))
                        {
                            table.SetFldValue("flag", 1, index:keyRows[fk]);
                            keyRows.Remove(fk);
                        }
                        else
                        {
                            // An empty fk marks a root and is never queued.
                            if (fk != "" && !pendingFks.Contains(fk))
                            {
                                pendingFks.Add(fk);
                            }
                        }
                    }
                    rs.MoveNext();
                }

                // Parents that appeared after their children are flagged here. Keys that never
                // appear as a node stay unflagged.
                foreach (string s in pendingFks)
                {
                    if (keyRows.ContainsKey(s))
                    {
                        table.SetFldValue("flag", 1, index: keyRows[s]);
                        keyRows.Remove(s);
                    }
                }

                bool ok = table.Add2DB(-1, "", true, -1);
                if (!ok)
                {
                    SetErr(table.ErrInfo);
                }

                nodeCount = i;
                return ok;
            }
            catch (System.Exception ex)
            {
                SetErr("ESStdTree._Execute_self: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        /// <summary>
        /// Loads every tree that matches filter and returns them keyed "K" plus the id. The
        /// conditions come from the filter: class path, non-zero Style, DsType 1 and an id list. In
        /// edit mode it loads the trees others may edit and, when DesignerId is given, loads again
        /// for the designer's own trees. The loop then reads every row MainTable holds after the
        /// last load. Null means an error.
        /// </summary>
        public ESStdTrees GetAll(CESType_FilterDropdown filter,
            bool withDetail=false, bool isEdit =true)
        {
            try
            {
                ESStdTrees result = new ESStdTrees();
                ClearValuesAndFilter();
                if (filter.ClassId != 0)
                {
                    // Path is matched with like against the class id between dots; ClassId 5 gives
                    // %.5.%.
                    MainTable.SetFilter("Path", string.Format("%.{0}.%", filter.ClassId), "like");
                }
                if (filter.NotMultiFlds)
                {
                    MainTable.SetFilter("Style", 0, "<>");
                }
                if (filter.FromDbOnly)
                {
                    MainTable.SetFilter("DsType", 1);//0固定值，1数据表
                }
                if (!string.IsNullOrEmpty(filter.Ids))
                {
                    // Ids is a comma list such as "1,4", which becomes StdId in (1, 4). A
                    // non-numeric entry throws, and the catch returns null.
                    string[] ids = filter.Ids.Split(new char[] { ',' });
                    MainTable.SetFilter("StdId", int.Parse(ids[0]), "in");
                    for (int i = 1; i < ids.Length; i++)
                    {
                        MainTable.AddValue2Filter("StdId", int.Parse(ids[i]));
                    }
                }

                if (isEdit)
                {
                    //本人加载,需要同时取出”其他人可编辑的第三方固定值“，否则会造成打开对话框编辑错误
                    MainTable.SetFilter("OtherCanUpd", 1);
                    // !withDetail is passed as the fourth argument, so asking for details passes
                    // false there.
                    if (!GetList(true, false, "", !withDetail))
                    {
                        return null;
                    }

                    //只允许本人修改
                    if (filter.DesignerId != 0)
                    {
                        // The second load sets OtherCanUpd to 0 and adds a CreUId condition. It
                        // passes true as the second argument, where the first load passed false.
                        MainTable.SetFilter("OtherCanUpd", 0);
                        MainTable.SetFilter("CreUId", filter.DesignerId);
                        if (!GetList(true, true, "", !withDetail))
                        {
                            return null;
                        }
                    }
                }
                else
                {
                    // Outside edit mode no OtherCanUpd or CreUId condition is applied.
                    if (!GetList(true, false, "", !withDetail))
                    {
                        return null;
                    }
                }

                ESStdTree x;
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    x = ReadBO(i);
                    // Each tree is stored under "K" plus its id, for example K12, and is also
                    // given the id itself.
                    result.Add("K" + x.Id.ToString(), x, x.Id);
                }
                return result;
            }
            catch (System.Exception ex)
            {
                SetErr("Error in ESStdListRepo.GetAll: " + ex.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }
        #region Xml imp & exp
        /// <summary>
        /// Imports one tree from an XML element and returns its id. If a tree named name already
        /// exists, its id is returned and nothing is imported; the lookup uses the name argument,
        /// while a new tree takes its Name from the element. Attributes are read by fixed names
        /// with defaults, and flags count as true only for 1. Table-sourced trees resolve their
        /// table and fields by name, and Add saves the result. Failures are raised with ThrowError,
        /// which this method does not catch.
        /// </summary>
        internal int ImportFromXml(System.Xml.XmlElement node, string name)
        {
            ESStdTree tree;
            System.Xml.XmlElement valsNode;
            ESStdClassRepo classRepo;
            // GetOne(name) also clears the set's buffers and filters.
            tree = GetOne(name);
            if (tree != null)
            {
                return tree.Id;
            }
            tree = new ESStdTree();
            tree.Name = Pubfunc.getNodeAttr(node, "Name", "");
            tree.OtherCanDesign = Pubfunc.getNodeAttr(node, "otherCanDesign", 0) == 1;
            tree.BuiltIn = Pubfunc.getNodeAttr(node, "BuiltIn", 0) == 1;
            tree.BuiltInId = Pubfunc.getNodeAttr(node, "BuiltInId", 0);
            tree.Ds.DtName = Pubfunc.getNodeAttr(node, "DTName", "");
            tree.Ds.DsType = Pubfunc.getNodeAttr(node, "dsType", 0);
            tree.Ds.DtFilter = Pubfunc.getNodeAttr(node, "dtFilter", "");
            tree.Ds.UseIsNull = Pubfunc.getNodeAttr(node, "useIsNull", 0) == 1;
            tree.LeafOnly = Pubfunc.getNodeAttr(node, "leafOnly", 0) == 1;
            tree.OrdBy = (CESEnum_TreeOrderBy)Pubfunc.getNodeAttr(node, "ordBy", 0);
            tree.OrdType = (CESEnum_OrdType)Pubfunc.getNodeAttr(node, "OrdType", 0);
            tree.Style = (CESEnum_TreeStyle)Pubfunc.getNodeAttr(node, "style", 0);
            tree.SplitChar = Pubfunc.getNodeAttr(node, "SplitChar", "");
            tree.Distinct = Pubfunc.getNodeAttr(node, "Distinct", 0) == 1;
            tree.SortFlds = Pubfunc.getNodeAttr(node, "SortFlds", "");

            // Fixed values are read from the StdVals child, which may be absent.
            if (tree.Ds.DsType == 0) //固定值
            {
                valsNode = (System.Xml.XmlElement)node.SelectSingleNode("StdVals");
                if (valsNode != null)
                {
                    tree.ValSet.fromXml(valsNode);
                }
            }
            else //物理表
            {
                ESDBTableRepo dbTableRepo = new ESDBTableRepo();
                dbTableRepo.Connect(m_oDba);
                // The data table must exist under DtName, and ThrowError stops the import when it
                // does not. The table's Id becomes DtId.
                ESDBTable dbTable = dbTableRepo.GetOne(tree.Ds.DtName, true, false, false);
                if (dbTable == null)
                {
                    ThrowError(dbTableRepo.ErrInfo);
                }
                tree.Ds.DtId = dbTable.Id;
                string fldName = "";
                ESDBField dbField = null;
                int i;
                System.Xml.XmlElement gradesNode;
                switch (tree.Style)
                {
                    case CESEnum_TreeStyle.multiflds:
                        i = 0;
                        // For multiflds the grade list also lives under StdVals, one child per
                        // grade. Entries whose FldName is not a field of the table are skipped,
                        // and the remaining grades are numbered without gaps: entries X, unknown,
                        // Y give grades 0 and 1.
                        gradesNode = (System.Xml.XmlElement)node.SelectSingleNode("StdVals");
                        foreach (System.Xml.XmlElement xn in gradesNode.ChildNodes)
                        {
                            fldName = Pubfunc.getNodeAttr(xn, "FldName", "");

                            dbField = dbTable.Fields.Item(fldName);
                            if (dbField != null)
                            {
                                tree.AddGradeFld(i, dbField.Id, fldName, (CESEnum_OrdType)Pubfunc.getNodeAttr(xn, "OrdType", 0));
                                i++;
                            }
                        }
                        break;
                    case CESEnum_TreeStyle.keylens:
                        // For keylens and selfprop, a field name that is not found in the table is
                        // kept, but its id is set to 0.
                        tree.CodeLen = Pubfunc.getNodeAttr(node, "codeLen", "");
                        tree.CodeFldName = Pubfunc.getNodeAttr(node, "codeFldName", "");
                        dbField = dbTable.Fields.Item(tree.CodeFldName);
                        tree.CodeFldId = dbField == null ? 0 : dbField.Id;
                        tree.DispFldName = Pubfunc.getNodeAttr(node, "dispFldName", "");
                        dbField = dbTable.Fields.Item(tree.DispFldName);
                        tree.DispFldId = dbField == null ? 0 : dbField.Id;
                        break;
                    case CESEnum_TreeStyle.selfprop:
                        tree.DispFldName = Pubfunc.getNodeAttr(node, "dispFldName", "");
                        dbField = dbTable.Fields.Item(tree.DispFldName);
                        tree.DispFldId = dbField == null ? 0 : dbField.Id;
                        tree.FKeyFldName = Pubfunc.getNodeAttr(node, "FkeyFldName", "");
                        dbField = dbTable.Fields.Item(tree.FKeyFldName);
                        tree.FKeyFldId = dbField == null ? 0 : dbField.Id;
                        tree.KeyFldName = Pubfunc.getNodeAttr(node, "keyFldName", "");
                        dbField = dbTable.Fields.Item(tree.KeyFldName);
                        tree.KeyFldId = dbField == null ? 0 : dbField.Id;
                        break;
                    default:
                        break;
                }
            }

            // A class full name is looked up among the stdTree classes. Without one, ClassId keeps
            // its default.
            tree.ClassFullName = Pubfunc.getNodeAttr(node, "classFullName", "");
            if (!string.IsNullOrEmpty(tree.ClassFullName))
            {
                classRepo = new ESStdClassRepo();
                classRepo.Connect(m_oConnState);
                tree.ClassId = classRepo.GetIdByFullName(tree.ClassFullName, CESEnum_StdType.stdTree);
            }

            // Add assigns the new id to tree, and that id is returned. If Add fails, the set's
            // error info is raised with ThrowError.
            if (!Add(ref tree))
            {
                ThrowError(ErrInfo);
            }
            return tree.Id;
        }
        #endregion
    }
}
