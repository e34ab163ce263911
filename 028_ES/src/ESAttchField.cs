/*
 * Holds one attached field of a table, with its type, join and expression settings, format, bound
 * field and field links. GetBO_Xml writes it to an AttchField element, and Load_BO_Xml builds a
 * new item from such an element. Both resolve the bound field through the ESRtTable passed in, by
 * Id when writing and by Name when reading. Only the values written outside the FldLinks element
 * are read back, and DataFormat, LinkType and the field links are written only when no field is
 * bound.
 */
using System;
using System.Xml;
using CLDBCommon;
using System.Linq;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

[ESMarkup("Markup_AttchFld", false)]
public class ESAttchField : BOItem
{
    public int Id;
    public int RttId;
    public int DtId;
    public int FldId;
    public string RtId = "";
    public string FullName = "";
    public string Name = "";

    public CESEnum_AttchFldType AttchType;
    public string Dt = "";
    public string JoinCond = "";
    public string AttchExpr = "";
    public string AttchExprSpec = "";

    public string DataFormat = "";
    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeString;
    public CESEnum_SpecialBaseType SpecialBaseType = CESEnum_SpecialBaseType.str;

    public int No;

    public bool DataEncrypt;
    public bool DataDecrypt;
    /// <summary>A picture or signature field.</summary>
    public bool isImage { get { return SpecialBaseType == CESEnum_SpecialBaseType.pic || SpecialBaseType == CESEnum_SpecialBaseType.signature; } }
    /// <summary>The file type of the field's attachment; empty where none is set.</summary>
    public string AttachmentType = "";
    /// <summary>
    /// True when the data is encrypted but not decrypted for this use.
    /// </summary>
    public Boolean Asterisk { get { return (this.DataEncrypt && !DataDecrypt); } }

    //记录需要联动规则OpCond转换的规则名称
    public string OpCondSpecLinkRt = "";

    /// <summary>
    /// The link collection also stores LinkType, so both are replaced together only by changing
    /// this object.
    /// </summary>
    private ESRtFldLinks m_FldLinks = new ESRtFldLinks();

    public Enum_LinkType LinkType { get { return m_FldLinks.LinkType; } set { m_FldLinks.LinkType = value; } }
    public ESRtFldLinks FldLinks { get { return m_FldLinks; } }


    public bool IsFindFld;
    public int BindRtfId;
    public int LinkId;

    /// <summary>
    /// Marks the item as stored in the database without reloading anything.
    /// </summary>
    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
    }

    internal XmlElement GetBO_Xml(XmlDocument doc, ESRtTable rtt)
    {

        var elmtAf = doc.CreateElement("AttchField");
        elmtAf.SetAttribute("Name", this.Name);
        elmtAf.SetAttribute("AttchType", ((int)(this.AttchType)).ToString());
        elmtAf.SetAttribute("Dt", this.Dt);
        elmtAf.SetAttribute("JoinCond", this.JoinCond);
        elmtAf.SetAttribute("AttchExpr", this.AttchExpr);
        elmtAf.SetAttribute("No", this.No.ToString());

        elmtAf.SetAttribute("IsFindFld", this.IsFindFld ? "1" : "0");

        // A bound field is written by its name in rtt, so BindRtfId must be an Id present in
        // rtt.Fields; the format and link settings are then left out of the element.
        if (this.BindRtfId != 0)
        {
            elmtAf.SetAttribute("BindRtfName", rtt.Fields.ItemById(this.BindRtfId).Name);
        }
        else
        {
            elmtAf.SetAttribute("DataFormat", this.DataFormat);

            elmtAf.SetAttribute("LinkType", ((int)(this.LinkType)).ToString());

            var elmtFls = doc.CreateElement("FldLinks");
            elmtAf.AppendChild(elmtFls);
            XmlElement elmtFl = null;
            // Each field link becomes one FldLink child, with flags written as "1" or "0" and
            // LinkEditMode as its integer value.
            foreach (var fl in this.FldLinks)
            {

                elmtFl = doc.CreateElement("FldLink");
                elmtFls.AppendChild(elmtFl);

                elmtFl.SetAttribute("LinkRtName", fl.LinkRtName);
                elmtFl.SetAttribute("LinkUrl", fl.LinkToUrlDesc);
                elmtFl.SetAttribute("LinkEditMode", ((int)(fl.LinkEditMode)).ToString());
                elmtFl.SetAttribute("LinkIgnoreFill", fl.LinkIgnoreFill ? "1" : "0");
                elmtFl.SetAttribute("opCond", fl.OpCond);
                elmtFl.SetAttribute("CheckAuth", fl.CheckAuth ? "1" : "0");
                elmtFl.SetAttribute("LinkPara", fl.LinkPara);

                elmtFl.SetAttribute("CloseOriCase", fl.CloseOriCase ? "1" : "0");
                elmtFl.SetAttribute("SaveOriCase", fl.SaveOriCase ? "1" : "0");
            }
        }


        return elmtAf;
    }

    /// <summary>
    /// AttchType and No must be present as integers, because int.Parse throws on a missing or
    /// non-numeric attribute.
    /// </summary>
    internal static ESAttchField Load_BO_Xml(XmlElement elmtAf, string rtId, int rttId, ESRtTable rtt)
    {
        var item = new ESAttchField();

        item.RtId = rtId;
        item.RttId = rttId;

        item.Name = elmtAf.GetAttribute("Name");

        item.AttchType = (CESEnum_AttchFldType)int.Parse(elmtAf.GetAttribute("AttchType"));

        item.Dt = elmtAf.GetAttribute("Dt");

        item.JoinCond = elmtAf.GetAttribute("JoinCond");
        item.AttchExpr = elmtAf.GetAttribute("AttchExpr");
        item.No = int.Parse(elmtAf.GetAttribute("No"));

        if (!string.IsNullOrEmpty(elmtAf.GetAttribute("BindRtfName")))
        {
            // The bound field's name is mapped back to its Id in rtt; when no field has that name,
            // FirstOrDefault leaves BindRtfId at 0.
            item.BindRtfId = rtt.Fields.Where(x => x.Name == elmtAf.GetAttribute("BindRtfName")).Select(x => x.Id).FirstOrDefault();
        }
        else
        {
            item.DataFormat = elmtAf.GetAttribute("DataFormat");
        }
        // Elements without IsFindFld leave it false; only "1" sets it true.
        if (elmtAf.HasAttribute("IsFindFld"))
        {
            item.IsFindFld = (elmtAf.GetAttribute("IsFindFld") == "1" ? true : false);
        }
        
        return item;
    }
}
