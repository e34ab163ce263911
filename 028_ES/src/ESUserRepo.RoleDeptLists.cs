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
    /// <summary>The users of the departments deptIds, with their sub-departments when withSubDept.</summary>
    public ESUsers GetAllInDepts(string deptIds, bool withSubDept)
    {
        return GetList("", 0, -1, deptIds, withSubDept);
    }

    /// <summary>A comma list of ids as integers, so that it can stand in the SQL; "-1" when there is none.</summary>
    internal static string IdList(string ids)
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
