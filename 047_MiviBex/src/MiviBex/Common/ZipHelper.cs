/*
 * Extracts zip archives to disk and builds them from one file or a folder tree using SharpZipLib.
 * SaveAndUnzipFile checks the archive, picks a dated folder under a configured root, empties it
 * and passes the work to UnzipToLocalHost. UnzipToLocalHost writes every entry flat into that
 * folder and reports a file list and error text instead of throwing. UnZip extracts into a given
 * folder and keeps each entry's subpath. ZipFileFromDirectory relies on
 * GetAllFolderOrFilesUnderDirectory filling two instance lists, so one instance must not zip two
 * folders at once.
 */
using ICSharpCode.SharpZipLib.Checksum;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;

namespace MiviBex.Common
{
    public class ZipHelper
    {
        /// <summary>
        /// 保存并解压文件
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="errorMsg"></param>
        /// <returns></returns>
        public string[] SaveAndUnzipFile(string filePath, out string errorMsg, string password = "")
        {
            // errorMsg stays empty when validation rejects the file, so a null result with no
            // message means the file is missing, lacks the ".zip" extension, or is empty.
            errorMsg = "";
            string zipFileSuffix = ".zip";
            List<string> fileList = null;
            bool bResult = false;
            string errMessage = "解压文件{0}出错-->错误信息：{1},(文件列表：{2})";
            try
            {
                #region 先做必要的校验
                if (!File.Exists(filePath))
                {
                    return null;
                }
                // The comparison is case-sensitive, so "a.ZIP" returns null here.
                if (Path.GetExtension(filePath) != zipFileSuffix)
                {
                    return null;
                }
                if (new FileInfo(filePath).Length <= 0)
                {
                    return null;
                }
                #endregion
                //解压文件存放路径，目录以此文件（压缩包）名称命名
                string sPathNameTemp = Path.GetFileNameWithoutExtension(filePath);
                DateTime now = DateTime.Now;
                // The root comes from _unzipRootPath, which is read once from configuration. Month
                // 3 and day 5 are padded to "03" and "05", so "D:\in\batch1.zip" goes to
                // <root>\<year>\03\05\batch1.
                string directoryPath = Path.Combine(_unzipRootPath, now.Year.ToString(), now.Month.ToString("00"), now.Day.ToString("00"), sPathNameTemp);

                //如存在同名称的文件路径，则先删除其中的文件
                if (!Directory.Exists(directoryPath))
                {
                    Directory.CreateDirectory(directoryPath);
                }
                else
                {
                    // Only files directly in the folder are deleted; subfolders and their contents
                    // stay.
                    var files = Directory.GetFiles(directoryPath);
                    if (files != null && files.Length > 0)
                    {
                        foreach (var file in files)
                        {
                            File.Delete(file);
                        }
                    }
                }
                // UnzipToLocalHost catches its own errors, so a failed extraction ends here with
                // null and errorMsg filled, not in the catch blocks below.
                if (!(bResult = UnzipToLocalHost(filePath, directoryPath, out fileList, password, out errorMsg)))
                {
                    return null;
                }
            }
            catch (IOException ex)//电脑磁盘空间暂时不够的异常
            {
                errorMsg = ex.Message;
                // {0} is the archive path, {1} the message and {2} the file list as JSON, which is
                // "null" when the failure came before extraction began.
                LogHelper.Error(string.Format(errMessage, filePath, errorMsg, JsonConvert.SerializeObject(fileList)) + ",将进行多次尝试处理", ex);
            }
            catch (OutOfMemoryException ex)//文件太大的异常
            {
                errorMsg = ex.Message;
                LogHelper.Error(string.Format(errMessage, filePath, errorMsg, JsonConvert.SerializeObject(fileList)) + ",将进行多次尝试处理，或单个解压文件处理", ex);
            }
            catch (Exception ex)
            {
                errorMsg = ex.Message;
                LogHelper.Error(string.Format(errMessage, filePath, errorMsg, JsonConvert.SerializeObject(fileList)), ex);
            }
            // After a caught exception this is null if UnzipToLocalHost was never entered;
            // otherwise it holds whatever paths were recorded.
            return fileList?.ToArray();
        }
        /// <summary>
        ///  功能：解压zip格式的文件。
        /// </summary>
        /// <param name="srcFile">压缩文件路径</param>
        /// <param name="directoryPath">解压文件存放路径</param>
        /// <param name="fileList">解压后的文件列表</param>
        /// <param name="password"></param>
        /// <param name="errorMsg"></param>
        /// <returns>是否解压成功</returns>
        private bool UnzipToLocalHost(string srcFile, string directoryPath, out List<string> fileList, string password, out string errorMsg)
        {
            errorMsg = "";
            bool bflag = false;
            fileList = new List<string>();
            // The archive is opened here, outside the try, so a missing or locked file throws to
            // the caller instead of returning false.
            ZipInputStream s = new ZipInputStream(File.OpenRead(srcFile));
            if (!(password == null || password.Length == 0))
            {
                s.Password = password;
            }
            string fileName = "";
            FileStream streamWriter = null;
            try
            {
                ZipEntry theEntry;
                while ((theEntry = s.GetNextEntry()) != null)
                {
                    // Path.GetFileName drops any folders in the entry name, so "docs/a.txt" is
                    // written as directoryPath\a.txt. Folder entries such as "docs/" give an empty
                    // name and are skipped.
                    fileName = Path.GetFileName(theEntry.Name);
                    if (fileName != String.Empty)
                    {
                        // The path is recorded before the file is written, so after a failure the
                        // list also names the entry that was being written.
                        fileList.Add(directoryPath + "\\" + fileName);
                        streamWriter = File.Create(directoryPath + "\\" + fileName);
                        int size = 2048;
                        byte[] data = new byte[size];
                        // Read returns only the bytes of the current entry and 0 at its end, so
                        // each file gets exactly its own content.
                        while ((size = s.Read(data, 0, data.Length)) > 0)
                        {
                            streamWriter.Write(data, 0, size);
                        }
                        streamWriter.Close();
                    }
                }
                bflag = true;
                s.Close();
            }
            catch (System.Exception ex)
            {
                errorMsg = ex.Message + "(出错文件" + fileName + ")";
                bflag = false;
                LogHelper.Error($@"zip文件解压失败，
文件路径：{srcFile}
解压路径{directoryPath}
已解压文件列表：{JsonConvert.SerializeObject(fileList)}
", ex);
            }
            finally
            {
                // Closes a writer left open by an exception; closing one that is already closed
                // has no effect.
                if (streamWriter != null)
                {
                    streamWriter.Close();
                }
                s.Close();
            }

            return bflag;
        }
        /// <summary>
        /// 解压功能(解压压缩文件到指定目录)
        /// </summary>
        /// <param name="zipfilepath">待解压的文件</param>
        /// <param name="unzippath">指定解压目标目录</param>
        public List<string> UnZip(string zipfilepath, string unzippath)
        {
            List<string> list = new List<string>();
            // The trailing separator makes the containment check below compare whole folder names:
            // "C:\out\" is not a prefix of "C:\outer\x".
            if (!unzippath.EndsWith("\\") && !unzippath.EndsWith("/"))
            {
                unzippath = unzippath + "\\";
            }
            string unzipFullPath = Path.GetFullPath(unzippath);
            ZipInputStream s = new ZipInputStream(File.OpenRead(zipfilepath));
            ZipEntry theEntry;
            while ((theEntry = s.GetNextEntry()) != null)
            {
                // Path.GetDirectoryName of "C:\out\" is "C:\out", so the target folder itself is
                // created for every entry.
                string directoryName = Path.GetDirectoryName(unzippath);
                string fileName = Path.GetFileName(theEntry.Name);
                //生成解压目录
                if (!string.IsNullOrEmpty(directoryName))
                {
                    Directory.CreateDirectory(directoryName);
                }
                if (fileName != String.Empty)
                {
                    // Directory entries are skipped. Zero-length files are extracted like any
                    // other entry.
                    if (theEntry.IsDirectory)    //空文件夹
                    {
                        continue;
                    }
                    // An entry such as "..\x.txt" resolves outside the target and is skipped
                    // without an error.
                    string entryFullPath = Path.GetFullPath(unzippath + theEntry.Name);
                    if (!entryFullPath.StartsWith(unzipFullPath, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    // Unlike UnzipToLocalHost, this keeps the entry's subfolders and creates them
                    // here.
                    directoryName = Path.GetDirectoryName(unzippath + theEntry.Name);
                    Directory.CreateDirectory(directoryName);
                    // Paths are returned as the target plus the entry name, not as the resolved
                    // full path.
                    list.Add(unzippath + theEntry.Name);
                    //写入文件
                    FileStream streamWriter = File.Create(unzippath + theEntry.Name);
                    int size = 2048;
                    byte[] data = new byte[2048];
                    while (true)
                    {
                        size = s.Read(data, 0, data.Length);
                        if (size > 0)
                        {
                            streamWriter.Write(data, 0, size);
                        }
                        else
                        {
                            break;
                        }
                    }
                    streamWriter.Close();
                }
            }
            s.Close();
            GC.Collect();
            return list;
        }
        /// <summary>  
        /// ZIP文件
        /// </summary>  
        /// <param name="fileToZip">待压缩文件</param>  
        /// <param name="zipedFile">压缩后文件</param>  
        /// <param name="compressionLevel">压缩等级</param>
        /// <param name="blockSize">每次写入文件大小</param>  
        public void ZipFile(string fileToZip, string zipedFile, int compressionLevel, int blockSize)
        {
            //如果文件没有找到，则报错  
            if (!File.Exists(fileToZip))
            {
                throw new System.IO.FileNotFoundException("指定要压缩的文件: " + fileToZip + " 不存在!");
            }
            System.IO.FileStream ZipFile = System.IO.File.OpenRead(fileToZip);
            System.IO.FileStream ZipeFile = System.IO.File.Create(zipedFile);
            ZipOutputStream ZipStream = new ZipOutputStream(ZipeFile);
            // The entry is named with fileToZip exactly as given, so a full path keeps its folders
            // inside the archive.
            ZipEntry ZipEntry = new ZipEntry(fileToZip);
            ZipStream.PutNextEntry(ZipEntry);
            ZipStream.SetLevel(compressionLevel);
            byte[] buffer = new byte[blockSize];
            // The first block is read and written before the loop, which then adds blocks until
            // the running total reaches the file length: 5000 bytes with blockSize 2048 go as
            // 2048, 2048, then 904.
            int sizeRead = ZipFile.Read(buffer, 0, buffer.Length);
            ZipStream.Write(buffer, 0, sizeRead);
            try
            {
                while (sizeRead < ZipFile.Length)
                {
                    int readNow = ZipFile.Read(buffer, 0, buffer.Length);
                    ZipStream.Write(buffer, 0, readNow);
                    sizeRead = sizeRead + readNow;
                }
            }
            catch (System.Exception ex)
            {
                GC.Collect();
                throw ex;
            }
            ZipStream.Finish();
            ZipStream.Close();
            ZipFile.Close();
            GC.Collect();
        }
        private List<string> m_allFiles = new List<string>();
        private List<string> m_allDirectories = new List<string>();

        /// <summary>
        /// 压缩文件夹中所有文件
        /// </summary>
        /// <param name="rootPath">待压缩的文件夹</param>
        /// <param name="destinationPath">指定压缩路径例：c:\123.zip</param>
        /// <param name="compressLevel">压缩级别(压缩率与效率成正比)</param>
        public void ZipFileFromDirectory(string rootPath, string destinationPath, int compressLevel)
        {
            // Fills the instance lists. They are cleared before and after use so each call starts empty.
            this.m_allFiles.Clear();
            this.m_allDirectories.Clear();
            this.GetAllFolderOrFilesUnderDirectory(rootPath);
            // Turns absolute paths into entry names: under root "C:\data", "C:\data\sub\a.txt"
            // becomes "sub\a.txt". Replace removes every occurrence of the prefix, not only the
            // leading one.
            string strRootPath = rootPath + @"\";

            Crc32 crc = new Crc32();
            ZipOutputStream outStream = new ZipOutputStream(File.Create(destinationPath));
            outStream.SetLevel(compressLevel);
            foreach (string item in this.m_allFiles)
            {
                FileStream fileStream = File.OpenRead(item);
                // Each file is read whole into memory in one Read call, and the size, CRC and data
                // written all come from this buffer.
                byte[] buffer = new byte[fileStream.Length];
                fileStream.Read(buffer, 0, buffer.Length);
                ZipEntry entry = new ZipEntry(item.Replace(strRootPath, string.Empty));
                entry.DateTime = DateTime.Now;
                entry.Size = fileStream.Length;
                fileStream.Close();
                crc.Reset();
                crc.Update(buffer);
                // Size and Crc are set before PutNextEntry, so they are known when the entry
                // header is written.
                entry.Crc = crc.Value;
                outStream.PutNextEntry(entry);
                outStream.Write(buffer, 0, buffer.Length);
            }
            this.m_allFiles.Clear();
            // This list holds only folders with no files and no subfolders. They are stored as
            // entries ending in "/", such as "empty/", so they survive in the archive.
            foreach (string item in this.m_allDirectories)
            {
                ZipEntry entry = new ZipEntry(item.Replace(strRootPath, string.Empty) + "/");
                outStream.PutNextEntry(entry);
            }
            this.m_allDirectories.Clear();
            outStream.Finish();
            outStream.Close();
            GC.Collect();
        }
        /// <summary>
        /// 根据传入path获取指定目录Directory下所有文件夹及文件
        /// </summary>
        /// <param name="path"></param>
        private void GetAllFolderOrFilesUnderDirectory(string path)
        {
            // Depth-first: subfolders are walked before this folder's own files are added, so
            // files in deeper folders come first in m_allFiles.
            string[] strDirectoryList = Directory.GetDirectories(path);
            for (int i = 0; i < strDirectoryList.Length; i++)
            {
                GetAllFolderOrFilesUnderDirectory(strDirectoryList[i]);
            }
            {
                string[] strFileNames = Directory.GetFiles(path);
                for (int j = 0; j < strFileNames.Length; j++)
                {
                    this.m_allFiles.Add(strFileNames[j]);
                }
                // A folder is recorded only when it has neither subfolders nor files; folders with
                // contents are implied by their files' entry names.
                if (strDirectoryList.Length == strFileNames.Length && strFileNames.Length == 0)
                {
                    this.m_allDirectories.Add(path);
                }
            }
        }

        /// <summary>
        /// 用于保存zip解压文件的存在地址
        /// </summary>
        static string _unzipRootPath = ConfigHelper.GetValue("SSuHP35l6o8kw3QND1");
    }
}
