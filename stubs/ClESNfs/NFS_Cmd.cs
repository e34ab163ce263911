// Stand-in for the file-server client ClESNfs.NFS_Cmd and the file server behind it, which are not
// in the repo. The server's files live in one local folder: the ESNFS_ROOT environment variable,
// else the appSettings key "ESNfsRoot", else <temp>/ESNfs. A server path such as D:\share\a.txt is
// kept as <root>/D/share/a.txt; server address, port and credentials are taken and not checked.
// Transfers asked for in the background run on a thread and are polled with GetLoadState(index).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Security;

namespace ClESNfs
{
    public class NFS_Cmd
    {
        private static readonly List<ClCLSS> s_tasks = new List<ClCLSS>();

        public int ErrNumber { get; private set; }
        public string ErrDesc { get; private set; } = "";
        /// <summary>The server's separate data port; this one has none.</summary>
        public int DataPort { get { return 0; } }

        public static string Root
        {
            get
            {
                return Environment.GetEnvironmentVariable("ESNFS_ROOT") ?? ConfigurationManager.AppSettings["ESNfsRoot"]
                    ?? Path.Combine(Path.GetTempPath(), "ESNfs");
            }
        }

        /// <summary>The local place of a server path: drive colon and leading separators dropped.</summary>
        public static string LocalPath(string remotePath)
        {
            string p = (remotePath ?? "").Replace(":", "").Replace('\\', '/').Trim('/');
            return Path.Combine(Root, p.Replace('/', Path.DirectorySeparatorChar));
        }

        public bool LogIn(string server, int port, string proxyInfo, string sessionId, string user, string pwd)
        {
            return Run(() => Directory.CreateDirectory(Root));
        }

        public bool LogIn(string server, int port, string sessionId, string user, string pwd)
        {
            return LogIn(server, port, "", sessionId, user, pwd);
        }

        /// <summary>Each top folder of the root is a disk: &lt;disk_list&gt;&lt;disk name="D:" path="D:\" freeSpace=""/&gt;.</summary>
        public string ListDisk(string server, int port, string user, string pwd)
        {
            var sb = new StringBuilder("<disk_list>");
            if (!Run(() =>
            {
                long free = new DriveInfo(Path.GetFullPath(Root)).AvailableFreeSpace;
                foreach (string d in Directory.GetDirectories(Root).OrderBy(d => d))
                {
                    string name = Path.GetFileName(d) + ":";
                    sb.AppendFormat("<disk name=\"{0}\" path=\"{1}\" freeSpace=\"{2}\"/>", Esc(name), Esc(name + "\\"), free);
                }
            })) return "";
            return sb.Append("</disk_list>").ToString();
        }

        /// <summary>Subfolders: &lt;directory_list&gt;&lt;folder name path type="0" ctime mtime atime/&gt;; "" when path is missing.</summary>
        public string Dir(string server, int port, string user, string pwd, string path)
        {
            return List(path, true);
        }

        /// <summary>Files: &lt;directory_list&gt;&lt;file name path type="1" size ctime mtime atime/&gt;; "" when path is missing.</summary>
        public string ListFile(string server, int port, string user, string pwd, string path)
        {
            return List(path, false);
        }

        private string List(string path, bool folders)
        {
            var sb = new StringBuilder("<directory_list>");
            string sep = path.IndexOf('/') >= 0 ? "/" : "\\";
            if (!Run(() =>
            {
                string dir = LocalPath(path);
                if (!Directory.Exists(dir)) throw new DirectoryNotFoundException(path);
                IEnumerable<FileSystemInfo> items = folders ? (IEnumerable<FileSystemInfo>)new DirectoryInfo(dir).GetDirectories() : new DirectoryInfo(dir).GetFiles();
                foreach (FileSystemInfo f in items.OrderBy(f => f.Name))
                {
                    sb.AppendFormat(CultureInfo.InvariantCulture, "<{0} name=\"{1}\" path=\"{2}\" type=\"{3}\"{4} ctime=\"{5}\" mtime=\"{6}\" atime=\"{7}\"/>",
                        folders ? "folder" : "file", Esc(f.Name), Esc(path.TrimEnd('/', '\\') + sep + f.Name), folders ? 0 : 1,
                        folders ? "" : " size=\"" + ((FileInfo)f).Length + "\"", f.CreationTime.ToOADate(), f.LastWriteTime.ToOADate(), f.LastAccessTime.ToOADate());
                }
            })) return "";
            return sb.Append("</directory_list>").ToString();
        }

