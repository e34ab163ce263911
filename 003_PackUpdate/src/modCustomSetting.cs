/*
 * Reads and writes the installed version, which is kept in two places. One is the ver attribute of
 * /root/Product in sysset.ini beside the executable, loaded as XML despite its extension. The
 * other is a string value under HKEY_LOCAL_MACHINE. GetLocalVersion prefers the XML value and
 * falls back to the registry when it is empty. SetLocalVersion writes the XML first and then,
 * unless xmlOnly is set, the registry. Both XML helpers load the whole file with entity resolution
 * turned off, and they turn every exception into an empty result or a silent no-op.
 */
using System;


using System.Windows.Forms;

using System.IO;

using System.Xml;

using System.Runtime.CompilerServices;

public class modCustomSetting
{
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static string GetLocalVersion()
    {
        string strValue = GetXmlNodeAttribute("/root/Product", "ver");
        if (string.IsNullOrEmpty(strValue))
            strValue = modReg.GetRegKeyValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\elvoRix\\EasyScan5\\", "AU_Ver");
        return strValue;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static string GetXmlNodeAttribute(string XmlNodePath, string XmlNodeAttribute)
    {
        try
        {
            // Returns "" for an empty attribute name, a missing file, a missing node or any load
            // or parse error. Callers cannot tell these cases apart from an attribute that is
            // really empty.
            if (string.IsNullOrEmpty(XmlNodeAttribute))
                return "";
            string path = Application.StartupPath + "\\sysset.ini";
            if (!File.Exists(path))
                return "";
            XmlDocument xmlDocument = new XmlDocument();
            // A null resolver keeps Load from fetching any external DTD or entity that the file
            // names.
            xmlDocument.XmlResolver = null;
            xmlDocument.Load(path);
            XmlElement documentElement = xmlDocument.DocumentElement;
            // The path is absolute, so it is evaluated from the document root even though it is
            // called on the root element.
            if (documentElement.SelectSingleNode(XmlNodePath) == null)
                return "";
            return Pubfunc.getNodeAttr((XmlElement)documentElement.SelectSingleNode(XmlNodePath), XmlNodeAttribute, "");
        }
        catch (Exception ex)
        {
            return "";
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void SetLocalVersion(string version, bool xmlOnly = false)
    {
        SetXmlNodeAttribute("/root/Product", "ver", version);
        if (xmlOnly)
            return;
        // The registry write happens even if the XML write failed, because SetXmlNodeAttribute
        // swallows its own errors.
        modReg.SetRegKeyValue_str("HKEY_LOCAL_MACHINE\\SOFTWARE\\elvoRix\\EasyScan5\\", "AU_Ver", version);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static void SetXmlNodeAttribute(string nodePath, string attrName, string attrValue)
    {
        if (string.IsNullOrEmpty(nodePath))
            return;
        if (string.IsNullOrEmpty(attrName))
            return;
        XmlDocument xmlDocument = new XmlDocument();
        xmlDocument.XmlResolver = null;
        try
        {
            XmlElement xmlElement = null;
            string path = Application.StartupPath + "\\sysset.ini";
            if (File.Exists(path))
            {
                xmlDocument.Load(path);
                xmlElement = xmlDocument.DocumentElement;
            }
            // A missing file, or one with no root element, starts a fresh document whose root
            // element is named root. This lets the first call create the file.
            if (xmlElement == null)
            {
                xmlElement = xmlDocument.CreateElement("root");
                xmlDocument.AppendChild(xmlElement);
            }
            XmlElement xmlElement1 = (XmlElement)xmlElement.SelectSingleNode(nodePath);
            if (xmlElement1 == null)
            {
                XmlElement newChild = xmlElement;
                // Empty segments are dropped, so "/root/Product" yields "root" and "Product";
                // the first segment names root itself and is skipped.
                string[] strArray = nodePath.Split(new char[1]
                {
          '/'
                }, StringSplitOptions.RemoveEmptyEntries);
                int index1 = 1;
                while (index1 < strArray.Length)
                {
                    // The walk descends through existing segments; the loop below then creates
                    // the remaining segments under the last one found.
                    xmlElement1 = (XmlElement)newChild.SelectSingleNode(strArray[index1]);
                    if (xmlElement1 == null)
                        break;
                    newChild = xmlElement1;
                    checked { ++index1; }
                }
                // Example: a file holding only <root/> makes the walk break with index1 at 1. This
                // loop then creates Product under root, and the attribute is set on it.
                for (int index2 = index1; index2 < strArray.Length; index2 = checked(index2 + 1))
                {
                    xmlElement1 = xmlDocument.CreateElement(strArray[index2]);
                    newChild.AppendChild(xmlElement1);
                    newChild = xmlElement1;
                }
            }
            // Overwrites any existing value, then saves the whole document back to the same path.
            xmlElement1.SetAttribute(attrName, attrValue);
            xmlDocument.Save(path);
        }
        catch (Exception ex)
        {
        }
    }
}
