/*
 * Turns relation nodes into XML. Each node has a node id, the group it belongs to, the table the
 * node stands for, an owning table id and a margin string. ESBITableReNode only holds these
 * values. ESBITableReNodes writes each node as an attribute-only element under a BITableReNodes
 * root. Unlike the logic and relation lists, the nodes have no child list, so every element is
 * flat.
 */
using System.Xml;

/// <summary>
/// BITableReNode 的摘要说明
/// </summary>

public class ESBITableReNodes : BOList<ESBITableReNode>
{
    /// <summary>
    /// Builds the root on a private XmlDocument without adding it to the document. An empty list
    /// returns &lt;BITableReNodes /&gt;, and otherwise there is one child per node in index order.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableReNodes");
        XmlElement xEle1 = null;
        ESBITableReNode BITRN = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITRN = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableReNode");

            // Each id is written twice, with and without _0, from the unsuffixed property. For
            // example, NodeId 5 and NodeTableId 9 give NodeId="5" NodeId_0="5" NodeTableId="9"
            // NodeTableId_0="9".
            xEle1.SetAttribute("GroupId", BITRN.GroupId.ToString());
            xEle1.SetAttribute("GroupId_0", BITRN.GroupId.ToString());
            // Margin is the only string attribute and is copied as it is, with XML escaping
            // applied to its text.
            xEle1.SetAttribute("Margin", BITRN.Margin);
            xEle1.SetAttribute("NodeId", BITRN.NodeId.ToString());
            xEle1.SetAttribute("NodeId_0", BITRN.NodeId.ToString());
            xEle1.SetAttribute("NodeTableId", BITRN.NodeTableId.ToString());
            xEle1.SetAttribute("NodeTableId_0", BITRN.NodeTableId.ToString());
            xEle1.SetAttribute("TableId", BITRN.TableId.ToString());
            xEle1.SetAttribute("TableId_0", BITRN.TableId.ToString());

            xEle.AppendChild(xEle1);
        }

        // Only the element's own markup is returned, so callers can parse it or nest it under
        // another root.
        return xEle.OuterXml;
    }
    public ESBITableReNodes(): base() { }
}

/// <summary>
/// Holds values only. Nothing links NodeTableId to TableId or checks that GroupId names an existing
/// group.
/// </summary>
public class ESBITableReNode
{
    private int bGroupId;
    private int bGroupId_0;
    private string bMargin;
    private int bNodeId;
    private int bNodeId_0;
    private int bNodeTableId;
    private int bNodeTableId_0;
    private int bTableId;
    private int bTableId_0;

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

    public int NodeId
    {
        get
        {
            return this.bNodeId;
        }
        set
        {
            this.bNodeId = value;
        }
    }

    public int NodeId_0
    {
        get
        {
            return this.bNodeId_0;
        }
        set
        {
            this.bNodeId_0 = value;
        }
    }

    public int NodeTableId
    {
        get
        {
            return this.bNodeTableId;
        }
        set
        {
            this.bNodeTableId = value;
        }
    }

    public int NodeTableId_0
    {
        get
        {
            return this.bNodeTableId_0;
        }
        set
        {
            this.bNodeTableId_0 = value;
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
