using CLDBCommon;
using System.Linq;

/// <summary>
/// 数据类型
/// </summary>
public class ESDataDomain : BOItem
{
    internal override void RefreshByDB_()
    {
        // Called after a successful save, so Name_0 holds the last saved name, and a rename shows
        // up as Name differing from Name_0.
        Name_0 = Name;
    }

    public bool Used { get; internal set; }		 /*是否被使用了*/
    public int Id { get; internal set; } /*数据类型ID*/
    public string Name { get; set; } /*数据类型名称*/
    public string Name_0 { get; internal set; } /*数据类型名称(原始拷贝)*/
    public CESEnum_BaseType BaseType { get; set; } /*数据类（基本）型*/
    public int DataLen { get; set; } /*长度*/
    public int DataDec { get; set; } /*小数位数*/
    public string InnerType { get; set; } /*内涵类型*/
    /// <summary>
    /// InnerType_0 is not set by the snapshot method, so it changes only where other code assigns
    /// it.
    /// </summary>
    public string InnerType_0 { get; internal set; } /*数据类型内涵类型(原始拷贝)*/
    public bool IsIdentity { get; set; } /*是否自动增长*/
    public bool OtherCanDesign { get; set; } /*其它用户可设计*/
    public string Description { get; set; } /*描述*/
    public int UsedNum { get; internal set; } /*使用次数*/
    public string MatchPattern { get; set; } /*匹配条件*/
    public bool PreDefined { get; internal set; } /*预定义的数据类型，不能修改*/
    public bool IsUrl { get; set; } /*是否Url*/
    public string FileSizeLimit { get; set; } /*文件大小限制*/
    public string FileExt { get; set; } /*文件扩展名*/
    public CESEnum_TimeFmt TimeFmt { get; set; } /*时间格式*/
    public CESEnum_LocType LocType { get; set; } /*地域类型*/
    public bool Is2dBarcode { get; set; } /*是否为二维码*/
    public bool IsSignature { get; set; } /*是否为签名字段*/
    public bool IsMulti { get; set; }
    public string IgnoreChar { get; set; } /*忽略字符*/
    public bool IsOCR { get; set; }/*是否为OCR字段*/
    public bool AutoCompress { get; set; }/*AutoCompress*/

    /// <summary>
    /// Whether the field name is one of the domain's match words (MatchPattern, a comma list), ignoring case.
    /// </summary>
    public static bool IsFitKeyType(ESDataDomain dd, string fldName)
    {
        return MatchWords(dd).Any(w => string.Equals(w, fldName.Trim(), System.StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>
    /// Whether one of the domain's match words appears anywhere in the field name, ignoring case (the designer's
    /// default typing of a new field).
    /// </summary>
    public static bool IsFitType(ESDataDomain dd, string fldName)
    {
        return MatchWords(dd).Any(w => fldName.IndexOf(w, System.StringComparison.OrdinalIgnoreCase) >= 0);
    }

    /// <summary>
    /// The first domain whose match words fit the field name (a whole word before a part), or null.
    /// </summary>
    public static ESDataDomain GetTypeIndex(ESDataDomains dds, string fldName)
    {
        return dds.FirstOrDefault(d => IsFitKeyType(d, fldName)) ?? dds.FirstOrDefault(d => IsFitType(d, fldName));
    }

    private static string[] MatchWords(ESDataDomain dd)
    {
        return (dd.MatchPattern ?? "").Split(new[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries);
    }

    /// <summary>
    /// By default a new data type is a numeric int that other users can design and that is not
    /// predefined.
    /// </summary>
    public ESDataDomain()
    {
        Used = false;
        Id = 0;
        Name = "";
        Name_0 = "";
        BaseType = CESEnum_BaseType.esBaseTypeNum;
        DataLen = 0;
        DataDec = 0;
        InnerType = "int";
        IsIdentity = false;
        OtherCanDesign = true;
        Description = "";
        UsedNum = 0;
        MatchPattern = "";
        PreDefined = false;
        IsUrl = false;
        FileSizeLimit = "";
        FileExt = "";
        TimeFmt = CESEnum_TimeFmt.DateOrTime;
        LocType = CESEnum_LocType.other;
        Is2dBarcode = false;
        IsSignature = false;
        IsOCR = false;
        IgnoreChar = "";
        AutoCompress = false;

    }
}

public class ESDataDomains : BOList<ESDataDomain>
{
    /// <summary>
    /// Returns the first data type whose InnerType matches exactly, with a case-sensitive compare,
    /// or null if none matches.
    /// </summary>
    public ESDataDomain GetByInnerType(string innerType)
    {
        return this.FirstOrDefault((m) => { return m.InnerType == innerType; });
    }
}
