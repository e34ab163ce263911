/*
 * Holds the fill rules of a query rule. Each ESRuleQry_FillItem ties an expression to a
 * destination field with an operation, an ordering and a lock flag. ESRuleQry_FillSet keeps these
 * items in a keyed list, along with set-wide options for the destination table. Items enter
 * through the Add overloads or AddItem and can be found again by expression. MakeDesc turns them
 * into a multi-line summary from message texts, ReplaceNameInExpr renames within every expression
 * and then rebuilds that summary, and SaveManner writes the options and items into a "Manners" XML
 * element.
 */
using System.Xml;

/// <summary>
/// One fill rule: Op decides whether Expr is written to the field FldName as a value, option,
/// formula or edit option, or is matched against it.
/// </summary>
public class ESRuleQry_FillItem
{
    public int RtfIdDest;
    public string FldName = "";
    public string Expr = "";
    public Enum_RuleFillOp Op;
    public CESEnum_OrdType Ord;
    public int Num;
    public bool Locked;
    public CESEnum_BaseType BaseType;
    /// <summary>
    /// Unlike BaseType, which starts at its enum's zero value, this starts at str.
    /// </summary>
    public CESEnum_SpecialBaseType SpecialBaseType = CESEnum_SpecialBaseType.str;
    /// <summary>
    /// 没有解引用的 原始表达式
    /// </summary>
    internal string NonFromulaExpr = "";
    /// <summary>
    /// 是否图片为带符号的，如果是，那么，加下来，再CType("",  图片的填充） 
    /// </summary>
    public string PicType = "";
    ///<summary>
    ///标题号
    ///</summary>
    public int HeadMark;

    /// <summary>
    /// 商务通 的 sheetId
    /// </summary>
    public int SheetId;
    internal bool IsConstFormula = false;
    /// <summary>
    /// 表达式解析后的SQL片段
    /// </summary>
    internal string ExprInSql = "";

}

public class ESRuleQry_FillSet:BOList<ESRuleQry_FillItem>
{
    /// <summary>
    /// Base message id for MakeDesc, which adds fixed offsets to it; for example feMsgID + 5 is
    /// 35605, the ascending-order label, the same number FillDescMsgId gives ordByAsc.
    /// </summary>
    private const int feMsgID = 35600;
    public string DtNameDest = "";
    public int RttIdDest = 0;
    public bool IfClearDataFld=false;
    public bool IfDelRow = false;
    public bool FillIfNotMatch=false;
    public bool FillAtTop=false;
    public bool IfReOrder=false;
    public CESEnum_TabStyle DestTabStyle=CESEnum_TabStyle.simple;
    public string Desc="";
    public string DropdownOrdBy = "";
    public CESEnum_OrdType DropdownOrd = CESEnum_OrdType.eOrderByNone;
    //是否第一步是覆盖，
    public bool FillFirstOp = false;
    //清除前是否先取消过滤
    public bool UnFilterBeforeClear = false;
    internal bool IfEnableUserFormula = false;
    /// <summary>
    /// 填充表达式中含分组函数
    /// </summary>
    internal bool HasAggregate = false;
    /// <summary>
    /// 是否 有 等于
    /// </summary>
    public bool HasMatchOp
    {
        get
        {
            // Stops at the first matching item; an empty set gives false.
            for (int i = 0; i < Count; i++)
            {
                if (Item(i).Op == Enum_RuleFillOp.esFillOpMatchWith)
                    return true;
            }
            return false;
        }
    }

    /// <summary>
    /// Returns the HeadMark of the first item that is not a match item, or 0 when the set is empty
    /// or every item is a match item, so a result of 0 cannot tell these cases apart from a real
    /// HeadMark of 0.
    /// </summary>
    internal int GetFirstHeadMarkIndex()
    {
        int iRet = 0;
        
        for (int i = 0; i < Count; i ++ )
        {
            if (Item(i).Op != Enum_RuleFillOp.esFillOpMatchWith)
            {
                iRet = Item(i).HeadMark;
                break;
            }
        }
        return iRet;
    }

