/// <summary>How a word template's parameter gets its value: typed in (user-defined), chosen by the user from its list, from outside, or a system variable.</summary>
public enum ESParamType
{
    UserDef = 0,
    UserInput = 1,
    External = 2,
    System = 3
}
