/*
 * Maps a standard list definition (ESStdList) onto one main row and three sub tables, and runs its
 * lifecycle against the database. Init_ declares the layout once from the constructor.
 * SetMainTable_ writes an ESStdList into the inherited table buffers, and GetListFromTable_ reads
 * one back. Add, Update, Delete and RefreshSpec wrap the inherited save calls in a transaction,
 * together with reference bookkeeping through two ESDataRef helpers; Connect and the JoinTrans
 * overloads keep those helpers on the same accessor. Execute and ExecuteGrp build extra WHERE text
 * from conditions and keywords and run the list's stored spec through cRuleAgent. The read and
 * write methods share the table buffers, which is why they start by clearing values or filters.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Xml;

namespace ClESDataWs
{
    /// <summary>
    /// 记录 ESListRepo CRUD，
    /// </summary>
    public class ESStdListRepo : BOSet
    {
        #region init
        /// <summary>
        /// Base for this repository's error codes: not_found is ERR_GROUP + 0 = 36000, and the
        /// other members are literals in the same 36000 range.
        /// </summary>
        private const int ERR_GROUP = 36000;
        //数据定义(表、字段、关系等)
        private enum Error : int
        {
            Undefined = -1,
            not_found = ERR_GROUP + 0, //[xxx]未找到

            /// <summary>
            /// Paired codes: each *_logFunc value is passed to LogAction as the action, and the
            /// matching *_logDesc code is formatted through GetErrMsg with the list name (an empty
            /// string for delete) as its text.
            /// </summary>
            add_logFunc = 36005,
            add_logDesc = 36006,
            upd_logFunc = 36007,
            upd_logDesc = 36008,
            del_logFunc = 36009,
            del_logDesc = 36010,
            /// <summary>
            /// Used by the catch blocks of Add, Update and Delete. Add and Update pass the
            /// exception message and the list name as message arguments; Delete passes only the
            /// message.
            /// </summary>
            add_error = 36012,
            upd_error = 36013,
            del_error = 36014,
        }

        /// <summary>
        /// Declares the field layout that every other method relies on: the main table on
        /// ES_FillStd together with ES_v_StdList, then three sub tables linked by StdId. It runs
        /// once from the constructor, so every name later used with GetFldValue or SetFldValue must
        /// match a declaration here.
        /// </summary>
        protected override void Init_()
        {
            //List
            SetMainTable("ES_FillStd", "ES_v_StdList");
            // StdId ties the main row to each sub table through the AddFk calls below; Add fills
            // it from the system id sequence before anything is written.
            AddFldInMain("StdId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            // StdName together with StdType forms the alternate key declared below, which
            // CheckUnique tests.
            AddFldInMain("StdName", ESDataTypes.esdtString, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100);
            AddFldInMain("StdType", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("BuiltIn", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("BuiltInId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            // DsType, DtId, Filter and UseIsNull are read into x.Ds by GetListFromTable_. Execute
            // checks DsType for the value 1 before passing results through decryption.
            AddFldInMain("DsType", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("DtId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("Filter", ESDataTypes.esdtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            // Expr holds x.ExpSpec, the spec that Execute runs; GrpExpr below holds x.GrpSpec,
            // which ExecuteGrp runs.
            AddFldInMain("Expr", ESDataTypes.esdtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("CreUId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("CreUName", ESDataTypes.esdtString, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50);
            AddFldInMain("CreTime", ESDataTypes.esdtDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUName", ESDataTypes.esdtString, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50);
            AddFldInMain("UpdTime", ESDataTypes.esdtDateTime, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime));
            // OtherCanUpd maps to OtherCanDesign, and GetAll filters on it in edit mode.
            AddFldInMain("OtherCanUpd", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            AddFldInMain("GrpExpr", ESDataTypes.esdtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UseIsNull", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("ClassId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            // From Path onward, the main fields are declared with a trailing true, and
            // SetMainTable_ writes none of them. HasGrp through MouseEnterShowPic are written
            // through the ES_StdList sub table instead, and Path is used only as a filter in
            // GetAll.
            AddFldInMain("Path", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, true);

            // ClassFullName is read into the list object; the XML import uses the same value to
            // resolve ClassId.
            AddFldInMain("ClassFullName", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, true);

            AddFldInMain("HasGrp", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("IsDistinct", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            // DtName becomes x.Ds.DtName, which the keyword search uses as the table prefix for
            // each column.
            AddFldInMain("DtName", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("ShowByFilter", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("NoPage", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("RepeatSel", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("PageSize", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("QryType", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("ThumbShowInGrid", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("MouseEnterShowPic", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true);

            // Alternate key over StdName and StdType; MainTable.CheckUnique in CheckUnique checks
            // it against the values SetMainTable_ wrote.
            MainTable.AddAk("StdName,StdType");

            //StdList, StdFld, StdFilter
            AddSubTable("ES_StdList", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2One);
            // ES_StdList is a one-to-one companion row saved with add_upd. It carries the
            // grouping, distinct, paging and display flags, and SetMainTable_ writes it at row 0
            // next to the main row.
            AddFldInSub("ES_StdList", "StdId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "HasGrp", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "IsDistinct", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "ShowByFilter", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "NoPage", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "UpdTime", ESDataTypes.esdtDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "RepeatSel", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "PageSize", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "QryType", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "ThumbShowInGrid", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdList", "MouseEnterShowPic", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

            // Links the companion row to the main row by StdId; the same AddFk pattern follows for
            // ES_StdFld and ES_RTF_STD.
            AddFk("ES_StdList", "StdId", "StdId");


            // One-to-many rows, one per list column, saved with add_upd. SetMainTable_ writes Num
            // as the 1-based position, so the column order is stored with each save.
            AddSubTable("ES_StdFld", "ES_v_StdFld", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "StdId,Num");
            AddFldInSub("ES_StdFld", "FldId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "StdId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
            // SetMainTable_ writes Op as CESEnum_StdFldOp.sfList for every row, and
            // GetListFromTable_ does not read it back.
            AddFldInSub("ES_StdFld", "Op", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "IsReturn", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "OrdType", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "GrpInList", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "HiddenInList", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "DispName", ESDataTypes.esdtString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "Num", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            // TreeId and TreeFldId attach a tree to a column. On reading, TreeFldId is taken only
            // when TreeId is non-zero.
            AddFldInSub("ES_StdFld", "TreeId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "TreeFldId", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "DispTotal", ESDataTypes.esdtInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_StdFld", "UpdTime", ESDataTypes.esdtDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
            // FldName, BaseType, RealName and TreeName are read on load but not written by
            // SetMainTable_. The keyword search relies on BaseType and RealName.
            AddFldInSub("ES_StdFld", "FldName", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, true, "", true);
            AddFldInSub("ES_StdFld", "BaseType", ESDataTypes.esdtInteger, "", "", 0, false, CESEnum_SysId.none, true, "", true);
            AddFldInSub("ES_StdFld", "RealName", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, true, "", true);
            AddFldInSub("ES_StdFld", "TreeName", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, true, "", true);

            AddFk("ES_StdFld", "StdId", "StdId");

            //报表过滤器，辅助提高性能
            AddSubTable("ES_RTF_STD", "ES_v_RtfStd", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
            // ES_RTF_STD is declared with save action none. RefreshFilterOnRtf writes its
            // FilterSpec, FilterSpecListGrp and Filter columns explicitly through Update2DB, and
            // GetListFromTable_ counts its loaded rows into RefByFldNum.
            AddFldInSub("ES_RTF_STD", "StdId", ESDataTypes.esdtInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_RTF_STD", "RtfId", ESDataTypes.esdtInteger, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_RTF_STD", "Filter", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_RTF_STD", "FilterSpec", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_RTF_STD", "FilterSpecListGrp", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            // RtId is read as text and passed to ValidateAllDesigners_ together with the row's
            // Filter.
            AddFldInSub("ES_RTF_STD", "RtId", ESDataTypes.esdtString, "", "", 0, false, CESEnum_SysId.none, true, "", true);
            AddFldInSub("ES_RTF_STD", "UpdTime", ESDataTypes.esdtDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFk("ES_RTF_STD", "StdId", "StdId");



        }
        #endregion

        #region data convertion
        /// <summary>
        /// Builds an ESStdList from main row rowIndex and the loaded sub rows. It marks the object
        /// ExistsInDB and copies Id and Name into Id_0 and Name_0, which SetMainTable_ passes next
        /// to the current key values on a later save.
        /// </summary>
        private ESStdList GetListFromTable_(int rowIndex=0)
        {
            ESStdList x = new ESStdList();

            x.ExistsInDB = true;
            x.Id = MainTable.GetFldValue<int>("StdId", rowIndex);
            x.Id_0 = x.Id;

            x.Name = MainTable.GetFldValue<string>("StdName", rowIndex);
            x.Name_0 = x.Name;
            // Stored flags are integers. Most become true on any non-zero value, but IsDistinct
            // below becomes true only on exactly 1, so a stored 2 reads as false.
            x.BuiltIn = MainTable.GetFldValue<int>("BuiltIn", rowIndex) != 0;
            x.BuiltInId= MainTable.GetFldValue<int>("BuiltInId", rowIndex);
            x.Ds.DsType = MainTable.GetFldValue<int>("DsType", rowIndex);
            x.Ds.DtId = MainTable.GetFldValue<int>("DtId", rowIndex);
            x.Ds.DtName = MainTable.GetFldValue<string>("DtName", rowIndex);
            x.Ds.DtFilter = MainTable.GetFldValue<string>("Filter", rowIndex);
            x.Ds.UseIsNull = MainTable.GetFldValue<int>("UseIsNull", rowIndex) != 0;
            x.ExpSpec = MainTable.GetFldValue<string>("Expr", rowIndex);
            x.CreUid = MainTable.GetFldValue<int>("CreUId", rowIndex);
            x.CreUName = MainTable.GetFldValue<string>("CreUName", rowIndex);
            x.CreTime = MainTable.GetFldValue<DateTime>("CreTime", rowIndex);
            x.UpdUid = MainTable.GetFldValue<int>("UpdUId", rowIndex);
            x.UpdUName = MainTable.GetFldValue<string>("UpdUName", rowIndex);
            x.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", rowIndex);
            x.OtherCanDesign = MainTable.GetFldValue<int>("OtherCanUpd", rowIndex) != 0;
            x.Distinct = MainTable.GetFldValue<int>("IsDistinct", rowIndex) == 1;

            x.GrpSpec = MainTable.GetFldValue<string>("GrpExpr", rowIndex);
            // HasGrp is cast straight to CESEnum_ListGrpType and can be changed again after the
            // field loop.
            x.GrpType = (CESEnum_ListGrpType)MainTable.GetFldValue<int>("HasGrp", rowIndex);
            x.ClassId = MainTable.GetFldValue<int>("ClassId", rowIndex);
            x.ClassFullName = MainTable.GetFldValue<string>("ClassFullName", rowIndex);
            x.ShowByFilter = MainTable.GetFldValue<int>("ShowByFilter", rowIndex) != 0;

            x.NoPage = MainTable.GetFldValue<int>("NoPage", rowIndex) != 0;
            x.RepeatSel = MainTable.GetFldValue<int>("RepeatSel", rowIndex) != 0;
            x.PageSize = MainTable.GetFldValue<int>("PageSize", rowIndex);
            x.QryType = (CESEnum_StdListQryType)MainTable.GetFldValue<int>("QryType", rowIndex);

            x.ThumbShowInGrid = MainTable.GetFldValue<int>("ThumbShowInGrid", rowIndex) != 0;
            x.MouseEnterShowPic = MainTable.GetFldValue<int>("MouseEnterShowPic", rowIndex) != 0;

            BOTable bt = null;
            //lists
            bt = SubTable("ES_RTF_STD");
            // RefByFldNum takes the whole row count of the loaded ES_RTF_STD buffer.
            x.RefByFldNum = bt.RecordNum;

            bt = SubTable("ES_StdFld");
            CESType_ListFld fld = null;
            bool hasTree = false;
            // Field rows for several lists can be in the buffer at once (GetAll loads many), so
            // only rows whose StdId equals this list's Id are added, in buffer order.
            for (int i = 0; i < bt.RecordNum; i++)
            {
                if (bt.GetFldValue<int>("StdId", i) != x.Id)
                {
                    continue;
                }

                fld = new CESType_ListFld();
                fld.FldId = bt.GetFldValue<int>("FldId", i);
                fld.IsReturnText = bt.GetFldValue<int>("IsReturn", i) != 0;
                fld.OrdType = (CESEnum_OrdType)bt.GetFldValue<int>("OrdType", i);
                fld.IsGrp = bt.GetFldValue<int>("GrpInList", i)!=0;
                fld.Hidden = bt.GetFldValue<int>("HiddenInList", i) != 0;
                fld.DispName = bt.GetFldValue<string>("DispName", i);
                fld.TreeId = bt.GetFldValue<int>("TreeId", i);
                // TreeFldId is forced to 0 when no tree is attached; for example, TreeId 0 with a
                // stored TreeFldId of 12 yields 0.
                fld.TreeFldId = fld.TreeId == 0 ? 0 : bt.GetFldValue<int>("TreeFldId", i);
                fld.DispTotal = bt.GetFldValue<int>("DispTotal", i)!=0;
                fld.FldName = bt.GetFldValue<string>("FldName", i);
                fld.BaseType = bt.GetFldValue<int>("BaseType", i);
                fld.RealName = bt.GetFldValue<string>("RealName", i);
                fld.TreeName = bt.GetFldValue<string>("TreeName", i);

                if (fld.TreeId != 0)
                {
                    hasTree = true;
                }
                x.AddListFld(fld);
            }
            // A stored GrpOther holds only if at least one added field has a tree. For example,
            // HasGrp stored as GrpOther with all TreeId values 0 comes back as GrpNone.
            if (!hasTree && x.GrpType == CESEnum_ListGrpType.GrpOther)
            {
                //0非任何分组（与存储值不同时）
                x.GrpType = CESEnum_ListGrpType.GrpNone;
            }
            return x;
        }

        /// <summary>
        /// Writes x into row 0 of the main and ES_StdList tables and one ES_StdFld row per list
        /// field. ClearValues runs first so no rows from an earlier load or save remain. The
        /// inherited Add, Update or CheckUnique then work on these buffers.
        /// </summary>
        private void SetMainTable_(ESStdList x)
        {
            ClearValues();
            int rowIndex = 0;
            // StdId and StdName are written with their _0 values as a second value; StdType passes
            // the same value in both places.
            MainTable.SetFldValue("StdId", x.Id, x.Id_0, rowIndex);
            MainTable.SetFldValue("StdName", x.Name, x.Name_0, rowIndex);
            MainTable.SetFldValue("StdType", x.StdType, x.StdType, rowIndex);
            MainTable.SetFldValue("DsType", x.Ds.DsType, rowIndex);
            MainTable.SetFldValue("DtId", x.Ds.DtId, rowIndex);
            MainTable.SetFldValue("Filter", x.Ds.DtFilter, rowIndex);
            MainTable.SetFldValue("Expr", x.ExpSpec, rowIndex);
            MainTable.SetFldValue("CreUId", x.CreUid, rowIndex);
            MainTable.SetFldValue("CreUName", x.CreUName, rowIndex);
            MainTable.SetFldValue("CreTime", x.CreTime, rowIndex);
            MainTable.SetFldValue("UpdUId", x.UpdUid, rowIndex);
            MainTable.SetFldValue("UpdUName", x.UpdUName, rowIndex);
            MainTable.SetFldValue("UpdTime", x.UpdTime, rowIndex);
            MainTable.SetFldValue("OtherCanUpd", x.OtherCanDesign ? 1 : 0, rowIndex);
            MainTable.SetFldValue("GrpExpr", x.GrpSpec, rowIndex);
            MainTable.SetFldValue("UseIsNull", x.Ds.UseIsNull ? 1 : 0, rowIndex);
            MainTable.SetFldValue("ClassId", x.ClassId, rowIndex);

            
            BOTable bt = null;
            //list sub
            bt = SubTable("ES_StdList");
            bt.SetFldValue("StdId", x.Id, x.Id_0, rowIndex);
            // GrpType and QryType are passed as enum values, while booleans are converted to 1 or
            // 0 for the integer columns.
            bt.SetFldValue("HasGrp", x.GrpType, rowIndex);
            bt.SetFldValue("IsDistinct", x.Distinct ? 1 : 0, rowIndex);
            bt.SetFldValue("ShowByFilter", x.ShowByFilter ? 1 : 0, rowIndex);
            bt.SetFldValue("NoPage", x.NoPage ? 1 : 0, rowIndex);
            bt.SetFldValue("RepeatSel", x.RepeatSel ? 1 : 0, rowIndex);
            bt.SetFldValue("PageSize", x.PageSize, rowIndex);
            bt.SetFldValue("QryType", x.QryType, rowIndex);
            bt.SetFldValue("ThumbShowInGrid", x.ThumbShowInGrid ? 1 : 0, rowIndex);
            bt.SetFldValue("MouseEnterShowPic", x.MouseEnterShowPic ? 1 : 0, rowIndex);
            //subs
            bt = SubTable("ES_StdFld");
            CESType_ListFld fld = null;
            // The row index follows the field's list position and Num is that position plus one,
            // so three fields get rows 0, 1, 2 with Num 1, 2, 3.
            for (int i = 0; i < x.CountListFld; i++)
            {
                rowIndex = i;
                fld = x.ListFld(i);
                bt.SetFldValue("FldId", fld.FldId, rowIndex);
                // StdId comes from x.Id, so Add must assign the new id before calling this method.
                bt.SetFldValue("StdId", x.Id, rowIndex);
                bt.SetFldValue("Op", CESEnum_StdFldOp.sfList, rowIndex);
                bt.SetFldValue("IsReturn", fld.IsReturnText ? 1 : 0, rowIndex);
                bt.SetFldValue("OrdType", fld.OrdType, rowIndex);
                bt.SetFldValue("GrpInList", fld.IsGrp ? 1 : 0, rowIndex);
                bt.SetFldValue("HiddenInList", fld.Hidden ? 1 : 0, rowIndex);
                bt.SetFldValue("DispName", fld.DispName, rowIndex);

                bt.SetFldValue("Num", i + 1, rowIndex);
                bt.SetFldValue("TreeId", fld.TreeId, rowIndex);
                bt.SetFldValue("TreeFldId", fld.TreeFldId, rowIndex);
                bt.SetFldValue("DispTotal", fld.DispTotal?1:0, rowIndex);
            }

        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Both reference helpers must run on this repository's accessor so their writes fall in
        /// the same transaction. mRefRepo receives the related RTTs, RTFs, data tables and data
        /// fields through SetDataRef, while mStdFilterRepo is called with only the reference type
        /// and id.
        /// </summary>
        ESDataRef mStdFilterRepo = new ESDataRef();
        ESDataRef mRefRepo = new ESDataRef();
        /// <summary>
        /// XmlResolver is null, so LoadXml in cvtCondXmlToWhere resolves no external entities. The
        /// instance is reused and reloaded on each call.
        /// </summary>
        System.Xml.XmlDocument xDoc = new System.Xml.XmlDocument() { XmlResolver = null };

        /// <summary>
        /// Declares the table layout once; a Connect or JoinTrans call then supplies the accessor
        /// that the database methods use.
        /// </summary>
        public ESStdListRepo()
        {
            Init_();
        }

        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey="")
        {
            // Connects the base first and then joins both helpers to the resulting m_oDba, so
            // their reference writes share its transaction.
            base.Connect(st, otherDB,localDbKey);

            mStdFilterRepo.JoinTrans(m_oDba);
            mRefRepo.JoinTrans(m_oDba);
        }
        public void JoinTrans(IDBAccessor dba)
        {
            // The base join sets m_oDba, which both helpers are then joined to.
            base.JoinTrans(dba);

            mStdFilterRepo.JoinTrans(m_oDba);
            mRefRepo.JoinTrans(m_oDba);
        }
        public void JoinTrans(BaseDBOperator x)
        {
            // For a BaseDBOperator, the helpers are joined to the operator itself rather than to
            // m_oDba.
            base.JoinTrans(x);

            mStdFilterRepo.JoinTrans(x);
            mRefRepo.JoinTrans(x);
        }

        /// <summary>
        /// 1、list操作
        /// 2、pgfld操作
        /// </summary>
        public bool Add(ref ESStdList x)
        {
            // Creates a list. Order matters: validation and RefreshDesigner_ run before
            // SetMainTable_, so the specs and hmf references are current, and the new id is drawn
            // before SetMainTable_ because every sub row copies x.Id.
            bool bNewTrans = false;
            try
            {
                x.ValidateAllDesigners_(m_oConnState);
                // The id comes from the SysIdStdId sequence and is drawn before the transaction
                // begins.
                int id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdId);
                x.Id = id;
                x.RefreshDesigner_(m_oConnState); //确保RT、DT、DataFld等引用可以直接获取
                SetMainTable_(x);
                // bNewTrans is passed to CommitTrans and to EndTrans in finally, so every exit
                // path reaches EndTrans, including early false returns and exceptions.
                BeginTrans(ref bNewTrans); //开始事务处理

                //保存基本信息, Save to main table and sub tables
                if (!Add(false, "", true))
                {
                    // The base save failed; its error stays set, and finally calls EndTrans
                    // without a commit having been made.
                    return false;
                }
                //insert, update, delete - UserTables, RtFill, Dti, RtRc
                if (!mRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(), x.hmf.RelaRtts, x.hmf.RelaRtfs, x.hmf.RelaDataTables, x.hmf.RelaDataFields))
                {
                    // The reference write is part of the same transaction; copying
                    // mRefRepo.ErrInfo makes its failure visible through this repository's
                    // ErrInfo.
                    SetErr(mRefRepo.ErrInfo);
                    return false;
                }

                // The commit result decides both the refresh from the database and the log entry;
                // EndTrans still follows in finally.
                bool bRet = CommitTrans(ref bNewTrans); //PrxCmmTrans
                if (bRet)
                {
                    x.RefreshByDB_();
                }
                if (bRet)
                {
                    LogAction((int)Error.add_logFunc, GetErrMsg((int)Error.add_logDesc, x.Name));
                }
                return bRet;
            }
            catch (Exception ex)
            {
                // Exceptions from validation, id allocation or the saves become add_error, with
                // the message and the list name, and the method returns false instead of
                // rethrowing.
                SetErr((int)Error.add_error, CESEnum_ErrType.errOther, new string[] { ex.Message, x.Name });
                return false;
            }
            finally
            {
                EndTrans(bNewTrans);
            }
        }


        /// <summary>
        /// Builds a simple query rule from x, returns its generated SQL spec and hands back the
        /// rule's relation in rela. With id2Code the query is forced to DISTINCT and only group
        /// fields become output columns; otherwise every list field is output. An extFilter is
        /// appended in parentheses after the list's own filter, joined by the message text of code
        /// 6306. For example, filter A and extFilter B give A, that text, then (B).
        /// </summary>
        private string RefreshOneSpec_(ESStdList x, ref ESType_RuleRelation rela, bool id2Code = false, string rtId = "", string extFilter = "", string replaceDtName = "", string replaceFldNames = "")
        {
            cRuleQry ruleSpec = new cRuleQry();
            if (!string.IsNullOrEmpty(rtId))
            {
                ruleSpec.RtId = rtId;
            }
            ruleSpec.RuleName = x.Name;
            ruleSpec.RuleType = Enum_RuleType.eRuleQrySimple;

            ruleSpec.FilterCond = x.Ds.DtFilter;
            if (!string.IsNullOrEmpty(extFilter))
            {
                if (!string.IsNullOrEmpty(ruleSpec.FilterCond))
                {
                    ruleSpec.FilterCond += " " + GetErrMsg(6306) + " ";
                }
                ruleSpec.FilterCond += "(" + extFilter + ")";
            }
            ruleSpec.Dts = x.Ds.DtName;
            ruleSpec.UseIsNull = x.Ds.UseIsNull;
            // DISTINCT applies if either id2Code or x.Distinct is set.
            ruleSpec.IsDistinct = id2Code||x.Distinct;
            ruleSpec.FillManner.Clear();

            CESType_ListFld fld = null;
            for (int i = 0; i < x.CountListFld; i++)
            {
                fld = x.ListFld(i);
                // Each column keeps its list position i as its index even when fields are skipped
                // in id2Code mode. For example, group fields at positions 0 and 3 are added with
                // indices 0 and 3. Each column is qualified as DtName.FldName and typed as string.
                if ((!id2Code) || fld.IsGrp)
                {
                    ruleSpec.FillManner.Add(fld.FldId, fld.DispName, x.Ds.DtName + "." + fld.FldName,
                        Enum_RuleFillOp.esFillOpSetVal, fld.OrdType, i, false, CESEnum_BaseType.esBaseTypeString);
                }
            }
            string spec = string.Empty;

            spec = ruleSpec.GetSpec_(m_oConnState, replaceDtName, replaceFldNames);
            // rela is set to the rule's relation, and the rule's related tables, fields, RTTs and
            // RTFs are then merged into it as comma-separated lists.
            rela = ruleSpec.Rela;
            Pubfunc.f_appItemToList(ruleSpec.Rela.RelaDataTables, ref rela.RelaDataTables, ",", false);
            Pubfunc.f_appItemToList(ruleSpec.Rela.RelaDataFields, ref rela.RelaDataFields, ",", false);
            Pubfunc.f_appItemToList(ruleSpec.Rela.RelaRtts, ref rela.RelaRtts, ",", false);
            Pubfunc.f_appItemToList(ruleSpec.Rela.RelaRtfs, ref rela.RelaRtfs, ",", false);

            return spec;
        }

        /// <summary>
        /// Saves changes to an existing list with the same validate, refresh, write, save order as
        /// Add, keeping the existing id. The per-report filters in ES_RTF_STD are rebuilt only when
        /// validation changed ExpSpec. Both reference helpers are then refreshed before the commit.
        /// </summary>
        public bool Update(ref ESStdList x)
        {
            bool bNewTrans = false;
            try
            {
                // specBk holds the spec from before revalidation. For example, a changed field
                // list that alters ExpSpec triggers RefreshFilterOnRtf, while an unchanged spec
                // skips it.
                string specBk = x.ExpSpec;
                x.ValidateAllDesigners_(m_oConnState);

                x.RefreshDesigner_(m_oConnState); //确保RT、DT、DataFld等引用可以直接获取

                SetMainTable_(x);
                BeginTrans(ref bNewTrans); //开始事务处理

                if (!Update(false))
                {
                    return false;
                }

                //可能更新
                if (x.ExpSpec != specBk)
                {
                    // This runs inside the open transaction, so a failure returns false before the
                    // commit is reached.
                    if (!RefreshFilterOnRtf(x))
                    {
                        return false;
                    }
                }

                //更新Ref
                if (!mRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(), x.hmf.RelaRtts, x.hmf.RelaRtfs, x.hmf.RelaDataTables, x.hmf.RelaDataFields))
                {
                    SetErr(mRefRepo.ErrInfo);
                    return false;
                }


                //报表填报要素
                if (!mStdFilterRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
                {
                    // The filter references are refreshed with only the type and id, after the
                    // main references have succeeded.
                    SetErr(mStdFilterRepo.ErrInfo);
                    return false;
                }

                bool bRet = CommitTrans(ref bNewTrans); //调用PrxCmmTrans
                if (bRet)
                {
                    x.RefreshByDB_();
                }
                if (bRet)
                {
                    LogAction((int)Error.upd_logFunc, GetErrMsg((int)Error.upd_logDesc, x.Name));
                }
                return bRet;
            }
            catch (Exception ex)
            {
                // Exceptions become upd_error, with the message and the list name passed as
                // separate arguments.
                SetErr((int)Error.upd_error, CESEnum_ErrType.errOther, ex.Message, x.Name);
                return false;
            }
            finally
            {
                EndTrans(bNewTrans);
            }
        }
        /// <summary>
        /// Recomputes the stored specs of ES_RTF_STD rows that reference this list, optionally only
        /// for the comma-separated rtIds and optionally renaming table and field names in each
        /// Filter first. Rows with an empty Filter get empty specs. Every other row revalidates x
        /// against its RtId and Filter and stores the resulting ExpSpec and GrpSpec. The method
        /// opens no transaction of its own, and x keeps whatever the last validation set.
        /// </summary>
        internal bool RefreshFilterOnRtf(ESStdList x, string rtIds = "", string replaceDtName = "", string replaceFldNames = "")
        {
            try
            {
                //更新报表过滤条件的最终设计信息
                BOTable tb = SubTable("ES_RTF_STD");
                // Clearing values and filters drops rows from an earlier load before the buffer is
                // restricted to this list's id.
                tb.ClearValuesAndFilter();
                tb.SetFilter("StdId", x.Id);
                if (!string.IsNullOrEmpty(rtIds))
                {
                    //只更新相应报表的Filter
                    string[] arr = rtIds.Split(',');
                    // An rtIds value of "5,8" becomes RtfId in (5, 8): the first id opens the in
                    // filter and the rest are added. A non-numeric entry throws, and the catch
                    // reports it.
                    tb.SetFilter("RtfId", int.Parse(arr[0]), "in");
                    for (int i = 1; i < arr.Length; i++)
                    {
                        tb.AddValue2Filter("RtfId", int.Parse(arr[i]));
                    }
                }
                if (!tb.GetList())
                {
                    SetErr(tb.ErrInfo);
                    return false;
                }

                // Rejoins mRefRepo to the current accessor before the per-row SetDataRef calls.
                mRefRepo.JoinTrans(m_oDba);
                string spec = "", grpSpec = "";
                string rtId = "";
                string filter = "";
                int rtfId = 0;

                //Ds不同时替换
                string bkDt = x.Ds.DtName;
                for (int i = 0; i < tb.RecordNum; i++)
                {
                    x.Ds.DtName = bkDt; //每循环开始时确保数据表恢复

                    rtId = tb.GetFldText("RtId", i);
                    filter = tb.GetFldText("Filter", i);
                    // RtfId is read as an int because it keys the references recorded for this
                    // row.
                    rtfId = tb.GetFldValue<int>("RtfId", i);
                    if (string.IsNullOrEmpty(filter))
                    {
                        spec = "";
                        grpSpec = "";
                    }
                    else
                    {
                        //替换Filter的表名、字段名
                        if (!string.IsNullOrEmpty(replaceDtName)||
                            !string.IsNullOrEmpty(replaceFldNames))
                        {
                            // The renamed Filter is written back to the row, which is why Filter
                            // is among the columns that Update2DB writes below.
                            filter = RulePubFunc.ReplaceNameInExpr(filter, replaceDtName, replaceFldNames);
                            tb.SetFldValue("Filter", filter, i);
                        }
                        x.ValidateAllDesigners_(m_oConnState, rtId, filter, replaceDtName, replaceFldNames);
                        spec = x.ExpSpec;
                        grpSpec = x.GrpSpec;
                        // References are stored under eRefInStdFilter with the row's RtfId as the
                        // extra key, so each report filter keeps its own reference set.
                        mRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInStdFilter, x.Id.ToString(), x.hmf.RelaRtts, x.hmf.RelaRtfs, x.hmf.RelaDataTables, x.hmf.RelaDataFields, rtfId.ToString());
                    }
                    tb.SetFldValue("FilterSpec", spec, i);
                    tb.SetFldValue("FilterSpecListGrp", grpSpec, i);
                    
                }

                // The column list passed here names the three columns changed above.
                if (!tb.Update2DB(-1, "", "FilterSpec,FilterSpecListGrp,Filter"))
                {
                    SetErr(tb.ErrInfo);
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Any exception becomes a custom error carrying the message, and the method
                // returns false.
                SetErr(String.Format("Error in StdList.RefreshFilterOnRtf: {0}", ex.Message), CESEnum_ErrType.Customed);
                return false;
            }
        }

        public bool Delete(int id)
        {
            // Deletes the list selected by its StdId through the inherited Delete. It then clears
            // its eRefInFillStd and eRefInStdFilter references by calling SetDataRef with empty
            // related lists, all inside one transaction.
            bool bNewTrans = false;
            try
            {
                // ClearFilter drops filters left by earlier calls, so only the given id is
                // matched.
                ClearFilter();
                MainTable.SetFilter("StdId", id);

                BeginTrans(ref bNewTrans); //开始事务处理
                if (!Delete(true,false,true))
                {
                    return false;
                }
                // Empty strings for all four related lists make SetDataRef store no references for
                // this id.
                if (!mRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, id.ToString(), "", "", "", ""))
                {
                    SetErr(mRefRepo.ErrInfo);
                    return false;
                }
                if (!mRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInStdFilter, id.ToString(), "", "", "", ""))
                {
                    SetErr(mRefRepo.ErrInfo);
                    return false;
                }

                bool bRet = CommitTrans(ref bNewTrans);
                if (bRet)
                {
                    // The log entry carries no list name, because only the id is known here.
                    LogAction((int)Error.del_logFunc, GetErrMsg((int)Error.del_logDesc, ""));
                }
                
                return true;
            }
            catch (Exception ex)
            {
                SetErr((int)Error.del_error, CESEnum_ErrType.errOther, ex.Message);
                return false;
            }
            finally
            {
                EndTrans(bNewTrans);
            }
        }
        /// <summary>
        /// 读程序中对象
        /// </summary>
        public ESStdList GetOne(int id)
        {
            // Loads by StdId and converts row 0. null means either a failed read, with the base
            // error set, or no matching row.
            ESStdList ret = null;
            ClearValuesAndFilter();
            MainTable.SetFilter("StdId", id);
            if (!GetOne(false, ""))
            {
                return null;
            }
            // A successful read with zero rows counts as not found and returns null without
            // setting an error.
            if (MainTable.RecordNum == 0)
            {
                return null;
            }
            ret = GetListFromTable_();
            return ret;
        }
        public ESStdList GetOne(string name)
        {
            // Works like the id lookup but filters on StdName. The alternate key also includes
            // StdType, so several rows can match, and only row 0 is converted.
            ESStdList ret = null;
            ClearValuesAndFilter();
            MainTable.SetFilter("StdName", name);
            if (!GetOne(false, ""))
            {
                return null;
            }
            if (MainTable.RecordNum == 0)
            {
                return null;
            }
            ret = GetListFromTable_();
            return ret;
        }

        public IESRecordset Execute(ESStdList x, ref int totalRowCount, int pageSize = 0, int pageNo = 1, CESType_DataFilterCond grpCond = null, CESType_DataFilterCond dataFilter = null, string keyword = "", string sortFld = "", CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByNone, string rtId = "", string kk = "", string localDbKey="")
        {
            // Runs the list's ExpSpec through cRuleAgent.ApplySimple with paging and returns the
            // recordset, or null with the error set. Extra WHERE text joins up to three
            // parenthesised parts with and: the group condition, the data filter and the keyword
            // filter. For example, grpCond and keyword both set give (g) and (k). totalRowCount
            // receives the total from ApplySimple.
            try
            {
                string extFilter = "";
                if (grpCond != null)
                {
                    extFilter = cvtCondToWhere(grpCond);
                }
                string condFilter;
                if (dataFilter != null)
                {
                    condFilter = cvtCondToWhere(dataFilter);
                    if (!string.IsNullOrEmpty(condFilter))
                    {
                        if (!string.IsNullOrEmpty(extFilter))
                        {
                            extFilter += " and ";
                        }
                        extFilter += condFilter;
                    }
                }
                string keywordFilter;
                if (!string.IsNullOrEmpty(keyword))
                {
                    keywordFilter = cvtKeywordToFilter(x, keyword);
                    if (!string.IsNullOrEmpty(keywordFilter))
                    {
                        if (!string.IsNullOrEmpty(extFilter))
                        {
                            extFilter += " and ";
                        }
                        extFilter += keywordFilter;
                    }
                }

                string orderBy = "";
                if (!string.IsNullOrEmpty(sortFld))
                {
                    // sortFld is bracketed for the DBMS, and desc is appended only for
                    // eOrderByDesc; any other order type leaves the SQL default ascending order.
                    orderBy = SqlHelper.AddSquareBrackets(sortFld, st.dbmsType);
                    if (ordType == CESEnum_OrdType.eOrderByDesc)
                    {
                        orderBy += " desc ";
                    }
                }
                else if(x.ExpSpec.ToLower().Contains(" distinct ") && pageSize!=0 && !x.ExpSpec.ToLower().Contains(" order by "))
                {
                    // With no sortFld, a paged DISTINCT spec without ORDER BY is ordered by the
                    // first bracketed name after the first " as ". For example, "select distinct
                    // t.[A] as [Name], ..." gives orderBy "[name]", taken from the lowercased
                    // copy. Without both brackets orderBy stays empty; with no " as ", IndexOf
                    // returns -1, Substring throws and the catch reports it.
                    int startPos = x.ExpSpec.ToLower().IndexOf(" as ", 0, x.ExpSpec.Length);
                    string subStr = x.ExpSpec.ToLower().Substring(startPos, x.ExpSpec.Length - startPos);
                    int subStrPosLeft = subStr.IndexOf('[');
                    int subStrPosRight = subStr.IndexOf(']');
                    if (subStrPosLeft != -1 && subStrPosRight != -1)
                    {
                        orderBy = subStr.Substring(subStrPosLeft, subStrPosRight - subStrPosLeft + 1);
                    }
                }

                IESRecordset rs = null;
                cRuleAgent aeRule = new cRuleAgent();
                // A new rule agent is connected for each call, using this repository's connection
                // state and the given localDbKey.
                aeRule.Connect(m_oConnState, "", localDbKey);
                rs = aeRule.ApplySimple(x.ExpSpec, ref totalRowCount, pageSize, pageNo, extFilter, orderBy, rtId, kk,true);
                if (rs == null)
                {
                    SetErr(aeRule.ErrInfo);
                    return null;
                }

                //区分内外网
                if (x.Ds.DsType == 1)
                {
                    // Only results with DsType 1 pass through DBHelper.DataDecryptSM4_rs; ExpSpec
                    // results with any other DsType are returned as read.
                    rs = DBHelper.DataDecryptSM4_rs(rs);
                }

                return rs;
            }
            catch (Exception ex)
            {
                SetErr(String.Format("Error in StdList.Execute: {0}", ex.Message), CESEnum_ErrType.Customed);
                return null;
            }
        }

        /// <summary>
        /// Turns a search keyword into a WHERE fragment over the list's searchable columns. A
        /// leading = switches from LIKE to equality, and a fully double-quoted keyword stays one
        /// phrase. Otherwise each space-separated word becomes a condition: with LIKE all words
        /// must match (joined by and), with = any word may match (joined by or). For example, "ab
        /// cd" gives ((... like %ab%) and (... like %cd%)).
        /// </summary>
        private string cvtKeywordToFilter(ESStdList x, string keyword)
        {
            if (string.IsNullOrEmpty(keyword))
            {
                return "";
            }
            string ret = "";

            string kk = keyword;
            bool isLike = true;
            if (kk.StartsWith("="))
            {
                isLike = false;
                kk = kk.Substring(1);
            }
            // Surrounding % are trimmed so the wrapping below does not double them; %ab% becomes
            // ab.
            if (isLike) kk = kk.Trim('%');

            bool hasDblQuoto = false;
            if (kk.StartsWith("\"") && kk.EndsWith("\""))
            {
                hasDblQuoto = true;
                kk = kk.Trim('"');
            }
            // A keyword that is empty after trimming quotes and spaces yields "", so Execute adds
            // no keyword filter.
            kk = kk.Trim();
            if (string.IsNullOrEmpty(kk))
            {
                return "";
            }
            // The split is on single spaces, so runs of spaces produce empty entries, which the
            // loop skips.
            string[] arr = kk.Split(' ');
            if (hasDblQuoto || arr.Length == 1)
            {
                if (isLike)
                {
                    // The % or = marker is put back onto the term because cvtKkStrToWhere reads
                    // the mode from the string again; =42 stays an equality search.
                    kk = "%" + kk + "%";
                }
                else
                {
                    kk = "=" + kk;
                }
                ret = cvtKkStrToWhere(x, kk);
            }
            else
            {
                //多格式匹配
                string temp;
                for (int i = 0; i < arr.Length; i++)
                {
                    temp = arr[i].Trim();
                    if (string.IsNullOrEmpty(temp)) continue;
                    if (isLike)
                    {
                        temp = "%" + temp + "%";
                    }
                    else
                    {
                        temp = "=" + temp;
                    }
                    if (isLike)
                    {
                        // Each word's fragment is already parenthesised, and the whole group is
                        // wrapped once more after the loop.
                        Pubfunc.f_appItemToList(cvtKkStrToWhere(x, temp), ref ret, " and ");
                    }
                    else
                    {
                        Pubfunc.f_appItemToList(cvtKkStrToWhere(x, temp), ref ret, " or ");
                    }
                }
                if (!string.IsNullOrEmpty(ret))
                {
                    ret = "(" + ret + ")";
                }
            }

            return ret;
        }

        /// <summary>
        /// Builds an OR of comparisons between one search term and each searchable list column. The
        /// term is bound as a parameter, and SqlHelper.MakeSql expands it. Hidden, link and picture
        /// columns are skipped. Date columns take part only when the term parses as a date, numeric
        /// columns only when it is numeric, and both then compare with = on the converted value.
        /// </summary>
        private string cvtKkStrToWhere(ESStdList x, string kky)
        {
            if (string.IsNullOrEmpty(kky))
            {
                return "";
            }
            bool isLike = true;
            if (kky.StartsWith("="))
            {
                isLike = false;
                kky = kky.Substring(1);
            }
            // A backslash before = or before another backslash escapes it. \=5 does not start with
            // =, so it stays a LIKE search, and the backslash is removed, leaving =5 as literal
            // text.
            if (kky.StartsWith("\\=") || kky.StartsWith("\\\\"))
            {
                kky = kky.Substring(1);
            }
            string kk = kky;
            // kk, without %, drives the date and number checks and their typed parameters, while
            // kky keeps the wildcards for text comparisons.
            if (isLike) kk = kk.Trim('%');

            bool forDate = Pubfunc.IsDate(kk);
            bool forNum = Pubfunc.IsNumeric(kk);

            cESParams m_oParams = new cESParams();//运算关系所需要的县城安全参数表， 对应Sql脚本中的@参数值，为表的字段或变量赋值
            // The table name is bracketed once for the current dbmsType and prefixed to each
            // column's bracketed RealName.
            string dtFullNameInSpec = SqlHelper.AddSquareBrackets(x.Ds.DtName, st.dbmsType);
            string leftOpd = "";
            CESType_ListFld fld = null;
            string cond = "";
            string cond_0 = "";
            int condIndex = 0;
            for (int i = 0; i < x.CountListFld; i++)
            {
                fld = x.ListFld(i);
                CESEnum_BaseType fieldType = (CESEnum_BaseType)fld.BaseType;

                //掉过隐藏字段和指针、图片字段
                if (fld.Hidden ||
                    fieldType == CESEnum_BaseType.esBaseTypeLink ||
                    fieldType == CESEnum_BaseType.esBaseTypePic)
                {
                    continue;
                }
                //夹带域名的日期先掉过
                if (fieldType == CESEnum_BaseType.esBaseTypeDate && !forDate)
                {
                    continue;
                }
                if (fieldType == CESEnum_BaseType.esBaseTypeNum && !forNum)
                {
                    continue;
                }
                // Placeholders are numbered only for columns that pass the checks, so they run
                // <@COND_1>, <@COND_2> and so on without gaps, each with its own parameter entry.
                condIndex += 1;
                cond_0 = "<@COND_" + condIndex + ">";
                fld = x.ListFld(i);
                leftOpd = dtFullNameInSpec + "." + SqlHelper.AddSquareBrackets(fld.RealName, st.dbmsType);
                //属性过滤
                if (!String.IsNullOrEmpty(cond))
                {
                    cond += " or ";
                }
                if (fieldType == CESEnum_BaseType.esBaseTypeDate && forDate)
                {
                    cond += string.Format("{0} = {1}", leftOpd, cond_0);
                    DBHelper.SetCol(ref m_oParams, cond_0, kk, ESDataTypes.esdtDateTime);
                }
                else if (fieldType == CESEnum_BaseType.esBaseTypeNum && forNum)
                {
                    cond += string.Format("{0} = {1}", leftOpd, cond_0);
                    DBHelper.SetCol(ref m_oParams, cond_0, kk, ESDataTypes.esdtDOUBLE);
                }
                else
                {
                    // Text columns use like or = with kky, so for %ab% each text column is
                    // compared with a parameter holding %ab%.
                    cond += string.Format("{0} {1} {2}", leftOpd, isLike ? "like" : "=", cond_0);
                    DBHelper.SetCol(ref m_oParams, cond_0, kky);
                }

            }
            // If no column was eligible the result is "", so the caller adds nothing for this
            // term.
            if (!string.IsNullOrEmpty(cond))
            {
                cond = "(" + SqlHelper.MakeSql(cond, m_oParams, m_oConnState.dbmsType, "", false, false) + ")";
            }
            return cond;

        }

        /// <summary>
        /// Converts a structured filter into a parenthesised WHERE fragment. Each item is rendered
        /// by SqlHelper.Cond2WhereExpr, wrapped in its own bracket strings and joined to the next
        /// item by its Logic, which defaults to and. For example, item A with Logic or followed by
        /// item B gives (A or B); the last item's Logic is not used.
        /// </summary>
        private string cvtCondToWhere(CESType_DataFilterCond grpCond)
        {
            //当前时间
            DateTime now = DateTime.Now;
            DateTime tmToday = DateTime.Today;
            // GetSysDate fills today and now through the accessor, replacing the local clock
            // values taken just above, before they are used for date conditions.
            DBHelper.GetSysDate(m_oDba, ref tmToday, ref now);

            int index = 0;
            int count = grpCond.CondList.Count;
            //可能需要参数
            cESParams m_oParams = new cESParams();
            string condItem = "";
            string cond_1 = "";
            foreach (CESType_DataFilterCondItem item in grpCond.CondList)
            {
                if (string.IsNullOrEmpty(item.Logic))
                {
                    // The default is written back into the item itself, so the caller's condition
                    // object is changed.
                    item.Logic = "and";
                }
                //过滤条件只有or
                string opLook = " or ";
                // All items add to the same parameter set, so MakeSql can expand every placeholder
                // in one pass at the end.
                cond_1 = SqlHelper.Cond2WhereExpr(item, ref m_oParams,
                    opLook, tmToday, st.dbmsType);
                condItem += item.LeftBracket;
                condItem += cond_1;
                condItem += item.RightBracket;
                // No connector follows the last item; index counts items to detect it.
                if (index != count - 1)
                {
                    condItem += " " + (item.Logic == "" ? "and" : item.Logic) + " ";
                }
                index++;
            }

            // An empty list, or items that render to nothing, return "" without calling MakeSql.
            if (string.IsNullOrEmpty(condItem))
            {
                return "";
            }
            condItem = "(" + SqlHelper.MakeSql(condItem, m_oParams, m_oConnState.dbmsType, "", false, false) + ")";
            return condItem;
        }

        /// <summary>
        /// Converts an XML condition tree into a parenthesised WHERE fragment. The root's op
        /// attribute picks the connector passed to each child: and gives or, anything else gives
        /// and. Each child element is rendered by x.GetXmlCondSql into a shared parameter set,
        /// which MakeSql expands at the end. An empty condXml returns "".
        /// </summary>
        private string cvtCondXmlToWhere(ESStdList x, string condXml)
        {
            if (string.IsNullOrEmpty(condXml))
            {
                return "";
            }
            // LoadXml replaces the previous content of the reused document; malformed XML throws
            // XmlException to the caller.
            xDoc.LoadXml(condXml);
            XmlElement eFactor = xDoc.DocumentElement;

            string rootOpd = eFactor.GetAttribute("op");
            string fltOp = rootOpd == "and" ? " or " : " and ";

            //返回的条件
            cESParams m_oParams = new cESParams();//运算关系所需要的县城安全参数表， 对应Sql脚本中的@参数值，为表的字段或变量赋值
            string cond = "";

            string item = "";

            //当前时间
            DateTime now = DateTime.Now;
            DateTime tmToday = DateTime.Today;
            // Today and now come from the accessor, as in cvtCondToWhere.
            DBHelper.GetSysDate(m_oDba, ref tmToday, ref now);

            //xml condition to where
            XmlElement root = xDoc.DocumentElement;
            foreach (XmlElement eCon in root.ChildNodes)
            {
                item = x.GetXmlCondSql(eCon, ref m_oParams, fltOp, tmToday,st.dbmsType);

                if (string.IsNullOrEmpty(cond))
                {
                    cond += rootOpd;
                }
                cond += item;
            }
            cond = "(" + SqlHelper.MakeSql(cond, m_oParams, m_oConnState.dbmsType, "", false, false) + ")";
            return cond;
        }

        public IESRecordset ExecuteGrp(ESStdList x, int pageSize = 0, int pageNo = 1, CESType_DataFilterCond grpCond = null, string orderBy = "", string rtId = "", string kk = "")
        {
            // Runs the list's GrpSpec rather than ExpSpec, with only the group condition as extra
            // filter and the caller's orderBy passed through unchanged. It connects with the base
            // m_sLocalDbKey instead of a parameter and uses the ApplySimple overload that returns
            // no total row count. Unlike Execute, it passes every result through DataDecryptSM4_rs
            // regardless of DsType.
            try
            {
                string extFilter = "";
                if (grpCond != null)
                {
                    extFilter = cvtCondToWhere(grpCond);
                }

                IESRecordset rs = null;
                cRuleAgent aeRule = new cRuleAgent();
                aeRule.Connect(m_oConnState, "", m_sLocalDbKey);
                rs = aeRule.ApplySimple(x.GrpSpec, pageSize, pageNo, extFilter, orderBy, rtId, kk, (ESRtTables)null, true);
                if (rs == null)
                {
                    SetErr(aeRule.ErrInfo);
                    return null;
                }

                //区分内外网
                rs = DBHelper.DataDecryptSM4_rs(rs);

                return rs;
            }
            catch (Exception ex)
            {
                SetErr(String.Format("Error in StdList.ExecuteGrp: {0}", ex.Message), CESEnum_ErrType.Customed);
                return null;
            }
        }

        public bool CheckUnique(ESStdList x, ref string msg)
        {
            // Writes x into the buffers, clearing earlier values, and tests row 0 against the
            // StdName,StdType alternate key; on failure msg receives the table's description. The
            // buffers still hold x afterwards.
            SetMainTable_(x);
            bool ret = MainTable.CheckUnique(0);
            if (!ret)
            {
                msg = MainTable.ErrDescription;
            }
            return ret;
        }

        public bool RefreshSpec(ESStdList x, IDBAccessor dba = null, string replaceDtName = "", string replaceFldNames = "")
        {
            // Revalidates x, optionally with table and field renames, saves only Filter, Expr and
            // GrpExpr of its main row and refreshes the eRefInFillStd filter references, all
            // inside a transaction. Passing dba first joins this repository and both helpers to
            // it. Failures are passed to ThrowError and reported through the catch, so the method
            // returns false.
            bool bNewTrans = false;
            try
            {
                if (dba != null)
                {
                    JoinTrans(dba);
                }
                x.ValidateAllDesigners_(m_oConnState, "", "", replaceDtName, replaceFldNames);
                
                // Only main table values are cleared here; StdId is passed both as value and as
                // old value.
                MainTable.ClearValues();
                MainTable.SetFldValue("StdId", x.Id, x.Id, 0);
                MainTable.SetFldValue("Filter", x.Ds.DtFilter, 0);
                MainTable.SetFldValue("Expr", x.ExpSpec, 0);
                MainTable.SetFldValue("GrpExpr", x.GrpSpec, 0);
                 
                // The transaction starts only after validation, so an exception during validation
                // leaves no transaction opened by this call.
                BeginTrans(ref bNewTrans); //开始事务处理
                //Update主表
                if (!MainTable.Update2DB(-1, "", "Filter,Expr,GrpExpr"))
                {
                    ThrowError(MainTable.ErrInfo);
                }
                //报表填报要素
                if (!mStdFilterRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
                {
                    ThrowError(mStdFilterRepo.ErrInfo);
                }

                bool ret = CommitTrans(ref bNewTrans);

                return ret;
            }
            catch (Exception ex)
            {
                SetErr(String.Format("Error in StdList.RefreshSpec: {0}", ex.Message), CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(bNewTrans);
            }
        }

        /// <summary>
        /// for combobox
        /// </summary>
        public ESStdLists GetAll(CESType_FilterDropdown filter, bool withDetail= false,  bool isEdit = true)
        {
            try
            {
                // Loads lists for a dropdown, optionally limited by a Path pattern for a class and
                // by a comma-separated id set. In edit mode it loads lists with OtherCanUpd 1.
                // When DesignerId is set, it runs a second GetList, with its second flag true, for
                // that designer's lists with OtherCanUpd 0. Outside edit mode it loads every list
                // that matches. Each loaded main row is converted and keyed by name and id.
                ESStdLists lists = new ESStdLists();
                ESStdList l = null;
                ClearValuesAndFilter();

                if (filter.ClassId != 0)
                {
                    // ClassId 7 gives the pattern %.7.%, which matches any Path containing .7.; a
                    // ClassId of 0 adds no class filter.
                    MainTable.SetFilter("Path", string.Format("%.{0}.%", filter.ClassId), "like");
                }
                if (!string.IsNullOrEmpty(filter.Ids))
                {
                    // Ids of "3,9" become StdId in (3, 9); a non-numeric entry throws, and the
                    // catch returns null.
                    string[] subIds = filter.Ids.Split(',');

                    MainTable.SetFilter("StdId", int.Parse(subIds[0]), "in");
                    for (int i = 1; i < subIds.Length; i++)
                    {
                        MainTable.AddValue2Filter("StdId", int.Parse(subIds[i]));
                    }
                }
                if (!isEdit)
                {
                    if (false == GetList(true, false, "", !withDetail))
                    {
                        return null;
                    }
                }
                else
                {
                    MainTable.SetFilter("OtherCanUpd", 1);

                    if (false == GetList(true, false, "", !withDetail))
                    {
                        return null;
                    }
                        
                    if (filter.DesignerId != 0)
                    {
                        // The filters are changed in place before the second load, so the id and
                        // class filters set above still apply.
                        MainTable.SetFilter("OtherCanUpd", 0);
                        MainTable.SetFilter("CreUId", filter.DesignerId);
                        bool getDetail = !withDetail;
                        if (false == GetList(true, true, "", getDetail))
                        {
                            return null;
                        }
                    }
                }

                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    // GetListFromTable_ matches field rows by StdId, which keeps each list's
                    // columns separate when many lists are loaded together.
                    l = this.GetListFromTable_(i);
                    lists.Add(l.Name, l, l.Id);
                }


                return lists;
            }
            catch (Exception ex)
            {
                SetErr(String.Format("Error in ESStdListRepo.GetAll: {0}", ex.Message), CESEnum_ErrType.Customed);
                return null;
            }
        }


        /// <summary>
        /// 导入插件(Excel设计器)
        /// </summary>
        /// <param name="xe">
        /// 包含要导入的ESList节点
        /// </param>
        /// <param name="lName">列表在本地的名称，为空时会强制依据外部ESList名称搜索，未找到时采用其当前名称。
        ///                     为非空字符串时会强制采用该名称搜索，未找到时系统固定名称。
        /// </param>
        internal int f_impStdListFromXml(System.Xml.XmlElement xe, string lName , ref ESStdList lst)
        {
            // If a list named lName already exists it is returned as is, and xe is not read; only
            // otherwise is a new list built from the XML.
            var existLst = GetOne(lName);
            if (existLst != null)
            {
                lst = existLst;
                return existLst.Id;
            }

            lst = new ESStdList();

            // The new list takes its name from the XML Name attribute, not from lName.
            lst.Name= Pubfunc.getNodeAttr(xe, "Name", "");

            // Flags are true only for the value 1; any other value, or a missing attribute with
            // its default 0, gives false.
            lst.OtherCanDesign = Pubfunc.getNodeAttr(xe, "otherCanDesign", 0) == 1;
            lst.BuiltIn = Pubfunc.getNodeAttr(xe, "BuiltIn", 0) == 1;
            lst.BuiltInId = Pubfunc.getNodeAttr(xe, "BuiltInId", 0);
            lst.Ds.DtName = Pubfunc.getNodeAttr(xe, "DTName", "");
            lst.Ds.DsType = Pubfunc.getNodeAttr(xe, "dsType", 0);
            lst.Ds.DtFilter= Pubfunc.getNodeAttr(xe, "dtFilter", "");
            lst.Ds.UseIsNull = Pubfunc.getNodeAttr(xe, "useIsNull", 0) == 1;
            lst.Distinct = Pubfunc.getNodeAttr(xe, "Distinct", 0) == 1;
            lst.GrpType = (CESEnum_ListGrpType)Pubfunc.getNodeAttr(xe, "hasGrp", 0);
            lst.ShowByFilter = Pubfunc.getNodeAttr(xe, "showByFilter", 0) == 1;
            lst.NoPage = Pubfunc.getNodeAttr(xe, "NoPage", 0) == 1;
            lst.RepeatSel = Pubfunc.getNodeAttr(xe, "RepeatSel", 0) == 1;
            lst.PageSize = Pubfunc.getNodeAttr(xe, "PageSize", 0);
            lst.QryType = (CESEnum_StdListQryType)Pubfunc.getNodeAttr(xe, "QryType", 0);
            lst.ThumbShowInGrid = Pubfunc.getNodeAttr(xe, "ThumbShowInGrid", 0) == 1;
            lst.MouseEnterShowPic = Pubfunc.getNodeAttr(xe, "MouseEnterShowPic", 0) == 1;

            var dtRepo = new ESDBTableRepo();
            dtRepo.Connect(m_oDba);
            // The data table is looked up by DTName. If it is not found, its repository's error
            // goes to ThrowError; otherwise its Fields supply the column ids below.
            var dt = dtRepo.GetOne(lst.Ds.DtName);
            if (dt == null)
            {
                ThrowError(dtRepo.ErrInfo);
            }
            lst.Ds.DtId = dt.Id;
            lst.ClassFullName = Pubfunc.getNodeAttr(xe, "classFullName", "");
            // ClassId is resolved only when classFullName is given; otherwise it keeps the
            // ESStdList default.
            if (!string.IsNullOrEmpty(lst.ClassFullName))
            {
                ESStdClassRepo repo = new ESStdClassRepo();
                repo.Connect(m_oConnState);
                lst.ClassId = repo.GetIdByFullName(lst.ClassFullName, CESEnum_StdType.stdList);
            }

            CESType_ListFld fld = null;
            // ListFlds holds one child element per list column.
            XmlElement xeFlds = (XmlElement)xe.SelectSingleNode("ListFlds");
            string fldName = "";
            ESDBField dtFld = null;
            foreach (XmlElement xeFld in xeFlds.ChildNodes)
            {
                fld = new CESType_ListFld();
                fldName = Pubfunc.getNodeAttr(xeFld, "FldName", "");
                fld.FldName = fldName;
                fld.DispName = Pubfunc.getNodeAttr(xeFld, "dispName", "");
                fld.Hidden = Pubfunc.getNodeAttr(xeFld, "Hidden", 0) == 1;
                fld.IsGrp  = Pubfunc.getNodeAttr(xeFld, "isGrp", 0) == 1;
                fld.IsReturnText = Pubfunc.getNodeAttr(xeFld, "isReturnText", 0) == 1;
                fld.OrdType = (CESEnum_OrdType)Pubfunc.getNodeAttr(xeFld, "OrdType", 0);

                // Columns are matched to the data table by FldName, and a name that is not found
                // gives FldId 0. Such a column is dropped at the end of the loop, after any tree
                // it names has already been imported.
                dtFld = dt.Fields.Item(fldName);
                fld.FldId = dtFld == null ? 0 : dtFld.Id;

                fld.DispTotal = Pubfunc.getNodeAttr(xeFld, "dispTotal", 0) == 1;

                fld.TreeName = Pubfunc.getNodeAttr(xeFld, "TreeName", "");
                if (!string.IsNullOrEmpty(fld.TreeName))
                {
                    // The tree definition is read from the column element's last child and
                    // imported by ESStdTreeRepo under TreeName; TreeFldId is copied from the XML
                    // as given.
                    var xeTree = (XmlElement)xeFld.LastChild;
                    ESStdTreeRepo treeRepo = new ESStdTreeRepo();
                    treeRepo.Connect(m_oConnState);
                    fld.TreeId = treeRepo.ImportFromXml(xeTree, fld.TreeName);
                    fld.TreeFldId = Pubfunc.getNodeAttr(xeFld, "TreeFldId", 0);
                }
                if (fld.FldId != 0)
                {
                    lst.AddListFld(fld);
                }
            }

            // Saves through Add, which draws the id, validates and writes references in a
            // transaction; a failure goes to ThrowError with this repository's error.
            if (!Add(ref lst))
            {
                ThrowError(this.ErrInfo);
            }

            // lst.Id holds the id that Add drew from the system sequence.
            return lst.Id;
        }

        #endregion

    }
}
