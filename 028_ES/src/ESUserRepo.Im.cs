using System;
using System.Collections.Generic;
using CLDBCommon;
using ESCore3;

/// <summary>
/// The IM client's contacts of a user (ES_ImUserContact: contactId, alias, grpName) and its contact groups
/// (ES_ImContactGrp), and the user list in the form the clients ask for it.
/// </summary>
public partial class ESUserRepo : BOSet
{
    /// <summary>
    /// Users filtered as the callers ask: by role (roleName, roleId), type (uType, -1 for any), departments (deptIds,
    /// with their sub-departments by ES_Dept.Path when withSubDept), the listed ids (inUserIds), valid accounts
    /// only (AccState 0) and manager (mgrId, 0 for any); keyed by login, null on an error.
    /// </summary>
    public ESUsers GetList(string roleName, int roleId, int uType = -1, string deptIds = "", bool withSubDept = false,
        string inUserIds = "", bool validOnly = false, int mgrId = 0, bool withRightInfo = false, bool withRecent = true,
        bool withChargeDept = false)
    {
        string sql = "select u.UserId from ES_User u where 1 = 1";
        cESParams ps = new cESParams();
        int n = 0;
        if (!string.IsNullOrEmpty(roleName))
        {
            sql += " and u.UserId in (select UserId from ES_v_UserRole where RoleName = ?)";
            ps.SetText(n++, "RoleName", roleName);
        }
        if (roleId > 0)
        {
            sql += " and u.UserId in (select UserId from ES_UserRole where RoleId = ?)";
            ps.SetInt(n++, "RoleId", roleId);
        }
        if (uType >= 0)
        {
            sql += " and u.UType = ?";
            ps.SetInt(n++, "UType", uType);
        }
        if (!string.IsNullOrEmpty(deptIds))
        {
            string ids = IdList(deptIds);
            sql += withSubDept
                ? " and u.DeptId in (select s.DeptId from ES_Dept s, ES_Dept p where p.DeptId in (" + ids + ") and (s.DeptId = p.DeptId or s.Path like p.Path || '%'))"
                : " and u.DeptId in (" + ids + ")";
        }
        if (!string.IsNullOrEmpty(inUserIds)) sql += " and u.UserId in (" + IdList(inUserIds) + ")";
        if (validOnly)
        {
            sql += " and coalesce(u.AccState, 0) = ?";
            ps.SetInt(n++, "AccState", (int)CommonLib.CESEnum_UserState.normal);
        }
        if (mgrId > 0)
        {
            sql += " and u.UserId in (select UserId from ES_UserMgr where MgrId = ?)";
            ps.SetInt(n++, "MgrId", mgrId);
        }
        IESRecordset rs = null;
        try
        {
            rs = m_oDba.ExecQuery(sql, ps);
            System.Collections.Generic.HashSet<int> found = new System.Collections.Generic.HashSet<int>();
            for (; !rs.eof; rs.MoveNext()) found.Add(rs.get_fieldsInt(0, 0));
            ESUsers all = GetAll();
            if (all == null) return null;
            ESUsers us = new ESUsers();
            foreach (ESUser u in all)
                if (found.Contains(u.Id) && !us.ContainsKey(u.Login)) us.Add(u.Login, u, u.Id);
            return us;
        }
        catch (Exception e)
        {
            SetErr("Error in ESUserRepo.GetList: " + e.Message);
            return null;
        }
        finally
        {
            if (rs != null) rs.Dispose();
        }
    }

    /// <summary>
    /// The users who may design templates (IsDesigner), keyed by login, as the client's look-ups list them; an
    /// organisation id above 0 keeps that organisation's. Null on an error.
    /// </summary>
    public ESUsers GetAllDesigner(int userId, int deptId, int orgId)
    {
        ESUsers all = GetAll();
        if (all == null) return null;
        ESUsers us = new ESUsers();
        foreach (ESUser u in all)
            if (u.IsDesigner && (orgId <= 0 || u.OrgId == orgId) && !us.ContainsKey(u.Login)) us.Add(u.Login, u, u.Id);
        return us;
    }

