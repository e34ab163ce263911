// Stand-in for the WeChat Work callback crypto library (assembly wxCrypt), which is not served: the two members the
// web apps call, written from the callback protocol. A message is signed with SHA1 over the sorted token, timestamp,
// nonce and cipher text; the cipher text is Base64 of AES-256-CBC (key = Base64 of EncodingAESKey + "=", IV = first
// 16 key bytes, PKCS#7 padding to 32) over 16 random bytes, the 4-byte big-endian message length, the message and the
// corp id. Return values: 0 ok, -40001 bad signature, -40002 bad XML, -40007 decryption failed, -40005 other corp id.
using System;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace wxCrypt.Tencent
{
    public class WXBizMsgCrypt
    {
        private readonly string m_sToken;
        private readonly string m_sEncodingAESKey;
        private readonly string m_sCorpID;

        public WXBizMsgCrypt(string sToken, string sEncodingAESKey, string sCorpID)
        {
            m_sToken = sToken;
            m_sEncodingAESKey = sEncodingAESKey;
            m_sCorpID = sCorpID;
        }

        public int VerifyURL(string sMsgSignature, string sTimeStamp, string sNonce, string sEchoStr, ref string sReplyEchoStr)
        {
            if (Signature(sTimeStamp, sNonce, sEchoStr) != sMsgSignature) return -40001;
            return Decrypt(sEchoStr, ref sReplyEchoStr);
        }

        public int DecryptMsg(string sMsgSignature, string sTimeStamp, string sNonce, string sPostData, ref string sMsg)
        {
            string encrypt;
            try
            {
                var doc = new XmlDocument();
                doc.LoadXml(sPostData);
                encrypt = doc.DocumentElement.SelectSingleNode("Encrypt").InnerText;
            }
            catch (Exception) { return -40002; }
            if (Signature(sTimeStamp, sNonce, encrypt) != sMsgSignature) return -40001;
            return Decrypt(encrypt, ref sMsg);
        }

        private string Signature(string timeStamp, string nonce, string encrypt)
        {
            var parts = new[] { m_sToken, timeStamp, nonce, encrypt };
            Array.Sort(parts, StringComparer.Ordinal);
            using (var sha = SHA1.Create())
                return string.Concat(sha.ComputeHash(Encoding.ASCII.GetBytes(string.Concat(parts))).Select(b => b.ToString("x2")));
        }

        private int Decrypt(string cipherText, ref string msg)
        {
            byte[] plain;
            try
            {
                byte[] key = Convert.FromBase64String(m_sEncodingAESKey + "=");
                using (var aes = Aes.Create())
                {
                    aes.Key = key;
                    aes.IV = key.Take(16).ToArray();
                    aes.Mode = CipherMode.CBC;
                    aes.Padding = PaddingMode.None;
                    byte[] data = Convert.FromBase64String(cipherText);
                    plain = aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length);
                }
                int pad = plain[plain.Length - 1];
                if (pad < 1 || pad > 32) pad = 0;
                int len = IPAddress.NetworkToHostOrder(BitConverter.ToInt32(plain, 16));
                msg = Encoding.UTF8.GetString(plain, 20, len);
                string corpId = Encoding.UTF8.GetString(plain, 20 + len, plain.Length - pad - 20 - len);
                if (corpId != m_sCorpID) return -40005;
            }
            catch (Exception) { return -40007; }
            return 0;
        }
    }
}
