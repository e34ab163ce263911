/*
 * Describes a rule that fills destination WebApi fields. Each fill entry pairs a destination field
 * id and name with an expression. cRuleWebApiWriter keeps the target name, the source tables
 * (Dts), join and filter conditions, and a fill list. MakeRuleSpec first runs _PreCompile, which
 * can rename tables and fields in every stored expression. It then builds a "specs" XML holding
 * two "spec" variants, usedb 0 and usedb 1, each with a generated select statement. MakeDesc
 * renders a coloured XML description, and the m_SaveXml methods write the rule and its fill
 * entries to XML.
 */
using System;
using System.Xml;
using System.Data;
using System.Collections.Generic;

/// <summary>
/// One fill entry: which destination field gets which expression, and the base type used to parse
/// that expression.
/// </summary>
public class CESType_RuleFillApi_Req
{
    /// <summary>
    /// Serves as the entry's list key and names its select column, so field id 12 becomes column
    /// key "F12".
    /// </summary>
    public int WebApiApiFIdDest;
    public int WebApiApiTIdDest;
    public CESEnum_WebApiTabType TabType;

    public string WebApiFldName = "";

    internal string m_sTabName = "";
    public string Expr = "";
    /// <summary>
    /// Cast to ClESRule.ESRuleDataType when the expression is parsed, and saved to XML as its
    /// integer value.
    /// </summary>
    public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeString;

}


/// <summary>
/// Ordered list of fill entries keyed by destination field id, with a cached text description built
/// from them.
/// </summary>
public class ESRuleApi_FillManner : BOList<CESType_RuleFillApi_Req>
{
    //界面描述
    private string m_sDesc = "";
    /// <summary>
    /// Built lazily, only when the list has entries and the cache is empty. An empty list yields ""
    /// without building anything.
    /// </summary>
    public string Desc
    {
        get
        {
            // Add does not clear m_sDesc, so entries added after the first read stay out of the
            // text until MakeDesc or m_replaceName runs again.
            if ((this.Count > 0) && (String.IsNullOrEmpty(m_sDesc)))
            {
                this.MakeDesc();
            }
            return m_sDesc;
        }
    }

    public void Add(
        int webApiFIdDest, string fldName, string expr, CESEnum_BaseType baseType
        )
    {
        CESType_RuleFillApi_Req fillManner_in = new CESType_RuleFillApi_Req();
        fillManner_in.WebApiApiFIdDest = webApiFIdDest;
        fillManner_in.WebApiFldName = fldName;
        fillManner_in.Expr = expr;
        fillManner_in.BaseType = baseType;
        // The id is passed twice, as a string key and as an integer, so entries are found by
        // destination field id.
        this.Add(webApiFIdDest.ToString(), fillManner_in, webApiFIdDest);

    }

    /// <summary>
    /// Writes one "    name = expr" line per entry, with newlines between entries and none at the
    /// end. For entries A=1 and B=x this gives "    A = 1", a newline, then "    B = x". An empty
    /// list gives "".
    /// </summary>
    public void MakeDesc()
    {
        string desc = "";
        string stemp = "";
        CESType_RuleFillApi_Req fillManner_in = null;

        for (int i = 0; i < this.Count; i++)
        {
            fillManner_in = this.Item(i);
            stemp = String.Format("    {0} = {1}", fillManner_in.WebApiFldName, fillManner_in.Expr);

            if (i > 0)
            {
                desc += Environment.NewLine;
            }

            desc += stemp;
        }

        this.m_sDesc = desc;

    }

    /// <summary>
    /// Rewrites every entry's expression with RulePubFunc.ReplaceNameInExpr, then rebuilds the
    /// description so it matches. If both names are empty, nothing changes and the cached text is
    /// kept.
    /// </summary>
    internal void m_replaceName(string replaceDtName = "", string replaceFldNames = "")
    {
        //replaceDtName是被替换成的新的，replaceFldNames是被替换的老的
        if ((String.IsNullOrEmpty(replaceDtName)) && (String.IsNullOrEmpty(replaceFldNames)))
        {
            return;
        }


        string newExpr = "";
        CESType_RuleFillApi_Req fillManner_in = null;

        for (int i = 0; i < this.Count; i++)
        {
            fillManner_in = this.Item(i);

            newExpr = RulePubFunc.ReplaceNameInExpr(fillManner_in.Expr, replaceDtName, replaceFldNames);
            fillManner_in.Expr = newExpr;

        }

        this.MakeDesc();
    }

