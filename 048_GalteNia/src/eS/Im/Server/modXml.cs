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
                    // Each Server is read in turn; url is taken only from a Server that enables
                    // one of the methods, the last such Server deciding the final url.
                    for (int i = 0; i < oServers.Count; i++)
                    {
                        oServer = (XmlElement)oServers.Item(i);
                        string sUrl = oServer.GetAttribute("url");
                        if (String.IsNullOrEmpty(sUrl))
                        {
                            continue;
                        }
                        // A Server whose url does not contain "allow" (any case) is skipped for
                        // method detection, and its url is not used.
                        if (sUrl.ToLower().IndexOf("allow") == -1)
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
                        string sName = oMethod.GetAttribute("name").ToLower();
                        if (sName == modWebService.cstMethod_submitwi.ToLower() || sName == modWebService.cstMethod_SendReminder.ToLower())
                        {
                            url = sUrl;
                        }
                    }
                    // This also fires when there is no Server element or when no Server enables a
                    // method.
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
