/*
 * Holds one integrated control command query: its data source, join and filter conditions, and two
 * XML strings that are parsed into lists, QryParams into parameter entries and FillManner into
 * variable assignments. Both setters and ChangeDerivedSource share one XmlDocument. GetSpec_ turns
 * the data source, conditions and variables into a simple query rule and stores the generated spec
 * in QrySpec. It then merges the rule's related tables and fields into m_oHoDraw. When source
 * names are given, it also rewrites the stored names and rebuilds the FillManner XML from the
 * updated variables.
 */
using System.Collections.Generic;
using System.Xml;

#region CESType_SmCmdPara
/// <summary>
/// Name and base type of one query parameter, filled by the QryParams setter from an element's name
/// and syntax attributes.
/// </summary>
public class CESType_SmCmdPara
{
    public string PName = "";
    public CESEnum_BaseType DType = CESEnum_BaseType.esBaseTypeString;
}
#endregion


#region CESType_SmCmdVar
/// <summary>
/// One variable assignment: the variable name and the expression text taken from an element's inner
/// text in FillManner.
/// </summary>
public class CESType_SmCmdVar
{
    public string VName = "";
    public string Text = "";
}
#endregion


#region ESSmCmdQry  控制集成命令类
/// <summary>
/// 控制集成命令类
/// </summary>
public class ESSmCmdQry : cBO
{

    List<CESType_SmCmdPara> _paras = new List<CESType_SmCmdPara>();
    List<CESType_SmCmdVar> _vars = new List<CESType_SmCmdVar>();
    private string _strQryParams = "";
    private string _fillmanner = "";
    /// <summary>
    /// Shared by the QryParams and FillManner setters and by ChangeDerivedSource; each LoadXml
    /// replaces the previous content, so it holds only the last parsed string.
    /// </summary>
    private XmlDocument _xdoc = new XmlDocument();

    public string CmdDesc = "";
    public string RtnSyntax = "";
    public string DataSrc = "";
    public string JoinCond = "";
    public string Filter = "";

    /// <summary>
    /// 查询的接口描述
    /// </summary>
    public string QryDesc = "";
    /// <summary>
    /// 生成的查询说明
    /// </summary>
    public string QrySpec = "";
    /// <summary>
    /// 查询中包含的返回变量清单
    /// </summary>
    public string RtnVars = "";

    /// <summary>
    /// 规则类型
    /// </summary>
    public int AppId;

    /// <summary>
    /// 命令类型
    /// </summary>
    public int CmdType;

    /// <summary>
    /// Collects related tables, fields and the other two relation sets from GetSpec_, and is
    /// exposed internally as m_oHoDraw.
    /// </summary>
    private ESType_RuleRelation mvarRela = new ESType_RuleRelation();

    public ESSmCmdQry()
    {
        ObjType = CESEnum_objType.objSmsQry;
    }
    int mvarid;

    /// <summary>
    /// 编号
    /// </summary>
    public int Id
    {
        get { return mvarid; }
        set { mvarid = value; }
    }

    int mvarId_;
    public int Id_0
    {
        get { return mvarId_; }
        internal set { mvarId_ = value; }
    }

    internal override void RefreshByDB_()
    {
        base.RefreshByDB_();
        // Copies the current Id into Id_0 each time base data is refreshed.
        Id_0 = Id;
    }

    /// <summary>
    /// 查询参数集
    /// </summary>
    public string QryParams
    {
        get { return _strQryParams; }
        // The string is stored and the list cleared before parsing, so an empty or null value
        // leaves no parameters, and malformed XML makes LoadXml throw with the list already empty.
        set
        {
            _strQryParams = value;
            _paras.Clear();
            if (string.IsNullOrEmpty(_strQryParams))
            {
                return;
            }
            _xdoc.LoadXml(_strQryParams);
            XmlElement el = _xdoc.DocumentElement;
            string pname = "";
            string strType = "";
            CESType_SmCmdPara p = null;
            CESEnum_BaseType btype = CESEnum_BaseType.esBaseTypeString;
            foreach (XmlElement ele in el.ChildNodes)
            {
                pname = Pubfunc.getNodeAttr(ele, "name", "");
                strType = Pubfunc.getNodeAttr(ele, "syntax", "");
                // The type comes from the last three characters of syntax, for example "Amount[N]"
                // gives esBaseTypeNum and "Start[D]" gives esBaseTypeDate.
                switch (strType.Substring(strType.Length - 3))
                {
                    case "[D]": btype = CESEnum_BaseType.esBaseTypeDate; break;
                    case "[S]": btype = CESEnum_BaseType.esBaseTypeString; break;
                    case "[N]": btype = CESEnum_BaseType.esBaseTypeNum; break;
                }
                p = new CESType_SmCmdPara();
                p.PName = pname;
                p.DType = btype;
                _paras.Add(p);
            }
        }
    }
    /// <summary>
    /// 参数
    /// </summary>
    /// <param name="i"></param>
    /// <returns></returns>
    public CESType_SmCmdPara Para(int i)
    {
        return _paras[i];
    }
    /// <summary>
    /// 参数个数
    /// </summary>
    public int ParaCount
    {
        get
        {
            return _paras.Count;
        }
    }
    /// <summary>
    /// 变量赋值
    /// </summary>
    /// <param name="i"></param>
    /// <returns></returns>
    public CESType_SmCmdVar Var(int i)
    {
        return _vars[i];
    }
    /// <summary>
    /// 变量赋值个数
    /// </summary>
    public int VarCount
    {
        get
        {
            return _vars.Count;
        }
    }
    /// <summary>
    /// 变量赋值方式
    /// </summary>
    public string FillManner
    {
        get { return _fillmanner; }
        // Same store, clear, then parse order as QryParams: each child element becomes one
        // variable, with its name attribute as VName and its inner text as Text.
        set
        {
            _fillmanner = value;
            _vars.Clear();
            if (string.IsNullOrEmpty(_fillmanner))
            {
                return;
            }
            _xdoc.LoadXml(_fillmanner);
            XmlElement el = _xdoc.DocumentElement;
            CESType_SmCmdVar v = null;

            foreach (XmlElement ele in el.ChildNodes)
            {
                v = new CESType_SmCmdVar();
                v.VName = Pubfunc.getNodeAttr(ele, "name", "");
                v.Text = ele.InnerText;
                _vars.Add(v);
            }
        }
    }

