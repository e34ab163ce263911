/*
 * Plain data holders for rule definitions, plus a collection of destination-field fills with its
 * own text and XML handling. ESType_RuleRelation keeps four parallel pipe-separated strings, and
 * CESType_FilterRule carries the settings for filtering rules. cURule_SetManner stores
 * CESType_URuleFill entries keyed by field name and destination field id. It builds a readable
 * description from them and rewrites their expressions. It also round-trips them through a
 * "Manners" XML element, using the attribute names FldName, expr, isUnique and ord.
 */
using System;
using ClESRule;
using System.Xml;

/***********************************************************/
/*                                                         */
/*              普通类类型型定义                          */
/*                                                         */
/***********************************************************/
public class ESType_RuleRelation
{
    /// <summary>
    /// 相应的工作流规则ID串，以“|”分隔。与相应的其他三个串数量必须对应。同时相对应的位置代表着同一层级的关系用
    /// </summary>
    public string RelaRtts = "";
    /// <summary>
    /// 相应的字段ID串，以“|”分隔
    /// </summary>
    public string RelaRtfs = "";
    /// <summary>
    /// 相应的DataTable关系，一定要有，用 “|”分隔。
    /// </summary>
    public string RelaDataTables = "";
    /// <summary>
    /// 相应的DataField关系,可以为空，比如对于ByDataAction时可为空
    /// </summary>
    public string RelaDataFields = "";

    public void Clear()
    {
        RelaRtts = "";
        RelaRtfs = "";
        RelaDataTables = "";
        RelaDataFields = "";
    }
}
public class CESType_FilterRule
{
    /// <summary>
    /// 过滤的规则类型
    /// </summary>
    public string RuleType = "";
    /// <summary>
    /// gs#1|gs#2|gs#3 |gs#...
    /// </summary>
    public string rtIds="";
    /// <summary>
    /// 1|2|3|...
    /// </summary>
    public string Ids="";
    /// <summary>
    /// 1|2|3|...
    /// </summary>
    public string Names = "";
    /// <summary>
    /// 对于自定义规则而言，为逻辑运算符。
    /// >0:and,>1:or,>2:not ,<2 不取反
    /// </summary>
    public string Op = "";
    /// <summary>
    /// >0:filter by rtId
    /// =0:filter by Id
    /// =-1:filter for all
    /// </summary>
    public int wftId;
    public int SuperRuleType;//0x0=ignore,0x1=flow rule,0x2=system rule,0x3 both

    public bool ContainDisabled = false; //包括不可用的工作流规则
}


/// <summary>
/// 更新规则说明,包含更新表，自及属性
/// </summary>
public class CESType_URuleFill
{
    /// <summary>
    /// FldIdDest and FldName are the key pair that cURule_SetManner.Add passes to the base list.
    /// </summary>
    public int FldIdDest;
    public string FldName = "";
    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeString;
    public string Expr = "";
    public bool IsUnique = false;
    public CESEnum_OrdType Ord = CESEnum_OrdType.eOrderByNone;

    internal XmlElement elemCondLink = null; //关键字段,主要用于实现替换字段
    internal bool blnCondLinkFlag = false;
    internal string strInitValue = "";
    internal string strMaxValueOfValueRange = "";
    // Set while a rule builds its SQL from Expr, read when the update or insert statement is written.
    internal string FinalSql = "";
    internal string RealFldName = "";
    internal bool IsRefAgg;
    internal XmlElement ExprNode;
}

/// <summary>
/// 外部更新关联的管理集合,主要更新目的是建立唯一索引
/// </summary>
public class cURule_SetManner : BOList<CESType_URuleFill>
{
    /// <summary>
    /// Cached text from MakeDesc; Add does not reset it, so it is rebuilt only by MakeDesc,
    /// updateExpr or LoadFromConfigNode.
    /// </summary>
    private string _desc = "";//每次取时，自动生成

