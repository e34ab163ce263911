/*
 * Holds one shared WXBizMsgCrypt, built from a WxInfo's Token, EncodingAESKey and CorpId, and uses
 * it to verify callback URLs. Initialize must run before VerifyUrl. Calling it again replaces the
 * shared instance for every caller in the process.
 */
#region

using System.Web;
using wxCrypt.Tencent;

#endregion

namespace ObmeNix.Models
{
    /// <summary>
    ///     企业微信工具类。
    /// </summary>
    public static class WxUtility
    {
        private static WXBizMsgCrypt m_oWxcpt;
        private static WxInfo m_oWxInfo;

        public static void Initialize(WxInfo wxinfo)
        {
            m_oWxInfo = wxinfo;
            m_oWxcpt = new WXBizMsgCrypt(m_oWxInfo.Token, m_oWxInfo.EncodingAESKey, m_oWxInfo.CorpId);
        }

        /// <summary>
        ///     验证URL。
        /// </summary>
        /// <param name="msgSig">签名。</param>
        /// <param name="timestamp">时间戳。</param>
        /// <param name="nonce">随机数。</param>
        /// <param name="echostr">返回的加密字符串。</param>
        /// <param name="rtnEchostr">解密后的字符串。</param>
        /// <returns>返回操作结果。</returns>
        public static int VerifyUrl(string msgSig, string timestamp, string nonce, string echostr, out string rtnEchostr)
        {
            var result = 0;
            // The output starts empty so callers get a defined value even when verification fails.
            rtnEchostr = "";
            // The library's status code comes back unchanged, with 0 meaning success; on success
            // rtnEchostr holds the decrypted echo string.
            result = m_oWxcpt.VerifyURL(msgSig, timestamp, nonce, echostr, ref rtnEchostr);
            return result;
        }
    }
}
