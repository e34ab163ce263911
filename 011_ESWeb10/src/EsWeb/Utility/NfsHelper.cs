/*
 * Wraps an NFS_Cmd session for browsing and changing files on named remote shares, each described
 * by an XmlDict entry taken from a folder-list XML. Paths take the form "share|relative":
 * GetServer splits off the share name and finds it in the list loaded by InitServerList, and each
 * operation then puts the share's "path" in front of the remainder before calling the command
 * object. Per-share flags such as "listSub", "creDir", "creFile", "delDir" or "downloadFile" must
 * equal "1", or the operation returns null or false. The constructor logs in, and InitServerList
 * has to run before the path-based calls, since GetServer returns null while the list is unset.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ClESNfs;
namespace EsWeb.Utility
{
public class NfsHelper
{
    /// <summary>
    /// Logs in straight away through Init, using the state's server, port, proxy info and session
    /// id.
    /// </summary>
    public NfsHelper(CESTypeConnState oState)
    {
        Init(oState);
    }
    private NFS_Cmd m_oCmd;
    /// <summary>
    /// Null until InitServerList runs; GetServer treats null as "no share found".
    /// </summary>
    private List<XmlDict> m_arrServerList;
    public List<XmlDict> ServerList
    {
        get
        {
            return m_arrServerList;
        }
    }
    /// <summary>
    /// A path that already contains "|" is returned unchanged. Otherwise the user's folder list is
    /// fetched, and the call throws when the repo reports an error code or the XML is blank.
    /// </summary>
    public static string GetLinkPath(CESTypeConnState st,string path)
    {
        if (path.IndexOf("|") > -1) return path;
        var fr = new NFSFolderRepo();
        fr.Connect(st, "", "");
        var xml = fr.GetUserFolder(st.loginInfo.userId);
        if (fr.ErrNumber != 0)
            throw new Exception(fr.ErrDescription);
        if (string.IsNullOrWhiteSpace(xml)) throw new Exception(ResourceExternal.LoadResString("R84053", "权限不足"));
        var arrLink = new List<XmlDict>();
        foreach (var x in XmlDict.ToListNode(xml, "folders/folder"))
            arrLink.Add(x);
        // 最长匹配原则
        var r = arrLink.OrderByDescending(t => t["name"]).FirstOrDefault(t => path.StartsWith(t["name"]));
        // Sorting names in descending order puts a longer name before any shorter name that is its
        // prefix. For example, with "data" and "data2", the path "data2/x" matches "data2" first.
        if (r != null)
        {
            // Keeps whatever follows the name, including its separator: "data2/x" becomes
            // "data2|/x".
            path = r["name"] + "|" + path.Substring(r["name"].Length);
        }
        return path;
    }
    private void Init(CESTypeConnState state)
    {
        m_oCmd = new ClESNfs.NFS_Cmd();
        m_oCmd.LogIn(state.server, state.port, state.getProxyInfo(), state.loginInfo.sesId, "", "");
    }
    public void InitServerList(string xml)
    {
        m_arrServerList = new List<XmlDict>();
        foreach (var x in XmlDict.ToListNode(xml, "folders/folder"))
            m_arrServerList.Add(x);
    }
    /// <summary>
    /// Splits at the first "|" and writes the remainder back through path. With no "|" at index 1
    /// or later, the whole string is taken as the share name and path becomes empty. The remainder
    /// is changed even when null is returned.
    /// </summary>
    private XmlDict GetServer(ref string path)
    {
        if (m_arrServerList == null)
            return null;
        var sName = path;
        var sRight = "";
        if (path.IndexOf("|") > 0)
        {
            sName = path.Substring(0, path.IndexOf("|"));
            sRight = path.Substring(path.IndexOf("|") + 1);
        }
        path = sRight;
        // Blocks remainders that contain ".." style segments before any share lookup.
        if (HasParentSegment(sRight))
            return null;
        var nRet = ServerList.Find(m => m["name"] == sName);
        return nRet;
    }
    /// <summary>
    /// Splits on both "/" and "\\" and trims each segment. Returns true for segments made only of
    /// two or more dots, such as "a/../b" or "a/ ... /b". A single "." passes.
    /// </summary>
    private static bool HasParentSegment(string path)
    {
        if (string.IsNullOrEmpty(path))
            return false;
        return path.Split('/', '\\').Any(s =>
        {
            var t = s.Trim();
            return t.Length > 1 && t.All(c => c == '.');
        });
    }
    /// <summary>
    /// Picks "/" when the share's base path contains one, otherwise backslash. An unknown share
    /// also gives backslash, while GetNfsSep gives "/" for an unknown name.
    /// </summary>
    public string GetRemoteSep(string path)
    {
        var server = GetServer(ref path);
        if (server == null)
            return "\\";
        if (server["path"].IndexOf("/") == -1)
            return "\\";
        else
            return "/";
    }
    public int GetLastError(ref string desc)
    {
        // When there is no error, desc is left untouched and 0 is returned.
        if (m_oCmd.ErrNumber == 0) return m_oCmd.ErrNumber;
        desc = m_oCmd.ErrDesc;
        return m_oCmd.ErrNumber;
    }
    /// <summary>
    /// 目录检索
    /// </summary>
    public List<XmlDict> Search(string path, string kw, bool isSub, bool isCap, XmlDict auth = null)
    {
        string tpath = path;
        var server = GetServer(ref tpath);
        if (server == null)
            return null;
        // auth receives every setting of the share except host, base path and credentials, so the
        // caller can read the permission flags.
        if (auth != null)
        {
            auth.Clear();
            foreach (var m in server.Keys)
            {
                if (m == "server" || m == "path" || m == "winUserPwd" || m == "winUser") continue;
                auth.Add(m, server[m]);
            }
        }
        if (server["listSub"] != "1")
            return null;
        // Depth-first walk with an explicit stack. Each popped directory is listed twice, with Dir
        // for folders and ListFile for files. A null from either call ends the whole search with
        // null and drops the matches gathered so far.
        Stack<string> stackDir = new Stack<string>();
        List<XmlDict> ret = new List<XmlDict>();
        stackDir.Push(server["path"] + tpath);
        while (stackDir.Count > 0)
        {
            tpath = stackDir.Pop();
            var xml = m_oCmd.Dir(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], tpath);
            if (xml == null)
                return null;
            var xmlFile = m_oCmd.ListFile(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], tpath);
            if (xmlFile == null)
                return null;
            var list = XmlDict.ToListNode(xml, "directory_list/folder");
            list.AddRange(XmlDict.ToListNode(xmlFile, "directory_list/file"));
            foreach (var n in list)
            {
                // Entries whose type is "0" are queued for descent, and only when isSub is set.
                // Their "path" is already absolute, so it is pushed as is.
                if (isSub && n["type"] == "0")
                    stackDir.Push(n["path"]);
                // When isCap is false, both name and keyword are lower-cased, which makes the
                // match case-insensitive.
                if (!isCap)
                {
                    if (n["name"].ToLower().Contains(kw.ToLower()))
                        ret.Add(n);
                }
                else
                {
                    if (n["name"].Contains(kw))
                        ret.Add(n);
                }
            }
        }
        // Orders by type followed by name, using the culture-sensitive string CompareTo.
        ret.Sort((m1, m2) => (m1["type"] + m1["name"]).CompareTo(m2["type"] + m2["name"]));
        ConvertTimeAndPath(ret, server["path"], server["name"]);        
        return ret;
    }
    private void ConvertTimeAndPath(List<XmlDict> list, string path, string name)
    {
        foreach (var m in list)
        {
            // Turns the absolute path back into share form. With base "/srv/a" and name "docs",
            // "/srv/a/x" becomes "docs|/x".
            m["path"] = m["path"].Replace(path, name + "|");
            if (!string.IsNullOrWhiteSpace(m["ctime"]))
            {
                // Times arrive as OLE Automation date numbers (invariant culture) and are formatted
                // with the current culture.
                m["ctime"] = DateTime.FromOADate(double.Parse(m["ctime"], System.Globalization.CultureInfo.InvariantCulture)).ToString();
            }
            if (!string.IsNullOrWhiteSpace(m["mtime"]))
            {
                m["mtime"] = DateTime.FromOADate(double.Parse(m["mtime"], System.Globalization.CultureInfo.InvariantCulture)).ToString();
            }
            if (!string.IsNullOrWhiteSpace(m["atime"]))
            {
                m["atime"] = DateTime.FromOADate(double.Parse(m["atime"], System.Globalization.CultureInfo.InvariantCulture)).ToString();
            }
        }
    }
    /// <summary>
    /// 目录列表
    /// </summary>
    public List<XmlDict> List(string path, XmlDict auth = null)
    {

        string tpath = path;
        var server = GetServer(ref tpath);
        if (server == null)
            return null;
        if (auth != null)
        {
            auth.Clear();
            foreach (var m in server.Keys)
            {
                if (m == "server" || m == "path" || m == "winUserPwd" || m == "winUser") continue;
                auth.Add(m, server[m]);
            }
        }
        if (server["listSub"] != "1")
            return null;
        // Unlike Search, a blank result here (not only null) also gives null.
        var xml = m_oCmd.Dir(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath);
        if (string.IsNullOrWhiteSpace(xml))
            return null;
        var xmlFile = m_oCmd.ListFile(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath);
        if (string.IsNullOrWhiteSpace(xmlFile))
            return null;
        var list = XmlDict.ToListNode(xml, "directory_list/folder");
        list.AddRange(XmlDict.ToListNode(xmlFile, "directory_list/file"));
        ConvertTimeAndPath(list, server["path"], server["name"]);
        return list;
    }
    /// <summary>
    /// 创建目录
    /// </summary>
    public bool CreateFolder(string path)
    {
        string tpath = path;
        var server = GetServer(ref tpath);
        if (server == null)
            return false;
        // Folder creation needs the share's "creDir" flag.
        if (server["creDir"] != "1")
            return false;
        var bRet = m_oCmd.Mk(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath, false);
        if (!bRet)
            return false;
        return true;
    }
    public string GetNfsSep(string name)
    {
        var m = ServerList.Find(t => t["name"] == name);
        if (m == null)
            return "/";
        if (m["path"].IndexOf("/") <= -1)
            return "\\";
        else
            return "/";
    }
    /// <summary>
    /// 上传文件
    /// </summary>
    public bool Upload(string localPath, string remotePath, string filename)
    {
        string tpath = remotePath;
        var server = GetServer(ref tpath);
        if (server == null)
            return false;
        if (server["creFile"] != "1")
            return false;
        // The file name gets the same dot-segment check as the relative path, so it cannot climb
        // out of the target folder.
        if (HasParentSegment(filename))
            return false;
        var iCode = 0;
        // The remote target is the base path, the remainder and the file name joined by
        // PathCombine. iCode is filled by the call but not read.
        if (!m_oCmd.Upload(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], localPath, global::Extensions.PathCombine(server["path"], tpath, filename), false, ref iCode))
            return false;
        return true;
    }
    /// <summary>
    /// 重命名
    /// </summary>
    public bool Rename(string path, string newName, bool isFolder = false)
    {
        string tpath = path;
        var server = GetServer(ref tpath);
        if (server == null)
            return false;
        // An empty remainder means the share root itself, and that is never renamed.
        if (HasParentSegment(newName) || string.IsNullOrEmpty(tpath))
            return false;
        // The new path keeps the source's parent folder. For base "/srv" and "/a/old.txt", it is
        // the parent of "/srv/a/old.txt" plus "/" plus newName.
        var seperator = server["path"].IndexOf("/") == -1 ? "\\" : "/";
        var dpath = (server["path"] + tpath).ParentPath() + seperator + newName;
        if (isFolder)
        {
            if (server["renameDir"] != "1")
                return false;
            if (!m_oCmd.RenameFolder(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath, dpath))
                return false;
        }
        else
        {
            if (server["updFile"] != "1")
                return false;
            if (!m_oCmd.RenameFile(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath, dpath))
                return false;
        }
        return true;
    }
    public bool Delete(string path, bool isFolder = false)
    {
        string tpath = path;
        var server = GetServer(ref tpath);
        if (server == null)
            return false;
        // Folders need "delDir" and use Rm, while files need "deleteFile" and use DelFile.
        if (isFolder)
        {
            if (server["delDir"] != "1")
                return false;
            if (!m_oCmd.Rm(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath))
                return false;
        }
        else
        {
            if (server["deleteFile"] != "1")
                return false;
            if (!m_oCmd.DelFile(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath))
                return false;
        }
        return true;
    }
    public string Download(string path, string target="")
    {
        string tpath = path;
        var server = GetServer(ref tpath);
        if (server == null)
            return null;
        if (server["downloadFile"] != "1")
            return null;
        // With no target, GetTempFileName creates an empty temp file, and the download writes into
        // that file's folder under its name. The path is returned to the caller, and any failure
        // returns null.
        var targetPath = string.IsNullOrEmpty(target) ? System.IO.Path.GetTempFileName() : target;
        var iRet = 0;
        if (!m_oCmd.Download(server["server"], server["port"].ToInt32(), server["winUser"], server["winUserPwd"], server["path"] + tpath,
            System.IO.Path.GetDirectoryName(targetPath), System.IO.Path.GetFileName(targetPath), false, ref iRet))
            return null;
        return targetPath;
    }
}
}
