/*
 * Persists login and UI preferences in an XML file next to the executable, seeding an empty
 * Settings root when the file is missing. Every getter and setter first calls GetRoot, which
 * reloads the file into one shared static XmlDocument, so each call sees the current disk contents
 * and each setter immediately saves the whole document back. Scalar options are single child
 * elements that hold their value in a v attribute. Servers, their users with passwords, and each
 * user's recent entries form a nested Servers/Server/Users/User/Recents tree, so SetServer must
 * run before SetUser, and SetUser before SetRecent, for a given server and user. Every method
 * catches its own errors: setters report them through ErrorControl.EchoError, and getters fall
 * back to empty lists, empty strings, false or a fixed default.
 */
namespace PELLEVIA
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Xml;

    public class modXmlSetting
    {
        /// <summary>
        /// Resolved once from the application base directory, so the file location does not depend
        /// on the current working directory.
        /// </summary>
        private static string XmlFile = (AppDomain.CurrentDomain.BaseDirectory + @"PELLEVIASetting.xml");
        /// <summary>
        /// Shared by all methods; GetRoot reloads it on every call, replacing whatever was held in
        /// memory before.
        /// </summary>
        private static XmlDocument xd = new XmlDocument();

        private static XmlElement GetRoot()
        {
            try
            {
                // Seeds a minimal document so a first run loads an empty Settings root instead of
                // failing to find the file.
                if (!File.Exists(XmlFile))
                {
                    StreamWriter writer = File.CreateText(XmlFile);
                    writer.WriteLine("<Settings></Settings>");
                    writer.Close();
                }
                // Reloading on each call means changes written to the file by another process are
                // picked up before the next read or write.
                xd.Load(XmlFile);
                XmlElement documentElement = xd.DocumentElement;
                return documentElement;
            }
            catch (Exception exception)
            {
                // On failure callers receive null; each caller then uses the root inside its own
                // try block, so the error that follows is handled by that caller's catch.
                ErrorControl.EchoError(null, -1, "Error in GetRoot:" + exception.Message, "");
                return null;
            }
        }

        public static void SetSavePwd(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                // The existing element is reused when present, so repeated calls update one node
                // instead of adding duplicates.
                XmlElement newChild = (XmlElement) root.SelectSingleNode("SavePwd");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("SavePwd");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                // The whole document is written back at once, so the setting persists even if the
                // program exits right after.
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetSavePwd:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Same single-element pattern under AutoLogin; GetAutoLogin reads it back as true only for
        /// "1".
        /// </summary>
        public static void SetAutoLogin(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("AutoLogin");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("AutoLogin");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetAutoLogin:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Records a server as most recently used. An existing Server with the same v (exact,
        /// case-sensitive match) is moved to the end of Servers, and a new one is appended there,
        /// so GetServer lists servers from oldest to newest use.
        /// </summary>
        public static void SetServer(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement first = (XmlElement) root.SelectSingleNode("Servers");
                if (first == null)
                {
                    first = xd.CreateElement("Servers");
                    root.AppendChild(first);
                }
                XmlElement newChild = null;
                // Children of Servers are enumerated as XmlElement, so only Server elements are
                // expected directly under it.
                foreach (XmlElement element3 in first.ChildNodes)
                {
                    if (element3.GetAttribute("v") == val)
                    {
                        // Clone copies the whole subtree, so the server's Users, passwords and
                        // recents move with it.
                        newChild = (XmlElement) element3.Clone();
                        first.RemoveChild(element3);
                        // Leaving the loop right after RemoveChild stops the enumeration from
                        // continuing over the collection it just changed.
                        break;
                    }
                }
                if (newChild != null)
                {
                    // Example: Servers holding A, B, C with val B ends up as A, C, B.
                    first.AppendChild(newChild);
                }
                else
                {
                    newChild = xd.CreateElement("Server");
                    newChild.SetAttribute("v", val);
                    first.AppendChild(newChild);
                }
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetServer:" + exception.Message, "");
            }
        }

        public static void SetPort(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("Port");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("Port");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetPort:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Adds or updates a user and its password under a server that must already exist. If the
        /// server is null, empty or not yet recorded by SetServer, the call returns without saving
        /// anything.
        /// </summary>
        public static void SetUser(string server, string val, string pwd)
        {
            try
            {
                if (string.IsNullOrEmpty(server))
                {
                    return;
                }
                XmlElement root = GetRoot();
                // The server name is placed directly in the XPath literal, so it must match the
                // stored v attribute exactly, including case.
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Servers/Server[@v='" + server + "']");
                if (element2 == null)
                {
                    return;
                }
                XmlElement first = (XmlElement) element2.SelectSingleNode("Users");
                if (first == null)
                {
                    first = xd.CreateElement("Users");
                    element2.AppendChild(first);
                }
                XmlElement newChild = null;
                foreach (XmlElement element3 in first.ChildNodes)
                {
                    // User names match case-insensitively, unlike server names in SetServer:
                    // saving "Bob" updates an existing "bob" entry, and the stored spelling stays
                    // "bob".
                    if (element3.GetAttribute("v").ToLower() == val.ToLower())
                    {
                        newChild = (XmlElement) element3.Clone();
                        first.RemoveChild(element3);
                        break;
                    }
                }
                if (newChild != null)
                {
                    // Because the clone is deep, an existing user keeps its Recents; only pwd is
                    // replaced, and the entry moves to the end of Users.
                    newChild.SetAttribute("pwd", pwd);
                    first.AppendChild(newChild);
                }
                else
                {
                    // New users are appended last, so GetUser returns users in the order they were
                    // last saved.
                    newChild = xd.CreateElement("User");
                    newChild.SetAttribute("v", val);
                    newChild.SetAttribute("pwd", pwd);
                    first.AppendChild(newChild);
                }
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetUser:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Single-element pattern under AutoStart; GetAutoStart is true only when this value is
        /// exactly "1".
        /// </summary>
        public static void SetAutoStart(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("AutoStart");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("AutoStart");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetAutoStart:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Stored under ShowDept and read back by GetShowDept, which treats only "1" as true.
        /// </summary>
        public static void SetShowDept(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("ShowDept");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("ShowDept");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetShowDept:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Stored under Msg2Local; GetMsg2Local reads it back as true only for "1".
        /// </summary>
        public static void SetMsg2Local(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("Msg2Local");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("Msg2Local");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetMsg2Local:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Stored under Enter; callers should pass "1" to turn it on, because GetEnter compares
        /// against that exact string.
        /// </summary>
        public static void SetEnter(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("Enter");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("Enter");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetEnter:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Stored under ShowOffline; GetShowOffline is true only for "1".
        /// </summary>
        public static void SetShowOffline(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("ShowOffline");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("ShowOffline");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetShowOffline:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Stores the text as given; GetNewsUrl returns it, or an empty string when it is absent.
        /// </summary>
        public static void SetNewsUrl(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("NewsUrl");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("NewsUrl");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetNewsUrl:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Stores the text as given under LoginImage; GetLoginImage returns an empty string when
        /// nothing was saved.
        /// </summary>
        public static void SetLoginImage(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("LoginImage");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("LoginImage");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetLoginImage:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Stored as text without validation; GetTcpIpPort falls back to "5222" only when the
        /// element is missing or reading fails.
        /// </summary>
        public static void SetTcpIpPort(string val)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement newChild = (XmlElement) root.SelectSingleNode("TcpIpPort");
                if (newChild == null)
                {
                    newChild = xd.CreateElement("TcpIpPort");
                    root.AppendChild(newChild);
                }
                newChild.SetAttribute("v", val);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "Error in SetTcpIpPort:" + exception.Message, "");
            }
        }

        /// <summary>
        /// Appends val to a user's recent list unless it is already there. Server and user must
        /// both be non-empty and already recorded through SetServer and SetUser; otherwise nothing
        /// is saved.
        /// </summary>
        public static void SetRecent(string server, string user, string val)
        {
            try
            {
                if (string.IsNullOrEmpty(server) || string.IsNullOrEmpty(user))
                {
                    return;
                }
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Servers/Server[@v='" + server + "']/Users");
                if (element2 == null)
                {
                    return;
                }
                XmlElement newChild = null;
                // There is no break here, so if several User elements match ignoring case, the
                // last one is chosen, whereas GetPwd takes the first.
                foreach (XmlElement element4 in element2.ChildNodes)
                {
                    if (element4.GetAttribute("v").ToLower() == user.ToLower())
                    {
                        newChild = element4;
                    }
                }
                if (newChild == null)
                {
                    return;
                }
                XmlElement first = (XmlElement) newChild.SelectSingleNode("Recents");
                if (first == null)
                {
                    first = xd.CreateElement("Recents");
                    newChild.AppendChild(first);
                }
                // The duplicate check compares val exactly. An existing entry is left where it is,
                // so recents keep the order they were first added and the file is not rewritten.
                if (newChild.SelectSingleNode("Recents/Recent[@v='" + val + "']") != null)
                {
                    return;
                }
                XmlElement element5 = xd.CreateElement("Recent");
                element5.SetAttribute("v", val);
                first.AppendChild(element5);
                xd.Save(XmlFile);
            }
            catch (Exception exception)
            {
                ErrorControl.EchoError(null, -1, "error in SetRecent():" + exception.Message, "");
            }
        }

        /// <summary>
        /// Returns server names in document order, which SetServer keeps from oldest to newest use.
        /// If reading fails, the list holds whatever was collected before the error.
        /// </summary>
        public static List<string> GetServer()
        {
            List<string> list = new List<string>();
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Servers");
                if (element2 == null)
                {
                    return list;
                }
                XmlNodeList list2 = element2.SelectNodes("Server");
                foreach (XmlNode node in list2)
                {
                    list.Add(((XmlElement) node).GetAttribute("v"));
                }
            }
            catch (Exception)
            {
            }
            return list;
        }

        /// <summary>
        /// Lists the user names stored under one server in the order they were saved; an unknown
        /// server gives an empty list.
        /// </summary>
        public static List<string> GetUser(string server)
        {
            List<string> list = new List<string>();
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Servers/Server[@v='" + server + "']/Users");
                if (element2 == null)
                {
                    return list;
                }
                XmlNodeList list2 = element2.SelectNodes("User");
                foreach (XmlNode node in list2)
                {
                    list.Add(((XmlElement) node).GetAttribute("v"));
                }
            }
            catch (Exception)
            {
            }
            return list;
        }

        /// <summary>
        /// Returns the password of the first user whose name matches ignoring case. The result is
        /// an empty string when the server, its Users, or a matching user is missing, or when any
        /// step throws (for example a null user).
        /// </summary>
        public static string GetPwd(string server, string user)
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Servers/Server[@v='" + server + "']/Users");
                if (element2 == null)
                {
                    return "";
                }
                if (element2.ChildNodes.Count == 0)
                {
                    return "";
                }
                foreach (XmlElement element3 in element2.ChildNodes)
                {
                    if (element3.GetAttribute("v").ToLower() == user.ToLower())
                    {
                        return element3.GetAttribute("pwd");
                    }
                }
                return "";
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// True only when the stored value is exactly "1"; "true", "0", a missing element or a read
        /// error all give false.
        /// </summary>
        public static bool GetSavePwd()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("SavePwd");
                if (element2 == null)
                {
                    return false;
                }
                return (element2.GetAttribute("v") == "1");
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Same rule as GetSavePwd: only "1" counts as enabled.
        /// </summary>
        public static bool GetAutoLogin()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("AutoLogin");
                if (element2 == null)
                {
                    return false;
                }
                return (element2.GetAttribute("v") == "1");
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool GetAutoStart()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("AutoStart");
                if (element2 == null)
                {
                    return false;
                }
                return (element2.GetAttribute("v") == "1");
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// A missing ShowDept element reads as false, so the option is off until SetShowDept("1")
        /// has been called.
        /// </summary>
        public static bool GetShowDept()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("ShowDept");
                if (element2 == null)
                {
                    return false;
                }
                return (element2.GetAttribute("v") == "1");
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool GetMsg2Local()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Msg2Local");
                if (element2 == null)
                {
                    return false;
                }
                return (element2.GetAttribute("v") == "1");
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool GetEnter()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Enter");
                if (element2 == null)
                {
                    return false;
                }
                return (element2.GetAttribute("v") == "1");
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Like the other flag getters, a read failure is indistinguishable from the option being
        /// off.
        /// </summary>
        public static bool GetShowOffline()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("ShowOffline");
                if (element2 == null)
                {
                    return false;
                }
                return (element2.GetAttribute("v") == "1");
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// A missing element and an error both give an empty string, so callers cannot tell them
        /// apart.
        /// </summary>
        public static string GetNewsUrl()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("NewsUrl");
                if (element2 == null)
                {
                    return "";
                }
                return element2.GetAttribute("v");
            }
            catch (Exception)
            {
                return "";
            }
        }

        public static string GetLoginImage()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("LoginImage");
                if (element2 == null)
                {
                    return "";
                }
                return element2.GetAttribute("v");
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Defaults to "5222" when the element is missing or reading fails; an element that is
        /// present with an empty attribute returns an empty string instead.
        /// </summary>
        public static string GetTcpIpPort()
        {
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("TcpIpPort");
                if (element2 == null)
                {
                    return "5222";
                }
                return element2.GetAttribute("v");
            }
            catch (Exception)
            {
                return "5222";
            }
        }

        /// <summary>
        /// Returns a user's recent values in the order SetRecent appended them, picking the last
        /// case-insensitive user match just as SetRecent does.
        /// </summary>
        public static List<string> GetRecent(string server, string user)
        {
            List<string> list = new List<string>();
            try
            {
                XmlElement root = GetRoot();
                XmlElement element2 = (XmlElement) root.SelectSingleNode("Servers/Server[@v='" + server + "']/Users");
                if (element2 == null)
                {
                    return list;
                }
                XmlElement element3 = null;
                foreach (XmlElement element4 in element2.ChildNodes)
                {
                    if (element4.GetAttribute("v").ToLower() == user.ToLower())
                    {
                        element3 = element4;
                    }
                }
                if (element3 == null)
                {
                    return list;
                }
                // Returning here when Recents is missing avoids calling SelectNodes on null below.
                if (element3.SelectSingleNode("Recents") == null)
                {
                    return list;
                }
                XmlElement element5 = (XmlElement) element3.SelectSingleNode("Recents");
                XmlNodeList list2 = element5.SelectNodes("Recent");
                foreach (XmlNode node in list2)
                {
                    list.Add(((XmlElement) node).GetAttribute("v"));
                }
            }
            catch (Exception)
            {
            }
            return list;
        }
    }
}
