using System;
using System.IO;

namespace EsWeb.Utility
{
    /// <summary>
    /// The log of cases that a scheduled re-save could not file again: one line a time (time, case ids, error) in
    /// App_Data/BrokenFiles.log of the site.
    /// </summary>
    public class BrthFileMgr
    {
        public static readonly BrthFileMgr Instance_ = new BrthFileMgr();
        private readonly object m_lock = new object();

        public void AddBrokenFile(string rcIds, DateTime time, string desc)
        {
            string path = Util.MapPath("~/App_Data/BrokenFiles.log");
            lock (m_lock)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.AppendAllText(path, time.ToString("yyyy-MM-dd HH:mm:ss") + "\t" + rcIds + "\t" + desc + Environment.NewLine);
            }
        }
    }
}
