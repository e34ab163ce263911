/*
 * Handles account-level work on users: loading a user's recent lists and shortcut bar, recording
 * recent items, manager assignment, password checks and changes, department and role changes,
 * option fields, unlocking, clearing passwords, registration and role lookup. Most writing methods
 * fill field values on MainTable or a named sub-table, open a transaction with BeginTrans(ref
 * bSelfTrans), write with Update2DB, Add2DB or Delete, then call CommitTrans and release with
 * EndTrans in a finally block. Methods share the repository's MainTable and sub-table state, so
 * the ClearValues and ClearValuesAndFilter calls before filling decide which rows a write touches.
 * Most methods report failure by calling SetErr and returning false.
 */
using System;
using Newtonsoft.Json;

public partial class ESUserRepo : BOSet
{
    /// <summary>
    /// Fills the passed user in place from three sub-tables, each filtered on u.Id. Any failed
    /// fetch throws, and the catch turns it into SetErr plus false, so a later list is not loaded
    /// once an earlier one fails.
    /// </summary>
    public bool RefreshUiCustom(ref ESUser u)
    {
        try
        {
            // Puts the user id into row 0 of the main table before the sub-tables are read.
            this.MainTable.SetFldValue("UserId", u.Id, u.Id, 0, null, Enum_FldValueState.normal, true, false);

            BOTable t;

            // 最近填报
            t = SubTable("ES_v_RecentOpenTmp");
            // Clearing first keeps values and filters from an earlier call from mixing with this
            // user's filter.
            t.ClearValuesAndFilter();
            t.SetFilter("UserId", u.Id, "=", null, false);
            // Recently opened items are capped at 10 rows, newest first by descending RecNo.
            if (t.GetList(false, "", "RecNo desc", false, 10) == false)
            {
                throw new ESProgException(t.ErrDescription);
            }
            // Runs right after the fetch, so the sub-table holds this user's rows when the helper
            // reads them.
            this.getRecentDgnTmps(ref u, 0);

            // 最近新建
            t = SubTable("ES_v_RecentNewCase");
            t.ClearValuesAndFilter();
            t.SetFilter("UserId", u.Id, "=", null, false);
            // The cap comes from the user's RecentUseNum option and falls back to 10 when it is
            // zero or negative; for example, RecentUseNum 0 gives 10 rows and 25 gives 25 rows.
            if (t.GetList(false, ("" ), "RecNo desc", false, u.Options.RecentUseNum <= 0 ? 10 : u.Options.RecentUseNum) == false)
            {
                throw new ESProgException(t.ErrDescription);
            }
            this.getRecentFillTmps(ref u, 0);

            // bar
            t = SubTable("ES_NewRepBar");
            t.ClearValuesAndFilter();
            t.SetFilter("UserId", u.Id, "=", null, false);
            // Shortcut bar rows come back in RtNo order, which is the order getShortCuts receives
            // them in.
            if (t.GetList(false, "", "RtNo", false, 0 ) == false)
            {
                throw new ESProgException(t.ErrDescription);
            }
            this.getShortCuts(ref u, 0);

            return true;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// Records one recent-use entry through the stored procedure ES_p_SaveURecent and commits at
    /// once on the accessor. The method has no catch block, so an exception from ExecSql or
    /// CommitTrans reaches the caller.
    /// </summary>
    public bool SaveURecent(int userId, Enum_URecType recType, string pk1, int recentUseNum = 10)
    {
        // This form is used for every DBMS type other than SQL Server and MySQL; those two get the
        // variants below.
        string sql = "exec ES_p_SaveURecent ?,?,?,? ";
        if (this.m_oDba.DBMSType == CLDBCommon.DBMSTypes.sqlServer)
        {
            sql = "exec ES_p_SaveURecent (?,?,?,?) ";
        }
        else if(this.m_oDba.DBMSType == CLDBCommon.DBMSTypes.MySql)
        {
            sql = "call ES_p_SaveURecent (?,?,?,?) ";
        }

        // The placeholders are positional, so the parameters must be added in the order userId,
        // recType, pk1, recentUseNum.
        CLDBCommon.cESParams p = new CLDBCommon.cESParams();
        DBHelper.SetCol(ref p, "userId", userId, CLDBCommon.ESDataTypes.ES_INT );
        // The enum is sent as its integer in text form; for example, an enum value of 2 is sent as
        // "2".
        DBHelper.SetCol(ref p, "recType", ((int)recType).ToString() , CLDBCommon.ESDataTypes.ES_CHAR );
        DBHelper.SetCol(ref p, "pk1", pk1, CLDBCommon.ESDataTypes.ES_CHAR);
        DBHelper.SetCol(ref p, "recentUseNum", recentUseNum, CLDBCommon.ESDataTypes.ES_INT );

        this.m_oDba.ExecSql(ref sql, p);
        this.m_oDba.CommitTrans();

        return true;
    }

    /// <summary>
    /// Returns the Pk1 values of one user's recent entries of one type as a comma-separated string,
    /// newest first. Both a failed fetch (with the error set) and an empty result return "", so
    /// only the error state tells them apart.
    /// </summary>
    public string GetURecent( int userId, Enum_URecType recType )
    {
        string ret = "";

        BOTable t = this.SubTable("ES_URecent");

        t.ClearValuesAndFilter();
        t.SetFilter("RecType", ((int)recType).ToString(), "=", null, false);
        t.SetFilter("UserId", userId, "=", null, false);

        if (t.GetList(false, "Pk1", "RecNo desc", false, 0) == false)
        {
            this.SetErr(t.ErrInfo );
            return "";
        }

        if (t.RecordNum == 0)
        {
            return "";
        }

        // A comma goes before every value except the first; rows "12", "7", "3" give "12,7,3".
        for (int i = 0; i < t.RecordNum; i++)
        {
            if (i > 0)
            {
                ret += ",";
            }
            ret += t.GetFldText("Pk1", i);
        }

        return ret;
    }

    /// <summary>
    /// Copies the user's manager settings from ES_UserMgr into u.UserMgr. A failed fetch sets error
    /// 1157 and a missing row sets 1112; in both cases u is left unchanged.
    /// </summary>
    public bool GetManager(ref ESUser u)
    {
        try
        {
            BOTable t = SubTable("ES_UserMgr");
            t.SetFilter("UserId", u.Id);

            if (t.GetOne("") == false)
            {
                this.SetErr(1157);
                return false;
            }

            if (t.RecordNum == 0)
            {
                this.SetErr(1112);
                return false;
            }

            // MgrType is stored as an integer and cast back to the enum here.
            u.UserMgr.MgrType = (CESEnum_MgrType)t.GetFldValue<int>("MgrType");
            u.UserMgr.RoleId = t.GetFldValue<int>("RoleId");
            u.UserMgr.DeptId = t.GetFldValue<int>("DeptId");
            u.UserMgr.MgrId = t.GetFldValue<int>("MgrId");

            return true;
        }
        catch (Exception ex)
        {
            this.SetErr("Error in User.GetManager: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Checks that the manager settings are complete for their type, then writes them to
    /// ES_UserMgr. When a caller's accessor is passed, the method joins that transaction, and the
    /// operation log is written only when no accessor is given.
    /// </summary>
    public bool SetManager(ESUser u, CLDBCommon.IDBAccessor dba = null )
    {
        bool bSelfTrans = false;

        try
        {
            // specificRD needs both RoleId and DeptId, and RoleId is checked first, so when both
            // are zero error 1114 is raised. specificUser needs MgrId. Any other type passes
            // without checks. These throws happen before any transaction is opened, so the catch
            // only records the error.
            switch (u.UserMgr.MgrType)
            {
                case CESEnum_MgrType.specificRD:
                    if (u.UserMgr.RoleId == 0)
                    {
                        throw new ESUserInputException(1114);
                    }
                    else if (u.UserMgr.DeptId == 0)
                    {
                        throw new ESUserInputException(1115);
                    }

                    break;

                case CESEnum_MgrType.specificUser:
                    if (u.UserMgr.MgrId == 0)
                    {
                        throw new ESUserInputException(1116);
                    }

                    break;
            }

            // Joining has to come before BeginTrans so that the transaction call works on the
            // caller's accessor.
            if (dba != null)
            {
                this.JoinTrans(dba);
            }

            this.BeginTrans(ref bSelfTrans);

            BOTable t = SubTable("ES_UserMgr");

            t.SetFldValue("UserId", u.Id, 0, false, null, Enum_FldValueState.normal, true, false, true);
            t.SetFldValue("MgrType", u.UserMgr.MgrType, 0, false, null, Enum_FldValueState.normal, true, false, true );
            t.SetFldValue("RoleId", u.UserMgr.RoleId, 0, false, null, Enum_FldValueState.normal, true, false, true);
            t.SetFldValue("DeptId", u.UserMgr.DeptId, 0, false, null, Enum_FldValueState.normal, true, false, true );
            t.SetFldValue("MgrId", u.UserMgr.MgrId, 0, false, null, Enum_FldValueState.normal, true, false, true );

            t.Update2DB();

            // The detail text joins one message for each non-zero id. With RoleId 3, DeptId 0 and
            // MgrId 9, msgSo becomes ",<1118 text>,<1120 text>" before the leading comma is
            // removed.
            if( dba == null )
            {
                string msgSo = "";

                if( u.UserMgr.RoleId != 0 )
                {
                    msgSo = msgSo + "," + GetErrMsg(1118, u.UserMgr.RoleId.ToString() );
                }
                if (u.UserMgr.DeptId != 0)
                {
                    msgSo = msgSo + "," + GetErrMsg(1119, u.UserMgr.DeptId.ToString());
                }
                if (u.UserMgr.MgrId != 0)
                {
                    msgSo = msgSo + "," + GetErrMsg(1120, u.UserMgr.MgrId.ToString());
                }

                if( msgSo != "" )
                {
                    msgSo = msgSo.Substring(1);
                }

                ESLogItem logItem = new ESLogItem(GetErrMsg(1117), msgSo, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                DBHelper.LogAction(logItem, this.m_oDba, this.m_oConnState );
            }

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// Compares an MD5 value supplied by the caller with the stored password after decrypting it. A
    /// user whose stored password is empty matches only the MD5 of an empty string.
    /// </summary>
    public bool CheckPwdMd5(string userLogin, string pwdMd5)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("UserLogin", userLogin);
        if (this.MainTable.GetOne("UserPwd,PwdType,P2") == false)
        {
            this.SetErr(1131);
            return false;
        }

        string s = this.MainTable.GetFldText("UserPwd");
        // The password type is read here because it decides which stored column holds the
        // encrypted value.
        CESEnum_PwdType pt = (CESEnum_PwdType)this.MainTable.GetFldValue<int>("PwdType");

        if( s == "" )
        {
            s = Pubfunc.MD5_Str("");
        }
        else
        {
            // For the SM3/SM4 type the value to decrypt is taken from P2 instead of UserPwd.
            if (pt == CESEnum_PwdType.IsSM3SM4 )
            {
                s = this.MainTable.GetFldText("P2");
            }
            s = DBHelper.DecryptSM4(s, "");
        }

        // The comparison is an exact, case-sensitive string match.
        return pwdMd5 == s;
    }
    /// <summary>
    /// Checks a plain password by handing it, with the stored UserPwd and PwdType of the login, to
    /// ESUser1.CheckPwd. Error 1131 is set when the fetch fails.
    /// </summary>
    public bool CheckPwd1(string userLogin, string pwd)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("UserLogin", userLogin);
        if (this.MainTable.GetOne("UserPwd,PwdType") == false)
        {
            this.SetErr(1131);
            return false;
        }

        return ESUser1.CheckPwd(pwd, this.MainTable.GetFldText("UserPwd"), (CESEnum_PwdType)this.MainTable.GetFldValue<int>("PwdType") );
    }
    /// <summary>
    /// Checks the additional password of a login against AddPwd using its stored AddPwdType. A null
    /// password is treated as "" before the check.
    /// </summary>
    public bool CheckAddPwd(string userLogin, string pwd)
    {
        if (pwd == null)
        {
            pwd = "";
        }

        this.MainTable.SetFilter("UserLogin", userLogin);
        if (this.MainTable.GetOne("AddPwd,AddPwdType") == false)
        {
            this.SetErr(1131);
            return false;
        }

        string p1 = this.MainTable.GetFldText("AddPwd");
        CESEnum_PwdType pwdType = (CESEnum_PwdType)this.MainTable.GetFldValue<int>("AddPwdType");


        return ESUser1.CheckPwd(pwd, p1, pwdType);
    }

    /// <summary>
    /// Stores a new additional password as the SM3 hash of pwd encrypted with SM4 under
    /// ESUser1.PwdKey. AddPwdType is set to IsSM3SM4 so that CheckAddPwd passes the matching type
    /// to ESUser1.CheckPwd.
    /// </summary>
    public bool SetAddPwd(int userId, string pwd)
    {
        bool bSelfTrans = false;

        try
        {
            this.MainTable.ClearValues();

            // UserId is set in its key form, so row 0 marks which user's record the update
            // addresses.
            this.MainTable.SetFldValue("UserId", userId, userId, 0, null, Enum_FldValueState.normal, true, false);
            this.MainTable.SetFldValue("AddPwd", DBHelper.EncryptSM4(DBHelper.SM3_Str(pwd), ESUser1.PwdKey), 0, false, null, Enum_FldValueState.normal, true, false, true);
            this.MainTable.SetFldValue("AddPwdType", CESEnum_PwdType.IsSM3SM4, 0, false, null, Enum_FldValueState.normal, true, false, true);

            this.BeginTrans(ref bSelfTrans);

            // Only AddPwd and AddPwdType are written, and other columns of the user record are
            // left alone.
            if (this.MainTable.Update2DB(-1, "", "AddPwd,AddPwdType") == false)
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            // Exceptions are reported as error 1177, carrying the exception text.
            this.SetErr(1177,CESEnum_ErrType.Customed, ex.Message);
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }

    }

    /// <summary>
    /// Moves every listed user to newDeptId in one transaction. userIds is a comma list; "4,9"
    /// fills rows 0 and 1 with UserId 4 and 9, both with DeptId newDeptId.
    /// </summary>
    public bool ChgDept( int newDeptId, string userIds)
    {
        this.MainTable.ClearValues();

        string[] aUserId = userIds.Split(',');
        int userId = 0;
        for (int i = 0; i < aUserId.Length; i++)
        {
            // int.Parse runs before the try block, so an empty or non-numeric entry (for example
            // from "4,9,") throws FormatException to the caller without setting an error.
            userId = int.Parse(aUserId[i]);
            this.MainTable.SetFldValue("UserId", userId, userId, i, null, Enum_FldValueState.normal, true, false);
            this.MainTable.SetFldValue("DeptId", newDeptId, i, false, null, Enum_FldValueState.normal, true, false, true);
        }

        bool bSelfTrans = false;

        try
        {
            this.BeginTrans(ref bSelfTrans);

            // Only the DeptId column is written. On failure the transaction is rolled back here,
            // before EndTrans runs in the finally block.
            if (this.MainTable.Update2DB(-1, "", "DeptId") == false)
            {
                this.SetErr(this.MainTable.ErrInfo);
                this.RollbackTrans();
                return false;
            }

            if (this.CommitTrans(ref bSelfTrans) == false)
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }

            return true;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// Works out which roles held by the listed users have no row whose UserDeptIdShouldBe equals
    /// deptId, and adds those roles' ids and names to the ref strings. Each entry is prefixed with
    /// a comma and the first character is stripped at the end, so callers pass empty strings. On a
    /// failed fetch or no rows the strings are left as passed.
    /// </summary>
    public void RoleDeptScope( string userIds, int deptId, ref string roleNames, ref string roleIds)
    {
        string[] aUserId = userIds.Split(',');

        BOTable t = this.SubTable("ES_v_UserDeptShouldBe");
        t.ClearFilter();
        // The "in" filter starts with the first id and the loop adds the rest. An empty userIds
        // gives a single "" entry, and int.Parse throws on it.
        t.SetFilter("UserId", int.Parse(aUserId[0]), "in");

        for (int i = 1; i < aUserId.Length; i++)
        {
            t.AddValue2Filter("UserId", int.Parse(aUserId[i]));
        }

        // Sorting by RoleId places all rows of a role next to each other, which the grouping loop
        // below depends on.
        if (t.GetList(false, "", "RoleId") == false)
        {
            this.SetErr(t.ErrInfo);
            return;
        }

        if (t.RecordNum == 0)
        {
            return;
        }

        // bCommon records whether the current role group has a row matching deptId; cmpRoleId is
        // the role of that group and starts at 0 before any group.
        bool bCommon = false;
        int roleId = 0;
        int cmpRoleId = 0;
        string roleName = "";
        string roleNameCmp = "";
        int userDeptIdShouldBe = 0;

        // Trace with deptId 7 and rows (role 5, dept 2), (5, 7), (8, 3): role 5 matches on its
        // second row, so it is not added when role 8 starts; role 8 never matches and is added
        // after the loop, giving roleIds "8".
        for (int i = 0; i < t.RecordNum; i++)
        {
            roleId = t.GetFldValue<int>("RoleId", i);
            roleName = t.GetFldValue<string>("RoleName", i);

            if (roleId != cmpRoleId)
            {
                // A role group ends when the id changes. It is reported only if none of its rows
                // matched, and the cmpRoleId > 0 test skips the starting value, so a role id of 0
                // or less is never reported.
                if (!bCommon && cmpRoleId > 0)
                {
                    roleIds = roleIds + "," + cmpRoleId.ToString();
                    roleNames = roleNames + "," + roleNameCmp;
                }

                bCommon = false;
                cmpRoleId = roleId;
                roleNameCmp = roleName;
            }
            else
            {
                // Once a group has matched, its remaining rows need no further check.
                if (bCommon)
                {
                    continue;
                }
            }

            userDeptIdShouldBe = t.GetFldValue<int>("UserDeptIdShouldBe", i);
            if (userDeptIdShouldBe == deptId)
            {
                bCommon = true;
            }
        }

        // The loop flushes a group only when the next one begins, so the last group is handled
        // here.
        if (!bCommon && cmpRoleId > 0)
        {
            roleIds = roleIds + "," + cmpRoleId.ToString();
            roleNames = roleNames + "," + roleNameCmp;
        }

        if (roleIds != "")
        {
            roleIds = roleIds.Substring(1);
        }
        if (roleNames != "")
        {
            roleNames = roleNames.Substring(1);
        }
    }

    /// <summary>
    /// Deletes, in one transaction, the ES_UserRole and ES_UserRole_Dept rows for the listed roles
    /// and the listed users. Both arguments are comma lists of integers, and a bad entry throws
    /// inside the try and is turned into SetErr plus false.
    /// </summary>
    public bool DelRole( string sRoleIds, string sUserIds)
    {
        bool bSelfTrans = false;
        try
        {
            string[] aRoles = sRoleIds.Split(',');
            string[] aUserIds = sUserIds.Split(',');

            BOTable tUserRole = this.SubTable("ES_UserRole");
            tUserRole.ClearFilter();

            // Each filter begins with the first list entry, and AddValue2Filter adds the remaining
            // entries to that filter.
            tUserRole.SetFilter("RoleId", int.Parse( aRoles[0] ) , "in");

            for( int i = 1; i < aRoles.Length; i++ )
            {
                tUserRole.AddValue2Filter("RoleId", int.Parse(aRoles[i]) );
            }

            tUserRole.SetFilter("UserId", int.Parse(aUserIds[0]) );
            for (int i = 1; i < aUserIds.Length; i++)
            {
                tUserRole.AddValue2Filter("UserId", int.Parse( aUserIds[i] ) );
            }



            BOTable tUserRoleDept = this.SubTable("ES_UserRole_Dept");
            tUserRoleDept.ClearFilter();

            tUserRoleDept.SetFilter("RoleId", int.Parse(aRoles[0]), "in");
            for (int i = 1; i < aRoles.Length; i++)
            {
                tUserRoleDept.AddValue2Filter("RoleId", int.Parse( aRoles[i]) );
            }
            tUserRoleDept.SetFilter("UserId", int.Parse(aUserIds[0]) );
            for (int i = 1; i < aUserIds.Length; i++)
            {
                tUserRoleDept.AddValue2Filter("UserId", int.Parse(aUserIds[i] ));
            }

            this.BeginTrans(ref bSelfTrans);

            // With ||, the second delete runs only when the first one succeeds.
            if (tUserRole.Delete(true,0, -1) == false || tUserRoleDept.Delete(true, 0, -1) == false )
            {
                this.SetErr(tUserRole.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// Resets the "Admin" login's password once the supplied database password proves usable. The
    /// settings come from server.ini in the application base directory, the password is encrypted
    /// with EncryptInner, and a test connection to ESSystem is made. Only if that connection
    /// succeeds is ChgPwd called with reset set to true.
    /// </summary>
    public bool ResetAdminPwd(string dbPwd, string adminPwd)
    {
        try
        {
            ServerIni ini = new ServerIni();
            ini.Read(AppDomain.CurrentDomain.BaseDirectory + "server.ini");

            string encryPwd = DBHelper.EncryptInner(dbPwd);
            CLDBCommon.DBAgent dba = new CLDBCommon.DBAgent();

            bool ret = dba.CanConnect(ini.dbmsType, ini.dbServer, ini.dbPort, "ESSystem", ini.dbUid, encryPwd, true, ini.driverType, DBHelper.GetDBDriver( ini.dbmsType), "", "", ini.entryDb);
            if (ret == false)
            {
                SetErr(dba.ErrDesc,CESEnum_ErrType.Customed,"");
                return false;
            }

            ret = this.ChgPwd("", adminPwd, "Admin", null, true);
            return ret;
        }
        catch (Exception ex)
        {
            this.SetErr(ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// 改变用户密码
    /// </summary>
    public bool ChgPwd(string oldPwd, string newPwd, string userLogin, CLDBCommon.IDBAccessor dba = null, bool reset = false)
    {
        // dbOld keeps the database name from entry so that the finally block can reconnect to it
        // after a linked user's change.
        bool bSelfTrans = false;
        string dbOld = st.db;
        int linkId = 0;

        try
        {
            this.ClearValues();
            this.MainTable.SetFilter("UserLogin", userLogin);

            // The user is looked up by login; when no user is found the method returns false.
            ESUser u = GetOne(userLogin, CESEnum_KeyName.esByNo);
            if (u == null)
            {
                return false;
            }

            // When reset is true, as ResetAdminPwd passes it, the old password is not verified.
            if (reset == false)
            {
                if ( u.VerifyPwd(oldPwd) == false )
                {
                    this.SetErr(1129);
                    return false;
                }
            }

            // For a linked user (LinkId greater than 0) the repository connects to ESSystem and
            // reloads the user there, so the Dully call and the writes that follow use that
            // database's record.
            linkId = u.LinkId;
            if (u.LinkId > 0)
            {
                this.Connect(this.st, "ESSystem");

                u = GetOne(userLogin, CESEnum_KeyName.esByNo);
            }

            // A false result from Dully ends the change before any transaction is opened.
            if (this.Dully(newPwd, u.Id) == false)
            {
                return false;
            }

            linkId = u.LinkId;
            if (u.LinkId > 0)
            {
                this.Connect(this.st, "ESSystem", "");
            }

            this.BeginTrans(ref bSelfTrans);

            // The hash, type and P2 values written below are read from u after the new password
            // has been assigned to it.
            u.Pwd = newPwd;

            this.MainTable.SetFldValue("UserPwd", u._pwdHash, 0, false, null, Enum_FldValueState.normal, true, false, true);
            this.MainTable.SetFldValue("PwdType", u.PwdType, 0, false, null, Enum_FldValueState.normal, true, false, true);
            this.MainTable.SetFldValue("P2", u._pwd, 0, false, null, Enum_FldValueState.normal, true, false, true);

            // PwdDate is passed as plain text holding the database's system date-time function, so
            // the time comes from the database server. AccessToken is cleared to "".
            this.MainTable.SetFldValue("PwdDate", this.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), 0, false, null, Enum_FldValueState.plainText, true, false, true);
            this.MainTable.SetFldValue("AccessToken", "", 0, false, null, Enum_FldValueState.normal, true, false, true);

            // Each change also adds a row to the password history with the new hash and its type.
            BOTable historyTable = this.SubTable("ES_UserPwdHis");
            historyTable.SetFldValue("UserId", u.Id, 0, false, null, Enum_FldValueState.normal, true, false, true);
            historyTable.SetFldValue("Pwd", u._pwdHash, 0, false, null, Enum_FldValueState.normal, true, false, true);
            historyTable.SetFldValue("PwdType", u.PwdType, 0, false, null, Enum_FldValueState.normal, true, false, true);

            this.MainTable.Update2DB(-1, "", "UserPwd,PwdType,P2,PwdDate,AccessToken");
            historyTable.Add2DB(-1, "UserId,Pwd,PwdType");


            // A linked user's change is logged to the ESSystem system log, with the old database
            // name as a prefix, and is then synced with SyncGlobalUserToApp. A local user instead
            // gets the ES_ImUser update, the operation log and the InvokeOnLogin call.
            if ( u.LinkId > 0 )
            {
                ESSysLogRepo slogRepo = new ESSysLogRepo();
                slogRepo.Connect(this.st, "ESSystem", "");

                slogRepo.Add(new ESLogItem(GetErrMsg(1130), dbOld + ": " + GetErrMsg(1130) + "[" + userLogin + "]", CESEnum_AppNo.SysConsole, CESEnum_LogType.UserOperation, ""));

                this.SyncGlobalUserToApp(u);
            }
            else
            {
                // The same variable is reused here for ES_ImUser, whose row is keyed by ESUserId
                // together with the current AppId.
                historyTable = this.SubTable("ES_ImUser");

                historyTable.ClearValues();
                historyTable.SetFldValue("ESUserId", u.Id, u.Id, 0, null, Enum_FldValueState.normal, true, false);
                historyTable.SetFldValue("AppId", this.m_oConnState.loginInfo.appId, this.m_oConnState.loginInfo.appId, 0, null, Enum_FldValueState.normal, true, false);
                historyTable.SetFldValue("Pwd", u._pwdHash, 0, false, null, Enum_FldValueState.normal, true, false, true);
                historyTable.SetFldValue("PwdType", u.PwdType, 0, false, null, Enum_FldValueState.normal, true, false, true);

                // If this update fails, the exception is caught below and the method returns false
                // with the error set.
                if (historyTable.Update2DB(-1, "ESUserId,AppId", "Pwd,PwdType") == false)
                {
                    throw new ESDBException(historyTable.ErrDescription);
                }

                // When the connection state carries no user id, it is filled from u before
                // LogAction reads it.
                if (m_oConnState.loginInfo.userId == 0)
                {
                    m_oConnState.loginInfo.userId = u.Id;
                    m_oConnState.loginInfo.userLogin = u.Login;
                    m_oConnState.loginInfo.userName = u.Name;
                }

                // 先更新用户信息 再查询日志信息
                ESLogItem logItem = new ESLogItem(GetErrMsg(1130), GetErrMsg(1130), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                DBHelper.LogAction(logItem, this.m_oDba, this.m_oConnState );
                this.InvokeOnLogin(u, false, true, true);
            }

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);

            // linkId is set only after the first lookup, and for a linked user this reconnects to
            // dbOld even when the change failed.
            if (linkId > 0)
            {
                this.Connect(this.st, dbOld, "");
            }
        }
    }

    /// <summary>
    /// Returns the options of one user, or null when the fetch of the ES_UserOption columns fails.
    /// The fetched values are read through getOption into a temporary ESUser, and only its Options
    /// are returned.
    /// </summary>
    public CESType_UserOption GetOption(int userId)
    {
        this.ClearErr();
        this.ClearValuesAndFilter();

        string colList = "ES_UserOption";

        this.MainTable.SetFilter("UserId", userId);
        bool b = this.GetOne(true, colList, "UserId", true);
        if (b == false)
        {
            return null;
        }

        ESUser u = new ESUser();
        this.getOption(ref u, 0 );
        return u.Options;
    }


    /// <summary>
    /// Writes a whole option set to ES_UserOption. InitOptionData fills the sub-table's values
    /// before the transaction opens, and Update2DB then writes what was filled.
    /// </summary>
    public bool SetOption(CESType_UserOption uo, int userId)
    {
        bool bSelfTrans = false;

        try
        {
            this.InitOptionData(uo, userId, 0);
            this.BeginTrans(ref bSelfTrans);

            BOTable t = this.SubTable("ES_UserOption");
            bool b = t.Update2DB();
            if (b == false)
            {
                this.SetErr(t.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in User.SetOption: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// Replaces the user's shortcut bar from rtIds through InitNewRepBarData and UpdateSubTable,
    /// then logs the change inside the same transaction before committing.
    /// </summary>
    public bool SetShortcuts( string rtIds, int userId)
    {
        bool bSelfTrans = false;

        try
        {
            this.InitNewRepBarData(rtIds, userId);

            this.BeginTrans(ref bSelfTrans);

            if ( this.UpdateSubTable("ES_NewRepBar") == false)
            {
                return false;
            }

            // 记日志。
            ESLogItem logItem = new ESLogItem(this.GetErrMsg(1152), GetErrMsg(1153, userId.ToString() ), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            DBHelper.LogAction(logItem, this.m_oDba, this.m_oConnState);

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in User.SetShortCut: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// Sets one integer column of a user's ES_UserOption row. colName is both the field that is set
    /// and the only column written, so it must name a column of that table.
    /// </summary>
    public bool SetOnTime( int userId, string colName, int colValue)
    {
        bool bSelfTrans = false;

        try
        {
            BOTable t = this.SubTable("ES_UserOption");
            t.ClearValues();

            t.SetFldValue("UserId", userId, userId, 0, null, Enum_FldValueState.normal, true, false);
            t.SetFldValue(colName, colValue, 0, false, null, Enum_FldValueState.normal, true, false, true);

            this.BeginTrans(ref bSelfTrans);
            t.Update2DB(-1, "", colName);
            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in User.SetOnTime: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// Prepares MainTable for a single-user update. If it already holds exactly one row for userId,
    /// its values are kept, including fields set earlier. Otherwise the values are cleared and
    /// UserId is set: in its key form when bPk is true, and as a normal field otherwise. Every call
    /// in this file uses the default, true.
    /// </summary>
    private void LockInfoToMainTable( int userId, bool bPk = true)
    {
        if (MainTable.RecordNum == 1)
        {
            if (MainTable.GetFldValue<int>("UserId", 0) == userId)
            {
                return;
            }
        }

        this.MainTable.ClearValues();
        if (bPk)
        {
            this.MainTable.SetFldValue("UserId", userId, userId, 0, null, Enum_FldValueState.normal, true, false);
        }
        else
        {
            this.MainTable.SetFldValue("UserId", userId, 0, false, null, Enum_FldValueState.normal, true, false, true);
        }
    }


    /// <summary>
    /// Sets the account state back to normal and clears LockDate, then logs message 1146 with
    /// userName, or with the id when no name is given. A failed update or log returns false without
    /// committing.
    /// </summary>
    public bool UnlockUser(int userId, string userName = "")
    {
        bool bSelfTrans = false;

        try
        {
            this.LockInfoToMainTable(userId);

            this.MainTable.SetFldValue("AccState", CESEnum_AccState.normal, 0, false, null, Enum_FldValueState.normal, true, false, true);
            // The isNull state marks the column to be written as NULL.
            this.MainTable.SetFldValue("LockDate", "null", 0, false, null, Enum_FldValueState.isNull, true, false, true);

            this.BeginTrans(ref bSelfTrans);

            if (this.MainTable.Update2DB(-1, "", "AccState,LockDate") == false)
            {
                return false;
            }

            if (this.LogAction(1146, GetErrMsg(1146, userName == "" ? userId.ToString() : userName), CESEnum_AppNo.AdminConsole, CESEnum_LogType.UserOperation, "") == false)
            {
                return false;
            }
            
            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in User.UnlockUser: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// 清除密码
    /// </summary>
    public bool ClearPwd(int userId, string userName = "")
    {
        // Sets UserPwd, LstLoginTime and P2 to NULL, clears the current app's ES_ImUser password
        // and logs the action. Failed updates throw and are caught below.
        bool bSelfTrans = false;

        try
        {
            this.LockInfoToMainTable(userId);

            this.MainTable.SetFldValue("UserPwd", "null", 0, false, null, Enum_FldValueState.isNull, true, false, true);
            this.MainTable.SetFldValue("LstLoginTime", "null", 0, false, null, Enum_FldValueState.isNull, true, false, true);
            this.MainTable.SetFldValue("P2", null, 0, false, null, Enum_FldValueState.isNull, true, false, true);

            this.BeginTrans(ref bSelfTrans);

            if (this.MainTable.Update2DB(-1, "", "UserPwd,LstLoginTime,P2") == false)
            {
                throw new ESDBException(MainTable.ErrDescription);
            }

            BOTable t = this.SubTable("ES_ImUser");

            t.ClearValues();
            t.SetFldValue("ESUserId", userId, userId, 0, null, Enum_FldValueState.normal, true, false);
            t.SetFldValue("AppId", this.m_oConnState.loginInfo.appId, this.m_oConnState.loginInfo.appId, 0, null, Enum_FldValueState.normal, true, false);
            t.SetFldValue("Pwd", null, 0, false, null, Enum_FldValueState.isNull, true, false, true);

            if (t.Update2DB(-1, "ESUserId,AppId", "Pwd") == false)
            {
                throw new ESDBException(t.ErrDescription);
            }

            // The log title uses message 1148 and the detail uses message 1149.
            if (this.LogAction(1148, GetErrMsg(1149, userName == "" ? userId.ToString() : userName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "") == false)
            {
                return false;
            }

            // 清除密码 兼容IM
            ESUser u = GetOne(userId);
            u.Pwd = "";
            this.InvokeOnLogin(u, false, true, true);

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in User.ClearPwd: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }

    /// <summary>
    /// Writes only the ShowField column of the user's ES_UserOption row, keyed by userId.
    /// </summary>
    public bool SetShowField(int userId, string showField, string userName = "")
    {
        bool bSelfTrans = false;

        try
        {
            BOTable t = this.SubTable("ES_UserOption");
            t.ClearValues();

            t.SetFldValue("UserId", userId, userId, 0,null, Enum_FldValueState.normal, true, false);
            t.SetFldValue("ShowField", showField, 0, false, null, Enum_FldValueState.normal, true, false, true);

            this.BeginTrans(ref bSelfTrans);

            if (t.Update2DB(-1, "", "ShowField") == false)
            {
                this.SetErr(t.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref bSelfTrans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in User.SetShowField: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(bSelfTrans);
        }
    }


    /// <summary>
    /// Copies u into row 0 of MainTable and runs the table's uniqueness check on that row. msg is
    /// set only when the check fails and is otherwise left as passed.
    /// </summary>
    public bool CheckUnique(ESUser u, ref string msg )
    {
        this.ClearValues();

        this.setWithBO(u, false, false, 0);

        bool b = this.MainTable.CheckUnique(0, true);

        if (b == false)
        {
            msg = this.MainTable.ErrDescription;
        }

        return b;
    }


    // 用户注册
    public bool Reg(ref ESUser u)
    {
        // A new registration is saved as waiting with its account awaiting audit.
        u.RegState = CESEnum_UserRegState.waiting;
        u.AccState = (int)CESEnum_AccState.waitAudit;

        ESAddPropSettingRepo apsRepo = new ESAddPropSettingRepo();
        apsRepo.Connect(this.st);

        int recordNum = 0;
        ESAddPropSettings ESAddPropSettings = apsRepo.GetAll(ref recordNum);

        ESHomeRepo hRepo = new ESHomeRepo();
        hRepo.Connect(this.st);
        ESHome home = hRepo.GetOne();

        // SynLogin and ExitOnNewLogin are copied from the home UI options before saving, so every
        // registration starts with the site-wide values.
        u.SynLogin = home.UiOption.SynLogin;
        u.ExitOnNewLogin = home.UiOption.ExitOnNewLogin;

        // If Save fails it returns false, and nothing is logged and no messages are sent.
        if (this.Save(ref u) == false)
        {
            return false;
        }

        this.LogAction(21200, GetErrMsg(21201, u.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", true, "");

        this.SendRegAuditMsg(u);

        return true;
    }


    /// <summary>
    /// Sends a registration-audit message through the IM queue, only when the system setting UseIm
    /// is on. Recipients are user 1 plus the users in t1 after the Administrators and Dept Admin
    /// queries; the second query is limited to the new user's department. When user 1 is not found,
    /// no message is sent.
    /// </summary>
    private void SendRegAuditMsg(ESUser u)
    {
        ESSysSettingRepo ssr = new ESSysSettingRepo();
        ssr.Connect(this.st);
        var ss = ssr.GetOne();
        if (ss.UseIm)
        {
            ESUsers us = new ESUsers();

            ESUser u_admin = this.GetOne(1);
            if( u_admin == null )
            {
                return;
            }
            us.Add(u_admin.Login, u_admin, u_admin.Id);

            // Administrators
            BOTable t1 = SubTable("ES_v_UserRole");
            t1.ClearValuesAndFilter();
            t1.SetFilter("RoleName", "Administrators", "=", null, false);
            t1.GetList(true, "UserId,UserName,UserLogin", "", false, 0, false );

            t1.ClearFilter();
            t1.SetFilter("RoleName", "Dept Admin", "=", null, false);
            t1.SetFilter("DeptId", u.DeptId, "=", null, false);
            t1.GetList(true, "UserId,UserName,UserLogin", "", true, 0, false );

            if (t1.RecordNum > 0)
            {
                int i;
                for (i = 0; i < t1.RecordNum; i++)
                {
                    // Recipients are keyed by login, so a user returned by both role queries, or
                    // who is user 1, gets one message.
                    if (us.ContainsKey(t1.GetFldValue<string>("UserLogin", i)) == false)
                    {
                        ESUser u1 = new ESUser();
                        u1.Id = t1.GetFldValue<int>("UserId", i);
                        u1.Name = t1.GetFldValue<string>("UserName", i);
                        u1.Login = t1.GetFldValue<string>("UserLogin", i);
                        us.Add(u1.Login, u1, u1.Id);
                    }
                }
            }

            ESImQ imQ = new ESImQ();
            imQ.Connect(this.st);

            string msgBody = GetErrMsg(21222, u.Name);
            // One timestamp is taken for all messages, so CreTime and SendTime are equal for every
            // recipient.
            DateTime dt = DateTime.Now;

            foreach (ESUser u1 in us)
            {
                CESType_Im im1 = new CESType_Im()
                {
                    AppId = this.st.loginInfo.appId,
                    ImBody = msgBody,
                    TaskId = 0,
                    UserId = u1.Id,
                    UserName = u1.Name,
                    UserLogin = u1.Login,
                    CreTime = dt,
                    SendTime = dt,
                    SourceType = CESEnum_ImQSourceType.regAudit,
                    Target = CESEnum_ImQTarget.client,
                    FromDisp = "system"
                };
                imQ.Push(im1, true, true);
            }
        }
    }

    /// <summary>
    /// Returns the user's roles straight from ESUserRoleRepo.GetList, so a failed lookup gives null
    /// without setting an error on this repository.
    /// </summary>
    public ESUserRoles GetRoles( int userId )
    {
        ESUserRoleRepo r = new ESUserRoleRepo();
        r.Connect(this.m_oConnState);
        var rs = r.GetList(userId, true, false);
        return rs;
    }

    /// <summary>
    /// 获取用户的角色列表SET
    /// </summary>
    public bool GetRoles(ref ESUser u)
    {
        // The role repository uses this repository's connection state.
        ESUserRoleRepo r = new ESUserRoleRepo();

        r.Connect(this.m_oConnState );

        ESUserRoles userRoles = r.GetList( u.Id, true, false );
        // A null list copies the role repository's error here, and u.Roles is left unchanged.
        if( userRoles == null )
        {
            this.SetErr(r.ErrInfo);
            return false;
        }

        u.Roles = userRoles;
        return true;
    }


}
