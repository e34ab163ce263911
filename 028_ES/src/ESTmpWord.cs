/*
 * Describes Word templates: how their output files are named, which parameters they take, and how
 * both are written to and read from XML. User-written naming descriptions contain <table.field>
 * tags, and Desc2Spec turns them into id-based <T{id}.F{id}> specs. GetSpec_ returns the stored
 * spec, or a default pattern when none is set. MakeFileName then fills in system variables and the
 * first field value from the supplied data, and strips characters that cannot appear in file
 * names. Field tags only resolve in the id-based form, so Desc2Spec must run before MakeFileName
 * whenever the descriptions change.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;

/// <summary>
/// The Desc fields hold the naming text as typed, with table and field names. The Spec fields hold
/// the id-based form that Desc2Spec derives from them.
/// </summary>
public class ESTmpWordNamingRule
{
    /// <summary>
    /// 新建命名规则设置说明
    /// </summary>
    public string CreateNamingRuleSpec = "";
    /// <summary>
    /// 重建命名规则
    /// </summary>
    public string ReCreateNamingRuleSpec = "";
    /// <summary>
    /// 新建命名规则设置说明
    /// </summary>
    public string CreateNamingRuleDesc = "";
    /// <summary>
    /// 重建命名规则
    /// </summary>
    public string ReCreateNamingRuleDesc = "";

    /// <summary>
    /// Builds a default pattern from the system-variable constants, for example
    /// "&lt;A&gt;-&lt;B&gt;" where A is cst_SysVar_tmpName and B is cst_SysVar_currentDateTime. The
    /// reCreate case appends the record-id variable as a third part. Any other enum value returns
    /// an empty string.
    /// </summary>
    public string DefaultNotice(CESEnum_TmpWordNamingRule type)
    {
        string sSDesc = "";
        switch (type)
        {
            case CESEnum_TmpWordNamingRule.create:
                sSDesc = string.Format("<{0}>-<{1}>"
                    , RulePubFunc.cst_SysVar_tmpName
                    , RulePubFunc.cst_SysVar_currentDateTime);
                break;
            case CESEnum_TmpWordNamingRule.reCreate:
                sSDesc = string.Format("<{0}>-<{1}>-<{2}>"
                    , RulePubFunc.cst_SysVar_tmpName
                    , RulePubFunc.cst_SysVar_currentDateTime
                    , RulePubFunc.cst_SysVar_RcId
                    );
                break;
        }
        return sSDesc;
    }

    /// <summary>
    /// Falls back to DefaultNotice when the stored spec is null or empty, so the create and
    /// reCreate cases always have at least the system-variable pattern to expand.
    /// </summary>
    public string GetSpec_(CESEnum_TmpWordNamingRule type)
    {
        string sSDesc = "";
        switch (type)
        {
            case CESEnum_TmpWordNamingRule.create:
                if (string.IsNullOrEmpty(CreateNamingRuleSpec))
                {
                    sSDesc = DefaultNotice(type);
                }
                else
                {
                    sSDesc = CreateNamingRuleSpec;
                }
                break;
            case CESEnum_TmpWordNamingRule.reCreate:
                if (string.IsNullOrEmpty(ReCreateNamingRuleSpec))
                {
                    sSDesc = DefaultNotice(type);
                }
                else
                {
                    sSDesc = ReCreateNamingRuleSpec;
                }
                break;
        }
        return sSDesc;
    }

    /// <summary>
    /// 描述到规格化
    /// </summary>
    /// <param name="rtts"></param>
    internal void Desc2Spec(ESRtTables rtts)
    {
        // Both specs are rebuilt from the descriptions on every call, so any earlier Spec value is
        // overwritten rather than merged.
        string nameSpec = CreateNamingRuleDesc;
        string rcnameSpec = ReCreateNamingRuleDesc;
        foreach (ESRtTable rtt in rtts)
        {
            // Only simple-style tables are mapped. A <name.name> tag for another table style keeps
            // its dotted form, and ReplaceNameVars later removes it as an unresolved tag.
            if (rtt.Style == CESEnum_TabStyle.simple)
            {
                foreach (ESRtField rtf in rtt.Fields)
                {
                    // The replacement is literal and case-sensitive. For a table "Order" with id 3
                    // and a field "Date" with id 7, "<Order.Date>" becomes "<T3.F7>".
                    nameSpec = nameSpec.Replace(string.Format("<{0}.{1}>", rtt.Name, rtf.Name)
                        , string.Format("<T{0}.F{1}>", rtt.Id, rtf.Id)
                    );

                    rcnameSpec = rcnameSpec.Replace(string.Format("<{0}.{1}>", rtt.Name, rtf.Name)
                        , string.Format("<T{0}.F{1}>", rtt.Id, rtf.Id)
                    );
                }
            }
        }
        CreateNamingRuleSpec = nameSpec;
        ReCreateNamingRuleSpec = rcnameSpec;
    }
}

public class ESWordParam
{
    /// <summary>
    /// 参数Id
    /// </summary>
    public int ParamId;
    /// <summary>
    /// 关联的表单
    /// </summary>
    public string RtId;
    /// <summary>
    /// 参数名称
    /// </summary>
    public string ParamName;
    /// <summary>
    /// 参数说明,逗号分隔
    /// </summary>
    public string ParamDesc;
    /// <summary>
    /// 参数类型
    /// </summary>
    public int ParamType;
    /// <summary>
    /// 参数编号
    /// </summary>
    public int ParamNo;

    public int StdId;
    public string StdName;
    public CESEnum_StdType StdType;
    /// <summary>
    /// 是否多行为明细
    /// </summary>
    public bool MultiLine;
    /// <summary>
    /// A raw XML fragment that ESWordParams.ToXml loads and appends inside this parameter's
    /// element. FromXml does not restore it.
    /// </summary>
    internal string fromXml = "";
    public string ListFill="";
    public string ListFillDesc="";

    // The parameter as the web's word forms read it: its name, its list (StdId), its data type (ParamType 1, 2, 3:
    // string, number, date), chosen from its list by the user or typed in, its list's filter as its range.
    // Whether it is required and which system variable it takes are not kept by this version (ES_WordParam).
    public string Name { get { return ParamName; } }
    public int TmpLink { get { return StdId; } }
    /// <summary>
    /// A direct cast, so the numeric ParamType values must match the underlying values of
    /// ESDataType.
    /// </summary>
    public ESDataType DType { get { return (ESDataType)ParamType; } }
    /// <summary>
    /// A parameter tied to a list (StdId above zero) counts as user input; zero or a negative StdId
    /// makes it user-defined.
    /// </summary>
    public ESParamType PType { get { return StdId > 0 ? ESParamType.UserInput : ESParamType.UserDef; } }
    public string Range { get { return ListFill; } }
    /// <summary>
    /// Required, SysId and IsSysVar are plain fields that neither ToXml nor FromXml in ESWordParams
    /// writes or reads.
    /// </summary>
    public bool Required;
    public int SysId;
    public CESEnum_SysVar IsSysVar;
}

public class ESWordParams :BOList<ESWordParam>
{
    /// <summary>
    /// Writes one &lt;param&gt; element per item under a &lt;wordParams&gt; root. ParamId, RtId,
    /// the Std fields and ListFill are not included.
    /// </summary>
    public string ToXml() {
        XmlDocument xDoc = new XmlDocument();
        // Turns off resolution of external resources for the fromXml fragments loaded below.
        xDoc.XmlResolver = null;
        XmlElement xRoot = xDoc.CreateElement("wordParams");
        XmlElement xE=null;
        //
        ESWordParam item = null;
        for (int i = 0; i < Count; i++) {
            item = this.Item(i);
            //
            xE=xDoc.CreateElement("param");
            xE.SetAttribute("paramName", item.ParamName);
            xE.SetAttribute("paramDesc", item.ParamDesc);
            xE.SetAttribute("paramType",item.ParamType.ToString());
            xE.SetAttribute("paramNo",item.ParamNo.ToString());
            xE.SetAttribute("MultiLine", item.MultiLine?"1":"0");
            xE.SetAttribute("ListFillDesc", item.ListFillDesc);
            //
            if (!string.IsNullOrEmpty(item.fromXml)) {
                // LoadXml replaces the document's content, but xRoot survives because it was only
                // created by xDoc and never attached to it. AppendChild then moves the loaded root
                // element under xE, leaving the document empty for the next item's load.
                xDoc.LoadXml(item.fromXml);
                xE.AppendChild(xDoc.DocumentElement);
            }
            xRoot.AppendChild(xE);
        }
        // xRoot is never added to xDoc, so only its own markup is returned.
        return xRoot.OuterXml;
    }

    /// <summary>
    /// Clears the list before reading, so a failure leaves whatever items were read so far. Any
    /// exception is swallowed and reported only as a false return.
    /// </summary>
    public bool FromXml(XmlElement node)
    {
        try
        {
            this.Clear();
            ESWordParam item = null;
            foreach (XmlElement xE in node.ChildNodes)
            {
                item = new ESWordParam();
                item.ParamName = Pubfunc.getNodeAttr(xE,"paramName", "");
                item.ParamDesc = Pubfunc.getNodeAttr(xE, "paramDesc", "");
                item.ParamType = Pubfunc.getNodeAttr(xE, "paramType", 0);
                item.ParamNo = Pubfunc.getNodeAttr(xE, "paramNo", 0);
                // Reads the "1"/"0" flag written by ToXml; any value other than 1 gives false.
                item.MultiLine =Pubfunc.getNodeAttr(xE, "MultiLine", 0)==1;
                item.ListFillDesc= Pubfunc.getNodeAttr(xE, "ListFillDesc","");
                // Items are keyed by ParamName with id 0, because ParamId is not part of the XML.
                this.Add(item.ParamName, item, 0);
            }
            return true;
        }
        catch { return false; }

    }

}
/// <summary>
/// Word模板
/// </summary>
public class ESTmpWord : cBO
{
    /// <summary>
    /// 版本
    /// </summary>
    public int Ver;
    /// <summary>
    /// Order Number
    /// </summary>
    public int OrdNum;
    /// <summary>
    /// 导出类型
    /// </summary>
    public CESEnum_ExportFileType ExportFileType;
    /// <summary>
    /// 绑定的主表单
    /// </summary>
    private string rtId;
    /// <summary>
    /// 绑定的岁数表单
    /// </summary>
    private string rtId_Es;
    public string RtId
    {
        get { return rtId; }
        set { rtId = value; }
    }
    /// <summary>
    /// Holds the RtId value copied at the last database refresh. It can be set only from within the
    /// assembly.
    /// </summary>
    public string RtId_0
    {
        get { return rtId_Es; }
        internal set { rtId_Es = value; }
    }
    /// <summary>
    /// 绑定的主表单编码
    /// </summary>
    public string RtNo
    {
        // RtNo, RtName and Path are aliases for the base object's No, Name and ClassPath.
        get { return No; }
        set { No = value; }
    }
    /// <summary>
    /// 绑定的主表单名称
    /// </summary>
    public string RtName
    {
        get { return Name; }
        set { Name = value; }
    }
    /// <summary>
    /// 是否启用邮件合并
    /// </summary>
    public bool MailMerge;
    /// <summary>
    /// 邮件合并标示行号
    /// </summary>
    public int MergeRow;
    /// <summary>
    /// 邮件合并标示列号
    /// </summary>
    public int MergeCol;
    /// <summary>
    /// 是否启用子块
    /// </summary>
    public bool CustomSubTmp;
    /// <summary>
    /// 文件格式
    /// </summary>
    public CESEnum_fileFormatWord FileFormat;
    private ESWordParams mParams = new ESWordParams();

    /// <summary>
    /// 参数
    /// </summary>
    public ESWordParams Params
    {
        get { return mParams; }
    }

    public int ParamNum
    {
        get { return mParams.Count; }
    }

    /// <summary>
    /// 存放路径
    /// </summary>
    public string Path
    {
        get { return ClassPath; }
        set { ClassPath = value; }
    }
    /// <summary>
    /// 模板文件
    /// </summary>
    public string TmpFile = "";
    /// <summary>
    ///子模板文件 
    /// </summary>
    public string SubTmpFile="";
    /// <summary>
    /// 创建命名规则设置
    /// </summary>
    public ESTmpWordNamingRule NamingRule=new ESTmpWordNamingRule();

    /// <summary>
    /// Marks the object as a Word template of operator type for the base business-object logic.
    /// </summary>
    public ESTmpWord() 
    {
        ObjType = CESEnum_objType.objWord;
        OpType = CESEnum_opType.opOperator;
    }
    internal override void RefreshByDB_()
    {
        base.RefreshByDB_();
        // The copy runs after the base refresh so that it captures the RtId that was just loaded.
        RtId_0=RtId;
    }
    /// <summary>
    /// 清除参数列表
    /// </summary>
    public void ClearParam()
    {
         mParams.Clear();
    }
    /// <summary>
    /// 添加参数
    /// </summary>
    /// <param name="param"></param>
    public void AddParam(ESWordParam param)
    {
        // Unlike FromXml, this keeps the parameter's own ParamId as the list id.
        mParams.Add(param.ParamName, param, param.ParamId);
    }
    /// <summary>
    /// 获取参数
    /// </summary>
    /// <param name="i">参数下标索引</param>
    /// <returns></returns>
    public ESWordParam Param(int i)
    {
        return mParams.Item(i);
    }
    /// <summary>
    /// 获取参数
    /// </summary>
    /// <param name="name">参数名称</param>
    /// <returns></returns>
    public ESWordParam Param(string name)
    { return mParams.Item(name); }

    /// <summary>
    /// Writes the template's properties as attributes of one &lt;TmpProp&gt; element. The naming
    /// rules are written in their Desc form, not the id-based Spec form.
    /// </summary>
    public string ToXml(string workDir)
    {
        XmlDocument doc = new XmlDocument();
        XmlElement xE = doc.CreateElement("TmpProp");
        xE.SetAttribute("rtName",Name);
        xE.SetAttribute("rtNo", No);
        xE.SetAttribute("exportFileType", ((int)this.ExportFileType).ToString());
        xE.SetAttribute("ClassFullName", this.ClassFullName);
        xE.SetAttribute("MailMerge", this.MailMerge ? "1" : "0");
        xE.SetAttribute("MergeRow", this.MergeRow.ToString());
        xE.SetAttribute("MergeCol", this.MergeCol.ToString());
        xE.SetAttribute("CustomSubTmp", this.CustomSubTmp ? "1" : "0");
        xE.SetAttribute("CreateNamingRule", this.NamingRule.CreateNamingRuleDesc);
        xE.SetAttribute("ReCreateNamingRule", this.NamingRule.ReCreateNamingRuleDesc);
        xE.SetAttribute("fileFormat", ((int)this.FileFormat).ToString());
        //
        if (!string.IsNullOrEmpty(this.LogoPath)&&File.Exists(this.LogoPath))
        {
            string dir = workDir;
            dir += System.IO.Path.DirectorySeparatorChar + "extmp";
            if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
            File.Copy(this.LogoPath,dir+System.IO.Path.DirectorySeparatorChar+RtId+".png",true);
            // The stored path is relative to workDir. For workDir "C:\w" and RtId "R1", the file
            // goes to "C:\w\extmp\R1.png" and the attribute holds "\extmp\R1.png".
            xE.SetAttribute("LogoExportPath", System.IO.Path.DirectorySeparatorChar+"extmp"+System.IO.Path.DirectorySeparatorChar+RtId +".png");
        }
        return xE.OuterXml;
    }
    /// <summary>
    /// 生成临时文件名或重建文件名
    /// </summary>
    /// <param name="type"></param>
    /// <param name="data"></param>
    /// <param name="rcId"></param>
    /// <param name="rtts"></param>
    /// <returns></returns>
    public string MakeFileName(CESEnum_TmpWordNamingRule type,Dictionary<string, Dictionary<string, object>> data,string rcId,ESRtTables rtts)
    {
        // Takes the spec for the given case, lets ReplaceNameVars expand its tags, then removes
        // any remaining angle brackets.
        string namespec = NamingRule.GetSpec_(type);
        ReplaceNameVars(ref namespec,data,rcId,rtts);
        namespec = namespec.Replace("<", "").Replace(">", "");
        //这些特殊符号不能用做文件命的名,需要替换掉
        namespec = namespec.Replace("\\", "").Replace("/", "");
        namespec = namespec.Replace(":", "").Replace("*", "");
        namespec = namespec.Replace("?", "").Replace("\"", "");
        namespec = namespec.Replace("|", "");
        return namespec;
    }

    /// <summary>
    /// Works on the spec in place through ref. Because exceptions are swallowed, a failure part-way
    /// leaves the replacements made up to that point.
    /// </summary>
    private void ReplaceNameVars(ref string rtnameSpec,Dictionary<string, Dictionary<string, object>> data,string rcId,ESRtTables rtts)
    {
        try
        {
            //[系统变量替换]
            rtnameSpec = rtnameSpec.Replace("<" + RulePubFunc.cst_SysVar_tmpName + ">", this.Name);
            // currentDate gives "yyyy-MM-dd". currentDateTime adds hours, minutes, seconds and
            // milliseconds separated by dots.
            rtnameSpec = rtnameSpec.Replace("<" + RulePubFunc.cst_SysVar_currentDate + ">", DateTime.Now.ToString("yyyy-MM-dd"));
            rtnameSpec = rtnameSpec.Replace("<" + RulePubFunc.cst_SysVar_currentDateTime + ">", DateTime.Now.ToString("yyyy-MM-dd HH.mm.ss.fff"));
            rtnameSpec = rtnameSpec.Replace("<" + RulePubFunc.cst_SysVar_RcId + ">", rcId);            
            //
            List<string> tagList = new List<string>();
            int pos = 0;
            // Scans a copy and cuts it past each closing '>', so each search starts after the
            // previous tag. For "<T3.F7>-<x>", only "T3.F7" is collected, because "x" has no dot.
            // An unclosed '<' ends the scan.
            string rtNameSpec = rtnameSpec;
            int jj = 0;
            int kk = 0;
            string eLText = "";
            jj = rtNameSpec.IndexOf('<');
            while (jj >= 0)
            {
                kk = rtNameSpec.IndexOf('>', jj + 1);
                if (kk < 0) break;
                eLText = rtNameSpec.Substring(jj+1,kk-jj-1);
                pos = eLText.IndexOf('.');
                if (pos > -1)
                {
                    tagList.Add(eLText);
                }
                rtNameSpec=rtNameSpec.Substring(kk+1);
                jj = rtNameSpec.IndexOf('<');
            }
            // With no dotted tags left, only the system-variable replacements above apply.
            if (tagList.Count == 0) return;
            //
            string v;//实际值
            string sName_0;
            int tabId;
            CESEnum_TabStyle tabType;
            ESRtTable rtt;
            WordData ET0;
            ArrayList vAl;
            Dictionary<string, object> fieldList;
            if (data != null && data.Count > 0)
            {
                foreach (string sName in data.Keys)
                {
                    // Data keys have the form "T{tableId}|{style}". For example, "T3|n" gives
                    // table id 3 and style n. A key that is not in this form throws, and the
                    // exception is swallowed.
                    tabType = (CESEnum_TabStyle)int.Parse(sName.Split('|')[1]);
                    if (tabType != CESEnum_TabStyle.simple) continue;
                    tabId = int.Parse(sName.Split('|')[0].Substring(1));
                    rtt = rtts.ItemById(tabId);
                    fieldList = data[sName];
                    foreach (string fName in fieldList.Keys)
                    {
                        // Maps the field name to its id through the table definition, giving the
                        // same T{id}.F{id} form that Desc2Spec produces.
                        sName_0 = "T" + tabId + ".F" + rtt.Fields.Item(fName).Id;
                        if (tagList.Contains(sName_0))
                        {
                            // Each field's value is a list of WordData items, and only the first
                            // item feeds the file name.
                            vAl = fieldList[fName] as ArrayList;
                            if (vAl.Count == 0) continue;//空列表时
                            ET0 = (WordData)vAl[0];
                            if (ET0.Val == null) continue;//空值时
                            // Dates are written without separators, as yyyyMMdd, HHmmss or
                            // yyyyMMddHHmmss depending on the time format.
                            if (ET0.BaseType == CESEnum_BaseType.esBaseTypeDate)
                            {
                                if (ET0.TimeFmt == CESEnum_TimeFmt.pureDate)
                                {
                                    DateTime dt = (DateTime)ET0.Val;
                                    v = dt.ToString("yyyyMMdd");
                                }
                                else if (ET0.TimeFmt == CESEnum_TimeFmt.pureTime)
                                {
                                    DateTime dt = (DateTime)ET0.Val;
                                    v = dt.ToString("HHmmss");
                                }
                                else
                                {
                                    v = ((DateTime)ET0.Val).ToString("yyyyMMddHHmmss");
                                }
                            }
                            else
                            {
                                v = ET0.Val.ToString(); //把所有类型都转换为字符串类型
                            }
                            rtnameSpec = rtnameSpec.Replace("<" + sName_0 + ">", v);
                        }
                    }
                }
            }
            // Removes every dotted tag that got no value, such as fields missing from the data,
            // empty lists, null values or non-simple tables.
            foreach (string sss in tagList)
            {
                 rtnameSpec = rtnameSpec.Replace("<" + sss + ">", "");  
            }
        }
        catch { }
    }

    /// <summary>
    /// Returns "docx" for any format other than docm. With contantPoint true the result includes
    /// the dot, for example ".docm".
    /// </summary>
    public string FileExt(bool contantPoint=true)
    {
        string fileExt = "docx";
        switch (FileFormat)
        {
            case CESEnum_fileFormatWord.docx:
                fileExt = "docx";
                break;
            case CESEnum_fileFormatWord.docm:
                fileExt = "docm";
                break;
        }
        if (contantPoint) fileExt = "." + fileExt;
        return fileExt;
        
    }
}
public class ESTmpWords :BOList<ESTmpWord>
{
    public void Add(ESTmpWord item)
    {
        // Templates are keyed by their RtId, with the object id as the list id.
        this.Add(item.RtId,item,item.ObjId);
    }
}
