using System.Collections;
using System.Collections.Generic;
using CLDBCommon;

/// <summary>
/// Holds one department's extra attribute values, keyed by DeptId.
/// </summary>
public class CESType_DeptAddProp
{
    public int DeptId;
    /// <summary>
    /// 部门附加属性值的容器
    /// </summary>
    public Hashtable List = new Hashtable();
}

/// <summary>
/// Department record with tree position, ordering and extra attributes.
/// </summary>
public class ESDept : BOItem
{
    /// <summary>
    /// ESDepartMent对象的Id
    /// </summary>
    public int Id { get; set; }
    /// <summary>
    /// 部门编号
    /// </summary>
    public string No { get; set; }
    /// <summary>
    /// 部门名称
    /// </summary>
    public string Name { get; set; }
    /// <summary>
    /// 部门全称（含所有上级部门）
    /// </summary>
    public string FullName { get; set; }
    /// <summary>
    /// 多语言翻译部门名称
    /// </summary>
    public string DispName { get; set; }
    /// <summary>
    /// 部门树路径
    /// </summary>
    public string Path { get; set; }
    /// <summary>
    /// 所属上级Id
    /// </summary>
    public int SuperId { get; set; }
    /// <summary>
    /// 部门上级编号
    /// </summary>
    public string SuperNo { get; set; }
    /// <summary>
    /// 上级部门全称
    /// </summary>
    public string SuperFullName { get; set; }
    /// <summary>
    /// 是否机构
    /// </summary>
    public bool IsOrg { get; set; }
    /// <summary>
    /// 是否外部机构
    /// </summary>
    public bool IsOuter { get; set; }
    /// <summary>
    /// 排序编号
    /// </summary>
    public int OrdNum { get; set; }
    /// <summary>
    /// 关联部门编号
    /// </summary>
    public int LinkId { get; set; }
    /// <summary>
    /// 层级
    /// </summary>
    public int Level { get; set; }
    /// <summary>The web's names for Id, SuperId (as text), OrdNum and DispName.</summary>
    public int DeptId { get { return Id; } set { Id = value; } }
    public string PId { get { return SuperId.ToString(); } }
    public int Ord { get { return OrdNum; } set { OrdNum = value; } }
    public string NickName { get { return DispName; } set { DispName = value; } }
    /// <summary>Short name, icon, phone and location (columns of ES_Dept); DType 1 for an organization.</summary>
    public string SN { get; set; }
    public string Icon { get; set; }
    public string Mobile { get; set; }
    public string Loc { get; set; }
    public int DType { get { return IsOrg ? 1 : 0; } }
    /// <summary>Whether sub-departments stand under it (set by ESDeptRepo.GetList).</summary>
    public bool HasSon { get; set; }
    //loadFromDB时保存的信息，作为新增或修改后的旧对象
    internal int DeptId_0 { get; set; }
    /// <summary>
    /// These _0 fields keep the values last loaded or saved.
    /// </summary>
    internal string No_0 { get; set; }
    internal string Name_0 { get; set; }
    internal int SuperId_0 { get; set; }
    /// <summary>
    /// Copies only No, Name and SuperId into their _0 fields and sets ExistsInDB to true.
    /// </summary>
    internal override void RefreshByDB_()
    {
        No_0 = No;
        Name_0 = Name;
        SuperId_0 = SuperId;
        ExistsInDB = true;
    }
    /// <summary>
    /// 部门附加属性
    /// </summary>
    public CESType_DeptAddProp AddProp = new CESType_DeptAddProp();
}

/// <summary>
/// 部门ESDepartMent对象列表容器
/// </summary>
public class ESDepts : BOList<ESDept>
{
    /// <summary>The department under its number (the list's key), as Item(key).</summary>
    [System.Runtime.CompilerServices.IndexerName("ItemByKey")]
    public ESDept this[string key] { get { return Item(key); } }
}