    /// <summary>
    /// 关系列表
    /// </summary>
    internal ESType_RuleRelation m_oHoDraw
    {
        get { return mvarRela; }
    }

    internal void GetSpec_(CESTypeConnState cnn, string orgName = "", string derived_ = "")
    {
        cRuleQry rr = new cRuleQry();
        rr.RuleName = Name;
        rr.RuleType = Enum_RuleType.eRuleQrySimple;
        rr.Dts = DataSrc;
        rr.FilterCond = Filter;
        rr.JoinCond = JoinCond;

        CESType_SmCmdVar var = null;
        int i = 0;
        // Variables become fill entries numbered from 1 in list order, so the first variable gets
        // sequence 1 and order 1, each as a string set-value operation.
        for (i = 0; i < VarCount; i++)
        {
            var = Var(i);
            rr.FillManner.Add(i + 1, var.VName, var.Text, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, i + 1, false, CESEnum_BaseType.esBaseTypeString, 0);
        }
        string qry = "";
        qry = rr.GetSpec_(cnn, orgName, derived_, false);
        // An empty spec is taken as failure and reported through ThrowError with the rule's
        // ErrInfo.
        if (string.IsNullOrEmpty(qry))
        {
            ThrowError(rr.ErrInfo);
        }
        // Each relation set of the rule is passed with a comma separator to f_mergeSet, which
        // updates the matching set of mvarRela by reference.
        Pubfunc.f_mergeSet(rr.Rela.RelaDataTables, ref mvarRela.RelaDataTables, ',');
        Pubfunc.f_mergeSet(rr.Rela.RelaDataFields, ref mvarRela.RelaDataFields, ',');
        Pubfunc.f_mergeSet(rr.Rela.RelaRtts, ref mvarRela.RelaRtts, ',');
        Pubfunc.f_mergeSet(rr.Rela.RelaRtfs, ref mvarRela.RelaRtfs, ',');
        this.QrySpec = qry;
        // Renaming runs after QrySpec is stored, so it changes DataSrc, Filter, JoinCond and the
        // variable texts for later use, not the spec just produced.
        ChangeDerivedSource(orgName, derived_);
    }


    void ChangeDerivedSource(string oSrc = "", string nSrc = "")
    {
        // With neither name given, nothing is rewritten.
        if (string.IsNullOrEmpty(oSrc) && string.IsNullOrEmpty(nSrc))
        {
            return;
        }
        RulePubFunc.ChangDtNameWithNewOne_(ref DataSrc, oSrc);
        if (!string.IsNullOrEmpty(Filter))
        {
            Filter = RulePubFunc.ReplaceNameInExpr(Filter, oSrc, nSrc);
        }
        if (!string.IsNullOrEmpty(JoinCond))
        {
            RulePubFunc.ReplaceNameInJoinCondXml(ref JoinCond, oSrc, nSrc);
        }
        // The variable texts are rewritten in place, and the FillManner XML is rebuilt from them
        // as a vars root with one var element per variable. The field is set directly, so the
        // setter does not reparse the XML and clear the list.
        XmlElement elRoot = _xdoc.CreateElement("vars");
        XmlElement ele = null;
        string v = "";
        for (int i = 0; i < _vars.Count; i++)
        {
            v = _vars[i].Text;
            v = RulePubFunc.ReplaceNameInExpr(v, oSrc, nSrc);
            _vars[i].Text = v;
            ele = _xdoc.CreateElement("var");
            ele.SetAttribute("name", _vars[i].VName);
            ele.InnerText = _vars[i].Text;
            elRoot.AppendChild(ele);
        }
        _fillmanner = elRoot.OuterXml;
    }
}
#endregion


#region ESSmCmdQrys
/// <summary>
/// Typed list of command query objects.
/// </summary>
public class ESSmCmdQrys : BOList<ESSmCmdQry>
{
}
#endregion
