/// <summary>
/// Edition levels of the login (CESTypeConnState.loginInfo.feature); features above JYSW are
/// refused to editions at or below it, as the other edition gates (feature &lt;= 5) do. From APPSwitch the
/// enterprise apps (WeChat, DingTalk) are served, from FSThirdPartyApp Feishu's too (as ESImQ sends to them).
/// </summary>
public enum Enum_Feature
{
    APPSwitch = 3,
    JYSW = 5,
    FSThirdPartyApp = 7,
    featureControl = 6, // the case book's form controls, refused at or below JYSW
    EIS_FS_DING = APPSwitch, EIS_FS_MINI_DING = APPSwitch // ObmeNix's spellings (CESEnum_FeatureType): the WeChat/DingTalk apps
}
