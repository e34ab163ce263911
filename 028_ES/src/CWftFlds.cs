/*
 * Stores per-field settings of a form (editable, hidden, auto-commit text, delete and clear flags)
 * and round-trips them through XML. In XML, fields are identified by form and field name. FldLoad
 * turns those names back into ids through ESRtTables and drops any that no longer resolve.
 */
using System;
using CLDBCommon;
using System.Xml;

/// <summary>
///  业务流  -  信息采集和授权 - 权限表单的字段
/// </summary>
/// 
 [Serializable]
 public class CESType_wftFld
 {
     public int RtfId;
     public bool Editable;
     public bool Hidden;
     public string AutoCommitData = "";
     public int RttId;
     public string DtName = "";
     public string RtfName = "";
     public string TabAlias = "";
     public string FldAlias = "";
     public Boolean DelData = false;
     public Boolean ClearAtBack = false;
    public  bool IsVirtual;        //是否虚字段

    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;

     public CESEnum_TabStyle Style;
 }

/// <summary>
/// cWftFlds : BOList<CESType_wftFld>  业务流  -  信息采集和授权 - 权限表单的字段
/// </summary>
[Serializable]
 public class cWftFlds : BOList<CESType_wftFld>
{
    public void Add(CESType_wftFld item)
    {
        // The key is "DtName.RtfName" and RtfId serves as the id, so the key depends on names
        // rather than on the id.
        Add(item.DtName + "." + item.RtfName, item, item.RtfId);
    }
    /// <summary>
    /// 把作者信息导出到xml
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement GetXML(XmlDocument doc)
    {
        //<Flds>
        //    <Fld   rtfId="" rttId=""   EditAble="0/1" RecAuthDisp="成员|一般领导|主管领导"  /> 
        //    <Fld />    权限表单字段组
        //</Flds>

        try
        {
            XmlElement nFlds = doc.CreateElement("Flds");

            XmlElement nOne = null;
            foreach (CESType_wftFld all in this)
            {

                nOne = doc.CreateElement("Fld");
                nFlds.AppendChild(nOne);
                nOne.SetAttribute("rtfName", all.RtfName);
                nOne.SetAttribute("DTName", all.DtName);

                // Booleans are written as "1" or "0"; FldLoad treats any nonzero number as true.
                nOne.SetAttribute("EditAble", all.Editable ? "1" : "0");
                nOne.SetAttribute("Hidden", all.Hidden ? "1" : "0");
                // RecAuthDisp is always written empty, and FldLoad does not read it back.
                nOne.SetAttribute("RecAuthDisp", "");
                nOne.SetAttribute("AutoCommitData", all.AutoCommitData);

                nOne.SetAttribute("delData", all.DelData ? "1" : "0");
                nOne.SetAttribute("ClearAtBack", all.ClearAtBack ? "1" : "0");
            }

            return nFlds;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml


    internal void FldLoad(XmlElement nRoot, ESRtTables vcRts)
    {
        CESType_wftFld fld = null;
        ESRtField vcFld = null;
        this.Clear();
        foreach (XmlElement nLevel in nRoot.ChildNodes)
        {
            // Only AutoCommitData, DTName, rtfName and the four flags are restored; RttId, the
            // aliases, IsVirtual, BaseType and Style keep their defaults.
            fld = new CESType_wftFld();
            fld.AutoCommitData =  Pubfunc.getNodeAttr(nLevel, "AutoCommitData", "");
            fld.DtName  =  Pubfunc.getNodeAttr(nLevel, "DTName", "");
            fld.RtfName  =  Pubfunc.getNodeAttr(nLevel, "rtfName", "");

            // The lookup happens before the flags are read, so an unresolved field skips the rest
            // of its element. RtfId comes from the current definition, not from the XML.
            vcFld = vcRts.FindFld(fld.DtName, fld.RtfName);
            if (vcFld == null)
                    continue;

            fld.RtfId = vcFld.Id;
            fld.Editable = Pubfunc.getNodeAttr(nLevel, "EditAble", 0) != 0;
            fld.Hidden = Pubfunc.getNodeAttr(nLevel, "Hidden", 0) != 0;

            fld.DelData = Pubfunc.getNodeAttr(nLevel, "delData", 0) != 0;
            fld.ClearAtBack  = Pubfunc.getNodeAttr(nLevel, "ClearAtBack", 0) != 0;
                
             Add(fld);
        }

    }   // function loadFromXml

} // class BOList<CESType_wftFld>
