using System.IO;

namespace ESBasic.Helpers
{
    /// <summary>Files written whole.</summary>
    public static class FileHelper
    {
        /// <summary>Writes data to path (replacing the file), creating its folder.</summary>
        public static void CreateFile(string path, byte[] data)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            File.WriteAllBytes(path, data);
        }
    }
}
