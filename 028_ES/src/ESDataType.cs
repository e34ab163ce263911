/// <summary>The data type of a word template's parameter (ES_WordParam.ParamType), as ESTmpWordRepo tags it: [S], [N], [D].</summary>
public enum ESDataType
{
    String = 1,
    Number = 2,
    Date = 3
}
