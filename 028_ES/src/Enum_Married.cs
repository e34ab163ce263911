/// <summary>A yes/no flag as the rule tables store it (IsRollBack …).</summary>
public enum Enum_Married
{
    No = 0,
    Yes = 1
}
