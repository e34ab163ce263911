/// <summary>
/// Edition levels of the login (CESTypeConnState.loginInfo.feature); features above JYSW are
/// refused to editions at or below it, as the other edition gates (feature &lt;= 5) do.
/// </summary>
public enum Enum_Feature
{
    APPSwitch = 4,
    JYSW = 5,
    FSThirdPartyApp = 6
}
