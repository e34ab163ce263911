namespace EsWeb.Models
{
    /// <summary>
    /// Values 7 and 8 are skipped, and NewForm is 9.
    /// </summary>
    public enum Enum_LayoutItemType
    {
        Ttitle = 0,
        Description = 1,
        Features = 2,
        Price = 3,
        OldPrice = 4,
        AmountChange = 5,
        Phone = 6,
        NewForm = 9
    }
}