        public bool Mk(string server, int port, string user, string pwd, string path, bool recursive = false)
        {
            return Run(() =>
            {
                string dir = LocalPath(path);
                if (!recursive && !Directory.Exists(Path.GetDirectoryName(dir))) throw new DirectoryNotFoundException(path);
                Directory.CreateDirectory(dir);
            });
        }

        public bool Rm(string server, int port, string user, string pwd, string path)
        {
            return Run(() => Directory.Delete(Existing(path, true), true));
        }

        public bool DelFile(string server, int port, string user, string pwd, string path)
        {
            return Run(() => File.Delete(Existing(path, false)));
        }

        public bool RenameFile(string server, int port, string user, string pwd, string oldPath, string newPath)
        {
            return Run(() => File.Move(Existing(oldPath, false), LocalPath(newPath)));
        }

        public bool RenameFolder(string server, int port, string user, string pwd, string oldPath, string newPath)
        {
            return Run(() => Directory.Move(Existing(oldPath, true), LocalPath(newPath)));
        }

        public bool Copy(string server, int port, string user, string pwd, string fromPath, string toPath)
        {
            return Run(() => CopyFile(Existing(fromPath, false), LocalPath(toPath), null));
        }

        /// <summary>Copies the folder into toPath (toPath\name).</summary>
        public bool CopyFolder(string server, int port, string user, string pwd, string fromPath, string toPath)
        {
            return Run(() =>
            {
                string from = Existing(fromPath, true);
                foreach (string f in FilesOf(from))
                    CopyFile(f, Path.Combine(LocalPath(toPath), Path.GetFileName(from), f.Substring(from.Length + 1)), null);
            });
        }

        public bool Upload(string server, int port, string user, string pwd, string localFile, string remoteFile, bool background)
        {
            int index = 0;
            return Upload(server, port, user, pwd, localFile, remoteFile, background, ref index);
        }

        /// <summary>Sends localFile to remoteFile. In the background, index gives the transfer for GetLoadState.</summary>
        public bool Upload(string server, int port, string user, string pwd, string localFile, string remoteFile, bool background, ref int index)
        {
            var t = new ClCLSS { mode = 1, local_path = localFile, remote_path = remoteFile };
            return Transfer(t, background, ref index, () => new[] { Tuple.Create(Existing(localFile, false, false), LocalPath(remoteFile)) });
        }

        public bool Download(string server, int port, string user, string pwd, string remoteFile, string localDir, string localFile, bool background)
        {
            int index = 0;
            return Download(server, port, user, pwd, remoteFile, localDir, localFile, background, ref index);
        }

        /// <summary>Fetches remoteFile into localDir\localFile (the remote name when localFile is empty).</summary>
        public bool Download(string server, int port, string user, string pwd, string remoteFile, string localDir, string localFile, bool background, ref int index)
        {
            string target = Path.Combine(localDir, string.IsNullOrEmpty(localFile) ? Path.GetFileName(remoteFile.Replace('\\', '/')) : localFile);
            var t = new ClCLSS { mode = 0, local_path = target, remote_path = remoteFile };
            return Transfer(t, background, ref index, () => new[] { Tuple.Create(Existing(remoteFile, false), target) });
        }

        /// <summary>Sends the folder into remoteDir (remoteDir\name), skipping the first finishedFiles files (a resumed transfer).</summary>
        public bool UploadFolder(string server, int port, string user, string pwd, string localDir, string remoteDir, bool background, int finishedFiles, ref int index)
        {
            var t = new ClCLSS { mode = 1, batch = true, folderLocalPath = localDir, folderRemotePath = remoteDir, remote_path = remoteDir, childrenFileCompletedCount = finishedFiles };
            return Transfer(t, background, ref index, () =>
            {
                string from = Existing(localDir, true, false);
                string to = Path.Combine(LocalPath(remoteDir), Path.GetFileName(from));
                return FilesOf(from).Skip(finishedFiles).Select(f => Tuple.Create(f, Path.Combine(to, f.Substring(from.Length + 1)))).ToArray();
            });
        }

