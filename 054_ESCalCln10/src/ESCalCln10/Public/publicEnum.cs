namespace ESCalCln10.Public
{
    /// <summary>
    /// 基本数据类型
    /// </summary>
    public enum CESEnum_BaseType
    {
        /// <summary>
        /// 数值型
        /// </summary>
        esBaseTypeNum = 1,
        /// <summary>
        /// 字符型
        /// </summary>
        esBaseTypeString,
        /// <summary>
        /// 日期型
        /// </summary>
        esBaseTypeDate,
        /// <summary>
        /// 图片型
        /// </summary>
        esBaseTypePic = 6,
        /// <summary>
        /// 超链接型
        /// </summary>
        esBaseTypeLink,
        /// <summary>
        /// 纯文本型
        /// </summary>
        esBaseTypeNText,
        /// <summary>
        /// 概要报表模板
        /// </summary>
        esBaseTypeFpTmp = 11,
    }

    /// <summary>
    /// 表样、表头枚举
    /// </summary>
    public enum CESEnum_TabStyle
    {
        /// <summary>
        /// Values 1 to 4 are stored in the layout's "s" attribute, so renumbering would break stored layouts.
        /// </summary>
        unknown = 0,
        /// <summary>
        /// 简单表头（横向）单维 垂直方向拥有一个单一的标题。
        /// </summary>
        simple = 1,
        /// <summary>
        /// 基本纵向低维 垂直方向为每个记录拥有单一的一行。
        /// </summary>
        byRow,
        /// <summary>
        /// 基本横向低维 横向方向为每个记录拥有单一的一列。
        /// </summary>
        byCol,
        /// <summary>
        /// 交叉型表，一般是ET表。
        /// </summary>
        cross,
    }

    /// <summary>
    /// 交叉表字段的表头标记（字段的 "hm" 属性）：0 为数据点。
    /// </summary>
    public enum CESEnum_HmType
    {
        /// <summary>
        /// 行表头
        /// </summary>
        esRowHead = 1,
        /// <summary>
        /// 列表头
        /// </summary>
        esColHead = 2,
    }
}
