/*
 * Holds the web-service access settings read from WebServiceConfig.config and answers whether a
 * caller may use the service. The single instance loads the file at startup if it exists, then
 * watches its folder and reloads whenever that file changes, so the flags and user table can be
 * replaced while requests are being checked. Valid first requires the service to be enabled, then,
 * only when authentication is enabled, a matching user and password.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Text;

namespace EsWeb.WebService
{
    public class ServiceConfig
    {
        /// <summary>
        /// Both flags start false, so with no config file every call is refused.
        /// </summary>
        private bool enableValid = false;
        private bool enableService = false;
        public static ServiceConfig Config = new ServiceConfig();//单例
        
        private Dictionary<String, String> wsUsers = null;

        /// <summary>
        /// Example: with the service on and authentication off, any user, even an empty one,
        /// passes; with both on, user name and password must both match exactly, since the
        /// dictionary uses the default case-sensitive comparer.
        /// </summary>
        public bool Valid(string user,string password)
        {
            if (!enableService)
            {
                return false;
            }
            if (!enableValid)
            {
                return true;
            }
            if (string.IsNullOrEmpty(user))
            {
                return false;
            }
            if (wsUsers.ContainsKey(user))
            {
                return wsUsers[user] == password;//要求密码区分大小写！
            }
            return false;
        }

        /// <summary>Valid for a caller over plain HTTP (the master-data syncs MDMUser, MDMDept), who names himself by Basic authentication (user:password).</summary>
        public bool Valid(System.Web.HttpRequestBase request)
        {
            string auth = request.Headers["Authorization"] ?? "";
            // A missing or non-Basic header decodes to an empty string and yields user "" with no
            // password; the split stops at the first colon, so "u:a:b" gives password "a:b". Text
            // that is not Base64 throws FormatException.
            string[] up = Encoding.UTF8.GetString(Convert.FromBase64String(auth.StartsWith("Basic ") ? auth.Substring(6) : "")).Split(new[] { ':' }, 2);
            return Valid(up[0], up.Length > 1 ? up[1] : null);
        }

        private ServiceConfig()
        {
            string privateConfigPath = Util.MapPath("~/WebServiceConfig.config");
            wsUsers = new Dictionary<string, string>();

            if (File.Exists(privateConfigPath))
            {
                LoadConfig(privateConfigPath);
            }
            //监测到config文件变动后，进行重新配置
            FileSystemWatcher watcher = new FileSystemWatcher(Path.GetDirectoryName(privateConfigPath), "*.config");  
            watcher.Changed += new FileSystemEventHandler(w_Changed);
            watcher.EnableRaisingEvents = true;  

        }

        private void LoadConfig(string path)
        {
            // Users from the previous load are dropped first, so each early return below leaves
            // the table empty.
            wsUsers = new Dictionary<string, string>();
            XmlDocument xd_config = new XmlDocument();
            xd_config.Load(path);
            XmlNode xn_config = xd_config.SelectSingleNode("Config");

            if (xn_config != null)
            {
                enableService = Util.GetAttributeInt(xn_config, "enableWebService", 0) == 1;
            }

            if (!enableService)
            {
                return;
            }
            
            XmlNode xn_user = xn_config.SelectSingleNode("Security");
            if (xn_user != null)
            {
                enableValid = Util.GetAttributeInt(xn_user, "enableUserAuthentication", 0) == 1;
            }
            if (!enableValid)
            {
                return;
            }
            // A repeated name keeps the password of its last entry.
            foreach (XmlNode item in xn_user.SelectNodes("Users/User"))
            {
                string name = Util.GetAttribute(item, "name");

                if (!wsUsers.ContainsKey(name))
                {
                    wsUsers.Add(name, Util.GetAttribute(item, "password"));
                }
                else
                {
                    wsUsers[name] = Util.GetAttribute(item, "password");
                }
            }
        }
        /// <summary>
        /// Events for other .config files in the folder are ignored; read errors, such as a file
        /// still in use, and malformed XML leave whatever LoadConfig had set before it failed.
        /// </summary>
        private void w_Changed(object sender, FileSystemEventArgs e)
        {
            if (e.Name == "WebServiceConfig.config")
            {
                try
                {
                    LoadConfig(e.FullPath);
                }
                catch (IOException)
                {
                }
                catch (XmlException)
                {
                }
            }

        }
    }
}
