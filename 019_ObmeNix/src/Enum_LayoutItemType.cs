/// <summary>
/// Layout item kinds run from 0 to 6, and NewForm jumps to 9, leaving 7 and 8 unnamed.
/// </summary>
public enum Enum_LayoutItemType
    {
        Ttitle,
        Description,
        Features,
        Price,
        OldPrice,
        AmountChange,
        Phone,
        NewForm = 9
    };
