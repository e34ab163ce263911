/*
 * Holds a list of ESUser records and answers two scans over it: whether any user has a given
 * login, and all user names joined by commas.
 */
using System;

public class ESUsers : BOList<ESUser>
{
    /// <summary>
    /// 是否存在登陆账户
    /// </summary>
    /// <param name="login">账户</param>
    /// <returns></returns>
    public Boolean ExistLogin(String login)
    {
        if (this.Count == 0)
        {
            return false;
        }
        else
        {
            foreach (ESUser user in this)
            {
                // Matching is exact and case-sensitive, and a null login matches a user whose
                // Login is null.
                if (user.Login == login)
                {
                    return true;
                }
            }
        }

        return false;
    }

    /// <summary>
    /// 获取名字列表(用逗号隔开的名字字符串)
    /// </summary>
    /// <returns></returns>
    public String GetUserNames()
    {
        // An empty list returns this empty string.
        String names = "";
        for (int i = 0; i < this.Count; i++)
        {
            Pubfunc.f_appItemToList(this[i].Name, ref names,
                                    ",", false);
        }
        return names;
    }

}
