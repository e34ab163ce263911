/*
 * Maps folder authorization rows to ESDmAuth objects and back through the BOSet table framework.
 * Init_ registers the ES_DMAUTH main table and three sub tables: the repository manager table and
 * two views with the same columns as the main table. The read paths filter one table or view by
 * folder id, turn each row into an ESDmAuth with _GetBO, and then resolve department ids to names
 * through a shared ESDeptRepo. The write paths, Save and SaveManager, delete every row for the
 * folder or repository and insert the new set inside one transaction, and Save first reserves ids
 * for new grants. Each query and save method starts with ClearErr and ClearValuesAndFilter so that
 * filters and values from an earlier call do not carry over. Failures are reported through SetErr
 * together with a false or null return.
 */
using System;
using CLDBCommon;
using ESEnum;
using ES.Core3;

internal class ESDmAuthRepo : BOSet
{
    /// <summary>
    /// Used only by _GetAuth to turn department ids into names; JoinTrans connects it to this
    /// repository's st.
    /// </summary>
    private ESDeptRepo m_oESDeptRepo = new ESDeptRepo();

    internal ESDmAuthRepo()
    {
        Init_();
    }

    protected override void Init_()
    {
        SetMainTable("ES_DMAUTH", "ES_V_DMAUTH", "", "", "", "");

        //数据表结构
        AddFldInMain("AUTH_ID", ESDataTypes.kLong, "", "", 0, true, CESEnum_SysId.kNone);
        AddFldInMain("FOLDER_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("USER_OR_ROLE", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("USER_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("ROLE_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("DEPT_SCOPE", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("DEPT_IDS", ESDataTypes.kString, "", "", 500, false, CESEnum_SysId.kNone);
        // R, C, U, D, SaveAs and OnlineR are stored as longs; _GetBO reads each one as true only
        // when the stored value is exactly 1.
        AddFldInMain("R", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("C", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("U", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("D", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("SaveAs", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        AddFldInMain("OnlineR", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone);
        // ROLE_NAME and USER_NAME take an extra true argument, and _SetBO never writes them, so
        // they are only filled by reads.
        AddFldInMain("ROLE_NAME", ESDataTypes.kString, "", "", 0, false, CESEnum_SysId.kNone, true);
        AddFldInMain("USER_NAME", ESDataTypes.kString, "", "", 0, false, CESEnum_SysId.kNone, true);

        MainTable.AddAk("FOLDER_ID,USER_OR_ROLE,USER_ID,ROLE_ID,DEPT_SCOPE");

        //子集可接受的列
        AddSubTable("ES_DMMANAGE", "ES_V_DMMANAGE", "", "", false, BOSet.Enum_SaveAction.kNone, BOSet.Enum_RelaType.oneToMore, "", "");  //仓库管理员
        AddFldInSub("ES_DMMANAGE", "REPOSITORY_ID", ESDataTypes.kLong, "", "", 0, true, CESEnum_SysId.kNone, false, "", true);
        AddFldInSub("ES_DMMANAGE", "USER_ID", ESDataTypes.kLong, "", "", 0, true, CESEnum_SysId.kNone, false, "", true);
        AddFldInSub("ES_DMMANAGE", "USER_NAME", ESDataTypes.kString, "", "", 0, false, CESEnum_SysId.kNone, true, "", true);
        // Same columns as the main table, so _GetBO can read its rows unchanged; GetManagerAuth
        // queries it by folder.
        AddSubTable("ES_V_DMMANAGE_FOLDER_RW", "", "", "", false, BOSet.Enum_SaveAction.kNone, BOSet.Enum_RelaType.oneToMore, "", "");  //仓库管理员可进行读写的授权
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "AUTH_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "FOLDER_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_OR_ROLE", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "ROLE_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "DEPT_SCOPE", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "DEPT_IDS", ESDataTypes.kString, "", "", 500, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "R", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "C", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "U", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "D", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "SaveAs", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "OnlineR", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "ROLE_NAME", ESDataTypes.kString, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMMANAGE_FOLDER_RW", "USER_NAME", ESDataTypes.kString, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        // Queried by GetAllOnDesign when getInheritanceAuth is true, instead of the main table.
        AddSubTable("ES_V_DMAUTH_ALL", "", "", "", false, BOSet.Enum_SaveAction.kNone, BOSet.Enum_RelaType.oneToMore, "", "");  //包括父元素的所有权限
        AddFldInSub("ES_V_DMAUTH_ALL", "AUTH_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "FOLDER_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "USER_OR_ROLE", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "USER_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "ROLE_ID", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "DEPT_SCOPE", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "DEPT_IDS", ESDataTypes.kString, "", "", 500, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "R", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "C", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "U", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "D", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "SaveAs", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "OnlineR", ESDataTypes.kLong, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "ROLE_NAME", ESDataTypes.kString, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
        AddFldInSub("ES_V_DMAUTH_ALL", "USER_NAME", ESDataTypes.kString, "", "", 0, false, CESEnum_SysId.kNone, false, "", true, "");
    }

    /// <summary>
    /// Row mapping is done by _SetBO and _GetBO, which take an explicit row index, so this override
    /// and SetBO_ below have empty bodies.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    /// <summary>
    /// Writes one grant into main-table row index. AuthId must already be set, which is why Save
    /// calls GetAuthIds first. Names are not written.
    /// </summary>
    private void _SetBO(ESDmAuth x, int index = 0)
    {
        MainTable.SetFldValue("AUTH_ID", x.AuthId, index);
        MainTable.SetFldValue("FOLDER_ID", x.FolderId, index);
        MainTable.SetFldValue("USER_OR_ROLE", x.UserOrRole, index);
        MainTable.SetFldValue("USER_ID", x.UserId, index);
        MainTable.SetFldValue("ROLE_ID", x.RoleId, index);
        MainTable.SetFldValue("DEPT_SCOPE", x.DeptScope, index);
        MainTable.SetFldValue("DEPT_IDS", x.DeptIds, index);
        MainTable.SetFldValue("R", x.R, index);
        MainTable.SetFldValue("C", x.C, index);
        MainTable.SetFldValue("U", x.U, index);
        MainTable.SetFldValue("D", x.D, index);
        MainTable.SetFldValue("SaveAs", x.SaveAs, index);
        MainTable.SetFldValue("OnlineR", x.OnlineR, index);
    }

    /// <summary>
    /// SaveManager calls this with indexes 0 to n-1 so that every new manager row sits in the sub
    /// table before a single Add2DB.
    /// </summary>
    private void _SetBO_Manage(int repositoryId, int userId, int index = 0)
    {
        BOTable t;
        t = SubTable("ES_DMMANAGE");
        t.SetFldValue("REPOSITORY_ID", repositoryId, index);
        t.SetFldValue("USER_ID", userId, index);
    }

    /// <summary>
    /// Works on any table with the main table's columns. The result is marked ExistsInDB, and a
    /// flag stored as any value other than 1 reads as false.
    /// </summary>
    private ESDmAuth _GetBO(BOTable t, int index = 0)
    {
        ESDmAuth x = new ESDmAuth();
        x.ExistsInDB = true;
        x.AuthId = t.GetFldValue<int>("AUTH_ID", index);
        x.FolderId = t.GetFldValue<int>("FOLDER_ID", index);
        x.UserOrRole = t.GetFldValue<int>("USER_OR_ROLE", index);
        x.UserId = t.GetFldValue<int>("USER_ID", index);
        x.RoleId = t.GetFldValue<int>("ROLE_ID", index);
        x.DeptScope = t.GetFldValue<int>("DEPT_SCOPE", index);
        x.DeptIds = t.GetFldValue<string>("DEPT_IDS", index);
        x.R = t.GetFldValue<int>("R", index) == 1;
        x.C = t.GetFldValue<int>("C", index) == 1;
        x.U = t.GetFldValue<int>("U", index) == 1;
        x.D = t.GetFldValue<int>("D", index) == 1;
        x.SaveAs = t.GetFldValue<int>("SaveAs", index) == 1;
        x.OnlineR = t.GetFldValue<int>("OnlineR", index) == 1;
        x.RoleName = t.GetFldValue<string>("ROLE_NAME", index);
        x.UserName = t.GetFldValue<string>("USER_NAME", index);
        return x;
    }

    /// <summary>
    /// Replaces the whole manager list of a repository. Example: userIds "5,7" deletes the
    /// repository's rows, then fills row 0 with (repositoryId, 5) and row 1 with (repositoryId, 7).
    /// An empty userIds fails with R1000 before the transaction starts, so nothing is deleted.
    /// </summary>
    internal bool SaveManager(int repositoryId, string userIds)
    {
        BOTable t;
        string[] arrUserId;
        bool isTransOk = false;
        try
        {
            base.ClearErr();
            ClearValuesAndFilter();
            if (string.IsNullOrEmpty(userIds))
            {
                SetErr(ResourceExternal.LoadResString("R1000"), ESEnum.CESEnum_ErrType.kErrInternal);
                return false;
            }
            // The transaction starts before the delete so that the delete and the insert commit or
            // roll back together.
            BeginTrans(ref isTransOk);
            t = SubTable("ES_DMMANAGE");
            t.SetFilter("REPOSITORY_ID", repositoryId);
            if (!t.Delete(true, 0, -1))
            {
                SetErr(t.ErrInfo);
                RollbackTrans(ref isTransOk);
                return false;
            }

            // Clears the repository filter and the old values so that only the new rows are filled
            // and inserted.
            t.ClearValuesAndFilter();
            arrUserId = userIds.Split(',');
            for (int i = 0; i < arrUserId.Length; i++)
            {
                // int.Parse throws on an id that is not numeric or is blank (e.g. "1,,2"); the
                // catch then reports it and rolls the delete back.
                _SetBO_Manage(repositoryId, int.Parse(arrUserId[i]), i);
            }

            if (!t.Add2DB())
            {
                SetErr(t.ErrInfo);
                RollbackTrans(ref isTransOk);
                return false;
            }
            // The commit result is the return value; the finally block passes isTransOk to
            // EndTrans on every path.
            return CommitTrans(ref isTransOk);
        }
        catch (Exception e)
        {
            SetErr(e);
            RollbackTrans(ref isTransOk);
            return false;
        }
        finally
        {
            EndTrans(isTransOk);
        }
    }

    /// <summary>
    /// Appends each manager's id and name to userIds and userNames through f_appItemToList with a
    /// comma separator. The existing contents of the ref strings are kept. Returns true even when
    /// the repository has no managers.
    /// </summary>
    internal bool GetManager(int repositoryId, ref string userIds, ref string userNames)
    {
        try
        {
            base.ClearErr();
            ClearValuesAndFilter();

            BOTable t = SubTable("ES_DMMANAGE");
            t.SetFilter("REPOSITORY_ID", repositoryId);
            IESRecordset rst = t.GetRs();
            // The using block disposes the recordset even if reading a field throws.
            using (rst)
            {
                while (!rst.eof)
                {
                    Pubfunc.f_appItemToList(rst.get_fields("USER_ID", System.Reflection.Missing.Value).ToString(), ref userIds, ",");
                    Pubfunc.f_appItemToList(rst.get_fields("USER_NAME", System.Reflection.Missing.Value).ToString(), ref userNames, ",");
                    rst.MoveNext();
                }
            }
            return true;
        }
        catch (Exception e)
        {
            this.SetErr(e);
            return false;
        }
    }

    /// <summary>
    /// Returns the folder's grants from the manager read-write view, or null on failure with the
    /// error set either by _GetAuth or by the catch.
    /// </summary>
    internal ESDmAuths GetManagerAuth(int folderId)
    {
        try
        {
            base.ClearErr();
            ClearValuesAndFilter();
            return _GetAuth(folderId, "ES_V_DMMANAGE_FOLDER_RW");
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }

    /// <summary>
    /// Adds the folder's grants to the existing auths list instead of replacing it. If auths is
    /// null and rows are found, AddRange throws and the catch returns false.
    /// </summary>
    internal bool GetAllOnDesign(int folderId, bool getInheritanceAuth, ref ESDmAuths auths)
    {
        try
        {
            base.ClearErr();
            ClearValuesAndFilter();

            // "ES_V_DMAUTH" is the one name that _GetAuth maps to MainTable.
            string tName = getInheritanceAuth ? "ES_V_DMAUTH_ALL" : "ES_V_DMAUTH";
            ESDmAuths a = _GetAuth(folderId, tName);
            if (a == null)
            {
                return false;
            }
            if (a.Count > 0)
            {
                auths.AddRange(a);
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }

    /// <summary>
    /// Loads every row of the named table for folderId. Returns null if GetList fails and an empty
    /// collection if there are no rows. Otherwise a first pass builds the grants and merges their
    /// department ids into one set, one ESDeptRepo.GetList call fetches those departments, and a
    /// second pass appends each grant's department names.
    /// </summary>
    private ESDmAuths _GetAuth(int folderId, string tName)
    {
        ESDmAuths auths = new ESDmAuths();
        BOTable t;
        // Any other name must be a sub table registered in Init_.
        if (tName == "ES_V_DMAUTH")
        {
            t = MainTable;
        }
        else
        {
            t = SubTable(tName);
        }
        t.SetFilter("FOLDER_ID", folderId);
        if (!t.GetList())
        {
            SetErr(t.ErrInfo);
            return null;
        }
        if (t.RecordNum == 0)
        {
            return auths;
        }

        string deptIds = "";
        ESDmAuth ba;
        for (int i = 0; i < t.RecordNum; i++)
        {
            ba = _GetBO(t, i);
            auths.Add(ba);
            // Grants with DeptScope 0 add no ids to the merged set, even if DeptIds is filled.
            if (ba.DeptScope != 0 && !string.IsNullOrEmpty(ba.DeptIds))
            {
                Pubfunc.f_mergeSet(ba.DeptIds, ref deptIds, ',');
            }
        }

        // Example: a grant with DeptIds "3,8" where depts holds only department 3 gets just
        // department 3's name in DeptNames. An id that is not numeric makes int.Parse throw, and
        // the caller's catch reports it.
        if (!string.IsNullOrEmpty(deptIds))
        {
            ESDepts depts = this.m_oESDeptRepo.GetList(deptIds);
            string[] arr;
            ESDept d;
            foreach (ESDmAuth i in auths)
            {
                if (!string.IsNullOrEmpty(i.DeptIds))
                {
                    arr = i.DeptIds.Split(',');
                    foreach (string j in arr)
                    {
                        if (depts.ContainsId(int.Parse(j)))
                        {
                            d = depts.ItemById(int.Parse(j));
                            Pubfunc.f_appItemToList(d.Name, ref i.DeptNames, ",");
                        }
                    }
                }
            }
        }
        return auths;
    }

    /// <summary>
    /// Replaces every grant of folderId with auths in one transaction. Each FolderId is overwritten
    /// with folderId, and each grant with AuthId 0 gets a new id. An empty auths only deletes the
    /// folder's grants.
    /// </summary>
    internal bool Save(int folderId, ESDmAuths auths)
    {
        bool isTransOk = false;
        try
        {
            base.ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref isTransOk);

            MainTable.SetFilter("FOLDER_ID", folderId);
            // The finally block still calls EndTrans with isTransOk on this early return.
            if (!MainTable.Delete(true, 0, -1))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            if (auths.Count > 0)
            {
                GetAuthIds(ref auths);  //构建授权ID
                // i gives main-table rows 0 to n-1 in list order, so a single Add2DB inserts them
                // all.
                int i = 0;
                foreach (ESDmAuth x in auths)
                {
                    x.FolderId = folderId;
                    _SetBO(x, i);
                    i += 1;
                }
                if (!MainTable.Add2DB())
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
            }
            bool ret = CommitTrans(ref isTransOk);
            if (!ret) { return false; }
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESDmAuthRepo.Save: " + e.Message);
            RollbackTrans(ref isTransOk);
            return false;
        }
        finally
        {
            EndTrans(isTransOk);
        }
    }

    /// <summary>
    /// Passes st to m_oESDeptRepo.Connect so that the department lookup in _GetAuth runs through
    /// the same st as this repository.
    /// </summary>
    internal void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        m_oESDeptRepo.Connect(st);
    }

    /// <summary>
    /// Reserves one block of ids for the grants whose AuthId is 0 and treats the value returned by
    /// GetSysId as the first id of that block. Example: with AuthIds 0, 12, 0, m is 2; if GetSysId
    /// returns 100, the grants become 100, 12 and 101.
    /// </summary>
    private void GetAuthIds(ref ESDmAuths auths)
    {
        int m = 0;
        foreach (ESDmAuth x in auths)
        {
            if (x.AuthId == 0)
            {
                m += 1;
            }
        }
        // GetSysId is not called when every grant already has an id.
        if (m == 0)
        {
            return;
        }
        int authId = DBHelper.GetSysId(dba, ESEnum.CESEnum_SysId.kDmAuth, m);
        int a = 0;
        foreach (ESDmAuth x in auths)
        {
            if (x.AuthId == 0)
            {
                x.AuthId = authId + a;
                a += 1;
            }
        }
    }

    /// <summary>
    /// Reads the logged-in user's effective rights on one folder. x is first reset to all false, so
    /// a missing row means no rights and the method still returns true. Only the first row is read.
    /// </summary>
    public bool GetFolderUseAuth(ref ESDmFolderUseAuth x,int folderId)
    {
        try
        {
            this.ClearErr();
            ClearValuesAndFilter();

            x = new ESDmFolderUseAuth(false, false, false, false, false, false, false);
            cESParams sqlPara = new cESParams();
            // Parameters 0 and 1 filter the view by the logged-in user and the folder.
            sqlPara.SetInt(0, "USER_ID", st.loginInfo.userId);
            sqlPara.SetInt(1, "FOLDER_ID", folderId);
            IESRecordset rst = dba.SelectTable("ES_V_DMFOLDER_WITHAUTH", "r,c,u,d,m,SaveAs,OnlineR", sqlPara, null, null, null);
            using (rst)
            {
                if (!rst.eof)
                {
                    x.r = rst.get_fieldsInt("r", 0) == 1;
                    x.c = rst.get_fieldsInt("c", 0) == 1;
                    x.u = rst.get_fieldsInt("u", 0) == 1;
                    x.d = rst.get_fieldsInt("d", 0) == 1;
                    x.m = rst.get_fieldsInt("m", 0) == 1;
                    x.saveAs = rst.get_fieldsInt("SaveAs", 0) == 1;
                    x.onlineR = rst.get_fieldsInt("OnlineR", 0) == 1;
                }
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }

    /// <summary>
    /// Replaces folders with every folder the logged-in user has a row for in the view, each with
    /// its rights. When pathId is given, the list is limited to that path and the folders below it.
    /// </summary>
    public bool GetFolderUseAuth(ref ESDmFolders folders, string pathId)
    {
        try
        {
            this.ClearErr();
            ClearValuesAndFilter();
            folders = new ESDmFolders();
            ESDmFolder folder = new ESDmFolder();
            // On SQL Server PATH_ID is a hierarchyid, so it is converted to text with ToString()
            // so that get_fieldsText reads a string.
            string sql = string.Format("select FOLDER_ID,{0},r,c,u,d,m,SaveAs,OnlineR from ES_V_DMFOLDER_WITHAUTH where USER_ID = {1}",
                (st.dbmsType == DBMSTypes.SqlServer ? "PATH_ID.ToString() as PATH_ID" : "PATH_ID"), st.loginInfo.userId);
            if (!string.IsNullOrEmpty(pathId))
            {
                // Doubling single quotes keeps pathId inside the SQL string literal.
                string safePathId = pathId.Replace("'", "''");
                if (st.dbmsType == DBMSTypes.SqlServer)
                {
                    // IsDescendantOf is also true for the node itself, so the folder at pathId is
                    // included.
                    sql += " and PATH_ID.IsDescendantOf(hierarchyid::Parse('" + safePathId + "')) = 1";
                }
                else
                {
                    // A prefix match: for example, pathId "1/2/" matches a stored "1/2/" and
                    // "1/2/5/".
                    sql += " and PATH_ID like '" + safePathId + "%'";
                }
            }
            IESRecordset rst = dba.ExecQuery(sql, null);
            using (rst)
            {
                if (!rst.eof)
                {
                    while (!rst.eof)
                    {
                        folder = new ESDmFolder();
                        folder.FolderId = rst.get_fieldsInt("FOLDER_ID", 0);
                        folder.PathId = rst.get_fieldsText("PATH_ID", "");
                        folder.UseAuth.r = rst.get_fieldsInt("r", 0) == 1;
                        folder.UseAuth.c = rst.get_fieldsInt("c", 0) == 1;
                        folder.UseAuth.u = rst.get_fieldsInt("u", 0) == 1;
                        folder.UseAuth.d = rst.get_fieldsInt("d", 0) == 1;
                        folder.UseAuth.m = rst.get_fieldsInt("m", 0) == 1;
                        folder.UseAuth.saveAs = rst.get_fieldsInt("SaveAs", 0) == 1;
                        folder.UseAuth.onlineR = rst.get_fieldsInt("OnlineR", 0) == 1;
                        // Each folder is keyed by its id as text and also registered under its
                        // numeric id.
                        folders.Add(folder.FolderId.ToString(), folder, folder.FolderId);
                        rst.MoveNext();
                    }
                }
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
    }
}
