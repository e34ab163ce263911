/*
 * Holds simple user or role records and joins a list of them into comma-separated ids, user names
 * or role names, or looks up one name by key. Each record is filled either as a user (id, name,
 * login, department) or as a role (id, name), depending on which constructor is used.
 */
using System.Linq;

public class UserSimple : BOItem
{
    private int userId;

    public int UserId
    {
        get { return userId; }
        set { userId = value; }
    }
    private string userName;

    public string UserName
    {
        get { return userName; }
        set { userName = value; }
    }
    private string userLogin;

    public string UserLogin
    {
        get { return userLogin; }
        set { userLogin = value; }
    }
    private int deptId;

    public int DeptId
    {
        get { return deptId; }
        set { deptId = value; }
    }
    private string deptName;

    public string DeptName
    {
        get { return deptName; }
        set { deptName = value; }
    }

    public UserSimple(int UserId, string UserName, string UserLogin, int DeptId, string DeptName)
    {
        this.UserId = UserId;
        this.UserName = UserName;
        this.UserLogin = UserLogin;
        this.DeptId = DeptId;
        this.DeptName = DeptName;
    }

    /// <summary>
    /// Only the role fields are set here, so the user and department fields keep their defaults of
    /// 0 or null.
    /// </summary>
    public UserSimple(int RoleId, string RoleName)
    {
        this.roleId = RoleId;
        this.roleName = RoleName;
    }



    private int roleId;

    public int RoleId
    {
        get { return roleId; }
        set { roleId = value; }
    }
    private string roleName;

    public string RoleName
    {
        get { return roleName; }
        set { roleName = value; }
    }
}

public class UserSimples : BOList<UserSimple>
{
    //将当前集合转换成id逗号分割字符串
    public string UserIds
    {
        get
        {
            if (this.Count == 0) return "";
            // For users with ids 3 and 7, this gives "3,7".
            return string.Join(",", this.Select(p => p.UserId));
        }
    }

    //将当前集合转换成名称逗号分割字符串
    public string UserNames
    {
        get
        {
            if (this.Count == 0) return "";
            // A record built with the role constructor has a null UserName, which joins as an
            // empty piece, as in "a,,b".
            return string.Join(",", this.Select(p => p.UserName));
        }
    }

    public string RoleNames
    {
        get
        {
            if (this.Count == 0) return "";
            return string.Join(",", this.Select(p => p.RoleName));
        }
    }

    /// <summary>
    /// 获取名称
    /// </summary>
    /// <param name="key"></param>
    /// <param name="type">0=role 1=user</param>
    /// <returns></returns>
    public string GetName(string key, int type)
    {
        // A key that is not in the list gives an empty string rather than an error.
        if (!this.ContainsKey(key)) { return ""; }
        UserSimple u = this.Item(key);
        // Any type other than 0 falls through to the user name.
        if (type == 0)
        {
            return u.RoleName;
        }
        return u.UserName;
    }
}
