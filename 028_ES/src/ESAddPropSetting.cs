using System;


/// <summary>
/// 表字段属性设置
/// </summary>
public class ESAddPropSetting : BOItem
{
    // table field || table var
    public int DtId;
    public string DtName = "";

    public string Name = "";
    public int Id { get; internal set; }

    public int No, L;

    public string DataType = "";

    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;

    public string InnerType = "";
    public bool IsIdentity { get; internal set; }
    public bool NotNull, IsPk;

    public string PicType = "";
    public int D, StdId;
    public string StdName = "";
    public string Expr = "";
    public string DefaultVal = "";
    public bool PersonalCanUpd;
    public bool ShowInList;
    /// <summary>Whose property it is (CESEnum_BelongType, set by ESAddPropSettingRepo.GetAll); DataSource the same as BOBase_GOB's object type.</summary>
    public int BelongType;
    public int DataSource { get { return BelongType; } }
    /// <summary>The fill standard of the property (StdId) as text.</summary>
    public string FillStdIds { get { return StdId.ToString(); } }
    /// <summary>Kept out of lists, kind of database column, and locking: the settings tables hold none of them (all off).</summary>
    public bool IsForbidden;
    public int DbType;
    public CESEnum_LckType LckType;

    //DB struc name
    private string _RealName;

    public string RealName
    {
        set
        {
            _RealName = value;
        }
        get
        {
            return _RealName;
        }
    }

    /// <summary>
    /// Extra fields are recognised by an "APF" prefix after either a bracket or a double quote.
    /// RealName must not be null here.
    /// </summary>
    public bool IsAddPropFld
    {
        get
        {
            return RealName.StartsWith("[APF") || RealName.StartsWith("\"APF");
        }
    }

    /// <summary>
    /// Strips the first and last character, the quote pair. It needs RealName to have at least 2
    /// characters, or Substring throws.
    /// </summary>
    public string RealName_1
    {
        get
        {
            return RealName.Substring(1, RealName.Length - 2);
        }
    }

    #region 保存在meta文件中的属性－方便获取到SvrProc函数中来／导出数据中给客户端用
    public int Id_0 { get; internal set; }
    public string Name_0 { get; internal set; }
    public string InnerType_0 { get; internal set; }
    #endregion

    /// <summary>
    /// Stores the current Id, Name and InnerType in the _0 copies and marks the item as already
    /// saved in the database.
    /// </summary>
    internal override void RefreshByDB_()
    {
        Id_0 = Id;
        Name_0 = Name;
        InnerType_0 = InnerType;
        ExistsInDB = true;
    }


}


/// <summary>Whose added property a setting is.</summary>
public enum CESEnum_BelongType
{
    User = 0,
    Dept = 1
}

/// <summary>How a property's value is locked while it is edited.</summary>
public enum CESEnum_LckType
{
    Optimistic = 0,
    Pessimistic = 1
}

/// <summary>The object types an added property belongs to (ESAddPropSetting.DataSource); no setting here is of type Xq.</summary>
public static class BOBase_GOB
{
    public const int ObjType_User = (int)CESEnum_BelongType.User;
    public const int ObjType_Dept = (int)CESEnum_BelongType.Dept;
    public const int ObjType_Xq = 2;
}

public class ESAddPropSettings : BOList<ESAddPropSetting>
{
    /// <summary>
    /// Compares against the unquoted name, case sensitive, and returns the first match or null.
    /// </summary>
    internal ESAddPropSetting FindByRealName(string realName)
    {
        ESAddPropSetting reVar = null;
        for (int i = 0; i < Count; i++)
        {
            reVar = this[i];
            if (reVar.RealName_1.Equals(realName))
            {
                return reVar;
            }
        }
        return null;
    }
}
