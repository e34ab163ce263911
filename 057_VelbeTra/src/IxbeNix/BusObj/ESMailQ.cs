/*
 * Declares a BOSet subclass that holds the current SMTP settings, null until assigned.
 */
using System.Web;
using System.Net.Mail;

namespace IxbeNix.BusObj
{
    #region Out-BO 邮件任务队列
    public class ESMailQ : BOSet
    {
        #region new
        ESSmtpSetting m_CurSmtpParam = null;
        #endregion
    }
    #endregion
}
