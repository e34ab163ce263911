/*
 * Stores which roles each user holds and over which departments. Each user and role pair is one
 * ES_UserRole row with a department scope; for custom scope SetListToRs also splits the comma list
 * into one ES_UserRole_Dept row per department. Reads go through the ES_v_UserRole_0 view, which
 * yields one row per department, and GetListFromRs folds consecutive rows of the same pair back
 * into one ESUserRole. Save replaces every row of one user or one role inside a transaction by
 * deleting them and adding the given list.
 */
using System;
using CLDBCommon;

/// <summary>
/// 权限角色对象
/// </summary>
public class ESUserRole : BOItem
{
    /// <summary>
    /// 用户ID
    /// </summary>
    public int UserId = 0;
    /// <summary>
    /// 用户名
    /// </summary>
    public string UserName = "";
    /// <summary>
    /// 用户登录名
    /// </summary>
    public string Login = "";
    /// <summary>
    /// 角色ID
    /// </summary>
    public int RoleId = 0;
    /// <summary>
    /// 角色名称
    /// </summary>
    public string RoleName = "";
    /// <summary>
    /// 内置角色标志
    /// </summary>
    public bool RoleBuiltIn = false;
    /// <summary>
    /// 部门范围选项
    /// </summary>
    public int DeptScope = ESCliSet.DEPT_SCOPE_ALL;
    /// <summary>
    /// 部门ID集
    /// </summary>
    public string DeptIds = "";
    /// <summary>
    /// 部门名称
    /// </summary>
    public string DeptNames = "";
    /// <summary>
    /// 用户所属部门ID
    /// </summary>
    public int UserDeptId = 0;
    /// <summary>
    /// 内置角色标识
    /// </summary>
    public bool BuiltIn = false;

    /// <summary>
    /// Nothing to copy back: entries are keyed by UserId and RoleId, which the caller supplies.
    /// </summary>
    internal override void RefreshByDB_()
    {
    }
}

/// <summary>
/// 角色集合
/// </summary>
public class ESUserRoles : BOList<ESUserRole>
{
    /// <summary>
    /// 设置用户ID
    /// </summary>
    /// <param name="id"></param>
    public void SetUserId(int id)
    {
        foreach (ESUserRole x in this)
            x.UserId = id;
    }
}

/// <summary>
/// 用户角色
/// </summary>
public class ESUserRoleRepo : BOSet
{

    private const int USERNAME_MAX_LEN = 1200;

    /// <summary>
    /// ES_UserRole holds one row per user and role with the scope and, for custom scope, the
    /// department list as text up to 2000 characters. The ES_v_UserRole_0 view is not saved (save
    /// action none) and supplies names per department; ES_UserRole_Dept gets one row per custom
    /// department and is tied to the main row by a UserId,RoleId foreign key declared with cascade.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_UserRole");

