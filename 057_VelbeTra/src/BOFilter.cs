using System.Collections.Generic;

/// <summary>
/// Filter condition for one field: an operator plus the value or values that operator needs.
/// </summary>
public class BOFilter
{
    /// <summary>
    /// 運算子如： 
    /// =, !=,<>,>,>=,<,<=,like,between,in (大小寫皆可,不分)
    /// </summary>
    public string op { get; set; }
    /// <summary>
    /// 單一值(用於＝，!＝，<>，>，=>，<，<=..等運算子)
    /// </summary>
    public object val1 { get; set; }
    /// <summary>
    ///（用於between運算子)
    /// </summary>
    public object val2 { get; set; }
    /// <summary>
    /// 陣列(用於in運算子)
    /// </summary>
    public List<object> vals { get; set; }


    /// <summary>
    /// These private fields are separate storage; the public auto-properties above do not read or
    /// write them.
    /// </summary>
    private List<object> m_aValList;
    private string m_sOp;
    /// <summary>
    /// 單一值(用於＝，!＝，<>，>，=>，<，<=..等運算子)
    /// </summary>
    private object m_val1;
    /// <summary>
    /// 第二個值(用於between運算子)
    /// </summary>
    private object m_val2;
}
