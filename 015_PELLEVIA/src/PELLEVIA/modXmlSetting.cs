/*
 * Stores the client's login and display preferences in an XML file in a cfg folder beside the
 * executable, using static setter and getter pairs. Every call goes through m_docElement. It
 * creates a minimal file with an empty Item root if none exists, then reloads the shared m_xml_doc
 * from disk. Each setter therefore sees the latest file, changes one element or attribute, and
 * saves the whole document back. Flags are attributes on a LOGIN element, servers are SERVICE
 * children of LOGIN, each server's users are row entries under a user element, and a user's recent
 * contacts are U entries under RECENT. SetServer must run before SetUser for that host, and
 * SetUser before SetRecent, because the later methods return without writing when their parent
 * node is missing; setters report failures, while getters swallow them and return empty or false
 * values.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Windows.Forms;

namespace PELLEVIA
{
    public class modXmlSetting
    {
        /// <summary>
        /// Runs once before first use. It only fixes the path and creates the shared document; no
        /// file is touched until a method calls m_docElement.
        /// </summary>
        static modXmlSetting()
        {
            // BaseDirectory normally ends with a separator, so this gives a path such as
            // C:\App\cfg\imsetting.xml. The cfg folder itself is not created here or anywhere in
            // this class.
            xml_file_path = AppDomain.CurrentDomain.BaseDirectory + @"cfg\imsetting.xml";
            m_xml_doc = new XmlDocument();
            // With no resolver, Load does not fetch external resources such as a DTD named in the
            // file.
            m_xml_doc.XmlResolver = null;
        }

        static string xml_file_path;
        //保存xml的文件档的路径
        static XmlDocument m_xml_doc;
        /// <summary>
        /// Returns the root element of a freshly reloaded document, or null after reporting an
        /// error. Because it calls Load every time, unsaved in-memory edits are discarded, so each
        /// setter must Save before the next call here. Callers do not check for null; a null makes
        /// their next SelectSingleNode throw, and their own catch then handles it.
        /// </summary>
        static XmlElement m_docElement()//此方法用来装配文档档
        {
            try
            {
                // Only a missing file is created. An existing file with invalid XML is not
                // replaced and makes Load throw below.
                if (!File.Exists(xml_file_path))
                {
                    //文档档事实上不存在,给它创建一个新的
                    StreamWriter sw = File.CreateText(xml_file_path);
                    // Seeds an empty Item root so the setters have a parent under which to append
                    // LOGIN, SERVER or LoginImage. If the cfg folder does not exist, CreateText
                    // throws and the catch below returns null.
                    sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\" ?>\r\n<Item>\r\n</Item>");
                    sw.Close();
                }
                // Replaces the whole in-memory content with what is on disk, so changes written to
                // the file by another writer are picked up before each edit.
                m_xml_doc.Load(xml_file_path);//装配文档档
                XmlElement docElement = m_xml_doc.DocumentElement;
                return docElement;
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "加载xml文件出错:" + ex.Message, "");
                return null;
            }
        }


        //保存密码
        //传入true则启用密码传入false则：关闭密码如果密码不启用则自动登录将灰掉 

        public static void SetSavePwd(string val)
        {
            try
            {
                // All the LOGIN flag setters follow the same pattern: reload, find or create the
                // single LOGIN element, set one attribute, then save. The value is stored exactly
                // as given. GetSavePwd treats only the exact text "True" as enabled, so
                // bool.ToString() round-trips, while "1" or "true" reads back as false.
                XmlElement docElement = m_docElement();
                // A plain element name selects only direct children of the root, so a LOGIN
                // element nested deeper is not found and a new one is added.
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {

                    // Created under the root when missing. On a fresh file, the first flag write
                    // therefore produces Item containing one LOGIN element with that attribute.
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }

                item.SetAttribute("SAVE_PWD_ENABLE", val);

                // Writes the whole document to disk; otherwise the change is lost at the next
                // reload in m_docElement.
                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存密码设置出错:" + ex.Message, "");
            }
        }
        //自动登录
        //传入1则启用自动登录传入0则：关闭自动登录 
        public static void SetAutoLogin(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // As with SetSavePwd, only the text "True" reads back as enabled in GetAutoLogin;
                // the value 1 mentioned above would read back as false.
                item.SetAttribute("AUTO_LOGIN_ENABLE", val);
                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存自动登录设置出错:" + ex.Message, "");
            }
        }
        //登录服务器
        public static void SetServer(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();

                //服务器值集
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }

                #region ----最近登录的服务器显示在最上面----
                // Moves an existing host entry to the end of LOGIN's children. The deep clone
                // keeps its user list and recent contacts, the original is removed, and the clone
                // is re-appended below. GetServer lists hosts in document order, so the latest
                // host comes last: hosts a, b, c followed by SetServer("a") give b, c, a.
                XmlElement mservice = null;
                foreach (XmlElement service in item.ChildNodes)
                {
                    // Host matching is exact and case-sensitive, unlike the user-name matching
                    // elsewhere in this class.
                    if (service.GetAttribute("host") == val)
                    {
                        mservice = (XmlElement)service.Clone();
                        item.RemoveChild(service);
                        // Leaving the loop right after RemoveChild avoids enumerating a child list
                        // that has just changed. Only the first matching host is moved.
                        break;
                    }
                }
                #endregion ------

                if (mservice != null)
                {
                    item.AppendChild(mservice);
                }
                else
                {
                    // A new host starts with no user element; SetUser creates one on first use.
                    XmlElement m_item = m_xml_doc.CreateElement("SERVICE");
                    m_item.SetAttribute("host", val);    //添加个属性
                    item.AppendChild(m_item);

                }
                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存登录设置出错:" + ex.Message, "");

            }
        }
        //端口
        public static void SetPort(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // Lower-case port on LOGIN, a different attribute from the PORT on SERVER that
                // GetTcpIpPort reads.
                item.SetAttribute("port", val);
                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存端口出错:" + ex.Message, "");
            }
        }
        //用户
        //服务器最近登录的用户也是得放前面
        public static void SetUser(string server, string val, string pwd)
        {
            try
            {
                // An empty host returns silently, without reporting or saving.
                if (string.IsNullOrEmpty(server))
                {
                    return;
                }
                XmlElement docElement = m_docElement();
                //服务器值集
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN//SERVICE[@host='" + server + "']");
                // The server must already have a SERVICE entry written by SetServer; otherwise
                // nothing is saved. LOGIN//SERVICE matches SERVICE elements at any depth under
                // LOGIN, and the first match in document order is used.
                if (item == null)
                {
                    return;
                }

                //用户节点及移动处理
                XmlElement u_item = (XmlElement)item.SelectSingleNode("user");
                if (u_item == null)//逗虫该服务器没有用户则给它建一个
                {
                    u_item = m_xml_doc.CreateElement("user");
                    item.AppendChild(u_item);
                }

                #region -----用户随行最近登录的放前面---
                XmlElement user = null;
                // Names are compared after ToLower, so "Alice" and "alice" count as the same user.
                // The first match is cloned and removed, and the break stops enumeration of the
                // changed list.
                foreach (XmlElement t_item in u_item.ChildNodes)
                {
                    if (t_item.GetAttribute("name").ToLower() == val.ToLower())
                    {
                        user = (XmlElement)t_item.Clone();
                        u_item.RemoveChild(t_item);
                        break;
                    }//endif
                }
                #endregion ----

                // An existing user keeps its children, such as RECENT, through the deep clone,
                // gets the new pwd and is re-appended last, so GetUser lists the latest login
                // last. Its stored name keeps its original spelling even if val differs in case.
                if (user != null)
                {

                    user.SetAttribute("pwd", pwd);
                    u_item.AppendChild(user);
                }
                else
                {
                    // New users are stored as row elements inside the user container, which
                    // GetUser, GetPwd, SetRecent and GetRecent read back.
                    XmlElement m_item = m_xml_doc.CreateElement("row");
                    m_item.SetAttribute("name", val);    //添加用户名
                    m_item.SetAttribute("pwd", pwd);    //添加加密密码
                    u_item.AppendChild(m_item);   //添加到当前节点
                }
                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存用户设置出错:" + ex.Message, "");
            }
        }
        //启动时自动运行
        //传入1则开机自动运行与系统服务风格一样－－１挂服时一起挂
        //0则是不运行.注意：如果客户端被卸载了此项也必须写入false.以保证不会出现软件崩溃或杀不死的现象 
        public static void SetAutoStart(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // GetAutoStart reads this back as true only for the exact text "True", as with the
                // other flags.
                item.SetAttribute("AUTO_START_ENABLE", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存启动时自动运行设置出错:" + ex.Message, "");
            }


        }

        //登陆后自动显示部门在列表中 
        public static void SetShowDept(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // GetShowDept reads this back as true only for the exact text "True".
                item.SetAttribute("AUTO_SHOW_DEPT_ENABLE", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "自动显示部门在列表中出错:" + ex.Message, "");
            }
        }

        //是否接收离线消息" 
        public static void SetMsg2Local(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {

                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // GetMsg2Local reads this back as true only for the exact text "True".
                item.SetAttribute("MSG2LOCAL", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "\"是否接收离线消息\" 出错:" + ex.Message, "");
            }
        }
        //按Enter键发送消息，传0则按Ctrl+Enter发送消息，传1则按Enter发送消息 
        public static void SetEnter(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // GetEnter returns true only for "True", so the 0 and 1 values described above
                // both read back as false.
                item.SetAttribute("ENTER", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "设置按Enter发送消息出错:" + ex.Message, "");
            }
        }
        //显示离线用户 
        public static void SetShowOffline(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // GetShowOffline reads this back as true only for the exact text "True".
                item.SetAttribute("SHOW_OFFLINE", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "\"显示离线用户\" 出错:" + ex.Message, "");
            }
        }
        //新闻
        public static void SetNewsUrl(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LOGIN");
                    docElement.AppendChild(item);
                }
                // Stored as an attribute on LOGIN next to the flags. GetNewsUrl returns it
                // unchanged, or "" when it is unset.
                item.SetAttribute("NEWS_URL", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "\"设置新闻地址\" 出错:" + ex.Message, "");
            }
        }
        //登录图片
        public static void SetLoginImage(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                // LoginImage is a separate child of the root, not part of LOGIN, and keeps its
                // value in attribute v.
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LoginImage");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("LoginImage");
                    docElement.AppendChild(item);
                }
                item.SetAttribute("v", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "Error in SetLoginImage:" + ex.Message, "");
            }
        }
        /// <summary>
        /// Returns "" when the element is missing, when v is absent, or on any failure, including a
        /// null root from m_docElement.
        /// </summary>
        public static string GetLoginImage()
        {
            try
            {
                XmlElement item = (XmlElement)m_docElement().SelectSingleNode("LoginImage");
                return item == null ? "" : item.GetAttribute("v");
            }
            catch (Exception)
            {
                return "";
            }
        }
        //TCPIP端口
        public static void SetTcpIpPort(string val)
        {
            try
            {
                XmlElement docElement = m_docElement();
                // The port is kept on a SERVER element under the root, separate from the port
                // attribute that SetPort writes on LOGIN.
                XmlElement item = (XmlElement)docElement.SelectSingleNode("SERVER");
                if (item == null)
                {
                    item = m_xml_doc.CreateElement("SERVER");
                    docElement.AppendChild(item);
                }
                item.SetAttribute("PORT", val);

                m_xml_doc.Save(xml_file_path);
            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存TcpIp端口出错:" + ex.Message, "");
            }
        }
        //最近联系的人员
        public static void SetRecent(string server, string user, string val)
        {
            try
            {
                // Both host and user name are required; empty values return without reporting or
                // saving.
                if (string.IsNullOrEmpty(server) || string.IsNullOrEmpty(user))
                {
                    return;
                }
                XmlElement docElement = m_docElement();
                //服务器值集
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN//SERVICE[@host='" + server + "']/user");
                // Requires that SetUser has already created the user container for this host.
                if (item == null)
                {
                    return;
                }

                //用户节点及移动处理
                XmlElement u_item = null;
                // There is no break here, so if several rows match case-insensitively, the last
                // one is used; GetRecent picks its row the same way.
                foreach (XmlElement t_item in item.ChildNodes)
                {
                    if (t_item.GetAttribute("name").ToLower() == user.ToLower())
                    {
                        u_item = t_item;

                    }//endif
                }//endforeach
                if (u_item == null)
                {
                    return;
                }
                XmlElement st_item = (XmlElement)u_item.SelectSingleNode("RECENT");
                if (st_item == null)//逗虫该节点为空的建一个
                {
                    st_item = m_xml_doc.CreateElement("RECENT");
                    u_item.AppendChild(st_item);
                }
                //判断是否存在先
                if (u_item.SelectSingleNode("RECENT/U[@sysid='" + val + "']") != null)
                {
                    // Returns before Save when the sysid is already listed, so each contact
                    // appears once and keeps its first position instead of moving to the end.
                    return;
                }

                //建设新节点
                XmlElement m_item = m_xml_doc.CreateElement("U");
                // New contacts are only appended, so GetRecent returns them oldest first.
                m_item.SetAttribute("sysid", val);
                st_item.AppendChild(m_item);   //添加到当前节点
                m_xml_doc.Save(xml_file_path);

            }
            catch (Exception ex)
            {
                ErrorControl.EchoError(null, -1, "保存用户设置出错:" + ex.Message, "");
            }
        }

        #region -----读取信息------
        //读取历史登录服务器 
        public static List<string> GetServer()
        {
            // Returns an empty list, never null, when LOGIN is missing or on any failure; the
            // empty catch hides errors from callers.
            List<string> ns = new List<string>();
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return ns;
                }
                //获得个ＬＩＳＴ
                XmlNodeList _m_item = item.SelectNodes("SERVICE");
                // Lists only direct SERVICE children of LOGIN, in document order, where SetServer
                // keeps the latest host last. A SERVICE without a host attribute adds an empty
                // string.
                foreach (XmlNode t_item in _m_item)
                {
                    ns.Add(((XmlElement)t_item).GetAttribute("host"));
                }
            }
            catch (Exception ex)
            {
            }
            return ns;
        }
        //读取指定服务器的历史登录用户 
        public static List<string> GetUser(string server)
        {
            List<string> ns = new List<string>();
            try
            {
                XmlElement docElement = m_docElement();
                //服务器值集
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN//SERVICE[@host='" + server + "']/user");
                if (item == null)
                {
                    return ns;
                }
                //获得个ＬＩＳＴ
                XmlNodeList _m_item = item.SelectNodes("row");
                // Entries come from the row children of the user container, with the most recent
                // login last because of the reordering in SetUser.
                foreach (XmlNode t_item in _m_item)
                {
                    ns.Add(((XmlElement)t_item).GetAttribute("name"));
                }
            }
            catch (Exception ex)
            {
            }
            return ns;
        }
        //读取保存的密码
        public static string GetPwd(string server, string user)
        {
            // Returns the stored pwd text as SetUser wrote it, or "" for an unknown host or user,
            // or on failure.
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN//SERVICE[@host='" + server + "']/user");
                if (item == null)
                {
                    return "";
                }
                // An empty container returns "" early; the loop below would give the same result.
                if (item.ChildNodes.Count == 0)
                {
                    return "";
                }
                // Matches names case-insensitively; unlike SetRecent and GetRecent, the first
                // matching row wins.
                foreach (XmlElement t_item in item.ChildNodes)
                {
                    if (t_item.GetAttribute("name").ToLower() == user.ToLower())
                    {
                        return t_item.GetAttribute("pwd");
                    }
                }
                return "";
            }
            catch (Exception ex)
            {
                return "";
            }
        }
        //获得保存密码值.true则启用密码传入false则：关闭密码如果密码不启用则自动登录将灰掉 
        public static bool GetSavePwd()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return false;
                }
                // The comparison is exact and case-sensitive: "True" enables, while "true", "1" or
                // a missing attribute (GetAttribute gives "") all give false.
                return (item.GetAttribute("SAVE_PWD_ENABLE") == "True");
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        //获得自动登录值
        //传入1则启用自动登录传入0则：关闭自动登录 
        public static bool GetAutoLogin()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return false;
                }
                // Same rule as GetSavePwd: only the exact text "True" is true.
                return (item.GetAttribute("AUTO_LOGIN_ENABLE") == "True");
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        //获得自动运行
        //传入1则开机自动运行与系统服务风格一样－－１挂服时一起挂
        //0则是不运行.注意：如果客户端被卸载了此项也必须写入false.以保证不会出现软件崩溃或杀不死的现象 
        public static bool GetAutoStart()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return false;
                }
                return (item.GetAttribute("AUTO_START_ENABLE") == "True");
            }
            catch (Exception)
            {
                return false;
            }
        }
        //登陆后自动显示部门在列表中 
        public static bool GetShowDept()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return false;
                }
                return item.GetAttribute("AUTO_SHOW_DEPT_ENABLE") == "True";

            }
            catch (Exception ex)
            {
                return false;
            }
        }
        //是否接收离线消息" 
        public static bool GetMsg2Local()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return false;
                }
                return item.GetAttribute("MSG2LOCAL") == "True";
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        //按Enter键发送消息，传0则按Ctrl+Enter发送消息，传1则按Enter发送消息 
        public static bool GetEnter()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return false;
                }
                // Only "True" gives true, so a stored 1 or 0 both read as false here.
                return item.GetAttribute("ENTER") == "True";
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        //显示离线用户 
        public static bool GetShowOffline()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return false;
                }
                return (item.GetAttribute("SHOW_OFFLINE") == "True");
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        //新闻
        public static string GetNewsUrl()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN");
                if (item == null)
                {
                    return "";
                }
                // A missing NEWS_URL attribute gives "", the same result as a missing LOGIN.
                return item.GetAttribute("NEWS_URL");
            }
            catch (Exception ex)
            {
                return "";
            }
        }
        //TCPIP端口
        public static string GetTcpIpPort()
        {
            try
            {
                XmlElement docElement = m_docElement();
                XmlElement item = (XmlElement)docElement.SelectSingleNode("SERVER");
                if (item == null)
                {
                    // The default 9600 applies only when SERVER is absent or loading fails. A
                    // SERVER element without PORT returns "" instead, so callers that parse this
                    // as a number must handle empty text.
                    return "9600";
                }
                return item.GetAttribute("PORT");
            }
            catch (Exception ex)
            {
                return "9600";
            }
        }
        //最近联系的人员
        public static List<string> GetRecent(string server, string user)
        {
            // Returns an empty list for a missing host, user or RECENT element, or on any error.
            List<string> ns = new List<string>();
            try
            {
                XmlElement docElement = m_docElement();
                //服务器值集
                XmlElement item = (XmlElement)docElement.SelectSingleNode("LOGIN//SERVICE[@host='" + server + "']/user");
                if (item == null)
                {
                    return ns;
                }
                //用户节点
                XmlElement u_item = null;
                // Like SetRecent, this has no break, so the last row whose name matches
                // case-insensitively is used.
                foreach (XmlElement t_item in item.ChildNodes)
                {
                    if (t_item.GetAttribute("name").ToLower() == user.ToLower())
                    {
                        u_item = t_item;

                    }//endif
                }//endforeach
                if (u_item == null)
                {
                    return ns;
                }
                XmlElement st_item = (XmlElement)u_item.SelectSingleNode("RECENT");
                if (st_item == null)
                {
                    return ns;
                }
                //获得个ＬＩＳＴ
                XmlNodeList _m_item = st_item.SelectNodes("U");
                // sysid values come back in insertion order, because SetRecent only appends and
                // never reorders.
                foreach (XmlNode t_item in _m_item)
                {
                    ns.Add(((XmlElement)t_item).GetAttribute("sysid"));
                }
            }
            catch (Exception ex)
            {
            }
            return ns;
        }
        #endregion
    }
}
