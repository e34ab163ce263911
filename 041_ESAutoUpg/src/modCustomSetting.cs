/*
 * Keeps the installed version in Settings.xml beside the executable, with modReg's
 * HKEY_LOCAL_MACHINE key as the older store. GetLocalVersion reads the version attribute of the
 * info element. It falls back to the registry only when the XML yields an empty string.
 * SetLocalVersion writes the XML and, unless xmlOnly is set, the registry too. The private helpers
 * swallow all errors: reads turn them into an empty string and writes into a no-op.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Xml;

public class modCustomSetting
{
    /// <summary>
    /// 客户端当前版本，兼容使用注册表配置旧方式
    /// </summary>
    /// <returns></returns>
    public static string GetLocalVersion()
    {
        string s = GetItem_("info", "version");
        if (string.IsNullOrEmpty(s))
            s = modReg.GetRegKeyValue(modReg.cstRegKey, "version");
        return s;
    }

    /// <summary>
    /// 提取配置项，如果项不存在 返回空
    /// </summary>
    private static string GetItem_(string tag, string attr)
    {
        try
        {
            if (String.IsNullOrEmpty(attr))
                return "";

            //读取配置文件            
            String MyDef = Application.StartupPath + "\\Settings.xml";
            if (!File.Exists(MyDef))
                return "";

            XmlDocument xml_doc = new XmlDocument();
            xml_doc.Load(MyDef);
            XmlElement root = xml_doc.DocumentElement;
            // tag is an XPath relative to the root element, so "info" finds a direct child <info>;
            // when several match, the first one is used.
            XmlElement node = (XmlElement)root.SelectSingleNode(tag);
            if (node == null)
                return "";

            return Pubfunc.getNodeAttr(node, attr, "");
        }
        catch (Exception)
        {
            return "";
        }
    }

    public static void SetLocalVersion(string version,bool xmlOnly=false)
    {
         SetItem_("info", "version",version);
         // The registry write only takes effect when modReg.cstRegKey already exists, because
         // SetRegKeyValue_str does not create it.
         if (!xmlOnly)
             modReg.SetRegKeyValue_str(modReg.cstRegKey, "version", version);
    }

    private static void SetItem_(string tag,string attr,string v)
    {
        if (string.IsNullOrEmpty(tag))
            return;
        if (string.IsNullOrEmpty(attr))
            return;

        //读取配置文件            
        XmlDocument xml_doc = new XmlDocument();
        try
        {
            XmlElement root=null;
            string config= Application.StartupPath + "\\Settings.xml";
            if (File.Exists(config))
            {
                xml_doc.Load(config);
                root = xml_doc.DocumentElement;
            }
            // A missing file, or one without a root element, gets a new <Settings> root, so the
            // first save creates the file.
            if (root == null)
            {             
                root = xml_doc.CreateElement("Settings");
                xml_doc.AppendChild(root);
            }

            XmlElement node = (XmlElement)root.SelectSingleNode(tag);
            if (node == null)
            {
                XmlElement parent = root;
                // For the single-segment tag "info", the lookup fails at the first segment. One
                // <info> element is then created under the root, and the attribute is set on it.
                string[] tags = tag.Split('/');
                int i=0;
                for (; i < tags.Length; i++)
                {
                    node = (XmlElement)parent.SelectSingleNode(tags[i]);
                    if (node == null)
                        break;

                }
                for (int j = i; j < tags.Length; j++)
                {
                    node = xml_doc.CreateElement(tags[j]);
                    parent.AppendChild(node);
                    parent = node;
                }
            }

            node.SetAttribute(attr,v);
            // Save rewrites the whole file. Failures anywhere, such as a read-only file or
            // malformed XML, end in the empty catch and leave the file as it was.
            xml_doc.Save(config);                        
        }
        catch (Exception)
        {            
        }
    }
}
