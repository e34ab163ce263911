/*
 * Maps roles to and from a group of database tables, and offers loading, saving, deleting,
 * listing, user lookups and permission lookups for roles. The constructor runs Init_ once to
 * declare the schema: the ES_Role main table, the dependent tables with their delete actions, and
 * sub tables for department jobs, user assignments and permissions. Writes go from Save through
 * SetBO_ and SetTableFromRole into Add or Update inside a transaction. Reads set filters, load
 * through the base class, then turn table rows into ESRole objects with GetRoleFromTable. Every
 * method works on the same main table, sub tables, filters and m_role field, so one call can
 * replace what an earlier call loaded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CLDBCommon;
using ESBasic;


namespace ESFramework.Core
{
    public class ESRoleRepo :BOSet
    {
        /// <summary>
        /// Message IDs passed to SetErr and GetErrMsg. all_dept and my_dept are not errors:
        /// ReadUsers uses them to look up the department label text for DeptScope 0 and 2.
        /// </summary>
        enum ErrId : int
	    {
        Undefined = -1,
        pk_in_maintable_must_set = 1200,
        role_not_found = 1201,
        can_not_delete_because_subrole_exists = 1207,
        all_dept = 1232,
        my_dept = 1233,
        }


        /// <summary>
        /// The role currently held by the repository. GetBO_ replaces it after a load, and Save and
        /// CheckUnique replace it with the caller's object, so MyObj reflects whichever of these
        /// ran last.
        /// </summary>
        private ESRole m_role = new ESRole();
        private const int ErrIdBase = 1200;
        
        #region override

        /// <summary>
        /// Declares the main table, its fields, its alternate key, its foreign-key dependents and
        /// its sub tables. The constructor calls it once, and every read and write below depends on
        /// the names declared here.
        /// </summary>
        protected override void Init_()
        {
            #region 主表
            // ES_Role is the table that is written. ES_v_Role is also given, and read-only fields
            // such as SuperRoleName, SuperDeptName, ClassFullName and Path are declared for it, so
            // GetRoleFromTable can read values that SetTableFromRole never writes.
            SetMainTable("ES_Role", "ES_v_Role", GetDisplayName(Enum_DispName.ES_Role));
            
            AddFldInMain("RoleId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.role_id), "", 0, true);
            AddFldInMain("RoleName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.role_name), "", 50, false, CESEnum_SysId.none, false, "", "", 0, true);
            AddFldInMain("RoleDesc", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.role_desc), "", 500, false);

            AddFldInMain("BuiltIn", CLDBCommon.ESDataTypes.Int);
            AddFldInMain("BuiltInId", CLDBCommon.ESDataTypes.Int);
            AddFldInMain("CreUId", CLDBCommon.ESDataTypes.Int);
            AddFldInMain("CreUName", CLDBCommon.ESDataTypes.Str,"","",50);
            AddFldInMain("CreTime", CLDBCommon.ESDataTypes.Time);
            AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.Int);
            AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.Str, "", "", 50);
            AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.Time);
            AddFldInMain("OtherCanUpd", CLDBCommon.ESDataTypes.Int);//其他人是否可以修改

            AddFldInMain("CanAssign", CLDBCommon.ESDataTypes.Int);//可否给用户赋予


            AddFldInMain("HasSuper", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.role_hasSuper));
            // SuperRoleId refers back to RoleId in the same table. The 1207 passed here is the
            // value of ErrId.can_not_delete_because_subrole_exists.
            AddFldInMain("SuperRoleId", CLDBCommon.ESDataTypes.Int, "", "",0, false, CESEnum_SysId.none, false, "", "RoleId",1207);
            AddFldInMain("SuperRoleName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.role_superRoleName), "", 50,false,CESEnum_SysId.none,true);
            
            
            AddFldInMain("SuperDeptType", CLDBCommon.ESDataTypes.Int,GetDisplayName(Enum_DispName.role_superDeptType));
            AddFldInMain("SuperDeptId", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.role_superDeptId));
            AddFldInMain("SuperDeptName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.role_superDeptName), "", 50,false,CESEnum_SysId.none,true);

            AddFldInMain("RoleSpec", CLDBCommon.ESDataTypes.Str, "roleSpec");

            AddFldInMain("DeptScope", CLDBCommon.ESDataTypes.Int, GetDisplayName(Enum_DispName.role_deptScope));
            
            AddFldInMain("ClassId", CLDBCommon.ESDataTypes.Int);
            AddFldInMain("ClassFullName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.role_classFullName), "", 0, false, CESEnum_SysId.none, true);

            AddFldInMain("Path", CLDBCommon.ESDataTypes.Str,"","",0,false,CESEnum_SysId.none,true);

            // RoleName is the alternate key. CheckUnique relies on it to reject a second role with
            // the same name.
            MainTable.AddAk("RoleName");
            #endregion  

            // Dependent permission tables keyed by RoleId are declared with cascade. ES_DMAuth
            // uses its own column name, ROLE_ID.
            AddFk("ES_DMAuth", "RoleId", "ROLE_ID", Enum_DelAction.cascade);
            AddFk("ES_NFSAuth", "RoleId", "RoleId", Enum_DelAction.cascade);
            AddFk("ES_WftRoles", "RoleId", "RoleId", Enum_DelAction.cascade);
            AddFk("ES_Acl", "RoleId", "RoleId", Enum_DelAction.cascade);
            AddFk("ES_OuterlinkAcl", "RoleId", "RoleId", Enum_DelAction.cascade);


            #region ESS_OrgRelation

            // ES_UserMgr is the only dependent declared with Enum_DelAction.restrict. All the
            // other role dependents use cascade.
            AddSubTable("ES_UserMgr", "");
            AddFldInSub("ES_UserMgr", "UserId", CLDBCommon.ESDataTypes.Str);
            AddFk("ES_UserMgr", "RoleId", "RoleId", Enum_DelAction.restrict);

            #endregion

            #region ES_GrpRole
            AddFk("ES_GrpRole", "RoleId", "RoleId", Enum_DelAction.cascade);
            #endregion



            #region ES_Job

            // ES_Job holds one row per department that a department-restricted role applies to.
            // SetTableFromRole writes it from RestrictDeptIds. GetRoleFromTable reads it back into
            // a comma list. GetListByDept filters it by DeptId, Path or DeptScope.
            AddSubTable("ES_Job", "ES_v_Job", GetDisplayName(Enum_DispName.ES_Job), "", true, Enum_SaveAction.add_upd);
            AddFldInSub("ES_Job", "RoleId", CLDBCommon.ESDataTypes.Int, "", "", 0, true,CESEnum_SysId.none,false,"",true);
            AddFldInSub("ES_Job", "DeptId", CLDBCommon.ESDataTypes.Int,"","",0,true,CESEnum_SysId.none,false,"",true);
            AddFldInSub("ES_Job", "DeptName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.dept_name), "", 0, false, CESEnum_SysId.none, true,"",true);
            AddFldInSub("ES_Job", "Path", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, true, "", true);
            AddFldInSub("ES_Job", "DeptScope", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true, "", true);
         
            AddFk("ES_Job", "RoleId", "RoleId", Enum_DelAction.cascade);
            #endregion

            #region ES_v_UserRole


            // This sub table is where ReadUsers reads from. Rows for one user must be adjacent,
            // because ReadUsers groups consecutive rows by UserId, and each extra row carries one
            // more DeptId and DeptName for that user.
            AddSubTable("ES_v_UserRole_0", "");
            AddFldInSub("ES_v_UserRole_0", "RoleId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_UserRole_0", "UserId", CLDBCommon.ESDataTypes.Int, "",  "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_UserRole_0", "UserName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.user_name), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_UserRole_0", "UserLogin", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.user_login), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_UserRole_0", "DeptScope", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_UserRole_0", "DeptId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_UserRole_0", "DeptName", CLDBCommon.ESDataTypes.Str, GetDisplayName(Enum_DispName.userRole_deptName), "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_UserRole_0", "UserDeptId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);

            AddFldInSub("ES_v_UserRole_0", "BuiltIn", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);

            AddFk("ES_v_UserRole_0", "RoleId", "RoleId");
            #endregion

            #region ES_UserRole

            // ES_UserRole is the stored user-to-role assignment, with one row per user, written by
            // SetTableFromRole. DeptIds keeps the raw comma list only when DeptScope is 1.
            AddSubTable("ES_UserRole", "", GetDisplayName(Enum_DispName.ES_UserRole), "", false, Enum_SaveAction.add_upd);
            AddFldInSub("ES_UserRole", "RoleId", CLDBCommon.ESDataTypes.Int, "", "", 0, true);
            AddFldInSub("ES_UserRole", "UserId", CLDBCommon.ESDataTypes.Int, "",  "", 0, true);
            AddFldInSub("ES_UserRole", "DeptScope", CLDBCommon.ESDataTypes.Int);
            AddFldInSub("ES_UserRole", "DeptIds", CLDBCommon.ESDataTypes.Str);
            AddFldInSub("ES_UserRole", "UpdTime", CLDBCommon.ESDataTypes.Time);

            AddFk("ES_UserRole", "RoleId", "RoleId", Enum_DelAction.cascade);
            #endregion

            #region ES_UserRole_Dept
            // ES_UserRole_Dept is the expanded form of ES_UserRole.DeptIds, with one row for each
            // user and department pair.
            AddSubTable("ES_UserRole_Dept", "", "", "", false, Enum_SaveAction.add_upd);
            AddFldInSub("ES_UserRole_Dept", "UserId", CLDBCommon.ESDataTypes.Int);
            AddFldInSub("ES_UserRole_Dept", "RoleId", CLDBCommon.ESDataTypes.Int);
            AddFldInSub("ES_UserRole_Dept", "DeptScope", CLDBCommon.ESDataTypes.Int);
            AddFldInSub("ES_UserRole_Dept", "DeptId", CLDBCommon.ESDataTypes.Int);
            AddFk("ES_UserRole_Dept", "RoleId", "RoleId", Enum_DelAction.cascade);
            #endregion

            #region ES_v_RoleAcl

            // Each row pairs the role with one object and its R and W flags. When an object is
            // bound to several TName values it appears in several rows, and GetAcl merges them.
            AddSubTable("ES_v_RoleAcl", "");
            AddFldInSub("ES_v_RoleAcl", "RoleId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_RoleAcl", "ObjType", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_RoleAcl", "ObjId", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_RoleAcl", "ObjName", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_RoleAcl", "W", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_RoleAcl", "R", CLDBCommon.ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            AddFldInSub("ES_v_RoleAcl", "TName", CLDBCommon.ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", true);


            AddFk("ES_v_RoleAcl", "RoleId", "RoleId");

            #endregion

        }

        /// <summary>
        /// A role that claims a superior role must name one. For example, HasSuperRole true with
        /// SuperRoleId 0 gives false, and every other combination gives true.
        /// </summary>
        private bool IsSuperRoleValid(ESRole x)
        {
            if (x.HasSuperRole && x.SuperRoleId == 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Clears every table, then copies the role into main-table record `row`, into ES_Job, and
        /// into both user sub tables. Because ClearValues runs first, any rows loaded before this
        /// call are gone afterwards.
        /// </summary>
        private void SetTableFromRole(ESRole p, int row = 0)
        { 
            this.ClearValues();
            // RoleId and RoleName also receive the original values, Id_0 and Name_0.
            // GetRoleFromTable sets these equal to the current values when reading.
            this.MainTable.SetFldValue("RoleId", p.Id,p.Id_0, row);
            this.MainTable.SetFldValue("RoleName", p.Name, p.Name_0, row);
            this.MainTable.SetFldValue("RoleDesc", p.Description, row);
            this.MainTable.SetFldValue("BuiltIn", p.BuiltIn ? 1 : 0, row);
            this.MainTable.SetFldValue("BuiltInId", p.BuiltInId, row);
            this.MainTable.SetFldValue("CanAssign", p.CanAssign ? 1 : 0, row);
            this.MainTable.SetFldValue("ClassId", p.ClassId, row);
            this.MainTable.SetFldValue("HasSuper", p.HasSuperRole ? 1 : 0, row);
            this.MainTable.SetFldValue("SuperRoleId", p.SuperRoleId, row);
            this.MainTable.SetFldValue("SuperDeptType", p.SuperDeptType, row);
            this.MainTable.SetFldValue("SuperDeptId", p.SuperDeptId, row);
            this.MainTable.SetFldValue("CreUId", p.CreUid, row);
            this.MainTable.SetFldValue("CreUName", p.CreUName, row);
            this.MainTable.SetFldValue("CreTime", p.CreTime, row);
            this.MainTable.SetFldValue("UpdUId", p.UpdUid, row);
            this.MainTable.SetFldValue("UpdUName", p.UpdUName, row);
            this.MainTable.SetFldValue("UpdTime", p.UpdTime, row);

            this.MainTable.SetFldValue("DeptScope", p.RestrictDept, row);

            BOTable subTable = this.SubTable("ES_Job");
            subTable.ClearValues();
            // ES_Job rows are written only for DeptScope 1 with a non-empty list. RestrictDeptIds
            // must be plain comma-separated integers: "3,7" gives rows 0 and 1 with DeptId 3 and
            // 7, but an empty entry such as "3,,7" makes int.Parse throw.
            if (p.RestrictDept == 1 && p.RestrictDeptIds!="")
            {
                string[] idArray = p.RestrictDeptIds.Split(',');
                for (int i = 0; i < idArray.Length; i++)
                {
                    subTable.SetFldValue("RoleId", p.Id, i);
                    subTable.SetFldValue("DeptId", int.Parse(idArray[i]), i);
                }
            }

            #region Users

            subTable = this.SubTable("ES_UserRole");
            subTable.ClearValues();
            BOTable drDept = this.SubTable("ES_UserRole_Dept");
            drDept.ClearValues();
            if (p.Users != null && p.Users.Count > 0)
            {
                ESRoleUser user;
                for (int i = 0; i < p.Users.Count; i++)
                {
                    user = p.Users[i];
                    // The table was cleared above, so the new record's index equals i, which is
                    // the row the following SetFldValue calls write to.
                    subTable.AddNewRecord();
                    subTable.SetFldValue("RoleId", p.Id, i);
                    subTable.SetFldValue("UserId", user.UserId, i);
                    subTable.SetFldValue("DeptScope", user.DeptScope, i);
                    // DeptIds is stored only for department scope 1. For any other scope an empty
                    // string is written, even if the user object carries IDs.
                    subTable.SetFldValue("DeptIds", user.DeptScope == 1 ? user.DeptIds : "", i);
                    if (user.DeptScope == 1 && !string.IsNullOrEmpty(user.DeptIds))
                    {
                        // Unlike RestrictDeptIds above, this parsing tolerates bad input. Empty
                        // entries are dropped and non-numeric entries are skipped by TryParse. For
                        // example, "4,,x,9" produces two ES_UserRole_Dept rows, for departments 4
                        // and 9.
                        string[] ids = user.DeptIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                        for (int j = 0; j < ids.Length; j++)
                        {
                            int deptId;
                            if (int.TryParse(ids[j], out deptId))
                            {
                                // Rows for all users are appended to the same table, so the index
                                // returned by AddNewRecord is used here instead of i or j.
                                int tRow = drDept.AddNewRecord();
                                drDept.SetFldValue("RoleId", p.Id, tRow);
                                drDept.SetFldValue("UserId", user.UserId, tRow);
                                drDept.SetFldValue("DeptScope", user.DeptScope, tRow);
                                drDept.SetFldValue("DeptId", deptId, tRow);
                            }
                        }
                    }
                }
            }

            #endregion
        }

        /// <summary>
        /// Copies the held role into row 0 of the tables. Save and CheckUnique assign m_role before
        /// calling this.
        /// </summary>
        protected override void SetBO_()
        {
            SetTableFromRole(this.m_role);
        }

        /// <summary>
        /// Builds a fresh ESRole from main-table record `row` and marks it as existing in the
        /// database. Id_0 and Name_0 are set to the loaded values so that later edits can be
        /// compared against them.
        /// </summary>
        private ESRole GetRoleFromTable(int row = 0)
        {
            ESRole r = new ESRole();
            r.ExistsInDB = true;
            r.Id = this.MainTable.GetFldValue<int>("RoleId", row);
            r.Id_0 = r.Id;

            r.Name = this.MainTable.GetFldValue<string>("RoleName", row);
            r.Name_0 = r.Name;

            r.Description = this.MainTable.GetFldValue<string>("RoleDesc", row);
            r.BuiltIn = 1 == this.MainTable.GetFldValue<int>("BuiltIn", row);
            r.BuiltInId = this.MainTable.GetFldValue<int>("BuiltInId", row);
            r.ClassId = this.MainTable.GetFldValue<int>("ClassId", row);
            r.ClassFullName = this.MainTable.GetFldValue<string>("ClassFullName", row);
            r.Path = this.MainTable.GetFldValue<string>("Path", row);
            r.CanAssign = 1 == this.MainTable.GetFldValue<int>("CanAssign", row);
            r.CreUid = this.MainTable.GetFldValue<int>("CreUId", row);
            r.CreUName = this.MainTable.GetFldValue<string>("CreUName", row);
            r.CreTime = this.MainTable.GetFldValue<DateTime>("CreTime", row);
            r.UpdUid = this.MainTable.GetFldValue<int>("UpdUId", row);
            r.UpdUName = this.MainTable.GetFldValue<string>("UpdUName", row);
            r.UpdTime = this.MainTable.GetFldValue<DateTime>("UpdTime", row);

            r.HasSuperRole = 1 == this.MainTable.GetFldValue<int>("HasSuper", row);
            r.SuperRoleId = this.MainTable.GetFldValue<int>("SuperRoleId", row);
            r.SuperRoleName = this.MainTable.GetFldValue<string>("SuperRoleName", row);
            r.SuperDeptType = this.MainTable.GetFldValue<int>("SuperDeptType",row);
            r.SuperDeptId = this.MainTable.GetFldValue<int>("SuperDeptId",row);
            r.SuperDeptName = this.MainTable.GetFldValue<string>("SuperDeptName",row);

            r.RestrictDept = this.MainTable.GetFldValue<int>("DeptScope",row);
            //授权范围
            if (r.RestrictDept == 1)
            {
                StringBuilder ids = new StringBuilder();
                StringBuilder names = new StringBuilder();
                BOTable t = this.SubTable("ES_Job");
                for (int i = 0; i < t.RecordNum; i++)
                {
                    if (i > 0)
                    { 
                        ids.Append(",");
                        names.Append(",");
                    }
                    ids.Append(t.GetFldText("DeptId",i));
                    names.Append (t.GetFldValue<string>("DeptName",i));
                }
                r.RestrictDeptIds = ids.ToString();
                r.RestrictDeptNames = names.ToString(); 
            }
            // Users always come from whatever ES_v_UserRole_0 currently holds. That sub table is
            // loaded only when a caller asks for users, for example _GetOne with withUsers set to
            // true.
            r.Users = this.ReadUsers();
            return r;
        }

        /// <summary>
        /// Turns row 0 into a new ESRole and makes it the held role. This replaces the reference
        /// instead of updating the previous object.
        /// </summary>
        protected override void GetBO_()
        {
            this.m_role = this.GetRoleFromTable(0);
        }
        #endregion

        /// <summary>
        /// The role set by the most recent GetBO_, Save or CheckUnique call. It is not reloaded on
        /// access.
        /// </summary>
        public ESRole MyObj
        {
            get
            {
                return this.m_role;
            }
        }
        public ESRoleRepo()
        {
            // Declares the schema at construction, so the table and field names used by every
            // other method exist before any call.
            this.Init_();
        }

        #region Id

      
        /// <summary>
        /// Shared tail of both public GetOne overloads. The caller has already set the main-table
        /// filter. A failed base load and an empty result both return null, and only the empty
        /// result sets role_not_found itself.
        /// </summary>
        public ESRole _GetOne(bool withUsers=false)
        { 
            bool b = false;
            b=this.GetOne(false);
            if (!b)
            {
                return null;
            }

            if (this.MainTable.RecordNum == 0)
            {
                this.SetErr((int)ErrId.role_not_found);
                return null;
            }

            if (withUsers)
            {
                // User rows are fetched by the loaded role's key only on request. Without this
                // step, GetBO_ still calls ReadUsers against whatever ES_v_UserRole_0 already
                // holds.
                this.GetSubTableByPk("ES_v_UserRole_0");
            }
            
            this.GetBO_();
            return this.m_role;
        }
        public ESRole GetOne(int roleId, bool withUsers=false)
        {
            // Values are cleared before the filter is set, so the result describes only the
            // requested role.
            this.ClearValues();
            this.MainTable.SetFilter("RoleId", roleId);
            return this._GetOne(withUsers);
        }

        public ESRole GetOne(string roleName, bool withUsers=false)
        {
            this.ClearValues();
            // The lookup goes by name. RoleName is the alternate key declared in Init_, so at most
            // one role is expected.
            this.MainTable.SetFilter("RoleName", roleName);
            return this._GetOne(withUsers);
        }

      
        /// <summary>
        /// Adds or updates a role in one transaction, writes an operation log entry, and on commit
        /// refreshes the caller's object from the database. When dba is given, the work joins that
        /// caller's transaction. Exceptions are recorded with SetErr and reported as false, and
        /// EndTrans always runs in finally.
        /// </summary>
        public bool Save(ESRole x,IDBAccessor dba=null)
        {
            bool b = false;
            try
            {
                if (dba != null )
                {
                    JoinTrans(dba);
                }
                // A role counts as new when it has no Id or was not loaded from the database. For
                // example, an object with Id 42 and ExistsInDB false is added with Id 42 kept.
                bool isNew = x.Id == 0|| !x.ExistsInDB;
                // m_role refers to the caller's own object, so the generated Id and the
                // RefreshDesigner_ results show up on x as well.
                this.m_role = x;
               //新插入的，生成ID
                if (isNew && this.m_role.Id == 0)
                {
                    // The ID is taken before BeginTrans, so it is consumed even if the insert
                    // below fails.
                    int sysid = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdRoleId, 1);
                    this.m_role.Id = sysid;
                }
               //保存自动统计值
                this.m_role.RefreshDesigner_(m_oConnState);

                // Runs after RefreshDesigner_ so that the values it sets reach the tables.
                this.SetBO_();

                this.BeginTrans(ref b);
                bool r = false;
                if (isNew)
                {
                    r=this.Add();
                }
                else
                {
                    r=this.Update();
                }

                // An Add or Update failure returns here without commit, and finally still runs
                // EndTrans.
                if(!r)
                {
                    return false;
                }

                // Message 1203 or 1205 names the function and 1215 or 1216 describes the action,
                // chosen by whether the role was added or updated. The log is written with the
                // same accessor, before commit.
                ESLogItem logItem = new ESLogItem("", "", CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                logItem.FuncName = isNew ? this.GetErrMsg(1203) : this.GetErrMsg(1205);
                logItem.LogType = 1;
                logItem.OpDesc = isNew ? ResourceExternal.ErrMsg(1215, x.Name) : ResourceExternal.ErrMsg(1216, x.Name);
                DBHelper.LogAction(logItem, this.m_oDba, m_oConnState);   
                
                r = this.CommitTrans(ref b);
                if (r)
                {
                    // Runs only after a successful commit, so a rolled-back save leaves x with the
                    // values the caller supplied, plus any new Id.
                    x.RefreshByDB_();
                }

                return r;
            }
            catch (Exception ext)
            {
                SetErr(ext);
                return false;
            }
            finally
            {
                this.EndTrans(b);
            }
        }
        /// <summary>
        /// Deletes each ID in a comma list one by one, each through Delete with its own
        /// transaction, and logs each success under the role's name. IdsDeleted receives only the
        /// IDs that succeeded, in input order: for "5,8,11" where 8 fails, it is "5,11". The return
        /// value is always true, so failures show only as missing IDs.
        /// </summary>
        public bool Delete_n(string IdsToDelete, ref string IdsDeleted)
        {
            IdsDeleted = "";
            int[] ids = Pubfunc.ToIntArray(IdsToDelete, ',');
            

            System.Text.StringBuilder sb = new StringBuilder();
            ESRole role;
            
            foreach (var id in ids)
            {
                // The role is loaded before deleting so that its name is still available for the
                // log entry afterwards.
                role = this.GetOne(id);
                if (this.Delete(id))
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(",");
                    }
                    sb.Append(id);


                    ESLogItem logItem = new ESLogItem(this.GetErrMsg(1209), this.GetErrMsg(1217, role.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                    DBHelper.LogAction(logItem, this.m_oDba,m_oConnState);
                }
            }
            IdsDeleted = sb.ToString();
            return true;
        
        }

        /// <summary>
        /// With roleId 0 this deletes the role currently loaded in the tables. Otherwise it filters
        /// ES_Role by roleId and deletes the matching row. It can join the caller's transaction
        /// through dba, commits only when the delete succeeded, and always ends the transaction in
        /// finally.
        /// </summary>
        public bool Delete(int roleId=0, IDBAccessor dba=null)
        {
            bool b = false;
            if (dba != null)
            {
                this.JoinTrans(dba);
            }

            bool bt = false;
            try
            {
                this.BeginTrans(ref bt);
                if (roleId == 0)
                {
                    b = this.Delete(false, true, true);

                    ESLogItem logItem = new ESLogItem(this.GetErrMsg(1209), this.GetErrMsg(1209), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                    DBHelper.LogAction(logItem, this.m_oDba, m_oConnState);   
                }
                else
                {
                    // The old filter is cleared first so that only roleId selects the row to
                    // delete.
                    this.MainTable.ClearFilter();
                    this.MainTable.SetFilter("RoleId", roleId);
                    b = this.Delete(true);
  
                    // The role is looked up after its delete, inside the same transaction. The log
                    // entry is written only if that lookup still returns the role.
                    ESRole r = this.GetOne(roleId);
                    if (r != null)
                    {
                        ESLogItem logItem = new ESLogItem(this.GetErrMsg(1209), this.GetErrMsg(1217, r.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                        DBHelper.LogAction(logItem, this.m_oDba, m_oConnState);   
                    }
                }
                if (!b)
                {
                    return false;
                }

                b = this.CommitTrans(ref bt);
                return b;
            }
            finally
            {
                this.EndTrans(bt);
            }
        }

        /// <summary>
        /// Loads x into the tables, replacing the held role and any loaded rows, then checks the
        /// main table's unique keys, including the RoleName alternate key. On failure the table's
        /// error becomes the repository error and its description is returned through msg.
        /// </summary>
        public bool CheckUnique(ESRole x, ref string msg)
        { 
            this.m_role = x;
            this.SetBO_();
            bool b = this.MainTable.CheckUnique();//如果返回False，则ERRINFO会保存着相应的信息
            if (!b)
            {
                this.m_err = this.MainTable.ErrInfo;
                msg = this.m_err.ErrDescription;
            }

            return b;
        }

        #endregion


        #region users

        /// <summary>
        /// 获取某个角色的所有用户列表。
        /// SearchInDB为True时，将直接调用GetUsers();否则读取MainTable中的ES_v_UserRole_0
        /// </summary>
        /// <param name="roleId"></param>
        /// <returns></returns>
        public ESRoleUsers GetUsers(int roleId)
        {
            // When row 0 already holds this role, its users are fetched by key. Otherwise the
            // main-table filter is replaced with this RoleId and the sub table is fetched through
            // that filter, without loading the role itself.
            if (this.MainTable.RecordNum > 0 && roleId == this.MainTable.GetFldValue<int>("RoleId", 0))
            {
                this.GetSubTableByPk("ES_v_UserRole_0");
            }
            else
            { 
                this.MainTable.ClearFilter();
                this.MainTable.SetFilter("RoleId", roleId);
                this.GetSubTableByFilter("ES_v_UserRole_0");
            }
             
            return ReadUsers();
            
        }

        /// <summary>
        /// 获取某个角色的所有用户列表。
        /// SearchInDB为True时，将直接调用GetUsers();否则读取MainTable中的ES_v_UserRole_0
        /// </summary>
        /// <param name="roleName"></param>
        /// <returns></returns>
        public ESRoleUsers GetUsers(string roleName)
        {
            // Same as the ID overload, except the role is matched by RoleName in row 0, and the
            // filter is set on RoleName.
            if (this.MainTable.RecordNum > 0 && roleName == this.MainTable.GetFldValue<string>("RoleName", 0))
            {
                this.GetSubTableByPk("ES_v_UserRole_0");
            }
            else
            {
                this.MainTable.ClearFilter();
                this.MainTable.SetFilter("RoleName", roleName);
                this.GetSubTableByFilter("ES_v_UserRole_0");
            }

            return ReadUsers();
        }

        /// <summary>
        /// Folds ES_v_UserRole_0 rows into one ESRoleUser per run of equal UserId, taking name,
        /// login, scope and department from the first row of each run. Exceptions are recorded with
        /// SetErr and give null instead of an empty list.
        /// </summary>
        private ESRoleUsers ReadUsers()
        {
            ESRoleUsers us = new ESRoleUsers();

            try
            {
                BOTable subTable = this.SubTable("ES_v_UserRole_0");

                ESRoleUser user = new ESRoleUser();
                int lastUserId = 0;
                int thisUserId = 0;
                for (int i = 0; i < subTable.RecordNum; i++)
                {
                    thisUserId = subTable.GetFldValue<int>("UserId", i);
                    if (thisUserId != lastUserId)
                    {
                        user = new ESRoleUser();
                        user.UserId = thisUserId;
                        user.UserName = subTable.GetFldValue<string>("UserName", i);
                        user.Login = subTable.GetFldValue<string>("UserLogin", i);
                        user.DeptScope = subTable.GetFldValue<int>("DeptScope", i);
                        user.UserDeptId = subTable.GetFldValue<int>("UserDeptId", i);
                        user.BuiltIn = subTable.GetFldValue<int>("BuiltIn", i) == 1;
                        // Scope 0 gives no IDs and the all_dept label. Scope 1 starts the list
                        // with this row's department. Scope 2 uses the user's own department ID
                        // and the my_dept label. Any other value leaves DeptIds and DeptNames
                        // unset.
                        switch (user.DeptScope)
                        {
                            case 0:
                                user.DeptIds = "";
                                user.DeptNames = this.GetErrMsg((int)ErrId.all_dept);
                                break;
                            case 1:
                                user.DeptIds = subTable.GetFldText("DeptId", i);
                                user.DeptNames = subTable.GetFldValue<string>("DeptName", i);
                                break;
                            case 2:
                                user.DeptIds = user.UserDeptId.ToString();
                                user.DeptNames = this.GetErrMsg((int)ErrId.my_dept);
                                break;
                        }
                        us.Add(user);
                        lastUserId = thisUserId;

                    }
                    else
                    {//同一个访问，不同的批次（ESS_OrgRelation的读取方式）

                        // Only scope-1 users gather more departments. For example, rows (5, dept
                        // 3, "A") and (5, dept 7, "B") give DeptIds "3,7" and DeptNames "A,B".
                        // Extra rows for users with other scopes are ignored.
                        if (user.DeptScope == 1)
                        {
                            user.DeptIds = user.DeptIds+","+subTable.GetFldText("DeptId", i);
                            user.DeptNames = user.DeptNames + "," + subTable.GetFldValue<string>("DeptName", i);
                        }
                    }
                }
                
                return us;
            }
            catch (Exception ext)
            {
                SetErr(ext);
                return null;
            }


        }

        #endregion

        #region Acl

        /// <summary>
        /// 获取某个角色对应的应用程序中的所有具体功能点的权限分配情况
        /// </summary>
        /// <param name="roleId"></param>
        /// <returns></returns>
        public ESRoleAcl GetAcl(int roleId=0)
        {
            try
            {
                string tableName = "ES_v_RoleAcl";
                BOTable t = this.SubTable(tableName);
                t.ClearValues();
                bool b=false;
                if (roleId == 0)
                {
                    b=this.GetSubTableByPk(tableName);
                }
                else
                {
                    t.SetFilter("RoleId", roleId);
                    b = t.GetList(false);
               }

                if (!b)
                {
                    return null;
                }

                ESRoleAcl acl = new ESRoleAcl();
                ESRoleAclItem item;
                string key = "";
                string objKey = "";
                string tName = "";
                for (int i = 0; i < t.RecordNum; i++)
                {
                    item = new ESRoleAclItem();
                    // Rows for the same object are merged. The first row supplies ObjId, R, W and
                    // the first TName, and later rows only append non-empty TName values. For
                    // example, rows for type 1 "Doc" with TName "T1" and then "T2" give key
                    // "1||Doc" with WftNames "T1,T2". If the first TName is empty, the result is
                    // just "T2".
                    key = t.GetFldText("ObjType", i) + "||" + t.GetFldText("ObjName", i);
                    if (acl.ContainsKey(key))
                    {
                        tName = t.GetFldText("TName", i);
                        if (tName != "")
                        {
                            item = acl.Item(key);
                            objKey = item.WftNames;
                            if (objKey != "")
                            {
                                objKey += ",";
                            }

                            acl.Item(key).WftNames = objKey + tName;
                        }
                    }
                    else
                    {
                        item.ObjId = t.GetFldValue<int>("ObjId", i);
                        item.ObjType = t.GetFldValue<int>("ObjType", i);
                        item.ObjName = t.GetFldText("ObjName", i);
                        item.R = t.GetFldValue<int>("R", i) > 0;
                        item.W = t.GetFldValue<int>("W", i) > 0;
                        item.WftNames = t.GetFldText("TName", i);

                        acl.Add(key, item);
                    }
                }

                return acl;
            }
            catch (Exception ext)
            {
                SetErr(ext);
                return null;
            }
        }

        #endregion


        /// <summary>
        /// Adds filters for one department and runs a base list query. canAssignOnly keeps roles
        /// with CanAssign 1, and includeBuildIn false keeps roles with BuiltIn 0. With deptId 0,
        /// ES_Job is filtered to DeptScope 1. Otherwise it matches DeptId exactly, or with
        /// includeSubDept matches Path against ".&lt;id&gt;.", for example ".12." for department
        /// 12.
        /// </summary>
        private bool GetListByDept(bool canAssignOnly = false, int deptId = 0, bool includeSubDept = false, bool includeBuildIn = true)
        {
            try
            {
                if (canAssignOnly)
                {
                    this.MainTable.SetFilter("CanAssign", 1);
                }

                if (this.m_oConnState.loginInfo.feature <= 5)
                {
                    //如果不是超级版，则不显示固定的角色
                    this.MainTable.SetFilter("BuiltInId", 13, "<>");
                }

                if (!includeBuildIn)
                {
                    this.MainTable.SetFilter("BuiltIn", 0);
                }

                BOTable subTable = this.SubTable("ES_Job");
                if (deptId != 0)
                {
                    if (!includeSubDept)
                    {
                        subTable.SetFilter("DeptId", deptId);
                    }
                    else
                    {
                        subTable.SetFilter("Path", "." + deptId.ToString() + ".", "like");
                    }
                }
                else //限制部门的角色
                {
                    subTable.SetFilter("DeptScope", 1);
                }
                // The first argument is true only for the deptId 0 case. Exceptions are recorded
                // with SetErr and give false.
                return this.GetList(deptId == 0, true);
            }
            catch (Exception ext)
            {
                SetErr(ext);
                return false;
            }  
        }

        /// <summary>
        /// 获取斟酌角色列表
        /// </summary>
        /// <param name="canAssignOnly">是否只取可以授予给用户的角色</param>
        /// <param name="inDeptIds">文件角色限制的部门ID，多个部门ID用半角的“,”隔开。若为空，则取全院都可以用的角色</param>
        /// <param name="includeSubDept">指定部门时，是否包括其子部门中设置为全局权限的人员。缺省为False</param>
        /// <returns></returns>
        public ESRoles GetList(bool canAssignOnly = false, string inDeptIds = "", bool includeSubDept = false, bool includeBuildIn = true)
        { 
            this.ClearValues();
            ESRoles roles = new ESRoles();

            try
            {
                bool b = false; 
                if (inDeptIds == "")
                {
                    b = GetListByDept(canAssignOnly, 0, false,includeBuildIn);
                }
                else
                {
                    string[] ids = inDeptIds.Split(',');
                    for (int i = 0; i < ids.Length; i++)
                    {
                        b = GetListByDept(canAssignOnly, int.Parse(ids[i]),includeSubDept,includeBuildIn);
                        // The loop stops at the first failed department, and the whole call then
                        // returns null.
                        if (!b)
                        {
                            break;
                        }
                    }
                }

                if (!b)
                {
                    return null;
                }

                ESRole r;
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    r = this.GetRoleFromTable(i);
                   
                    if (!roles.ContainsKey(r.Name))
                    {
                        roles.Add(r.Name, r);
                    }
                }
                return roles;
            }
            catch (Exception ext)
            {
                SetErr(ext);
                return null;
            }

        }  

        /// <summary>
        /// Lists the roles whose IDs are in a comma list, through one "in" filter: "4,9" gives
        /// RoleId in (4, 9). An empty string falls back to GetList() with its defaults. A
        /// non-numeric ID throws inside the try and gives null.
        /// </summary>
        public ESRoles GetList(string roleIds)
        { 
            try
            {
                
                // Filters left over from earlier calls are cleared, so that only the ID list
                // restricts the query.
                this.ClearFilter();
                if (roleIds == "")
                {
                    return this.GetList();
                }

               string[] ids = roleIds.Split(',');
               this.MainTable.SetFilter("RoleId", int.Parse(ids[0]), "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    this.MainTable.AddValue2Filter("RoleId", int.Parse(ids[i]));
                }


                if (!base.GetList(true))
                {
                    return null;
                }

                ESRoles roles = new ESRoles();
                ESRole r;
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    r = this.GetRoleFromTable(i);

                    if (!roles.ContainsKey(r.Name))
                    {
                        roles.Add(r.Name, r,r.Id);//按ID排序
                    }
                }
                return roles;
            }
            catch (Exception ext)
            {
                SetErr(ext);
                return null;
            }

        }

        /// <summary>
        /// 在指定部门中，给定的角色没有人的列表
        /// </summary>
        /// <param name="roleNames"></param>
        /// <param name="deptId"></param>
        /// <returns></returns>
        public string RolesNoJobInDept(string roleNames,int deptId)
        {
            if (roleNames == "")
            {
                return "";
            }
            this.ClearValuesAndFilter();

            string[] rs = roleNames.Split(',');
            this.MainTable.SetFilter("RoleName", rs[0],"in");
            for (int i = 1; i < rs.Length; i++)
            {
                this.MainTable.AddValue2Filter("RoleName", rs[i]);
            }
            // First query: roles named in the list whose DeptScope is 0.
            this.MainTable.SetFilter("DeptScope", 0);

            if (!base.GetList(true))
            {
                return "";
            }

            // Second query: the main table is narrowed to DeptScope 1, and the ES_Job sub table is
            // narrowed to rows whose DeptId is deptId.
            this.MainTable.SetFilter("DeptScope", 1);
            BOTable subTable = this.SubTable("ES_Job");
            subTable.SetFilter("DeptId", deptId);
            if (!this.GetList(false, true))
            {
                return "";
            }

            // Wrapping the list in commas lets each name be matched whole. For example, ",A,B,C,"
            // with B found becomes ",A,C,", which is then trimmed to "A,C". If every name is
            // found, only "," remains, and that length-1 case returns "".
            string names = "," + roleNames + ",";
           string name = "";
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
               name = ","+this.MainTable.GetFldText("RoleName",i)+",";
                if (names.IndexOf(name) >= 0)
                {
                    names =names.Replace(name,",");
                }
            }

            if (names.Length == 1)
            {
                names = "";
            }
            else
            {
                names = names.Substring(1, names.Length - 2);
            }

            return names;
        }
       

        /// <summary>
        /// RoleId, RoleName
        /// </summary>
        /// <returns></returns>
        internal Dictionary<int, string> GetRoleDic()
        {             
            try
            {
                this.ClearFilter();
                Dictionary<int, string> dt = new Dictionary<int, string>();

                this.MainTable.GetList(false, "RoleId,RoleName");
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    dt.Add(this.MainTable.GetFldValue<int>("RoleId",i), this.MainTable.GetFldValue<string>("RoleName",i));
                }

                return dt;

            }
            catch (Exception ext)
            {
                SetErr(ext);
                return null;
            }
        }

    }
}
