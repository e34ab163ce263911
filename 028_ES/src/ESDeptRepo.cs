using System;
using CLDBCommon;

/// <summary>
/// Departments (ES_Dept) as the user, LDAP sync, outer-link and case-import code reads them: one
/// department by number (such as the roots "_root", "_groot" and "_out"), or a list.
/// </summary>
public class ESDeptRepo : BOSet
{
    public ESDeptRepo()
    {
        this.Init_();
    }

    protected override void Init_()
    {
        SetMainTable("ES_Dept", "", GetDisplayName(Enum_DispName.ES_Dept), "", "OrdNum,DeptId");
        AddFldInMain("DeptId", ESDataTypes.Int, "", "", 0, true);
        AddFldInMain("DeptNo", ESDataTypes.Str, GetDisplayName(Enum_DispName.dept_no), "", 0);
        AddFldInMain("DeptName", ESDataTypes.Str, GetDisplayName(Enum_DispName.dept_name), "", 50);
        AddFldInMain("FullName", ESDataTypes.Str);
        AddFldInMain("DispName", ESDataTypes.Str);
        AddFldInMain("Path", ESDataTypes.Str);
        AddFldInMain("SuperId", ESDataTypes.Int);
        AddFldInMain("IsOrg", ESDataTypes.Int);
        AddFldInMain("IsOuter", ESDataTypes.Int);
        AddFldInMain("OrdNum", ESDataTypes.Int);
        AddFldInMain("LinkId", ESDataTypes.Int);
    }

    private ESDept GetDept(int i)
    {
        ESDept d = new ESDept();
        d.Id = MainTable.GetFldValue<int>("DeptId", i);
        d.No = MainTable.GetFldValue<string>("DeptNo", i);
        d.Name = MainTable.GetFldValue<string>("DeptName", i);
        d.FullName = MainTable.GetFldValue<string>("FullName", i);
        d.DispName = MainTable.GetFldValue<string>("DispName", i);
        d.Path = MainTable.GetFldValue<string>("Path", i);
        d.SuperId = MainTable.GetFldValue<int>("SuperId", i);
        d.IsOrg = MainTable.GetFldValue<int>("IsOrg", i) == 1;
        d.IsOuter = MainTable.GetFldValue<int>("IsOuter", i) == 1;
        d.OrdNum = MainTable.GetFldValue<int>("OrdNum", i);
        d.LinkId = MainTable.GetFldValue<int>("LinkId", i);
        d.DeptId_0 = d.Id;
        d.__n280381b4c8703632d91e387f();
        return d;
    }

    /// <summary>The department with this number, or null (none, or an error in ErrInfo).</summary>
    /// <param name="withAddProp">The callers ask for none; the department's added properties are not read.</param>
    public ESDept GetOne(string deptNo, bool withAddProp = false)
    {
        ClearValues();
        MainTable.SetFilter("DeptNo", deptNo);
        if (!GetOne(true) || MainTable.RecordNum == 0)
        {
            return null;
        }
        return GetDept(0);
    }

    /// <summary>The department with this id, or null (none, or an error in ErrInfo).</summary>
    /// <param name="withAddProp">As in GetOne by number: the added properties are not read.</param>
    public ESDept GetOne(int deptId, bool withAddProp = false)
    {
        ClearValues();
        MainTable.SetFilter("DeptId", deptId);
        if (!GetOne(true) || MainTable.RecordNum == 0)
        {
            return null;
        }
        return GetDept(0);
    }