    public void MakeDesc(bool showLockDesc = false)
    {
        Desc = "";
        // Desc is cleared before this check, so an empty set leaves it as "".
        if (Count == 0)
            return;
        ESRuleQry_FillItem item;
        string desc = "";
        string descF = "";
        for (int i = 0; i < Count; i ++)
        {
            item = Item(i);
            desc = item.Expr;
            // An Op with no case here adds no label; for example Expr "A.x", Op esFillOpSetVal,
            // FldName "y" and Ord eOrderByAsc give "A.x  --->(text of 35600)y (text of 35605)".
            switch (item.Op)
            {
                case Enum_RuleFillOp.esFillOpSetVal:
                    desc += "  --->(" + GetErrMsg(feMsgID) + ")";  //设置 值 
                    break;
                case Enum_RuleFillOp.esFillOpSetOption:
                    desc += "  --->(" + GetErrMsg(feMsgID + 1) + ")";  //设置 选择项 
                    break;
                case Enum_RuleFillOp.esFillOpSetFormula:
                    desc += "  --->(" + GetErrMsg(feMsgID + 2) + ")";  //设置 公式 
                    break;
                case Enum_RuleFillOp.esFillOpMatchWith:
                    desc += "  " + "====(" + GetErrMsg(feMsgID + 3) + ")";  //查找 目标
                    break;
                case Enum_RuleFillOp.esFillOpEditOption:
                    desc += "  --->(" + GetErrMsg(feMsgID + 4) + ")";  //设置 编辑选项
                    break;
            }
            desc += item.FldName;
            switch (item.Ord)
            {
                case CESEnum_OrdType.eOrderByAsc:
                    desc += " (" + GetErrMsg(feMsgID + 5) + ")";  //升
                    break;
                case CESEnum_OrdType.eOrderByDesc:
                    desc += " (" + GetErrMsg(feMsgID + 6) + ")";  //降
                    break;
            }

            if (showLockDesc)
            {
                // The lock label is added only for the enum member whose value is 0 and for
                // esFillOpSetFormula.
                if ((item.Op == default(Enum_RuleFillOp)) || (item.Op == Enum_RuleFillOp.esFillOpSetFormula))
                {
                    if (item.Locked)
                        desc += " (" + GetErrMsg(feMsgID + 37) + ")";  //锁定
                    else
                        desc += " (" + GetErrMsg(feMsgID + 38) + ")";  //不锁定
                }
            }
            
            // A newline comes before every line but the first, so Desc has no trailing newline.
            if (i > 0)
                descF += "\n";
            descF += desc;
        }
        Desc = descF;
    }
    private enum FillDescMsgId
    {
        setVal = 35600,
        setOption = 35601,//设置 选择项 
        setFormula = 35602,//设置 公式 
        matchWith = 35603,//查找 目标
        setEditableOption = 35604,
        ordByAsc = 35605,//升
        ordByDesc = 35606,//降
        Undefined = -1
    }
    /// <summary>
    /// Keys the item by its Expr with 0 as the third argument, while both Add overloads key it by
    /// "F" plus RtfIdDest.
    /// </summary>
    internal void AddItem(ESRuleQry_FillItem pItem)
    {
        this.Add(pItem.Expr, pItem, 0);
    }
    /// <summary>
    /// Returns the first item whose Expr equals expr exactly, case-sensitive, or null if there is
    /// none.
    /// </summary>
    public ESRuleQry_FillItem GetProcFill(string expr)
    {
        foreach (ESRuleQry_FillItem FillItem in this)
        {
            if (FillItem.Expr == expr)
                return FillItem;
        }
        return null;
    }
    public void Add(ESRuleQry_FillItem item)
    {
        // The key is "F" plus RtfIdDest; for example RtfIdDest 12 gives "F12".
        Add("F" + item.RtfIdDest, item, item.RtfIdDest);
    }
    
