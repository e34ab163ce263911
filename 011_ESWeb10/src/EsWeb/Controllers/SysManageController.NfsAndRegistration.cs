/*
 * Serves the administration endpoints for network file storage folders, their servers and access
 * lists, for moving pictures and links between the database and that storage, and for user
 * registration review, login security rules and a cloud credential pair. Most actions follow the
 * same pattern: connect a repository with the current connection state, read or change records,
 * and hand any repository failure to EchoError. Calls that reach the remote storage log in to the
 * NFS command channel as "system" with the password returned by cESM.GetSysPwd before running Dir,
 * Mk, ListDisk or RenameFolder. Plain-text Windows passwords from requests are passed through
 * cNFSServer.EncrpytWinUserPwd before they are stored or sent on. Saving a folder first checks the
 * path, saves the server record, then copies the server's fields onto the folder.
 */
using CLDBCommon;
using ClESNfs;
using ESCore3;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Configuration;
using System.Text;
using System.IO;
using System.Xml;
using System.DirectoryServices;

namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        /// <summary>
        /// 获取腾讯云配置
        /// </summary>
        /// <returns></returns>
        public ApiResult GetAI()
        {
            // Reads the single ESHome record, whose TencentCloudId and TencentCloudKey fields are
            // returned as SecretId and SecretKey.
            var es = new ESHomeRepo();
            es.Connect(thisConn.m_stateForEsCore3, "", "");
            ESHome eh = es.GetOne();
            if (eh == null)
            {
                EchoError(es);
            }
            return Api(new
            {
                SecretId = eh.TencentCloudId,
                SecretKey = eh.TencentCloudKey
            });
        }

        /// <summary>
        /// 保存腾讯云配置
        /// </summary>
        /// <returns></returns>
        public ApiResult SaveAI()
        {
            var es = new ESHomeRepo();
            es.Connect(thisConn.m_stateForEsCore3, "", "");
            // SaveAI returns error code -1 with "number:description" itself when the record is
            // missing, rather than going through EchoError as GetAI does.
            ESHome eh = es.GetOne();
            if (eh == null)
            {
                return Api(-1, es.ErrNumber + ":" + es.ErrDescription);
            }
            // Both values are overwritten from the request as they arrive, so a field missing from
            // the request replaces the stored value with null.
            eh.TencentCloudId = Request["SecretId"];
            eh.TencentCloudKey = Request["SecretKey"];
            if (!es.Save(eh))
            {
                EchoError(es);
            }
            return Api(eh);
        }

        [AuthAttribute("Admin,NfsAdmin,DeptNfsAdmin", Clear = true)]//ESSys管理员和Nfs管理员都可访问
        public ApiResult GetNfsList()
        {
            // GetAll(null) loads every folder; the visibility filter below then decides per folder
            // what the current user sees.
            var repo_folder = new NFSFolderRepo();
            repo_folder.Connect(thisConn.m_stateForEsCore3, "", "");
            var folders = repo_folder.GetAll(null);
            var names = new List<string>();
            // The user's own folder list arrives as XML; each "folder" element's name attribute
            // makes that folder visible regardless of role or ACL.
            string userfolder = repo_folder.GetUserFolder(st.loginInfo.userId);
            if (!string.IsNullOrEmpty(userfolder))
            {
                var xmldoc = new XmlDocument();
                // With no XmlResolver set, the document cannot pull in external DTDs or entities
                // while parsing.
                xmldoc.XmlResolver = null;
                xmldoc.LoadXml(userfolder);
                var folders2 = xmldoc.SelectNodes("//folder");
                foreach (XmlElement folder in folders2)
                {
                    names.Add(folder.GetAttribute("name"));
                }
            }
            // A folder passes on the first rule that matches: listed in the user's XML, or admin
            // and ACL empty, or NFS admin without a matching department entry, or department NFS
            // admin (not full admin) without a matching user or department entry.
            var folders_ret = folders.Where(x =>
            {
                if (names.Contains(x.FolderName))
                    return true;
                // A null Acl is treated like an ACL with zero entries, so the later role checks
                // never dereference it when aciCount is 0.
                int aciCount = 0;
                if (x.Acl != null)
                {
                    aciCount = x.Acl.Aci.Count;
                }
                if (st.loginInfo.isAdmin && aciCount <= 0)
                {
                    return true;
                }
                // Example: an NFS admin whose chargeDeptName is "Sales" sees a folder with no ACL
                // entries, and one whose entries name only other departments, but not one with an
                // ESDept entry for "Sales".
                if (st.loginInfo.isNfsAdmin && !(aciCount > 0 && x.Acl.Aci.Exists(o => o.ClassName == "ESDept" && (o.ObjectName == st.loginInfo.chargeDeptName))))
                {
                    return true;
                }
                // Because && binds tighter than ||, this matches either an ESUser entry named
                // chargeUserName or an ESDept entry named deptName; either one hides the folder
                // from this rule.
                if (!st.loginInfo.isAdmin && st.loginInfo.isDeptNfsAdmin && !(aciCount > 0 && x.Acl.Aci.Exists(o => o.ClassName == "ESUser" && (o.ObjectName == st.loginInfo.chargeUserName) || o.ClassName == "ESDept" && (o.ObjectName == st.loginInfo.deptName))))
                {
                    return true;
                }
                return false;
            }).Select(delegate (cNFSFolder q)
            {
                // IsMerge is true only when an Acl exists with a nonzero JoinMode. HasFolderRight
                // additionally requires that the user holds one of the three admin roles or that
                // the ACL has at least one entry.
                return new { q.FolderId, q.FolderName, q.ServerId, q.UseFor, IsDftAtt = q.DftAttSpace, q.ServerName, q.Ip, q.Path, IsMerge = !(q.Acl == null || q.Acl.JoinMode == 0), q.Acl?.JoinMode, HasFolderRight = !(q.Acl == null || q.Acl.JoinMode == 0 || (!st.loginInfo.isAdmin && !st.loginInfo.isNfsAdmin && !st.loginInfo.isDeptNfsAdmin && q.Acl.AciCount == 0)) };
            });
            var es_home = new ESHomeRepo();
            es_home.Connect(thisConn.m_stateForEsCore3, "", "");
            // The home record's NFSEnable and SaveFileInNFS flags travel with the list so the
            // caller knows whether storage is switched on.
            var home = es_home.GetOne(true);
            return Api(new { folders = folders_ret, home.NFSEnable, home.SaveFileInNFS });

        }

        [AuthAttribute("Admin,NfsAdmin", Clear = true)]
        public ApiResult GetNfs()
        {
            int folderId = ConvertHelper.ToInt32(Request["folderId"]);
            int serverId = ConvertHelper.ToInt32(Request["serverId"]);
            string path = Request["path"];

            NFSFolderRepo repo = new NFSFolderRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");

            // The folder is looked up by id, server id and path together; a null result is
            // returned to the caller unchanged.
            cNFSFolder folder = repo.GetOne(folderId, serverId, path);
            if (folder != null && folder.UseFor == 0)
            {
                // The ACL is only loaded for folders whose UseFor is 0; other folders come back
                // without it.
                repo.GetAcl(path, serverId, folder.FolderName, st.loginInfo.userId, ref folder);
            }
            return Api(folder);
        }

        /// <summary>
        /// Returns true when the path already exists on the remote server or was created there;
        /// otherwise fills errMsg and returns false.
        /// </summary>
        private bool CheckPathExist(string ip, int port, string user, string pwd, string path, ref string errMsg)
        {
            NFS_Cmd cmd = new NFS_Cmd();
            string server = thisConn.m_stateForEsCore3.server;
            cESM es_esm = new cESM();
            es_esm.Connect(thisConn.m_stateForEsCore3, "", "");
            // The command channel logs in to the application server as "system" with the system
            // password before acting on the remote host.
            cmd.LogIn(server, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", es_esm.GetSysPwd());
            string result = cmd.Dir(ip, port, user, pwd, path);
            // A "no such file or directory" error, compared case-insensitively, is not a failure
            // here; it falls through so the path can be created below. Any other error ends the
            // check with that error text.
            if (cmd.ErrNumber != 0 && !cmd.ErrDesc.ToLower().Contains("no such file or directory"))
            {
                errMsg = cmd.ErrDesc;
                return false;
            }
            // An empty listing leads to Mk with true as its last argument; only a failing Mk
            // yields the R84151 message. A non-empty listing skips creation.
            if (string.IsNullOrWhiteSpace(result) && !cmd.Mk(ip, port, user, pwd, path, true))
            {
                errMsg = mRm.GetString("R84151");
                return false;
            }
            return true;
        }

        [AuthAttribute("Admin,NfsAdmin", Clear = true)]
        public ApiResult SaveNfs()
        {
            int folderId = ConvertHelper.ToInt32(Request["folderId"]);
            string serverName = Request["serverName"];

            NFSServerRepo repoServer = new NFSServerRepo();
            repoServer.Connect(thisConn.m_stateForEsCore3, "", "");
            // The server is found by name; an unknown name starts a new server record, whose blank
            // Ip forces the path checks below.
            cNFSServer server = repoServer.GetOne(serverName);
            if (server == null)
            {
                server = new cNFSServer();
            }

            NFSFolderRepo repo = new NFSFolderRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            // A folderId of zero or less means a new folder; otherwise the stored folder is loaded
            // and edited.
            cNFSFolder folder = folderId <= 0 ? new cNFSFolder() : repo.GetOne(folderId);

            string path = Request["Path"];
            string ip = Request["Ip"];
            int port = ConvertHelper.ToInt32(Request["Port"]);
            string winUser = Request["WinUser"];
            // The request carries the password in plain text; it is encrypted here and that
            // encrypted form is both checked against the remote host and stored.
            string winUserPwd = new cNFSServer().EncrpytWinUserPwd(Request["winUserPwdDecrypted"]);
            // Example: editing a folder with the same ip and path skips both remote checks;
            // changing either one, or a server with no stored Ip, runs them.
            if (string.IsNullOrWhiteSpace(server.Ip) || ip != server.Ip || path != folder.Path)
            { //如果ip和文件夹地址更改了至少有一个，则做以下检查
                // CheckNFSFolderPathCross failing with ErrNumber 0 gets the R84150 message; a
                // failure with a repository error number reports that error's description.
                if (!repo.CheckNFSFolderPathCross(ip, path))
                {
                    return Api(-1, repo.ErrNumber == 0 ? mRm.GetString("R84150") : repo.ErrDescription);
                }
                string errMsg = "";
                if (!CheckPathExist(ip, port, winUser, winUserPwd, path, ref errMsg))
                {
                    return Api(-1, errMsg);
                }
            }

            server.ServerName = serverName;
            server.Ip = ip;
            server.Port = port;
            server.WinUser = winUser;
            server.WinUserPwd = winUserPwd;

            string folderName = Request["folderName"];
            // Uniqueness is only checked for values that changed, so resaving a folder under its
            // current name or path does not collide with itself. The last argument selects name
            // (true) or path (false).
            if (folder.FolderName != folderName && !repo.CheckUnique(folderName, server.ServerId, true))
            {
                EchoError(repo);
            }
            if (folder.Path != path && !repo.CheckUnique(path, server.ServerId, false))
            {
                EchoError(repo);
            }
            // The server is saved before the folder so the folder copies the server's fields,
            // including ServerId, as they stand after that save.
            if (!repoServer.Save(server))
            {
                EchoError(repoServer);
            }

            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            folder.ServerId = server.ServerId;
            folder.ServerName = server.ServerName;
            folder.Ip = server.Ip;
            folder.Port = server.Port;
            folder.WinUser = server.WinUser;
            folder.WinUserPwd = server.WinUserPwd;
            folder.FolderName = folderName;
            folder.Path = path;
            folder.DftAttSpace = ConvertHelper.ToBoolean(Request["DftAttSpace"]);
            folder.AppId = thisConn.m_stateForEsCore3.loginInfo.appId;
            folder.UseFor = ConvertHelper.ToInt32(Request["UseFor"]);
            // Folders saved here are always marked IsHostDir, and AppId is taken from the login of
            // the current connection.
            folder.IsHostDir = true;
            if (!repo.Save(folder))
            {
                EchoError(repo);
            }
            return Api();
        }

        [AuthAttribute("Admin,NfsAdmin", Clear = true)]
        public ApiResult DelNfs()
        {
            int id = ConvertHelper.ToInt32(Request["id"]);
            NFSFolderRepo repo = new NFSFolderRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (!repo.Delete(id))
            {
                EchoError(repo);
            }
            return Api();
        }
        /// <summary>
        /// 获取NFS访问控制权限设置
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin,DeptNfsAdmin", Clear = true)]//ESSys管理员,NFS管理员和NFS单位管理员都可访问,这里允许普通用户访问其对应的默认的NFS文件夹访问控制信息
        public ApiResult GetNfsAcls(int serverId, string path, string folderName)
        {
            NFSFolderRepo repo = new NFSFolderRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            // aci is the current user's own entry for the named folder, returned alongside the
            // folder's full ACL.
            var aci = repo.GetUserFolderAci(st.loginInfo.userId, folderName);
            cNFSFolder nfsFolder = new cNFSFolder();
            // GetAcl is called with an empty folder name and user 0, and fills nfsFolder by
            // reference; a null folder yields folderId 0 in the result.
            var acl = repo.GetAcl(path, serverId, "", 0, ref nfsFolder);
            int deptId = 0;
            string deptName = null;
            var userIds = new List<int>();
            var deptIds = new List<int>();
            // Only a department NFS admin without Admin or NfsAdmin gets department details; for
            // others deptId stays 0, deptName null and both id lists empty.
            if (!st.loginInfo.isAdmin && !st.loginInfo.isNfsAdmin && st.loginInfo.isDeptNfsAdmin)
            {
                var es_user = new ESUserRepo();
                es_user.Connect(st);
                ESUser user = es_user.GetOne(st.loginInfo.userId);
                deptId = user.DeptId;
                deptName = user.DeptName;

                // Users of the department are collected only when the ACL has an ESDept entry
                // named after the user's department; then ACL ESUser entries whose Id belongs to a
                // department member are listed.
                if (acl.Count > 0 && acl.Exists(o => o.ClassName == "ESDept" && (o.ObjectName == user.DeptName)))
                {
                    var users = es_user.GetList("", 0, -1, deptId.ToString());
                    userIds.AddRange(from q in acl where q.ClassName == "ESUser" && (users.Any(o => o.Id == q.Id)) select q.Id);
                }
                var es_dept = new ESDeptRepo();
                es_dept.Connect(st);
                // deptIds come from the department list queried with the user's own DeptId.
                deptIds.AddRange(from d in es_dept.GetList(-1, user.DeptId.ToString()) select d.DeptId);
            }
            return Api(new { acl, aci, current = new { deptId, deptName, deptIds, userIds }, folderId = nfsFolder == null ? 0 : nfsFolder.FolderId });
        }
        /// <summary>
        /// 保存NFS访问控制权限设置
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin,DeptNfsAdmin", Clear = true)]//ESSys管理员,NFS管理员和NFS单位管理员都可访问,这里允许普通用户访问其对应的默认的NFS文件夹访问控制信息
        public ApiResult SaveNfsAcls()
        {
            int folderId = ConvertHelper.ToInt32(Request["folderId"]);
            NFSFolderRepo repo = new NFSFolderRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            cNFSFolderAcl acls = ConvertHelper.ToJsonObj<cNFSFolderAcl>(Request["postAcls"]);
            cNFSFolder folder = ConvertHelper.ToJsonObj<cNFSFolder>(Request["folder"]);
            // With a positive folderId the stored folder replaces the one posted as JSON;
            // otherwise the posted folder is used as is.
            if (folderId > 0)
            {
                folder = repo.GetOne(folderId);
                if (folder == null)
                {
                    EchoError(repo);
                }
            }
            // Whichever folder is used gets the caller's AppId and the posted ACL before SetAcl
            // writes it.
            folder.AppId = st.loginInfo.appId;
            folder.Acl = acls;
            if (!repo.SetAcl(folder))
            {
                EchoError(repo);
            }
            return Api();
        }

        [AuthAttribute("Admin,NfsAdmin", Clear = true)]
        public ApiResult UpdateNFSPwd()
        {
            string winUserPwd = Request["winUserPwd"];
            var server = new cNFSServer();
            NFSServerRepo repo = new NFSServerRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Only the encrypted form of the new password is passed to UpdatePwd.
            if (!repo.UpdatePwd(server.EncrpytWinUserPwd(winUserPwd)))
            {
                EchoError(repo);
            }
            return Api();
        }

        /// <summary>
        /// 获取图片和/或链接记录列表
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin", Clear = true)]//ESSys管理员,NFS管理员
        public ApiResult GetNfsTmps()
        {
            cTmpRepo repo = new cTmpRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Returns the templates that have pictures or links.
            cTmps tmps = repo.GetAll_ExistPicOrLink();
            return Api(tmps);
        }

        private bool ExistSystemNFSFolder()
        {
            NFSFolderRepo repo = new NFSFolderRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            cNFSFolders folders = repo.GetAll(null);
            // True when at least one folder has a non-blank name; unnamed folders are ignored.
            return folders.Count(p => !String.IsNullOrWhiteSpace(p.FolderName)) > 0;
        }

        /// <summary>
        /// 保存图片和/或链接记录
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin", Clear = true)]//ESSys管理员,NFS管理员
        public ApiResult SavePicOrLink()
        {
            // inNFS 1 moves pictures and links into the storage folders; any other value moves
            // them back into the database.
            int inNFS = ConvertHelper.ToInt32(Request["inNFS"]);
            cTmps tmps = ConvertHelper.ToJsonObj<cTmps>(Request["Tmps"]);

            ESHomeRepo repo_esHome = new ESHomeRepo();
            repo_esHome.Connect(thisConn.m_stateForEsCore3, "", "");
            ESHome home = repo_esHome.GetOne();
            // With storage disabled, or files not kept in storage, while a named folder exists,
            // the home record is handed to EchoError before any move.
            if ((!home.NFSEnable || !home.SaveFileInNFS) && ExistSystemNFSFolder())
            {
                EchoError(home);
            }

            int ok = 0;
            int fail = 0;
            string rcIds = "";
            string failRcNames = "", failps = "";

            cESM esm = new cESM();
            esm.Connect(thisConn.m_stateForEsCore3, "", "");
            foreach (var tmp in tmps)
            {
                // rcIds is cleared per template because the lookups below append to it by
                // reference.
                rcIds = "";
                if (inNFS == 1)
                {
                    if (!esm.GetRcIdsExsitsLinkAndPic(tmp.RtId, ref rcIds))
                    {
                        EchoError(esm);
                    }
                }
                else
                {
                    if (!esm.GetRcIdsExsitsLinkAndPicInNFS(tmp.RtId, ref rcIds))
                    {
                        EchoError(esm);
                    }
                }
                // A template with no records to move counts as a success without any save call.
                if (string.IsNullOrWhiteSpace(rcIds))
                {
                    ok++;
                    continue;
                }
                bool itemOk = true;
                // Each comma-separated record id is moved on its own, so one failure does not stop
                // the rest of that template.
                foreach (string rcid in rcIds.Split(','))
                {
                    bool subOk;
                    if (inNFS == 1)
                    {
                        subOk = esm.SavePicOrLinkToNFS(tmp.RtId, rcid);
                    }
                    else
                    {
                        subOk = esm.SavePicOrLinkToDB(tmp.RtId, rcid);
                    }

                    if (!subOk)
                    {
                        // A failed record id is added to failps, and its template is counted once
                        // in fail no matter how many of its records failed.
                        Pubfunc.f_appItemToList(rcid, ref failps);
                        itemOk = false;
                    }
                }
                if (!itemOk)
                {
                    failRcNames += tmp.RtName + ",";
                    fail++;
                }
                else
                {
                    ok++;
                }
            }
            // Example: three templates where one has records "5,7" and record 7 fails give ok 2
            // and fail 1; the message lists that template's name and the failed record ids.
            if (fail > 0)
            {
                return Api(-1, mRm.GetString("R84148") + ":[" + failRcNames.Trim(',') + "], "
                    + mRm.GetString("R84147") + ":[" + failps + "]");
            }
            return Api();
        }

        /// <summary>
        /// 获取远程NFS操作用户磁盘信息列表
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin", Clear = true)]//ESSys管理员,NFS管理员,NFS单位管理员,这里普通用户只是在界面隐藏NFS管理中使用到的相关事件绑定
        public ApiResult GetRemoteNfsDisk()
        {
            string ip = Request["ip"];
            int port = ConvertHelper.ToInt32(Request["port"]);
            string winUser = Request["winUser"];
            string winUserPwd = Request["winUserPwdDecrypted"];

            var disks = new List<object>();
            NFS_Cmd cmd = new NFS_Cmd();
            string server = thisConn.m_stateForEsCore3.server;
            // A blank server or the loopback address is replaced by this machine's name before
            // login.
            if (String.IsNullOrWhiteSpace(server) || server == "127.0.0.1")
            {
                server = ComputerHelper.GetComputerName();
            }

            cESM es_esm = new cESM();
            es_esm.Connect(thisConn.m_stateForEsCore3, "", "");
            // If login fails no disk is listed and an empty dictDisk is returned.
            if (cmd.LogIn(server, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", es_esm.GetSysPwd()))
            {
                // An empty password is sent as an empty string; only a non-blank one is encrypted
                // first.
                string result = cmd.ListDisk(ip, port, winUser, String.IsNullOrWhiteSpace(winUserPwd) ? "" : new cNFSServer().EncrpytWinUserPwd(winUserPwd));
                if (cmd.ErrNumber != 0)
                {
                    // Error codes 10061 and 10060 share a message formatted with ip and port, 42 a
                    // message with only the port; other codes return the command's own
                    // description.
                    if (cmd.ErrNumber == 10061 || cmd.ErrNumber == 10060)
                    {
                        return Api(-1, String.Format(mRm.GetString("R84194"), ip, port));
                    }
                    else if (cmd.ErrNumber == 42)
                    {
                        return Api(-1, String.Format(mRm.GetString("R84195"), port));
                    }
                    else
                    {
                        return Api(-1, cmd.ErrDesc);
                    }
                }

                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(result);
                XmlElement root = doc.DocumentElement;
                // A document with no root element returns a plain success without dictDisk.
                if (root == null)
                {
                    return Api();
                }
                // Each child of the root element becomes one disk with its path, name and
                // freeSpace attributes copied as strings.
                foreach (XmlElement disk in root.ChildNodes)
                {
                    disks.Add(new { path = disk.GetAttribute("path"), name = disk.GetAttribute("name"), freeSpace = disk.GetAttribute("freeSpace") });
                }
            }
            return Api(new { dictDisk = disks });
        }

        /// <summary>
        /// 获取远程NFS操作用户的文件夹信息包括文件
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin,DeptNfsAdmin", Clear = true)]//ESSys管理员,NFS管理员,NFS单位管理员
        public ApiResult GetRemoteNfsPath(string ip, int port, string winUser, string winUserPwdDecrypted, string path)
        {
            cNFSServer server = new cNFSServer()
            {
                Ip = ip,
                Port = port,
                WinUser = winUser,
                WinUserPwd = ""
            };
            if (!string.IsNullOrEmpty(winUserPwdDecrypted))
            {
                server.WinUserPwd = server.EncrpytWinUserPwd(winUserPwdDecrypted);
            }
            // Unlike the other remote calls, this one uses the shared command object prepared by
            // GetNFSCmd instead of logging in a new NFS_Cmd.
            NFSCmd.GetNFSCmd(st);
            string result = NFSCmd.g_oNFSCmd.Dir(server.Ip, server.Port, server.WinUser, server.WinUserPwd, path);
            // An empty or null listing is treated as an error and reported with the shared
            // command's ErrDesc.
            if (string.IsNullOrEmpty(result))
            {
                return Api(-1, NFSCmd.g_oNFSCmd.ErrDesc);
            }

            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(result);
            // Each child element of the listing's root becomes one entry with its path and name
            // attributes.
            var folders = from folder in doc.DocumentElement.ChildNodes.Cast<XmlElement>()
                          select new
                          {
                              path = folder.GetAttribute("path"),
                              name = folder.GetAttribute("name")
                          };

            return Api(new { listFolder = folders });
        }

        /// <summary>
        /// 创建一个文件夹
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin", Clear = true)]
        public ApiResult CreateRemoteNfsPath()
        {
            string ip = Request["ip"];
            int port = ConvertHelper.ToInt32(Request["port"]);
            string winUser = Request["winUser"];
            string winUserPwd = Request["winUserPwdDecrypted"];
            string path = Request["path"];
            string newPath = Request["newPath"];
            long freeSpace = ConvertHelper.ToLong(Request["freeSpace"]);

            NFS_Cmd nfsCmd = new NFS_Cmd();

            List<object> dictDisk = new List<object>();
            string server = thisConn.m_stateForEsCore3.server;
            if (String.IsNullOrWhiteSpace(server) || server == "127.0.0.1")
            {
                server = ComputerHelper.GetComputerName();
            }
            cESM es_esm = new cESM();
            es_esm.Connect(thisConn.m_stateForEsCore3, "", "");
            if (nfsCmd.LogIn(server, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", es_esm.GetSysPwd()))
            {
                // Mk receives newPath with false as its last argument, where CheckPathExist passes
                // true. If login fails no folder is made and success is still returned.
                if (!nfsCmd.Mk(ip, port, winUser, String.IsNullOrWhiteSpace(winUserPwd) ? "" : new cNFSServer().EncrpytWinUserPwd(winUserPwd), newPath, false))
                {
                    return Api(-1, nfsCmd.ErrDesc);
                }
            }
            return Api();
        }

        /// <summary>
        /// 重命名远程文件夹
        /// </summary>
        /// <returns></returns>
        [AuthAttribute("Admin,NfsAdmin", Clear = true)]
        public ApiResult UpdateRemoteNfsPath()
        {
            string ip = Request["ip"];
            int port = ConvertHelper.ToInt32(Request["port"]);
            string winUser = Request["winUser"];
            string winUserPwd = Request["winUserPwdDecrypted"];
            string path = Request["path"];
            string oldName = Request["oldName"];
            string newName = Request["newName"];
            long freeSpace = ConvertHelper.ToLong(Request["freeSpace"]);

            NFS_Cmd nfsCmd = new NFS_Cmd();

            var dictDisk = new List<object>();
            string server = thisConn.m_stateForEsCore3.server;
            if (String.IsNullOrWhiteSpace(server) || server == "127.0.0.1")
            {
                server = ComputerHelper.GetComputerName();
            }
            cESM es_esm = new cESM();
            es_esm.Connect(thisConn.m_stateForEsCore3, "", "");
            if (nfsCmd.LogIn(server, thisConn.m_stateForEsCore3.port, thisConn.m_stateForEsCore3.getProxyInfo(), "", "system", es_esm.GetSysPwd()))
            {
                // The folder is renamed from oldName to newName. If login fails, nothing is
                // renamed and success is still returned.
                if (!nfsCmd.RenameFolder(ip, port, winUser, String.IsNullOrWhiteSpace(winUserPwd) ? "" : new cNFSServer().EncrpytWinUserPwd(winUserPwd), oldName, newName))
                {
                    return Api(-1, nfsCmd.ErrDesc);
                }
            }
            return Api();
        }

        #region 全局控制

        /// <summary>
        /// 获取用户注册列表
        /// </summary>
        /// <param name="global">工作模式 0-ESSys工作  1-Admin工作</param>
        /// <param name="state">用户审核状态值</param>
        /// <param name="sort">排序字段</param>
        /// <param name="order">排序规则 1-升序 -1降序</param>
        /// <returns></returns>
        public ApiResult GetRegUserList(int global, int state, string sort, int order)
        {
            var repo = new ESUserRepo();
            // global 1 connects to the "ESSystem" database; any other value uses the default one.
            repo.Connect(thisConn.m_stateForEsCore3, global == 1 ? "ESSystem" : "", "");
            // Admins see registrations from all departments (empty filter); other users are
            // limited to their chargeDeptId.
            IESRecordset rs = repo.GetRs_reg((CESEnum_UserRegState)state, thisConn.m_stateForEsCore3.loginInfo.isAdmin ? "" : thisConn.m_stateForEsCore3.loginInfo.chargeDeptId);
            if (rs == null)
            {
                EchoError(repo);
            }
            var dt = Util.ToDataTable(rs);
            var view = dt.DefaultView;
            if (!String.IsNullOrWhiteSpace(sort))
            {
                // Example: sort "UserName" with order 1 gives "UserName ASC"; any other order
                // value sorts descending. A blank sort leaves the row order unchanged.
                view.Sort = sort + " " + (order == 1 ? "ASC" : "DESC");
            }
            dt = view.ToTable();
            return Api(Util.MakeDataPage(dt, 1, 1, 1, new List<string>() { "UserId", "DeptId" }));
        }

        /// <summary>
        /// 传递用户id后台批量审核用户
        /// </summary>
        /// <param name="global">工作模式 0-ESSys工作  1-Admin工作</param>
        /// <param name="userIds">审核的用户ids</param>
        /// <param name="passed">0</param>
        /// <param name="deptId">分配到的单位id</param>
        /// <param name="roleIds">分配到的角色id集合</param>
        /// <param name="rejectReason">拒绝理由</param>
        /// <returns></returns>
        public ApiResult RegAudit(int global, string userIds, bool passed, int deptId = 0, string roleIds = "", string rejectReason = "")
        {
            var repo = new ESUserRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "");
            // Role ids are only passed when approving and the reject reason only when rejecting,
            // so each is sent as empty in the other case.
            if (!repo.RegAudit(userIds, passed, deptId, passed ? roleIds : "", passed ? "" : rejectReason, global))
            {
                EchoError(repo);
            }
            if (passed)
            {
                ESSysSettingRepo esSetRepo = new ESSysSettingRepo();
                esSetRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem");
                cESSysSetting option = esSetRepo.GetOption(false);
                if (option != null)
                {
                    // After an approval, users are synchronised to the other databases only when
                    // the system option ConsolidatedAccount is on; a missing option skips this.
                    if (option.ConsolidatedAccount)
                    {
                        repo.SynchronousUserToOtherdb();
                    }
                }
            }
            return Api();
        }

        /// <summary>
        /// 删除用户审核不通过的记录
        /// </summary>
        /// <param name="global">工作模式 0-ESSys工作  1-Admin工作</param>
        /// <param name="userIds">被删除的用户ids</param>
        /// <returns></returns>
        public ApiResult RegDelUser(int global, string userIds)
        {
            var repo = new ESUserRepo();
            repo.Connect(st);
            // Deletes the users in userIds whose registration was rejected, using the connection
            // state st.
            if (!repo.DelAuditNoPass(userIds))
            {
                EchoError(repo);
            }
            return Api();
        }

        /// <summary>
        /// 用户回收站恢复用户
        /// </summary>
        /// <param name="global">工作模式 0-ESSys工作  1-Admin工作</param>
        /// <param name="userIds">恢复的用户ids</param>
        /// <returns></returns>
        public ApiResult RegRecoveryUser(int global, string userIds)
        {
            var repo = new ESUserRepo();
            repo.Connect(st, "");
            // Restores the users in userIds from the user recycle bin; global is passed through to
            // RollbackRegUser.
            if (!repo.RollbackRegUser(userIds, global))
            {
                EchoError(repo);
            }
            return Api();
        }

        /// <summary>
        /// 获取全局安全规则和登陆控制
        /// </summary>
        /// <param name="global">Global  0-ESSys  1-Admin</param>
        /// <returns></returns>
        public ApiResult GetGlobalSafe(int global = 0)
        {
            var repo = new ESGlobalSafeRepo();
            // Any nonzero global reads the rules from "ESSystem"; 0 uses the default database.
            repo.Connect(thisConn.m_stateForEsCore3, global != 0 ? "ESSystem" : "");
            CESType_LoginRule a = repo.GetLoginRule();
            if (a == null)
            {
                EchoError(repo);
            }

            var esHomeRepo = new ESHomeRepo();
            // The home record is always read from the default database, whatever global is.
            esHomeRepo.Connect(thisConn.m_stateForEsCore3, "");
            var home = esHomeRepo.GetOne();

            // Mixin adds NFSFixedLeastFreeSpace to the login rule; it is null when no home record
            // exists.
            return Api(a.Mixin(new { NFSFixedLeastFreeSpace = (home == null ? (long?)null : home.NFSFixedLeastFreeSpace) }));
        }

        /// <summary>
        /// 保存全局安全规则和登陆控制
        /// </summary>
        /// <param name="global">Global  0-ESSys  1-Admin</param>
        /// <returns></returns>
        public ApiResult SaveGlobalSafe(int global = 0)
        {
            var repo = new ESGlobalSafeRepo();
            repo.Connect(thisConn.m_stateForEsCore3, global != 0 ? "ESSystem" : "");
            // The stored rule is loaded first so that fields not set from the request keep their
            // values.
            CESType_LoginRule a = repo.GetLoginRule();
            if (a == null)
            {
                EchoError(repo);
            }
            a.PwdMinLen = ConvertHelper.ToInt32(Request["PwdMinLen"]);
            a.PwdMaxDay = ConvertHelper.ToInt32(Request["PwdMaxDay"]);
            a.PwdCaseMixed = ConvertHelper.ToBoolean(Request["PwdCaseMixed"]);
            a.PwdNumCharMixed = ConvertHelper.ToBoolean(Request["PwdNumCharMixed"]);
            a.PwdHasSpecialChar = ConvertHelper.ToBoolean(Request["PwdHasSpecialChar"]);
            a.PwdCycle = ConvertHelper.ToInt32(Request["PwdCycle"]);
            a.ChgPwdAtFstLogin = ConvertHelper.ToBoolean(Request["ChgPwdAtFstLogin"]);
            a.ResetPwdBySMS = ConvertHelper.ToBoolean(Request["ResetPwdBySMS"]);
            a.ErrTimesAllowed = ConvertHelper.ToInt32(Request["ErrTimesAllowed"]);
            // An expiring password can only block login when a maximum age is set; PwdMaxDay 0 or
            // less forces this flag off.
            a.PwdExpNotLogin = a.PwdMaxDay <= 0 ? false : ConvertHelper.ToBoolean(Request["PwdExpNotLogin"]);
            // Example: ErrTimesAllowed 0 with SleepMinutes 30 in the request stores SleepMinutes 0
            // and AwakeAutomatically false.
            if (a.ErrTimesAllowed == 0)
            {
                a.AwakeAutomatically = false;
                a.SleepMinutes = 0;
            }
            else
            {
                a.AwakeAutomatically = ConvertHelper.ToBoolean(Request["AwakeAutomatically"]);
                a.SleepMinutes = ConvertHelper.ToInt32(Request["SleepMinutes"]);
            }
            if (!repo.SetLoginRule(a))
            {
                EchoError(repo);
            }

            return Api();
        }

        #endregion

        #region 全局报表角色

        /// <summary>
        /// Loads the logged-in user to pass their Id, DeptId and OrgId to GetAllDesigner.
        /// </summary>
        private ESUsers _GetAllDesigners()
        {
            var repo = new ESUserRepo();
            repo.Connect(st);
            var loginUser = repo.GetOne(UserId);
            return repo.GetAllDesigner(loginUser.Id, loginUser.DeptId, loginUser.OrgId);
        }

        /// <summary>
        /// Loads the logged-in user, then returns GetAll() without using it.
        /// </summary>
        private ESUsers _GetAll()
        {
            var repo = new ESUserRepo();
            repo.Connect(st);
            var loginUser = repo.GetOne(UserId);
            return repo.GetAll();
        }

        #endregion

    }
}
