/*
 * Stores and reads access rights on document folders and repositories. ESDmAuth is one grant row
 * for a role, a user or a repository manager. ESDmAuths collects grants and drops a grant whose
 * grantee key is already present. ESDmFolderUseAuth carries the logged-in user's effective flags.
 * ESDmAuthRepo maps ES_DMAUTH and three read-only sub-tables: it reads grants through GetRole,
 * which resolves department names via ESDeptRepo, and replaces a folder's grants inside one
 * transaction in Save. It also rewrites and reads repository managers in ES_DMMANAGE and reads
 * effective rights from ES_V_DMFOLDER_WITHAUTH; its internal and public methods each clear errors
 * and filters first and report failure by returning false or null after SetErr.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

    /// <summary>
    /// 不同角色组合,如R,RU,RWDU,RWDUM
    /// </summary>
    public class ESDmFolderUseAuth
    {
        /// <summary>
        /// Plain flags that GetFolderAuth fills from 1/0 columns of ES_V_DMFOLDER_WITHAUTH; any
        /// column value other than 1 leaves a flag false.
        /// </summary>
        public bool r;
        public bool c;
        public bool u;
        public bool d;
        public bool m;
        public bool saveAs;
        public bool onlineR;

        /// <summary>
        /// All seven flags stay at their default of false.
        /// </summary>
        public ESDmFolderUseAuth()
        {

        }

        /// <summary>
        /// saveAs and onlineR are left false here; the seven-argument constructor chains to this
        /// one and then sets them.
        /// </summary>
        public ESDmFolderUseAuth(bool x_r, bool x_c, bool x_u, bool x_d, bool x_m)
        {
            this.r = x_r;
            this.c = x_c;
            this.u = x_u;
            this.d = x_d;
            this.m = x_m;
        }

        /// <summary>Read, create, update, delete, manage, save as (download a copy), read online.</summary>
        public ESDmFolderUseAuth(bool x_r, bool x_c, bool x_u, bool x_d, bool x_m, bool x_saveAs, bool x_onlineR)
            : this(x_r, x_c, x_u, x_d, x_m)
        {
            this.saveAs = x_saveAs;
            this.onlineR = x_onlineR;
        }


    }

    /// <summary>
    /// 文档柜或档案授权信息
    /// </summary>
    public class ESDmAuth : ESDmBase
    {
        /// <summary>
        /// Zero means no id has been assigned yet; Save's makeId replaces zero with a number from
        /// the system id sequence and keeps any non-zero id.
        /// </summary>
        public int AuthId;
        public int FolderId; //关联文档或档案ID

        /// <summary>
        /// 0-角色；1-用户；2-用户管理
        /// </summary>
        public int UserOrRole;
        /// <summary>
        /// ESDmAuths.Add keys grants of type 1 and 2 by UserId and grants of type 0 by RoleId and
        /// DeptIds, so only the field that matches the type identifies a grant.
        /// </summary>
        public int UserId;
        public int RoleId;
        /// <summary>
        /// GetRole does not add the DeptIds of a scope-0 grant to its department lookup.
        /// </summary>
        public int DeptScope; //0-ALL；1-自定义范围；2-本人部门；
        /// <summary>
        /// Comma-separated department ids; GetRole runs int.Parse on each piece, so a non-numeric
        /// piece throws and makes GetRole fail.
        /// </summary>
        public String DeptIds;     //部门范围内容
        /// <summary>
        /// The database stores these as int columns; ParseWithData sets a flag to true only when
        /// its column equals 1.
        /// </summary>
        public bool R;
        public bool C;
        public bool U;
        public bool D;
        public bool SaveAs;
        public bool OnlineR;

        /// <summary>
        /// ParseWithData reads RoleName and UserName from the view columns, and SetWithBO never
        /// writes them back; GetRole builds DeptNames from the department lookup.
        /// </summary>
        public string RoleName; //获取角色描述字段
        public string UserName; //获取用户描述字段
        public string DeptNames; //获取部门描述字段

        /// <summary>
        /// Grants read by ParseWithData are marked as existing in the database there as well.
        /// </summary>
        internal override void InitializeState()
        {
            this.ExistsInDB = true;
        }
    }

    /// <summary>
    /// 权限信息集合
    /// </summary>
    public class ESDmAuths : BOList<ESDmAuth>
    {
        /// <summary>
        /// 是否继承上层目录
        /// </summary>
        public bool isInheritance;
        /// <summary>
        /// Hides the base Add so that only the first grant per grantee key is kept. For example,
        /// two user grants for user 9 both give "U|9" and the second is ignored, while role 5 with
        /// DeptIds "3,7" gives "R|5|3,7" and is kept next to role 5 with DeptIds "3". A call made
        /// through a base-class reference bypasses this check.
        /// </summary>
        public new void Add(ESDmAuth item)
        {
            string strKey = "";
            switch (item.UserOrRole)
            {
                case 0:
                    strKey = "R|" + item.RoleId.ToString() + "|" + item.DeptIds;
                    break;
                case 1:
                    strKey = "U|" + item.UserId.ToString();
                    break;
                case 2://用户管理，一个管理员只能有一个
                    strKey = "M|" + item.UserId.ToString();
                    break;
                default:
                    // Any other type value is keyed by the number alone, so only one grant of each
                    // unknown type is kept.
                    strKey = item.UserOrRole.ToString();
                    break;
            }
            if (this.ContainsKey(strKey))
                return;
            // The base overload receives the key, the item and AuthId as the item id.
            this.Add(strKey, item, item.AuthId);
        }

    }

    /// <summary>
    /// 数据库操作对象
    /// </summary>
    class ESDmAuthRepo : BOSet
    {
        /// <summary>
        /// Used by GetRole to turn department ids into names; JoinTransWith connects it to the same
        /// st as this repository.
        /// </summary>
        private ESDeptRepo iESD = new ESDeptRepo();

        /// <summary>
        /// The column mapping built by Init_ must exist before any other method runs.
        /// </summary>
        internal ESDmAuthRepo()
        {
            this.Init_();
        }

        /// <summary>
        /// 加入外部事务，并连接部门数据对象
        /// </summary>
        /// <param name="dbOperator"></param>
        internal void JoinTransWith(BaseDBOperator dbOperator)
        {
            // The transaction is joined first and the department repository is connected
            // afterwards with this repository's st.
            this.JoinTrans(dbOperator);
            iESD.Connect(this.st, "", "");
        }

        protected override void Init_()
        {
            // ES_DMAUTH is the main table with ES_V_DMAUTH as its view; the private GetRole sends
            // the name "ES_V_DMAUTH" to this main table.
            this.SetMainTable("ES_DMAUTH", "ES_V_DMAUTH", "", "", "", "");
            this.AddFldInMain("AUTH_ID", ESDataTypes.ftInt, "", "", 0, true);
            this.AddFldInMain("FOLDER_ID", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("USER_OR_ROLE", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("USER_ID", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("ROLE_ID", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("DEPT_SCOPE", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("DEPT_IDS", ESDataTypes.ftString, "", "", 500, false);
            // The permission flags are int columns here even though ESDmAuth holds them as bool.
            this.AddFldInMain("R", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("C", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("U", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("D", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("SaveAs", ESDataTypes.ftInt, "", "", 0, false);
            this.AddFldInMain("OnlineR", ESDataTypes.ftInt, "", "", 0, false);
            // The name columns are only read by ParseWithData; SetWithBO never sets them.
            this.AddFldInMain("ROLE_NAME", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);
            this.AddFldInMain("USER_NAME", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true);

            // Alternate key made of folder, grantee type, user, role and department scope.
            this.MainTable.AddAk("FOLDER_ID,USER_OR_ROLE,USER_ID,ROLE_ID,DEPT_SCOPE");
            //仓库管理员表
            this.AddSubTable("ES_DMMANAGE", "ES_V_DMMANAGE", "", "", false,
                BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            // One row per REPOSITORY_ID and USER_ID pair marks a repository manager;
            // IDMZ_EditManage rewrites these rows and IDMZ_GetManage reads them.
            this.AddFldInSub("ES_DMMANAGE", "REPOSITORY_ID", ESDataTypes.ftInt, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_DMMANAGE", "USER_ID", ESDataTypes.ftInt, "", "", 0, true, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_DMMANAGE", "USER_NAME", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, true, "", true);
            //仓库下用户权限表
            this.AddSubTable("ES_V_DMMANAGE_FOLDER_RW", "", "", "", false,
                BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            // Same columns as the main table, so ParseWithData can read rows from this view;
            // GetRole(int) reads it.
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "AUTH_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "FOLDER_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_OR_ROLE", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "ROLE_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "DEPT_SCOPE", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "DEPT_IDS", ESDataTypes.ftString, "", "", 500, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "R", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "C", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "U", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "D", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "SaveAs", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "OnlineR", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "ROLE_NAME", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_NAME", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);

            //继承权限表
            this.AddSubTable("ES_V_DMAUTH_ALL", "", "", "", false,
                BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            // Same layout again; GetRole reads this view instead of the main table when
            // onlyInherited is true.
            this.AddFldInSub("ES_V_DMAUTH_ALL", "AUTH_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "FOLDER_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "USER_OR_ROLE", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "USER_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "ROLE_ID", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "DEPT_SCOPE", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "DEPT_IDS", ESDataTypes.ftString, "", "", 500, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "R", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "C", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "U", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "D", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "SaveAs", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "OnlineR", ESDataTypes.ftInt, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "ROLE_NAME", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
            this.AddFldInSub("ES_V_DMAUTH_ALL", "USER_NAME", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        }

        /// <summary>
        /// Objects are mapped by SetWithBO and ParseWithData instead, so the generic mapping hooks
        /// only throw.
        /// </summary>
        protected override void GetBO_()
        {
            throw new NotSupportedException();
        }

        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }

        #region "辅助方法"     

        /// <summary>
        /// 用对象设置记录值
        /// </summary>
        /// <param name="auth"></param>
        /// <param name="recIndex"></param>
        private void SetWithBO(ESDmAuth auth, int recIndex = 0)
        {
            // Writes one grant into main-table record recIndex; Save calls it with indexes 0, 1, 2
            // and so on so that one Add2DB inserts the whole batch.
            this.MainTable.SetFldValue("AUTH_ID", auth.AuthId, recIndex);
            this.MainTable.SetFldValue("FOLDER_ID", auth.FolderId, recIndex);
            this.MainTable.SetFldValue("USER_OR_ROLE", auth.UserOrRole, recIndex);
            this.MainTable.SetFldValue("USER_ID", auth.UserId, recIndex);
            this.MainTable.SetFldValue("ROLE_ID", auth.RoleId, recIndex);
            this.MainTable.SetFldValue("DEPT_SCOPE", auth.DeptScope, recIndex);
            this.MainTable.SetFldValue("DEPT_IDS", auth.DeptIds, recIndex);
            this.MainTable.SetFldValue("R", auth.R, recIndex);
            this.MainTable.SetFldValue("C", auth.C, recIndex);
            this.MainTable.SetFldValue("U", auth.U, recIndex);
            this.MainTable.SetFldValue("D", auth.D, recIndex);
            this.MainTable.SetFldValue("SaveAs", auth.SaveAs, recIndex);
            this.MainTable.SetFldValue("OnlineR", auth.OnlineR, recIndex);
        }

        /// <summary>
        /// Fills only the two key columns of ES_DMMANAGE record recIndex; USER_NAME is left unset.
        /// </summary>
        private void SetWithUser(int dmId, int userId, int recIndex = 0)
        {
            BOTable subTable = this.SubTable("ES_DMMANAGE");
            subTable.SetFldValue("REPOSITORY_ID", dmId, recIndex);
            subTable.SetFldValue("USER_ID", userId, recIndex);
        }

        /// <summary>
        /// 用记录值创建对象
        /// </summary>
        /// <param name="rec"></param>
        /// <param name="recIndex"></param>
        /// <returns></returns>
        private ESDmAuth ParseWithData(BOTable rec, int recIndex = 0)
        {
            // Works on any table laid out like the main table, reading record recIndex.
            ESDmAuth auth = new ESDmAuth();
            auth.ExistsInDB = true;

            auth.AuthId = rec.GetFldValue<int>("AUTH_ID", recIndex);
            auth.FolderId = rec.GetFldValue<int>("FOLDER_ID", recIndex);
            auth.UserOrRole = rec.GetFldValue<int>("USER_OR_ROLE", recIndex);
            auth.UserId = rec.GetFldValue<int>("USER_ID", recIndex);
            auth.RoleId = rec.GetFldValue<int>("ROLE_ID", recIndex);
            auth.DeptScope = rec.GetFldValue<int>("DEPT_SCOPE", recIndex);
            auth.DeptIds = rec.GetFldValue<string>("DEPT_IDS", recIndex);
            // A flag is true only when its column equals 1, so 2 or -1 both read as false.
            auth.R = (rec.GetFldValue<int>("R", recIndex) == 1);
            auth.C = (rec.GetFldValue<int>("C", recIndex) == 1);
            auth.U = (rec.GetFldValue<int>("U", recIndex) == 1);
            auth.D = (rec.GetFldValue<int>("D", recIndex) == 1);
            auth.SaveAs = (rec.GetFldValue<int>("SaveAs", recIndex) == 1);
            auth.OnlineR = (rec.GetFldValue<int>("OnlineR", recIndex) == 1);

            auth.RoleName = rec.GetFldValue<string>("ROLE_NAME", recIndex);
            auth.UserName = rec.GetFldValue<string>("USER_NAME", recIndex);
            return auth;
        }

        #endregion

        #region "方法"
        /// <summary>
        /// 添加修改用户管理权限
        /// </summary>
        /// <param name="dmId"></param>
        /// <param name="users"></param>
        /// <returns></returns>
        internal bool IDMZ_EditManage(int dmId, string users)
        {
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();

                // A null or empty list is rejected with resource message R1000 before any manager
                // row is deleted, so the existing managers stay unchanged.
                if (string.IsNullOrEmpty(users))
                {
                    this.SetErr(ResourceExternal.LoadResString("R1000", ""), CESEnum_ErrType.errOther, "");
                    return false;
                }

                BOTable sub = this.SubTable("ES_DMMANAGE");
                // All managers of dmId are deleted and the list is then inserted again, which
                // replaces the whole set; this method begins no transaction of its own.
                sub.SetFilter("REPOSITORY_ID", dmId);
                if (!sub.Delete())
                {
                    this.SetErr(sub.ErrInfo);
                    return false;
                }

                sub.ClearValuesAndFilter();
                // For example, "12,15" gives record 0 with user 12 and record 1 with user 15. A
                // duplicate id gives a duplicate row, and a non-numeric piece throws after the
                // delete has already run.
                string[] ids = users.Split(',');
                for (int j = 0; j < ids.Length; j++)
                {
                    this.SetWithUser(dmId, int.Parse(ids[j]), j);
                }
                // A single Add2DB inserts every record staged above.
                if (!sub.Add2DB())
                {
                    this.SetErr(sub.ErrInfo);
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
        }

        /// <summary>
        /// 获取仓库的管理员
        /// </summary>
        /// <param name="dmId"></param>
        /// <param name="users"></param>
        /// <param name="userNames"></param>
        /// <returns></returns>
        internal bool IDMZ_GetManage(int dmId, ref string users, ref string userNames)
        {
            // users and userNames are not reset here; each row's USER_ID and USER_NAME are passed
            // to f_appItemToList with a comma separator.
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();

                BOTable sub = this.SubTable("ES_DMMANAGE");
                sub.SetFilter("REPOSITORY_ID", dmId);
                // The recordset is walked row by row and disposed by the using block.
                IESRecordset rs = sub.GetRs();
                using (rs)
                {
                    while (!rs.eof)
                    {
                        Pubfunc.f_appItemToList(rs.get_fields("USER_ID").ToString(), ref users, ",", false);
                        Pubfunc.f_appItemToList(rs.get_fields("USER_NAME").ToString(), ref userNames, ",", false);
                        rs.MoveNext();
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
        }

        /// <summary>
        /// 获取目录或档案权限
        /// </summary>
        /// <param name="folderId"></param>
        /// <returns></returns>
        internal ESDmAuths GetRole(int folderId)
        {
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();

                // Reads grants from the manage-folder view ES_V_DMMANAGE_FOLDER_RW; on an
                // exception it returns null with the error set.
                return GetRole(folderId, "ES_V_DMMANAGE_FOLDER_RW");
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return null;
            }
        }

        /// <summary>
        /// 获取权限列表，onlyInherited为真时从ES_V_DMAUTH_ALL获取，否则从ES_V_DMAUTH获取
        /// </summary>
        /// <param name="folderId"></param>
        /// <param name="onlyInherited"></param>
        /// <param name="ress"></param>
        /// <returns></returns>
        internal bool GetRole(int folderId, bool onlyInherited, ref ESDmAuths ress)
        {
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();

                // "ES_V_DMAUTH" is not a sub-table name: the private GetRole maps it to the main
                // table.
                string sub = onlyInherited ? "ES_V_DMAUTH_ALL" : "ES_V_DMAUTH";
                ESDmAuths auths = GetRole(folderId, sub);
                // A null result means the list load failed and SetErr has already been called.
                if (auths == null)
                {
                    return false;
                }
                else
                {
                    // Grants are appended to the caller's ress, which must already exist; nothing
                    // in it is removed.
                    if (auths.Count > 0)
                        ress.AddRange(auths);
                }

                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
        }

        /// <summary>
        /// 获取目录或档案权限信息
        /// </summary>
        /// <param name="folderId"></param>
        /// <param name="subTableName"></param>
        /// <returns></returns>
        private ESDmAuths GetRole(int folderId, string subTableName)
        {
            ESDmAuths auths = new ESDmAuths();

            BOTable tab;
            // The main table and the sub-tables share column names, so the same filter and parsing
            // work on any of them.
            if (subTableName == "ES_V_DMAUTH")
                tab = this.MainTable;
            else
                tab = this.SubTable(subTableName);

            // Loads every record of the chosen table or view whose FOLDER_ID matches.
            tab.SetFilter("FOLDER_ID", folderId);
            if (!tab.GetList())
            {
                this.SetErr(tab.ErrInfo);
                return null;
            }

            // No rows gives an empty list, not null.
            if (tab.RecordNum == 0) return auths;

            // Collects the union of all department ids through f_mergeSet, so that one GetList
            // call resolves the names for every grant.
            string deptIds = "";
            for (int i = 0; i < tab.RecordNum; i++)
            {
                ESDmAuth auth = ParseWithData(tab, i);
                // A row whose grantee key is already in auths is dropped here, but its DeptIds are
                // still merged into the lookup below.
                auths.Add(auth);

                if (auth.DeptScope == 0 || string.IsNullOrEmpty(auth.DeptIds))
                    continue;
                Pubfunc.f_mergeSet(auth.DeptIds, ref deptIds, ',');
            }

            //获取关联部门描述
            if (!string.IsNullOrEmpty(deptIds))
            {
                // Department ids that the lookup does not find are skipped, so a grant with
                // DeptIds "3,7" where only 3 exists ends up with the name of department 3 only.
                ESDepts depts = iESD.GetList(deptIds);
                foreach (ESDmAuth auth in auths)
                {
                    if (string.IsNullOrEmpty(auth.DeptIds))
                        continue;
                    string[] list = auth.DeptIds.Split(',');
                    foreach (string item in list)
                    {
                        // Each piece is parsed twice, once for the check and once for the fetch; a
                        // non-numeric piece throws.
                        if (depts.ContainsId(int.Parse(item)))
                        {
                            ESDept dept = depts.ItemById(int.Parse(item));
                            Pubfunc.f_appItemToList(dept.Name, ref auth.DeptNames, ",", false);
                        }
                    }
                }
            }

            return auths;
        }

        /// <summary>
        /// 保存目录或档案权限
        /// </summary>
        /// <param name="folderId"></param>
        /// <param name="auths"></param>
        /// <returns></returns>
        internal bool Save(int folderId, ESDmAuths auths)
        {
            // Records whether this call began the transaction; CommitTrans, RollbackTrans and
            // EndTrans all receive it.
            bool bBegin = false;
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();

                this.BeginTrans(ref bBegin);

                //要先清理目录权限后才能保存当前目录权限
                this.MainTable.SetFilter("FOLDER_ID", folderId);
                // All existing grants of the folder are deleted before the new ones are inserted,
                // so Save replaces the whole set; an empty auths leaves the folder with no grants.
                if (!this.MainTable.Delete())
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }

                // New ids are assigned before the grants are staged, because SetWithBO writes
                // AuthId into the key column.
                if (auths.Count > 0)
                {
                    //生成主键ID
                    makeId(ref auths);

                    int j = 0;
                    foreach (ESDmAuth auth in auths)
                    {
                        // Each grant's FolderId is overwritten with folderId, so any value the
                        // caller set is ignored.
                        auth.FolderId = folderId;
                        SetWithBO(auth, j);
                        j++;
                    }
                    if (!this.MainTable.Add2DB())
                    {
                        this.SetErr(this.MainTable.ErrInfo);
                        return false;
                    }
                }

                // A failed commit returns false; the finally block still calls EndTrans.
                bool b = this.CommitTrans(ref bBegin);
                if (!b) return false;

                return true;
            }
            catch (Exception e)
            {
                // The exception message is recorded and the transaction is rolled back if this
                // call began it.
                this.SetErr("Error in ESDmAuthRepo.Save: " + e.Message, CESEnum_ErrType.errOther);
                this.RollbackTrans(ref bBegin);
                return false;
            }
            finally
            {
                // Runs on every exit path, including the early returns after a failed Delete or
                // Add2DB.
                this.EndTrans(bBegin);
            }
        }

        /// <summary>
        /// 生成序号ID
        /// </summary>
        /// <param name="auths"></param>
        private void makeId(ref ESDmAuths auths)
        {
            // Counts the grants that still have AuthId 0 and reserves that many ids in one call.
            int cNewId = 0;
            foreach (ESDmAuth auth in auths)
            {
                if (auth.AuthId == 0)
                    cNewId++;
            }
            if (cNewId == 0) return;

            // The returned value is used as the first of cNewId consecutive ids: with ids [0, 40,
            // 0] and a return of 100, the two new grants get 100 and 101 and 40 is kept.
            int seqNo = DBHelper.GetSysId(this.dba, CESEnum_SysId.SysIdAuthId, cNewId);
            int i = 0;
            foreach (ESDmAuth auth in auths)
            {
                if (auth.AuthId == 0)
                {
                    auth.AuthId = seqNo + i;
                    i++;
                }
            }
        }

        /// <summary>
        /// 获取当前用户对目录或档案的权限：r-可读；c-可建；u-可改；d-可删；m-可管理
        /// </summary>
        /// <param name="folderId"></param>
        /// <param name="auth"></param>
        /// <returns></returns>
        public bool GetFolderAuth(ref ESDmFolderUseAuth auth, int folderId)
        {
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();

                // auth is replaced by an all-false object first, so a missing row gives no rights
                // and still returns true.
                auth = new ESDmFolderUseAuth(false, false, false, false, false, false, false);

                CLDBCommon.cESParams para = new CLDBCommon.cESParams();
                para.SetInt(0, "USER_ID", this.st.loginInfo.userId);
                para.SetInt(1, "FOLDER_ID", folderId);
                // Filters the view on the login user's USER_ID and on folderId; only the first row
                // is read.
                CLDBCommon.IESRecordset rs = this.dba.SelectTable("ES_V_DMFOLDER_WITHAUTH", "r,c,u,d,m,SaveAs,OnlineR", para);
                using (rs)
                {
                    if (!rs.eof)
                    {
                        auth.r = (rs.get_fieldsInt("r", 0) == 1);
                        auth.c = (rs.get_fieldsInt("c", 0) == 1);
                        auth.u = (rs.get_fieldsInt("u", 0) == 1);
                        auth.d = (rs.get_fieldsInt("d", 0) == 1);
                        auth.m = (rs.get_fieldsInt("m", 0) == 1);
                        auth.saveAs = (rs.get_fieldsInt("SaveAs", 0) == 1);
                        auth.onlineR = (rs.get_fieldsInt("OnlineR", 0) == 1);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
        }

        /// <summary>
        /// The login user's rights on every folder, or on the folder whose PATH_ID is pathId and those below it.
        /// </summary>
        public bool GetFolderAuth(ref ESDmFolders folders, string pathId)
        {
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();
                // The caller's list is replaced, not added to.
                folders = new ESDmFolders();
                CLDBCommon.cESParams para = new CLDBCommon.cESParams();
                para.SetInt(0, "USER_ID", this.st.loginInfo.userId);
                // The user id goes in as a bound parameter; a non-empty pathId adds a prefix
                // match, for example "001002" becomes "001002%" and matches that folder and every
                // folder whose PATH_ID begins with it.
                string sql = "select FOLDER_ID,PATH_ID,r,c,u,d,m,SaveAs,OnlineR from ES_V_DMFOLDER_WITHAUTH where USER_ID = ?";
                if (!string.IsNullOrEmpty(pathId))
                {
                    sql += " and PATH_ID like ?";
                    para.SetText(1, "PATH_ID", pathId + "%", false, false);
                }
                using (CLDBCommon.IESRecordset rs = this.dba.ExecQuery(sql, para))
                {
                    while (!rs.eof)
                    {
                        ESDmFolder folder = new ESDmFolder();
                        folder.FolderId = rs.get_fieldsInt("FOLDER_ID", 0);
                        folder.PathId = rs.get_fieldsText("PATH_ID", "");
                        folder.UseAuth = new ESDmFolderUseAuth(rs.get_fieldsInt("r", 0) == 1, rs.get_fieldsInt("c", 0) == 1,
                            rs.get_fieldsInt("u", 0) == 1, rs.get_fieldsInt("d", 0) == 1, rs.get_fieldsInt("m", 0) == 1,
                            rs.get_fieldsInt("SaveAs", 0) == 1, rs.get_fieldsInt("OnlineR", 0) == 1);
                        // Each folder is keyed by its FolderId as a string, with FolderId as the
                        // item id.
                        folders.Add(folder.FolderId.ToString(), folder, folder.FolderId);
                        rs.MoveNext();
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
        }

        #endregion
    }
