using System;
using System.Security.Cryptography;
using BriroDor.Public;

namespace MiviBex.Common
{
    /// <summary>
    /// Encrypts settings and session files with the database key of EsSecurity (native ESCApi.dll).
    /// Where ESCApi.dll is not installed, the text passes unchanged, so the settings then hold it
    /// in plain text.
    /// </summary>
    public static class EncryptHelper
    {
        public static string EncryptMessage(string message)
        {
            try { return EsSecurity.EncryptMessage(message, EsSecurity.KeyDbPwd()); }
            catch (DllNotFoundException) { return message; }
        }

        public static string DecryptMessage(string cipher)
        {
            try { return EsSecurity.DecryptMessage(cipher, EsSecurity.KeyDbPwd()); }
            catch (DllNotFoundException) { return cipher; }
        }

        /// <summary>
        /// MD5 of the bytes, as 32 lowercase hex digits.
        /// </summary>
        public static string MD5(byte[] bytes)
        {
            return bytes.ToMD5Hash();
        }
    }

    /// <summary>
    /// 3DES (ECB, PKCS7, key from the MD5 of the key text) and MD5 for UtilExtend's signed bodies.
    /// </summary>
    public static class CryptHelper
    {
        static TripleDES Create(string key)
        {
            var des = TripleDES.Create();
            des.Key = System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(key));
            des.Mode = CipherMode.ECB;
            return des;
        }

        public static string Encrypt3DESToBase64(string body, string key)
        {
            byte[] data = System.Text.Encoding.UTF8.GetBytes(body);
            using (var des = Create(key))
                return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length));
        }

        public static string Decrypt3DESFromBase64(string body, string key)
        {
            byte[] data = Convert.FromBase64String(body);
            using (var des = Create(key))
                return System.Text.Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length));
        }

        public static byte[] MD5(string str)
        {
            return System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(str));
        }

        public static string ToBase64(byte[] data)
        {
            return Convert.ToBase64String(data);
        }
    }
}
