/// <summary>
/// State of a case record (ES_RepCase.State) as cProcInstRepo._CopyCase names it: a case copied for a joint
/// task is in effect while its process runs (1, the state the case queries select).
/// </summary>
public enum CESEnum_rcState
{
    rcDoing = 1
}
