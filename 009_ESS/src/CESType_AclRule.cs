/// <summary>
/// Read/write and design rights each take a scope, department set and role set.
/// </summary>
public class CESType_AclRule {
    public int RWScope;
    public int RWDeptSet;
    public int RWRoleSet;
    public int DgnScope;
    public int DgnDeptSet;
    public int DgnRoleSet;
    public bool ExcludeAdmin;
    public bool RWHasDesignAuth;
    public bool AdminDesignAll;
    /// <summary>User id lists (comma-separated) with design, view and API rights on every template.</summary>
    public string DesignAllUserIds;
    public string DesignAllViewUserIds;
    public string DesignAllApiUserIds;
}
