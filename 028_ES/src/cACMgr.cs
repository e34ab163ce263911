/*
 * Answers access-control questions against the database and moves design ownership between users.
 * A template key can be resolved to a template, and the user's rights rows can then be aggregated
 * into flags such as create, export or lock. Whether a user may open a case is decided by
 * CheckOpenAuth. It reads the user's template rights rows, merges their hidden fields, and builds
 * one filter query per readable row, each with read-scope or by-data conditions. It then runs the
 * union of those queries, and any returned row grants access. HandOverDesign finds object ids,
 * then updates creator columns and design rights in one transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;

/// <summary>
/// All database work goes through the inherited m_oDba. Errors are reported through the inherited
/// SetErr or ThrowError, and the transaction helpers used by HandOverDesign are also inherited.
/// </summary>
public class cACMgr: BaseDBOperator 
{
    // 获取报表用户的可建模模板
    // keyType： 获取可建模模板的方式
    // key:  获取可建模模板的关键信息
    // userId:  当前用户Id
    // 返回被匹配模板的rtID    
    /// <summary>UserCanNewCase without the caller wanting the user's rights on the template.</summary>
    public bool UserCanNewCase(CESEnum_KeyName keyType, string key, int userId, ref string rtId)
    {
        // The overload below always assigns a new rights object to this reference, so null is
        // enough here and the result is simply dropped.
        cUserTmpAcl userTmpAcl = null;
        return UserCanNewCase(keyType, key, userId, ref rtId, ref userTmpAcl);
    }

    public bool UserCanNewCase(
        CESEnum_KeyName keyType,
        string key,
        int userId,
        ref string rtId,
        ref cUserTmpAcl userTmpAcl)
    {
        // rtId is written as soon as the template is known, so a caller may get a filled rtId
        // together with a false result when the user lacks the create right.
        string sSql = "";
        cESParams oParams = new cESParams();
        IESRecordset oRs = null;

        try
        {    
            

            // An id key (the template's id, esById or esByRt) is used as it is, with no check that the template
            // exists; the rights lookup then gives all-false flags.
            if (keyType == CESEnum_KeyName.esById || keyType == CESEnum_KeyName.esByRt)
            {
                rtId = key;
            }
            else
            {
                // A name or number key needs a lookup in ES_Tmp. Any key type other than those and
                // the id keys returns false at once.
                switch (keyType)
                {
                    case CESEnum_KeyName.esbyname:
                        sSql = "select rtId from ES_Tmp where rtName=?";
                        break;
                    case CESEnum_KeyName.esByNo:
                        sSql = "select rtId from ES_Tmp where rtNo=?";
                        break;
                    default:
                        sSql = "";
                        break;
                }
                if (string.IsNullOrEmpty(sSql))
                {
                    return false;
                }

                // The value is bound to the single '?' placeholder by position, not by the name
                // "key".
                DBHelper.SetCol(ref oParams, "key",
                    key, ESDataTypes.adString, false, null);
                oRs = m_oDba.ExecQuery(sSql, oParams);
                // No template matches the key, so rtId keeps whatever the caller passed in.
                if (oRs.eof)
                {
                    return false;
                }
                // Only the first row is read, so if several templates share the name or number,
                // the one the database returns first wins.
                rtId = oRs.get_fieldsText("rtId", "");
                if (string.IsNullOrEmpty(rtId))
                {
                    return false;
                }
            }

            // UserTmpAcl fails only when its query throws. A user with no rights rows still gets
            // true and a new rights object, and create then decides the result.
            if (!this.UserTmpAcl(userId, rtId, ref userTmpAcl))
            {
                return false;
            }

            return userTmpAcl.create;
            
        }
        catch (Exception e)
        {
            SetErr("Error in cAcMgr.UserCanNewCase: " +  e.Message);
            return false;
        }
        finally
        {
            if (oRs != null)
            {
                oRs.Dispose();
                oRs = null;
            }
        }
    }

    // 获取零星用户的可建模模板
    // keyType： 获取可建模模板的方式
    // key:  获取可建模模板的关键信息
    // userId:  当前用户Id
    // 返回被匹配模板的rtID  
    public bool UserCanNewWord(
        CESEnum_KeyName keyType,
        string key,
        int userId,
        ref string rtId)
    {
        // Resolves the template through the ES_v_TmpWord view, which also yields the object id
        // used by the rights check. It then asks ES_v_BoAclUser for the largest CreateWord value
        // over all of the user's rows for that object. Unlike UserCanNewCase, esByRt is not
        // handled here and falls to the default branch.
        string sSql = "";
        cESParams oParams = new cESParams();
        IESRecordset oRs = null;
        int objId = 0;
        int c = 0;

        try
        {

            // Every key type, id included, goes through the view, so an unknown template id
            // returns false instead of being accepted as given.
            switch (keyType)
            {
                case CESEnum_KeyName.esById:
                    sSql = "select rtId,objId from ES_v_TmpWord where rtId=?";
                    break;
                case CESEnum_KeyName.esbyname:
                    sSql = "select rtId,objId from ES_v_TmpWord where rtName=?";
                    break;
                case CESEnum_KeyName.esByNo:
                    sSql = "select rtId,objId from ES_v_TmpWord where rtNo=?";
                    break;
                default:
                    sSql = "";
                    break;
            }
            if (string.IsNullOrEmpty(sSql))
            {
                return false;
            }

            DBHelper.SetCol(ref oParams, "key",
                key, ESDataTypes.adString, false, null);
            oRs = m_oDba.ExecQuery(sSql, oParams);
            if (oRs.eof)
            {
                return false;
            }
            rtId = oRs.get_fieldsText("rtId", "");
            objId = oRs.get_fieldsInt("objId", 0);
            // An objId of 0 counts as missing, as does an empty rtId. The rights query needs a
            // real object id.
            if (string.IsNullOrEmpty(rtId) || objId == 0)
            {
                return false;
            }

            // The maximum folds all rows of the user for the object into one value. For example,
            // rows with CreateWord 0 and 1 give 1.
            sSql = "select max(CreateWord) as c ";
            sSql += " from ES_v_BoAclUser ";
            sSql += " where userId = ? and objId = ? ";
            // The key parameter from the first query must be cleared. Otherwise it would be bound
            // to the first '?' of the new statement and shift userId and objId out of place.
            oParams.Clear();
            DBHelper.SetCol(ref oParams, "userId",
                userId, ESDataTypes.adInteger, false, null);
            DBHelper.SetCol(ref oParams, "objId",
                objId, ESDataTypes.adInteger, false, null);
            oRs = m_oDba.ExecQuery(sSql, oParams);
            if (oRs.eof)
            {
                return false;
            }
            c = oRs.get_fieldsInt("c", 0);
            // Only a value of exactly 1 grants the right. Any other number, including 0, gives
            // false.
            return c == 1;
        }
        catch (Exception e)
        {

            SetErr("Error in cAcMgr.UserCanNewWord: " + e.Message);
            return false;
        }
        finally
        {
            if (oRs != null)
            {
                oRs.Dispose();
                oRs = null;
            }
        }
    }

    // 获取报表用户的可访问案例
    public bool OpenAuthForRcIdByUser(string rcId, int userId, string rtId = "", bool readOnly = true) {
        // Passes an empty template id, so CheckOpenAuth finds the template through the case
        // itself. The hidden-field list it computes is thrown away here.
        try {
            string hiddenFlds = "";
            return CheckOpenAuth (ref hiddenFlds, "", rcId, userId, readOnly);
        }
        catch (Exception e) {
            SetErr("Error in cACMgr.OpenAuthForRcIdByUser: " + e.Message);
            return false;
        }
    }

    /// <summary>
    /// Returns true when at least one of the user's readable rights rows, with its scope filter
    /// applied, still selects the case. hiddenFlds receives the merged hidden-field list for the
    /// user. rtTables may be supplied by the caller; otherwise it is loaded on the first by-data
    /// row only.
    /// </summary>
    internal bool CheckOpenAuth (ref string hiddenFlds, string rtId, string rcId, int userId, bool readOnly = true, ESRtTables rtTables = null) {
        try {
            string sSql = "";
            cESParams oParams = new cESParams();
            string rtId1 = "";
            IESRecordset oRs = null;

            // For the logWxMp login type the ACL rows are not consulted at all. Access depends
            // only on the case's OpenId matching the login's openId while State is 1, and
            // hiddenFlds is left as passed in.
            if (st.loginInfo.loginType == CESEnum_LoginType.logWxMp) {
                if (string.IsNullOrEmpty(st.loginInfo.openId)) {
                    return false;
                }
                sSql = "select 1 from ES_RepCase rc where rc.RcId='{0}' and rc.OpenId='{1}' and rc.State=1";
                // SqlText doubles single quotes because each value is written inside a quoted
                // literal, not bound as a parameter.
                sSql = string.Format(sSql, SqlText(rcId), SqlText(st.loginInfo.openId));
                oRs = m_oDba.ExecQuery(sSql);
                return !oRs.eof;
            }

            // With no template id, the ACL rows are found by joining the case to its template, and
            // only live cases (State=1) qualify. The user may have several ACL rows for one
            // template.
            if (string.IsNullOrEmpty(rtId)) {
                sSql = "select a.* from ES_v_TmpAclUser_rf a, ES_RepCase rc where rc.RcId='{0}' and rc.RtId=a.RtId and a.UserId={1} and rc.State=1";
                sSql = string.Format(sSql, SqlText(rcId), userId);
                oRs = m_oDba.ExecQuery(sSql);
                if (oRs.eof) {
                    return false;
                }
                // Every row of this join carries the same template, so the first row's RtId stands
                // for all of them.
                rtId1 = oRs.get_fieldsText("RtId", null);
            }
            else {
                sSql = "select a.* from ES_v_TmpAclUser_rf a where a.RtId='{0}' and a.UserId={1}";
                sSql = string.Format(sSql, SqlText(rtId), userId);
                oRs = m_oDba.ExecQuery(sSql);
                if (oRs.eof) {
                    return false;
                }
                // With a template id given, the case is not checked here. The base query built
                // below still requires the case to exist with State 1.
                rtId1 = rtId;
            }

            int cnt = 0;
            string hiddenFld = "";
            string sHiddenFlds = "";
            // Any row with empty HiddenFlds clears the result and ends the loop, so that row's
            // rights hide nothing. For example, rows "A,B" and "" give "". Non-empty values are
            // combined with Pubfunc.f_setMixed, the first row's value being the starting point.
            while (!oRs.eof) {
                hiddenFld = oRs.get_fieldsText("HiddenFlds", "");
                if (hiddenFld == "") {
                    sHiddenFlds = "";
                    break;
                }
                if (cnt == 0) {
                    sHiddenFlds = hiddenFld;
                }
                else {
                    sHiddenFlds = Pubfunc.f_setMixed(hiddenFld, sHiddenFlds);
                }
                cnt += 1;
                oRs.MoveNext ();
            }

            hiddenFlds = sHiddenFlds;
            // The hidden-field loop consumed the recordset, and the filter loop below must read
            // the same rows again from the start.
            oRs.MoveFirst ();

            // Each readable row starts from this single-case query and adds its own conditions. A
            // row can only ever return this one case.
            string rcQuery = "select RcId from ES_RepCase where RcId='{0}' and State=1";
            rcQuery = string.Format(rcQuery, SqlText(rcId));
            string union = "";
            sSql = "";
            CESEnum_TmpReadScope TmpReadScope = CESEnum_TmpReadScope.All;
            cRuleAgent rb = null;

            while (!oRs.eof) {
                // Rows without the read flag R add nothing. When the caller wants to edit
                // (readOnly false), rows without the update flag U are skipped as well.
                if (oRs.get_fieldsInt("R") == 0) {
                    oRs.MoveNext ();
                    continue;
                }
                if (!readOnly && oRs.get_fieldsInt("U") == 0) {
                    oRs.MoveNext ();
                    continue;
                }
                    
                TmpReadScope = (CESEnum_TmpReadScope)oRs.get_fieldsInt("ReadScope");

                union = rcQuery;

                // A row with SelfUpd set limits editing to cases the user filled, by matching
                // fillUser.
                if (!readOnly && oRs.get_fieldsInt("SelfUpd") == 1) {
                    union += string.Format(" and ES_RepCase.fillUser={0} ", userId);
                }
                // A by-data scope needs the template's tables and a rule agent. Both are created
                // once, on the first such row, and reused for later rows.
                if(TmpReadScope == CESEnum_TmpReadScope.byData) {
                    if(rtTables == null) {
                        rtTables = LoadRtTables(rtId1);
                    }
                    if (rb == null) {
                        rb = new cRuleAgent();
                        rb.Connect(m_oConnState, "", m_sLocalDbKey);
                        rb.InitForApp(rtId1, userId, "", "", "", null, null, true);
                    }
                    // By-data pieces are joined with " union " while plain scopes use " union all
                    // ". Since any one returned row grants access, the difference does not change
                    // the result.
                    AppendByDataFilter(rtTables, union, oRs.get_fieldsText("ByFlds", ""), userId, rb
                    , oRs.get_fieldsText("ExpSpec", "")
                    , ref sSql);
                }
                else {
                    AppendReadScopeFilter(TmpReadScope, ref union, userId, oRs.get_fieldsInt("PartInProc") != 0, oRs.get_fieldsInt("FillBySub") != 0);
                    Pubfunc.f_appItemToList(union, ref sSql, " union all ");
                }

                oRs.MoveNext ();
            }

            // No row was readable for this request, so there is nothing to run and access is
            // refused.
            if (string.IsNullOrEmpty(sSql)) {
                return false;
            }

            oRs = m_oDba.ExecQuery(sSql, oParams);
            return !oRs.eof;
        }
        catch (Exception e) {
            ThrowError("Error in cACMgr.OpenAuthForRcIdByUser: " + e.Message);
            return false;
        }
    }

    /// <summary>
    /// Appends one exists-condition to the single-case query, tying the case's fillDept or fillUser
    /// to userId under the given scope. The whole text is passed through string.Format after
    /// appending, which fills every {0} with userId. All adds nothing, so the case is visible to
    /// anyone holding the read right.
    /// </summary>
    private void AppendReadScopeFilter(CESEnum_TmpReadScope TmpReadScope, ref string sSql, int userId, bool partInProcRep = false, bool fillBySub = false)
    {
        switch (TmpReadScope) { 
            // The user's own department must be the department that filled the case.
            case CESEnum_TmpReadScope.sameDept:
                sSql = sSql + " and exists(select 1 from ES_v_User where deptId=fillDept and userId={0})";
                sSql = string.Format(sSql, userId);
                break;
            // The user's department and the filling department must belong to the same
            // organisation in ES_v_DeptOrg_1.
            case CESEnum_TmpReadScope.sameOrg:
                sSql = sSql + " and exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId and b.orgid = c.orgid and c.deptId = fillDept and a.userId = {0})";
                sSql = string.Format(sSql, userId);
                break;
            // Same organisation, or the user's organisation id appears dot-delimited in the
            // filling department's Path. For example, orgid 12 matches a Path containing ".12.".
            // Each database branch differs only in how the search text is concatenated.
            case CESEnum_TmpReadScope.ownOrgAndSubDept:
                if (m_oDba.DBMSType == DBMSTypes.adSQLServer)
                {
                    sSql = sSql + " and exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId"+
                        " and (b.orgid = c.orgid or charindex(N'.' + CAST(b.orgid as nvarchar) + N'.', (select Path from ES_Dept where DeptId = c.deptId)) > 0)"+
                        " and c.deptId = fillDept and a.userId = {0})";
                }
                else if (m_oDba.DBMSType == DBMSTypes.adMySQL) {
                    sSql = sSql + " and exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId" +
                        " and (b.orgid = c.orgid or charindex(fCONCAT('.', CAST(b.orgid as nvarchar), '.'), (select Path from ES_Dept where DeptId = c.deptId)) > 0)" +
                        " and c.deptId = fillDept and a.userId = {0})";
                }
                else
                {
                    sSql = sSql + " and exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId" +
                        " and (b.orgid = c.orgid or charindex(CONCAT('.', CAST(b.orgid as nvarchar), '.'), (select Path from ES_Dept where DeptId = c.deptId)) > 0)" +
                        " and c.deptId = fillDept and a.userId = {0})";
                }
                sSql = string.Format(sSql, userId);
                break;
            // Any department the user holds a role in (ES_v_UserRole_0) must equal the filling
            // department or appear dot-delimited in its Path.
            case CESEnum_TmpReadScope.servingDeptAndSubDept:
                if (m_oDba.DBMSType == DBMSTypes.adSQLServer) {
                    sSql = sSql + " and exists (select 1 from ES_v_UserRole_0 b where b.UserId = {0} and (b.deptId = fillDept or charindex(N'.' + CAST(b.deptId as nvarchar) + N'.', (select Path from ES_Dept where DeptId = fillDept)) > 0))";
                }
                else if (m_oDba.DBMSType == DBMSTypes.adMySQL) {
                    sSql = sSql + " and exists (select 1 from ES_v_UserRole_0 b where b.UserId = {0} and (b.deptId = fillDept or charindex(fCONCAT('.', CAST(b.deptId as nvarchar), '.'), (select Path from ES_Dept where DeptId = fillDept)) > 0))";
                }
                else {
                    sSql = sSql + " and exists (select 1 from ES_v_UserRole_0 b where b.UserId = {0} and (b.deptId = fillDept or charindex(CONCAT('.', CAST(b.deptId as nvarchar), '.'), (select Path from ES_Dept where DeptId = fillDept)) > 0))";
                }
                sSql = string.Format(sSql, userId);
                break;
            // Only an exact match between a department the user holds a role in and the filling
            // department.
            case CESEnum_TmpReadScope.servingDept:
                sSql = sSql + " and exists (select 1 from ES_v_UserRole_0 b where b.UserId = {0} and b.deptId = fillDept)";
                sSql = string.Format(sSql, userId);
                break;
            // A department where the user holds a role must share an organisation with the filling
            // department.
            case CESEnum_TmpReadScope.servingOrg:
                sSql = sSql + " and exists (select 1 from ES_v_UserRole_0 b, ES_v_DeptOrg_1" +
                    " d, ES_v_DeptOrg_1 e where b.UserId = {0} and b.deptId = d.DeptId and d.orgId = e.orgId and e.deptId = fillDept)";
                sSql = string.Format(sSql, userId);
                break;
            // The user filled the case. The user may also qualify by having completed one of its
            // work items with wiType up to 2, or by being a manager of the filler, when those
            // options are set on the ACL row.
            case CESEnum_TmpReadScope.Self:
                sSql = sSql + " and ( fillUser={0}";
                if (partInProcRep) {
                    sSql = sSql + " or exists (select 1 from ES_workItem a where a.rcId = ES_RepCase.rcId and a.ComBy = {0} and a.wiType <= 2)";
                }
                if (fillBySub) {
                    sSql = sSql + " or exists (select 1 from ES_v_UserMgr where mgrId = {0} and userId = fillUser)";
                }
                sSql = sSql + " )";
                sSql = string.Format(sSql, userId);
                break;
            // The user and the filler share at least one role in ES_UserRole.
            case CESEnum_TmpReadScope.sameRole:
                sSql = sSql + " and exists (select 1 from ES_UserRole ur, ES_UserRole ur1" +
                    " where ur1.UserId = fillUser and ur.RoleId = ur1.RoleId and ur.UserId = {0}) ";
                sSql = string.Format (sSql, userId);
                break;
            case CESEnum_TmpReadScope.All:
                break;
        }
        // Only the function name is swapped for SQLite and DB2, and the argument order stays as
        // written. Scopes without charindex pass through unchanged.
        if (m_oDba.DBMSType == DBMSTypes.adSQLite)
        {
            sSql = sSql.Replace("charindex", "position");
        }
        else if (m_oDba.DBMSType == DBMSTypes.adDB2) {
            sSql = sSql.Replace("charindex", "fcharindex");
        }

    }

    /// <summary>
    /// byFlds is a comma list of "fieldIndex:scope" pairs. For example, "3:0,5:2" gives field 3
    /// with scope 0 and field 5 with scope 2. Each pair adds the single-case query plus one
    /// exists-clause to sqls, joined by " union ". A pair without a colon or with non-numeric parts
    /// makes Substring or int.Parse throw, and CheckOpenAuth's catch handles that.
    /// </summary>
    private void AppendByDataFilter(ESRtTables rtTables, string sSql, string byFlds, int userId, 
        cRuleAgent rb, string expSpec, ref string sqls) {
        string s = "";
        ESRtField fld = null;
        string fldName = "";
        cESParams oParams = new cESParams();
        string[] items;
        items = byFlds.Split(',');
        int p = 0, fldIndex = 0, scope = 0, t;
        for (t = 0; t < items.Length; t++) {
            p = items[t].IndexOf(':');
            fldIndex = int.Parse(items[t].Substring(0, p));
            scope = int.Parse(items[t].Substring(p+1));
            // Scope 4 works from expSpec and needs no field. The other scopes need the field's
            // table name (DtName) and column name (RealName) from the template's tables.
            if (scope != 4) {
                fld = rtTables.FindFld(fldIndex);
                if (fld == null) {
                    ThrowError(36200);
                }
            }
            switch (scope) {
                // The detail table's column must hold the current user's UserName.
                case 0:
                    s = sSql + string.Format(" and exists (select 1 from {0} dt,ES_v_User u where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.UserName and u.UserId={2})", fld.DtName,
            fld.RealName, userId);
                break;
                // The column must hold the full name of the user's department.
                case 1:
                    s = sSql + string.Format (" and exists (select 1 from {0} dt,ES_v_User u where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.DeptFullName and u.UserId={2})", fld.DtName,
            fld.RealName, userId);
                    break;
                // The column must hold the full name of the organisation of the user's department.
                case 2:
                    s = sSql + string.Format (" and exists (select 1 from {0} dt,ES_v_User u,ES_v_DeptOrg_1 d where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=d.OrgFullName and d.DeptId=u.DeptId and u.UserId={2})",
                        fld.DtName,
            fld.RealName, userId);
                    break;
                // The column must hold the UserName of someone whose manager in ES_v_UserMgr is
                // the current user.
                case 3:
                    s = sSql + string.Format(" and exists (select 1 from {0} dt,ES_v_User u,ES_v_UserMgr m where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.UserName and u.UserId=m.UserId and m.MgrId={2})", fld.DtName,
            fld.RealName, userId);
                break;
                case 4:
                    // An empty expression returns at once, so any pairs after this one in byFlds
                    // add nothing.
                    if (expSpec == "") {
                        return;
                    }
                    fldName = "";
                    oParams.Clear();
                    // The rule agent turns expSpec into a query text returned through fldName,
                    // with its values in oParams. MakeSql then writes those values into the text,
                    // because the final union is run without parameters.
                    rb.PrepareSql(expSpec, ref fldName, ref oParams, false, false, true, null, Enum_RuleType.eRuleQry);
                    s = sSql + string.Format(" and exists (select 1 from ({0}) a where a.ExcelServerRcId=ES_RepCase.RcId)",
                     fldName);
                    s = SqlHelper.MakeSql(s, oParams, m_oConnState.dbmsType, "", false, false);
                    break;
            }
            Pubfunc.f_appItemToList(s, ref sqls, " union ");
        }
    }

    /// <summary>
    /// Loads all tables and fields of the template through the repository on the same database
    /// connection. A null result is reported with the repository's own error text.
    /// </summary>
    private ESRtTables LoadRtTables(string rtId) {
        ESRtTableRepo rtRepo = new ESRtTableRepo();
        rtRepo.Connect(m_oDba);
        ESRtTables rtTables = rtRepo.GetAll(rtId, true, false, false, false);
        if (rtTables == null) {
            ThrowError(rtRepo.ErrInfo);
        }
        return rtTables;
    }

    /// <summary>The web site's form: the export, print, save-local and delete-detail rights.</summary>
    public bool UserTmpAcl(int userId, string rtId, ref bool export, ref bool print, ref bool saveLocal, ref bool deleteDetail)
    {
        // On failure the four ref flags keep the caller's values. On success they copy the
        // matching fields of the new rights object.
        cUserTmpAcl acl = null;
        if (!UserTmpAcl(userId, rtId, ref acl)) return false;
        export = acl.export; print = acl.print; saveLocal = acl.saveLocal; deleteDetail = acl.deleteDetail;
        return true;
    }

    /// <summary>
    /// Folds all of the user's rows for the template into one set of flags. If any row grants a
    /// right, the right is granted. The result object is replaced before the query, so callers
    /// always get a new object. The method returns false only when the query throws, and otherwise
    /// returns true even when no row grants anything.
    /// </summary>
    public bool UserTmpAcl(int userId, string rtId, ref cUserTmpAcl userTmpAcl)
    {
        userTmpAcl = new cUserTmpAcl();
        string sSql = "";
        cESParams oParams = new cESParams();
        IESRecordset oRs = null;

        try
        {
            sSql = "select max(export) as export,max(prt) as prt,max(saveLocal) as saveLocal,max(deleteDetails) as deleteDetails,max(relaDoc) as relaDoc ";
            sSql += ", max(C) as {0} ";
            sSql += ",max(Lock) as Lock, max(UnLock) as UnLock";
            sSql += " from ES_v_TmpAclUser ";
            sSql += " where userId = ? and rtId = ?";
            // The alias create is passed through SqlHelper.AddSquareBrackets for the database type
            // before it goes into the {0} slot. The value is still read back under the name
            // "create".
            sSql = string.Format(sSql, SqlHelper.AddSquareBrackets("create", dba.DBMSType));
            DBHelper.SetCol(ref oParams, "userId",
                userId, ESDataTypes.adInteger, false, null);
            DBHelper.SetCol(ref oParams, "rtId",
                rtId, ESDataTypes.adString, false, null);
            oRs = m_oDba.ExecQuery(sSql, oParams);
            if (!oRs.eof)
            {
                // Any maximum above zero counts as granted. For example, a maximum of 2 gives
                // true.
                userTmpAcl.export = oRs.get_fieldsInt("export", 0) > 0;
                userTmpAcl.print = oRs.get_fieldsInt("prt", 0) > 0;
                userTmpAcl.saveLocal = oRs.get_fieldsInt("saveLocal", 0) > 0;
                userTmpAcl.deleteDetail = oRs.get_fieldsInt("deleteDetails", 0) > 0;
                userTmpAcl.relaDoc = oRs.get_fieldsInt("relaDoc", 0) > 0;
                userTmpAcl.create = oRs.get_fieldsInt("create", 0) > 0;
                userTmpAcl.canLock = oRs.get_fieldsInt("Lock", 0) > 0;
                userTmpAcl.canUnLock = oRs.get_fieldsInt("UnLock", 0) > 0;
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in cAcMgr.UserTmpAcl: " + e.Message);
            return false;
        }
        finally
        {
            if (oRs != null)
            {
                oRs.Dispose();
                oRs = null;
            }
        }
    }

    /// <summary>
    /// Passes design ownership and design rights from fromUserId to toUserId for the ids listed as
    /// attributes on the root of the ruleStr XML. When v is true, the old user's design rights and
    /// recent list are kept, so rights are copied instead of moved. An empty ruleStr leaves every
    /// id list empty, and only the recent list is then touched.
    /// </summary>
    internal bool HandOverDesign (int fromUserId, int toUserId, bool v = false, string ruleStr = "") {
        string sRtIds = "", sStdIds = "", sDomainIds = "", sDtIds = "", sQryIds = "";
        if (!string.IsNullOrEmpty(ruleStr)) {
            System.Xml.XmlDocument dom = new System.Xml.XmlDocument();
            // With XmlResolver null the parser resolves no external entities or DTDs while loading
            // ruleStr.
            dom.XmlResolver = null;
            dom.LoadXml(ruleStr);
            System.Xml.XmlElement root = dom.DocumentElement;
            sRtIds = Pubfunc.getNodeAttr(root, "sRtIds");
            // Numeric id lists are reduced to integers by ToIdList. Template ids are text and are
            // quoted later instead.
            sStdIds = ToIdList(Pubfunc.getNodeAttr(root, "sStdIds"));
            sDomainIds = ToIdList(Pubfunc.getNodeAttr(root, "sDomainIds"));
            sDtIds = ToIdList(Pubfunc.getNodeAttr(root, "sDtIds"));
            sQryIds = ToIdList(Pubfunc.getNodeAttr(root, "sQryIds"));
        }
        ESUserRepo userRepo = new ESUserRepo();
        userRepo.Connect(this.m_oDba);
        // Both users are fetched in one call. Fewer than two users coming back ends with success
        // and no change.
        ESUsers users = userRepo.GetUserInfos(fromUserId.ToString() + "," + toUserId.ToString());
        if (users == null) {
            SetErr(userRepo.ErrInfo);
            return false;
        }
        if (users.Count < 2) {
            return true;
        }
        users.ItemById(fromUserId);
        ESUser newUser = users.ItemById(toUserId);
        IESRecordset oRs = null;
        string sSql = "";
        cESParams oParams = new cESParams();
        bool inTrans = false;
        try {
            string sRtIds1 = "", sqls = "";
            // Template ids (from both ES_Tmp and ES_TmpWord) and standard-query ids are turned
            // into object ids. For example, template ids a,b become the literal list 'a','b' after
            // quote doubling.
            if (!string.IsNullOrEmpty(sRtIds) || !string.IsNullOrEmpty(sQryIds)) {
                if (!string.IsNullOrEmpty(sRtIds)) {
                    sSql = "select objId from ES_Tmp where rtId in ({0}) union select objId from ES_TmpWord where rtId in ({1})";
                    sqls = "'" + SqlText(sRtIds).Replace(",", "','") + "'";
                    sSql = string.Format(sSql, sqls, sqls);
                }
                if (!string.IsNullOrEmpty(sQryIds)) {
                    if (!string.IsNullOrEmpty(sSql)) {
                        sSql += " union ";
                    }
                    sSql += "select objId from ES_StdQry where stdId in ({0})";
                    sSql = string.Format(sSql, sQryIds);
                }
                oRs = m_oDba.ExecQuery(sSql, oParams);
                sRtIds1 = DBHelper.LinkFldValue(oRs, "objId");
            }
            
            // The reads above run outside the transaction. Every update and delete below runs
            // inside it, so a failure rolls back all of them.
            BeginTrans(ref inTrans);
            int[] ids = null;
            if (!string.IsNullOrEmpty(sRtIds1)) {
                // Ownership moves only for objects still created by fromUserId. The three values
                // are bound by position in the order new id, new name, old id, whatever their
                // labels say.
                sSql = "update ES_BO set creUId=?,creUName=?,UpdTime=getdate() where creUId=? and objId in ({0})";
                sSql = string.Format(sSql, sRtIds1);
                // MySQL and DB2 get now() in place of getdate(). The same swap is repeated for
                // every statement below.
                if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                    sSql = sSql.Replace("getdate()", "now()");
                }
                oParams.Clear();
                DBHelper.SetCol(ref oParams, "creUId",
                 toUserId, ESDataTypes.adInteger, false, null);
                DBHelper.SetCol(ref oParams, "creUName",
                newUser.Name, ESDataTypes.adString, false, null);
                DBHelper.SetCol(ref oParams, "creUId_old",
                    fromUserId, ESDataTypes.adInteger, false, null);
                m_oDba.ExecSql(ref sSql, oParams);
                ids = Pubfunc.ToIntArray(sRtIds1, ',');
                // For each object, the update first overwrites any existing rights of the new user
                // with the old user's flags. The insert then adds a copy only where the new user
                // had no row, so the new user ends with the old user's flags either way.
                foreach (int id in ids) {
                    sSql = "update a set dgn=b.dgn,qry=b.qry,rewrite=b.rewrite,map=b.map,UpdTime=getdate() from ES_DesignAcl a,ES_DesignAcl b where a.objId={0} and a.objId=b.objId and a.userId=? and b.userId=?";
                    sSql = string.Format(sSql, id);
                    if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                        sSql = sSql.Replace("getdate()", "now()");
                    }
                    oParams.Clear();
                    DBHelper.SetCol(ref oParams, "toUserId",
                     toUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.SetCol(ref oParams, "fromUserId",
                    fromUserId, ESDataTypes.adInteger, false, null);
                    m_oDba.ExecSql(ref sSql, oParams);
                    sSql = "insert into ES_DesignAcl(userId,objId,dgn,qry,rewrite,map,UpdTime)"+ 
                        "  select ?,objId,dgn,qry,rewrite,map,getdate() from ES_DesignAcl where objId={0} and userId=? and not exists(select 1 from ES_DesignAcl where objId={0} and userId=?)";
                    sSql = string.Format(sSql, id);
                    if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                        sSql = sSql.Replace("getdate()", "now()");
                    }
                    oParams.Clear();
                    DBHelper.SetCol(ref oParams, "toUserId",
                     toUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.SetCol(ref oParams, "fromUserId",
                    fromUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.SetCol(ref oParams, "toUserId1",
                    toUserId, ESDataTypes.adInteger, false, null);
                    m_oDba.ExecSql(ref sSql, oParams);
                }
                // DBHelper.InsertData2_d_ is called with the same condition as the delete, before
                // the delete runs.
                if (!v) {
                    sSql = "delete from ES_DesignAcl where userId=? and objId in ({0})";
                    sSql = string.Format(sSql, sRtIds1);
                    oParams.Clear();
                    DBHelper.SetCol(ref oParams, "fromUserId",
                    fromUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.InsertData2_d_(m_oDba, st, "", "ES_DesignAcl", "ES_DesignAcl",
                        string.Format("userId={0} and objId in ({1})", fromUserId, sRtIds1), oParams);
                    m_oDba.ExecSql(ref sSql, oParams);
                }
            }
            // Fill standards, data domains and data tables change creator only where fromUserId is
            // still the creator, using the same three positional values.
            if (!string.IsNullOrEmpty(sStdIds)) {
                sSql = "update ES_FillStd set creUId=?,creUName=?,UpdTime=getdate() where creUId=? and stdId in ({0})";
                sSql = string.Format(sSql, sStdIds);
                if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                    sSql = sSql.Replace("getdate()", "now()");
                }
                oParams.Clear();
                DBHelper.SetCol(ref oParams, "creUId",
                 toUserId, ESDataTypes.adInteger, false, null);
                DBHelper.SetCol(ref oParams, "creUName",
                newUser.Name, ESDataTypes.adString, false, null);
                DBHelper.SetCol(ref oParams, "creUId_old",
                    fromUserId, ESDataTypes.adInteger, false, null);
                m_oDba.ExecSql(ref sSql, oParams);
            }
            if (!string.IsNullOrEmpty(sDomainIds)) {
                sSql = "update ES_DataDomain set creUId=?,creUName=?,UpdTime=getdate() where creUId=? and domainId in ({0})";
                sSql = string.Format(sSql, sDomainIds);
                if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                    sSql = sSql.Replace("getdate()", "now()");
                }
                oParams.Clear();
                DBHelper.SetCol(ref oParams, "creUId",
                 toUserId, ESDataTypes.adInteger, false, null);
                DBHelper.SetCol(ref oParams, "creUName",
                newUser.Name, ESDataTypes.adString, false, null);
                DBHelper.SetCol(ref oParams, "creUId_old",
                    fromUserId, ESDataTypes.adInteger, false, null);
                m_oDba.ExecSql(ref sSql, oParams);
            }
            if (!string.IsNullOrEmpty(sDtIds)) {
                sSql = "update ES_DataTable set creUId=?,creUName=?,UpdTime=getdate() where creUId=? and dtId in ({0})";
                sSql = string.Format(sSql, sDtIds);
                if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                    sSql = sSql.Replace("getdate()", "now()");
                }
                oParams.Clear();
                DBHelper.SetCol(ref oParams, "creUId",
                 toUserId, ESDataTypes.adInteger, false, null);
                DBHelper.SetCol(ref oParams, "creUName",
                newUser.Name, ESDataTypes.adString, false, null);
                DBHelper.SetCol(ref oParams, "creUId_old",
                    fromUserId, ESDataTypes.adInteger, false, null);
                m_oDba.ExecSql(ref sSql, oParams);
                // The data table ids take over sRtIds1, so the rights copy and delete below use
                // table ids, not object ids.
                sRtIds1 = sDtIds;
                ids = Pubfunc.ToIntArray(sRtIds1, ',');
                foreach (int id in ids) {
                    // Data table rights follow the same overwrite-then-insert pattern as object
                    // rights, without the dgn column.
                    sSql = "update a set qry=b.qry,rewrite=b.rewrite,map=b.map,UpdTime=getdate() from ES_DtDesignAcl a,ES_DtDesignAcl b where a.dtId={0} and a.dtId=b.dtId and a.userId=? and b.userId=?";
                    sSql = string.Format(sSql, id);
                    if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                        sSql = sSql.Replace("getdate()", "now()");
                    }
                    oParams.Clear();
                    DBHelper.SetCol(ref oParams, "toUserId",
                     toUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.SetCol(ref oParams, "fromUserId",
                    fromUserId, ESDataTypes.adInteger, false, null);
                    m_oDba.ExecSql(ref sSql, oParams);
                    sSql = "insert into ES_DtDesignAcl(userId,dtId,qry,rewrite,map,UpdTime)" + 
                        "  select ?,dtId,qry,rewrite,map,getdate() from ES_DtDesignAcl where dtId={0} and userId=? and not exists(select 1 from ES_DtDesignAcl where dtId={0} and userId=?)";
                    sSql = string.Format(sSql, id);
                    if (m_oDba.DBMSType == DBMSTypes.adMySQL || m_oDba.DBMSType == DBMSTypes.adDB2) {
                        sSql = sSql.Replace("getdate()", "now()");
                    }
                    oParams.Clear();
                    DBHelper.SetCol(ref oParams, "toUserId",
                     toUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.SetCol(ref oParams, "fromUserId",
                    fromUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.SetCol(ref oParams, "toUserId1",
                    toUserId, ESDataTypes.adInteger, false, null);
                    m_oDba.ExecSql(ref sSql, oParams);
                }
                if (!v) {
                    sSql = "delete from ES_DtDesignAcl where userId=? and dtId in ({0})";
                    sSql = string.Format(sSql, sRtIds1);
                    oParams.Clear();
                    DBHelper.SetCol(ref oParams, "fromUserId",
                    fromUserId, ESDataTypes.adInteger, false, null);
                    DBHelper.InsertData2_d_(m_oDba, st, "", "ES_DtDesignAcl", "ES_DtDesignAcl",
                        string.Format("userId={0} and dtId in ({1})", fromUserId, sRtIds1), oParams);
                    m_oDba.ExecSql(ref sSql, oParams);
                }
            }
            // The old user's recent list is cleared only on a real hand-over, not when v keeps the
            // old rights.
            if (!v) {
                sSql = "delete from ES_URecent where userId=?";
                oParams.Clear();
                DBHelper.SetCol(ref oParams, "fromUserId",
                fromUserId, ESDataTypes.adInteger, false, null);
                m_oDba.ExecSql(ref sSql, oParams);
            }
            // The commit's own result becomes the method's result.
            return CommitTrans(ref inTrans);
        }
        catch (Exception e) {
            SetErr("Error in cAcMgr.HandOverDesign: " + e.Message);
            RollbackTrans(ref inTrans);
            return false;
        }
        finally {
            EndTrans(inTrans);
            if (oRs != null) {
                oRs.Dispose();
                oRs = null;
            }
        }
    }

    /// <summary>
    /// Doubles every single quote so a value can sit inside a quoted SQL literal. Null is returned
    /// unchanged.
    /// </summary>
    private static string SqlText(string value) {
        return value == null ? value : value.Replace("'", "''");
    }

    /// <summary>
    /// Keeps only items that parse as integers and rewrites them in plain form. For example, " 3,
    /// x,07" becomes "3,7". If no item parses, the result is an empty string, and callers then skip
    /// that section.
    /// </summary>
    private static string ToIdList(string ids) {
        if (string.IsNullOrEmpty(ids)) {
            return ids;
        }
        List<string> items = new List<string>();
        int id;
        foreach (string item in ids.Split(',')) {
            if (int.TryParse(item.Trim(), out id)) {
                items.Add(id.ToString());
            }
        }
        return string.Join(",", items.ToArray());
    }
}
