/*
 * Reads and writes one global security row (Id 1) in the ES_GlobalSafe table, split into a
 * login/password rule and an access-control rule. Init_ declares the columns. Each getter filters
 * to Id 1 through _getone and maps row 0 of MainTable into a rule object. Each setter maps its
 * object back into row 0 and then updates only its own column list inside a transaction. Both
 * rules share the same row and MainTable buffer, so those column lists keep one setter from
 * overwriting the other rule's columns. Saving the ACL rule while connected to ESSystem also
 * merges its design-member lists into application databases.
 */
using System;
using System.Linq;
using CLDBCommon;

public class ESGlobalSafeRepo : BOSet
{
    public ESGlobalSafeRepo() {
        Init_();
    }
    private const int cnnErrOffSet = 3000;

    /// <summary>
    /// Codes passed to SetErr and LogAction; GetErrMsg turns the set_ codes into the logged message
    /// text.
    /// </summary>
    enum ErrNos {
        Undefined = -1,
        loginRule_not_found = 3001,
        fail_to_get_loginRule=3002,
        set_loginRule=3003,
        aclRule_not_found=3013,
        set_aclRule=3015,
    }

    protected override void Init_()
    {
        // Binds this set to ES_GlobalSafe; every later GetFldValue and SetFldValue call uses the
        // columns declared below by name.
        SetMainTable("ES_GlobalSafe", "", "", "", "", "");
        AddFldInMain("Id", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, true, CESEnum_SysId.none);
        AddFldInMain("PwdMinLen", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("PwdMaxDay", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        // Holds three "0"/"1" flag characters built by _setrule and parsed by _getrule, so its
        // length of 20 is more than enough.
        AddFldInMain("PwdCharSet", ESDataTypes.dtVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            20, false, CESEnum_SysId.none);
        AddFldInMain("SpecialChars", ESDataTypes.dtVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            200, false, CESEnum_SysId.none);
        AddFldInMain("PwdCycle", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("PwdErrTimes", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AwakeLoginA", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("LoginSleepMn", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AwakeLoginM", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        // The three varchar lengths (20, 200, 500) cap what SpecialChars, TmpProtectPwd and the
        // design user-id lists can store.
        AddFldInMain("TmpProtectPwd", ESDataTypes.dtVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            500, false, CESEnum_SysId.none);
        AddFldInMain("AssRWScope", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AssRWDeptSet", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AssRWRoleSet", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AssDgnScope", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AssDgnDeptSet", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AssDgnRoleSet", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AssExcludeAdmin", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("DirectSql", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("ChgPwdAtFstLogin", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("ResetPwdBySMS", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("PwdExpNotLogin", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        AddFldInMain("AssRWHasDesignAuth", ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false, CESEnum_SysId.none);
        // These three columns hold comma-separated user ids; SetAclRule rebuilds them when it
        // syncs application databases.
        AddFldInMain("DesignAllUserIds", ESDataTypes.dtVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            500, false, CESEnum_SysId.none);
        AddFldInMain("DesignAllViewUserIds", ESDataTypes.dtVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            500, false, CESEnum_SysId.none);
        AddFldInMain("DesignAllApiUserIds", ESDataTypes.dtVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            500, false, CESEnum_SysId.none);
    }

    ESGlobalSafe _ESGlobalSafe = new ESGlobalSafe();

    /// <summary>
    /// Maps row 0 of an already loaded MainTable into a login rule, so GetLoginRule calls it only
    /// after _getone succeeds and at least one record exists.
    /// </summary>
    private CESType_LoginRule _getrule()
    {
        CESType_LoginRule r = new CESType_LoginRule();
        int ri = 0;
        r.PwdMinLen = MainTable.GetFldValue<int>("PwdMinLen", ri);
        r.PwdMaxDay = MainTable.GetFldValue<int>("PwdMaxDay", ri);
        // Example: "101" gives PwdCaseMixed true, PwdNumCharMixed false and PwdHasSpecialChar
        // true. Substring needs at least three characters here, or it throws.
        string Pwdcs = MainTable.GetFldValue<string>("PwdCharSet", ri);
        r.PwdCaseMixed = Pwdcs.Substring(0, 1) == "1";
        r.PwdNumCharMixed = Pwdcs.Substring(1, 1) == "1";
        r.PwdHasSpecialChar = Pwdcs.Substring(2, 1) == "1";
        r.SpecialChars = MainTable.GetFldValue<string>("SpecialChars", ri);
        r.PwdCycle = MainTable.GetFldValue<int>("PwdCycle", ri);
        r.ErrTimesAllowed = MainTable.GetFldValue<int>("PwdErrTimes", ri);
        // Only a stored 1 counts as true; 0, 2 or any other value reads as false.
        r.AwakeAutomatically = MainTable.GetFldValue<int>("AwakeLoginA", ri) == 1;
        r.SleepMinutes = MainTable.GetFldValue<int>("LoginSleepMn", ri);
        r.AwakeManually = MainTable.GetFldValue<int>("AwakeLoginM", ri) == 1;
        r.ChgPwdAtFstLogin = MainTable.GetFldValue<int>("ChgPwdAtFstLogin", ri) == 1;
        r.ResetPwdBySMS = MainTable.GetFldValue<int>("ResetPwdBySMS", ri) == 1;
        r.PwdExpNotLogin = MainTable.GetFldValue<int>("PwdExpNotLogin", ri) == 1;
        return r;
    }

    /// <summary>
    /// Reads the access-control columns from row 0; it has the same precondition as _getrule, a
    /// loaded row.
    /// </summary>
    private CESType_AclRule _getacl() {
        int i = 0;
        CESType_AclRule rule = new CESType_AclRule();
        rule.RWScope = MainTable.GetFldValue<int>("AssRWScope", i);
        rule.RWDeptSet = MainTable.GetFldValue<int>("AssRWDeptSet", i);
        rule.RWRoleSet = MainTable.GetFldValue<int>("AssRWRoleSet", i);
        rule.DgnScope = MainTable.GetFldValue<int>("AssDgnScope", i);
        rule.DgnDeptSet = MainTable.GetFldValue<int>("AssDgnDeptSet", i);
        rule.DgnRoleSet = MainTable.GetFldValue<int>("AssDgnRoleSet", i);
        rule.ExcludeAdmin = MainTable.GetFldValue<int>("AssExcludeAdmin", i) == 1;
        rule.RWHasDesignAuth = MainTable.GetFldValue<int>("AssRWHasDesignAuth", i) == 1;
        rule.DesignAllUserIds = MainTable.GetFldValue<string>("DesignAllUserIds", i);
        rule.DesignAllViewUserIds = MainTable.GetFldValue<string>("DesignAllViewUserIds", i);
        rule.DesignAllApiUserIds = MainTable.GetFldValue<string>("DesignAllApiUserIds", i);
        return rule;
    }

    /// <summary>
    /// Empty override: rule values are mapped by _getrule/_getacl and _setrule/_setacl from the
    /// public methods instead.
    /// </summary>
    protected override void GetBO_()
    {
    }

    /// <summary>
    /// Fills row 0 of MainTable in place; SetLoginRule then sends only the login columns from that
    /// buffer to the database.
    /// </summary>
    private void _setrule(CESType_LoginRule rule)
    {
        int r = 0;
        // Pins the row to Id 1, the same key _getone filters on.
        MainTable.SetFldValue("Id", 1, 1, r);
        MainTable.SetFldValue("PwdMinLen", rule.PwdMinLen, r);
        MainTable.SetFldValue("PwdMaxDay", rule.PwdMaxDay, r);
        // Writes the flags in the fixed order that _getrule parses. Example: case mixed, no
        // digits, special chars gives "101".
        MainTable.SetFldValue("PwdCharSet", (rule.PwdCaseMixed ? "1" : "0")
            + (rule.PwdNumCharMixed ? "1" : "0")
            + (rule.PwdHasSpecialChar ? "1" : "0"), r);
        MainTable.SetFldValue("SpecialChars", rule.SpecialChars, r);
        MainTable.SetFldValue("PwdCycle", rule.PwdCycle, r);
        MainTable.SetFldValue("PwdErrTimes", rule.ErrTimesAllowed, r);
        MainTable.SetFldValue("AwakeLoginA", rule.AwakeAutomatically ? 1 : 0, r);
        MainTable.SetFldValue("LoginSleepMn", rule.SleepMinutes, r);
        MainTable.SetFldValue("AwakeLoginM", rule.AwakeManually ? 1 : 0, r);
        MainTable.SetFldValue("ChgPwdAtFstLogin", rule.ChgPwdAtFstLogin ? 1 : 0, r);
        MainTable.SetFldValue("ResetPwdBySMS", rule.ResetPwdBySMS ? 1 : 0, r);
        MainTable.SetFldValue("PwdExpNotLogin", rule.PwdExpNotLogin ? 1 : 0, r);
    }

    /// <summary>
    /// Mirror of _setrule for the ACL columns, with the row also pinned to Id 1.
    /// </summary>
    private void _setacl(CESType_AclRule rule) {
        int r = 0;
        MainTable.SetFldValue("Id", 1, 1, r);
        MainTable.SetFldValue("AssRWScope", rule.RWScope, r);
        MainTable.SetFldValue("AssRWDeptSet", rule.RWDeptSet, r);
        MainTable.SetFldValue("AssRWRoleSet", rule.RWRoleSet, r);
        MainTable.SetFldValue("AssDgnScope", rule.DgnScope, r);
        MainTable.SetFldValue("AssDgnDeptSet", rule.DgnDeptSet, r);
        MainTable.SetFldValue("AssDgnRoleSet", rule.DgnRoleSet, r);
        MainTable.SetFldValue("AssExcludeAdmin", rule.ExcludeAdmin ? 1 : 0, r);
        MainTable.SetFldValue("AssRWHasDesignAuth", rule.RWHasDesignAuth ? 1 : 0, r);
        MainTable.SetFldValue("DesignAllUserIds", rule.DesignAllUserIds, r);
        MainTable.SetFldValue("DesignAllViewUserIds", rule.DesignAllViewUserIds, r);
        MainTable.SetFldValue("DesignAllApiUserIds", rule.DesignAllApiUserIds, r);
        
    }

    protected override void SetBO_()
    {
    }

    /// <summary>
    /// Loads the Id 1 row. It returns false only when the query itself fails, copying the table's
    /// error. A query that finds no row still returns true, so callers must check RecordNum.
    /// </summary>
    private bool _getone() {
        MainTable.ClearFilter();
        MainTable.SetFilter("Id", 1, "=");
        if (!MainTable.GetOne(""))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        return true;
    }

    /// <summary>
    /// Returns null either when the query fails or when no Id 1 row exists. In the second case it
    /// sets the loginRule_not_found code.
    /// </summary>
    public CESType_LoginRule GetLoginRule()
    {
        bool b = _getone();
        if (!b) {
            return null;
        }
        if (MainTable.RecordNum == 0)
        {
            SetErr((int)ErrNos.loginRule_not_found);
            return null;
        }
        return _getrule();
    }


    /// <summary>
    /// Copies x into the buffer before the transaction starts, so the buffer already holds the new
    /// values if the update throws.
    /// </summary>
    public bool SetLoginRule(CESType_LoginRule x) {
        _setrule(x);
        bool tr = false;
        try {
            BeginTrans(ref tr);
            // Lists only the login columns, so the ACL values in the same row are left unchanged.
            string fs = "PwdMinLen,PwdMaxDay,PwdCharSet,SpecialChars,PwdCycle,PwdErrTimes,AwakeLoginA,LoginSleepMn,AwakeLoginM" +
                ",ChgPwdAtFstLogin,ResetPwdBySMS,PwdExpNotLogin";
            bool b = MainTable.Update2DB(-1, "", fs);
            // Commits whether or not the update reported success; only the log entry depends on b.
            CommitTrans(ref tr);
            if (b) {
                LogAction((int)ESGlobalSafeRepo.ErrNos.set_loginRule, GetErrMsg((int)ErrNos.set_loginRule));
            }
            return b;
        } catch(Exception e) {
            // Any exception turns into a false return with the error recorded; the finally block
            // still ends the transaction using the tr flag that BeginTrans set.
            SetErr(e);
            return false;
        } finally {
            EndTrans(tr);
        }
    }

    /// <summary>
    /// Same lookup as GetLoginRule, but the missing-row case sets aclRule_not_found. SetAclRule
    /// also calls it after reconnecting to an application database.
    /// </summary>
    public CESType_AclRule GetAclRule() {
        bool b = _getone();
        if (!b)
        {
            return null;
        }
        if (MainTable.RecordNum == 0)
        {
            SetErr((int)ErrNos.aclRule_not_found);
            return null;
        }
        return _getacl();
    }

    /// <summary>
    /// Saves the ACL columns of the current database. When that database is ESSystem, it then
    /// pushes the three design-member lists to each application database.
    /// </summary>
    public bool SetAclRule(CESType_AclRule x) {
        _setacl(x);
        bool tr = false;
        try
        {
            BeginTrans(ref tr);
            string fs = "AssRWScope,AssRWDeptSet,AssRWRoleSet,AssDgnScope,AssDgnDeptSet,AssDgnRoleSet,AssExcludeAdmin";
            fs += ",AssRWHasDesignAuth,DesignAllUserIds,DesignAllViewUserIds";
            fs += ",DesignAllApiUserIds";
            bool b = MainTable.Update2DB(-1, "", fs);
            CommitTrans(ref tr);
            if (b)
            {
                LogAction((int)ESGlobalSafeRepo.ErrNos.set_aclRule, GetErrMsg((int)ErrNos.set_aclRule));
            }

            //若当前数据库是ESSystem，将各应用设计成员同步一下
            if (this.st.db.ToLower() == "essystem") {
                // Lists the applications from the ESSystem connection; each one's Db names the
                // database to sync.
                ESApplicationRepo ar = new ESApplicationRepo();
                ar.Connect(this.st);
                cESApplications l = ar.GetAll();
                foreach (cESApplication a in l)
                {
                    ESUserRepo ur = new ESUserRepo();
                    ur.Connect(this.st,a.Db);
                    // Resolves each system-level id list to the ids that apply in this
                    // application's database; an empty string means none apply.
                    string ids1 = ur.GetUserIdsInApp(x.DesignAllUserIds);
                    string ids2 = ur.GetUserIdsInApp(x.DesignAllViewUserIds);
                    string ids3 = ur.GetUserIdsInApp(x.DesignAllApiUserIds);
                    // Skips the application when none of the three lists resolves to any id, which
                    // saves a reconnect and a write.
                    if (ids1 != "" || ids2 != "" || ids3 != "") {
                        // Repoints this same repository at the application database, so GetAclRule
                        // and SetAclRule below read and write that database's row.
                        this.Connect(this.st, a.Db);
                        CESType_AclRule currRule = GetAclRule();
                        // An application with no readable ACL row is skipped, with the error left
                        // set, and the loop goes on.
                        if (currRule == null) {
                            continue;
                        }
                        // Keeps existing members whose LinkId is 0, then appends the resolved ids;
                        // duplicates are not removed. Example: existing "5,7" with 7 linked and
                        // ids1 "12" gives "5,12"; with nothing kept and ids1 empty, "," trims to
                        // "".
                        currRule.DesignAllUserIds = (string.Join(",", from u in ur.GetUserInfos(currRule.DesignAllUserIds) where u.LinkId == 0 select u.Id) + "," + ids1).Trim(',');
                        currRule.DesignAllViewUserIds = (string.Join(",", from u in ur.GetUserInfos(currRule.DesignAllViewUserIds) where u.LinkId == 0 select u.Id) + "," + ids2).Trim(',');
                        currRule.DesignAllApiUserIds = (string.Join(",", from u in ur.GetUserInfos(currRule.DesignAllApiUserIds) where u.LinkId == 0 select u.Id) + "," + ids3).Trim(',');
                        // Saves the merged rule through the same transaction, update and logging
                        // steps, this time against the application database.
                        this.SetAclRule(currRule);
                    }
                }
                // Reconnects to ESSystem after the loop, so later calls on this object use the
                // system database again.
                this.Connect(this.st, "ESSystem");
            }


            return b;
        } catch(Exception e) {
            SetErr(e);
            return false;
        } finally {
            EndTrans(tr);
        }
    }
}
