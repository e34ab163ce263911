/*
 * Turns table relations into nested XML. Each ESBITableRelation joins a left node and group to a
 * right node and group under a relation id and a relation type. It also carries an ESBITableReFlds
 * list of the field pairs that make up the join. ESBITableRelations writes each relation's ids as
 * attributes. It then nests the field list's XML as that relation's child, giving BITableRelations
 * > BITableRelation > BITableReFlds > BITableReFld. The result is the root element's markup alone.
 */
using System.Xml;

/// <summary>
/// BITableRelation 的摘要说明
/// </summary>

public class ESBITableRelations : BOList<ESBITableRelation>
{
    /// <summary>
    /// Each pass fills one BITableRelation element and adds it to a detached root, so the output
    /// keeps the list's index order. An empty list yields &lt;BITableRelations /&gt;.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableRelations");
        XmlElement xEle1 = null;
        ESBITableRelation BITR = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITR = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableRelation");

            // Every id except ReType goes out twice, with and without _0, both from the unsuffixed
            // property. For example, LNodeId 3 gives LNodeId="3" and LNodeId_0="3".
            xEle1.SetAttribute("LGroupId", BITR.LGroupId.ToString());
            xEle1.SetAttribute("LGroupId_0", BITR.LGroupId.ToString());
            xEle1.SetAttribute("LNodeId", BITR.LNodeId.ToString());
            xEle1.SetAttribute("LNodeId_0", BITR.LNodeId.ToString());
            xEle1.SetAttribute("ReId", BITR.ReId.ToString());
            xEle1.SetAttribute("ReId_0", BITR.ReId.ToString());
            // ReType has no _0 partner and is written as its integer text. For example, 1 gives
            // ReType="1".
            xEle1.SetAttribute("ReType", BITR.ReType.ToString());
            xEle1.SetAttribute("RGroupId", BITR.RGroupId.ToString());
            xEle1.SetAttribute("RGroupId_0", BITR.RGroupId.ToString());
            xEle1.SetAttribute("RNodeId", BITR.RNodeId.ToString());
            xEle1.SetAttribute("RNodeId_0", BITR.RNodeId.ToString());
            xEle1.SetAttribute("TableId", BITR.TableId.ToString());
            xEle1.SetAttribute("TableId_0", BITR.TableId.ToString());

            // The field list is turned into a string and then parsed back into xDoc. This replaces
            // the document's contents but leaves the detached root and the relation element
            // untouched, because they were never in the document. Since the parsed root has the
            // same owner document, AppendChild takes it out of the document and places it under
            // this relation without ImportNode. A null ReFldList throws NullReferenceException
            // here.
            xDoc.LoadXml(BITR.ReFldList.ToXml());
            xEle1.AppendChild(xDoc.DocumentElement);

            xEle.AppendChild(xEle1);
        }

        // For two relations that each have one field pair, the output is the root with two
        // BITableRelation children, and each of those holds one BITableReFlds element.
        return xEle.OuterXml;
    }

    public ESBITableRelations(): base() { }
}

/// <summary>
/// A value holder whose ReFldList starts as null. It must be given a list, even an empty one,
/// before ESBITableRelations.ToXml handles it. An empty list nests &lt;BITableReFlds /&gt;.
/// </summary>
public class ESBITableRelation
{
    private ESBITableReFlds BIReFldList;
    private int bLGroupId;
    private int bLGroupId_0;
    private int bLNodeId;
    private int bLNodeId_0;
    private int bReId;
    private int bReId_0;
    private int bReType;
    private int bRGroupId;
    private int bRGroupId_0;
    private int bRNodeId;
    private int bRNodeId_0;
    private int bTableId;
    private int bTableId_0;

    public ESBITableReFlds ReFldList
    {
        get
        {
            return this.BIReFldList;
        }
        set
        {
            this.BIReFldList = value;
        }
    }

    public int LGroupId
    {
        get
        {
            return this.bLGroupId;
        }
        set
        {
            this.bLGroupId = value;
        }
    }

    public int LGroupId_0
    {
        get
        {
            return this.bLGroupId_0;
        }
        set
        {
            this.bLGroupId_0 = value;
        }
    }

    public int LNodeId
    {
        get
        {
            return this.bLNodeId;
        }
        set
        {
            this.bLNodeId = value;
        }
    }

    public int LNodeId_0
    {
        get
        {
            return this.bLNodeId_0;
        }
        set
        {
            this.bLNodeId_0 = value;
        }
    }

    public int ReId
    {
        get
        {
            return this.bReId;
        }
        set
        {
            this.bReId = value;
        }
    }

    public int ReId_0
    {
        get
        {
            return this.bReId_0;
        }
        set
        {
            this.bReId_0 = value;
        }
    }

    public int ReType
    {
        get
        {
            return this.bReType;
        }
        set
        {
            this.bReType = value;
        }
    }

    public int RGroupId
    {
        get
        {
            return this.bRGroupId;
        }
        set
        {
            this.bRGroupId = value;
        }
    }

    public int RGroupId_0
    {
        get
        {
            return this.bRGroupId_0;
        }
        set
        {
            this.bRGroupId_0 = value;
        }
    }

    public int RNodeId
    {
        get
        {
            return this.bRNodeId;
        }
        set
        {
            this.bRNodeId = value;
        }
    }

    public int RNodeId_0
    {
        get
        {
            return this.bRNodeId_0;
        }
        set
        {
            this.bRNodeId_0 = value;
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
