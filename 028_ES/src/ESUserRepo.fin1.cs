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
