/*
 * Holds SMTP sending parameters as public fields: server, port, SSL flag, account credentials,
 * sender address, nickname and a maximum count.
 */
namespace IxbeNix.BusObj
{
    /// <summary>
    /// SMTP发送参数
    /// </summary>
    public class ESSmtpSetting
    {
        public bool UseSmtp;
        public string SmtpServer;
        public int SmtpPort;
        public int SmtpAuth;
        public bool UseSSL;
        public string EmailAccount;
        public string EmailAddress;
        public string EmailPassword;
        public int SmtpMaxNum;
        public string NickName;
    }
}
