/*
 * Helpers that find the server install folder from the service's registry entry, read version and
 * product from para.ini, and delete leftover local database files.
 */
using Microsoft.Win32;
using System;
using System.IO;
using System.Windows.Forms;

namespace ESPackDB
{
    public class modPackFunc
    {
        public const string cstRegKey = @"SYSTEM\CurrentControlSet\Services\ES_Server";
        public const string cstKeyName = "ImagePath";

        public static string GetTargetPath_()
        {
            // Opens HKLM read-only. The key and its ImagePath value must exist, since both results
            // are dereferenced directly.
            RegistryKey r = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(cstRegKey, false);
            string sImagePath = r.GetValue(cstKeyName).ToString();
            if (string.IsNullOrEmpty(sImagePath))
            {
                return "";
            }
            // A quoted path loses its first and last characters, so a quoted C:\App\server.exe
            // becomes C:\App\server.exe. Everything from the last backslash on is then cut, giving
            // C:\App.
            if (sImagePath.StartsWith("\""))
            {
                sImagePath = sImagePath.Substring(1, sImagePath.Length - 2);
            }

            int i = sImagePath.LastIndexOf("\\");
            // With no backslash, the whole value is returned unchanged.
            if (i == -1)
            {
                return sImagePath;
            }

            return sImagePath.Substring(0, i); // 去掉\es_server\server.exe
        }

        public static void ReadPara(ref string version, ref string product)
        {
            string sFile = Application.StartupPath + @"\para.ini";
            // When para.ini is missing, or lacks a key, that argument is left untouched.
            if (!File.Exists(sFile))
            {
                return;
            }

            StreamReader objFile = File.OpenText(sFile);
            while (!objFile.EndOfStream)
            {
                // Only the whole line is trimmed, so keys match case-insensitively but must not
                // have spaces before '='. The value is everything after the first '=', so
                // "Version=9.1" sets version to 9.1, and a later duplicate key wins.
                string sLine = objFile.ReadLine().Trim();
                if (string.IsNullOrEmpty(sLine))
                {
                    continue;
                }
                if (sLine.IndexOf("=") == -1)
                {
                    continue;
                }
                int iPos = sLine.IndexOf("=");
                string sLeftStr = sLine.Substring(0, iPos);
                string sRightStr = sLine.Substring(iPos + ("=").Length);
                if (sLeftStr.ToLower() == "product")
                {
                    product = sRightStr;
                }
                else if (sLeftStr.ToLower() == "version")
                {
                    version = sRightStr;
                }
            }
            objFile.Close();
        }

        /// <summary>
        /// 删除临时数据库文件
        /// </summary>
        public static void DeleteLocalDb(string targetDir = "")
        {
            try
            {
                string tempDir;
                if (string.IsNullOrEmpty(targetDir))
                {
                    tempDir = Application.StartupPath;
                }
                else
                {
                    tempDir = targetDir;
                }
                // Only files directly in the folder are checked, and those whose GetPureFileName
                // result starts with '_' and ends with '.eld' are deleted. Any exception silently
                // ends the pass and leaves the remaining files.
                string[] files = Directory.GetFiles(tempDir);
                foreach (var item in files)
                {
                    string ex = "";
                    string fileName = Pubfunc.GetPureFileName(item, ref ex);
                    if (fileName.StartsWith("_") && fileName.EndsWith(".eld"))
                    {
                        File.Delete(item);
                    }
                }
            }
            catch (Exception)
            {

            }
        }

    }
}
