/*
 * Two classes made of public fields only. CESType_Im carries one queued item with its ids, body,
 * user, source, send state, target, error text and times. CESType_ImFilter carries criteria for
 * selecting such items.
 */
using System;
using CLDBCommon;

public class CESType_Im
{
    public int ImId;
    public int UserId;
    public int TaskId;
    public int AppId;
    public string ImBody;
    public string UserName;
    public string UserLogin;
    public DateTime CreTime;
    public DateTime SendTime;
    public CESEnum_ImQSourceType SourceType;
    public string SourceId;
    public CESEnum_ImQSendState State;
    public string ErrDesc;
    public CESEnum_ImQTarget Target;
    public string FromDisp;
    public string Db     ;
    public int TargetEnable;
}
public class CESType_ImFilter
{
    public CESEnum_ImQTarget Target ;
    public CESEnum_ImQSendState State;
    /// <summary>
    /// StartDate and EndDate default to the same fixed value, Content to empty and SourceType to
    /// none, while Target and State take their enum defaults.
    /// </summary>
    public DateTime StartDate  = new DateTime(1900,1,1);
    public DateTime EndDate = new DateTime(1900, 1, 1);
    public string Content = "";
    public CESEnum_ImQSourceType SourceType  = CESEnum_ImQSourceType.none;
}
