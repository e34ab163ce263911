#pragma warning disable CS0436

using System.Collections.Generic; // Import this package to use List collection
using System.Data.Common;
using System.Dynamic;
using System.Xml.Serialization;
using Newtonsoft.Json;


/// <summary>
/// 表示类一级节点的抽象类
/// </summary>
public abstract class cBOClass: BOItem
{
    /// <summary>
    /// 类Id
    /// </summary>
    private int m_nClassId;

    /// <summary>
    /// 当前节点的保存之前的类Id值，用于级联更新
    /// </summary>
    private int m_nClassId_0;

    /// <summary>
    /// 类名称
    /// </summary>
    private string m_sClassName;

    /// <summary>
    /// 父Id
    /// </summary>
    private int m_nSuperId;

    /// <summary>
    /// 父的父(全名)
    /// </summary>
    private string m_sSuperFullName;

    /// <summary>
    /// 顺序
    /// </summary>
    private int m_nOrdNum;

    /// <summary>
    /// 类的路径
    /// </summary>
    private string m_sPath;

    /// <summary>
    /// 类型
    /// </summary>
    private ESClassType m_cClassType;

    /// <summary>
    /// 获取或设置类ID
    /// </summary>
    public int ClassId
    {
        get { return m_nClassId; }
        set { m_nClassId = value; }
    }
    
    /// <summary>
    /// 当前类的保存之前的类Id值，用于级联更新
    /// </summary>
    internal int ClassId_0
    {
        get { return m_nClassId_0; }
        set { m_nClassId_0 = value; }
    }

    /// <summary>
    /// 获取或设置类的名称
    /// </summary>
    public virtual string ClassName
    {
        get { return m_sClassName; }
        set { m_sClassName = value; }
    }
    
    /// <summary>
    /// 获取类的全名
    /// </summary>
    public string ClassFullName
    {
        // Joins the parts with a comma: SuperFullName "A,B" and ClassName "C" give "A,B,C". If
        // either part is null or empty the other is returned alone, so when both are empty
        // ClassName comes back unchanged.
        get
        {
            if (string.IsNullOrEmpty(SuperFullName))
            {
                return ClassName;
            }
            if (string.IsNullOrEmpty(ClassName))
            {
                return SuperFullName;
            }
            return SuperFullName + "," + ClassName;
        }
    }

    /// <summary>
    /// 获取或设置父ID
    /// </summary>
    public int SuperId
    {
        get { return m_nSuperId; }
        set { m_nSuperId = value; }
    }

    /// <summary>
    /// 获取或设置父的父(全名)
    /// </summary>
    public virtual string SuperFullName
    {
        get { return m_sSuperFullName; }
        set { m_sSuperFullName = value; }
    }

    /// <summary>
    /// 获取或设置顺序
    /// </summary>
    public int OrdNum
    {
        get { return m_nOrdNum; }
        set { m_nOrdNum = value; }
    }

    /// <summary>
    /// 获取或设置类的路径
    /// </summary>
    public string Path
    {
        get { return m_sPath; }
        set { m_sPath = value; }
    }

    /// <summary>
    /// 获取或设置类的类型
    /// </summary>
    public ESClassType ClassType
    {
        get { return m_cClassType; }
        set { m_cClassType = value; }
    }
    // 保存成功之后调用（级联更新主键）
    internal override void RefreshByDB_()
    {
        // Copying ClassId into ClassId_0 records the key now stored, so a later change of ClassId
        // can cascade from the old value, and IsNew turns false.
        ExistsInDB = true;
        ClassId_0 = ClassId;
    }
    // 是否为尚未保存到数据库的新类
    public bool IsNew()
    {
        // A class counts as new until AfterSaved has run. A ClassId_0 of zero is enough on its
        // own.
        return ClassId_0 == 0 || !ExistsInDB;
    }
}

/// <summary>
/// 类集合
/// </summary>
public class cBOClasss : BOList<cBOClass>
{
    public void Add(cBOClass item)
    {
        // The key is built from ClassId, so 12 becomes "K12". It is fixed when the item is added,
        // and two classes with the same ClassId map to one key.
        this.Add(string.Format("K{0}", item.ClassId), item);
    }
}
#pragma warning restore CS0436