        AddFldInMain("UserId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none);
        AddFldInMain("RoleId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none);
        AddFldInMain("DeptScope", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInMain("DeptIds", ESDataTypes.Text, "", "", 2000, false, CESEnum_SysId.none);

        //关联表
        AddSubTable("ES_v_UserRole_0", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many);
        AddFldInSub("ES_v_UserRole_0", "RoleId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "UserId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "UserName", ESDataTypes.Text, GetDisplayName(Enum_DispName.user_name), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "UserLogin", ESDataTypes.Text, GetDisplayName(Enum_DispName.user_login), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "DeptScope", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "DeptId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "DeptName", ESDataTypes.Text, GetDisplayName(Enum_DispName.userRole_deptName), "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "UserDeptId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_v_UserRole_0", "RoleName", ESDataTypes.Text, GetDisplayName(Enum_DispName.role_name), "", 0, false, CESEnum_SysId.none);

        //按DeptScope分开保存的部门
        AddSubTable("ES_UserRole_Dept", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_UserRole_Dept", "UserId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_UserRole_Dept", "RoleId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_UserRole_Dept", "DeptScope", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFldInSub("ES_UserRole_Dept", "DeptId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none);
        AddFk("ES_UserRole_Dept", "UserId,RoleId", "UserId,RoleId", Enum_DelAction.cascade, Enum_DelAction.none);
    }

    /// <summary>
    /// 将当前记录集设置转换为列表
    /// </summary>
    /// <returns></returns>
    private ESUserRoles GetListFromRs()
    {
        // Folds the view rows into entries: a new entry starts when UserId or RoleId differs from
        // the previous row, so rows must come sorted by UserId,RoleId, as GetList requests. For
        // custom scope each further row of the same pair appends its department id and name after
        // a comma; for other scopes extra rows are ignored. Rows (1,2,dept 5), (1,2,dept 7),
        // (1,3,dept 5) give two entries, the first with DeptIds '5,7'.
        try
        {
            ESUserRoles list = new ESUserRoles();
            BOTable tab = SubTable("ES_v_UserRole_0");
            ESUserRole eur = new ESUserRole();

            int roleId = 0;
            int roleId2 = 0;
            int userId2 = 0;
            int userId = 0;
            for (int i = 0; i < tab.RecordNum; i++)
            {
                userId = tab.GetFldValue<int>("UserId", i);
                roleId = tab.GetFldValue<int>("RoleId", i);

                if (roleId != roleId2 || userId != userId2)
                {
                    eur = new ESUserRole();
                    eur.UserId = userId;
                    eur.RoleId = roleId;
                    eur.UserName = tab.GetFldValue<string>("UserName", i);
                    eur.Login = tab.GetFldValue<string>("UserLogin", i);
                    eur.DeptScope = tab.GetFldValue<int>("DeptScope", i);
                    eur.UserDeptId = tab.GetFldValue<int>("UserDeptId", i);
                    eur.RoleName = tab.GetFldValue<string>("RoleName", i);
                    //根据DeptScope来获取DeptIds和DeptNames
                    switch (eur.DeptScope)
                    {
                        // All departments: no ids, and the name is a message text; a scope
                        // matching no case leaves DeptIds and DeptNames empty.
                        case ESCliSet.DEPT_SCOPE_ALL:
                            eur.DeptIds = "";
                            eur.DeptNames = GetErrMsg(1232);
                            break;
                        case ESCliSet.DEPT_SCOPE_CUSTOM:
                            eur.DeptIds = tab.GetFldText("DeptId", i);
                            eur.DeptNames = tab.GetFldValue<string>("DeptName", i);
                            break;
                        // Own department: the id is the user's UserDeptId, the name a message
                        // text.
                        case ESCliSet.DEPT_SCOPE_SELF:
                            eur.DeptIds = eur.UserDeptId.ToString();
                            eur.DeptNames = GetErrMsg(1233);
                            break;
                    }
                    list.Add(eur);
                    roleId2 = roleId;
                    userId2 = userId;
                }
                else
                {
                    if (eur.DeptScope == ESCliSet.DEPT_SCOPE_CUSTOM)
                    {
                        eur.DeptIds += "," + tab.GetFldText("DeptId", i);
                        eur.DeptNames += "," + tab.GetFldValue<string>("DeptName", i);
                    }
                }
            }
            return list;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// 调入BO成员值到本矩阵记录集
    /// 注意传进来的BO没有主键ID
    /// </summary>
    protected override void GetBO_()
    {
    }

    /// <summary>
    /// 将给定的角色列表保存到记录集中
    /// </summary>
    /// <param name="xs"></param>
    private void SetListToRs(ESUserRoles xs)
    {
        // Rebuilds the record set from scratch: main row i per entry, its DeptIds kept only for
        // custom scope, and for custom scope one department sub row per piece of DeptIds that
        // parses as an integer. Custom DeptIds '5,,x,7' is stored as is in the main row and yields
        // sub rows for 5 and 7.
        ClearValues();
        BOTable subTab = SubTable("ES_UserRole_Dept");
        subTab.ClearValues();
        //主表（角色-用户）
        for (int i = 0; i < xs.Count; i++)
        {
            ESUserRole ur = xs.Item(i);
            // Main rows are addressed by i, which relies on ClearValues having emptied the table;
            // sub rows use the index AddNewRecord returns because one entry can add several.
            MainTable.AddNewRecord();
            MainTable.SetFldValue("RoleId", ur.RoleId, i, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("UserId", ur.UserId, i, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("DeptScope", ur.DeptScope, i, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("DeptIds", ur.DeptScope == ESCliSet.DEPT_SCOPE_CUSTOM ? ur.DeptIds : "", i, false, null, Enum_FldValueState.normal, true, false);

            //从表（角色-用户-部门）
            if (ur.DeptScope == ESCliSet.DEPT_SCOPE_CUSTOM && (!string.IsNullOrEmpty(ur.DeptIds)))
            {
                foreach (string id in ur.DeptIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int _id;
                    if (int.TryParse(id, out _id))
                    {
                        int idx = subTab.AddNewRecord();
                        subTab.SetFldValue("UserId", ur.UserId, idx, false, null, Enum_FldValueState.normal, true, false);
                        subTab.SetFldValue("RoleId", ur.RoleId, idx, false, null, Enum_FldValueState.normal, true, false);
                        subTab.SetFldValue("DeptScope", ur.DeptScope, idx, false, null, Enum_FldValueState.normal, true, false);
                        subTab.SetFldValue("DeptId", _id, idx, false, null, Enum_FldValueState.normal, true, false);
                    }
                }
            }
        }
    }

    /// <summary>
    /// 设置BO成员值
    /// 注意传进来的BO没有主键ID
    /// </summary>
    protected override void SetBO_(){}

    public ESUserRoleRepo()
    {
        Init_();
    }

    /// <summary>
    /// 按用户或角色ID来装入权限列表
    /// </summary>
    /// <param name="id">ID</param>
    /// <param name="byUser">按用户</param>
    /// <param name="byRole">按角色</param>
    /// <returns></returns>
    public ESUserRoles GetList(int id, bool byUser = false, bool byRole = false)
    {
        ESUserRoles ret = new ESUserRoles();
        BOTable tab = SubTable("ES_v_UserRole_0");
        // Filters the view by UserId when byUser, otherwise by RoleId whatever byRole is, and
        // sorts by UserId,RoleId so GetListFromRs can group adjacent rows. A failed load sets a
        // custom error and returns null.
        if (byUser)
            tab.SetFilter("UserId", id, "=", null, false);
        else
            tab.SetFilter("RoleId", id, "=", null, false);

        bool f = tab.GetList(false, "", "UserId,RoleId");
        if (!f)
        {
            SetErr("Error in ESUserRoles.GetList: " + tab.ErrDescription,CESEnum_ErrType.Customed);
            return null;
        }
        return GetListFromRs();
    }

    /// <summary>
    /// 当指定用户时，修改用户ID和角色ID；当指定角色时，修改角色ID和用户ID。
    /// BO中的用户ID和角色ID对应用户或角色变更的ID。
    /// 按角色修改用户、按用户修改角色，不应存在多角色但角色相同的情况。
    /// </summary>
    /// <param name="id">用户或角色ID</param>
    /// <param name="xs">角色矩阵</param>
    /// <param name="byUser">按用户筛选</param>
    /// <param name="byRole">按角色筛选</param>
    /// <returns></returns>
    public bool Save(string id, ESUserRoles xs, bool byUser = false, bool byRole = false)
    {
        bool tranAct = false;
        try
        {
            string roles = "";
            for (int i = 0; i < xs.Count; i++)
            {
                roles += "," + (byUser ? xs.Item(i).UserName : xs.Item(i).RoleName);
            }
            if (roles != "")
            {
                roles = roles.Substring(1);
            }
            // Fills the record set first; ClearFilter then drops filters left on the main table so
            // the delete is limited by the user or role filter set next. Inside one transaction
            // the existing rows are deleted and the list added; either failure sets the error and
            // returns false before CommitTrans.
            SetListToRs(xs);

            BeginTrans(ref tranAct);
            
            MainTable.ClearFilter();
            
            if (byUser)
                MainTable.SetFilter("UserId", id, "=", null, false);
            if (byRole)
                MainTable.SetFilter("RoleId", id, "=", null, false);

            if (!Delete(false, true, true))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            if (!Add(true, "", false))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref tranAct);
        }
        catch (Exception eta)
        {
            SetErr(eta);
            return false;
        }
        finally
        {
            EndTrans(tranAct);
        }
    }

    /// <summary>
    /// 删除一个用户关联的所有全局角色
    /// </summary>
    /// <param name="uId">UserId</param>
    /// <returns></returns>
    public bool DeleteGlobalUserRoles(string uId, CLDBCommon.IDBAccessor dba = null)
    {
        // Deletes all ES_UserRole rows of the user in a transaction; their department rows are
        // tied to them by the cascade foreign key. A failed Delete returns false without setting
        // an error in this method.
        bool tranAct = false;
        try
        {
            MainTable.SetFilter("UserId", uId, "=", null, false);

            BeginTrans(ref tranAct);

            if (!Delete(true, false, true)) return false;

            return CommitTrans(ref tranAct);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(tranAct);
        }
    }

    /// <summary>
    /// The codes match those passed to GetErrMsg for the all-departments and own-department texts
    /// in GetListFromRs.
    /// </summary>
    private enum DeptMsgId : int
    {
        Undefined = -1,
        all_dept = 1232,
        my_dept = 1233,
    }
}
