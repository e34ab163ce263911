namespace EsWeb.Models
{
    /// <summary>A case's LockDeleteState (ES_RepCase) that still lets its work be closed or reassigned: 1 and 2 lock it.</summary>
    public enum Enum_lockDeleteState
    {
        AllowAll = 0,
        AllowOnlyPrevious = 3
    }
}
