/*
 * Holds one entity object's identity, naming, class, checkout state, logo path and two permission
 * lists: user or role entries and designer entries. The list setters copy entries into the list
 * the object already owns rather than replacing it. initDgnAcl rebuilds the designer list from
 * paired comma-separated id and name strings. RefreshByDB_ records current values into the "_0"
 * and checkout fields and marks the object as stored. cBOs keys its items by ObjId.
 */
using System;

using System.Xml.Serialization;

/// <summary>
/// 对象信息类，VALUE对象用BODBRow;实体对象，统一用这种方式处理
/// </summary>
[Serializable]
public class cBO : BOItem
{
    #region 属性声明、定义

    /// <summary>
    /// 对象类型
    /// </summary>
    public CESEnum_objType ObjType;

    /// <summary>
    /// 操作类型
    /// </summary>
    public CESEnum_opType OpType;

    /// <summary>
    /// 实际对象ID（对象实例ID，DB_RT.OBJS.ID或DB_RT.DOC_REFS.ID）
    /// </summary>
    public int ObjId { get; internal set; }
    /// <summary>
    /// 对象唯一整数标识（非对象实例ID，如没有接口规范文档，取接口文档的Id,没有规范文档但取接口文档至少存在一个版本（即有版本号），则取OBJS.ID
    /// </summary>
    public int ObjId_0 { get; internal set; }

    /// <summary>
    /// 对象类别ID
    /// </summary>
    public int ClassId;

    public string Name = "";
    public string Name_0 = "";

    public string No = "";

    internal string checkoutRowNoSn = ""; // checkou表的row_no_sn,保存这个值主要用于在客户端处理前检查"检出记录是否与最新的检出状态一致"，防止检出不一致

    /// <summary>
    /// 父类别名称、全名（含父名称）、类别目录
    /// </summary>
    public string ClassName = "";
    public string ClassFullName = "";
    public string ClassPath = "";

    /// <summary>
    /// 对象是否被检出
    /// </summary>
    public bool CheckOut;
    public string CheckoutByName = "";
    public string RtId = "";

    /// <summary>
    /// 是否具备图片
    /// </summary>
    public bool HasLogo { get { return !string.IsNullOrEmpty(LogoPath); } }
    /// <summary>
    /// 对象对应的图标的相对路径（需要把rootpath作为前缀）
    /// </summary>
    public string LogoPath = "";

    /// <summary>
    /// 仅供返回对象列表时参考（因为返回列表时，主表和BO_BASE两种都可能搜索，虽然OBJ_NO相同，但在同一次搜索添加到集合中可能提示不存在）
    /// </summary>
    public int BoOrdNum;

    /// <summary>
    /// 他人是否允许更新
    /// </summary>
    public bool OtherCanUpd;

    /// <summary>
    /// 对象权限
    /// </summary>
    private cBOAcl _Acl = new cBOAcl();
    public cBOAcl Acl
    {
        get { return _Acl; }
        // Clears the owned list and adds each given entry through cBOAcl.Add, so every entry gets
        // its composite key again.
        set { _Acl.Clear(); foreach (cBOAci x in value) { _Acl.Add(x); } }
    }

    private cBODesignAcl _DesignAcl = new cBODesignAcl();
    public cBODesignAcl DesignAcl
    {
        get { return _DesignAcl; }
        set { _DesignAcl.Clear(); foreach (cBODesignAci x in value) { _DesignAcl.Add(x); } }
    }

    public string DesignerIds = "";
    public string DesignerNames = "";
    #endregion

    #region 方法定义
    /// <summary>
    /// Ids and names are split on commas and paired by index: "3,7" and "A,B" give designer 3 "A"
    /// and designer 7 "B", each with Dgn true and the same qry, rewrite and map flags. If either
    /// string is empty, it returns before clearing. A non-numeric id makes int.Parse throw, and
    /// fewer names than ids runs past the end of the names array.
    /// </summary>
    internal void initDgnAcl(string ids, string names, bool qry = false, bool rewrite = false, bool map = false)
    {
        if (string.IsNullOrEmpty(ids) || string.IsNullOrEmpty(names)) return;

        string[] aryIds = ids.Split(new char[] { ',' });
        string[] aryNames = names.Split(new char[] { ',' });

        DesignAcl.Clear();
        cBODesignAci v = null;
        for (int i = 0; i < aryIds.Length; i++)
        {
            v = new cBODesignAci();
            v.DesignerId = int.Parse(aryIds[i]);
            v.DesignerName = aryNames[i];
            v.Dgn = true;
            v.Qry = qry;
            v.Rewrite = rewrite;
            v.Map = map;

            DesignAcl.Add(v);
        }
    }

    /// <summary>
    /// ObjId and Name are copied to ObjId_0 and Name_0, and No is stored as checkoutRowNoSn.
    /// </summary>
    internal override void RefreshByDB_()
    {
        ObjId_0 = ObjId;
        Name_0 = Name;
        checkoutRowNoSn = No;
        ExistsInDB = true;
    }
    #endregion
}

[Serializable]
public class cBOs : BOList<cBO>
{
    /// <summary>
    /// 一定要给出FullName，否则，带D123格式数字id的软面控制项出现异常
    /// </summary>
    public new void Add(cBO item)
    {
        // ObjId 123 gives key "O_123"; a second item with the same ObjId is dropped without error.
        var fullName = "O_" + item.ObjId.ToString();
        if (ContainsKey(fullName)) return;
        Add(fullName, item, item.ObjId);
    }
}
