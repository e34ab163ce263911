/*
 * Holds one mail record with its type, recipient, content, state, send time and send result, plus
 * a separate filter object for querying mails.
 */
using System;
using CLDBCommon;

public class CESType_mail : BOItem {
    public string Id = "";
    public CESEnum_mailType EmType;
    public string MailTo = "";
    public string Subject = "";
    public string Body = "";
    public string WiId = ""; //业务流水号
    public CESEnum_mailState State;
    public int AppId;
    public DateTime SendTime;
    public string SendResult = "";
    public string RcId = "";//工作流上下文ID
    internal override void RefreshByDB_() { }
}
public class CESType_mailFilter {
    /// <summary>
    /// Both dates start at the same fixed 1900 value, and the text fields start empty.
    /// </summary>
    public DateTime startDate = new DateTime(1900, 1, 1);
    public DateTime endDate = new DateTime(1900, 1, 1);
    public string mailTo = "";
    public string subject = "";
    public string body = "";
    public CESEnum_mailState state = CESEnum_mailState.mailAll;
}
