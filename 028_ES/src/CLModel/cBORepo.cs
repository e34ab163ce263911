/*
 * Maps business objects (cBO) to the ES_BO main table and its ACL, ACL-department,
 * design-permission and user-view sub tables, and copies values between those table buffers and
 * cBO, cBOAci and cBODesignAci objects. Init_ declares the columns, keys and links; the _GetBO
 * methods turn loaded rows into objects; the _SetBO methods write objects into row buffers that
 * the public methods then save inside a transaction. The table buffers are shared state, so each
 * public query or save method first resets them with ClearValues or ClearValuesAndFilter, then
 * sets filters or values, then loads or saves. New ObjId and AuthId values are reserved through
 * DBHelper.GetSysId before any row that needs them is written.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;

namespace CLModel
{
    #region 类

    /// <summary>
    /// Extends BOSet and works only through the main and sub table buffers that Init_ declares. One
    /// instance's buffers hold only the most recent load or save, so results must be read out
    /// before the next public call resets them.
    /// </summary>
    public class cBORepo : BOSet
    {

        #region 对象的生成与释放

        /// <summary>
        /// Declares the whole table layout at construction, so every query and save method can
        /// assume the main table and all sub tables already exist.
        /// </summary>
        public cBORepo()
        {
            Init_();
        }

        #endregion


        #region 表
        
        protected override void Init_()
        {
            // ES_BO is the table that is saved and ES_v_BO is the view that is read; the remaining
            // four arguments are left empty.
            SetMainTable("ES_BO", "ES_v_BO", "", "", "", "");

            // ObjId is the only main column given true in this position. Every sub table links
            // back to it through AddFk, and _SetBO0 and UpdateOrder write it together with an old
            // value so the row being saved can be matched.
            AddFldInMain("ObjId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInMain("ClassId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("ObjName", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);

            AddFldInMain("ObjType", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("OpType", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // ObjNo is the second half of the ObjType/ObjNo key pair declared below; _SetBO0 falls
            // back to the ObjId when a cBO has no number.
            AddFldInMain("ObjNo", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("CreUId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("CreUName", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("CreTime", ESDataTypes.ftTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUName", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            AddFldInMain("UpdTime", ESDataTypes.ftTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("BoOrdNum", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // LogoImgData is handled through its source rather than its value: _GetBO0 reads it
            // with GetFldSource into LogoPath, and _SetBO0 writes an empty value with LogoPath
            // passed in the source argument.
            AddFldInMain("LogoImgData", ESDataTypes.ftBinary, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "LogoImgData");

            // These columns carry true in the eighth position. _GetBO0 reads several of them
            // (ClassName, FullName, Path, RtId, IfCheckOut, CheckoutByName) and GetList sorts on
            // OrdPath, OrdNum and TmpOrdNum, but _SetBO0 writes none of them.
            AddFldInMain("ClassName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("FullName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("Level", ESDataTypes.ftLong, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("OrdNum", ESDataTypes.ftLong, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("OrdPath", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("Path", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("RtId", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("IfCheckOut", ESDataTypes.ftLong, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("TmpOrdNum", ESDataTypes.ftLong, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("CheckoutByName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);

            // Registers two column pairs: ObjType with ObjName, and ObjType with ObjNo.
            // GetDesigners_ finds an object by the first pair, so a name is looked up within one
            // object type.
            MainTable.AddAk("ObjType,ObjName", 0);
            MainTable.AddAk("ObjType,ObjNo", 0);

            #region 权限表
            
            // ES_Acl holds one row per grant, keyed by AuthId and tied to an object by ObjId. A
            // grant names either a user or a role, and AuthBy separates the two: CopyAuth filters
            // on AuthBy 1 for user grants and AuthBy 0 for role grants.
            AddSubTable("ES_Acl", "ES_v_Acl");
            AddFldInSub("ES_Acl", "AuthId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_Acl", "ObjId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "AuthBy", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "UserId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "RoleId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "DeptScope", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // DeptIds is also kept as text on the grant row. CopyAuth reads this column, while
            // _GetBO_Acl rebuilds the list from the ES_AclDept rows instead.
            AddFldInSub("ES_Acl", "DeptIds", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
            AddFldInSub("ES_Acl", "R", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "Export", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "ExportList", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "C", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "U", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "D", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // ReadScope through ExpJoinCond, together with Lock through BatchUpd, are only read
            // back into a grant when the object type is objRt; see _GetBO_Acl.
            AddFldInSub("ES_Acl", "ReadScope", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "PartInProc", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "FillBySub", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "FillBySuper", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "SelfUpd", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "Prt", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "SaveLocal", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "FillFlds", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
            AddFldInSub("ES_Acl", "HiddenFlds", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
            AddFldInSub("ES_Acl", "ByFlds", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            AddFldInSub("ES_Acl", "ExpDesc", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "ExpSpec", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "ExpDts", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1000);
            AddFldInSub("ES_Acl", "ExpJoinCond", ESDataTypes.ftString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000);
            AddFldInSub("ES_Acl", "Lock", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "Unlock", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "InitData", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "DeleteDetails", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "InitPic", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "CreateWord", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "CanWatchWfProc", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "RelaDoc", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "batchUpd", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_Acl", "UpdTime", ESDataTypes.ftTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // RoleName, UserName and AccState carry the same true flag as the main table's
            // read-only columns; they are read into cBOAci but no save method writes them.
            AddFldInSub("ES_Acl", "RoleName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_Acl", "UserName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_Acl", "AccState", ESDataTypes.ftLong, "", "", 0, false, CESEnum_SysId.none, true);
            // Deleting a main row cascades to its ES_Acl rows through ObjId.
            AddFk("ES_Acl", "ObjId", "ObjId", Enum_DelAction.cascade, Enum_DelAction.none);

            // ES_AclDept holds one row per grant and department; AuthId and DeptId are both
            // flagged as key columns, so the same department can appear once per grant. ObjId is
            // repeated here so the rows can cascade with the object.
            AddSubTable("ES_AclDept", "ES_v_AclDept");
            AddFldInSub("ES_AclDept", "AuthId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_AclDept", "DeptId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_AclDept", "ObjId", ESDataTypes.ftLong);
            AddFldInSub("ES_AclDept", "UpdTime", ESDataTypes.ftTime);
            AddFldInSub("ES_AclDept", "DeptName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFk("ES_AclDept", "ObjId", "ObjId", Enum_DelAction.cascade, Enum_DelAction.none);

            #endregion


            #region 报表设计权限
            
            // ES_DesignAcl holds one row per designer and object, keyed by the UserId/ObjId pair,
            // with four permission flags.
            AddSubTable("ES_DesignAcl", "ES_v_DesignAcl");
            AddFldInSub("ES_DesignAcl", "UserId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_DesignAcl", "ObjId", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_DesignAcl", "Dgn", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_DesignAcl", "Qry", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_DesignAcl", "Rewrite", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_DesignAcl", "Map", ESDataTypes.ftLong, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInSub("ES_DesignAcl", "UserName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInSub("ES_DesignAcl", "UpdTime", ESDataTypes.ftTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFk("ES_DesignAcl", "ObjId", "ObjId", Enum_DelAction.cascade, Enum_DelAction.none);

            #endregion


            // ES_v_BOAclUser is a view registered with Enum_SaveAction.none and no delete action,
            // so it is only read. GetAll filters it by UserId to limit the object list to objects
            // visible to that user.
            AddSubTable("ES_v_BOAclUser", "", "", "", false, Enum_SaveAction.none);
            AddFldInSub("ES_v_BOAclUser", "ObjId", ESDataTypes.ftLong);
            AddFldInSub("ES_v_BOAclUser", "UserId", ESDataTypes.ftLong);
            AddFldInSub("ES_v_BOAclUser", "D", ESDataTypes.ftLong);
            AddFldInSub("ES_v_BOAclUser", "CreateWord", ESDataTypes.ftLong);
            AddFk("ES_v_BOAclUser", "ObjId", "ObjId", Enum_DelAction.none, Enum_DelAction.none);

        }

        /// <summary>
        /// Declares a chain of sub tables under the table named by fatherName: ES_MbFunc links to
        /// the parent through the pks/fks column lists, ES_MbList and ES_MbScenario link to
        /// ES_MbFunc, ES_MbPage to ES_MbScenario, ES_MbRange to ES_MbPage, and ES_MbRangeItem to
        /// ES_MbRange. Every link cascades on delete, so removing a parent row removes the whole
        /// branch below it.
        /// </summary>
        protected void _Init_MbTables(string fatherName, string pks, string fks)
        {
            #region 界面表
            
            // ES_MbFunc is the only table in this chain registered with true in the fifth
            // argument; the others pass false.
            AddSubTable("ES_MbFunc", "", "", "", true, Enum_SaveAction.none);
            AddFldInSub("ES_MbFunc", "FuncId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_MbFunc", "LinkType", ESDataTypes.ftLong);
            AddFldInSub("ES_MbFunc", "LinkId", ESDataTypes.ftString, "", "", 20);
            AddFldInSub("ES_MbFunc", "FuncName", ESDataTypes.ftString, "", "", 50, false, CESEnum_SysId.none, false, "", true, "", true);
            AddFldInSub("ES_MbFunc", "ListId", ESDataTypes.ftLong);
            AddFldInSub("ES_MbFunc", "UpdTime", ESDataTypes.ftTime);
            AddFldInSub("ES_MbFunc", "Enable", ESDataTypes.ftLong);
            // This five-argument AddFk names the parent table first. That is how the chain below
            // hangs off ES_MbFunc and the tables beneath it, instead of off the main table as the
            // four-argument calls in Init_ do.
            AddFk(fatherName, "ES_MbFunc", pks, fks, Enum_DelAction.cascade, Enum_DelAction.none);

            AddSubTable("ES_MbList", "", "", "", false, Enum_SaveAction.none);
            AddFldInSub("ES_MbList", "ListId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_MbList", "ApplyTo", ESDataTypes.ftLong);
            AddFldInSub("ES_MbList", "UpdTime", ESDataTypes.ftTime);
            // ES_MbList is linked from ES_MbFunc by ListId, so a function row refers to one list
            // and the list's items hang off that list.
            AddFk("ES_MbFunc", "ES_MbList", "ListId", "ListId", Enum_DelAction.cascade, Enum_DelAction.none);

            AddSubTable("ES_MbListItem", "", "", "", false, Enum_SaveAction.none);
            AddFldInSub("ES_MbListItem", "ListItemId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_MbListItem", "ListId", ESDataTypes.ftLong);
            AddFldInSub("ES_MbListItem", "UpdTime", ESDataTypes.ftTime);
            AddFk("ES_MbList", "ES_MbListItem", "ListId", "ListId", Enum_DelAction.cascade, Enum_DelAction.none);

            AddSubTable("ES_MbScenario", "", "", "", false, Enum_SaveAction.none);
            AddFldInSub("ES_MbScenario", "ScenarioId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_MbScenario", "FuncId", ESDataTypes.ftLong);
            AddFldInSub("ES_MbScenario", "UpdTime", ESDataTypes.ftTime);
            AddFk("ES_MbFunc", "ES_MbScenario", "FuncId", "FuncId", Enum_DelAction.cascade, Enum_DelAction.none);

            AddSubTable("ES_MbPage", "", "", "", false, Enum_SaveAction.none);
            AddFldInSub("ES_MbPage", "PageId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_MbPage", "ScenarioId", ESDataTypes.ftLong);
            AddFldInSub("ES_MbPage", "PageTitile", ESDataTypes.ftString, "", "", 50);
            AddFldInSub("ES_MbPage", "UpdTime", ESDataTypes.ftTime);
            AddFk("ES_MbScenario", "ES_MbPage", "ScenarioId", "ScenarioId", Enum_DelAction.cascade, Enum_DelAction.none);

            AddSubTable("ES_MbRange", "", "", "", false, Enum_SaveAction.none);
            AddFldInSub("ES_MbRange", "RangeId", ESDataTypes.ftString, "", "", 20, true);
            AddFldInSub("ES_MbRange", "PageId", ESDataTypes.ftLong);
            AddFldInSub("ES_MbRange", "RangeTitle", ESDataTypes.ftString, "", "", 50);
            AddFldInSub("ES_MbRange", "UpdTime", ESDataTypes.ftTime);
            AddFk("ES_MbPage", "ES_MbRange", "PageId", "PageId", Enum_DelAction.cascade, Enum_DelAction.none);

            AddSubTable("ES_MbRangeItem", "", "", "", false, Enum_SaveAction.none);
            AddFldInSub("ES_MbRangeItem", "ItemId", ESDataTypes.ftLong, "", "", 0, true);
            AddFldInSub("ES_MbRangeItem", "RangeId", ESDataTypes.ftLong);
            AddFldInSub("ES_MbRangeItem", "RtfId", ESDataTypes.ftLong);
            AddFldInSub("ES_MbRangeItem", "Title", ESDataTypes.ftString, "", "", 20);
            AddFldInSub("ES_MbRangeItem", "UpdTime", ESDataTypes.ftTime);
            AddFk("ES_MbRange", "ES_MbRangeItem", "RangeId", "RangeId", Enum_DelAction.cascade, Enum_DelAction.none);

            #endregion
            
        }
        #endregion    
        

        #region 填充cBO

        /// <summary>
        /// Copies row index of the main table into x without touching the database. It marks x as
        /// loaded and keeps the loaded ObjId and Name in ObjId_0 and Name_0, which _SetBO0 passes
        /// as old values on save. With withAcl or withDesignAcl it also reads the matching
        /// ES_Acl/ES_AclDept or ES_DesignAcl rows, which must already be loaded into the sub
        /// tables.
        /// </summary>
        protected void _GetBO0(ref cBO x, int index = 0, bool withAcl = false, bool withDesignAcl = false)
        {
            // _SetBO0 relies on this flag: a loaded object keeps its stored CreTime on save, while
            // a new one is stamped with the current time.
            x.ExistsInDB = true;
            x.ObjId = MainTable.GetFldValue<int>("ObjId", index);
            x.ObjId_0 = x.ObjId;
            x.ClassId = MainTable.GetFldValue<int>("ClassId", index);
            x.Name = MainTable.GetFldValue<string>("ObjName", index);
            x.Name_0 = x.Name;
            // Stored integers are cast straight to the enums with no range check.
            x.ObjType = (CESEnum_objType)MainTable.GetFldValue<int>("ObjType", index);
            x.OpType = (CESEnum_opType)MainTable.GetFldValue<int>("OpType", index);
            x.No = MainTable.GetFldValue<string>("ObjNo", index);
            // checkoutRowNoSn keeps the loaded number and is passed as the old value of ObjNo on save.
            x.checkoutRowNoSn = x.No;
            x.CreUid = MainTable.GetFldValue<int>("CreUId", index);
            x.CreUName = MainTable.GetFldValue<string>("CreUName", index);
            x.CreTime = MainTable.GetFldValue<DateTime>("CreTime", index);
            x.UpdUid = MainTable.GetFldValue<int>("UpdUId", index);
            x.UpdUName = MainTable.GetFldValue<string>("UpdUName", index);
            x.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", index);
            x.ClassName = MainTable.GetFldValue<string>("ClassName", index);
            x.ClassPath = MainTable.GetFldValue<string>("Path", index);
            x.ClassFullName = MainTable.GetFldValue<string>("FullName", index);
            // IfCheckOut is stored as a number; any nonzero value counts as checked out.
            x.CheckOut = MainTable.GetFldValue<int>("IfCheckOut", index) != 0;
            x.CheckoutByName = MainTable.GetFldValue<string>("CheckoutByName", index);
            x.RtId = MainTable.GetFldValue<string>("RtId", index);
            x.BoOrdNum = MainTable.GetFldValue<int>("BoOrdNum", index);
            // The logo is taken from the field's source, not its value. When the source text is
            // empty, LogoPath keeps whatever x already held.
            string str = MainTable.GetFldSource("LogoImgData", index).ToString();
            if (!string.IsNullOrEmpty(str))
            {
                x.LogoPath = str;
            }

            // ObjType has already been set above, which _GetBO_Acl needs to decide which
            // permission columns to read.
            if (withAcl)
            {
                _GetBO_Acl(ref x);
            }
            if (withDesignAcl)
            {
                _GetBO_DesignAcl(ref x);
            }
        }

        /// <summary>
        /// Fills x.Acl from every loaded ES_Acl row whose ObjId matches. With objId left at 0 the
        /// match is against x.ObjId. Because it scans the whole sub table, it also works after a
        /// list load that brought in grant rows for many objects.
        /// </summary>
        protected void _GetBO_Acl(ref cBO x, int objId = 0)
        {
            BOTable ta = SubTable("ES_Acl");
            BOTable tad = SubTable("ES_AclDept");
            cBOAci aci = null;
            int i;
            string s = "";
            string s1 = "";
            int tmpId = objId;

            if (tmpId == 0)
            {
                tmpId = x.ObjId;
            }

            // A linear scan over all grant rows; rows for other objects are skipped.
            for (i = 0; i < ta.RecordNum; i++)
            {
                if (ta.GetFldValue<int>("ObjId", i) == tmpId)
                {
                    aci = new cBOAci();
                    aci.AuthId = ta.GetFldValue<int>("AuthId", i);
                    aci.AuthBy = ta.GetFldValue<int>("AuthBy", i);
                    aci.UserId = ta.GetFldValue<int>("UserId", i);
                    aci.UserName = ta.GetFldValue<string>("UserName", i);
                    aci.AccState = (CESEnum_UserState)ta.GetFldValue<int>("AccState", i);
                    aci.RoleId = ta.GetFldValue<int>("RoleId", i);
                    aci.RoleName = ta.GetFldValue<string>("RoleName", i);
                    aci.DeptScope = ta.GetFldValue<int>("DeptScope", i);
                    
                    // DeptScope 1 means the grant is limited to listed departments. The list comes
                    // from the ES_AclDept rows sharing this AuthId, not from the DeptIds column of
                    // the grant row. For example, two ES_AclDept rows with DeptId 3 and 5 for
                    // AuthId 7 give DeptIds holding 3 then 5, with the department names in the
                    // same order.
                    if (aci.DeptScope == 1)
                    {
                        s = "";
                        s1 = "";
                        for (int j = 0; j < tad.RecordNum; j++)
                        {
                            if (tad.GetFldValue<int>("AuthId", j) == aci.AuthId)
                            {
                                // _SetBO_Acl later splits DeptIds on commas and parses each item
                                // as an int, so the list built here has to match that form.
                                Pubfunc.f_appItemToList(tad.GetFldText("DeptId", j), ref s);
                                Pubfunc.f_appItemToList(tad.GetFldText("DeptName", j), ref s1);
                            }
                        }
                        aci.DeptIds = s;
                        aci.DeptNames = s1;
                    }

                    aci.R = (ta.GetFldValue<int>("R", i) != 0);
                    aci.Export = ta.GetFldValue<int>("Export", i) != 0;
                    aci.ExportList = ta.GetFldValue<int>("ExportList", i) != 0;
                    aci.C = ta.GetFldValue<int>("C", i) != 0;
                    aci.U = ta.GetFldValue<int>("U", i) != 0;
                    aci.D = ta.GetFldValue<int>("D", i) != 0;
                    
                    // Only objRt grants carry the advanced read and update rules and the extra
                    // flags. For other types these members stay at the defaults of a new cBOAci.
                    if (x.ObjType == CESEnum_objType.objRt)
                    {
                        aci.AdvRead.ReadScope = (CESEnum_TmpReadScope)ta.GetFldValue<int>("ReadScope", i);
                        aci.AdvRead.PartInProc = ta.GetFldValue<int>("PartInProc", i) != 0;
                        aci.AdvRead.FillBySub = ta.GetFldValue<int>("FillBySub", i) != 0;
                        aci.AdvRead.FillBySuper = ta.GetFldValue<int>("FillBySuper", i) != 0;
                        aci.AdvRead.ByFlds = ta.GetFldValue<string>("ByFlds", i);
                        aci.AdvRead.ExpDesc = ta.GetFldValue<string>("ExpDesc", i);
                        aci.AdvRead.ExpSpec = ta.GetFldValue<string>("ExpSpec", i);
                        aci.AdvRead.ExpDts = ta.GetFldValue<string>("ExpDts", i);
                        aci.AdvRead.ExpJoinCond = ta.GetFldValue<string>("ExpJoinCond", i);

                        aci.AdvUpd.SelfUpd = ta.GetFldValue<int>("SelfUpd", i) != 0;
                        aci.AdvUpd.FillFlds = ta.GetFldValue<string>("FillFlds", i);
                        aci.AdvUpd.HiddenFlds = ta.GetFldValue<string>("HiddenFlds", i);
                        
                        aci.Prt = ta.GetFldValue<int>("Prt", i) != 0;
                        aci.SaveLocal = ta.GetFldValue<int>("SaveLocal", i) != 0;
                        aci.CanLock = ta.GetFldValue<int>("Lock", i) != 0;
                        aci.CanUnlock = ta.GetFldValue<int>("Unlock", i) != 0;
                        aci.InitData = ta.GetFldValue<int>("InitData", i) != 0;
                        aci.DeleteDetails = ta.GetFldValue<int>("DeleteDetails", i) != 0;
                        aci.InitPic = ta.GetFldValue<int>("InitPic", i) != 0;
                        aci.CanWatchWfProc = ta.GetFldValue<int>("CanWatchWfProc", i) != 0;
                        aci.RelaDoc = ta.GetFldValue<int>("RelaDoc", i) != 0;
                        aci.BatchUpd = ta.GetFldValue<int>("BatchUpd", i) != 0;
                    }
                    // objWord grants read only CreateWord beyond the basic flags, and objQry
                    // grants read only Prt.
                    if (x.ObjType == CESEnum_objType.objWord)
                    {
                        aci.CreateWord = ta.GetFldValue<int>("CreateWord", i) != 0;
                    }
                    if (x.ObjType == CESEnum_objType.objQry)
                    {
                        aci.Prt = ta.GetFldValue<int>("Prt", i) != 0;
                    }

                    // Entries are appended; x.Acl is not cleared first, so calling this twice for
                    // the same object adds each grant twice.
                    x.Acl.Add(aci);
                }
            }
        }

        /// <summary>
        /// Fills x.DesignAcl from the loaded ES_DesignAcl rows whose ObjId equals x.ObjId. It then
        /// rebuilds DesignerIds and DesignerNames as parallel lists. x.ObjId must be set before the
        /// call; GetDesigners_ does this for that reason.
        /// </summary>
        private void _GetBO_DesignAcl(ref cBO x)
        {
            BOTable ta = null;
            ta = SubTable("ES_DesignAcl");
            cBODesignAci aci = null;

            for (int i = 0; i < ta.RecordNum; i++)
            {
                if (ta.GetFldValue<int>("ObjId", i) == x.ObjId)
                {
                    aci = new cBODesignAci();
                    aci.DesignerId = ta.GetFldValue<int>("UserId", i);
                    aci.DesignerName = ta.GetFldValue<string>("UserName", i);
                    aci.Dgn = (ta.GetFldValue<int>("Dgn", i) != 0);
                    aci.Qry = (ta.GetFldValue<int>("Qry", i) != 0);
                    aci.Rewrite = (ta.GetFldValue<int>("Rewrite", i) != 0);
                    aci.Map = (ta.GetFldValue<int>("Map", i) != 0);
                    x.DesignAcl.Add(aci);
                }
            }

            // The lists are built from the whole x.DesignAcl collection, including entries that
            // were in it before this call, so the ids and names stay aligned by position.
            string s = "";
            string s1 = "";
            foreach (cBODesignAci x1 in x.DesignAcl)
            {
                Pubfunc.f_appItemToList(x1.DesignerId.ToString(), ref s);
                Pubfunc.f_appItemToList(x1.DesignerName, ref s1);
            }
            x.DesignerIds = s;
            x.DesignerNames = s1;

        }

        /// <summary>
        /// Writes x into row 0 of the main table and, on request, its grants and designer rows
        /// after the existing sub table rows. It may change x: a zero ObjId is replaced with a
        /// newly reserved id and grants without an AuthId receive one. Nothing is saved here; the
        /// caller saves the buffers afterwards.
        /// </summary>
        protected void _SetBO0(ref cBO x, bool withAcl = false, bool withDesignAcl = false)
        {
            // Runs before any id is reserved or buffer cleared, with the shared connection state.
            x.RefreshDesigner_(m_oConnState);

            // An ObjId of 0 marks a new object; one id is reserved and stored on x, so later grant
            // and designer rows use the same ObjId.
            if (x.ObjId == 0)
            {
                x.ObjId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdObjId, 1);
            }

            // AuthIds are assigned before ClearValues because they live on the cBOAci objects, not
            // in the buffers, so clearing cannot lose them.
            if (withAcl)
            {
                _NewAuthId(ref x);
            }

            // Clears earlier row values so the object always lands in row 0 and the grant rows
            // start after whatever is left in the sub tables.
            ClearValues();
            int i = 0;

            // ObjId and ObjName are written together with their loaded values, ObjId_0 and Name_0,
            // so the saved row can be matched by its old key even after it has changed.
            MainTable.SetFldValue("ObjId", x.ObjId, x.ObjId_0, i);
            MainTable.SetFldValue("ClassId", x.ClassId, i, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("ObjName", x.Name, x.Name_0, i);
            MainTable.SetFldValue("ObjType", (int)x.ObjType, i, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("OpType", (int)x.OpType, i, false, null, Enum_FldValueState.normal, true, false, true);
            // When no number is set, the ObjId is stored as the number. For example, a new object
            // given ObjId 1024 with an empty No is saved with ObjNo 1024, and the old value is
            // checkoutRowNoSn in both branches.
            if (string.IsNullOrEmpty(x.No))
            {
                MainTable.SetFldValue("ObjNo", x.ObjId, x.checkoutRowNoSn, i);
            }
            else
            {
                MainTable.SetFldValue("ObjNo", x.No, x.checkoutRowNoSn, i);
            }
            
            MainTable.SetFldValue("CreUId", x.CreUid, i, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("CreUName", x.CreUName, i, false, null, Enum_FldValueState.normal, true, false, true);
            // ExistsInDB is set by _GetBO0, so only objects that were never loaded get the current
            // time as their creation time.
            if (!x.ExistsInDB)
            {
                MainTable.SetFldValueCurrentTime("CreTime", i);
            }
            else
            {
                MainTable.SetFldValue("CreTime", x.CreTime, i, false, null, Enum_FldValueState.normal, true, false, true);
            }
            MainTable.SetFldValue("UpdUId", x.UpdUid, i, false, null, Enum_FldValueState.normal, true, false, true);
            MainTable.SetFldValue("UpdUName", x.UpdUName, i, false, null, Enum_FldValueState.normal, true, false, true);
            // UpdTime is always stamped with the current time here, whatever x.UpdTime holds.
            MainTable.SetFldValueCurrentTime("UpdTime", i);
            MainTable.SetFldValue("BoOrdNum", x.BoOrdNum, i, false, null, Enum_FldValueState.normal, true, false, true);
            // The logo goes in as an empty value with LogoPath in the source argument, mirroring
            // how _GetBO0 reads it through GetFldSource.
            MainTable.SetFldValue("LogoImgData", "", i, false, x.LogoPath, Enum_FldValueState.normal, true, false, true);
            
            // The sub table rows take x.ObjId, which was settled above, so a new object's grants
            // point at its new id.
            if (withAcl)
            {
                _SetBO_Acl(x);
            }
            if (withDesignAcl)
            {
                _SetBO_DesignAcl(x);
            }

        }

        /// <summary>
        /// Appends one ES_Acl row for each entry of x.Acl, starting at the table's current row
        /// count. For department-scoped entries it also appends one ES_AclDept row per listed
        /// department. ObjId comes from x rather than from each entry, and every permission column
        /// is written whatever the object type is.
        /// </summary>
        protected void _SetBO_Acl(cBO x)
        {
            BOTable ta = SubTable("ES_Acl");
            // bgRow is taken once. With 2 rows already present and 3 entries, the entries go to
            // rows 2, 3 and 4.
            var bgRow = ta.RecordNum;
            BOTable tad = SubTable("ES_AclDept");
            var dBgRow = tad.RecordNum;
            string[] s;
            int j = 0;

            int row = 0;
            cBOAci aci = null;
            for (int i = 0; i < x.Acl.Count; i++)
            {
                aci = x.Acl.Item(i);
                row = bgRow + i;
                ta.SetFldValue("AuthId", aci.AuthId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ObjId", x.ObjId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("AuthBy", aci.AuthBy, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("UserId", aci.UserId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("RoleId", aci.RoleId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("DeptScope", aci.DeptScope, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("DeptIds", aci.DeptIds, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("R", aci.R ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Export", aci.Export ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ExportList", aci.ExportList ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("C", aci.C ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("U", aci.U ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("D", aci.D ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);

                ta.SetFldValue("ReadScope", (int)aci.AdvRead.ReadScope, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("PartInProc", aci.AdvRead.PartInProc ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("FillBySub", aci.AdvRead.FillBySub ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("FillBySuper", aci.AdvRead.FillBySuper ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("SelfUpd", aci.AdvUpd.SelfUpd ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Prt", aci.Prt ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("SaveLocal", aci.SaveLocal ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("FillFlds", aci.AdvUpd.FillFlds, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("HiddenFlds", aci.AdvUpd.HiddenFlds, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ByFlds", aci.AdvRead.ByFlds, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ExpDesc", aci.AdvRead.ExpDesc, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ExpSpec", aci.AdvRead.ExpSpec, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ExpDts", aci.AdvRead.ExpDts, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ExpJoinCond", aci.AdvRead.ExpJoinCond, row, false, null, Enum_FldValueState.normal, true, false, true);

                ta.SetFldValue("Lock", aci.CanLock ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Unlock", aci.CanUnlock ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("InitData", aci.InitData ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("DeleteDetails", aci.DeleteDetails ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("InitPic", aci.InitPic ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("CreateWord", aci.CreateWord ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("CanWatchWfProc", aci.CanWatchWfProc, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("RelaDoc", aci.RelaDoc, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("BatchUpd", aci.BatchUpd, row, false, null, Enum_FldValueState.normal, true, false, true);

                // Department rows are only written for DeptScope 1 with a non-empty list; other
                // grants keep their DeptIds column but get no ES_AclDept rows.
                if (aci.DeptScope == 1 && !string.IsNullOrEmpty(aci.DeptIds))
                {
                    // The start row is read again for each grant because earlier grants in this
                    // loop have already added department rows.
                    dBgRow = tad.RecordNum;
                    s = aci.DeptIds.Split(',');
                    for (j = 0; j < s.Length; j++)
                    {
                        tad.SetFldValue("ObjId", x.ObjId, dBgRow + j, false, null, Enum_FldValueState.normal, true, false, true);
                        tad.SetFldValue("AuthId", aci.AuthId, dBgRow + j, false, null, Enum_FldValueState.normal, true, false, true);
                        // Each comma-separated item must parse as an int; an item such as an empty
                        // string makes int.Parse throw and stops the loop.
                        tad.SetFldValue("DeptId", int.Parse(s[j]), dBgRow + j, false, null, Enum_FldValueState.normal, true, false, true);
                    }
                }
            }
        }

        /// <summary>
        /// Writes one copy of grant x at row index with the given authId, assigning it to
        /// userOrRoleId. With byUser the id goes into UserId and RoleId keeps the source value;
        /// otherwise it goes into RoleId and UserId keeps the source value. CopyAuth calls it once
        /// per grant to copy, with consecutive indexes and AuthIds.
        /// </summary>
        protected void _SetBO_Acl(cBOAci x, int userOrRoleId, bool byUser, int authId, int index)
        {
            BOTable ta = SubTable("ES_Acl");

            ta.SetFldValue("AuthId", authId, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("ObjId", x.ObjId, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("AuthBy", x.AuthBy, index, false, null, Enum_FldValueState.normal, true, false, true);
            if (byUser)
            {
                ta.SetFldValue("UserId", userOrRoleId, index, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("RoleId", x.RoleId, index, false, null, Enum_FldValueState.normal, true, false, true);
            }
            else
            {
                ta.SetFldValue("UserId", x.UserId, index, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("RoleId", userOrRoleId, index, false, null, Enum_FldValueState.normal, true, false, true);
            }

            ta.SetFldValue("DeptScope", x.DeptScope, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("DeptIds", x.DeptIds, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("R", x.R ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("Export", x.Export ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("ExportList", x.ExportList ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("C", x.C ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("U", x.U ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("D", x.D ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);

            ta.SetFldValue("ReadScope", (int)x.AdvRead.ReadScope, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("PartInProc", x.AdvRead.PartInProc ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("FillBySub", x.AdvRead.FillBySub ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("FillBySuper", x.AdvRead.FillBySuper ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("SelfUpd", x.AdvUpd.SelfUpd ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("Prt", x.Prt ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("SaveLocal", x.SaveLocal ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("FillFlds", x.AdvUpd.FillFlds, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("HiddenFlds", x.AdvUpd.HiddenFlds, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("ByFlds", x.AdvRead.ByFlds, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("ExpDesc", x.AdvRead.ExpDesc, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("ExpSpec", x.AdvRead.ExpSpec, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("ExpDts", x.AdvRead.ExpDts, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("ExpJoinCond", x.AdvRead.ExpJoinCond, index, false, null, Enum_FldValueState.normal, true, false, true);

            ta.SetFldValue("Lock", x.CanLock ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("Unlock", x.CanUnlock ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("InitData", x.InitData ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("DeleteDetails", x.DeleteDetails ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("InitPic", x.InitPic ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("CreateWord", x.CreateWord ? 1 : 0, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("CanWatchWfProc", x.CanWatchWfProc, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("RelaDoc", x.RelaDoc, index, false, null, Enum_FldValueState.normal, true, false, true);
            ta.SetFldValue("BatchUpd", x.BatchUpd, index, false, null, Enum_FldValueState.normal, true, false, true);

            BOTable tad = SubTable("ES_AclDept");
            string[] s = null;

            // Department rows are only written for role copies. CopyAuth sets DeptScope to 0 on
            // user grants, so a user copy would not reach this branch anyway. The rows start after
            // the current ES_AclDept row count.
            if (!byUser && x.DeptScope == 1 && !string.IsNullOrEmpty(x.DeptIds))
            {
                s = x.DeptIds.Split(',');
                var bgRow = tad.RecordNum;
                for (int j = 0; j < s.Length; j++)
                {
                    tad.SetFldValue("ObjId", x.ObjId, bgRow + j, false, null, Enum_FldValueState.normal, true, false, true);
                    tad.SetFldValue("AuthId", authId, bgRow + j, false, null, Enum_FldValueState.normal, true, false, true);
                    tad.SetFldValue("DeptId", int.Parse(s[j]), bgRow + j, false, null, Enum_FldValueState.normal, true, false, true);
                }
            }
        }

        /// <summary>
        /// Appends a copy of each grant in acl to ES_Acl under newObjId with freshly reserved
        /// AuthIds, and copies department-scoped grants' department rows to ES_AclDept. A byData
        /// read scope is stored as All in the copy.
        /// </summary>
        protected void _SetBO_CopyAcl(cBOAcl acl, int newObjId)
        {
            BOTable ta = SubTable("ES_Acl");
            var bgRow = ta.RecordNum;
            BOTable tad = SubTable("ES_AclDept");
            var dBgRow = tad.RecordNum;
            string[] s;
            int k;
            // One call reserves acl.Count ids and the code treats the result as the first of a
            // consecutive block.
            int n = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdAuthId, acl.Count);
            int row = 0;
            int authId = 0;
            cBOAci aci = null;
            CESEnum_TmpReadScope tmpReadScope = CESEnum_TmpReadScope.All;

            for (int i = 0; i < acl.Count; i++)
            {
                aci = acl.Item(i);

                tmpReadScope = aci.AdvRead.ReadScope;
                // byData is turned into All for the copy; every other read scope is copied
                // unchanged.
                if (tmpReadScope == CESEnum_TmpReadScope.byData)
                {
                    tmpReadScope = CESEnum_TmpReadScope.All;
                }

                row = bgRow + i;
                // For example, with n = 500 and three grants, the copies get AuthIds 500, 501 and
                // 502, and their department rows carry the same ids.
                authId = n + i;
                ta.SetFldValue("AuthId", authId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ObjId", newObjId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("AuthBy", aci.AuthBy, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("UserId", aci.UserId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("RoleId", aci.RoleId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("DeptScope", aci.DeptScope, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("DeptIds", aci.DeptIds, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("R", aci.R ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Export", aci.Export ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ExportList", aci.ExportList ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("C", aci.C ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("U", aci.U ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("D", aci.D ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);

                ta.SetFldValue("ReadScope", tmpReadScope, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("PartInProc", aci.AdvRead.PartInProc ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("FillBySub", aci.AdvRead.FillBySub ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("FillBySuper", aci.AdvRead.FillBySuper ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("SelfUpd", aci.AdvUpd.SelfUpd ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Prt", aci.Prt ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("SaveLocal", aci.SaveLocal ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);

                ta.SetFldValue("Lock", aci.CanLock ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Unlock", aci.CanUnlock ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("InitData", aci.InitData ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("DeleteDetails", aci.DeleteDetails ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("InitPic", aci.InitPic ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("CreateWord", aci.CreateWord ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("CanWatchWfProc", aci.CanWatchWfProc, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("RelaDoc", aci.RelaDoc, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("BatchUpd", aci.BatchUpd, row, false, null, Enum_FldValueState.normal, true, false, true);

                if (aci.DeptScope == 1 && !string.IsNullOrEmpty(aci.DeptIds))
                {
                    dBgRow = tad.RecordNum;
                    s = aci.DeptIds.Split(',');
                    for (k = 0; k < s.Length; k++)
                    {
                        tad.SetFldValue("ObjId", newObjId, dBgRow + k, false, null, Enum_FldValueState.normal, true, false, true);
                        tad.SetFldValue("AuthId", authId, dBgRow + k, false, null, Enum_FldValueState.normal, true, false, true);
                        tad.SetFldValue("DeptId", int.Parse(s[k]), dBgRow + k, false, null, Enum_FldValueState.normal, true, false, true);
                    }
                }
            }
        }

        /// <summary>
        /// Appends one ES_DesignAcl row for each entry of x.DesignAcl after the table's existing
        /// rows, keyed by the designer id and x.ObjId, with the four flags stored as 1 or 0.
        /// </summary>
        private void _SetBO_DesignAcl(cBO x)
        {
            BOTable ta = SubTable("ES_DesignAcl");
            var bgRow = ta.RecordNum;

            int row = 0;
            cBODesignAci aci = null;
            for (int i = 0; i < x.DesignAcl.Count; i++)
            {
                aci = x.DesignAcl.Item(i);
                row = bgRow + i;
                ta.SetFldValue("UserId", aci.DesignerId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("ObjId", x.ObjId, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Dgn", aci.Dgn ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Qry", aci.Qry ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Rewrite", aci.Rewrite ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);
                ta.SetFldValue("Map", aci.Map ? 1 : 0, row, false, null, Enum_FldValueState.normal, true, false, true);

            }
        }

        /// <summary>
        /// Gives every grant in x.Acl whose AuthId is 0 a new id; grants that already have one keep
        /// it. It counts the missing ids first so a single GetSysId call can reserve all of them,
        /// then hands them out in list order.
        /// </summary>
        protected void _NewAuthId(ref cBO x)
        {
            int c = 0;
            foreach (cBOAci aci in x.Acl)
            {
                if (aci.AuthId == 0)
                {
                    c++;
                }
            }

            int n = 0;
            // When every grant already has an AuthId, no ids are reserved at all.
            if (c > 0)
            {
                n = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdAuthId, c);
            }

            cBOAci aci2 = null;
            for (int i = 0; i < x.Acl.Count; i++)
            {
                aci2 = x.Acl.Item(i);
                if (aci2.AuthId == 0)
                {
                    // For example, AuthIds [12, 0, 0] give c = 2; if GetSysId returns 800, the
                    // list becomes [12, 800, 801].
                    aci2.AuthId = n;
                    n++;
                }
            }
        }

        #endregion    
        

        #region 权限

        /// <summary>
        /// Saves x's grants, grant departments and designer rows. _SetBO0 fills the buffers,
        /// including the main row, which can assign a new ObjId and AuthIds on x; then the three
        /// sub tables are updated in one transaction. The main table itself is not updated here.
        /// Returns false on the first failed sub table update or on an exception, whose message is
        /// passed to SetErr.
        /// </summary>
        public bool UpdAcl(ref cBO x)
        {
            bool b = false;

            try
            {
                ClearValues();
                // Runs before BeginTrans, so the id reservations made inside _SetBO0 happen
                // outside the transaction.
                _SetBO0(ref x, true, true);

                // b is set through the ref argument and handed to CommitTrans and to EndTrans in
                // the finally block, which runs on every exit path.
                BeginTrans(ref b);
                // ES_Acl is updated before ES_AclDept, in the same order the rows were built.
                if (!UpdateSubTable("ES_Acl", true))
                {
                    return false;
                }
                if (!UpdateSubTable("ES_AclDept", true))
                {
                    return false;
                }
                if (!UpdateSubTable("ES_DesignAcl", true))
                {
                    return false;
                }

                return CommitTrans(ref b);
            }
            catch (Exception e)
            {
                SetErr("Error in cBO.UpdAcl: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(b);
            }
        }

        /// <summary>
        /// 获取设计员集合
        /// </summary>
        /// <param name="objName">对象名称</param>
        /// <param name="objType">对象类型</param>
        protected void GetDesigners_(ref cBO x, string objName, CESEnum_objType objType)
        {
            // Finds the object by ObjType and ObjName, loads it together with ES_DesignAcl, and
            // fills x.DesignAcl with its designers. On failure or when no object matches, the
            // method returns with x unchanged.
            ClearValuesAndFilter();

            MainTable.SetFilter("ObjType", (int)objType);
            MainTable.SetFilter("ObjName", objName);
            if (!GetOne(true, "ES_DesignAcl", "", true))
            {
                return;
            }
            if (MainTable.RecordNum == 0)
            {
                return;
            }

            // x.ObjId has to be set first because _GetBO_DesignAcl matches rows against it.
            x.ObjId = MainTable.GetFldValue<Int32>("ObjId", 0);
            _GetBO_DesignAcl(ref x);
        }

        /// <summary>
        /// 保存设计员集合
        /// </summary>
        /// <param name="x">对象信息</param>
        protected bool SetDesigners(cBO x)
        {
            // Replaces the designer rows of x alone: only ObjId goes into the main row, then the
            // designer rows are appended and only ES_DesignAcl is updated inside a transaction.
            bool b = false;

            try
            {
                ClearValues();
                // The same ObjId is passed as both new and old value so the main row can serve as
                // the parent for the designer rows without changing the object.
                MainTable.SetFldValue("ObjId", x.ObjId, x.ObjId, 0);
                _SetBO_DesignAcl(x);

                BeginTrans(ref b);
                if (!UpdateSubTable("ES_DesignAcl", true))
                {
                    return false;
                }

                return CommitTrans(ref b);
            }
            catch (Exception e)
            {
                SetErr("Error in cBO.UpdAcl: " + e.Message, CESEnum_ErrType.Customed);
                // On an exception the transaction is rolled back here, before EndTrans runs in the
                // finally block.
                RollbackTrans(ref b);
                return false;
            }
            finally
            {
                EndTrans(b);
            }
        }

        #endregion
        

        #region 获取模板、自定义查询列表

        /// <summary>
        /// Returns the objects matching filter, sorted by OrdPath, OrdNum, BoOrdNum, ObjType and
        /// ObjNo and keyed by ObjId, or null if the load fails. Grants are not read into the
        /// returned objects. CopyAuth calls this with OpType -1 to get every object.
        /// </summary>
        public cBOs GetAll(CESType_FilterObj filter)
        {
            ClearValuesAndFilter();

            // A negative OpType means any operation type; 0 or more filters on that value.
            if (filter.OpType >= 0)
            {
                MainTable.SetFilter("OpType", filter.OpType);
            }

            string[] ss;
            if (!string.IsNullOrEmpty(filter.ObjTypes))
            {
                ss = filter.ObjTypes.Split(',');
                // The first type sets the filter and the rest are added to it. For example, "1,3"
                // filters on ObjType 1 and then adds 3, so objects of either type match. Each item
                // must parse as an int.
                for (int i = 0; i < ss.Length; i++)
                {
                    if (i == 0)
                    {
                        MainTable.SetFilter("ObjType", int.Parse(ss[i]));
                    }
                    else
                    {
                        MainTable.AddValue2Filter("ObjType", int.Parse(ss[i]));
                    }
                }
            }

            if (filter.rtClassId != 0)
            {
                // Matches objects whose class path contains the class id between dots. For
                // example, rtClassId 12 gives the pattern "%.12.%", which matches a path
                // containing ".12.".
                MainTable.SetFilter("Path", "%." + filter.rtClassId + ".%", "like");
            }

            // With a positive UserId the user view is filtered to that user, so only objects
            // listed for the user in ES_v_BOAclUser are returned.
            if (filter.UserId > 0)
            {
                BOTable tv = SubTable("ES_v_BOAclUser");
                tv.SetFilter("UserId",filter.UserId);
            }

            // The first argument is true only when no user is given, which is exactly when the
            // user view carries no filter.
            if (!GetList(filter.UserId == 0, false, "OrdPath,OrdNum,BoOrdNum,ObjType,ObjNo", true, "", "", false, false))
            {
                return null;
            }

            cBOs oc = new cBOs();
            cBO x = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                x = new cBO();
                _GetBO0(ref x, i);
                // Each object is stored under its ObjId text and id, so CopyAuth can look objects
                // up with ContainsId and ItemById.
                oc.Add(x.ObjId.ToString(), x, x.ObjId);
            }
            
            return oc;
        }

        /// <summary>
        /// Same shape as GetAll, but built for designers. Types and names are passed as whole lists
        /// to SetFilterIn, and a nonzero UserId limits the result to objects where that user has a
        /// design row with Dgn set to 1. Sorting also uses TmpOrdNum. Objects are added without a
        /// key and without grants, and null is returned if the load fails.
        /// </summary>
        public cBOs GetAllForDesigner(CESType_FilterObj filter)
        {
            ClearValuesAndFilter();

            if (filter.OpType >= 0)
            {
                MainTable.SetFilter("OpType", filter.OpType);
            }

            if (!string.IsNullOrEmpty(filter.ObjTypes))
            {
                MainTable.SetFilterIn("ObjType",filter.ObjTypes);
            }

            if (filter.rtClassId != 0)
            {
                MainTable.SetFilter("Path", "%." + filter.rtClassId + ".%", "like");
            }

            if (!string.IsNullOrEmpty(filter.ObjNames))
            {
                MainTable.SetFilterIn("ObjName",filter.ObjNames);
            }

            // Unlike GetAll, any nonzero UserId applies this filter, including a negative one.
            if (filter.UserId != 0)
            {
                BOTable tv = SubTable("ES_DesignAcl");
                tv.SetFilter("UserId", filter.UserId);
                tv.SetFilter("Dgn", 1);
            }

            if (!GetList(filter.UserId == 0, false, "OrdPath,OrdNum,BoOrdNum,ObjType,TmpOrdNum,ObjNo", true, "", "", false, false))
            {
                return null;
            }

            cBOs oc = new cBOs();
            cBO x = null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                x = new cBO();
                _GetBO0(ref x, i);
                oc.Add(x);
            }
            
            return oc;
        }
        
        #endregion
        

        #region 更改模板、自定义查询列表排序

        /// <summary>
        /// Saves the order numbers of the objects in list. Each object goes into its own main row
        /// with ObjId as the match key, and only BoOrdNum and UpdTime are updated. A log entry
        /// naming all objects is written in the same transaction.
        /// </summary>
        public bool UpdateOrder(cBOs list)
        {
            ClearValuesAndFilter();
            BOTable tm = MainTable;
            cBO x = null;
            string s = "";

            for (int i = 0; i < list.Count; i++)
            {
                x = list.Item(i);
                // The row index follows the list index, and ObjId is passed as both new and old
                // value because it only identifies the row.
                tm.SetFldValue("ObjId", x.ObjId, x.ObjId,i);
                tm.SetFldValue("BoOrdNum", x.BoOrdNum, i, false, null, Enum_FldValueState.normal, true, false, true);
                // UpdTime is taken from the object as given, not stamped with the current time as
                // _SetBO0 does.
                tm.SetFldValue("UpdTime", x.UpdTime, i, false, null, Enum_FldValueState.normal, true, false, true);
                // The names are collected into one list that becomes the detail text of the log
                // entry.
                Pubfunc.f_appItemToList(x.Name, ref s);
            }

            bool b = false;
            try
            {
                BeginTrans(ref b);
                // The update matches rows on ObjId and writes only BoOrdNum and UpdTime, so other
                // columns of the row are left alone.
                if (!tm.Update2DB(-1, "ObjId", "BoOrdNum,UpdTime"))
                {
                    SetErr(tm.ErrInfo);
                    return false;
                }
                LogAction(ResourceExternal.LoadResString("R52844", "修改模板、自定义查询排序"), s, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
                return CommitTrans(ref b);
            }
            catch (Exception e)
            {
                SetErr("Error in cBO.UpdateOrder: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(b);
            }
        }

        #endregion
        

        #region 权限

        /// <summary>
        /// 将权限复制到ID指定的角色ID或用户ID
        /// </summary>
        public bool CopyAuth(int userOrRoleId, string toIds, bool byUser)
        {
            // Copies the grants held by one user or role to each id in the comma-separated toIds,
            // adding only grants for objects the target does not already have; existing target
            // grants are left as they are. Returns true without writing anything when no grant is
            // missing.
            ClearErr();
            ClearValuesAndFilter();
            //先获取权限，不需要获取数据权限和文件目录权限了
            cBOs lst = GetAll(new CESType_FilterObj() { OpType = -1});

            BOTable ta = SubTable("ES_Acl");
            string ids;
            // The source id is appended to the target ids so one ES_Acl query loads the grants of
            // the source and of every target. AuthBy 1 selects user grants and AuthBy 0 selects
            // role grants.
            if (byUser)
            {
                ids = toIds;
                Pubfunc.f_appItemToList(userOrRoleId.ToString(), ref ids);
                ta.SetFilterIn("UserId", ids);
                ta.SetFilter("AuthBy",1);
            }
            else
            {
                ids = toIds;
                Pubfunc.f_appItemToList(userOrRoleId.ToString(), ref ids);
                ta.SetFilterIn("RoleId", ids);
                ta.SetFilter("AuthBy", 0);
            }

            if (!ta.GetList(false))
            {
                ThrowError(ta.ErrInfo);
            }

            //fromUserId，FromRoleId只需要权限，把信息都放内存中
            cBO x;
            cBOAci aci;

            // dic maps each user or role id to its grants, keyed by ObjId, so the later lookups
            // can check whether an id already holds a grant on an object.
            Dictionary<int, cBOAcl> dic = new Dictionary<int, cBOAcl>();

            for (int i = 0; i < ta.RecordNum; i++)
            {
                // Grants on objects that GetAll did not return are skipped, and x supplies the
                // object type used below.
                if (lst.ContainsId(ta.GetFldValue<int>("ObjId", i)))
                {
                    x = lst.ItemById(ta.GetFldValue<int>("ObjId", i));

                    aci = new cBOAci();

                    aci.AuthId = ta.GetFldValue<int>("AuthId", i);
                    aci.ObjId = ta.GetFldValue<int>("ObjId", i);
                    aci.AuthBy = ta.GetFldValue<int>("AuthBy", i);
                    aci.UserId = ta.GetFldValue<int>("UserId", i);
                    aci.UserName = ta.GetFldValue<string>("UserName", i);
                    aci.RoleId = ta.GetFldValue<int>("RoleId", i);
                    aci.RoleName = ta.GetFldValue<string>("RoleName", i);
                    // User grants are copied without a department limit; role grants keep
                    // DeptScope and the DeptIds text read from the grant row.
                    if (byUser)
                    {
                        aci.DeptScope = 0;
                    }
                    else
                    {
                        aci.DeptScope = ta.GetFldValue<int>("DeptScope", i);
                        aci.DeptIds = ta.GetFldValue<string>("DeptIds", i);
                    }

                    aci.R = (ta.GetFldValue<int>("R", i) != 0);
                    aci.Export = ta.GetFldValue<int>("Export", i) != 0;
                    aci.ExportList = ta.GetFldValue<int>("ExportList", i) != 0;
                    aci.C = ta.GetFldValue<int>("C", i) != 0;
                    aci.U = ta.GetFldValue<int>("U", i) != 0;
                    aci.D = ta.GetFldValue<int>("D", i) != 0;

                    // Same type rules as _GetBO_Acl: advanced fields for objRt, CreateWord for
                    // objWord and Prt for objQry.
                    if (x.ObjType == CESEnum_objType.objRt)
                    {
                        aci.AdvRead.ReadScope = (CESEnum_TmpReadScope)ta.GetFldValue<int>("ReadScope", i);
                        aci.AdvRead.PartInProc = ta.GetFldValue<int>("PartInProc", i) != 0;
                        aci.AdvRead.FillBySub = ta.GetFldValue<int>("FillBySub", i) != 0;
                        aci.AdvRead.FillBySuper = ta.GetFldValue<int>("FillBySuper", i) != 0;
                        aci.AdvRead.ByFlds = ta.GetFldValue<string>("ByFlds", i);
                        aci.AdvRead.ExpDesc = ta.GetFldValue<string>("ExpDesc", i);
                        aci.AdvRead.ExpSpec = ta.GetFldValue<string>("ExpSpec", i);
                        aci.AdvRead.ExpDts = ta.GetFldValue<string>("ExpDts", i);
                        aci.AdvRead.ExpJoinCond = ta.GetFldValue<string>("ExpJoinCond", i);

                        aci.AdvUpd.SelfUpd = ta.GetFldValue<int>("SelfUpd", i) != 0;
                        aci.AdvUpd.FillFlds = ta.GetFldValue<string>("FillFlds", i);
                        aci.AdvUpd.HiddenFlds = ta.GetFldValue<string>("HiddenFlds", i);

                        aci.Prt = ta.GetFldValue<int>("Prt", i) != 0;
                        aci.SaveLocal = ta.GetFldValue<int>("SaveLocal", i) != 0;
                        aci.CanLock = ta.GetFldValue<int>("Lock", i) != 0;
                        aci.CanUnlock = ta.GetFldValue<int>("Unlock", i) != 0;
                        aci.InitData = ta.GetFldValue<int>("InitData", i) != 0;
                        aci.DeleteDetails = ta.GetFldValue<int>("DeleteDetails", i) != 0;
                        aci.InitPic = ta.GetFldValue<int>("InitPic", i) != 0;
                        aci.CanWatchWfProc = ta.GetFldValue<int>("CanWatchWfProc", i) != 0;
                        aci.RelaDoc = ta.GetFldValue<int>("RelaDoc", i) != 0;
                        aci.BatchUpd = ta.GetFldValue<int>("BatchUpd", i) != 0;
                    }
                    if (x.ObjType == CESEnum_objType.objWord)
                    {
                        aci.CreateWord = ta.GetFldValue<int>("CreateWord", i) != 0;
                    }
                    if (x.ObjType == CESEnum_objType.objQry)
                    {
                        aci.Prt = ta.GetFldValue<int>("Prt", i) != 0;
                    }

                    // Grants are grouped under UserId when copying between users and under RoleId
                    // when copying between roles.
                    if (byUser)
                    {
                        if (!dic.ContainsKey(aci.UserId))
                        {
                            dic.Add(aci.UserId, new cBOAcl());
                        }
                        dic[aci.UserId].Add(aci.ObjId.ToString(), aci, aci.ObjId);
                    }
                    else
                    {
                        if (!dic.ContainsKey(aci.RoleId))
                        {
                            dic.Add(aci.RoleId, new cBOAcl());
                        }
                        dic[aci.RoleId].Add(aci.ObjId.ToString(), aci, aci.ObjId);
                    }
                }
            }

            // When the source has no grants left after the object check, this raises an error
            // through ThrowError with a message for users or for roles.
            if (!dic.ContainsKey(userOrRoleId))
            {
                if (byUser)
                {
                    ThrowError(ResourceExternal.LoadResString("R21224", "该用户没有指定到人的权限"));
                }
                else
                {
                    ThrowError(ResourceExternal.LoadResString("R21236", "该角色没有设置权限"));
                }
            }

            // Every item of toIds is parsed with int.Parse inside the loop below, so each must be
            // a valid integer.
            string[] s = toIds.Split(',');
            cBOAcl l2 = dic[userOrRoleId];
            cBOAcl l2_0 = null;
            //记录有需要新加的权限的数量
            Dictionary<int, cBOAcl> dicNew = new Dictionary<int, cBOAcl>();
            int c = 0;
            // For example, if source role 5 has grants on objects 10 and 11, toIds is "6,7", and
            // role 6 already has object 10, then role 6 gets object 11 and role 7 gets objects 10
            // and 11, giving c = 3.
            foreach (cBOAci aci2 in l2)
            {
                foreach (string s2 in s)
                {
                    if (dic.ContainsKey(int.Parse(s2)))
                    {
                        l2_0 = dic[int.Parse(s2)];
                    }
                    else
                    {
                        l2_0 = null;
                    }

                    if (!(l2_0 != null && l2_0.ContainsId(aci2.ObjId)))
                    {
                        if (!dicNew.ContainsKey(int.Parse(s2)))
                        {
                            dicNew.Add(int.Parse(s2), new cBOAcl());
                        }
                        // The key joins the target id and ObjId as text, for example "6" and "11"
                        // give "611"; the grant object itself is shared, with the new owner
                        // supplied later.
                        dicNew[int.Parse(s2)].Add(s2 + aci2.ObjId.ToString(), aci2, 0);
                        c++;
                    }
                }
            }

            if (dicNew.Count == 0)
            {
                return true;
            }

            // Clears the buffers loaded above so the new grants are written from row 0.
            ClearValuesAndFilter();
            // c ids are reserved in one call and handed out in order as the rows are written.
            int authId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdAuthId, c);
            c = 0;
            foreach (int s2 in dicNew.Keys)
            {
                for (int j = 0; j < dicNew[s2].Count; j++)
                {
                    cBOAci aci2 = dicNew[s2].Item(j);
                    // Row c and AuthId authId advance together, so the new grants fill rows 0 to
                    // c-1 with consecutive ids.
                    _SetBO_Acl(aci2, s2, byUser, authId, c);
                    authId++;
                    c++;
                }
            }

            bool b = false;
            try
            {
                BeginTrans(ref b);

                // Add2DB is used because every row here is new; department rows go in after their
                // grants within the same transaction.
                if (!ta.Add2DB())
                {
                    ThrowError(ta.ErrInfo);
                }
                ta = SubTable("ES_AclDept");
                if (!ta.Add2DB())
                {
                    ThrowError(ta.ErrInfo);
                }
                return CommitTrans(ref b);
            }
            catch (Exception e)
            {
                SetErr("Error in cBo.CopyAuth: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(b);
            }
        }

        #endregion

        #region 单个模板、自定义查询

        /// <summary>
        /// Looks up the object whose RtId equals rtId and returns it, or null when the load fails
        /// or no row matches. When several rows match, only the first is returned.
        /// </summary>
        public cBO GetOneByRtId(string rtId, bool withAcl = false)
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("RtId", rtId);
            if (!GetOne(false))
            {
                return null;
            }
            if (MainTable.RecordNum == 0)
            {
                return null;
            }

            cBO x = new cBO();
            // withAcl is passed on to _GetBO0, which reads whatever ES_Acl rows are in the sub
            // table buffer for this object.
            _GetBO0(ref x, 0, withAcl);
            return x;
        }

        #endregion
        
    }
    
    #endregion
}