    //内部：输出成XML元素
    internal XmlElement m_SaveXml(XmlDocument doc)
    {
        // Emits a MannersReq element with one Manner child per entry, in list order. Each child
        // carries FldName, expr, TabName and the integer BaseType; the destination field id is not
        // written.
        XmlElement eleSub = doc.CreateElement("MannersReq");


        XmlElement eleManner = null;

        foreach (CESType_RuleFillApi_Req item in this)
        {
            eleManner = doc.CreateElement("Manner");


            eleSub.AppendChild(eleManner);

            eleManner.SetAttribute("FldName", item.WebApiFldName);
            eleManner.SetAttribute("expr", item.Expr);
            eleManner.SetAttribute("TabName", item.m_sTabName);

            eleManner.SetAttribute("BaseType", ((int)(item.BaseType)).ToString());
            

        }
        return eleSub;
    }

}//class


/// <summary>
/// Rule that turns fill entries plus join and filter conditions into SQL specs, a description and
/// saved XML for writing to a WebApi.
/// </summary>
public class cRuleWebApiWriter : cRuleBase
{
    public int WebApiIdDest = 0;
    public ESWebApi WebApiDest = null;

    private ESRuleApi_FillManner m_oFillManner = new ESRuleApi_FillManner();
    public ESRuleApi_FillManner FillManner
    {
        get
        {
            return this.m_oFillManner;
        }
    }



    /// <summary>
    /// Source table name(s). Init receives it on every precompile, renaming rewrites it, and the
    /// description shows it inside angle brackets.
    /// </summary>
    public string Dts = "";

    /// <summary>
    /// XML text whose root's child elements each hold a "left" and a "right" expression. The loop
    /// below casts every child to XmlElement, so the root must contain only elements.
    /// </summary>
    public string JoinCond = "";
    public string WebApiNameDest = "";

    /// <summary>
    /// Fixes the rule type, so callers never set it on this class.
    /// </summary>
    public cRuleWebApiWriter()
    {
        this.RuleType = Enum_RuleType.eRuleWebApiWriter;
    }

    //预编译，保证内部描述等已经就位。
    protected override void _PreCompile(
        CESTypeConnState st,
        string replaceDtName = "",
        string replaceFldNames = "")
    {
        // Init runs before any renaming, so it sees the stored Dts.
        this.Init(st, this.Dts, "", replaceDtName, replaceFldNames);



        // Renaming runs only when at least one replacement name is given.
        if ((!String.IsNullOrEmpty(replaceDtName)) || (!String.IsNullOrEmpty(replaceFldNames)))
        {
            this._ReplaceNameInContent(replaceDtName, replaceFldNames);
        }


    }//function

    /// <summary>
    /// Rename order: base content, fill expressions, join condition, then Dts. MakeDesc comes last
    /// so the description shows the new names. Dts takes only the new table name.
    /// </summary>
    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        if ((String.IsNullOrEmpty(replaceDtName)) && (String.IsNullOrEmpty(replaceFldNames)))
        {
            return;
        }

        base._ReplaceNameInContent(replaceDtName, replaceFldNames);


        this.m_oFillManner.m_replaceName(replaceDtName, replaceFldNames);


