/*
 * Turns geographic match records into an XML string. Each record ties a geo id to a table field id
 * and a user-given geo name. ESBITableGeoMatchs walks its items by index and writes each one as an
 * element whose attributes hold those values as text. The result can be parsed and nested by the
 * other lists' ToXml methods.
 */
using System.Xml;

/// <summary>
/// BITableGeoMatch 的摘要说明
/// </summary>

public class ESBITableGeoMatchs : BOList<ESBITableGeoMatch>
{
    /// <summary>
    /// Builds the root on a private XmlDocument but never adds it to that document, so the output
    /// has no XML declaration, and an empty list gives &lt;BITableGeoMatchs /&gt;.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableGeoMatchs");
        XmlElement xEle1 = null;
        ESBITableGeoMatch BITGM = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITGM = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableGeoMatch");

            // Each id attribute is written from the unsuffixed property, so TableFldId 8 gives
            // TableFldId="8" and TableFldId_0="8".
            xEle1.SetAttribute("GeoId", BITGM.GeoId.ToString());
            xEle1.SetAttribute("TableFldId", BITGM.TableFldId.ToString());
            xEle1.SetAttribute("TableFldId_0", BITGM.TableFldId.ToString());
            xEle1.SetAttribute("UserGeoName", BITGM.UserGeoName);

            xEle.AppendChild(xEle1);
        }

        return xEle.OuterXml;
    }

    public ESBITableGeoMatchs(): base() { }
}

public class ESBITableGeoMatch
{
    private int bGeoId;
    private int bTableFldId;
    private int bTableFldId_0;
    private string bUserGeoName;

    public int GeoId
    {
        get
        {
            return this.bGeoId;
        }
        set
        {
            this.bGeoId = value;
        }
    }

    public int TableFldId
    {
        get
        {
            return this.bTableFldId;
        }
        set
        {
            this.bTableFldId = value;
        }
    }

    public int TableFldId_0
    {
        get
        {
            return this.bTableFldId_0;
        }
        set
        {
            this.bTableFldId_0 = value;
        }
    }

    public string UserGeoName
    {
        get
        {
            return this.bUserGeoName;
        }
        set
        {
            this.bUserGeoName = value;
        }
    }
}
