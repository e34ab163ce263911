/// <summary>Numeric constants written into SQL text (flag columns such as ES_BIDashBoard.OnlinePublish).</summary>
public static class ESConst_Constant
{
    public const int i1 = 1;
}
