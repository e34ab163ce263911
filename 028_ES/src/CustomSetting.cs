/*
 * Writes UI and login settings into XML files under the application's base directory. Each public
 * method loads the existing file if it parses, or else starts a new Settings root. It then gets
 * the Settings/ui/login element through GetUi, writes attributes onto that element and saves the
 * whole document back. SetUiSetting also merges login types and per-server UI options as child
 * elements of that login element, updating matching entries in place and appending new ones.
 * Boolean flags are stored as "1" or "0".
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.IO;

public static class CustomSetting
{
    /// <summary>
    /// 仅写入配置
    /// </summary>
    public static void SetMbUiSetting(cTpCustomSetting customSetting)
    {
        var xmldoc = new XmlDocument();
        // The base directory may or may not end with a separator, and the check avoids doubling
        // it: a base of "C:\app\" and a base of "C:\app" both give "C:\app\IESWeb\Settings.xml".
        var fileName = AppDomain.CurrentDomain.BaseDirectory;
        fileName += (fileName.EndsWith(Path.DirectorySeparatorChar.ToString()) ? "IESWeb" + Path.DirectorySeparatorChar + "Settings.xml" : Path.DirectorySeparatorChar + "IESWeb" + Path.DirectorySeparatorChar + "Settings.xml");
        XmlElement root = null;
        if (File.Exists(fileName))
        {
            // A file that exists but fails to load leaves root null, so settings are rebuilt from
            // an empty Settings element and the final Save overwrites that file.
            try
            {
                xmldoc.Load(fileName);
                root = xmldoc.DocumentElement;
            }
            catch (Exception ex)
            {
                ex.Source = "";
            }
        }
        if (root == null)
        {
            root = xmldoc.CreateElement("Settings");
            xmldoc.AppendChild(root);
        }
        // Attributes go on the login element that GetUi returns, not on ui itself.
        var uiNode = GetUi(root, xmldoc);
        uiNode.SetAttribute("newsUrl", customSetting.NewsUrl);
        uiNode.SetAttribute("title", customSetting.WindowCaption);
        uiNode.SetAttribute("name", customSetting.Title);
        uiNode.SetAttribute("savePwd", customSetting.ShowSavePwd ? "1" : "0");
        uiNode.SetAttribute("newsImg", customSetting.CustomNewsImg ? "1" : "0");
        uiNode.SetAttribute("version", customSetting.Version);
        // Save writes the whole document, so elements already in a file that loaded are kept
        // alongside the updated attributes.
        xmldoc.Save(fileName);
    }

    /// <summary>
    /// 保存配置
    /// </summary>
    public static void SetUiSetting(cTpCustomSetting customSetting,string server)
    {
        var xmldoc = new XmlDocument();
        var fileName = AppDomain.CurrentDomain.BaseDirectory;
        // Unlike SetMbUiSetting, this path points directly at Settings.xml in the base directory,
        // with no IESWeb subfolder.
        fileName += (fileName.EndsWith(Path.DirectorySeparatorChar.ToString()) ? "Settings.xml" : Path.DirectorySeparatorChar + "Settings.xml");
        XmlElement root = null;
        if (File.Exists(fileName))
        {
            try
            {
                xmldoc.Load(fileName);
                root = xmldoc.DocumentElement;
            }
            catch (Exception ex)
            {
                //修改加密方式后读不了旧文件了，尝试换到旧文件
                fileName = Path.GetDirectoryName(fileName) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(fileName) + ".dat";
                // At this point fileName already names the .dat sibling. If this load also fails,
                // root stays null and a new document is built, and in both cases the Save at the
                // end writes to the .dat path instead of Settings.xml.
                try
                {
                    xmldoc.Load(fileName);
                    root = xmldoc.DocumentElement;
                }
                catch { }
                ex.Source = "";
            }
        }
        if (root == null)
        {
            root = xmldoc.CreateElement("Settings");
            xmldoc.AppendChild(root);
        }
        var uiNode = GetUi(root, xmldoc);
        uiNode.SetAttribute("newsUrl", customSetting.NewsUrl);
        uiNode.SetAttribute("title", customSetting.WindowCaption);
        uiNode.SetAttribute("HasLoginTitle", customSetting.HasLoginTitle ? "1" : "0");
        uiNode.SetAttribute("name", customSetting.Title);
        uiNode.SetAttribute("newsImg", customSetting.CustomNewsImg ? "1" : "0");
        uiNode.SetAttribute("headerImg", customSetting.CustomHeaderImg ? "1" : "0");
        uiNode.SetAttribute("customIcon", customSetting.CustomIcon ? "1" : "0");
        uiNode.SetAttribute("ads", customSetting.Ads);
        uiNode.SetAttribute("regEmailRequired", customSetting.RegEmailRequired ? "1" : "0");
        uiNode.SetAttribute("adminCantViewLog", customSetting.AdminCantViewLog ? "1" : "0");
        uiNode.SetAttribute("adminCantDelLog", customSetting.AdminCantDelLog ? "1" : "0");
        //设置登录类型
        SetLoginTypes(uiNode, xmldoc, customSetting.LoginTypes);
        // Both helpers add children under the login element, so they must run after GetUi and
        // before Save.
        SetUiOptions(uiNode, xmldoc, customSetting, server);
        xmldoc.Save(fileName);
    }


    /// <summary>
    /// Merges each login type into loginTypes, keyed by the server, port and appName triple. A
    /// matching loginType element only has its types attribute replaced, while a new one is
    /// appended with all four attributes. Entries in the file that are not in the list are left
    /// unchanged, and a null list throws at the foreach.
    /// </summary>
    private static void SetLoginTypes(XmlElement uiNode, XmlDocument doc, List<LoginType> loginTypes)
    {
        var loginTypesNode = (XmlElement)uiNode.SelectSingleNode("./loginTypes");
        if (loginTypesNode == null)
        {
            loginTypesNode = doc.CreateElement("loginTypes");
            uiNode.AppendChild(loginTypesNode);
        }
        foreach (var types in loginTypes)
        {
            // For example, server "db1", port 80 and appName "ES" select loginType[@server='db1'
            // and @port='80' and @appName='ES'], because Port is formatted as its decimal text.
            var typesNode = (XmlElement)loginTypesNode.SelectSingleNode(string.Format("./loginType[@server='{0}' and @port='{1}' and @appName='{2}']", types.Server, types.Port, types.AppName));
            if (typesNode == null)
            {
                typesNode = doc.CreateElement("loginType");
                typesNode.SetAttribute("server", types.Server);
                typesNode.SetAttribute("port", types.Port.ToString());
                typesNode.SetAttribute("appName", types.AppName);
                loginTypesNode.AppendChild(typesNode);
            }
            typesNode.SetAttribute("types", types.Types);
        }
    }
    /// <summary>
    /// Keeps one opt element per server under uiopts, creating it on first use, and overwrites its
    /// four flags each time. As a result savePwd, regUser, resetPwd and showAutoLogin are stored
    /// per server, while the attributes written on login are shared by all servers.
    /// </summary>
    private static void SetUiOptions(XmlElement uiNode, XmlDocument doc, cTpCustomSetting customSetting, string server)
    {
        var uiopts = (XmlElement)uiNode.SelectSingleNode("./uiopts");
        if (uiopts == null)
        {
            uiopts = doc.CreateElement("uiopts");
            uiNode.AppendChild(uiopts);
        }
        XmlElement uioptNode;
        var uioptsNode = uiopts.SelectSingleNode(string.Format("./opt[@server='{0}']", server));
        if (uioptsNode == null)
        {
            uioptNode = doc.CreateElement("opt");
            uioptNode.SetAttribute("server", server);
            uiopts.AppendChild(uioptNode);
        }
        else
        {
            uioptNode = (XmlElement)uioptsNode;
        }
        uioptNode.SetAttribute("savePwd", customSetting.ShowSavePwd ? "1" : "0");
        uioptNode.SetAttribute("regUser", customSetting.RegUseEnabled ? "1" : "0");
        uioptNode.SetAttribute("resetPwd", customSetting.ResetPwd ? "1" : "0");
        uioptNode.SetAttribute("showAutoLogin", customSetting.ShowAutoLogin ? "1" : "0");
    }

    /// <summary>
    /// Finds or creates ui under the root and login under ui, then returns login. The relative
    /// paths match only direct children, so repeated calls reuse the same elements and add no
    /// duplicates.
    /// </summary>
    private static XmlElement GetUi(XmlElement rootNode, XmlDocument doc)
    {
        var uiNode = (XmlElement)rootNode.SelectSingleNode("ui");
        if (uiNode == null)
        {
            uiNode = doc.CreateElement("ui");
            rootNode.AppendChild(uiNode);
        }
        var loginNode = (XmlElement)uiNode.SelectSingleNode("login");
        if (loginNode == null)
        {
            loginNode = doc.CreateElement("login");
            uiNode.AppendChild(loginNode);
        }
        return loginNode;
    }

}
