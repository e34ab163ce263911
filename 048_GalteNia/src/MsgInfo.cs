/// <summary>
/// Carries one message's body, operation code, source and sender display name.
/// </summary>
public class MsgInfo
{
    public string Body;
    public CESEnum_IMesop ESop = 0;

    public string StopSesIds;
    public CESEnum_ImQSourceType SourceType;
    public string SourceId;
    public string FromDisp;
}