        /// <summary>Fetches the folder into localDir (localDir\name), skipping the first finishedFiles files.</summary>
        public bool DownloadFolder(string server, int port, string user, string pwd, string remoteDir, string localDir, bool background, int finishedFiles, ref int index)
        {
            var t = new ClCLSS { mode = 0, batch = true, folderLocalPath = localDir, folderRemotePath = remoteDir, remote_path = remoteDir, childrenFileCompletedCount = finishedFiles };
            return Transfer(t, background, ref index, () =>
            {
                string from = Existing(remoteDir, true);
                string to = Path.Combine(localDir, Path.GetFileName(from));
                return FilesOf(from).Skip(finishedFiles).Select(f => Tuple.Create(f, Path.Combine(to, f.Substring(from.Length + 1)))).ToArray();
            });
        }

        /// <summary>The state of a background transfer, or null for an unknown index.</summary>
        public ClCLSS GetLoadState(int index)
        {
            lock (s_tasks) return index >= 0 && index < s_tasks.Count ? s_tasks[index] : null;
        }

        private bool Transfer(ClCLSS t, bool background, ref int index, Func<Tuple<string, string>[]> files)
        {
            if (!background)
            {
                Tuple<string, string>[] list = null;
                bool ok = Run(() => { list = files(); foreach (var f in list) CopyFile(f.Item1, f.Item2, null); });
                index = ok ? list.Length : 0;
                return ok;
            }
            lock (s_tasks) { index = s_tasks.Count; s_tasks.Add(t); }
            ErrNumber = 0;
            ErrDesc = "";
            new Thread(() =>
            {
                var worker = new NFS_Cmd();
                worker.Run(() =>
                {
                    var list = files();
                    t.total_size = list.Sum(f => new FileInfo(f.Item1).Length);
                    foreach (var f in list)
                    {
                        if (t.batch) t.local_path = t.mode == 1 ? f.Item1 : f.Item2;
                        CopyFile(f.Item1, f.Item2, t);
                        if (t.batch) t.childrenFileCompletedCount++;
                    }
                    t.percent = 100;
                });
                t.ErrDesc = worker.ErrDesc;
                // A folder reports 1 when all of it is done; any other failure keeps its number.
                t.ErrNumber = worker.ErrNumber != 0 ? worker.ErrNumber : (t.batch ? 1 : 0);
            }) { IsBackground = true }.Start();
            return true;
        }

        private static void CopyFile(string from, string to, ClCLSS t)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(to));
            var buffer = new byte[65536];
            using (var src = File.OpenRead(from))
            using (var dst = File.Create(to))
            {
                int n;
                while ((n = src.Read(buffer, 0, buffer.Length)) > 0)
                {
                    dst.Write(buffer, 0, n);
                    if (t != null)
                    {
                        t.complete_size += n;
                        t.percent = t.total_size == 0 ? 100 : t.complete_size * 100.0 / t.total_size;
                    }
                }
            }
        }

        private static IEnumerable<string> FilesOf(string dir)
        {
            return Directory.GetFiles(dir, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal);
        }

        /// <summary>The local place of path (a server path unless remote is false), which must exist.</summary>
        private static string Existing(string path, bool folder, bool remote = true)
        {
            string p = remote ? LocalPath(path) : path;
            if (folder ? !Directory.Exists(p) : !File.Exists(p)) throw new FileNotFoundException("No such file or directory: " + path);
            return p;
        }

        private bool Run(Action action)
        {
            ErrNumber = 0;
            ErrDesc = "";
            try
            {
                action();
                return true;
            }
            catch (Exception e) when (e is FileNotFoundException || e is DirectoryNotFoundException)
            {
                ErrNumber = 2;
                ErrDesc = e.Message.StartsWith("No such") ? e.Message : "No such file or directory: " + e.Message;
            }
            catch (Exception e)
            {
                ErrNumber = 5;
                ErrDesc = e.Message;
            }
            return false;
        }

        private static string Esc(string s)
        {
            return SecurityElement.Escape(s);
        }
    }

    /// <summary>The state of one background transfer (mode 0 download, 1 upload).</summary>
    public class ClCLSS
    {
        public int mode;
        public bool batch;
        public double percent;
        public long total_size;
        public long complete_size;
        public string local_path;
        public string remote_path;
        public string folderLocalPath;
        public string folderRemotePath;
        public int childrenFileCompletedCount;
        public int ErrNumber;
        public string ErrDesc = "";
    }
}

namespace ClESNfs.ClEsData
{
    /// <summary>One shared folder of the server list (&lt;folders&gt;&lt;folder name server port winUser winUserPwd path/&gt;).</summary>
    public class ServerObjectInfo
    {
        public string name;
        public string server;
        public int port;
        public string winUser;
        public string winUserPwd;
        public string path;

        public override string ToString()
        {
            return name;
        }
    }
}