        //找到join条件中的各节点（exp节点），然后
        // 调用m_oExp.ChangeExpWithNewDtDfNames()改写
        if (!String.IsNullOrEmpty(this.JoinCond))
        {
            // This loads the join XML into the shared m_xmllUtil document, replacing whatever it
            // held before.
            m_xmllUtil.LoadXml(this.JoinCond);//带有表达式
            XmlElement documentElement = m_xmllUtil.DocumentElement;


            string expr = "";
            string newExpr = "";
            foreach (XmlElement node in documentElement.ChildNodes)
            {
                expr = node.GetAttribute("left");
                newExpr = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, expr);
                // An attribute is written back only when its expression actually changed.
                if (newExpr != expr)
                {
                    node.SetAttribute("left", newExpr);
                }

                expr = node.GetAttribute("right");
                newExpr = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, expr);
                if (newExpr != expr)
                {
                    node.SetAttribute("right", newExpr);
                }
            }


            // JoinCond is replaced by the re-serialised root element, with any rewritten
            // expressions.
            this.JoinCond = documentElement.OuterXml;

        }//if(!String.IsNullOrEmpty(this.JoinCond))


        this.ChangDtNameWithNewOne_(ref this.Dts, replaceDtName);






        this.MakeDesc();

    }//function

    /// <summary>
    /// Returns the specs XML, or "" if any step throws; the error is then recorded through SetErr
    /// instead of being rethrown.
    /// </summary>
    internal string MakeRuleSpec(
        CESTypeConnState st,
        string replaceDtName = "",
        string replaceFldNames = "")
    {
        try
        {
            // Precompile must come first so the SQL below uses renamed expressions and a current
            // description.
            _PreCompile(st, replaceDtName, replaceFldNames);

            //-------
            XmlElement eleSpecs = m_xmllUtil.CreateElement("specs");


            String stemp = "";


            XmlElement eleSpec = null;




            // The first spec (usedb 0) comes from the plain query. The second (usedb 1) comes from
            // the variant that also adds form-variable tables and conditions.
            eleSpec = m_xmllUtil.CreateElement("spec");
            eleSpecs.AppendChild(eleSpec);

            eleSpec.SetAttribute("usedb", "0");

            // m_oSql_intoDB always assigns stemp when it returns, so reusing stemp for the second
            // spec cannot leak the first query.
            m_oSql_intoDB(ref stemp);

            if (!String.IsNullOrEmpty(stemp))
            {
                eleSpec.SetAttribute("sql", stemp);
            }
            getSpec_(ref eleSpec);






            eleSpec = m_xmllUtil.CreateElement("spec");
            eleSpecs.AppendChild(eleSpec);

            eleSpec.SetAttribute("usedb", "1");

            m_oSql_intoDB(ref stemp, true);

            if (!String.IsNullOrEmpty(stemp))
            {
                eleSpec.SetAttribute("sql", stemp);
            }
            getSpec_(ref eleSpec, true);







            // The "cond" element is added only when an execution condition exists.
            if (!String.IsNullOrEmpty(this.ExecCond))
            {
                XmlElement eleCond = (XmlElement)(eleSpecs.AppendChild(m_xmllUtil.CreateElement("cond")));
                eleCond.InnerXml = GetExecCondSpec_(st, replaceDtName, replaceFldNames);
            }

            return eleSpecs.OuterXml;





        }
        catch (Exception e1)
        {
            SetErr("Error in cRuleWebApiWriter.GetSpec_: " + e1.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
    }//function

    /// <summary>
    /// Builds one select statement through a fixed sequence. The mode flag is set first, stored
    /// expressions are cleared, then select columns and where/having conditions are parsed from
    /// this rule. The from list and join conditions are gathered next, then form-variable parts
    /// (in-DB mode only), then group-by. Clauses are appended only when non-empty, so with no
    /// tables the result is just "select" plus the columns.
    /// </summary>
    private void m_oSql_intoDB(ref string sql, bool isInDB = false)
    {       
        Dictionary<string, string> select = new Dictionary<string, string>();
        Dictionary<string, string> from = new Dictionary<string, string>();
        List<string> where = new List<string>();//where和join，最后用and连
        List<string> having = new List<string>();
        List<string> groupBy = new List<string>();

        // Set before any expression processing below, so every parse in this call runs in the same
        // mode.
        this.m_oExp.FormDataIn = (isInDB == true) ? 1 : 0;

        this.ClearAllExpr_();
        _getRelaDts();


        //循环解析表达式，添加到select
        _sql_procSelect(ref select);
        _sql_procWhereAndHaving(ref where, ref having);

        getSql_procSysVar_case(ref from, ref where, null);//内部调用Clear
        getSql_getFrom(ref from, true);
        getSql_getJoinRcId(ref where, from);//检查有哪些表，插入join条件，总有join、record_id等条件


        if (isInDB)
        {
            // Only the usedb 1 variant adds form-variable tables and conditions.
            getSql_formVarInDB(ref from, ref where);
        }

        //找group by
        bool bHasAggregateFunc = false;
        // Group-by detection runs after all select and where parsing has filled the expression
        // state.
        getSql_getGroupBy(ref bHasAggregateFunc, ref groupBy);


        //循环完成后，组拼
        string stemp = "select ";
        //select
        stemp += this.Set2String_(select, ",", true);
        //from

        if (from.Count > 0)
        {
            stemp = stemp + " from " + this.Set2String_(from, ",", true);
        }
        //where
        if (where.Count > 0)
        {
            // The collected where pieces are joined with " and ".
            stemp = stemp + " where " + this.Set2String_(where, " and ");
        }

        //group
        if (groupBy.Count > 0)
        {
            stemp = stemp + " group by " + this.Set2String_(groupBy, ",");
        }

        //having
        if (having.Count > 0)
        {
            stemp = stemp + " having " + this.Set2String_(having, ",");
        }
        //返回之
        sql = stemp;
    }//function



    //--------------sql
    private void _sql_procSelect(ref Dictionary<string, string> select)
    {
        // Parses each fill expression with its base type into SQL text and a spec element. The
        // entry is recorded as a "fld" element under "select", and the SQL is added as column "F"
        // + destination id.
        int cnt = this.FillManner.Count;

        //逐个处理结果
        XmlElement eleFld = null;
        string finalSql = "";
        bool bHasTableRef = false;
        XmlElement eleSpec = null;
        CESType_RuleFillApi_Req fillApi_fill = null;

        string stemp = "";
        for (int i = 0; i < cnt; i++)
        {
            fillApi_fill = this.FillManner.Item(i);

            stemp = "F" + fillApi_fill.WebApiApiFIdDest.ToString();

            // finalSql, bHasTableRef and eleSpec are passed by ref and reused, so each iteration
            // takes its values from this call.
            _ParseExpression(ref this.m_oAllExpr, fillApi_fill.Expr,
                (ClESRule.ESRuleDataType)fillApi_fill.BaseType,
                ref finalSql, ref bHasTableRef, ref eleSpec);


            eleFld = m_xmllUtil.CreateElement("fld");

            eleFld.SetAttribute("baseType", ((int)fillApi_fill.BaseType).ToString());
            eleFld.SetAttribute("expr", fillApi_fill.Expr);
            eleFld.SetAttribute("fldIdDest", fillApi_fill.WebApiApiFIdDest.ToString());
            eleFld.SetAttribute("fldName", fillApi_fill.WebApiFldName);
            eleFld.SetAttribute("finalSql", finalSql);
            eleFld.AppendChild(eleSpec);//子元素加进去
            Add2AllExpr_(eleFld, "select");

            // Dictionary.Add throws on a duplicate key, so two entries with the same destination
            // field id fail the whole spec.
            select.Add(stemp, finalSql);



        }//for
    }//function





    /// <summary>
    /// Filter and join conditions are combined and verified as one boolean expression. A verify
    /// failure throws ESUserInputException with the expression error; a GetSpec failure throws
    /// ESProgException.
    /// </summary>
    private void _sql_procWhereAndHaving(ref List<string> where, ref List<string> having)
    {
        if ((String.IsNullOrEmpty(this.FilterCond))
            && (String.IsNullOrEmpty(this.JoinCond)))
        {
            return;
        }


        string stemp = _CombineFilterAndJoin(this.FilterCond, this.JoinCond);
        string scond = "";
        if (!m_oExp.Verify(ClESRule.ESRuleDataType.esRuleDataTypeBool, stemp, ref scond))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }


        String strSql = "";//字符串条件表达式
        String strJoin = "";//表关联
        string strHaving = "";

        //
        //用户条件
        if (!m_oExp.GetSpec(scond, (int)this.DbType, ref strSql,
                        ref strJoin, ref strHaving, true))
        {
            throw new ESProgException("Error in getSql_parseWhere_");
        }

        //转换到Dictionary
        if (!String.IsNullOrEmpty(strJoin))
        {
            where.Add(strJoin);
        }
        // The join part goes to the where list and the having part to the having list. The main
        // condition text is recorded only through Add2AllExpr_ under "where".
        if (!String.IsNullOrEmpty(strHaving))
        {
            having.Add(strHaving);
        }


        Add2AllExpr_(strSql, "where");

    }//function



    /// <summary>
    /// Builds the readable sentence (sByWhat) and a "desc" XML element. The element holds the text
    /// plus one coloured node per highlighted segment, and the result is stored in RuleDesc.
    /// </summary>
    public void MakeDesc()
    {
        string head = this.Dts;
        head = "<" + head + ">";

        string dscJoin = "";
        if (!String.IsNullOrEmpty(this.JoinCond))
        {
            dscJoin = "<" + this.GetErrMsg(35607, new string[0]/*DT join语句*/) + this._makeDesc_autoCut(this.getSql_ParseJoin_(this.JoinCond)) + ">";
        }

        string dscFC = "";
        if (!String.IsNullOrEmpty(this.FilterCond))
        {
            dscFC = "<" + this.GetErrMsg(35608, new string[0]/*过滤条件*/) + this.FilterCond + ">";
        }

        string sByWhat = "";
        sByWhat = this.GetErrMsg(35609, new string[0]/*逻辑：按照*/) 
            + head + this.GetErrMsg(35610, new string[0]/*成员执行以下逻辑*/);
        // Resource 35612 ends the sentence when there is neither a join nor a filter; otherwise
        // 35611 is used before the indented conditions.
        if (String.IsNullOrEmpty(dscJoin) && String.IsNullOrEmpty(dscFC))
        {
            sByWhat += this.GetErrMsg(35612, new string[0]/*：*/);
        }
        else
        {
            sByWhat += this.GetErrMsg(35611, new string[0]/*，使得：*/);
        }

        //第二句：
        string tb7 = cstSpace; //"    ";
        string rt = Environment.NewLine;
        if (!String.IsNullOrEmpty(dscJoin))
        {
            sByWhat = sByWhat + rt + tb7 + dscJoin;
        }

        if (!String.IsNullOrEmpty(dscFC))
        {
            sByWhat = sByWhat + rt + tb7 + dscFC;
        }

        // sName always contains at least the angle brackets, so its blue node is always added; the
        // same holds for head.
        string sName = "<" + this.WebApiNameDest + ">";
        sByWhat = sByWhat + cRuleBase.cstRtn
            + ResourceExternal.LoadResString("85900", "按以下方式调用WebApi：") + sName + ": ";



        string desc2 = "";
        // Reading FillManner.Desc here triggers its lazy build when needed. The helper also
        // appends to sByWhat through the ref.
        desc2 = this._makeDesc_fillManner(this.FillManner.Desc, ref sByWhat);

        //执行条件
        string des_execcond = "";

        des_execcond = _makeDesc_ExecCond(this.ExecCond, ref sByWhat);

        //------------String格式
        XmlElement eleDsc = m_xmllUtil.CreateElement("desc");
        eleDsc.SetAttribute("txt", sByWhat);

        //DT标题
        if (!String.IsNullOrEmpty(head))
        {
            _makeDesc_newRGBNode(ref eleDsc, head, 255, 0, 0); //红色显示
        }

        //大属性
        if (!String.IsNullOrEmpty(dscJoin))
        {
            _makeDesc_newRGBNode(ref eleDsc, dscJoin, 192, 86, 0); //酒红
        }

        //大属性
        if (!String.IsNullOrEmpty(dscFC))
        {
            _makeDesc_newRGBNode(ref eleDsc, dscFC, 0, 128, 0); //绿色
        }

        if (!String.IsNullOrEmpty(sName))
        {
            _makeDesc_newRGBNode(ref eleDsc, sName, 0, 0, 255); //蓝
        }


        if (!String.IsNullOrEmpty(desc2))
        {
            _makeDesc_newRGBNode(ref eleDsc, desc2, 0, 0, 255); //蓝
        }


        if (!String.IsNullOrEmpty(des_execcond))
        {
            _makeDesc_newRGBNode(ref eleDsc, des_execcond, 0, 128, 0); // 绿
        }

        // The description is stored as XML text and not as the element itself.
        this.RuleDesc = eleDsc.OuterXml;

    }//function

    //输出成XML元素
    internal XmlElement m_SaveXml(XmlDocument doc)
    {
        // Writes a "Rule" element: enums as integers, booleans as "1" or "0", and the fill entries
        // as a MannersReq child.
        XmlElement eleEntry = doc.CreateElement("Rule");//自己

        eleEntry.SetAttribute("RuleName", this.RuleName);
        eleEntry.SetAttribute("RuleType", ((int)RuleType).ToString());
        eleEntry.SetAttribute("FilterCond", this.FilterCond);
        eleEntry.SetAttribute("ExecCond", this.ExecCond);

        eleEntry.SetAttribute("JoinCond", this.JoinCond);

        eleEntry.SetAttribute("DTs", this.Dts);
        eleEntry.SetAttribute("Op", this.Op);


        eleEntry.SetAttribute("AppOrder", AppOrder.ToString());
        eleEntry.SetAttribute("DBType", ((int)DbType).ToString());
        eleEntry.SetAttribute("WebApiNameDest", this.WebApiNameDest);


        eleEntry.SetAttribute("UseIsNull", (this.UseIsNull ? "1" : "0"));
        eleEntry.SetAttribute("DistinctFromSelf", (this.DistinctFromSelf ? "1" : "0"));
        eleEntry.SetAttribute("AppHide", (this.AppHide ? "1" : "0"));
        eleEntry.SetAttribute("AppMenu", (this.AppMenu ? "1" : "0"));
        eleEntry.SetAttribute("AppVBA", (this.AppVBA ? "1" : "0"));
        eleEntry.SetAttribute("RuleRemark", this.RuleRemark);





        eleEntry.AppendChild(this.FillManner.m_SaveXml(doc));

        return eleEntry;
    }

}//class

/// <summary>
/// List of WebApi writer rules; this class adds nothing of its own to BOList.
/// </summary>
public class cRuleWebApiWriters : BOList<cRuleWebApiWriter>
{





}//class
