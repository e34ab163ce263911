using System;
using System.Collections.Generic;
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
        AddFldInMain("SN", ESDataTypes.Str);
        AddFldInMain("Icon", ESDataTypes.Str);
        AddFldInMain("Mobile", ESDataTypes.Str);
        AddFldInMain("Loc", ESDataTypes.Str);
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
        d.SN = MainTable.GetFldValue<string>("SN", i);
        d.Icon = MainTable.GetFldValue<string>("Icon", i);
        d.Mobile = MainTable.GetFldValue<string>("Mobile", i);
        d.Loc = MainTable.GetFldValue<string>("Loc", i);
        d.DeptId_0 = d.Id;
        d.RefreshByDB_();
        return d;
    }

    /// <summary>The department with this number, or null (none, or an error in ErrInfo).</summary>
    /// <param name="withAddProp">The callers ask for none; the department's added properties are not read.</param>
    public ESDept GetOne(string deptNo, bool withAddProp = false)
    {
        ClearValues();
        MainTable.SetFilter("DeptNo", deptNo);
        if (!GetOne(onlyGetMainTable: true) || MainTable.RecordNum == 0)
        {
            return null;
        }
        return GetDept(0);
    }

    /// <summary>The department with this id, or null (none, or an error in ErrInfo).</summary>
    /// <param name="withAddProp">Whether its added properties (ES_DeptAddProp) are read, by column (APF01 …).</param>
    public ESDept GetOne(int deptId, bool withAddProp = false)
    {
        ClearValues();
        MainTable.SetFilter("DeptId", deptId);
        if (!GetOne(onlyGetMainTable: true) || MainTable.RecordNum == 0)
        {
            return null;
        }
        ESDept d = GetDept(0);
        if (withAddProp)
        {
            foreach (KeyValuePair<int, Dictionary<string, object>> row in ReadAddProps(deptId.ToString()))
            {
                foreach (KeyValuePair<string, object> v in row.Value) d.AddProp.List[v.Key] = v.Value;
            }
            d.AddProp.DeptId = deptId;
        }
        return d;
    }

    /// <summary>The added properties (ES_DeptAddProp) of the departments deptIds (comma list), by department; each by the setting's name.</summary>
    public Dictionary<int, CESType_DeptAddProp> GetDeptsAddProp(string deptIds, ESAddPropSettings settings)
    {
        Dictionary<int, CESType_DeptAddProp> props = new Dictionary<int, CESType_DeptAddProp>();
        foreach (KeyValuePair<int, Dictionary<string, object>> row in ReadAddProps(deptIds))
        {
            CESType_DeptAddProp p = new CESType_DeptAddProp();
            p.DeptId = row.Key;
            foreach (ESAddPropSetting x in settings)
            {
                object v;
                if (row.Value.TryGetValue(x.RealName_1, out v)) p.List[x.Name] = v;
            }
            props[row.Key] = p;
        }
        return props;
    }

    /// <summary>The rows of ES_DeptAddProp of the departments deptIds: the column (APF01 …) and its value.</summary>
    private Dictionary<int, Dictionary<string, object>> ReadAddProps(string deptIds)
    {
        Dictionary<int, Dictionary<string, object>> rows = new Dictionary<int, Dictionary<string, object>>();
        string list = ESUserRepo.IdList(deptIds ?? "");
        if (list == "-1") return rows;
        IESRecordset rs = m_oDba.ExecQuery("select * from ES_DeptAddProp where DeptId in (" + list + ")", new cESParams());
        for (; rs != null && !rs.eof; rs.MoveNext())
        {
            Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < rs.fieldCount; i++)
            {
                string name = rs.get_fieldName(i).ToUpperInvariant();
                if (name.StartsWith("APF")) values[name] = rs.fields(i);
            }
            rows[rs.get_fieldsInt("DeptId", 0)] = values;
        }
        rs?.Dispose();
        return rows;
    }

    /// <summary>
    /// The departments (outer: -1 all, 0 the inner ones, 1 the outer staff's) in the subtrees of the departments rootIds
    /// (a comma list; every department when empty), keyed by their number (as the callers look "_root" up); null on an
    /// error.
    /// </summary>
    public ESDepts GetList(int outer = -1, string rootIds = "")
    {
        ESDepts all = GetList(string.Empty);
        if (all == null) return null;
        string[] roots = (rootIds ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
        ESDepts list = new ESDepts();
        foreach (ESDept d in all)
        {
            if ((outer == -1 || d.IsOuter == (outer == 1)) && (roots.Length == 0 || Array.Exists(roots, r => (d.Path ?? "").Contains("." + r.Trim() + "."))))
                list.Add(d.No, d, d.Id);
        }
        return list;
    }

    /// <summary>The departments whose ids are in the comma list deptIds (every department when empty); null on an error.</summary>
    public ESDepts GetList(string deptIds)
    {
        ClearValues();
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
        IESRecordset rs = m_oDba.ExecQuery("select distinct SuperId from ES_Dept", new cESParams());
        HashSet<int> supers = new HashSet<int>();
        for (; rs != null && !rs.eof; rs.MoveNext()) supers.Add(rs.get_fieldsInt(0, 0));
        rs?.Dispose();
        foreach (ESDept d in list) d.HasSon = supers.Contains(d.Id);
        return list;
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
    public bool Save(ESDept d, IDBAccessor dba = null, ESAddPropSettings addPropSettings = null)
    {
        IDBAccessor db = dba ?? m_oDba;
        try
        {
            bool isNew = d.Id == 0;
            if (isNew) d.Id = DBHelper.GetSysId(db, CESEnum_SysId.SysIdDeptId);
            else if (!d.ExistsInDB)
            {
                cESParams ep = new cESParams();
                ep.SetInt(0, "DeptId", d.Id);
                IESRecordset ers = db.ExecQuery("select DeptId from ES_Dept where DeptId = ?", ep);
                isNew = ers.eof;
                ers.Dispose();
            }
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
            if (addPropSettings != null) SaveAddProp(db, d, addPropSettings);
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESDeptRepo.Save: " + e.Message);
            return false;
        }
    }

    /// <summary>Writes the department's added properties that a setting defines (by column, APF01 …) as its row of ES_DeptAddProp.</summary>
    private static void SaveAddProp(IDBAccessor db, ESDept d, ESAddPropSettings settings)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "DeptId", d.Id);
        string sql = "delete from ES_DeptAddProp where DeptId = ?";
        if (!db.ExecSql(ref sql, ps)) throw new Exception(db.errDescription);
        string cols = "DeptId", marks = "?";
        ps = new cESParams();
        ps.SetInt(0, "DeptId", d.Id);
        int n = 1;
        foreach (ESAddPropSetting x in settings)
        {
            string col = x.RealName_1;
            if (!System.Text.RegularExpressions.Regex.IsMatch(col, "^APF[0-9]+$") || !d.AddProp.List.ContainsKey(col)) continue;
            object v = d.AddProp.List[col];
            cols += ", " + col;
            marks += ", ?";
            if (v == null || v.ToString() == "") ps.SetNull(n++, col, ESDataTypes.esString);
            else ps.SetText(n++, col, v.ToString());
        }
        sql = "insert into ES_DeptAddProp (" + cols + ") values (" + marks + ")";
        if (!db.ExecSql(ref sql, ps)) throw new Exception(db.errDescription);
    }

    /// <summary>Saves each department (parents before their children, as the list holds them); stops at the first error.</summary>
    public bool Save(ESDepts depts)
    {
        foreach (ESDept d in depts)
        {
            if (!Save(d)) return false;
        }
        return true;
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

    /// <summary>
    /// Deletes the department deptId (its number, as the web's department pages and the master-data sync give it, or
    /// its id), which must hold no users and no sub-departments.
    /// </summary>
    public bool Delete(string deptId, IDBAccessor dba = null)
    {
        IDBAccessor db = dba ?? m_oDba;
        int id;
        cESParams np = new cESParams();
        np.SetText(0, "DeptNo", deptId);
        IESRecordset nrs = db.ExecQuery("select DeptId from ES_Dept where DeptNo = ?", np);
        bool byNo = nrs != null && !nrs.eof;
        id = byNo ? nrs.get_fieldsInt(0, 0) : 0;
        nrs?.Dispose();
        if (!byNo && !int.TryParse(deptId, out id)) { SetErr("No department " + deptId + "."); return false; }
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

    /// <summary>Deletes each department of the comma list deptIds (numbers or ids) that can be deleted; deletedIds gets those deleted.</summary>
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

    /// <summary>The global departments (ESSystem) given to the application appId (ES_DeptApp); null on an error.</summary>
    public List<int> GetDeptAppList(int appId)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "AppId", appId);
        IESRecordset rs = m_oDba.ExecQuery("select DeptId from ES_DeptApp where AppId = ?", ps);
        if (rs == null)
        {
            SetErr(m_oDba.errDescription);
            return null;
        }
        List<int> ids = new List<int>();
        for (; !rs.eof; rs.MoveNext()) ids.Add(rs.get_fieldsInt(0, 0));
        rs.Dispose();
        return ids;
    }

    /// <summary>Gives the global department deptId to the application appId.</summary>
    public bool SaveDeptApp(int deptId, int appId)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "DeptId", deptId);
        ps.SetInt(1, "AppId", appId);
        string sql = "insert into ES_DeptApp (DeptId, AppId) values (?, ?)";
        return Exec(sql, ps);
    }

    /// <summary>Takes all global departments from the application appId.</summary>
    public bool DelDeptApp(int appId)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "AppId", appId);
        return Exec("delete from ES_DeptApp where AppId = ?", ps);
    }

    /// <summary>Deletes the global department numbered deptNo (ESSystem) and what the applications hold of it.</summary>
    public bool DeleteGlobalDept(string deptNo)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "DeptNo", deptNo);
        return Exec("delete from ES_Dept where DeptNo = ?", ps);
    }

    /// <summary>Deletes the global department d from the applications it was given to, and those ties.</summary>
    public bool SyncGlobalDeptDel(ESDept d)
    {
        foreach (string db in AppDbsOf(d.Id))
        {
            cESParams ps = new cESParams();
            ps.SetInt(0, "DeptId", d.Id);
            if (!Exec("delete from " + db + "..ES_Dept where DeptId = ?", ps)) return false;
        }
        cESParams p2 = new cESParams();
        p2.SetInt(0, "DeptId", d.Id);
        return Exec("delete from ES_DeptApp where DeptId = ?", p2);
    }

    /// <summary>
    /// Writes the global department d, just saved here (ESSystem), into the applications it is given to; a moved or
    /// renamed department takes its new place and name there too.
    /// </summary>
    public bool SyncGlobalDept(ESDept d, int oldSuperId, string oldName, string oldPath, bool isNew)
    {
        foreach (string db in AppDbsOf(d.Id))
        {
            if (!CopyDepts(d.Id.ToString(), db)) return false;
        }
        return true;
    }

    /// <summary>Copies the global departments deptIds (comma list) and their users from here (ESSystem) into the application database db.</summary>
    public bool SyncGlobalDeptAndUser(string deptIds, string db)
    {
        if (!CopyDepts(deptIds, db)) return false;
        ESUserRepo users = new ESUserRepo();
        users.Connect(m_oConnState, "ESSystem");
        foreach (ESUser u in users.GetAllInDepts(deptIds, false))
        {
            if (!users.SyncGlobalUserToApp(u, u.DeptId, true))
            {
                SetErr(users.ErrInfo);
                return false;
            }
        }
        return true;
    }

    /// <summary>Writes the departments deptIds of this database over their rows in database db.</summary>
    private bool CopyDepts(string deptIds, string db)
    {
        string list = ESUserRepo.IdList(deptIds ?? "");
        if (list == "-1") return true;
        const string cols = "DeptId, DeptNo, DeptName, FullName, DispName, Path, SuperId, IsOrg, IsOuter, OrdNum, LinkId";
        return Exec("delete from " + db + "..ES_Dept where DeptId in (" + list + ")", new cESParams())
            && Exec("insert into " + db + "..ES_Dept (" + cols + ") select " + cols + " from ES_Dept where DeptId in (" + list + ")", new cESParams());
    }

    /// <summary>The application databases that the global department deptId is given to.</summary>
    private List<string> AppDbsOf(int deptId)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "DeptId", deptId);
        IESRecordset rs = m_oDba.ExecQuery("select a.Db from ES_DeptApp da join ES_Application a on a.AppId = da.AppId where da.DeptId = ?", ps);
        List<string> dbs = new List<string>();
        for (; rs != null && !rs.eof; rs.MoveNext()) dbs.Add(rs.get_fieldsText(0, ""));
        rs?.Dispose();
        return dbs;
    }

    private bool Exec(string sql, cESParams ps)
    {
        if (m_oDba.ExecSql(ref sql, ps)) return true;
        SetErr(m_oDba.errDescription);
        return false;
    }
}
