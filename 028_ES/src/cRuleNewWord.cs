/*
 * Defines the new-word rule and the list of its fill entries. ESRuleNewWord_FillManner holds one
 * entry per destination field, keyed by that field's id, and caches a text description that
 * MakeDesc rebuilds. cRuleNewWord turns its fill entries and filter condition into a select
 * statement. MakeRuleSpec precompiles with optional name replacements, _buildTsql assembles the
 * select, from, where, group by and having parts through base-class helpers, and the result is
 * wrapped in a specs element. _export writes the XML that the repository's ImportRule reads, and
 * MakeDesc stores a coloured description XML in RuleDesc.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using ClESRule;
using System.Xml;

/// <summary>
/// to describe fill manner of a newword rule
/// </summary>
public class ESRuleNewWord_FillManner : BOList<CESType_URuleFillRt>
{
    /// <summary>
    /// Cached description; it stays empty until MakeDesc runs.
    /// </summary>
    private string m_oDesc = "";
    public string Desc
    {
        get
        {
            // Built lazily on first read. Once built it is not rebuilt on later changes, so code
            // that changes entries calls MakeDesc itself, as ImportRule does.
            if (this.Count > 0 && string.IsNullOrEmpty(m_oDesc)) { MakeDesc(); }
            return m_oDesc;
        }
    }
    /// <summary>
    /// add new instance of CESType_URuleFillRt
    /// </summary>
    /// <param name="rtfIdDest"></param>
    /// <param name="fldName"></param>
    /// <param name="expr"></param>
    /// <param name="ifIndex"></param>
    /// <param name="baseType"></param>
    /// <param name="rttId"></param>
    /// <param name="style"></param>
    public void Add(int rtfIdDest, string fldName, string expr, bool ifIndex,
        CESEnum_BaseType baseType, int rttId = 0, CESEnum_TabStyle style = CESEnum_TabStyle.simple)
    {
        CESType_URuleFillRt obj = new CESType_URuleFillRt();

        obj.RtfIdDest = rtfIdDest;
        obj.FldName = fldName;
        obj.Expr = expr;
        obj.IfIndex = ifIndex;
        obj.BaseType = baseType;
        obj.RttId = rttId;
        obj.Style = style;
        // Stored under the destination field id as text and as a number, the same keying that the
        // repository's _GetBO uses.
        Add(rtfIdDest.ToString(), obj,rtfIdDest);
    }
    /// <summary>
    /// make desc
    /// </summary>
    public void MakeDesc()
    {
        string txt = "";
        string txt2 = "";

        CESType_URuleFillRt ele = null;
        // For example, entries Amount with a*2 and Qty with 1 give "    Amount = a*2", a newline,
        // then "    Qty = 1". Each line is indented four spaces, and there is no newline after the
        // last one.
        for (int i = 0; i < this.Count; i++)
        {
            ele = this.Item(i);
            txt2 = string.Format("    {0} = {1}", ele.FldName, ele.Expr);
            if (i > 0) { txt += System.Environment.NewLine; }
            txt += txt2;
        }

        m_oDesc = txt;
    }

    internal void ReplaceNameInExpr_(string replaceDtName = "", string replaceFldName = "")
    {
        // With neither name given, no expression is rewritten.
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldName))
        { return; }

        string aftercontent = "";
        CESType_URuleFillRt ele;

        for (int i = 0; i < this.Count; i++)
        {
            ele = this.Item(i);

            // Each expression is rewritten through RulePubFunc with the replacement names.
            aftercontent = RulePubFunc.ReplaceNameInExpr(ele.Expr,
                replaceDtName, replaceFldName);
            ele.Expr = aftercontent;
        }
        // The description is rebuilt because the expression texts changed.
        MakeDesc();
    }
    internal XmlElement _export(XmlDocument doc)
    {
        // The element and attribute names here (Manners, Manner, FldName, expr, ifIndex, BaseType,
        // DTName) are the ones ImportRule reads back.
        XmlElement ele = doc.CreateElement("Manners");
        XmlElement subele = null;
        foreach (CESType_URuleFillRt item in this)
        {
            subele = doc.CreateElement("Manner");
            ele.AppendChild(subele);

            subele.SetAttribute("FldName", item.FldName);
            subele.SetAttribute("expr", item.Expr);
            subele.SetAttribute("ifIndex", (item.IfIndex ? "1" : "0"));
            subele.SetAttribute("BaseType", ((int)(item.BaseType)).ToString());
            // DtName is only filled when the rule was loaded with export info.
            subele.SetAttribute("DTName", item.DtName);
        }

        return ele;
    }

}
/// <summary>
/// a class to represent suboperation: printword in docsuboperation of a command
/// </summary>
public class cRuleNewWord : cRuleBase
{

    #region constructor
    public cRuleNewWord() : base()
    {
        // The rule type is fixed at construction.
        RuleType = Enum_RuleType.eRuleNewWord;
    }
    #endregion

    #region property
    /// <summary>
    /// fill manner
    /// </summary>
    public ESRuleNewWord_FillManner FillManner { get { return m_oFillManner; } }
    /// <summary>
    /// Each rule owns one list instance; the property exposes it read-only, but its entries can
    /// still be changed.
    /// </summary>
    private ESRuleNewWord_FillManner m_oFillManner = new ESRuleNewWord_FillManner();

    public bool IfQuickOpen;

    /// <summary>
    /// 目标表格名
    /// </summary>
    public string RtNameDest = "";
    #endregion

    #region override
    protected override void _PreCompile(CESTypeConnState st,
        string replaceDtName = "", string replaceFldNames = "")
    {
        // Initialises with RtIdDest, so expressions are compiled against the destination table.
        Init(st, "", this.RtIdDest, replaceDtName, replaceFldNames);

        // Names are replaced only when at least one replacement is given.
        if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
        {
            _ReplaceNameInContent(replaceDtName, replaceFldNames);
        }
    }

    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        { return; }

        // Base content is replaced first, then the fill expressions, then MakeDesc runs so the
        // description shows the replaced text.
        base._ReplaceNameInContent(replaceDtName, replaceFldNames);
        FillManner.ReplaceNameInExpr_(replaceDtName, replaceFldNames);

        //after content and whenToDo should be finished and then desc can be made
        MakeDesc();
    }
    #endregion

    #region sql
    /// <summary>
    /// Returns a specs element holding the select spec and, when ExecCond is set, a cond child. On
    /// an exception it records the error and returns an empty string.
    /// </summary>
    internal string MakeRuleSpec(CESTypeConnState st,string replaceDtName = "", string replaceFldNames = "")
    {
        try
        {
            //precompiling
            _PreCompile(st, replaceDtName, replaceFldNames);

            //build Spec
            XmlElement xs = m_xmllUtil.CreateElement("specs");
            string selectstmt = "";
            XmlElement ele = null;
            //create select statements
            _buildTsql(ref selectstmt);

            // The assembled select statement is wrapped by the base getSpec_ into a single spec
            // element.
            ele = getSpec_(selectstmt);
            xs.AppendChild(ele);

            //cond value
            if (!string.IsNullOrEmpty(ExecCond))
            {
                // The cond node's content is produced by the base GetExecCondSpec_ with the same
                // replacement names.
                XmlNode xc = xs.AppendChild(this.m_xmllUtil.CreateElement("cond"));
                xc.InnerXml = this.GetExecCondSpec_(st, replaceDtName, replaceFldNames);
            }

            return xs.OuterXml;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in cRuleNewWord.GetSpec_: " + ex.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
    }

    #region TSQL
    /// <summary>
    /// build a query from existing properties
    /// </summary>
    /// <param name="selectstmt">query in return</param>
    private void _buildTsql(ref string selectstmt)
    {
        // flds maps a column alias to its SQL text; tbs and the lists gather the from, where,
        // group by and having parts.
        Dictionary<string, string> flds = new Dictionary<string, string>();
        Dictionary<string, string> tbs = new Dictionary<string, string>();
        //maintain flds in order
        List<string> lstJoin = new List<string>();
        List<string> lstHaving = new List<string>();
        List<string> lstGroup = new List<string>();

        // Clears expressions from any earlier build so a reused rule does not accumulate them.
        ClearAllExpr_();
        _fldsPart(ref flds);

        // The filter is parsed after the fields; its row part goes into lstJoin and its aggregate
        // part into lstHaving.
        _buildFromWhere(ref lstJoin, ref lstHaving);
        getSql_procSysVar_case(ref tbs, ref lstJoin, null);

        getSql_getFrom(ref tbs, true);
        getSql_getJoinRcId(ref lstJoin, tbs);
        bool ifgroup = false;
        getSql_getGroupBy(ref ifgroup, ref lstGroup, null, false, "");
        // Each clause is appended only when its collection is non-empty; with no tables, joins,
        // groups or havings the statement is just the select list.
        string content = "select ";
        //0.
        content += Set2String_(flds, ",", true, " as ");

        //1. 
        if (tbs.Count > 0)
        { content += " from " + Set2String_(tbs, ",", true, " as "); }
        //2.
        if (lstJoin.Count > 0)
        { content += " where " + Set2String_(lstJoin, " and "); }

        //3. 
        if (lstGroup.Count > 0)
        { content += " group by " + Set2String_(lstGroup, ","); }
        //4. 
        if (lstHaving.Count > 0)
        { content += " having " + Set2String_(lstHaving, ","); }

        selectstmt = content;
    }
    /// <summary>
    /// Make up ClRtMannerWhen instances according to 
    /// fill manner of a rule,
    /// </summary>
    /// <param name="flds"></param>
    private void _fldsPart(ref Dictionary<string, string> flds)
    {
        // Builds one select column per fill entry and registers each parsed expression as an fld
        // node under "select".
        int cnt = FillManner.Count;

        XmlElement xele = null;
        string fldname = "";

        //when: false if error occurs or whens conflict
        bool pass = false;
        //txt:when condition or add fields
        //tables: if when is false , it stores its, rather than txt's tables
        string txt = "";
        //elefrom:stores from part of subquery
        XmlElement wele = null;

        CESType_URuleFillRt ele = null;
        string key = "";
        for (int i = 0; i < cnt; i++)
        {
            ele = FillManner.Item(i);
            // The column alias is "F" plus the destination id, e.g. 57 gives "F57"; Dictionary.Add
            // throws on a repeated key.
            key = "F" + ele.RtfIdDest.ToString();
            // Parses the expression as the entry's base type; txt receives the SQL for the column
            // and wele a node that is attached below.
            _ParseExpression(ref m_oAllExpr, ele.Expr,
                (ClESRule.ESRuleDataType)ele.BaseType, ref txt, ref pass, ref wele, "");

            //field
            xele = m_xmllUtil.CreateElement("fld");
            xele.SetAttribute("baseType", ((int)ele.BaseType).ToString());
            xele.SetAttribute("expr", ele.Expr);
            xele.SetAttribute("fldIdDest", ele.RtfIdDest.ToString());
            xele.SetAttribute("fldName", ele.FldName);
            xele.SetAttribute("finalSql", txt);
            xele.AppendChild(wele);

            Add2AllExpr_(xele, "select");
            flds.Add(key, txt);
        }
    }

    /// <summary>
    /// 根据过滤条件，生成where 和 having 部分。
    /// </summary>
    /// <param name="lstJoin"></param>
    /// <param name="lstHaving"></param>
    private void _buildFromWhere(ref List<string> lstJoin,
        ref List<string> lstHaving)
    {
        // An empty filter adds no where or having part.
        string cond = FilterCond;
        if (string.IsNullOrEmpty(cond)) { return; }

        string whereTxt = "";
        string havingTxt = "";
        // The filter is parsed as a boolean and split into a row-level part for where and an
        // aggregate part for having.
        _ParseExpression(ref m_oAllExpr, cond, ESRuleDataType.Boolean,
            ref whereTxt, ref havingTxt, "where");

        if (!string.IsNullOrEmpty(whereTxt))
        {
            lstJoin.Add(whereTxt);
        }
        if (!string.IsNullOrEmpty(havingTxt))
        {
            lstHaving.Add(havingTxt);
        }
    }

    #endregion

    #endregion

    #region makeDesc


    /// <summary>
    /// Assembles the description text and an XML node with coloured segments, then stores it in
    /// RuleDesc.
    /// </summary>
    public void MakeDesc()
    {
        string desc0 = _makeDesc_uruleTrigger();
        string desc1 = _makeDesc_where();

        _makeDesc_getDataFromWhere(ref desc0, desc1);

        // The destination table name appears in angle brackets and is coloured red below.
        string xyz = "<" + RtNameDest + ">";

        desc0 += cstRtn +
            GetErrMsg(35817, new string[0]) +
            xyz + ": ";
        // Appends the fill description to desc0 and returns the segment to colour.
        string desc2 = _makeDesc_fillManner(FillManner.Desc, ref desc0);
        string desc3 = _makeDesc_ExecCond(ExecCond,ref desc0);


        XmlElement xe_desc = m_xmllUtil.CreateElement("desc");

        xe_desc.SetAttribute("txt", desc0);

        // Colours: destination red (255,0,0), filter condition and exec condition green (0,128,0),
        // fill manner blue (0,0,255).
        _makeDesc_newRGBNode(ref xe_desc, xyz, 255, 0, 0);

        //which condition
        if (!String.IsNullOrEmpty(desc1))
        {
            _makeDesc_newRGBNode(ref xe_desc, desc1
                , 0,
                128,
                0);
        }

        //fill manner        
        _makeDesc_newRGBNode(ref xe_desc, desc2,
            0,
                0,
                255
            );
        //execCond       
        if (!String.IsNullOrEmpty(desc3))
        {
            _makeDesc_newRGBNode(ref xe_desc, desc3
                    , 0,
                    128,
                    0);
        }
        // RuleDesc holds the whole desc element as XML text.
        this.RuleDesc = xe_desc.OuterXml;
    }


    #endregion


    #region _xyz
    

    /// <summary>
    /// Writes the rule as a Rule element; ImportRule reads most of these attribute names back.
    /// </summary>
    internal XmlElement _export(XmlDocument doc)
    {
        XmlElement ele = doc.CreateElement("Rule");

        ele.SetAttribute("RuleName", RuleName);
        ele.SetAttribute("RuleType", ((int)RuleType).ToString());
        ele.SetAttribute("FilterCond", FilterCond);
        ele.SetAttribute("ExecCond", ExecCond);
        ele.SetAttribute("Op", Op);
        ele.SetAttribute("AppOrder", AppOrder.ToString());
        ele.SetAttribute("DBType", ((int)DbType).ToString());
        ele.SetAttribute("RtNameDest", RtNameDest);
        ele.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
        ele.SetAttribute("IsDistinctFromSelf", DistinctFromSelf ? "1" : "0");
        ele.SetAttribute("AppHide", AppHide ? "1" : "0");
        ele.SetAttribute("AppMenu", AppMenu ? "1" : "0");
        ele.SetAttribute("AppVBA", AppVBA ? "1" : "0");
        ele.SetAttribute("IfQuickOpen", IfQuickOpen ? "1" : "0");
        ele.SetAttribute("RuleRemark", RuleRemark);
        // Fill entries are nested as the Manners child.
        ele.AppendChild(FillManner._export(doc));
        return ele;
    }
    #endregion

}

/// <summary>
/// all rules to send commands to write words right after a querty set is build
/// </summary>
public class cRuleNewWords : BOList<cRuleNewWord>
{
}
