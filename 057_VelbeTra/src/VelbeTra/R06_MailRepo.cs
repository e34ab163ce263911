/*
 * Email records and a query filter: CESType_mail holds one message with type, recipients, subject,
 * body, state and send result; CESType_mailFilter holds search criteria.
 */
using System;
using CLDBCommon;

namespace VelbeTra
{
    /// <summary>
    /// 邮件对象
    /// </summary>
    public class CESType_mail : BOItem
    {
        public string Id;
        public CESEnum_mailType EmType;
        public string MailTo;
        public string Subject;
        public string Body;
        public CESEnum_mailState State;
        public int AppId;
        public string WiId;
        public DateTime SendTime;
        public string SendResult;
        public string RcId;
    }

    /// <summary>
    /// 邮件查询条件
    /// </summary>
    public class CESType_mailFilter
    {
        public DateTime startDate;
        public DateTime endDate;
        public string mailTo;
        public string subject;
        public string body;
        /// <summary>
        /// state is a value type, so an unset filter reads as mailWait (0), not mailAll.
        /// </summary>
        public CESEnum_mailState state;
    }
}
