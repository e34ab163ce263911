/*
 * Holds an automatic task of the InitData type, with its RtId and an XML specification, and
 * renders that XML as a readable multi-line summary. ShowDesc reads the attributes of the para
 * element and its t and jion children, using localized resource strings with built-in Chinese
 * fallbacks.
 */
using System;
using System.Xml;

[Serializable()]
public class ESInitDataTask : ESAutoTask
{
    public int TaskId;
    public string RtId="";
    public string XmlData="";
    public ESInitDataTask()
    {
        TaskType = CESEnum_AutoTaskType.InitData;
    }
    /// <summary>
    /// Empty XmlData gives an empty description. Otherwise the XML must contain a para element,
    /// because its attributes and children are read without a null check.
    /// </summary>
    public string ShowDesc()
    {
        if (string.IsNullOrEmpty(XmlData))
            return "";
        string tab = "    ";
        string enter = Environment.NewLine;
        string desc = "";
        //xml
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(XmlData);
        XmlElement root = doc.DocumentElement;
        XmlElement para = (XmlElement)root.SelectSingleNode("para");
        // A ds value of 0 reports the source as a data table; any other value reports a file.
        desc += ResourceExternal.LoadResString("86816", "数据来自：")+ ((Pubfunc.getNodeAttr(para, "ds", 0) == 0 ? ResourceExternal.LoadResString("86817", "数据表") : ResourceExternal.LoadResString("86818", "文件")) + enter);
        desc += enter;
        desc += ResourceExternal.LoadResString("86819", "主表：")+Pubfunc.getNodeAttr(para, "mt", "") + enter;
        desc += enter;
        foreach (XmlElement t in para.SelectNodes("t"))
        {
            desc += ResourceExternal.LoadResString("86820", "明细表：")+ Pubfunc.getNodeAttr(t, "name", "") + enter;
            desc += tab + ResourceExternal.LoadResString("86821", "条件：") + enter;
            // Each jion child pairs a main-table pk field with a detail fk field.
            foreach (XmlElement j in t.SelectNodes("jion"))
            {
                desc += tab + tab + ResourceExternal.LoadResString("86822", "主键字段：") + Pubfunc.getNodeAttr(j, "pk", "") + "=" + ResourceExternal.LoadResString("86823", "明细字段：") + Pubfunc.getNodeAttr(j, "fk", "") + enter;
            }
        }
        desc += enter;
        // wfOption 1 describes imported data as a saved first workflow step in the filler's to-do
        // list. wfOption 2 lists the completed steps named in wftName. Other values add no
        // workflow section.
        int wfOption = Pubfunc.getNodeAttr(para, "wfOption", 0);
        if (wfOption == 1)
        {
            desc += ResourceExternal.LoadResString("86824", "流程：") + enter;
            desc += tab + ResourceExternal.LoadResString("86825", "导入数据视为流程第一步的暂存，在填报人的待办事宜中。") + enter;
            desc += enter;
        }
        else if (wfOption == 2)
        {
            desc += ResourceExternal.LoadResString("86824", "流程：") + enter;
            desc += tab + ResourceExternal.LoadResString("86826", "导入数据视为流程的以下步骤已完成，后续步骤待办。") + enter;
            string subStep = Pubfunc.getNodeAttr(para, "wftName", "");
            desc += tab + tab + subStep + enter;
            desc += enter;
        }
        int fillerOption = Pubfunc.getNodeAttr(para, "fillerOption", 0);
        string filler = Pubfunc.getNodeAttr(para, "filler", "");
        string fillerField = Pubfunc.getNodeAttr(para, "fillerField", "");
        // fillerOption 0 prints the fixed filler name; any other value names the main-table field
        // that holds it.
        if (fillerOption == 0)
        {
            desc += ResourceExternal.LoadResString("86827", "填报人：") + filler + enter;
        }
        else
        {
            desc += ResourceExternal.LoadResString("86827", "填报人：") + enter;
            desc += tab + ResourceExternal.LoadResString("86828", "主表此字段表示填报人姓名：") + fillerField + enter;
        }
        return desc;
    }
}
