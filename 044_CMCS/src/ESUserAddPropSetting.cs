/// <summary>
/// 用户数据表-扩展属性设置
/// </summary>
public class ESUserAddPropSetting : BOItem
{
    /// <summary>
    /// 数据表ID
    /// </summary>
    public int DtId = 0;

    /// <summary>
    /// 数据表名称
    /// </summary>
    public string DtName = "";
    /// <summary>
    /// ID
    /// </summary>
    public int Id
    {
        get;
        internal set;
    }
    /// <summary>
    /// 原Id
    /// </summary>
    public int SavedId
    {
        get;
        internal set;
    }
    /// <summary>
    /// 名称
    /// </summary>
    public string Name = "";
    /// <summary>
    /// 原名称
    /// </summary>
    public string SavedName
    {
        get;
        internal set;
    }
    /// <summary>
    /// 序号
    /// </summary>
    public int No = 0;
    /// <summary>
    /// 数据类型
    /// </summary>
    public string DataType = "";
    /// <summary>
    /// 基本数据类型
    /// </summary>
    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;
    /// <summary>
    /// 内部类型
    /// </summary>
    public string InnerType = "";
    /// <summary>
    /// 原“内部类型”
    /// </summary>
    public string SavedInnerType
    {
        get;
        internal set;
    }
    /// <summary>
    /// 长度
    /// </summary>
    public int L = 0;
    /// <summary>
    /// 不能为空
    /// </summary>
    public bool NotNull = false;

    /// <summary>
    /// 是主键
    /// </summary>
    public bool IsPk = false;

    /// <summary>
    /// 图片类型
    /// </summary>
    public string PicType = "";
    /// <summary>
    /// 表达式
    /// </summary>
    public string Expr = "";
    /// <summary>
    /// 小数点个数
    /// </summary>
    public int D = 0;
    /// <summary>
    /// 默认值
    /// </summary>
    public string DefaultVal = "";
    /// <summary>
    /// 绑定的标准字段ID
    /// </summary>
    public int StdId = 0;
    /// <summary>
    /// 绑定的标准字段名称
    /// </summary>
    public string StdName = "";
    /// <summary>
    /// 绑定的标准字段的得到实际属性名称
    /// </summary>
    public string RealName
    {
        get;
        set;
    }

    /// <summary>
    /// 是否是身份证
    /// </summary>
    public bool IsIdentity
    {
        get;
        internal set;
    }

    /// <summary>
    /// 保存以后的事件
    /// </summary>
    internal override void RefreshByDB_()
    {
        // Captures the persisted state so later edits to Id, Name or InnerType can be compared
        // against what is stored; these Saved* values change only here or via internal setters.
        this.SavedId = this.Id;
        this.SavedName = this.Name;
        this.SavedInnerType = this.InnerType;
        // Set last, after the snapshot, so the item counts as existing in the database only once
        // its saved values match the current ones.
        this.ExistsInDB = true;
    }
}

/// <summary>
/// 用户数据表-扩展属性设置列表
/// </summary>
public class ESUserAddPropSettings : BOList<ESUserAddPropSetting>
{
    /// <summary>
    /// 根据实际属性名称在列表中查找扩展属性设置
    /// </summary>
    /// <param name="realName">实际属性名称</param>
    /// <returns>扩展属性设置</returns>
    public ESUserAddPropSetting FindByRealName(string realName)
    {
        ESUserAddPropSetting setting = null;
        for (int i = 0; i < this.Count; i++)
        {
            setting = this[i];
            // string.Equals is an ordinal, case-sensitive match; two nulls compare equal, so a
            // null realName matches the first setting whose RealName is unset.
            if (string.Equals(setting.RealName, realName))
            {
                // Returns the first match only; duplicate RealName values later in the list are
                // never reached.
                return setting;
            }
        }
        // Null means no match, including on an empty list; callers must check before use.
        return null;
    }
}
