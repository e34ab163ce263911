/*
 * Sends email using sender settings read from configuration. The static constructor loads the SMTP
 * host, sender address, password and port once through ConfigHelper, and both sending paths use
 * these shared values. SendEmail builds a System.Net.Mail message with comma-separated recipients
 * and optional file attachments, and logs any failure instead of throwing. SendQQEMail uses the
 * older System.Web.Mail API with CDO fields and reports success as a bool.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Text;

namespace MiviBex.Common
{
    /// <summary>
    /// 邮件帮助类
    /// </summary>
    public class MailHelper
    {
        //发送的 SMTP主机
        private static string smtpHost = string.Empty;
        //发送的邮件地址
        private static string emailAddress = string.Empty;
        //发送的邮箱密码
        private static string emailPassword = string.Empty;
        //发送的端口号一般为25
        private static int sendPort = 0;

        /// <summary>
        /// 构造
        /// </summary>
        static MailHelper()
        {
            // Runs once per AppDomain, so changes to these config keys take effect only after a
            // restart.
            smtpHost = ConfigHelper.GetValue("MailHost");
            emailAddress = ConfigHelper.GetValue("EmailAddress");
            emailPassword = ConfigHelper.GetValue("EmailPassword");
            sendPort = ConfigHelper.GetInt32Value("SendPort");
        }

        #region 发送电子邮件，可以发送附件，如果不需要调用前两个重载方法即可

        /// <summary>
        /// 发送电子邮件，可以发送附件，如果不需要调用前两个重载方法即可
        /// </summary>
        /// <param name="strto">多个收件人以','逗号分隔</param>
        /// <param name="strSubject">邮件主题</param>
        /// <param name="strBody">邮件正文</param>
        /// <param name="isHtmlFormat">正文是否是 Html格式</param>
        public static void SendEmail(string strto, string strSubject, string strBody, bool isHtmlFormat)
        {
            // Passes an empty list, so no attachments are added.
            SendEmail(strto, strSubject, strBody, isHtmlFormat, new ArrayList());
        }

        /// <summary>
        /// 发送电子邮件，可以发送附件，如果不需要调用前两个重载方法即可
        /// </summary>
        /// <param name="strto">多个收件人以','逗号分隔</param>
        /// <param name="strSubject">邮件主题</param>
        /// <param name="strBody">邮件正文</param>
        /// <param name="isHtmlFormat">正文是否是 Html格式</param>
        /// <param name="files">附件的绝对路径</param>
        public static void SendEmail(string strto, string strSubject, string strBody, bool isHtmlFormat, ArrayList files)
        {
            try
            {
                SmtpClient smtpClient = new SmtpClient(smtpHost, sendPort);
                // Setting UseDefaultCredentials to false keeps the process account from being
                // sent, so the configured address and password are the login.
                smtpClient.UseDefaultCredentials = false;
                //发件人邮箱密码
                smtpClient.Credentials = new System.Net.NetworkCredential(emailAddress, emailPassword);
                smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network;
                //实例化邮件类
                MailMessage mailMsg = new MailMessage();

                // A malformed EmailAddress setting makes MailAddress throw here, and the catch
                // below handles it like any other send failure.
                mailMsg.From = new MailAddress(emailAddress);
                //邮件接收人，多个收件人以','逗号分隔
                foreach (string to in strto.Split(','))
                {
                    // Empty pieces from a doubled or trailing comma are skipped, so "x,,y," yields
                    // the two recipients x and y.
                    if (!string.IsNullOrEmpty(to))
                    {
                        mailMsg.To.Add(new MailAddress(to));
                    }
                }
                //初始化邮件体
                mailMsg.Body = strBody;
                mailMsg.Subject = strSubject;
                mailMsg.BodyEncoding = Encoding.UTF8;
                mailMsg.IsBodyHtml = isHtmlFormat;
                //添加附件
                if (files != null)
                {
                    foreach (object file in files)
                    {
                        // Paths that do not exist are skipped without error, so the mail still
                        // goes out without that file.
                        if (File.Exists(ConvertHelper.ToString(file)))
                        {
                            mailMsg.Attachments.Add(new Attachment(file.ToString()));
                        }
                    }
                }
                // Send blocks until the server accepts or rejects the message; a rejection throws
                // into the catch below.
                smtpClient.Send(mailMsg);
                smtpClient.Dispose();

            }
            catch (Exception e)
            {
                // Errors are logged, not rethrown, so the caller cannot tell a failed send from a
                // sent one.
                LogHelper.Error("Host:" + smtpHost + ",Email:" + emailAddress + ",To:" + strto + ",Subject:" + strSubject + ",isHtmlFormat:" + isHtmlFormat + ",ERROR:", e);
            }
        }

        #endregion


        /// <summary>
        /// 发送QQ邮件
        /// </summary>
        /// <param name="to"></param>
        /// <param name="subject"></param>
        /// <param name="body"></param>
        public static bool SendQQEMail(string to, string subject, string body)
        {
            // Unlike SendEmail, the recipient string is assigned whole and the body is always
            // HTML.
            System.Web.Mail.MailMessage mailMsg = new System.Web.Mail.MailMessage();

            mailMsg.To = to;
            //邮件接收人
            mailMsg.From = emailAddress;
            //邮件发送人

            mailMsg.Subject = subject;
            mailMsg.BodyFormat = System.Web.Mail.MailFormat.Html;
            mailMsg.Body = body;

            // System.Web.Mail has no properties for these settings, so CDO configuration fields
            // carry them: authentication with the sender address and password, and the port.
            mailMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1");
            mailMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", mailMsg.From);

            mailMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", emailPassword);
            mailMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", sendPort);
            //发送端口

            mailMsg.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusing", "2");

            // SmtpServer is static, so setting it here changes the server for every
            // System.Web.Mail send in the process.
            System.Web.Mail.SmtpMail.SmtpServer = smtpHost;
            //设置SMTP服务器
            try
            {
                System.Web.Mail.SmtpMail.Send(mailMsg);
            }
            catch (Exception e)
            {
                // Returns false after logging, with the recipient, subject and body in the log
                // text.
                LogHelper.Error("Send Email to " + to + "  raise a error. error message is " + subject + "  .error body is " + body + "  .", e);
                return false;
            }

            return true;
        }
    }
}
