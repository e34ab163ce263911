/// <summary>The system variables a word template's field or parameter is linked to (flags): LinkInput, the user's information.</summary>
[System.Flags]
public enum CESEnum_SysVar
{
    None = 0,
    LinkInput = 1
}
