/*
 * Defines the main and sub check categories and maps each sub check to the name shown for it. Sub
 * values are grouped by range: from 0 for Excel, from 100 for the Wps side and from 200 for the
 * environment, and a member with no explicit value continues from the one before it.
 * GetSubObjectName looks each name up through ResourceExternal.LoadResString and falls back to the
 * built-in Chinese text when no resource is found.
 */
using System;

public enum DetectObject_Main
{
    none = -1,
    ESExcel = 0,
    ESWps = 1,
    ESRunEnviron = 2
}

public enum DetectObject_Sub
{
    //ES for Excel, 0-99
    JalbeLiaShim = 0,
    TrustedLocations = 1,
    SecurityDisableAllAddins = 2,
    RegKey = 3,
    /// <summary>
    /// No explicit value, so AccessVBOM is 4, one past RegKey.
    /// </summary>
    AccessVBOM, //信任对 VBA 工程对象模型的访问

    //ES for Wps, 100
    JalbeLiaShim_Wps = 100,
    /// <summary>
    /// These continue counting from 100: TrustedLocations_Wps is 101, VersionCheck 102, WpsRunMode
    /// 103 and KDEVBProjectTrust 104.
    /// </summary>
    TrustedLocations_Wps,
    VersionCheck,
    WpsRunMode,
    KDEVBProjectTrust, // 信任对于 “Visual Basic 项目” 的访问

    //环境
    ESInstallPath = 200,
    /// <summary>
    /// LanguageDateFormat is 201.
    /// </summary>
    LanguageDateFormat,
}

static public class DetectObject
{
    /// <summary>
    /// Counts the named members (12 here); it is not the highest value. Values run up to 201, so
    /// this count cannot size an array indexed by the enum value.
    /// </summary>
    public static int MaxSubObj = Enum.GetValues(typeof(DetectObject_Sub)).Length;

    /// <summary>
    /// 为了复用gNotice提供的多语言资源，所有这里使用gNotice的id。
    /// 注意资源库中是否可以找到相应id.
    /// </summary>
    public static string GetSubObjectName(DetectObject_Sub subObj)
    {
        string s;
        switch (subObj)
        {
            case DetectObject_Sub.JalbeLiaShim:
                // Ids come as ints, digit strings or "R"-prefixed strings, and all three reach the
                // same key form: 70619 becomes "R70619", "70652" becomes "R70652", and "R70648" is
                // kept as it is.
                s = ResourceExternal.LoadResString(70619, "Excel加载项JalbeLiaShim");
                break;
            case DetectObject_Sub.TrustedLocations:
                s = ResourceExternal.LoadResString(70620, "Excel受信任位置");
                break;
            case DetectObject_Sub.SecurityDisableAllAddins:
                s = ResourceExternal.LoadResString(70621, "Excel信任中心-启用加载项");
                break;
            case DetectObject_Sub.RegKey:
                s = ResourceExternal.LoadResString("70652", "注册表项");
                break;

            case DetectObject_Sub.JalbeLiaShim_Wps:
                s = ResourceExternal.LoadResString(70650, "Wps加载项JalbeLiaShim");
                break;
            case DetectObject_Sub.TrustedLocations_Wps:
                s = ResourceExternal.LoadResString(70651, "Wps受信任位置");
                break;
            case DetectObject_Sub.VersionCheck:
                s = ResourceExternal.LoadResString(70622, "版本验证");
                break;
            case DetectObject_Sub.WpsRunMode:
                s = ResourceExternal.LoadResString("R70648", "Wps运行模式");
                break;
            case DetectObject_Sub.LanguageDateFormat:
                s = ResourceExternal.LoadResString(70623, "日期格式"); //日期格式是环境探查中的一项，与之相对应Excel中，应该是数字分组符号
                break;

            case DetectObject_Sub.ESInstallPath:
                s = ResourceExternal.LoadResString("R70640", "安装目录");
                break;

            case DetectObject_Sub.AccessVBOM:
                s = ResourceExternal.LoadResString(70657, "信任对 VBA 工程对象模型的访问");
                break;
            case DetectObject_Sub.KDEVBProjectTrust:
                s = ResourceExternal.LoadResString(70658, "信任对于 “Visual Basic 项目” 的访问");
                break;
            // Members without a case, such as JalbeLiaShim_Wps variants added later, show this
            // fixed text, which is not localized.
            default:
                // Every named member has its own case, so only an integer cast to DetectObject_Sub
                // that matches no member arrives here.
                s = "未知";
                break;
        }
        return s;
    }
}
