/*
 * Packs a folder into a zip with per-file digests and signatures, and checks them again on
 * unpacking. Pack makes a fresh RSA key pair and hashes every file outside the Certification
 * folder with GetFileSign. It stores the digests, the signed digests and the public key in
 * Certification before zipping. UnPack extracts the zip, reloads those three files, checks each
 * signature against its stored digest and checks that each extracted file still hashes to its
 * signed value. It returns an empty string on success and a message otherwise.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
namespace MiviBex.Common
{
    /// <summary>
    /// 数字签名
    /// </summary>
    public class SignModel
    { 
        /// <summary>
        /// Hash is the Base64 of the digest bytes; RSA is the Base64 of the signed digest, or empty
        /// when signing was skipped.
        /// </summary>
        public string Hash { get; set; }
        public string RSA { get; set; }
    }

    /// <summary>
    /// 数字签名
    /// </summary>
    [Serializable]
    public class SignInfo
    { 
        public string FileName { get; set; }
        public string Digest { get; set; }
    }

    /// <summary>
    /// Pack writes two of these, one holding hashes and one holding signatures; each FileName is
    /// the path relative to the packed folder.
    /// </summary>
    [Serializable]
    public class SignFileInfo
    {
        public string Version;
        public string CreateBy;
        public List<SignInfo> FileList;

        public SignFileInfo()
        {
            this.Version = "V1.0";
            CreateBy = "Sample Builders";
            FileList = new List<SignInfo>();
        }
    }

    /// <summary>
    /// 打包帮助类
    /// </summary>
    public class ProductPackHelper
    {
        /// <summary>
        /// Shared by all calls; the static constructor and Init load a new key pair into it, and
        /// CheckCertificate replaces that with the key XML it is given.
        /// </summary>
        static RSACryptoServiceProvider neatRsa = null;

        static ProductPackHelper()
        {
            neatRsa = new RSACryptoServiceProvider(2048);
        }

        public static string Init()
        {
            // Makes a new 2048-bit pair on each call, so each Pack signs with its own key and
            // ships the matching public key; ToXmlString(false) leaves out the private part.
            neatRsa = new RSACryptoServiceProvider(2048);
            return neatRsa.ToXmlString(false);
        }

        /// <summary>
        /// 获取文件的数字签名
        /// </summary>
        /// <param name="filePath">文件路径</param>
        /// <returns>数字签名</returns>
        public static SignModel GetFileSign(string filePath,bool rsa=true)
        {
            SignModel sm = null;
            using (FileStream fs = new FileStream(filePath, FileMode.Open, FileAccess.Read))
            {
                byte[] bytes = new byte[1024];
                List<byte> fileBytes = null;
                // The digest chains through the file: each round appends the read buffer to the
                // previous digest text and hashes again, so the result depends on every 1024-byte
                // block. An empty file gets the MD5 of no bytes.
                while (true)
                {
                    int readLength = fs.Read(bytes, 0, bytes.Length);
                    if (readLength == 0)
                    {
                        break;
                    }
                    if (fileBytes == null)
                    {
                        fileBytes = new List<byte>(bytes);
                    }
                    else
                    {
                        fileBytes.AddRange(bytes);
                    }
                    // After this line fileBytes holds only the UTF-8 text of the latest digest,
                    // not file content.
                    fileBytes = new List<byte>(Encoding.UTF8.GetBytes(EncryptHelper.MD5(fileBytes.ToArray())));
                }
                if (fileBytes == null)
                {
                    fileBytes = new List<byte>(Encoding.UTF8.GetBytes(EncryptHelper.MD5(new byte[0])));
                }
                if (fileBytes != null)
                {
                    // With rsa false, as UnPack uses when rehashing, no signing is done and RSA is
                    // empty.
                    sm = new SignModel() {Hash = Convert.ToBase64String(fileBytes.ToArray()) ,RSA= rsa? Convert.ToBase64String(RSAPrivateEncryption.PrivareEncryption(neatRsa, fileBytes.ToArray())):"" };
                }
            }
            return sm;
        }

        /// <summary>
        /// 校验文件
        /// </summary>
        /// <param name="fileHash">文件Hash值</param>
        /// <param name="fileRSA">文件签名</param>
        /// <param name="cer">公钥</param>
        /// <returns>校验是否通过</returns>
        public static bool CheckCertificate(string fileHash,string fileRSA,string cer)
        {
            try
            {
                // Loads the given key into the shared neatRsa and replaces the key it held before.
                neatRsa.FromXmlString(cer);
           
                // The signature is decrypted with the public key and re-encoded to Base64, so it
                // equals fileHash only if the matching private key signed those same digest bytes.
                var decryHash = Convert.ToBase64String(RSAPrivateEncryption.PublicDecryption(neatRsa, Convert.FromBase64String(fileRSA)));
                return fileHash == decryHash;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 产品打包
        /// </summary>
        /// <param name="dir">目录</param>
        /// <param name="zipFile">结果文件</param>
        public static void Pack(string dir,string zipFile)
        {
            // Removes any earlier zip at the target path before packing.
            if (File.Exists(zipFile))
            {
                File.Delete(zipFile);
            }

            string[] fileList = FileHelper.GetFiles(dir, null, true);
            if (fileList != null)
            {
                // dir is joined to "Certification\" by plain concatenation, so it must end with a
                // backslash. Earlier Certification output is left out of the signed list.
                fileList = fileList.Where(b => !b.Contains(dir + @"Certification\")).ToArray();
             }

            SignFileInfo fileHashInfo = new SignFileInfo();
            SignFileInfo fileRSAInfo = new SignFileInfo();

            // Must run before the loop so GetFileSign signs with the key whose public half is
            // saved below.
            string publickey = Init();
                  
            foreach (string fileName in fileList)
            {
                var model = GetFileSign(fileName);
                fileHashInfo.FileList
                    .Add(new SignInfo() { FileName = fileName.Replace(dir, ""), Digest = model.Hash });
                fileRSAInfo.FileList
                    .Add(new SignInfo() { FileName = fileName.Replace(dir, ""), Digest = model.RSA });
            }

            // The Certification folder lies inside dir, so the zip below includes the three files
            // written here.
            string buildDir = dir + @"Certification\";
            if(!Directory.Exists(buildDir))
            {
                Directory.CreateDirectory(buildDir);
            }

            SerializationHelper.Save(fileHashInfo, buildDir + @"FileInfo.a1");
            SerializationHelper.Save(fileRSAInfo, buildDir + @"Sign.TheKey");
            FileHelper.UpdateFile(buildDir + @"PublicKey.Mlx_pubkey", publickey);

            ZipHelper zip = new ZipHelper();
            zip.ZipFileFromDirectory(dir, zipFile, 0);
        }

        /// <summary>
        /// 解压文件
        /// </summary>
        /// <param name="zip">文件</param>
        /// <param name="dir">目录</param>
        /// <returns>检查结果</returns>
        public static string UnPack(string zip,string dir)
        {
            if (!File.Exists(zip))
            {
                return "zip 文件： " + zip + " 不存在 ";
            }

            ZipHelper zipHelper = new ZipHelper();
            zipHelper.UnZip(zip, dir); 

            string buildDir = dir + @"Certification\";
            try
            {
                var fileHashInfo = SerializationHelper.Load(typeof(SignFileInfo), buildDir + @"FileInfo.a1") as SignFileInfo;
                var fileRSAInfo = SerializationHelper.Load(typeof(SignFileInfo), buildDir + @"Sign.TheKey") as SignFileInfo;

                var cer =   FileHelper.ReadFile(buildDir + @"PublicKey.Mlx_pubkey");

                // The pairwise check runs only when both lists have the same count; otherwise the
                // loop below does all the checking.
                if (fileHashInfo.FileList.Count  == fileRSAInfo.FileList.Count)
                {
                    foreach(var mfInfo in fileHashInfo.FileList)
                    {
                        // Entries are matched by relative FileName, and a hash entry with no
                        // signature partner is skipped.
                        var sianItem = fileRSAInfo.FileList.FirstOrDefault(o=>o.FileName == mfInfo.FileName);
                        if(sianItem != null && ! CheckCertificate(mfInfo.Digest,sianItem.Digest,cer))
                        {
                            return "校验失败";
                        }
                    }                
                }

                foreach(var dInfo in fileRSAInfo.FileList)
                {
                    // Rehashes the extracted file without signing and checks that the stored
                    // signature decrypts to the new hash. A file changed after packing gives a
                    // different digest and stops the check with its name.
                    var nowInfo  = GetFileSign(dir + dInfo.FileName,false);
                    if(!CheckCertificate(nowInfo.Hash,dInfo.Digest,cer))
                    {
                        return "文件：" + dInfo.FileName + " 校验失败并被禁止使用！";
                    }
                }

                return "";

            }
            catch (Exception ex)
            {
                // Any exception while loading or checking comes back as its message instead of an
                // empty string.
                return ex.Message;
            }  
        }
     
    }
}