    /// <summary>
    /// Departments under superId (-1: all), limited to the comma list deptIds when it is given, keyed by their number
    /// (as the callers look "_root" up); null on an error.
    /// </summary>
    public ESDepts GetList(int superId = -1, string deptIds = "")
    {
        ClearValues();
        if (superId != -1)
        {
            MainTable.SetFilter("SuperId", superId);
        }
        if (!string.IsNullOrEmpty(deptIds))
        {
            MainTable.SetFilterIn("DeptId", deptIds);
        }
        if (!GetList(true))
        {
            return null;
        }
        ESDepts list = new ESDepts();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            ESDept d = GetDept(i);
            list.Add(d.No, d, d.Id);
        }
        return list;
    }

    /// <summary>The departments whose ids are in the comma list deptIds.</summary>
    public ESDepts GetList(string deptIds)
    {
        return GetList(-1, deptIds);
    }

    /// <summary>Whether the department's number and name are free (no other department holds them); msg tells which is not.</summary>
    public bool CheckUnique(ESDept d, ref string msg)
    {
        string sql = "select DeptNo, DeptName from ES_Dept where DeptId <> ? and (DeptNo = ? or DeptName = ?)";
        cESParams ps = new cESParams();
        ps.SetInt(0, "DeptId", d.Id);
        ps.SetText(1, "DeptNo", d.No);
        ps.SetText(2, "DeptName", d.Name);
        IESRecordset rs = m_oDba.ExecQuery(sql, ps);
        bool free = rs.eof;
        if (!free) msg = rs.get_fieldsText("DeptNo", "") == d.No ? "Department number " + d.No + " is in use." : "Department name " + d.Name + " is in use.";
        rs.Dispose();
        return free;
    }

    /// <summary>
    /// Adds the department (a new id when it has none) or updates it; its Path is the parent's path and its id
    /// (".1.5."), its FullName the parent's full name and its name joined by "/".
    /// </summary>
    public bool Save(ESDept d, IDBAccessor dba = null)
    {
        IDBAccessor db = dba ?? m_oDba;
        try
        {
            bool isNew = d.Id == 0;
            if (isNew) d.Id = DBHelper.GetSysId(db, CESEnum_SysId.SysIdDeptId);
            string superPath = ".", superFullName = "";
            if (d.SuperId != 0)
            {
                cESParams sp = new cESParams();
                sp.SetInt(0, "DeptId", d.SuperId);
                IESRecordset rs = db.ExecQuery("select Path, FullName from ES_Dept where DeptId = ?", sp);
                if (!rs.eof)
                {
                    superPath = rs.get_fieldsText("Path", ".");
                    superFullName = rs.get_fieldsText("FullName", "") + "/";
                }
                rs.Dispose();
            }
            d.Path = superPath + d.Id + ".";
            d.FullName = superFullName + d.Name;
            string sql = isNew
                ? "insert into ES_Dept (DeptNo, DeptName, FullName, DispName, Path, SuperId, IsOrg, IsOuter, OrdNum, DeptId) values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                : "update ES_Dept set DeptNo = ?, DeptName = ?, FullName = ?, DispName = ?, Path = ?, SuperId = ?, IsOrg = ?, IsOuter = ?, OrdNum = ? where DeptId = ?";
            cESParams ps = new cESParams();
            ps.SetText(0, "DeptNo", d.No);
            ps.SetText(1, "DeptName", d.Name);
            ps.SetText(2, "FullName", d.FullName);
            ps.SetText(3, "DispName", string.IsNullOrEmpty(d.DispName) ? d.Name : d.DispName);
            ps.SetText(4, "Path", d.Path);
            ps.SetInt(5, "SuperId", d.SuperId);
            ps.SetInt(6, "IsOrg", d.IsOrg ? 1 : 0);
            ps.SetInt(7, "IsOuter", d.IsOuter ? 1 : 0);
            ps.SetInt(8, "OrdNum", d.OrdNum);
            ps.SetInt(9, "DeptId", d.Id);
            if (!db.ExecSql(ref sql, ps)) ThrowError(db.errDescription);
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESDeptRepo.Save: " + e.Message);
            return false;
        }
    }

    /// <summary>The ids (joined by commas) of the users holding the "Dept Admin" role for the department.</summary>
    public string GetAdmin(int deptId)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "DeptId", deptId);
        IESRecordset rs = m_oDba.ExecQuery("select d.UserId from ES_UserRole_Dept d, ES_Role r where r.RoleId = d.RoleId and r.RoleName = 'Dept Admin' and d.DeptId = ?", ps);
        string ids = "";
        for (; !rs.eof; rs.MoveNext()) ids += (ids == "" ? "" : ",") + rs.get_fieldsInt(0, 0);
        rs.Dispose();
        return ids;
    }

    /// <summary>Makes exactly the users userIds (ids joined by commas) the department's holders of the "Dept Admin" role.</summary>
    public bool SetAdmin(string userIds, int deptId)
    {
        bool selfTrans = false;
        try
        {
            cESParams ps = new cESParams();
            IESRecordset rs = m_oDba.ExecQuery("select RoleId from ES_Role where RoleName = 'Dept Admin'", ps);
            int roleId = rs.eof ? 0 : rs.get_fieldsInt(0, 0);
            rs.Dispose();
            if (roleId == 0) { SetErr("The role Dept Admin does not exist."); return false; }
            BeginTrans(ref selfTrans);
            string sql = "delete from ES_UserRole_Dept where RoleId = ? and DeptId = ?";
            ps = new cESParams();
            ps.SetInt(0, "RoleId", roleId);
            ps.SetInt(1, "DeptId", deptId);
            if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
            foreach (string s in (userIds ?? "").Split(','))
            {
                int userId;
                if (!int.TryParse(s.Trim(), out userId)) continue;
                sql = "insert into ES_UserRole_Dept (UserId, RoleId, DeptScope, DeptId) values (?, ?, ?, ?)";
                ps = new cESParams();
                ps.SetInt(0, "UserId", userId);
                ps.SetInt(1, "RoleId", roleId);
                ps.SetInt(2, "DeptScope", 2);
                ps.SetInt(3, "DeptId", deptId);
                if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
            }
            return CommitTrans(ref selfTrans);
        }
        catch (Exception e)
        {
            SetErr("Error in ESDeptRepo.SetAdmin: " + e.Message);
            return false;
        }
        finally
        {
            EndTrans(selfTrans);
        }
    }

    /// <summary>Deletes the department deptId, which must hold no users and no sub-departments.</summary>
    public bool Delete(string deptId, IDBAccessor dba)
    {
        IDBAccessor db = dba ?? m_oDba;
        int id;
        if (!int.TryParse(deptId, out id)) { SetErr("No department " + deptId + "."); return false; }
        cESParams ps = new cESParams();
        ps.SetInt(0, "DeptId", id);
        ps.SetInt(1, "SuperId", id);
        IESRecordset rs = db.ExecQuery("select (select count(*) from ES_User where DeptId = ?) + (select count(*) from ES_Dept where SuperId = ?)", ps);
        int inUse = rs.get_fieldsInt(0, 0);
        rs.Dispose();
        if (inUse > 0) { SetErr("Department " + deptId + " still holds users or departments."); return false; }
        string sql = "delete from ES_Dept where DeptId = ?";
        ps = new cESParams();
        ps.SetInt(0, "DeptId", id);
        if (db.ExecSql(ref sql, ps)) return true;
        SetErr(db.errDescription);
        return false;
    }

    /// <summary>Deletes each department of the comma list deptIds that can be deleted; deletedIds gets those deleted.</summary>
    public bool Delete_n(string deptIds, ref string deletedIds)
    {
        deletedIds = "";
        foreach (string id in deptIds.Split(','))
        {
            if (Delete(id.Trim(), null)) deletedIds += (deletedIds == "" ? "" : ",") + id.Trim();
        }
        ClearErr();
        return true;
    }
}
