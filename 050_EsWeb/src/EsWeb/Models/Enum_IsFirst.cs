namespace EsWeb.Models
{
    /// <summary>A work item's IsFirst in the to-do and done lists: 2 is the step a case ends at, which can be neither withdrawn nor returned.</summary>
    public enum Enum_IsFirst
    {
        None = 0,
        ENDED = 2
    }
}
