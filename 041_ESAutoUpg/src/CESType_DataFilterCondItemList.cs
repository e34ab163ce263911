/*
 * Holds a parsed data filter: the join operator and the list of condition items. Two read-only
 * views split that list by each item's op. Items whose op is "count" are kept apart from the
 * others because, as the item summary notes, they cannot share one SQL statement with the other
 * comparisons.
 */
using System.Collections.Generic;

public class CESType_DataFilterCond
{
    /// <summary>How the conditions join (the filter XML's op attribute).</summary>
    public string op = "";
    //过滤器条件
    private CESType_DataFilterCondItemList m_oList = new CESType_DataFilterCondItemList();
    public CESType_DataFilterCondItemList CondList { get { return m_oList; } }

    /// <summary>
    /// The test is an exact, case-sensitive match on "count", so each item appears in exactly one
    /// of the two views and together they cover CondList.
    /// </summary>
    public List<CESType_DataFilterCondItem> CondList_NotWithCount
    {
        get
        {
            return m_oList.FindAll(o => o.op != "count");
        }
    }

    public List<CESType_DataFilterCondItem> CondList_OnlyCount
    {
        get
        {
            return m_oList.FindAll(o => o.op == "count");
        }
    }
}

public class CESType_DataFilterCondItemList : BOList<CESType_DataFilterCondItem>
{
}

/// <summary>
/// op为比较操作符，没有就是=
/// op中配置到count，标示将这个对象挑出来处理，
/// count和其他比较，最终无法在一个sql中实现，因此分开处理
/// type是filter的四种分类
/// </summary>
public class CESType_DataFilterCondItem
{
    public int type = 0;
    public string TName = "";
    public string FName = "";
    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;
    public CesEnum_FilterDateType DateValueType = CesEnum_FilterDateType.NotDateValue;
    public string op = "=";
    public string v = "";
    public string v1 = "";
    public string TRealName = "";
    public string LeftBracket = "";//左括号  
    public string RightBracket = "";//右括号
    public string Logic = "";//AND,OR      
}
