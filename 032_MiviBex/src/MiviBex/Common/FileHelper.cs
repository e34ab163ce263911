using System.IO;
using System.Text;

namespace MiviBex.Common
{
    /// <summary>
    /// Plain file operations on UTF-8 text files.
    /// </summary>
    public static class FileHelper
    {
        public static bool IsExist(string path)
        {
            return File.Exists(path);
        }

        public static void CreateDirectory(string dir)
        {
            Directory.CreateDirectory(dir);
        }

        public static void DeleteFile(string path)
        {
            if (File.Exists(path))
                File.Delete(path);
        }

        public static string ReadFile(string path)
        {
            return File.ReadAllText(path, Encoding.UTF8);
        }

        /// <summary>
        /// Writes the whole file, replacing what it held.
        /// </summary>
        public static void UpdateFile(string path, string content)
        {
            File.WriteAllText(path, content, Encoding.UTF8);
        }

        /// <summary>
        /// The files of a folder matching the pattern (all when it is null), with its subfolders
        /// when recursive; null when the folder does not exist.
        /// </summary>
        public static string[] GetFiles(string dir, string pattern, bool recursive)
        {
            if (!Directory.Exists(dir))
                return null;
            return Directory.GetFiles(dir, pattern ?? "*", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
        }
    }
}
