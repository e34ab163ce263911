/*
 * Keeps a list of form fields referenced by form and field name and saves or loads them as
 * JointCond XML elements. On load, each name pair is resolved to a field id through ESRtTables.
 */
using System;
using CLDBCommon;
using System.Xml;

/// <summary>
///  业务流  -  信息采集和授权 - 会签领导的变更条件
/// </summary>
/// 
 [Serializable]
 public class CESType_wftJointCond
 {
     public int RtfId;
     public string DtName = "";
     public string RtfName = "";
 }

/// <summary>
///  业务流  -  信息采集和授权
/// </summary>
[Serializable]
public class cWftJointConds : BOList<CESType_wftJointCond>
{
    /// <summary>
    /// 把作者信息导出到xml
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement GetXML(XmlDocument doc)
    {
        //<JointConds>
        //    <JointCond rtfName=" rttId="" desp=""  /> 
        //</JointConds>

        try
        {
            XmlElement nJointConds = doc.CreateElement("JointConds");

            XmlElement nOne = null;
            foreach (CESType_wftJointCond all in this)
            {

                nOne = doc.CreateElement("JointCond");
                nJointConds.AppendChild(nOne);
                nOne.SetAttribute("rtfName", all.RtfName);
                nOne.SetAttribute("DTName", all.DtName);

            }

            return nJointConds;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml


    internal void Load(XmlElement nRoot, ESRtTables vcRts)
    {
        // Clearing first makes Load replace the list rather than append to it.
        this.Clear();

        CESType_wftJointCond fld = null;
        ESRtField vcFld = null;
        foreach (XmlElement nLevel in nRoot.ChildNodes)
        {
            fld = new CESType_wftJointCond();
            fld.DtName = Pubfunc.getNodeAttr(nLevel, "DTName", "");
            fld.RtfName = Pubfunc.getNodeAttr(nLevel, "rtfName", "");
            // Only names are stored in XML. Load re-resolves them against vcRts, drops fields that
            // no longer exist and takes RtfId from the current definition.
            vcFld = vcRts.FindFld(fld.DtName, fld.RtfName);
            if (vcFld == null)
                continue;

            fld.RtfId = vcFld.Id;
            Add(fld);
        }
    }   // function loadFromXml
}   // cWftJointConds : BOList<CESType_wftJointCond>
