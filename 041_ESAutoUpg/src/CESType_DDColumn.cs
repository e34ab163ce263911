using System;

/// <summary>
/// 应用于嵌入字段列的描述，
/// </summary>
public class CESType_DDColumn
{
    /// <summary>
    /// Describes one embedded field column; all fields start empty or zero until filled.
    /// </summary>
    public String columnName = "";

    public String typeName = "";
    /// <summary>
    /// 数据库底层类型
    /// </summary>
    public int typeNumber = 0;
    /// <summary>
    /// 数据库底层类型
    /// </summary>
    public int Length = 0;
    public int scale = 0;
    public bool nullable = false;
    /// <summary>
    /// 数据库底层类型
    /// </summary>
    public String mapType = "";
    public CESEnum_BaseType baseType = CESEnum_BaseType.esBaseTypeNum;
}
