/*
 * Saves a cTpCustomSetting as attributes of a root/Setting/CustomSetting element in an XML file
 * under the application base directory. SetMbUiSetting writes PluginSetting.xml and SetUiSetting
 * writes UIPluginSetting.xml. Both load the existing file if they can, fall back to a new root,
 * locate or create the element through GetCustomSettingElement, set their attributes and save.
 * Attributes that a call does not write keep whatever value the loaded file already had.
 */
using System;
using System.Xml;
using System.IO;

public static class CustomSetting
{
    /// <summary>
    /// 设置移动用户界面配置
    /// </summary>
    /// <param name="customSetting"></param>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static void SetMbUiSetting(cTpCustomSetting customSetting)
    {
        XmlDocument doc = new XmlDocument();
        string path = AppDomain.CurrentDomain.BaseDirectory;
        // The file sits in the application base directory, and a backslash is added only when the
        // base path does not already end with one.
        path += (path.EndsWith(@"\")) ? @"PluginSetting.xml" : @"\PluginSetting.xml";
        XmlElement root = null;
        if (File.Exists(path))
        {
            // A file that fails to load is not fatal: the exception is swallowed, root stays null,
            // and a fresh root element is built below.
            try
            {
                doc.Load(path);
                root = doc.DocumentElement;
            }
            catch (Exception exc)
            {
                exc.Source = "";
            }
        }
        if (root == null)
        {
            root = doc.CreateElement(@"root");
            doc.AppendChild(root);
        }
        // Reusing an existing root/Setting/CustomSetting element means repeated saves update the
        // same element, and other content of the file survives.
        XmlElement el_MbUiSetting = CustomSetting.GetCustomSettingElement(root, doc);
        el_MbUiSetting.SetAttribute(@"NewsUrl", customSetting.NewsUrl);
        el_MbUiSetting.SetAttribute(@"WindowCaption", customSetting.WindowCaption);
        el_MbUiSetting.SetAttribute(@"Title", customSetting.Title);
        // Booleans are stored as "1" or "0".
        el_MbUiSetting.SetAttribute(@"ShowSavePwd", (customSetting.ShowSavePwd) ? @"1" : @"0");
        el_MbUiSetting.SetAttribute(@"CustomNewsImg", (customSetting.CustomNewsImg) ? @"1" : @"0");
        el_MbUiSetting.SetAttribute(@"Version", customSetting.Version);
        // Writes the whole document back, replacing the file on disk.
        doc.Save(path);
    }

    /// <summary>
    /// 设置界面配置
    /// </summary>
    /// <param name="customSetting"></param>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static void SetUiSetting(cTpCustomSetting customSetting)
    {
        XmlDocument doc = new XmlDocument();
        string path = AppDomain.CurrentDomain.BaseDirectory;
        // Same flow as the mobile variant, but with a separate file name, so the two settings sets
        // never overwrite each other.
        path += (path.EndsWith(@"\")) ? @"UIPluginSetting.xml" : @"\UIPluginSetting.xml";
        XmlElement root = null;
        if (File.Exists(path))
        {
            try
            {
                doc.Load(path);
                root = doc.DocumentElement;
            }
            catch (Exception exc)
            {
                exc.Source = "";
            }
        }
        if (root == null)
        {
            root = doc.CreateElement(@"root");
            doc.AppendChild(root);
        }
        XmlElement el_UiSetting = CustomSetting.GetCustomSettingElement(root, doc);
        el_UiSetting.SetAttribute(@"NewsUrl", customSetting.NewsUrl);
        el_UiSetting.SetAttribute(@"WindowCaption", customSetting.WindowCaption);
        // This variant writes eleven attributes, including several flags that the mobile variant
        // does not store.
        el_UiSetting.SetAttribute(@"HasLoginTitle", (customSetting.HasLoginTitle) ? @"1" : @"0");
        el_UiSetting.SetAttribute(@"Title", customSetting.Title);
        el_UiSetting.SetAttribute(@"CustomNewsImg", (customSetting.CustomNewsImg) ? @"1" : @"0");
        el_UiSetting.SetAttribute(@"CustomHeaderImg", (customSetting.CustomHeaderImg) ? @"1" : @"0");
        el_UiSetting.SetAttribute(@"CustomIcon", (customSetting.CustomIcon) ? @"1" : @"0");
        el_UiSetting.SetAttribute(@"ShowSavePwd", (customSetting.ShowSavePwd) ? @"1" : @"0");
        el_UiSetting.SetAttribute(@"RegUseEnabled", (customSetting.RegUseEnabled) ? @"1" : @"0");
        el_UiSetting.SetAttribute(@"ResetPwd", (customSetting.ResetPwd) ? @"1" : @"0");
        el_UiSetting.SetAttribute(@"ShowAutoLogin", (customSetting.ShowAutoLogin) ? @"1" : @"0");

        doc.Save(path);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private static XmlElement GetCustomSettingElement(XmlElement up_el, XmlDocument doc)
    {
        // SelectSingleNode with a bare name finds the first direct child of that name. Each
        // missing level is created and appended, so the full path exists once this returns.
        XmlElement el_Setting = (XmlElement)up_el.SelectSingleNode(@"Setting");
        if (el_Setting == null)
        {
            el_Setting = doc.CreateElement(@"Setting");
            up_el.AppendChild(el_Setting);
        }
        XmlElement el_CustomSetting = (XmlElement)el_Setting.SelectSingleNode(@"CustomSetting");
        if (el_CustomSetting == null)
        {
            el_CustomSetting = doc.CreateElement(@"CustomSetting");
            el_Setting.AppendChild(el_CustomSetting);
        }
        return el_CustomSetting;
    }
}
