/*
 * Turns relation groups into XML. Each group has a group id and a table id, plus free-text filter
 * condition, margin and rule specification strings. ESBITableReGroup only holds these values.
 * ESBITableReGroups writes each group as one attribute-only element under a BITableReGroups root,
 * keeping list order. The returned string is the root's markup alone, with no XML declaration.
 */
using System.Xml;

/// <summary>
///BITableReGroup 的摘要说明
/// </summary>

public class ESBITableReGroups: BOList<ESBITableReGroup>
{
    /// <summary>
    /// Uses a detached root on its own XmlDocument. An empty list therefore gives
    /// &lt;BITableReGroups /&gt;.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableReGroups");
        XmlElement xEle1 = null;
        ESBITableReGroup BITRG = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITRG = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableReGroup");

            // The string values are set as attribute text, so characters such as < or " in
            // FilterCond or RuleSpec come out escaped in the markup and come back unchanged when
            // parsed.
            xEle1.SetAttribute("FilterCond", BITRG.FilterCond);
            // GroupId and TableId each appear twice, with and without _0, both from the unsuffixed
            // property. For example, GroupId 7 gives GroupId="7" and GroupId_0="7".
            xEle1.SetAttribute("GroupId", BITRG.GroupId.ToString());
            xEle1.SetAttribute("GroupId_0", BITRG.GroupId.ToString());
            xEle1.SetAttribute("Margin", BITRG.Margin);
            xEle1.SetAttribute("RuleSpec", BITRG.RuleSpec);
            xEle1.SetAttribute("TableId", BITRG.TableId.ToString());
            xEle1.SetAttribute("TableId_0", BITRG.TableId.ToString());

            xEle.AppendChild(xEle1);
        }

        return xEle.OuterXml;
    }

    public ESBITableReGroups(): base() { }
}

/// <summary>
/// A plain value holder. FilterCond, Margin and RuleSpec start as null, and the ids start at zero.
/// </summary>
public class ESBITableReGroup
{
    private string bFilterCond;
    private int bGroupId;
    private int bGroupId_0;
    private string bMargin;
    private string bRuleSpec;
    private int bTableId;
    private int bTableId_0;

    public string FilterCond
    {
        get { return this.bFilterCond; }
        set { this.bFilterCond = value; }
    }

    public int GroupId
    {
        get
        {
            return this.bGroupId;
        }
        set
        {
            this.bGroupId = value;
        }
    }

    public int GroupId_0
    {
        get
        {
            return this.bGroupId_0;
        }
        set
        {
            this.bGroupId_0 = value;
        }
    }

    public string Margin
    {
        get
        {
            return this.bMargin;
        }
        set
        {
            this.bMargin = value;
        }
    }

    public string RuleSpec
    {
        get
        {
            return this.bRuleSpec;
        }
        set
        {
            this.bRuleSpec = value;
        }
    }

    public int TableId
    {
        get
        {
            return this.bTableId;
        }
        set
        {
            this.bTableId = value;
        }
    }

    public int TableId_0
    {
        get
        {
            return this.bTableId_0;
        }
        set
        {
            this.bTableId_0 = value;
        }
    }
}
