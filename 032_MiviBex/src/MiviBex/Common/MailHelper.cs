/*
 * Sends mail through an SMTP server, account and port that are read from configuration when the
 * class is first used. SendEmail builds a System.Net.Mail message with comma-separated recipients
 * and optional file attachments. SendQQEMail uses the older System.Web.Mail API and passes
 * authentication, port and SSL as CDO fields. Both log failures through LogHelper instead of
 * throwing them.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Text;
using System.Web.Mail;

namespace MiviBex.Common
{
    public class MailHelper
    {
        private static string SmtpHost;
        private static string UserName;
        private static string Password;
        private static int Port;

        /// <summary>
        /// The settings are read only here, once per app domain, so configuration changes after
        /// first use are not picked up.
        /// </summary>
        static MailHelper()
        {
            SmtpHost = string.Empty;
            UserName = string.Empty;
            Password = string.Empty;
            Port = 0;

            SmtpHost = ConfigHelper.GetValue("MailServer");
            UserName = ConfigHelper.GetValue("MailUserName");
            Password = ConfigHelper.GetValue("MailPassword");
            Port = ConfigHelper.GetInt32Value("MailPort");
        }

        public static void SendEmail(string strto, string strSubject, string strBody, bool isHtmlFormat)
        {
            // An empty list means no attachments.
            SendEmail(strto, strSubject, strBody, isHtmlFormat, new ArrayList());

        }
        public static void SendEmail(string strto, string strSubject, string strBody, bool isHtmlFormat,  ArrayList files)
        {
            try {
                SmtpClient smtp = new SmtpClient(SmtpHost, Port);
                smtp.UseDefaultCredentials = false;
                smtp.Credentials = new NetworkCredential(UserName, Password);
                smtp.DeliveryMethod = SmtpDeliveryMethod.Network;

                System.Net.Mail.MailMessage mmsg = new System.Net.Mail.MailMessage();
                //微软推荐 直接用用户名而不用昵称这样可以减少垃圾邮件的文字评分
                mmsg.From = new System.Net.Mail.MailAddress(UserName);
                // Empty entries are skipped, so "a@x,,b@x" gives two recipients. A malformed entry
                // makes MailAddress throw, and then the whole send is logged and dropped.
                foreach (string strItem in strto.Split(','))
                {
                    if (!string.IsNullOrEmpty(strItem))
                    {
                        mmsg.To.Add(new MailAddress(strItem));
                    }
                }

                mmsg.Body = strBody;
                mmsg.Subject = strSubject;
                mmsg.BodyEncoding = Encoding.UTF8;
                mmsg.IsBodyHtml = isHtmlFormat;
                if (files != null)
                {
                    foreach (object o in files)
                    {
                        // Each item is turned into a path string, and a path that does not exist
                        // is left out without failing the send.
                        if (File.Exists(ConvertHelper.ToString(o)))
                        { mmsg.Attachments.Add(new Attachment(o.ToString())); }
                    }
                }
                // A failure here lands in the catch below, which logs host, account, recipients
                // and subject; the caller gets no signal.
                smtp.Send(mmsg);
                smtp.Dispose();
            }
            catch (Exception ex)
            { LogHelper.Error("SendEmail(" + SmtpHost + "," + UserName + "," + strto + "," + strSubject + "," + isHtmlFormat + ")", ex); }
        }
        public static bool SendQQEMail(string to, string subject, string body)
        {
            System.Web.Mail.MailMessage mm = new System.Web.Mail.MailMessage();
            mm.To = to;
            mm.From = UserName;
            mm.Subject = subject;
            mm.BodyFormat = MailFormat.Html;//邮件的isBodyHtml  
            mm.Body = body;//body为发送的文字或者html文本  
            mm.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1");//basic (clear text) authentication  
            mm.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", mm.From);
            mm.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", Password);
            mm.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", Port);
            mm.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpusessl", "true");
            //下段是发送邮件  
            SmtpMail.SmtpServer = SmtpHost; //设置邮件服务器  
            // SmtpServer is a static setting of SmtpMail, so it is assigned before each send. The
            // method returns false after logging a failure, otherwise true.
            try
            { SmtpMail.Send(mm); }
            catch (Exception ex)
            { LogHelper.Error("SendQQEMail(" + to + "," + subject + "," + body + ")", ex); return false; }
            return true;
        }  
    }
}
