using System;
using System.IO;

namespace BraneNo
{
    /// <summary>
    /// Writes time-stamped lines to a log file in the given folder, or in the temp folder when the
    /// folder is empty.
    /// </summary>
    internal static class Logger
    {
        public static void LogDebug(string message, string fileName, bool append, string folder)
        {
            WriteLogInfo(message, fileName, append, folder);
        }

        public static void WriteLogInfo(string message, string fileName, bool append, string folder)
        {
            string path = Path.Combine(string.IsNullOrEmpty(folder) ? Path.GetTempPath() : folder, fileName);
            string line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + message + Environment.NewLine;
            lock (typeof(Logger))
            {
                if (append) File.AppendAllText(path, line);
                else File.WriteAllText(path, line);
            }
        }
    }
}
