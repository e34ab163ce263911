/// <summary>State of a BI dashboard (ES_BIDashBoard.Status): 1 is the normal, enabled one.</summary>
public enum CESEnum_BIConfigStatus
{
    normal = 1
}
