/*
 * Turns table-level logic entries into nested XML. Each ESBITableLogic holds source, destination
 * and logic ids plus an ESBITableLogicFlds list of field links. ESBITableLogics writes each
 * entry's ids as attributes. It then asks the field list for its own XML, parses that string back
 * into the same XmlDocument and adds the parsed root as the entry's only child. This gives
 * BITableLogics > BITableLogic > BITableLogicFlds > BITableLogicFld.
 */
using System.Xml;

/// <summary>
/// BITableLogics 的摘要说明
/// </summary>

public class ESBITableLogics : BOList<ESBITableLogic>
{
    /// <summary>
    /// Each SrcTableId, DesTableId and LogicId is written twice, with and without a _0 suffix, from
    /// the unsuffixed property.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableLogics");
        XmlElement xEle1 = null;
        ESBITableLogic BITL = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITL = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableLogic");

            xEle1.SetAttribute("DesTableId", BITL.DesTableId.ToString());
            xEle1.SetAttribute("DesTableId_0", BITL.DesTableId.ToString());
            xEle1.SetAttribute("LogicId", BITL.LogicId.ToString());
            xEle1.SetAttribute("LogicId_0", BITL.LogicId.ToString());
            xEle1.SetAttribute("SrcTableId", BITL.SrcTableId.ToString());
            xEle1.SetAttribute("SrcTableId_0", BITL.SrcTableId.ToString());
            xEle1.SetAttribute("TableId", BITL.SrcTableId.ToString());
            xEle1.SetAttribute("TableId_0", BITL.SrcTableId.ToString());

            // LoadXml replaces the contents of xDoc, but the detached root and entry elements stay
            // alive because they were never part of the document. The parsed root belongs to the
            // same document, so AppendChild can take it without ImportNode and moves it out of the
            // document into this entry. The next item's LoadXml then starts clean. A null FldList
            // throws NullReferenceException at this call.
            xDoc.LoadXml(BITL.FldList.ToXml());
            xEle1.AppendChild(xDoc.DocumentElement);

            xEle.AppendChild(xEle1);
        }

        // With two logics that each have one field link, the output is one root holding two
        // BITableLogic elements, and each of those holds one BITableLogicFlds element.
        return xEle.OuterXml;
    }

    public ESBITableLogics(): base() { }
}

/// <summary>
/// FldList starts as null and must be set before ESBITableLogics.ToXml reaches this entry.
/// </summary>
public class ESBITableLogic
{
    private ESBITableLogicFlds BILFldList;
    private int bDesTableId;
    private int bDesTableId_0;
    private int bLogicId;
    private int bLogicId_0;
    private int bSrcTableId;
    private int bSrcTableId_0;
    private int bTableId;
    private int bTableId_0;

    public ESBITableLogicFlds FldList
    {
        get
        {
            return this.BILFldList;
        }
        set
        {
            this.BILFldList = value;
        }
    }

    public int DesTableId
    {
        get
        {
            return this.bDesTableId;
        }
        set
        {
            this.bDesTableId = value;
        }
    }

    public int DesTableId_0
    {
        get
        {
            return this.bDesTableId_0;
        }
        set
        {
            this.bDesTableId_0 = value;
        }
    }

    public int LogicId
    {
        get
        {
            return this.bLogicId;
        }
        set
        {
            this.bLogicId = value;
        }
    }

    public int LogicId_0
    {
        get
        {
            return this.bLogicId_0;
        }
        set
        {
            this.bLogicId_0 = value;
        }
    }

    public int SrcTableId
    {
        get
        {
            return this.bSrcTableId;
        }
        set
        {
            this.bSrcTableId = value;
        }
    }

    public int SrcTableId_0
    {
        get
        {
            return this.bSrcTableId_0;
        }
        set
        {
            this.bSrcTableId_0 = value;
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
