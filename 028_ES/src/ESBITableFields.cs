/*
 * Turns table fields into nested XML. Each field carries ids, a formula, a rename, a sum mode, a
 * geo type, an order number and names. ESBITableFields writes each field as a BITableField element
 * whose attributes carry those values as text. Under that element it nests the XML of the field's
 * geo match list.
 */
using System.Xml;

/// <summary>
/// BITableField 的摘要说明
/// </summary>

public class ESBITableFields : BOList<ESBITableField>
{
    /// <summary>
    /// The root is detached from its XmlDocument, so the output is the list's own markup only. An
    /// empty list gives &lt;BITableFields /&gt;.
    /// </summary>
    public string ToXml()
    {
        XmlDocument xDoc = new XmlDocument();
        XmlElement xEle = xDoc.CreateElement("BITableFields");
        XmlElement xEle1 = null;
        ESBITableField BITF = null;

        for (int i = 0; i < this.Count; i++)
        {
            BITF = this.Item(i);
            xEle1 = xDoc.CreateElement("BITableField");

            xEle1.SetAttribute("CalFormula", BITF.CalFormula);
            // Each id appears twice, with and without _0, from the unsuffixed property. For
            // example, FldId 6 gives FldId="6" and FldId_0="6".
            xEle1.SetAttribute("FldId", BITF.FldId.ToString());
            xEle1.SetAttribute("FldId_0", BITF.FldId.ToString());
            xEle1.SetAttribute("GeoType", BITF.GeoType.ToString());
            xEle1.SetAttribute("OrderNum", BITF.OrderNum.ToString());
            xEle1.SetAttribute("Rename", BITF.Rename);
            xEle1.SetAttribute("SrcReNodeId", BITF.SrcReNodeId.ToString());
            xEle1.SetAttribute("SrcReNodeId_0", BITF.SrcReNodeId.ToString());
            xEle1.SetAttribute("SrcTableFldId", BITF.SrcTableFldId.ToString());
            xEle1.SetAttribute("SrcTableFldId_0", BITF.SrcTableFldId.ToString());
            xEle1.SetAttribute("SumMode", BITF.SumMode.ToString());
            xEle1.SetAttribute("TableFldId", BITF.TableFldId.ToString());
            xEle1.SetAttribute("TableFldId_0", BITF.TableFldId.ToString());
            xEle1.SetAttribute("TableId", BITF.TableId.ToString());
            xEle1.SetAttribute("TableId_0", BITF.TableId.ToString());
            xEle1.SetAttribute("DtName", BITF.DtName);
            xEle1.SetAttribute("FldName", BITF.FldName);

            // LoadXml replaces xDoc's contents with the parsed geo match list. That list's root
            // already belongs to xDoc, so AppendChild moves it under this field. The elements
            // built earlier survive because they were never part of the document. A null
            // BITableGeoMatchList throws at this call.
            xDoc.LoadXml(BITF.BITableGeoMatchList.ToXml());
            xEle1.AppendChild(xDoc.DocumentElement);

            xEle.AppendChild(xEle1);
        }

        return xEle.OuterXml;
    }

    public ESBITableFields(): base() { }
}
