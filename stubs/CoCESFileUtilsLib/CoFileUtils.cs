// Stand-in for the native COM file utility CoCESFileUtilsLib (not in the repo). Only the member that VeltaVia's
// document management calls: which application the system associates with a file type.
using System;
using System.Xml;
using Microsoft.Win32;

namespace CoCESFileUtilsLib_x64
{
    public class CoFileUtils
    {
        /// <summary>
        /// The applications that open files of the type ("docx" or ".docx") as XML: an Items root with one Item per
        /// application (sAppName: its command's program; iAppType: 0, no drawing application; iAppIsOpen: 0). The
        /// association is read from HKEY_CLASSES_ROOT (.ext → its class → shell\open\command); none gives no Item.
        /// </summary>
        public string FileOpenas(string docType)
        {
            var doc = new XmlDocument();
            var root = doc.AppendChild(doc.CreateElement("Items"));
            string ext = (docType ?? "").Trim();
            if (ext.Length > 0 && !ext.StartsWith(".")) ext = "." + ext;
            string command = ext.Length > 0 ? OpenCommand(ext) : null;
            if (!string.IsNullOrEmpty(command))
            {
                var item = (XmlElement)root.AppendChild(doc.CreateElement("Item"));
                item.SetAttribute("sAppName", Program(command));
                item.SetAttribute("iAppType", "0");
                item.SetAttribute("iAppIsOpen", "0");
            }
            return doc.OuterXml;
        }

        static string OpenCommand(string ext)
        {
            using (var extKey = Registry.ClassesRoot.OpenSubKey(ext))
            {
                var progId = extKey?.GetValue("") as string;
                if (string.IsNullOrEmpty(progId)) return null;
                using (var cmd = Registry.ClassesRoot.OpenSubKey(progId + @"\shell\open\command"))
                    return cmd?.GetValue("") as string;
            }
        }

        /// <summary>The program of a command line: the quoted first part, or the text up to the first space.</summary>
        static string Program(string command)
        {
            command = command.Trim();
            if (command.StartsWith("\""))
            {
                int end = command.IndexOf('"', 1);
                return end > 0 ? command.Substring(1, end - 1) : command.Trim('"');
            }
            int space = command.IndexOf(' ');
            return space > 0 ? command.Substring(0, space) : command;
        }
    }
}
