/*
 * Packs a directory into a signed zip and checks such a zip after unpacking. Pack creates a fresh
 * RSA key and records each file's hash in QZApp.mf and the RSA-encrypted hash in QZApp.sf, both
 * under META-INF. It stores the public key XML in QZApp.rsa, then zips everything. UnPack extracts
 * the zip, reloads these files and checks the lists against each other and against hashes computed
 * again from the files. All methods share one static RSA object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Security.Cryptography;

namespace MiviBex.Common
{
    public class SignModel
    {
        public string Hash { get; set; }
        public string RSA { get; set; }
    }

    [Serializable]
    public class SignInfo
    {
        public string FileName { get; set; }
        public string Digest { get; set; }
    }

    [Serializable]
    public class SignFileInfo
    {
        public string Version = "1.0";
        public string CreateBy = "(DormeRo Store)";
        public List<SignInfo> FileList = new List<SignInfo>();
    }
    public   class ProductPackHelper
    {
        /// <summary>
        /// Init replaces this with a new key pair, and CheckCertificate loads a public key into it.
        /// A later GetFileSign with rsa true therefore uses whichever key was set last.
        /// </summary>
        static RSACryptoServiceProvider RSA;
        static ProductPackHelper()
        {
            RSA = new RSACryptoServiceProvider(2048);
        }
        public static string Init()
        {
            RSA = new RSACryptoServiceProvider(2048);
            return RSA.ToXmlString(false);
        }

        public static SignModel GetFileSign(string filePath, bool rsa=true)
        {
            SignModel sm = null;
            using (FileStream fs = new FileStream(filePath, FileMode.OpenOrCreate, FileAccess.Read))
            {
                byte[] temp = new byte[1024];
                List<byte> buffers = null;
                // The hash is built as a chain. After each read, the read buffer is added to the
                // accumulated bytes, and those bytes are replaced by the UTF-8 bytes of their MD5
                // string. The next read is then added to that string.
                while (true)
                {
                    int l = fs.Read(temp, 0, temp.Length);
                    if (l == 0)
                        break;
                    if (buffers != null)
                        buffers.AddRange(temp);
                    else
                        buffers = new List<byte>(temp);
                    buffers = new List<byte>(Encoding.UTF8.GetBytes(EncryptHelper.MD5(buffers.ToArray())));
                }

                // An empty file gets the hash of zero bytes instead of null. A missing file is
                // created empty by OpenOrCreate and so gets this same hash.
                if (buffers == null)
                    buffers = new List<byte>(Encoding.UTF8.GetBytes(EncryptHelper.MD5(new byte[0])));
                if (buffers != null)
                {
                    sm = new SignModel
                    {
                        Hash = Convert.ToBase64String(buffers.ToArray()),
                        RSA = rsa ? Convert.ToBase64String(RSAPrivateEncryption.PrivareEncryption(RSA, buffers.ToArray())):""
                    };
                }
            }
            return sm;
        }

        public static bool CheckCertificate(string fileHash, string fileRSA,string cer)
        {
            try
            {
                // Loads the package's public key, decrypts the stored RSA digest with it and
                // compares the Base64 result with the expected hash. A mismatch returns false;
                // malformed input throws to the caller.
                RSA.FromXmlString(cer);
                string fileHash2 = Convert.ToBase64String(RSAPrivateEncryption.PublicDecryption(RSA, Convert.FromBase64String(fileRSA)));
                return fileHash == fileHash2;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public static void Pack(string dir,string zipFile)
        {
            if (File.Exists(zipFile))
                File.Delete(zipFile);
            string[] Files = FileHelper.GetFiles(dir, null, true);
            if (Files!=null)
            {
                Files = Files.Where(o => !o.Contains("META-INF\\")).ToArray();
            }
            SignFileInfo MF = new SignFileInfo();
            SignFileInfo SF = new SignFileInfo();
            string cer=Init();
            foreach (string item in Files)
            {
                var hashValue = GetFileSign(item);
                // Names are made relative by removing the dir text, e.g. dir "C:\app" and file
                // "C:\app\a.txt" give "\a.txt". UnPack adds this back to its own target directory.
                MF.FileList.Add(new SignInfo { FileName = item.Replace(dir,""), Digest = hashValue.Hash });
                SF.FileList.Add(new SignInfo { FileName = item.Replace(dir,""), Digest = hashValue.RSA });
            }
            {
                string metaInfPath = dir + "\\META-INF\\";
                if (!Directory.Exists(metaInfPath))
                    Directory.CreateDirectory(metaInfPath);

                // 序列化XML文件
                SerializationHelper.Save(MF, metaInfPath + "QZApp.mf");
                SerializationHelper.Save(SF, metaInfPath + "QZApp.sf");
                FileHelper.UpdateFile(metaInfPath + "QZApp.rsa", cer);
                new ZipHelper().ZipFileFromDirectory(dir, zipFile, 0);
            }
        }

        public static string UnPack(string zip,string dir)
        {
            if (!File.Exists(zip))
                return "压缩文件: "+ zip + " 不存在";
            new ZipHelper().UnZip(zip, dir);
            string metaInfPath = dir + "\\META-INF\\";

            try
            {

                SignFileInfo MF = SerializationHelper.Load(typeof(SignFileInfo), metaInfPath + "QZApp.mf") as SignFileInfo;
                SignFileInfo SF = SerializationHelper.Load(typeof(SignFileInfo), metaInfPath + "QZApp.sf") as SignFileInfo;
                string cer=FileHelper.ReadFile(metaInfPath + "QZApp.rsa");
             
              
                // The cross-check runs only when both lists have the same length; an entry with no
                // matching name in QZApp.sf is skipped.
                if (MF.FileList.Count == SF.FileList.Count)
                {
                    foreach (var item in MF.FileList)
                    {
                        var SFInfo = SF.FileList.FirstOrDefault(o => o.FileName == item.FileName);
                        if (SFInfo != null)
                        {
                            if (!CheckCertificate(item.Digest, SFInfo.Digest, cer))
                            {
                                return "证书验证失败";
                            }
                        }
                    }
                }
                // Every listed file is hashed again without RSA and checked against its stored
                // encrypted digest, so a changed file fails here even when the lists agree.
                foreach (var item in SF.FileList)
                {
                    var fileSign = GetFileSign(dir + item.FileName, false);

                    if (!CheckCertificate(fileSign.Hash, item.Digest, cer))
                    {
                        return "文件"+item.FileName+"被修改过";
                    }
                }
                return "";
            }
            catch (Exception e)
            {
                return e.Message;
            }
        }
    }
}
