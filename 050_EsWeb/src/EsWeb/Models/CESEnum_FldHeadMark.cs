namespace EsWeb.Models
{
    /// <summary>The mark of a mobile form item: a list's lead field, shown as a selectable lead in a grid, and a check item.</summary>
    public enum CESEnum_FldHeadMark
    {
        EnGreetLead = 1,
        EnSelectLead = 2,
        EnCheck = 3,
    }
}
