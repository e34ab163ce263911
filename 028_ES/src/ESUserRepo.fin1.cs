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
}