    public string Desc
    {
        get
        {
           // Builds the text lazily on first read when there are entries; an empty collection
           // yields an empty string.
           if(Count>0 && String.IsNullOrEmpty(_desc))
               MakeDesc();
            return _desc;
        }
    }
    /// <summary>
    /// Writes one indented "Name = Expr" row per fill, in list order, and joins the rows with
    /// newlines, with no trailing newline.
    /// </summary>
    public void MakeDesc()
    {
        string descPlug = ResourceExternal.LoadResString("R35631","（目的表唯一）");
        string strDesc="";
        string strOneRow;

        CESType_URuleFill fill = null;
        for (int i = 0; i < Count; i++)
        {
            fill = Item(i);
            // Unique fills get the resource text R35631 appended, which falls back to the given
            // default.
            strOneRow = String.Format("    {0} = {1}{2}", fill.FldName, fill.Expr, fill.IsUnique ? descPlug : "");
            // Only ascending or descending order adds a suffix; for example a unique ascending
            // fill gives "    F = x", then the unique text, then " (", the ascending message and
            // ")".
            if (fill.Ord != CESEnum_OrdType.eOrderByNone)
                strOneRow += " (" + GetErrMsg(fill.Ord == CESEnum_OrdType.eOrderByAsc ? 35605/*ErrID_Asc*/ : 35606/*ErrID_Desc*/) + ")";
            if (i > 0) strDesc += System.Environment.NewLine;
            strDesc += strOneRow;
        }
        _desc = strDesc;
    }
    /// <summary>
    /// The optional arguments default to a non-unique fill with no ordering.
    /// </summary>
    public void Add(int fldIdDest, string fldName, string expr, CESEnum_BaseType baseType, bool isUnique=false, CESEnum_OrdType ord= CESEnum_OrdType.eOrderByNone)
    {
        CESType_URuleFill fill = new CESType_URuleFill(); 
        fill.FldIdDest = fldIdDest;
        fill.FldName = fldName;
        fill.Expr = expr;
        fill.BaseType = baseType;
        fill.IsUnique = isUnique;
        fill.Ord = ord;

        Add(fldName, fill, fldIdDest);
    }
    public void Add(CESType_URuleFill item)
    {
        Add(item.FldName, item, item.FldIdDest);
    }

    internal void updateExpr(string toExchange_FldName = "",string toExchange_Expr = "")
    {
        // When both strings are empty nothing is replaced and the cached description is kept.
        if (String.IsNullOrEmpty(toExchange_FldName) && String.IsNullOrEmpty(toExchange_Expr)) return;

        string strNew="";
        CESType_URuleFill fill = null;
        for (int i = 0; i < Count; i++)
        {
            fill = Item(i);
            // Every fill's expression is rewritten in place, and the description is then
            // regenerated so it matches.
            strNew = RulePubFunc.ReplaceNameInExpr(fill.Expr, toExchange_FldName, toExchange_Expr);
            fill.Expr = strNew;
        }
        MakeDesc();
    }

    internal void LoadFromConfigNode(XmlElement elem,ESDBFields flds)
    {
        ESDBField fld = null;
        // Existing entries are dropped first, so loading replaces the list rather than merging
        // into it.
        Clear();
        foreach (XmlElement e in elem.ChildNodes)
        {
            fld = flds.Item(Pubfunc.getNodeAttr(e, "FldName", ""));
            // Entries naming an unknown field, or one whose Id is 0, are skipped silently.
            if (fld == null || fld.Id == 0) continue;

            // The id, name and base type come from the field definition, not the XML; any non-zero
            // isUnique means true, and ord is cast straight to the enum.
            Add(fld.Id, fld.Name, Pubfunc.getNodeAttr(e, "expr", ""), fld.BaseType, Pubfunc.getNodeAttr(e, "isUnique", 0) == 0 ? false : true, (CESEnum_OrdType)Pubfunc.getNodeAttr(e, "ord", 0));
        }
        MakeDesc();
    }
    /// <summary>
    /// 获得Document用于存储 关联定义
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement SaveAsConfigNode(XmlDocument doc)
    {
        // The element is created by doc but not appended to it; the caller must attach it.
        XmlElement elemManagers = doc.CreateElement("Manners");
        XmlElement elem = null;
        foreach (CESType_URuleFill fill in this)
        {
            elem = doc.CreateElement("Manner");
            elemManagers.AppendChild(elem);
            elem.SetAttribute("FldName", fill.FldName);
            elem.SetAttribute("expr", fill.Expr);
            elem.SetAttribute("isUnique", fill.IsUnique ? "1" : "0");
            // Attribute names and encodings match what LoadFromConfigNode reads back, with ord
            // stored as its integer value.
            elem.SetAttribute("ord", ((int)fill.Ord).ToString());
        }
        return elemManagers;
    }
}
