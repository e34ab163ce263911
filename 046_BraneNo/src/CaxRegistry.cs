/*
 * Finds which AutoCAD, Pro/ENGINEER and SolidWorks versions are installed and translates between
 * the different names used for them. The static constructor fills fixed lookup tables once.
 * GetInstalledVersions lists the subkeys under each product's HKLM path in both registry views and
 * turns them into display names, which SelectVersion and BuildProductsXml use. Those display names
 * are then the keys for GetEsProductName and GetAddInProgId, and GetProgId turns them back into
 * COM ProgIDs. The application type number 1, 2 or 3 indexes both registryPaths and the
 * comma-separated appNames list, so the two must stay in the same order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Threading;
using System.Xml;
using System.Xml.XPath;
using BraneNo;

internal static class CaxRegistry
{
    /// <summary>
    /// Maps a CAD version name to its ES product name; consecutive AutoCAD years can share one
    /// product, e.g. 2010 to 2012 all give ES_AutoCAD_18.
    /// </summary>
    private static Dictionary<string, string> esProductNames;
    /// <summary>
    /// Maps the same version names to the add-in server ProgID; the Pro/ENGINEER entries hold the
    /// same text as in esProductNames.
    /// </summary>
    private static Dictionary<string, string> addInProgIds;
    /// <summary>
    /// Maps the application type number to the HKLM path whose subkeys are the installed versions.
    /// </summary>
    private static Dictionary<int, string> registryPaths;
    /// <summary>
    /// Maps an AutoCAD release subkey name to its year name, e.g. R23.1 to AutoCAD 2020; GetProgId
    /// reverses this mapping.
    /// </summary>
    private static Dictionary<string, string> acadVersionNames;
    /// <summary>
    /// Maps a SolidWorks major version to an uppercase year name, which must exactly equal an
    /// uppercased registry subkey name to be recognised.
    /// </summary>
    private static Dictionary<string, string> swVersionNames;
    /// <summary>
    /// The application name for each type sits at position type minus one. These names become the
    /// XML app names and the value names for the stored default version.
    /// </summary>
    private static string appNames;

    static CaxRegistry()
    {
        appNames = "AutoCAD,Pro/Engineer,SolidWorks";

        //CAD version --> ES product name

        esProductNames = new Dictionary<string, string>
            {
               {"AutoCAD 2004","ES_AutoCAD_16"},
               {"AutoCAD 2005","ES_AutoCAD_16"},
               {"AutoCAD 2006","ES_AutoCAD_16"},
               {"AutoCAD 2007","ES_AutoCAD_17"},
               {"AutoCAD 2008","ES_AutoCAD_17"},
               {"AutoCAD 2009","ES_AutoCAD_17"},
               {"AutoCAD 2010","ES_AutoCAD_18"},
               {"AutoCAD 2011","ES_AutoCAD_18"},
               {"AutoCAD 2012","ES_AutoCAD_18"},
               {"AutoCAD 2013","ES_AutoCAD_19"},
               {"AutoCAD 2014","ES_AutoCAD_19"},
               {"AutoCAD 2015","ES_AutoCAD_20"},
               {"AutoCAD 2016","ES_AutoCAD_20"},
               {"AutoCAD 2017","ES_AutoCAD_21"},
               {"AutoCAD 2018","ES_AutoCAD_22"},
               {"AutoCAD 2019","ES_AutoCAD_23"},
               {"AutoCAD 2020","ES_AutoCAD_23"},
               {"AutoCAD 2021","ES_AutoCAD_24"},
               {"AutoCAD 2022","ES_AutoCAD_24"},
               {"AutoCAD 2023","ES_AutoCAD_24"},
               {"AutoCAD 2024","ES_AutoCAD_24"},
               {"Wildfire 2.0","ES_Proe_2"},
               {"Wildfire 3.0","ES_Proe_2"},
               {"Wildfire 4.0","ES_Proe_4"},
               {"Wildfire 5.0","ES_Proe_4"},
               {"ES_SLDWORKS","ES_SLDWORKS"}
            };

        //CAD version --> add-in server

        addInProgIds = new Dictionary<string, string>
         {
             {"AutoCAD 2004","CEAcadServer16.CESupportR16"},
             {"AutoCAD 2005","CEAcadServer16.CESupportR16"},
             {"AutoCAD 2006","CEAcadServer16.CESupportR16"},
             {"AutoCAD 2007","CEAcadServer17.CESupport"},
             {"AutoCAD 2008","CEAcadServer17.CESupport"},
             {"AutoCAD 2009","CEAcadServer17.CESupport"},
             {"AutoCAD 2010","CEAcadServer18.CESupport18"},
             {"AutoCAD 2011","CEAcadServer18.CESupport18"},
             {"AutoCAD 2012","CEAcadServer18.CESupport18"},
             {"AutoCAD 2013","CEAcadServer19.CESupport19"},
             {"AutoCAD 2014","CEAcadServer19.CESupport19"},
             {"AutoCAD 2015","CEAcadServer20.CESupport20"},
             {"AutoCAD 2016","CEAcadServer20.CESupport20"},
             {"AutoCAD 2017","CEAcadServer21.CESupport21"},
             {"AutoCAD 2018","CEAcadServer22.CESupport22"},
             {"AutoCAD 2019","CEAcadServer23.CESupport23"},
             {"AutoCAD 2020","CEAcadServer23.CESupport23"},
             {"AutoCAD 2021","CEAcadServer24.CESupport24"},
             {"AutoCAD 2022","CEAcadServer24.CESupport24"},
             {"AutoCAD 2023","CEAcadServer24.CESupport24"},
             {"AutoCAD 2024","CEAcadServer24.CESupport24"},
             {"Wildfire 2.0","ES_Proe_2"},
             {"Wildfire 3.0","ES_Proe_2"},
             {"Wildfire 4.0","ES_Proe_4"},
             {"Wildfire 5.0","ES_Proe_4"},
             {"ES_SLDWORKS","CESwServer18.CESwServer18"}
         };

        //dllversion<-->text[autocad]
        // Registry key names compare without regard to case, as the registry does.
        acadVersionNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) //registry key name --> AutoCAD 年
               {
                   {"R16.0", "AutoCAD 2004"},
                  {"R16.1", "AutoCAD 2005"},
                  {"R16.2", "AutoCAD 2006"},
                  {"R17.0", "AutoCAD 2007"},
                  {"R17.1", "AutoCAD 2008"},
                  {"R17.2", "AutoCAD 2009"},
                  {"R18.0", "AutoCAD 2010"},
                  {"R18.1", "AutoCAD 2011"},
                  {"R18.2", "AutoCAD 2012"},
                  {"R19.0", "AutoCAD 2013"},
                  {"R19.1", "AutoCAD 2014"},
                  {"R20.0", "AutoCAD 2015"},
                  {"R20.1", "AutoCAD 2016"},
                  {"R21.0", "AutoCAD 2017"},
                  {"R22.0", "AutoCAD 2018"},
                  {"R23.0", "AutoCAD 2019"},
                  {"R23.1", "AutoCAD 2020"},
                  {"R24.0", "AutoCAD 2021"},
                  {"R24.1", "AutoCAD 2022"},
                  {"R24.2", "AutoCAD 2023"},
                  {"R24.3", "AutoCAD 2024"} 
                };

        //regkeytext<-->text[solidworks]
        swVersionNames = new Dictionary<string, string> //major version --> SolidWorks 年
               {
                    {"18", "SOLIDWORKS 2010"},       
                    {"19", "SOLIDWORKS 2011"},
                    {"20", "SOLIDWORKS 2012"},
                    {"21", "SOLIDWORKS 2013"},
                    {"22", "SOLIDWORKS 2014"},
                    {"23", "SOLIDWORKS 2015"},
                    {"24", "SOLIDWORKS 2016"},
                    {"25", "SOLIDWORKS 2017"},
                    {"26", "SOLIDWORKS 2018"},
                    {"27", "SOLIDWORKS 2019"},
                    {"28", "SOLIDWORKS 2020"},
                    {"29", "SOLIDWORKS 2021"},
                    {"30", "SOLIDWORKS 2022"}
                };

        //软件类型 --> 注册表路径

        registryPaths = new Dictionary<int, string>
             {
               {1,@"SOFTWARE\Autodesk\AutoCAD"},
               {2,@"SOFTWARE\PTC\Pro/ENGINEER"},
               {3,@"SOFTWARE\SolidWorks"}
             };
    }
    /// <summary>
    /// 根据CAX软件类型编号和版本名称，取得对应的 ES 产品名称。
    /// </summary>
    /// <param name="appType"></param>
    /// <param name="progID"></param>
    /// <returns></returns>
    internal static string GetEsProductName(int appType, string progID)
    {
        // Every SolidWorks version resolves to the single product ES_SLDWORKS, whatever name is
        // passed.
        if (appType == 3)//sldworks的progid都不一样，这里特殊处理下
        {
            return "ES_SLDWORKS";
        }
        else
        {
            // progID is a version name such as AutoCAD 2013, which gives ES_AutoCAD_19; a name
            // missing from the table makes the indexer throw KeyNotFoundException.
            return esProductNames[progID];
        }
    }
    /// <summary>
    /// 在已安装的版本中选择指定的版本。如果没有指定的，则返回最后一个版本。如果都没有，则是空字符串
    /// </summary>
    /// <param name="appType"></param>
    /// <param name="pid"></param>
    /// <returns></returns>
    internal static string SelectVersion(int appType, string pid)
    {
        // The matcher carries the requested name so that Array.Exists can test each installed
        // entry against it.
        CaxRegistry.VersionMatcher matcher = new CaxRegistry.VersionMatcher();
        matcher.Target = pid;
        string[] vers = GetInstalledVersions(appType);
        // When nothing is installed for this type, the result is an empty string and no matching
        // is done.
        if (vers.Length == 0)
        {
            return "";
        }
        if (!string.IsNullOrEmpty(matcher.Target))
        {
            if (Array.Exists(vers, new Predicate<string>(matcher.Matches)))
            {
                return matcher.Target;
            }
        }
        // With no request, or no exact match, the last entry is returned. Its position follows
        // registry enumeration, with 64-bit view entries before 32-bit ones. For example,
        // installed {AutoCAD 2018, AutoCAD 2020} with a request for AutoCAD 2019 returns AutoCAD
        // 2020.
        return vers[vers.Length - 1];
    }

    private static string GetDefaultVersion(int appType)
    {
        string abt = appNames;
        char[] chars = new char[] { ',' };
        string[] strs = abt.Split(chars);
        // appType 1 to 3 picks AutoCAD, Pro/Engineer or SolidWorks; any other number throws
        // IndexOutOfRangeException.
        string appName = strs[appType - 1];
        // Reads the per-user default version from a value named after the application; a missing
        // key gives an empty string.
        return RegistryReader.GetRegistryValue(Microsoft.Win32.Registry.CurrentUser, @"SOFTWARE\cynoren\cadserver\CaxVer", appName);
    }

    /// <summary>
    /// 获取所用CAD软件（一共3个）已安装的CAD版本
    /// </summary>
    /// <returns></returns>
    internal static string BuildProductsXml()
    {
        XmlDocument doc = new XmlDocument();
        // The root is never attached to doc, but OuterXml still serializes it, so the result is
        // just the cax element, e.g. <cax><app name="AutoCAD" type="1"><ver name="AutoCAD 2018"
        // dft="1" /></app></cax>.
        XmlElement root = doc.CreateElement("cax");
        string names = appNames;
        char[] chars = new char[] { ',' };
        string[] strNames = names.Split(chars);
        XmlElement appNode, verNode;
        // The loop bounds cover the three types defined in registryPaths and appNames.
        for (int appType = 1; appType <= 3; appType++)
        {
            string[] vers = GetInstalledVersions(appType);
            // Types with no installed versions get no app node, so when nothing is installed the
            // result is an empty cax element.
            if (vers.Length != 0)
            {
                appNode = doc.CreateElement("app");
                root.AppendChild(appNode);
                appNode.SetAttribute("name", strNames[appType - 1]);
                appNode.SetAttribute("type", appType.ToString());
                string dft = GetDefaultVersion(appType);
                foreach (string var in vers)
                {
                    verNode = doc.CreateElement("ver");
                    appNode.AppendChild(verNode);
                    verNode.SetAttribute("name", var);
                    // The default is marked only on an exact ordinal match with the stored name;
                    // an empty stored default marks nothing.
                    if (!string.IsNullOrEmpty(dft) && string.CompareOrdinal(var, dft) == 0)
                    {
                        verNode.SetAttribute("dft", "1");
                    }
                }
            }
        }
        return root.OuterXml;
    }

    private static string[] GetInstalledVersions(int appType)
    {
        // An appType outside 1 to 3 throws KeyNotFoundException here.
        string regPath = registryPaths[appType];
        string[] vers = RegistryReader.GetSubKeyNamesAllViews(RegistryHive.LocalMachine, regPath);
        if (vers.Length == 0)
        {
            return vers;
        }
        if (appType == 1)
        {
            List<string> list = new List<string>();
            foreach (string var in vers)
            {
                // Only subkeys named like a known release survive, compared ignoring case, and
                // they are replaced by their year names; other subkeys under the AutoCAD path are
                // dropped.
                if (acadVersionNames.ContainsKey(var))
                {
                    list.Add(acadVersionNames[var]);
                }
            }
            return list.ToArray();
        }
        else if (appType == 3)
        {
            List<string> list = new List<string>();
            Dictionary<string, int> dic = new Dictionary<string, int>();
            foreach (string var in vers)
            {
                // A SolidWorks subkey is kept only when its uppercased name equals a table value
                // such as SOLIDWORKS 2020. dic drops the second copy that appears when both
                // registry views list the same key.
                if (swVersionNames.ContainsValue(var.ToUpper()) && !dic.ContainsKey(var.ToUpper()))
                {
                    list.Add(var.ToUpper());
                    dic.Add(var.ToUpper(), 1);
                }
            }
            return list.ToArray();
        }
        else
        {
            // Pro/ENGINEER subkey names are passed through unchanged.
            return vers;
        }
    }

    /// <summary>
    /// Reverse lookup: returns the key of the first entry found whose value equals value, or
    /// default(T0) (null for string keys) when none does. String values are compared as ordinal,
    /// case-sensitive text.
    /// </summary>
    public static T0 FindKeyByValue<T0, T1>(Dictionary<T0, T1> dict, T1 value)
    {
        T0 result = default(T0);
        foreach (KeyValuePair<T0, T1> one in dict)
        {
            if (value is string)
            {
                if (string.CompareOrdinal(one.Value.ToString(), value.ToString()) == 0)
                {
                    result = one.Key;
                    break;
                }
            }
            else
            {
                if (EqualityComparer<T1>.Default.Equals(one.Value, value))
                {
                    result = one.Key;
                    break;
                }
            }
        }
        return result;
    }


    /// <summary>
    /// 根据当前已安装的cad 软件类型和年份，取得对应cad程序的 ProgId
    /// </summary>
    /// <param name="appType"></param>
    /// <param name="CADVersion"></param>
    /// <returns></returns>
    internal static string GetProgId(int appType, string CADVersion)
    {
        string progId = "";
        if (appType == 1)
        {
            string ver = CaxRegistry.FindKeyByValue(acadVersionNames, CADVersion);

            // Strips the leading R and a trailing .0, so R18.0 gives AutoCAD.Application.18, while
            // R24.1 keeps its minor part as AutoCAD.Application.24.1. CADVersion must be a year
            // name from acadVersionNames, or ver is null here.
            ver = ver.Substring(1);
            if (ver.EndsWith(".0"))
            {
                ver = ver.Substring(0, ver.Length - 2);
            }
            progId = "AutoCAD.Application." + ver;
        }
        else if (appType == 3)
        {
            // SOLIDWORKS 2020 has key 28, which gives SldWorks.Application.28; an unknown name
            // leaves only the prefix with nothing appended.
            string ver = CaxRegistry.FindKeyByValue(swVersionNames, CADVersion);
            progId = "SldWorks.Application." + ver;
        }
        else
        {
            // Pro/ENGINEER (type 2) and any other type have no ProgID mapping and throw.
            throw new Exception("获取 ProgId 失败，不支持 " + appType);
        }
        return progId;
    }


    /// <summary>
    /// 获取 CAD 版本对应的插件 ProgId
    /// </summary>
    /// <param name="appType"></param>
    /// <param name="CADProgId"></param>
    /// <returns></returns>
    internal static string GetAddInProgId(int appType, string CADProgId)
    {
        // Keys are version names as in esProductNames, e.g. AutoCAD 2018 gives
        // CEAcadServer22.CESupport22; SolidWorks is keyed by ES_SLDWORKS rather than by a year
        // name.
        if (!addInProgIds.ContainsKey(CADProgId))
        {
            throw new Exception("获取 AddIn ProgId 失败，不支持 " + CADProgId);
        }
        string result = addInProgIds[CADProgId];
        return result;
    }


    internal static string LoadLocalizedXml(int appType)
    {
        // Lowercases the UI culture name, e.g. zh-CN becomes zh-cn.
        string lang = Thread.CurrentThread.CurrentUICulture.ToString().ToLower();
        if (!Pubfunc.f_itemExists(lang, "zh-hans|zh-hant|en", "|"))
        {
            // When the check rejects the culture name, it falls back by prefix: en-us becomes en,
            // and anything else, such as fr-fr, becomes zh-hans.
            lang = lang.StartsWith("en") ? "en" : "zh-hans";
        }
        string path_start = Pubfunc.AssemblyDirectory;
        // Resolves to the assembly directory, then the language folder, then dd_ plus the type
        // number, e.g. en\dd_1.xml.
        string path = Path.Combine(path_start, lang, "dd_" + appType + ".xml");
        if (!File.Exists(path))
        {
            throw new Exception(path + " not exists.");
        }
        string xml = File.ReadAllText(path);
        // ReadAllText has already decoded the file, so the declaration is rewritten to say utf-8.
        // Only this exact lowercase, double-quoted form is replaced.
        xml = xml.Replace("encoding=\"utf-16\"", "encoding=\"utf-8\"");
        return xml;
    }

    /// <summary>
    /// Holds the requested version so that Matches can serve as a Predicate for Array.Exists.
    /// </summary>
    private sealed class VersionMatcher
    {
        public string Target;

        public bool Matches(string version)
        {
            // This is a case-sensitive ordinal comparison; a null Target never matches.
            return version.Equals(Target);
        }
    }
}
