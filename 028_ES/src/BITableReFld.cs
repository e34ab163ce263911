/*
 * Turns the field pairs of a table relation into XML. Each pair names a left table field id and a
 * right table field id under a relation id. ESBITableReFld only holds the six integers.
 * ESBITableReFlds writes each item as an attribute-only element under a BITableReFlds root.
 * ESBITableRelations parses that string and nests it inside each relation's element.
 */
using System.Xml;

/// <summary>
/// BITableReFld 的摘要说明
/// </summary>

public class ESBITableReFlds: BOList<ESBITableReFld>
{
    /// <summary>
    /// The root is created on a private XmlDocument but not added to it, so OuterXml gives only the
    /// list element and its children, in index order.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableReFlds");
        XmlElement xEle1 = null;
        ESBITableReFld BITRF = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITRF = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableReFld");

            // Every id goes out twice, with and without _0, both from the unsuffixed property. For
            // example, ReId 2 gives ReId="2" and ReId_0="2".
            xEle1.SetAttribute("LTableFldId", BITRF.LTableFldId.ToString());
            xEle1.SetAttribute("LTableFldId_0", BITRF.LTableFldId.ToString());
            xEle1.SetAttribute("ReId", BITRF.ReId.ToString());
            xEle1.SetAttribute("ReId_0", BITRF.ReId.ToString());
            xEle1.SetAttribute("RTableFldId", BITRF.RTableFldId.ToString());
            xEle1.SetAttribute("RTableFldId_0", BITRF.RTableFldId.ToString());

            xEle.AppendChild(xEle1);
        }

        // An empty list returns <BITableReFlds />.
        return xEle.OuterXml;
    }

    public ESBITableReFlds(): base() { }
}

/// <summary>
/// Holds the ids with no checks, so zero or negative values are written as they are.
/// </summary>
public class ESBITableReFld
{
    private int bLTableFldId;
    private int bLTableFldId_0;
    private int bReId;
    private int bReId_0;
    private int bRTableFldId;
    private int bRTableFldId_0;

    public int LTableFldId
    {
        get
        {
            return this.bLTableFldId;
        }
        set
        {
            this.bLTableFldId = value;
        }
    }

    public int LTableFldId_0
    {
        get
        {
            return this.bLTableFldId_0;
        }
        set
        {
            this.bLTableFldId_0 = value;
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

    public int RTableFldId
    {
        get
        {
            return this.bRTableFldId;
        }
        set
        {
            this.bRTableFldId = value;
        }
    }

    public int RTableFldId_0
    {
        get
        {
            return this.bRTableFldId_0;
        }
        set
        {
            this.bRTableFldId_0 = value;
        }
    }
}
