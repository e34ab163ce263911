/*
 * Exposes a per-user network file system browser over the API: listing server roots, searching,
 * uploading, creating folders, renaming, deleting and downloading. Every action goes through the
 * Nfs property, which builds an NfsHelper from the current user's folder setting on first use and
 * caches it per session. Paths are a server name and a remote path joined by "|", and Rename and
 * Delete accept a trailing ":0" or ":1" flag that is stripped before the call. Helper failures
 * become API errors through JsonError, which reads the helper's last error.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Net;
using System.Text.RegularExpressions;
using System.IO;

using EsWeb.Utility;

namespace EsWeb.Controllers
{
    [Auth()]
    public class NfsController : BaseApiController
    {
        /// <summary>
        /// Holds the helper for the life of this controller instance, so repeated uses within one
        /// action skip both the cache and the database.
        /// </summary>
        private NfsHelper m_oNfs;
        public NfsHelper Nfs
        {
            get
            {
                if (m_oNfs != null)
                    return m_oNfs;
                // The cache key includes the session id, so each login session gets its own
                // helper; it is stored with a lifetime argument of 5.
                string nfsName = "nfswrapper_" + st.loginInfo.sesId;
                m_oNfs = WebCache.Get<NfsHelper>(nfsName);
                if (m_oNfs != null)
                    return m_oNfs;
                m_oNfs = InitNfsFolders();
                WebCache.Set(nfsName, m_oNfs, 5);
                return m_oNfs;
            }
        }
        /// <summary>
        /// 初始化文件系统目录
        /// </summary>
        private NfsHelper InitNfsFolders()
        {
            NFSFolderRepo repoNfs = new NFSFolderRepo();
            repoNfs.Connect(st);
            string sFolder = repoNfs.GetUserFolder(st.loginInfo.userId);
            // A repository error is reported through EchoError before the blank-folder check.
            if (repoNfs.ErrNumber != 0)
                EchoError(repoNfs);
            // A user with no folder configured gets an ApiException with resource message R84053.
            if (string.IsNullOrWhiteSpace(sFolder))
                throw new ApiException(-1, mRm.GetString("R84053"));

            NfsHelper oNfs = new NfsHelper(st);
            // The server list that the other actions walk is built from the user's folder string.
            oNfs.InitServerList(sFolder);
            return oNfs;
        }

        public ApiResult GetServers()
        {
            var res = new List<object>();
            // Each server dictionary must hold every key projected here; the flags tell the client
            // which operations that server allows.
            if (Nfs != null) foreach (var dict in Nfs.ServerList)
                res.Add(new
                {
                    name = dict["name"],
                    creDir = dict["creDir"],
                    delDir = dict["delDir"],
                    renameDir = dict["renameDir"],
                    creFile = dict["creFile"],
                    updFile = dict["updFile"],
                    deleteFile = dict["deleteFile"],
                    downloadFile = dict["downloadFile"],
                    listSub = dict["listSub"]
                });
            return Api(res);
        }

        private ApiResult JsonError()
        {
            string sMsg = "";
            // An error number of 0 means the helper gave no code, so a generic resource message is
            // returned instead.
            int errNum = Nfs.GetLastError(ref sMsg);
            return errNum == 0
                ? Api(-1, mRm.GetString("R84053"))
                : Api(-1, errNum + ", " + sMsg);
        }

        public ApiResult Search(string path, string keyword, bool sub, bool cap)
        {
            // A blank keyword returns an empty success without calling the helper.
            if (string.IsNullOrWhiteSpace(keyword))
                return Api();
            XmlDict folderVars = new XmlDict();
            var res = Nfs.Search(path, keyword, sub, cap, folderVars);
            return res == null ? JsonError() : Api(new { search = path, keyword, sub, cap, list = res, folderVars });
        }

        public ApiResult Upload(HttpPostedFileBase file, string path)
        {
            if (file == null)
                return Api(-1, "no file upload");
            // Forbidden file names are refused with HTTP status 403 before anything is written to
            // disk.
            if (Util.IsForbiddonUploadFile(file.FileName))
                return Api(-1, "forbidden 403", null, (int)HttpStatusCode.Forbidden);

            // The upload is first saved to a local temporary file, and only the file-name part of
            // the client's name is used as the remote name.
            string tempName = Path.GetTempFileName();
            file.SaveAs(tempName);
            if (!Nfs.Upload(tempName, path, Path.GetFileName(file.FileName)))
                return JsonError();

            return Api(new
            {
                name = file.FileName, size = file.Length(), type = file.ContentType, date = DateTime.Now,
                separator = Nfs.GetRemoteSep(path)
            });
        }

        public ApiResult Create(string path, string folderName)
        {
            // A server root such as "srv|" gets the server's own separator appended before the
            // folder name is combined.
            if (path.EndsWith("|")) path += Nfs.GetNfsSep(path.TrimEnd('|'));
            if (!Nfs.CreateFolder(path.PathCombine(folderName))) return JsonError();
            return Api(new { path, date = DateTime.Now });
        }

        public ApiResult Rename(string path, string rename)
        {
            // The ":0" or ":1" suffix is removed; for example "srv|\a:0" renames "srv|\a" with the
            // flag argument true.
            if (!Nfs.Rename(Regex.Replace(path, ":(0|1)$", ""), rename, path.EndsWith(":0"))) return JsonError();
            return Api();
        }

        public FileResult Open(string path, string type)
        {
            if (type == "link")
            {
                bool flag = false;
                if (!string.IsNullOrWhiteSpace(path))
                {
                    // Link paths use "/" and no "|"; they are normalised to the local separator
                    // and trimmed before matching server names.
                    path = path.Replace('/', Path.DirectorySeparatorChar);
                    path = path.Trim(Path.DirectorySeparatorChar);
                    foreach (var dict in Nfs.ServerList)
                    {
                        if (path.StartsWith(dict["name"]))
                        {
                            // Matches only at a separator boundary; for example, the server "srv"
                            // does not claim the path "srv2\x".
                            if (path.Length != dict["name"].Length && path.Substring(dict["name"].Length, 1) != Path.DirectorySeparatorChar.ToString())
                                continue;

                            // Rebuilt into server form; for example "srv\a\b.txt" becomes
                            // "srv|\a\b.txt".
                            path = dict["name"] + "|" + path.Substring(dict["name"].Length);
                            if (path.Contains(Path.DirectorySeparatorChar))
                            {
                                string sName = path.Substring(path.LastIndexOf(Path.DirectorySeparatorChar) + 1);
                                var parentPath = path.Substring(0, path.LastIndexOf(Path.DirectorySeparatorChar));
                                var list = Nfs.List(parentPath, null);
                                if (list != null)
                                {
                                    var info = list.Find(m => m["name"] == sName);
                                    if (info != null)
                                    {
                                        // An entry of type "1" makes the download target its
                                        // parent folder instead of the entry itself.
                                        if (info["type"] == "1")
                                            path = parentPath;
                                        flag = true;
                                    }
                                }
                            }
                        }
                    }
                }
                // When no server or entry matches, the error message has "@" replaced by the
                // request's "name" value.
                if (!flag) EchoError(-1, mRm.GetString("R84080").Replace("@", Request["name"]));
            }
            // 若没有指定文件且有服务器则默认第一个为下载对象
            if (string.IsNullOrWhiteSpace(path))
                path = Nfs.ServerList.Count > 0 ? Nfs.ServerList[0]["name"] + "|" : "";
            // The file is downloaded into the session work directory under a random name, and that
            // local path is returned.
            string temp = Nfs.Download(path, Util.SesWorkDir(st) + Path.DirectorySeparatorChar + Path.GetRandomFileName());
            if (temp == null)
            {
                string sMsg = "";
                int errNum = Nfs.GetLastError(ref sMsg);
                if (errNum == 0)
                    EchoError(-1, mRm.GetString("R84053"));
                else
                    EchoError(-1, errNum + ", " + sMsg);
            }
            // The offered file name is taken from the part after "|".
            return PhysicalFile(temp, "application/octet-stream", Path.GetFileName(path.Split('|')[1]));
        }

        public ApiResult Delete(string path)
        {
            // Several paths may be joined by "*"; deletion stops at the first failure, and paths
            // removed before it stay removed.
            foreach (var file in path.Split(new[] {"*"}, StringSplitOptions.RemoveEmptyEntries))
                if (!Nfs.Delete(Regex.Replace(file, ":(0|1)$", ""), file.EndsWith(":0")))
                    return JsonError();

            return Api();
        }

        public ApiResult List(string path)
        {
            XmlDict folderVars = new XmlDict();
            List<XmlDict> list = Nfs.List(path, folderVars);
            // A null list means the helper failed; folderVars is filled by the helper during the
            // call.
            return list == null ? JsonError() : Api(new {path, list, folderVars});
        }
    }
}
