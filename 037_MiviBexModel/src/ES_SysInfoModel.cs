/*
 * Holds system-wide settings in one object: version, SMTP and email sender details, UseSms and
 * UseIm switches, login page text and images, OTP configuration and password rules. Switches are
 * ints, image and configuration payloads are byte arrays that stay null until set, and nothing
 * here validates any of them.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace MiviBex.Model
{
    public class ES_SysInfoModel
    {
        public int Id { get; set; }
        public DateTime UpdTime { get; set; }
        public string Version { get; set; }
        public int UseSmtp { get; set; }
        public string SmtpServer { get; set; }
        /// <summary>
        /// SmtpPort is an int that reads 0 until set; SmtpUseSsl and SmtpAuth are int switches
        /// rather than bools.
        /// </summary>
        public int SmtpPort { get; set; }
        public int SmtpAuth { get; set; }
        public int SmtpUseSsl { get; set; }
        public int SmtpMaxNum { get; set; }
        public string EmailSender { get; set; }
        public string EmailAddress { get; set; }
        public string EmailPassword { get; set; }
        public int UseSms { get; set; }
        public int UseIm { get; set; }
        public string Spec { get; set; }
        public string SysPwd { get; set; }
        public int TimeOut { get; set; }
        /// <summary>
        /// LoginImage, CustomIcon, OtpConf and LoginHeaderImage hold raw bytes; callers get null,
        /// not an empty array, when none was set.
        /// </summary>
        public byte[] LoginImage { get; set; }
        public string LoginNewsUrl { get; set; }
        public string LoginTitle { get; set; }
        public byte[] CustomIcon { get; set; }
        public int UseOtpAuth { get; set; }
        public string OtpConfName { get; set; }
        public byte[] OtpConf { get; set; }
        public int SavePwd { get; set; }
        public int UseNfs { get; set; }
        public byte[] LoginHeaderImage { get; set; }
        public string LoginWindowCaption { get; set; }
        public int RegUserEnabled { get; set; }
        public int ResetPwd { get; set; }
        public int HasLoginTitle { get; set; }
    }


}
