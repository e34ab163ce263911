using System;

public partial class ESUserRepo : BOSet
{
    /// <summary>
    /// The users holding the role roleName (ES_v_UserRole), with Id, Name and Login.
    /// </summary>
    public ESUsers GetList(string roleName)
    {
        ESUsers us = new ESUsers();
        BOTable t1 = SubTable("ES_v_UserRole");
        t1.ClearValuesAndFilter();
        t1.SetFilter("RoleName", roleName, "=", null, false);
        t1.GetList(true, "UserId,UserName,UserLogin", "", false, 0, false);
        for (int i = 0; i < t1.RecordNum; i++)
        {
            ESUser u1 = new ESUser();
            u1.Id = t1.GetFldValue<int>("UserId", i);
            u1.Name = t1.GetFldValue<string>("UserName", i);
            u1.Login = t1.GetFldValue<string>("UserLogin", i);
            if (us.ContainsKey(u1.Login) == false)
                us.Add(u1.Login, u1, u1.Id);
        }
        return us;
    }
    /// <summary>
    /// The users that pass every filter given (an empty or non-positive one is left out): holders of the role
    /// roleName or roleId, of the user type uType, in the departments deptIds (with their sub-departments when
    /// withSubDept, by ES_Dept.Path), among the ids inUserIds, in the normal state when validOnly, managed by
    /// mgrId; keyed by lower-case login (by name when byName). Null on an error.
    /// </summary>
    public ESUsers GetList(string roleName, int roleId, int uType, string deptIds, bool withSubDept = false, string inUserIds = "",
        bool validOnly = false, int mgrId = 0, bool byName = false)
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
            ESUsers all = GetAll(byName);
            if (all == null) return null;
            ESUsers us = new ESUsers();
            foreach (ESUser u in all)
                if (found.Contains(u.Id)) us.Add(byName ? u.Name : u.Login.ToLower(), u, u.Id);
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

    /// <summary>Whether the user must change the password before going on (listed in ES_v_UserMustChgPwd).</summary>
    public bool CheckMustChgPwd(int userId, ref bool mustChange)
    {
        string sql = "select count(*) from ES_v_UserMustChgPwd where UserId = ?";
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        try
        {
            IESRecordset rs = m_oDba.ExecQuery(sql, ps);
            mustChange = rs.get_fieldsInt(0, 0) > 0;
            rs.Dispose();
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESUserRepo.CheckMustChgPwd: " + e.Message);
            return false;
        }
    }

    /// <summary>Records now as the user's last login (ES_User.LstLoginTime).</summary>
    public bool SetLoginTime(int userId)
    {
        string sql = "update ES_User set LstLoginTime = ? where UserId = ?";
        cESParams ps = new cESParams();
        ps.SetDate(0, "LstLoginTime", DateTime.Now);
        ps.SetInt(1, "UserId", userId);
        try
        {
            if (!m_oDba.ExecSql(ref sql, ps)) { SetErr(m_oDba.errDescription); return false; }
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESUserRepo.SetLoginTime: " + e.Message);
            return false;
        }
    }

    /// <summary>The banners the user hid (ES_UserBanner), as ids each followed by a comma: "3,2,1,".</summary>
    public bool GetHiddenBanners(int userId, ref string banners)
    {
        string sql = "select BannerId from ES_UserBanner where UserId = ?";
        cESParams ps = new cESParams();
        ps.SetInt(0, "UserId", userId);
        try
        {
            IESRecordset rs = m_oDba.ExecQuery(sql, ps);
            banners = "";
            for (; !rs.eof; rs.MoveNext()) banners += rs.get_fieldsInt(0, 0) + ",";
            rs.Dispose();
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESUserRepo.GetHiddenBanners: " + e.Message);
            return false;
        }
    }

    /// <summary>The users of the departments deptIds, with their sub-departments when withSubDept.</summary>
    public ESUsers GetAllInDepts(string deptIds, bool withSubDept)
    {
        return GetList("", 0, -1, deptIds, withSubDept);
    }

    /// <summary>A comma list of ids as integers, so that it can stand in the SQL.</summary>
    private static string IdList(string ids)
    {
        System.Collections.Generic.List<string> l = new System.Collections.Generic.List<string>();
        foreach (string x in ids.Split(','))
        {
            int v;
            if (int.TryParse(x.Trim(), out v)) l.Add(v.ToString());
        }
        return l.Count == 0 ? "-1" : string.Join(",", l);
    }
}
