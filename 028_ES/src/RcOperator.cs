/// <summary>
/// Pairs an RcId with an operator; cRcOperators keeps such pairs keyed by their RcId.
/// </summary>
public class CESType_RcOperator
{
    public string RcId = "";
    public CESType_Operator opUser = new CESType_Operator();
}

public class cRcOperators : BOList<CESType_RcOperator>
{
    public void Add(CESType_RcOperator item)
    {
        base.Add(item.RcId, item, 0);
    }
}
