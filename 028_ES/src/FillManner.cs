/*
 * Keeps a list of field-fill records, each pairing a destination field (id and name) with an
 * expression, plus a cached text description and an XML export. Add builds a record and stores it
 * under the string form of its destination id. MakeDesc joins the records into the cached descb_
 * text. Desc builds that text on first read when the list has items. _replaceNameInfo rewrites
 * every expression and then rebuilds the cache.
 */
using System;
using System.Xml;

using System.Windows;


/// <summary>
/// RtFillMnr 的摘要说明
/// </summary>
public class CESType_URuleFillRt
{
    /// <summary>
    /// 目标字段ID
    /// </summary>
    public int RtfIdDest;
    public string FldName="";
    public bool IfIndex;
    public int RttId;

    internal string DtName = "";
    /// <summary>
    /// 替换了所有字段名(包含以ES_User1或ES_专(xx)表名开头的字段名)的表达式
    /// </summary>
    public string Expr="";
    public CESEnum_BaseType BaseType=CESEnum_BaseType.esBaseTypeNum;
    public CESEnum_TabStyle Style = CESEnum_TabStyle.simple;

    public CESType_URuleFillRt()
    {
    }
}

/// <summary>
/// 描述各种数据库的表(专业，ESUser，加成库等)字段之间的映射关系
/// </summary>
public class ESRuleNewC_FillManner : BOList<CESType_URuleFillRt>
{
    public string Desc
    {
        get
        {
            // An empty list skips MakeDesc and returns the empty cache, so Desc is "" for no
            // records.
            if (Count > 0 && string.IsNullOrEmpty(descb_))
            {
                MakeDesc();
            }
            return descb_;
        }
    }

    public void Add(int rtfIdDest, string fldName, string expr, bool ifIndex,
        CESEnum_BaseType baseType, int rttId = 0, CESEnum_TabStyle style = CESEnum_TabStyle.simple)
    {
        CESType_URuleFillRt rec = new CESType_URuleFillRt();
        rec.RtfIdDest = rtfIdDest;
        rec.FldName = fldName;
        rec.Expr = expr;
        rec.IfIndex = ifIndex;
        rec.BaseType = baseType;

        rec.RttId = rttId;
        rec.Style = style;

        // The key is the destination id as text, so rtfIdDest 42 is stored under "42", and the id
        // is passed again as the third argument.
        Add(rtfIdDest.ToString(), rec, rtfIdDest);
    }

    public void MakeDesc()
    {
        string desc0 = "";

        string desc00 = "";
        CESType_URuleFillRt rec = null;
        for (int i0 = 0; i0 < Count; i0++)
        {
            rec = Item(i0);

            // A record with FldName "Qty" and Expr "A+B" gives "    Qty = A+B". Records are joined
            // by newlines, with no newline after the last one.
            desc00 = string.Format("    {0} = {1}", rec.FldName, rec.Expr);
            if (i0 > 0)
            {
                desc0 += Environment.NewLine;
            }
            desc0 += desc00;
        }

        descb_ = desc0;
    }

    internal void _replaceNameInfo(string replaceDtName="", string replaceFldNames="")
    {
        // With nothing to replace, the expressions and the cached description are left as they
        // are.
        if(string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }

        string desc = "";
        CESType_URuleFillRt rec = null;
        for (int i0 = 0; i0 < Count; i0++)
        {
            rec = Item(i0);

            desc = RulePubFunc.ReplaceNameInExpr(rec.Expr,
                replaceDtName, replaceFldNames);

            rec.Expr = desc;
        }

        // The cache is rebuilt so that Desc shows the rewritten expressions.
        MakeDesc();
    }

    #region class cvt
    internal System.Xml.XmlElement _exportInXmlStruct(XmlDocument doc)
    {

        XmlElement ManNode = doc.CreateElement("Manners");
        XmlElement Manner = null;

        foreach (var item in this)
        {
            Manner = doc.CreateElement("Manner");
            ManNode.AppendChild(Manner);

            Manner.SetAttribute("FldName", item.FldName);
            Manner.SetAttribute("expr", item.Expr);
            // Only these five attributes are written: the flag becomes "1" or "0", and BaseType
            // becomes its integer value. RtfIdDest, RttId and Style are not exported.
            Manner.SetAttribute("ifIndex", item.IfIndex?"1":"0");
            Manner.SetAttribute("BaseType", ((int)item.BaseType).ToString());

            Manner.SetAttribute("DTName", item.DtName);
        }
        return ManNode;
    }
    #endregion
    
    private string descb_ = "";
}