    //这个不带formula
    public void Add(int rtfIdDest, string fldName, string expr, Enum_RuleFillOp op = Enum_RuleFillOp.esFillOpSetVal,
        CESEnum_OrdType ord = CESEnum_OrdType.eOrderByNone
        , int num = 1, bool locked = false, CESEnum_BaseType expType = CESEnum_BaseType.esBaseTypeString, int headMark = 0)
    {
        // Only the listed fields are set; NonFromulaExpr, PicType, SheetId, IsConstFormula and
        // ExprInSql keep their defaults.
        ESRuleQry_FillItem NewItem = new ESRuleQry_FillItem();
        NewItem.RtfIdDest = rtfIdDest;
        NewItem.FldName = fldName;
        NewItem.Expr = expr;
        NewItem.Op = op;
        NewItem.Ord = ord;
        NewItem.Num = num;
        NewItem.Locked = locked;
        NewItem.BaseType = expType;
        NewItem.HeadMark = headMark;
        Add("F" + NewItem.RtfIdDest, NewItem, NewItem.RtfIdDest);
    }
    internal ESRuleQry_FillItem FillFormula(string formulaName)
    {
        // Same search as GetProcFill: the first item whose Expr equals formulaName, or null.
        foreach (ESRuleQry_FillItem FillItem in this)
        {
            if (FillItem.Expr == formulaName) 
                return FillItem;
        }
        return null;
    }

    internal void ReplaceNameInExpr(string oldDt = "", string newDt = "")
    {
        // Returns early only when both names are empty; if just one is given, the rename still
        // runs.
        if (string.IsNullOrEmpty(oldDt) && string.IsNullOrEmpty(newDt))
            return;
        string expr = "";
        ESRuleQry_FillItem pItem=null;
        for (int i = 0; i < Count; i++)
        {
            pItem = Item(i);
            expr = RulePubFunc.ReplaceNameInExpr(pItem.Expr, oldDt, newDt);
            pItem.Expr = expr;
        }
        if (!string.IsNullOrEmpty(DropdownOrdBy))
        {
            DropdownOrdBy = RulePubFunc.ReplaceNameInExpr(DropdownOrdBy, oldDt, newDt);
        }
        if (!string.IsNullOrEmpty(DtNameDest))
        {
            // Only oldDt is passed here, and DtNameDest is changed in place through ref.
            RulePubFunc.ChangDtNameWithNewOne_(ref DtNameDest, oldDt);
        }
        // Rebuilt with lock labels, so Desc matches the renamed expressions.
        MakeDesc(true);
    }
    internal XmlElement SaveManner(XmlDocument pDoc)
    {
        XmlElement pContentElement = pDoc.CreateElement("Manners");
        pContentElement.SetAttribute("DtNameDest", DtNameDest);
        pContentElement.SetAttribute("IfClearDataFld", IfClearDataFld ? "1" : "0");
        pContentElement.SetAttribute("IfDelRow", IfDelRow ? "1" : "0");
        pContentElement.SetAttribute("FillIfNotMatch", FillIfNotMatch ? "1" : "0");
        pContentElement.SetAttribute("FillAtTop", FillAtTop ? "1" : "0");
        pContentElement.SetAttribute("IfReOrder", IfReOrder ? "1" : "0");
        pContentElement.SetAttribute("DestTabStyle", ((int)DestTabStyle).ToString());
        // DropdownOrdBy is saved under the name OrdBySpec, and DropdownOrd under OrdBy.
        pContentElement.SetAttribute("OrdBySpec", DropdownOrdBy);
        pContentElement.SetAttribute("OrdBy", ((int)DropdownOrd).ToString());
        pContentElement.SetAttribute("FillFirstOp", FillFirstOp ? "1" : "0");
        pContentElement.SetAttribute("UnFilterBeforeClear", UnFilterBeforeClear ? "1" : "0");
        XmlElement pItem = null;
        foreach (ESRuleQry_FillItem item in this)
        {
            // Per item, only FldName, Expr, Locked, Ord, Num, Op and HeadMark are written;
            // RtfIdDest, BaseType, SpecialBaseType, PicType and SheetId are not.
            pItem = pDoc.CreateElement("Manner");
            pContentElement.AppendChild(pItem);
            pItem.SetAttribute("FldName", item.FldName);
            pItem.SetAttribute("expr", item.Expr);
            pItem.SetAttribute("locked", item.Locked ? "1" : "0");
            pItem.SetAttribute("ord", ((int)item.Ord).ToString());
            pItem.SetAttribute("num", item.Num.ToString());
            pItem.SetAttribute("Op", ((int)item.Op).ToString());
            pItem.SetAttribute("HeadMark", item.HeadMark.ToString());
        }
        return pContentElement;
    }
}
