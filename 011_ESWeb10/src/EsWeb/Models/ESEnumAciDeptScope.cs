namespace EsWeb.Models
{
    /// <summary>The departments a role's user acts for (DeptScope): all, those listed (DeptIds), or the user's own.</summary>
    public enum ESEnumAciDeptScope
    {
        AllDept = 0,
        SpecDept = 1,
        OwnDept = 2
    }
}
