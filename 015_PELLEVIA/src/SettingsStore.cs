/*
 * Keeps the client's preferences, saved servers, accounts and recent chat partners in an XML file
 * named PELLEVIASetting.xml beside the executable. Every getter and setter calls GetRoot, which
 * reloads the whole file into one shared static XmlDocument, and a setter that changes something
 * saves the file straight away, so nothing is cached between calls. Simple settings are child
 * elements of <Settings> holding a "v" attribute, with "1" meaning true; accounts nest as
 * Servers/Server[@v]/Users/User[@v,@pwd]/Recents/Recent[@v]. Setters report failures through
 * MessageHelper.ReportError, while getters return a default instead.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

/// <summary>
/// 系统设置帮助类
/// </summary>
public class SettingsStore
{
    //设置文件位置
    private static string strPath = AppDomain.CurrentDomain.BaseDirectory + "PELLEVIASetting.xml";
    /// <summary>
    /// Shared by all methods: GetRoot reloads it on every call, discarding any change not yet
    /// saved, and new elements are created from it so they can be appended to its tree.
    /// </summary>
    private static XmlDocument doc = new XmlDocument();

    /// <summary>
    /// 获得XML的根节点
    /// </summary>
    /// <returns></returns>
    private static XmlElement GetRoot()
    {
        try
        {
            // A missing file is created holding an empty <Settings> root, so a first run reads
            // every setting as its default.
            if (File.Exists(strPath) == false)
            {
                StreamWriter sw = File.CreateText(strPath);
                sw.WriteLine("<Settings></Settings>");
                sw.Close();
            }

            // With no resolver, Load does not fetch external DTDs or entities referenced by the
            // file.
            doc.XmlResolver = null;
            doc.Load(strPath);
            XmlElement Root = doc.DocumentElement;
            return Root;
        }
        catch (Exception ex)
        {
            // On failure GetRoot shows an error and returns null; the caller then fails on Root
            // and reaches its own catch, so a setter shows a second error and a getter returns its
            // default.
            MessageHelper.ReportError(null, -1, "Error in GetRoot:" + ex.Message,"");
            return null;
        }
    }//End GetRoot()

    private static string XPathLiteral(string value)
    {
        if (value == null)
            return "''";
        if (value.IndexOf('\'') < 0)
            return "'" + value + "'";
        if (value.IndexOf('"') < 0)
            return "\"" + value + "\"";
        return "concat('" + value.Replace("'", "',\"'\",'") + "')";
    }

    /// <summary>
    /// 设置是否记住密码
    /// </summary>
    /// <param name="iSave"></param>
    public static void SetSavePassword(string iSave)
    {
        // Finds or creates the single SavePwd element and stores iSave as given; GetSavePassword
        // treats only the text "1" as true, so anything else reads back as false.
        try
        {
            XmlElement Root = GetRoot();
            // A relative name in SelectSingleNode looks only at direct children of <Settings>.
            XmlElement SavePwd = (XmlElement)Root.SelectSingleNode("SavePwd");
            if (SavePwd == null)
            {
                SavePwd = doc.CreateElement("SavePwd");
                Root.AppendChild(SavePwd);
            }
            SavePwd.SetAttribute("v", iSave);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetSavePwd:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置是否自动登陆
    /// </summary>
    /// <param name="iSave"></param>
    public static void SetAutoLogin(string iSave)
    {
        // Same find-or-create pattern on AutoLogin; GetAutoLogin is true only for the stored text
        // "1".
        try
        {
            XmlElement Root = GetRoot();
            XmlElement AutoLogin = (XmlElement)Root.SelectSingleNode("AutoLogin");
            if (AutoLogin == null)
            {
                AutoLogin = doc.CreateElement("AutoLogin");
                Root.AppendChild(AutoLogin);
            }
            AutoLogin.SetAttribute("v", iSave);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetAutoLogin:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置服务器
    /// </summary>
    /// <param name="strServer"></param>
    public static void SetServer(string strServer)
    {
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Servers = (XmlElement)Root.SelectSingleNode("Servers");
            if (Servers == null)
            {
                Servers = doc.CreateElement("Servers");
                Root.AppendChild(Servers);
            }


            // A known server is moved to the end of Servers and a new one is appended, so the list
            // is kept in order of last use with the latest last, which is the order GetServers
            // returns.
            XmlElement Server = null;
            foreach (XmlElement item in Servers.ChildNodes)
            {
                // The server match is exact and case-sensitive, unlike the case-insensitive user
                // match in SetUser.
                if (item.GetAttribute("v") == strServer)
                {
                    // Clone copies the element with its whole subtree, so the server's stored
                    // users and recents move with it; the loop stops right after RemoveChild
                    // because the child list has just changed.
                    Server = (XmlElement)item.Clone();
                    Servers.RemoveChild(item);
                    break;
                }
            }

            if (Server != null)
            {
                Servers.AppendChild(Server);
            }
            else
            {

                Server = doc.CreateElement("Server");
                Server.SetAttribute("v", strServer);
                Servers.AppendChild(Server);
            }
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetServer:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置端口
    /// </summary>
    /// <param name="strPort"></param>
    public static void SetPort(string strPort)
    {
        try
        {
            // Port is a separate element from TcpIpPort, which is the one GetTcpIpPort reads.
            XmlElement Root = GetRoot();
            XmlElement Port = (XmlElement)Root.SelectSingleNode("Port");
            if (Port == null)
            {
                Port = doc.CreateElement("Port");
                Root.AppendChild(Port);
            }
            Port.SetAttribute("v", strPort);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetPort:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置用户
    /// </summary>
    /// <param name="strServer"></param>
    public static void SetUser(string strServer, string strUser, string strPwd)
    {
        try
        {
            // Does nothing for an empty server name or for a server not yet stored, so SetServer
            // must run first.
            if (string.IsNullOrEmpty(strServer))
                return;

            XmlElement Root = GetRoot();
            // XPathLiteral quotes the server name so that names containing quotes still form a
            // valid expression.
            XmlElement Server = (XmlElement)Root.SelectSingleNode("Servers/Server[@v=" + XPathLiteral(strServer) + "]");
            if (Server == null)
                return;
            XmlElement Users = (XmlElement)Server.SelectSingleNode("Users");
            if (Users == null)
            {
                Users = doc.CreateElement("Users");
                Server.AppendChild(Users);
            }

            XmlElement User = null;
            foreach (XmlElement item in Users.ChildNodes)
            {
                // Users match case-insensitively: saving "ABC" when "abc" exists updates the "abc"
                // entry, which keeps its original spelling in v.
                if (item.GetAttribute("v").ToLower() == strUser.ToLower())
                {
                    User = (XmlElement)item.Clone();
                    Users.RemoveChild(item);
                    break;
                }
            }

            // An existing user moves to the end with the new password and its Recents intact; a
            // new user is appended, so GetUsers lists accounts in order of last save.
            if (User != null)
            {
                User.SetAttribute("pwd", strPwd);
                Users.AppendChild(User);
            }
            else
            {

                User = doc.CreateElement("User");
                User.SetAttribute("v", strUser);
                User.SetAttribute("pwd", strPwd);
                Users.AppendChild(User);
            }
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetUser:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置是否开机启动
    /// </summary>
    /// <param name="iSave"></param>
    public static void SetAutoStart(string iSave)
    {
        try
        {
            // Writes only the AutoStart value in this file; GetAutoStart reads it back as true
            // only for "1".
            XmlElement Root = GetRoot();
            XmlElement AutoStart = (XmlElement)Root.SelectSingleNode("AutoStart");
            if (AutoStart == null)
            {
                AutoStart = doc.CreateElement("AutoStart");
                Root.AppendChild(AutoStart);
            }
            AutoStart.SetAttribute("v", iSave);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetAutoStart:" + ex.Message,"");
        }
    }



    /// <summary>
    /// 设置是否显示部门列表
    /// </summary>
    /// <param name="iSave"></param>
    public static void SetShowDept(string iSave)
    {
        try
        {
            // Read back by GetShowDept, where a missing element or any text other than "1" means
            // false.
            XmlElement Root = GetRoot();
            XmlElement ShowDept = (XmlElement)Root.SelectSingleNode("ShowDept");
            if (ShowDept == null)
            {
                ShowDept = doc.CreateElement("ShowDept");
                Root.AppendChild(ShowDept);
            }
            ShowDept.SetAttribute("v", iSave);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetShowDept:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置消息是否显示到本地
    /// </summary>
    /// <param name="iSave"></param>
    public static void SetMsg2Local(string iSave)
    {
        try
        {
            // Read back by GetMsg2Local; a missing element reads as false there.
            XmlElement Root = GetRoot();
            XmlElement Msg2Local = (XmlElement)Root.SelectSingleNode("Msg2Local");
            if (Msg2Local == null)
            {
                Msg2Local = doc.CreateElement("Msg2Local");
                Root.AppendChild(Msg2Local);
            }
            Msg2Local.SetAttribute("v", iSave);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetMsg2Local:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置回车键是否发送
    /// </summary>
    /// <param name="iSave"></param>
    public static void SetEnter(string iSave)
    {
        try
        {
            // Read back by GetEnter with the same "1"-means-true rule.
            XmlElement Root = GetRoot();
            XmlElement Enter = (XmlElement)Root.SelectSingleNode("Enter");
            if (Enter == null)
            {
                Enter = doc.CreateElement("Enter");
                Root.AppendChild(Enter);
            }
            Enter.SetAttribute("v", iSave);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetEnter:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置好友面板是否显示离线用户
    /// </summary>
    /// <param name="iSave"></param>
    public static void SetShowOffline(string iSave)
    {
        try
        {
            // The element name must stay "ShowOffline" to match the lookup in GetShowOffline.
            XmlElement Root = GetRoot();
            XmlElement ShowOffLine = (XmlElement)Root.SelectSingleNode("ShowOffline");
            if (ShowOffLine == null)
            {
                ShowOffLine = doc.CreateElement("ShowOffline");
                Root.AppendChild(ShowOffLine);
            }
            ShowOffLine.SetAttribute("v", iSave);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetShowOffline:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置新闻URL
    /// </summary>
    /// <param name="strUrl"></param>
    public static void SetNewsUrl(string strUrl)
    {
        try
        {
            // Stores the text unchanged; GetNewsUrl returns "" when it was never set.
            XmlElement Root = GetRoot();
            XmlElement NewsUrl = (XmlElement)Root.SelectSingleNode("NewsUrl");
            if (NewsUrl == null)
            {
                NewsUrl = doc.CreateElement("NewsUrl");
                Root.AppendChild(NewsUrl);
            }
            NewsUrl.SetAttribute("v", strUrl);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetNewsUrl:" + ex.Message,"");
        }
    }


    /// <summary>
    /// 设置IMLoginForm显示图片
    /// </summary>
    /// <param name="strImagePath"></param>
    public static void SetLoginImage(string strImagePath)
    {
        try
        {
            // Stored under the element LoginImage; GetLoginImage returns "" if it was never saved.
            XmlElement Root = GetRoot();
            XmlElement ImagePath = (XmlElement)Root.SelectSingleNode("LoginImage");
            if (ImagePath == null)
            {
                ImagePath = doc.CreateElement("LoginImage");
                Root.AppendChild(ImagePath);
            }
            ImagePath.SetAttribute("v", strImagePath);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null,-1,"Error in SetLoginImage:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 设置Tcp/Ip端口
    /// </summary>
    /// <param name="iPort"></param>
    public static void SetTcpIpPort(string iPort)
    {
        try
        {
            // The text is stored unchecked; ImSocketClient.Connect later passes it to int.Parse,
            // so a non-numeric value makes connecting throw.
            XmlElement Root = GetRoot();
            XmlElement TcpIpPort = (XmlElement)Root.SelectSingleNode("TcpIpPort");
            if (TcpIpPort == null)
            {
                TcpIpPort = doc.CreateElement("TcpIpPort");
                Root.AppendChild(TcpIpPort);
            }
            TcpIpPort.SetAttribute("v", iPort);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "Error in SetTcpIpPort:" + ex.Message,"");
        }
    }

    /// <summary>
    /// 保存历史聊天人
    /// </summary>
    /// <param name="strServer"></param>
    /// <param name="strUser"></param>
    /// <param name="strTalkUser"></param>
    public static void SetRecent2(string strServer, string strUser, string strTalkUser)
    {
        try
        {
            // Needs both server and user names and an account already stored under that server;
            // otherwise it returns without saving.
            if (string.IsNullOrEmpty(strServer) || string.IsNullOrEmpty(strUser))
                return;

            XmlElement Root = GetRoot();
            XmlElement Users = (XmlElement)Root.SelectSingleNode("Servers/Server[@v=" + XPathLiteral(strServer) + "]/Users");
            if (Users == null)
                return;

            XmlElement sUser = null;
            // Without a break the last case-insensitive match wins; SetUser does not add a second
            // entry for a name it already holds, so normally there is just one.
            foreach (XmlElement item in Users.ChildNodes)
            {
                if (item.GetAttribute("v").ToLower() == strUser.ToLower())
                {
                    sUser = item;
                }
            }
            if (sUser == null)
                return;

            XmlElement Recents = (XmlElement)sUser.SelectSingleNode("Recents");
            if (Recents == null)
            {
                Recents = doc.CreateElement("Recents");
                sUser.AppendChild(Recents);
            }

            // A partner already listed is not added again and the file is left unsaved; this match
            // on v is exact, so differently cased names are stored separately.
            if (sUser.SelectSingleNode("Recents/Recent[@v=" + XPathLiteral(strTalkUser) + "]") != null)
                return;

            // New partners are appended, so GetRecents returns them oldest first.
            XmlElement recent = doc.CreateElement("Recent");
            recent.SetAttribute("v", strTalkUser);
            Recents.AppendChild(recent);
            doc.Save(strPath);
        }
        catch (Exception ex)
        {
            MessageHelper.ReportError(null, -1, "error in SetRecent():" + ex.Message,"");
        }
    }



    /// <summary>
    /// 获得服务器列表
    /// </summary>
    /// <returns></returns>
    public static List<string> GetServers()
    {
        // Returns server names in document order, most recently set last, and an empty list when
        // there are none or loading fails.
        List<string> list = new List<string>();
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Servers = (XmlElement)Root.SelectSingleNode("Servers");
            if (Servers == null)
                return list;
            // Only direct Server children of Servers are counted.
            XmlNodeList nodelist = Servers.SelectNodes("Server");
            foreach (XmlNode r in nodelist)
            {
                list.Add(((XmlElement)r).GetAttribute("v"));
            }
        }
        catch (Exception)
        {
        }
        return list;
    }

    /// <summary>
    /// 获得不同服务器的账号列表
    /// </summary>
    /// <returns></returns>
    public static List<string> GetUsers(string strServer)
    {
        // Account names stored for one server, in order of last save, or an empty list if the
        // server is unknown or loading fails.
        List<string> list = new List<string>();
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Users = (XmlElement)Root.SelectSingleNode("Servers/Server[@v=" + XPathLiteral(strServer) + "]/Users");
            if (Users == null)
                return list;
            XmlNodeList nodelist = Users.SelectNodes("User");
            foreach (XmlNode r in nodelist)
            {
                list.Add(((XmlElement)r).GetAttribute("v"));
            }
        }
        catch (Exception)
        {
        }
        return list;
    }

    /// <summary>
    /// 获得指定账户的密码
    /// </summary>
    /// <param name="strUser"></param>
    /// <returns></returns>
    public static string GetUserPassword(string strServer, string strUser)
    {
        // Returns pwd of the first account whose name matches case-insensitively, and "" for an
        // unknown server or account, an empty Users element or any error, so callers cannot tell a
        // missing account from an empty password.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Users = (XmlElement)Root.SelectSingleNode("Servers/Server[@v=" + XPathLiteral(strServer) + "]/Users");
            if (Users == null)
                return "";
            if (Users.ChildNodes.Count == 0)
                return "";
            // Each child is cast to XmlElement; a non-element child such as a comment throws
            // InvalidCastException, which ends in the "" result.
            foreach (XmlElement item in Users.ChildNodes)
            {
                if (item.GetAttribute("v").ToLower() == strUser.ToLower())
                {
                    return item.GetAttribute("pwd");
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
    /// 获得是否记住密码
    /// </summary>
    /// <returns></returns>
    public static bool GetSavePassword()
    {
        // True only when SavePwd exists and v is exactly "1"; texts such as "true" or "01" read as
        // false.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement SavePwd = (XmlElement)Root.SelectSingleNode("SavePwd");
            if (SavePwd == null)
                return false;
            return SavePwd.GetAttribute("v") == "1";
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获得是否自动登陆
    /// </summary>
    /// <returns></returns>
    public static bool GetAutoLogin()
    {
        // Same rule: a missing element, any other text or a load failure all give false.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement AutoLogin = (XmlElement)Root.SelectSingleNode("AutoLogin");
            if (AutoLogin == null)
                return false;
            return AutoLogin.GetAttribute("v") == "1";
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获得是否开机启动
    /// </summary>
    /// <returns></returns>
    public static bool GetAutoStart()
    {
        // False unless the stored v is exactly "1".
        try
        {
            XmlElement Root = GetRoot();
            XmlElement AutoStart = (XmlElement)Root.SelectSingleNode("AutoStart");
            if (AutoStart == null)
                return false;
            return AutoStart.GetAttribute("v") == "1";
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获得是否显示部门列表
    /// </summary>
    /// <returns></returns>
    public static bool GetShowDept()
    {
        // False unless the stored v is exactly "1"; a missing element or read error also gives
        // false.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement ShowDept = (XmlElement)Root.SelectSingleNode("ShowDept");
            if (ShowDept == null)
                return false;
            return ShowDept.GetAttribute("v") == "1";
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获得是否消息显示到客户端
    /// </summary>
    /// <returns></returns>
    public static bool GetMsg2Local()
    {
        // False unless the stored v is exactly "1".
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Msg2Local = (XmlElement)Root.SelectSingleNode("Msg2Local");
            if (Msg2Local == null)
                return false;
            return Msg2Local.GetAttribute("v") == "1";
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获得是否回车发送消息
    /// </summary>
    /// <returns></returns>
    public static bool GetEnter()
    {
        // False unless the stored v is exactly "1"; never set means false.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Enter = (XmlElement)Root.SelectSingleNode("Enter");
            if (Enter == null)
                return false;
            return Enter.GetAttribute("v") == "1";
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 显示离线用户
    /// </summary>
    /// <returns></returns>
    public static bool GetShowOffline()
    {
        // False unless the stored v is exactly "1".
        try
        {
            XmlElement Root = GetRoot();
            XmlElement ShowOffline = (XmlElement)Root.SelectSingleNode("ShowOffline");
            if (ShowOffline == null)
                return false;
            return ShowOffline.GetAttribute("v") == "1";
        }
        catch (Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获得新闻URL
    /// </summary>
    /// <returns></returns>
    public static string GetNewsUrl()
    {
        // "" for a missing element or failure, otherwise the stored text.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement NewsUrl = (XmlElement)Root.SelectSingleNode("NewsUrl");
            if (NewsUrl == null)
                return "";
            return NewsUrl.GetAttribute("v");
        }
        catch (Exception)
        {
            return "";
        }
    }

    /// <summary>
    /// 获得IMLoginFormt图片
    /// </summary>
    /// <returns></returns>
    public static string GetLoginImage()
    {
        // Returns the path text as stored, with no check that the file exists.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement ImagePath = (XmlElement)Root.SelectSingleNode("LoginImage");
            if (ImagePath == null)
                return "";
            return ImagePath.GetAttribute("v");
        }
        catch (Exception)
        {
            return "";
        }
    }

    /// <summary>
    /// 获得Tcp/Ip端口
    /// </summary>
    /// <returns></returns>
    public static string GetTcpIpPort()
    {
        // Falls back to "5222" when the element is missing or the file cannot be read, but returns
        // an existing v as is, even when empty.
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Port = (XmlElement)Root.SelectSingleNode("TcpIpPort");
            if (Port == null)
                return "5222";
            return Port.GetAttribute("v");
        }
        catch (Exception)
        {
            return "5222";
        }
    }

    /// <summary>
    /// 获得历史聊天人
    /// </summary>
    /// <param name="strServer"></param>
    /// <param name="strUser"></param>
    /// <returns></returns>
    public static List<string> GetRecents(string strServer, string strUser)
    {
        // Returns the partners stored under the last case-insensitive account match for the
        // server, in insertion order; an unknown server or account, or an account without Recents,
        // gives an empty list.
        List<string> list = new List<string>();
        try
        {
            XmlElement Root = GetRoot();
            XmlElement Users = (XmlElement)Root.SelectSingleNode("Servers/Server[@v=" + XPathLiteral(strServer) + "]/Users");
            if (Users == null)
                return list;

            XmlElement temp = null;
            foreach (XmlElement item in Users.ChildNodes)
            {
                if (item.GetAttribute("v").ToLower() == strUser.ToLower())
                {
                    temp = item;
                }
            }
            if (temp == null)
                return list;
            // SetRecent2 creates Recents only when adding the first partner, so an account saved
            // by SetUser alone has none yet.
            if (temp.SelectSingleNode("Recents") == null)
                return list;

            XmlElement Recents = (XmlElement)temp.SelectSingleNode("Recents");
            XmlNodeList nodelist = Recents.SelectNodes("Recent");
            foreach (XmlNode r in nodelist)
            {
                list.Add(((XmlElement)r).GetAttribute("v"));
            }
        }
        catch (Exception)
        {
        }
        return list;
    }
}