    /// <summary>The contacts of userId, those of group grpName only when it is given.</summary>
    public ImUserContacts GetImUserContact(int userId, string grpName)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        string sql = "select UserId, contactId, alias, grpName from ES_ImUserContact where UserId = ?";
        if (!string.IsNullOrEmpty(grpName)) { ps.SetText(1, "grpName", grpName); sql += " and grpName = ?"; }
        IESRecordset rs = m_oDba.ExecQuery(sql, ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        ImUserContacts list = new ImUserContacts();
        for (; !rs.eof; rs.MoveNext())
        {
            ImUserContact c = new ImUserContact();
            c.UserId = rs.get_fieldsInt("UserId");
            c.ContactId = rs.get_fieldsInt("contactId");
            c.Alias = rs.get_fieldsText("alias");
            c.GrpName = rs.get_fieldsText("grpName");
            list.Add(c);
        }
        return list;
    }

    /// <summary>The names of userId's contact groups.</summary>
    public List<string> GetImContactGrp(int userId)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        IESRecordset rs = m_oDba.ExecQuery("select grpName from ES_ImContactGrp where UserId = ? order by grpName", ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        List<string> list = new List<string>();
        for (; !rs.eof; rs.MoveNext()) list.Add(rs.get_fieldsText("grpName"));
        return list;
    }

    /// <summary>Adds the contacts (each with its UserId), leaving out those already there.</summary>
    public bool AddImContact(ImUserContacts contacts)
    {
        foreach (ImUserContact c in contacts)
        {
            cESParams ps = new cESParams();
            ps.SetInt(0, "UserId", c.UserId);
            ps.SetInt(1, "contactId", c.ContactId);
            ps.SetText(2, "alias", c.Alias ?? "");
            ps.SetText(3, "grpName", c.GrpName ?? "");
            if (!Exec("insert into ES_ImUserContact (UserId, contactId, alias, grpName) select ?, ?, ?, ? where not exists " +
                "(select 1 from ES_ImUserContact where UserId = " + c.UserId + " and contactId = " + c.ContactId + ")", ps)) return false;
        }
        return true;
    }

    public bool DelImContact(int userId, int contactId)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        ps.SetInt(1, "contactId", contactId);
        return Exec("delete from ES_ImUserContact where UserId = ? and contactId = ?", ps);
    }

    /// <summary>Puts the listed contacts (comma list of ids) of userId into group grpName ("" for none).</summary>
    public bool UpdateContactGrp(int userId, string contactIds, string grpName)
    {
        foreach (string id in (contactIds ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
            cESParams ps = new cESParams();
            ps.SetText(0, "grpName", grpName ?? "");
            ps.SetInt(1, "UserId", userId);
            ps.SetInt(2, "contactId", Convert.ToInt32(id));
            if (!Exec("update ES_ImUserContact set grpName = ? where UserId = ? and contactId = ?", ps)) return false;
        }
        return true;
    }

    public bool AddContactGrp(int userId, string grpName)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        ps.SetText(1, "grpName", grpName);
        return Exec("insert into ES_ImContactGrp (UserId, grpName) values (?, ?)", ps);
    }

    /// <summary>Removes the group; its contacts stay, in no group.</summary>
    public bool DelImContactGrp(int userId, string grpName)
    {
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        ps.SetText(1, "grpName", grpName);
        return Exec("update ES_ImUserContact set grpName = '' where UserId = ? and grpName = ?", ps)
            && Exec("delete from ES_ImContactGrp where UserId = ? and grpName = ?", ps);
    }

    private bool Exec(string sql, cESParams ps)
    {
        ClearErr();
        if (!m_oDba.ExecSql(ref sql, ps)) { SetErr(m_oDba.errDescription); return false; }
        m_oDba.CommitTrans();
        return true;
    }
}
