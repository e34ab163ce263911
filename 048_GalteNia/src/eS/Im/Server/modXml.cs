using System;
using System.IO;
using System.Windows;
using System.Xml;


namespace eS.Im.Server
    {
        public class modXml
        {
            /// <summary>
            /// Outputs are only set, never reset: a flag already true stays true, and on error the
            /// values read so far are kept and configErr carries the message.
            /// </summary>
            public static void GetMbOpeninterfaceInfo(ref string url, ref bool useWorkItemSubmited, ref bool useReminder, ref string configErr)
            {
                try
                {
                    // The file is looked for directly beside the program.
                    String strPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MbOpeninterface.xml");
                    if (!File.Exists(strPath))
                    {
                        throw new Exception("文件未找到！" + strPath);
                    }
                    XmlDocument doc = new XmlDocument();
                    doc.Load(strPath);
                    XmlElement rootNode = doc.DocumentElement;     //提取根节点
                    if (rootNode == null)
                    {
                        throw new Exception("移动端开放接口配置文件root节点没有定义！");
                    }
                    // Only the exact lower-case string "true" enables the interface; "True" or a
                    // missing attribute counts as disabled.
                    if (rootNode.GetAttribute("active") != "true")
                    {
                        throw new Exception("移动端开放接口未启用！");
                    }
                    XmlNodeList oServers = rootNode.SelectNodes("Server");
                    XmlElement oServer;
                    XmlElement oMethod;
                    // Each Server is read in turn and url is overwritten by each one, so the last
                    // Server element decides the final url, even one that was skipped.
                    for (int i = 0; i < oServers.Count; i++)
                    {
                        oServer = (XmlElement)oServers.Item(i);
                        url = oServer.GetAttribute("url");
                        if (String.IsNullOrEmpty(url))
                        {
                            continue;
                        }
                        // A Server whose url does not contain "allow" (any case) is skipped for
                        // method detection, but its url still stays in the output.
                        if (url.ToLower().IndexOf("allow") == -1)
                        {
                            continue;
                        }
                        // Only the first Method child of each Server is checked, so one Server can
                        // enable at most one of the two methods.
                        oMethod = (XmlElement)oServer.SelectSingleNode("Method");
                        if (oMethod == null || !oMethod.HasAttribute("name"))
                        {
                            continue;
                        }
                        if (!useWorkItemSubmited)
                        {
                            useWorkItemSubmited = oMethod.GetAttribute("name").ToLower() == modWebService.cstMethod_submitwi.ToLower();
                        }
                        if (!useReminder)
                        {
                            useReminder = oMethod.GetAttribute("name").ToLower() == modWebService.cstMethod_SendReminder.ToLower();
                        }
                    }
                    // This also fires when there is no Server element or when the last one has an
                    // empty url.
                    if (String.IsNullOrEmpty(url))
                    {
                        throw new Exception("移动端开放接口配置文件url属性未提供！");
                    }
                }
                catch (Exception oEx)
                {
                    modLogFile.WriteLog_("读取移动端开放接口配置文件出错[" + oEx.Message);
                    configErr = oEx.Message;
                    // Exceptions are logged and stored, never rethrown, so Init always completes.
                    return;
                }
            }

    }

}
