/*
 * Turns field-level logic links into XML. Each link joins a source table field id to a destination
 * table field id under a logic id. ESBITableLogicFld only holds six integers. ESBITableLogicFlds
 * writes every item as an attribute-only element under a BITableLogicFlds root. ESBITableLogics
 * calls ToXml for each logic's field list and puts the resulting string inside that logic's
 * element.
 */
using System.Xml;

/// <summary>
///BITableLogic 的摘要说明
/// </summary>

public class ESBITableLogicFlds : BOList<ESBITableLogicFld>
{
    /// <summary>
    /// Builds a detached root element and adds one BITableLogicFld child per item, in list order,
    /// so the output is that element's markup alone.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableLogicFlds");
        XmlElement xEle1 = null;
        ESBITableLogicFld BITLF = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITLF = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableLogicFld");

            // Each id is written twice, once under its name and once with a _0 suffix, and both
            // come from the unsuffixed property. For example, LogicId 4 gives LogicId="4" and
            // LogicId_0="4".
            xEle1.SetAttribute("DesTableFldId", BITLF.DesTableFldId.ToString());
            xEle1.SetAttribute("DesTableFldId_0", BITLF.DesTableFldId.ToString());
            xEle1.SetAttribute("LogicId", BITLF.LogicId.ToString());
            xEle1.SetAttribute("LogicId_0", BITLF.LogicId.ToString());
            xEle1.SetAttribute("SrcTableFldId", BITLF.SrcTableFldId.ToString());
            xEle1.SetAttribute("SrcTableFldId_0", BITLF.SrcTableFldId.ToString());

            xEle.AppendChild(xEle1);
        }

        // An empty list returns <BITableLogicFlds />, which ESBITableLogics still parses and
        // nests.
        return xEle.OuterXml;
    }

    public ESBITableLogicFlds(): base() { }
}

/// <summary>
/// A plain holder: the properties only read and write their backing fields, and nothing checks the
/// values.
/// </summary>
public class ESBITableLogicFld
{
    private int bDesTableFldId;
    private int bDesTableFldId_0;
    private int bLogicId;
    private int bLogicId_0;
    private int bSrcTableFldId;
    private int bSrcTableFldId_0;

    public int DesTableFldId
    {
        get
        {
            return this.bDesTableFldId;
        }
        set
        {
            this.bDesTableFldId = value;
        }
    }

    public int DesTableFldId_0
    {
        get
        {
            return this.bDesTableFldId_0;
        }
        set
        {
            this.bDesTableFldId_0 = value;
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

    public int SrcTableFldId
    {
        get
        {
            return this.bSrcTableFldId;
        }
        set
        {
            this.bSrcTableFldId = value;
        }
    }

    public int SrcTableFldId_0
    {
        get
        {
            return this.bSrcTableFldId_0;
        }
        set
        {
            this.bSrcTableFldId_0 = value;
        }
    }
}
