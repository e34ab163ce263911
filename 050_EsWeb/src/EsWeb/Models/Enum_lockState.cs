namespace EsWeb.Models
{
    /// <summary>A case's LockState (ES_RepCase) that still lets its work be closed or reassigned: 1 and 2 lock it.</summary>
    public enum Enum_lockState
    {
        AllowAll = 0,
        AllowNoReturn = 3,
        AllowOnlyTo = 4
    }
}
