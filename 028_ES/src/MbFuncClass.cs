/// <summary>
/// 名 c 称:MbFuncClass
/// 类 描 述:项目级栏目类
/// </summary>
public class MbFuncClass
{
    #region
    /// <summary>
    /// Backing fields for the properties below, which only store and return them. Value-type ids
    /// default to zero and the string fields to null until assigned.
    /// </summary>
    private int fmz;
    private string fna;
    private int fnb;
    private string fnc;
    private int fnd;

    /// <summary>
    /// fmz 类型：int
    /// </summary>
    public int FuncId { get => fmz; set => fmz = value; }
    /// <summary>
    /// fna 类型：varchar(50)
    /// </summary>
    public string FuncName { get => fna; set => fna = value; }
    /// <summary>
    /// fnb 类型：int
    /// </summary>
    public int LinkType { get => fnb; set => fnb = value; }
    /// <summary>
    /// fnc 类型：varchar(50)
    /// </summary>
    public string LinkId { get => fnc; set => fnc = value; }
    /// <summary>
    /// fnd 类型：int
    /// </summary>
    public int ClassId { get => fnd; set => fnd = value; }
    #endregion
}
