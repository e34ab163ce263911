/// <summary>
/// Plain data holders. WordData carries a value with its base type, time format and format string,
/// and prints as the type and value joined by '|'. MergeRowCol stores one row and column pair.
/// </summary>
public class WordData
{
    public CESEnum_BaseType BaseType { get; set; }
    public CESEnum_TimeFmt TimeFmt { get; set; }
    public object Val { get; set; }

    public string DataFormat { get; set; }

    public WordData()
    {

    }
    public WordData(CESEnum_BaseType bsType, CESEnum_TimeFmt timeFmt, object val)
    {
        BaseType = bsType;
        TimeFmt = timeFmt;
        Val = val;
    }

    public override string ToString()
    {
        return BaseType + "|" + Val;
    }
}
public class MergeRowCol
{
    public int Row { get; set; }
    public int Col { get; set; }

    public MergeRowCol(int row, int col)
    {
        Row = row;
        Col = col;
    }
}
