/*
 * Defines field fill rules, a list of them keyed by field id, and a rule that compiles them into
 * one SELECT statement and a colour-marked XML description, plus a list of such rules keyed by
 * RuleId. _get_varNames drives the rule: _PreCompile initialises the expression engine and
 * optionally renames tables and fields across fill expressions, the join XML and sDts. buildSql
 * then collects the select, from, where, group by and having parts and joins them into one
 * statement, which getSpec_ turns into the returned XML. parseFillSet stores each fill's compiled
 * SQL and group-function flag on the fill, and remarkWhereAppend later reads them for match fills
 * under update and delete, so that order must hold. The expression engine m_oExp and the shared
 * XML document m_xmllUtil are reused by many steps, and m_xmllUtil is reloaded at several points.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Linq;
using ClESRule;

using CLDBCommon;

/// <summary>
/// 字段自动填充细则
/// </summary>
public class cRuleCadWriter_Fill
{
    // 规则ID
    public string RuleId = "";

    /// <summary>
    /// 字段名称
    /// </summary>
    public string FldName = "";

    //当前字段ID
    public string FldId = "";

    /// <summary>
    /// 表达式
    /// </summary>
    public string Expr = "";

    /// <summary>
    /// 填充方式
    /// </summary>
    public Enum_RuleFillOp Op;

    /// <summary>
    /// cRuleElement.cDbType
    /// </summary>
    public int FldType;

    /// <summary>
    /// 最终SQL片段
    /// </summary>
    public string FinalSql = "";

    /// <summary>
    /// 表达式是否包含分组函数
    /// </summary>
    public bool HasGrpFunc = false;
}

/// <summary>
/// 字段自动填充细则
/// </summary>
public class cRuleCadWriter_FillManner : BOList<cRuleCadWriter_Fill>
{
    #region 公共成员
    #region 属性
    /// <summary>
    /// Holds the text last built by MakeDesc; it is not refreshed when fills are added or edited,
    /// so MakeDesc or ReplaceNameInContent must run before it is read.
    /// </summary>
    public string Desc
    {
        get
        {
            return _oDesc;
        }
    }

    #endregion

    #region add方法
    public void Add(cRuleCadWriter_Fill  item)
    {
        // Fills are keyed by FldId, which lets cRuleCadWriter.parseFillSet call ContainsKey with a
        // bare field id to skip target fields that already have a fill.
        this.Add(item.FldId, item);
    }
    #endregion

    #region MakeDesc方法
    public void MakeDesc()
    {
        // Reset first so an empty list leaves an empty description rather than a stale one.
        _oDesc = "";
        if (this.Count == 0)
        {
            return;
        }

        string str = "";
        string expToAdd = "";

        // Each fill becomes one line: its expression, a marker holding a message text, then the
        // field name; e.g. a match fill "A.x" for field F1 gives "A.x  ====(text of 35603)  F1",
        // and any other op gives "--->(text of 35600)" instead.
        foreach (cRuleCadWriter_Fill fill in this)
        {
            // 将每个表达式由左至右开始，重组为如下格式
            // 表达式  ---> 字段名称
            // 表达式  ---> 字段名称

            expToAdd = fill.Expr;
            Enum_RuleFillOp op = fill.Op;
            if (op == Enum_RuleFillOp.esFillOpMatchWith)
            {
                expToAdd += string.Format("  ====({0})  ", GetErrMsg(35603));
            }
            else
            {
                expToAdd += string.Format("  --->({0})  ", GetErrMsg(35600));
            }

            // 为了统一显示字段名称，以提供双击事件
            expToAdd += (fill.FldName);

            // The line is added to str with Environment.NewLine passed as the separator.
            Pubfunc.f_appItemToList(expToAdd, ref str, Environment.NewLine);
        }
        _oDesc = str;
    }
    #endregion
    #endregion

    #region 内部成员
    #region 字段
    private string _oDesc = "";
    #endregion


    #region 属性
    internal bool hku
    {
        get
        {
            // True as soon as one fill has HasGrpFunc set; those flags are set only by
            // cRuleCadWriter.parseFillSet, so before SQL building this reports false for newly
            // made fills.
            bool hasGrpFunc = false;
            foreach (cRuleCadWriter_Fill fill in this)
            {
                if (fill.HasGrpFunc)
                {
                    hasGrpFunc = true;
                    break;
                }
            }
            return hasGrpFunc;
        }
    }

    /// <summary>
    /// 是否包含匹配字段
    /// </summary>
    public bool HasMatchOp
    {
        get
        {
            // True if any fill uses the match operation; buildSql and remarkWhereAppend use it to
            // decide whether match conditions are added.
            bool hasMatchOp = false;
            foreach (cRuleCadWriter_Fill fill in this)
            {
                if (fill.Op == Enum_RuleFillOp.esFillOpMatchWith)
                {
                    hasMatchOp = true;
                    break;
                }
            }
            return hasMatchOp;
        }
    }
    #endregion
    #endregion

    #region 方法
    internal void ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        #region 如果新旧中间没有空格分开, 说明不需要替换
        // With both names empty there is nothing to rename, so the expressions and Desc stay
        // untouched.
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }
        #endregion

        string expNew = "";
        cRuleCadWriter_Fill fill = null;
        // Each expression is rewritten in place, then MakeDesc rebuilds Desc with the new names;
        // cRuleCadWriter._ReplaceNameInContent relies on this before building its own description.
        for (int i = 0; i < this.Count; i++)
        {
            fill = this.Item(i);
            expNew = RulePubFunc.ReplaceNameInExpr(fill.Expr, replaceDtName, replaceFldNames);
            fill.Expr = expNew;
        }
        MakeDesc();
    }
    #endregion

}

/// <summary>
/// 过程构件制作细则
/// </summary>
/// <remarks></remarks>
public class cRuleCadWriter : cRuleBase
{
    #region 公共方法
    #region 字段
    /// <summary>
    /// 是否去除重复记录
    /// </summary>
    public bool IsDistinct;

    /// <summary>
    /// 详见【触发保存全生命周期过程SQL语法文档】
    /// </summary>
    public int TopN;

    /// <summary>
    /// 文档类型，全局态或数据态
    /// </summary>
    public CESEnum_CaxDocType CaxDocType;

    /// <summary>
    /// 操作类型
    /// </summary>
    public CESEnum_CaxOpType CaxOpType;

    /// <summary>
    /// 构件类型
    /// </summary>
    public int ClassId;

    /// <summary>
    /// 字段填充细则 
    /// </summary>
    /// <remarks></remarks>
    public cRuleCadWriter_FillManner FillManner = new cRuleCadWriter_FillManner();

    /// <summary>
    /// 关联的数据表类型
    /// </summary>
    public string sDts = "";

    /// <summary>
    /// 表间关联条件
    /// </summary>
    public string JoinCond = "";

    /// <summary>
    /// 输入变量， 该参数没用，现在只是为了遗留问题
    /// </summary>
    public string InputVars = "";

    /// <summary>
    /// 目标数据表名称
    /// </summary>
    public string TargetDtName = "";

    /// <summary>
    /// 目标数据表
    /// </summary>
    public string TargetDt = "";

    /// <summary>
    /// 关联的数据表
    /// </summary>
    public string CaxDts = "";

    /// <summary>
    /// 关联的数据表名称
    /// </summary>
    public string CaxDtNames = "";

    #endregion

    #region 构造/析构函数
    public cRuleCadWriter()
    {
        // Fixes the rule type for this class and sets UseIsNull on the base.
        RuleType = Enum_RuleType.eRuleCaxWriter;
        UseIsNull = true;
    }
    #endregion

    #region MakeDesc方法
    public void MakeDesc()
    {
        // sDts and CaxDtNames are joined with "," and wrapped in angle brackets; because of the
        // brackets this segment is never empty, so its red node below is always added.
        string strCaxDtNms = sDts;
        Pubfunc.f_appItemToList(CaxDtNames, ref strCaxDtNms, ",");
        strCaxDtNms = "<" + strCaxDtNms + ">";

        string strTblJoin = "";
        if (!string.IsNullOrEmpty(JoinCond))
        {
            // The join XML is parsed to text and shortened by _makeDesc_autoCut before being
            // wrapped with the text of message 35607.
            strTblJoin = "<" + GetErrMsg(35607) + _makeDesc_autoCut(getSql_ParseJoin_(JoinCond)) + ">";
        }

        string strFltScr = "";
        if (!string.IsNullOrEmpty(FilterCond))
        {
            strFltScr = "<" + GetErrMsg(35608) + FilterCond + ">";
        }

        string strTmplt = "";
        strTmplt = GetErrMsg(35609) + strCaxDtNms + GetErrMsg(35610);
        // The closing message depends on whether a join or filter follows: 35612 when neither is
        // present, 35611 otherwise.
        if (string.IsNullOrEmpty(strTblJoin) && string.IsNullOrEmpty(strFltScr))
        {
            strTmplt = strTmplt + GetErrMsg(35612);
        }
        else
        {
            strTmplt = strTmplt + GetErrMsg(35611);
        }

        string strTab = cstSpace;
        string strBr = Environment.NewLine;

        // Join and filter each go on their own line, indented by cstSpace.
        if (!string.IsNullOrEmpty(strTblJoin))
        {
            strTmplt += (strBr + strTab + strTblJoin);
        }

        if (!string.IsNullOrEmpty(strFltScr))
        {
            strTmplt += (strBr + strTab + strFltScr);
        }

        string strWtrDs = "";
        string strFlds = "";

        // With the trailing space and the ":" added below, the target line ends "<name> :"; this
        // segment is never empty either, so its blue node is always added.
        strWtrDs = "<" + TargetDtName + "> ";
        // FillManner.Desc is used as last built, so it must already be current.
        strFlds = FillManner.Desc;

        strTmplt = strTmplt + strBr + GetErrMsg(35613) + strWtrDs + ":";
        strTmplt += (strBr + strFlds);

        // 描述信息XML
        XmlElement root = m_xmllUtil.CreateElement("desc") as XmlElement;

        // The full text goes into the txt attribute; each _makeDesc_newRGBNode call below adds one
        // segment with an RGB colour: tables red, join (192,192,0), filter green, target table and
        // fill lines blue.
        root.SetAttribute("txt", strTmplt);

        if (!string.IsNullOrEmpty(strCaxDtNms))
        {
            _makeDesc_newRGBNode(ref root, strCaxDtNms, 255, 0, 0);
        }

        if (!string.IsNullOrEmpty(strTblJoin))
        {
            _makeDesc_newRGBNode(ref root, strTblJoin, 192, 192, 0);
        }

        if (!string.IsNullOrEmpty(strFltScr))
        {
            _makeDesc_newRGBNode(ref root, strFltScr, 0, 128, 0);
        }

        if (!string.IsNullOrEmpty(strWtrDs))
        {
            _makeDesc_newRGBNode(ref root, strWtrDs, 0, 0, 255);
        }

        if (!string.IsNullOrEmpty(strFlds))
        {
            _makeDesc_newRGBNode(ref root, strFlds, 0, 0, 255);
        }

        // RuleDesc holds the XML string, not the plain text.
        RuleDesc = root.OuterXml;
    }

    internal string _get_varNames(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        try
        {
            // Precompiling first initialises the engine with sDts and applies any renaming, so
            // buildSql works on the renamed expressions.
            this._PreCompile(st, replaceDtName, replaceFldNames);

            // A non-zero document type registers that type's data dictionary with the expression
            // engine before any expression is verified.
            if (this.CaxDocType != 0)
            {
                this.m_oExp.SetCAXDD ((int)this.CaxDocType, CaxFunc.GetCaxDD((int)this.CaxDocType));
            }
            string sql = "";
            // 从关系型数据库中获取对应的数据，这里修改成统一的生成SQL语句(关系型和非关系型都是一条sql语句).
            buildSql(ref sql);

            // The Rela lists are cleared just before getSpec_ so they hold only what this call
            // gathers.
            Rela.RelaRtts = "";
            Rela.RelaRtfs = "";
            Rela.RelaDataTables = "";
            Rela.RelaDataFields = "";
            System.Xml.XmlElement xml = this.getSpec_(sql, false, (int)this.CaxDocType, null, false);
            return xml.OuterXml;
        }
        catch (Exception ex)
        {
            // Any failure, including the ESUserInputException thrown by expression checks, is
            // recorded through SetErr and turned into an empty string, so callers test for ""
            // rather than catch.
            this.SetErr("Error in cRuleCaxWriter.GetSpec_: " + ex.Message, CESEnum_ErrType.Customed);
            return "";

        }

    }

    #endregion

    #endregion

    #region 内部成员
    #region 方法
    protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames= "")
    {

        // Init receives sDts as the table list; renaming runs only after it, so the engine is set
        // up before expressions are rewritten.
        this.Init(st, this.sDts, "", replaceDtName, replaceFldNames);

        if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
        {
            this._ReplaceNameInContent(replaceDtName, replaceFldNames);            
        }

    }

    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames= "")
    {
        #region 如果新旧中间没有空格分开, 说明不需要替换
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }
        #endregion

        // Base content first, then fill expressions; FillManner's renaming also rebuilds its Desc,
        // which the MakeDesc call at the end reads.
        base._ReplaceNameInContent(replaceDtName, replaceFldNames);

        FillManner.ReplaceNameInContent(replaceDtName, replaceFldNames);


        // JoinCond is XML whose root holds one element per join pair with left and right
        // expression attributes; each side is written back only when renaming changed it, then
        // JoinCond becomes the root's outer XML. Loading it replaces whatever m_xmllUtil held.
        if (!string.IsNullOrEmpty(JoinCond))
        {
            this.m_xmllUtil.LoadXml(JoinCond);
            XmlNode childNode = this.m_xmllUtil.DocumentElement;

            string exp;
            string expNew;
            foreach (XmlElement xmlNode in childNode.ChildNodes)
            {
                exp = xmlNode.GetAttribute("left");
                expNew = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, exp);
                if (expNew != exp)
                {
               
                    xmlNode.SetAttribute("left", expNew);
                }

                exp = xmlNode.GetAttribute("right");
                expNew = this.m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, exp);
                if (expNew != exp)
                {

                    xmlNode.SetAttribute("right", expNew);
                }
            }
            JoinCond = childNode.OuterXml;
        }

        // The table list itself is renamed last, then MakeDesc rebuilds RuleDesc from the updated
        // values.
        this.ChangDtNameWithNewOne_(ref this.sDts, replaceDtName, false);

        this.MakeDesc();

    }

    private void buildSql(ref string sql)
    {
        // Clauses are gathered in separate collections and joined only at the end; lstResults maps
        // bracketed field ids to SQL expressions and lstFrom is keyed by table name.
        Dictionary<string, string> lstResults = new Dictionary<string, string>();
        Dictionary<string, string> lstFrom = new Dictionary<string, string>();
        List<string> lstWhere = new List<string>();
        List<string> lstHaving = new List<string>();
        List<string> lstGroupBy = new List<string>();
        List<string> lstOrderBy = new List<string>();

        // 触发保存过程生成统一为SQL语句
        this._getRelaDts();

        // 拼接Select语句的SelectSet部分
        this.parseFillSet(ref lstResults);

        // 拼接Select语句的Where条件
        this.parseWhere(ref lstWhere, ref lstHaving);

        // 生成From部分的数据表
        this.getSql_getFrom(ref lstFrom, false);

        // CASE语句是一种特殊的WHERE语句
        this.getSql_procSysVar_case(ref lstFrom, ref lstWhere);

        // 解析出左值等于右值的where语句.
        this.getSql_getJoinRcId(ref lstWhere, lstFrom);

        // parseFillSet ran earlier because the match step below reuses each fill's FinalSql and
        // HasGrpFunc; group by items are collected before it, and the match step may add more.
        bool hasGroupFn = false;
        getSql_getGroupBy(ref hasGroupFn, ref lstGroupBy, null, false, "");

        // Match conditions apply only to update and delete, tying each matched fill's value to the
        // target table's column.
        if (FillManner.HasMatchOp)
        {
            if (CaxOpType == CESEnum_CaxOpType.UpdateData || CaxOpType == CESEnum_CaxOpType.DeleteData)
            {

                remarkWhereAppend(ref lstResults, ref lstFrom, ref lstWhere, ref lstGroupBy, ref lstHaving);

            }
        }

        // 生成sql语句
 
        string s = "select";
        if (IsDistinct)
        {
            s += " distinct";
        }
        // Postgres gets the row limit as a trailing "limit" instead of "top"; e.g. TopN 10 gives
        // "select top 10 ..." elsewhere and "... limit 10" on Postgres, while TopN 0 or below adds
        // neither.
        if (TopN > 0 && this.DBMSType2 != CLDBCommon.DBMSTypes.Postgresql)     // Postgres的TOP包括limit
        {
            s += " " + "top" + " " + TopN.ToString();
        }
        // The result set follows the optional distinct and top.
        s += " " + Set2String_(lstResults, ",", true, " as ", false);

        if (lstFrom.Count > 0)
        {
            // The alias separator depends on DbType: " as " for 0, a bare space otherwise.
            s += " from " + Set2String_(lstFrom, ",", true, DbType == 0 ? " as " : " ", false);
        }

        // Each clause is added only when its collection is non-empty, in the fixed order where,
        // group by, having, order by.
        if (lstWhere.Count > 0)
        {
            s += " where " + Set2String_(lstWhere, " and ");
        }

        if (lstGroupBy.Count > 0)
        {
            s += " group by " + Set2String_(lstGroupBy, ",");
        }

        if (lstHaving.Count > 0)
        {
            s += " having " + Set2String_(lstHaving, " and ");
        }

        if (lstOrderBy.Count > 0)
        {
            s += " order by " + Set2String_(lstOrderBy, ",");
        }

        if (TopN > 0 && this.DBMSType2 == CLDBCommon.DBMSTypes.Postgresql)
        {
            s += " " + "limit" + " " + TopN.ToString();
        }
        sql = s;
    }

    /// <summary>
    /// 拼接XML,并给Set添加Select标签
    /// </summary>
    /// <remarks></remarks>
    private void parseFillSet(ref Dictionary<string, string> lstResults)
    {

        // 分解出每个填充细则中的表达式
        string xml = "";
        string exml = "";
        bool hasGroupFn = false;

        // Each fill's expression becomes one select column; its final SQL and group-function flag
        // are kept on the fill for remarkWhereAppend.
        foreach (cRuleCadWriter_Fill fill in FillManner)
        {
            addFieldSelect(ref lstResults, fill.Expr, fill.FldId, (CESEnum_BaseType)fill.FldType, ref xml, ref exml, ref hasGroupFn);

            fill.FinalSql = xml;
            fill.HasGrpFunc = hasGroupFn;
        }

        // After the fill columns, update and delete add the target table's remaining fields, and a
        // CAXS_Flag column always carries the operation type as an integer.
        ESDBTables oTablesCax;
        ESDBTable oTableWtr;
        string sDfId;
        // 构件添加必要的数据表字段
        if (this.CaxOpType == CESEnum_CaxOpType.UpdateData || this.CaxOpType == CESEnum_CaxOpType.DeleteData)
        {
            // Only the first table of the component is read; each of its fields without a fill is
            // selected as a reference built from the text of message 6340, TargetDtName and the
            // field name.
            oTablesCax = CaxFunc.GetCaxTables((int)this.CaxDocType, this.TargetDt);  // 没有构件，则表格中必定没有内容
            if (oTablesCax.Count > 0)
            {
                oTableWtr = oTablesCax.Item(0);  // 构件是一个仅包含一个数据表的数据集，填充目标也一定为此数据表中的某个字段
                sDfId = "";
                foreach (ESDBField fld in oTableWtr.Fields)
                {
                    // Field ids are compared without brackets, matching the FillManner keys, so a
                    // field already filled is not selected twice.
                    sDfId = SqlHelper.RemoveBrackets(fld.RealName, this.DBMSType2);
                    if (!FillManner.ContainsKey(sDfId))
                    {
                        addFieldSelect(ref lstResults, string.Format("{0}.{1}.{2}", this.GetErrMsg(6340), this.TargetDtName, fld.Name),
                            sDfId, fld.BaseType, ref xml, ref exml, ref hasGroupFn);
                    }
                }
            }
        }

        // 添加构件类型
        lstResults.Add("CAXS_Flag", ((int)CaxOpType).ToString());
    }

    /// <summary>
    /// 解析字段表达式，并添加到Select结果集中
    /// </summary>
    private void addFieldSelect(ref Dictionary<string, string> lstResults, string exp, string fldId, CESEnum_BaseType baseType,
        ref string finalSql, ref string exml, ref bool hasGroupFn)
    {
        string strXml = "";
        string strPath = "";
        string strFinalSql = "";
        string key = "";
        string strSqlHav = "";

        // The expression is checked against the field's base type; GetSpec then turns the result
        // into path XML and final SQL. Either failure throws ESUserInputException with the
        // engine's message.
        if (!m_oExp.Verify((ClESRule.ESRuleDataType)baseType, exp, ref strXml))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }

        if (!m_oExp.GetSpec(strXml, (int)DbType, ref strPath, ref strFinalSql, ref strSqlHav, false))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }

        // A fld element carrying finalSql, with the path XML as its child, is registered under
        // "select" and then inspected by HasGroupByItem_ to set hasGroupFn.
        XmlElement fldNode = m_xmllUtil.CreateElement("fld");
        fldNode.SetAttribute("finalSql", strFinalSql);
        m_xmllUtil.LoadXml(strPath);
        fldNode.AppendChild(m_xmllUtil.DocumentElement);
        Add2AllExpr_(fldNode, "select");

        key = wrapFieldName(fldId);
        // Dictionary.Add throws ArgumentException on a repeated key, so two selections with the
        // same field id fail here.
        lstResults.Add(key, strFinalSql);

        finalSql = strFinalSql;
        exml = strPath;
        hasGroupFn = HasGroupByItem_(fldNode);
    }

    /// <summary>
    /// 给字段名称加上方括号
    /// </summary>
    private string wrapFieldName(string fldId)
    {
        string name = fldId;
        // Brackets are applied according to DBMSType2.
        name = SqlHelper.AddSquareBrackets(name, DBMSType2);
        return name;
    }

    /// <summary>
    /// 设定拼接条件以便生成sql中的where语句
    /// </summary>
    /// <remarks></remarks>
    private void parseWhere(ref List<string> lstWhere, ref List<string> lstHaving)
    {
        #region 解析where语句
        // Without a filter or a join there is no condition to compile.
        if (string.IsNullOrEmpty(FilterCond) && string.IsNullOrEmpty(JoinCond))
        {
            return;
        }

        m_oExp.FormDataIn = 0;
        // Filter and join are verified together as one condition; GetSpec, with its last argument
        // true, splits the result into a WHERE part and a HAVING part, each added only when
        // non-empty.
        string strExpToVerif = _CombineFilterAndJoin(FilterCond, JoinCond);

        string strXml = "";
        if (!m_oExp.Verify(ClESRule.ESRuleDataType.esCondition, strExpToVerif, ref strXml))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }

        //获取 SQL 表达式
        string finalSql = "";
        string strSqlWhr = "";
        string strSqlHav = "";
        if (!m_oExp.GetSpec(strXml, (int)DbType, ref finalSql, ref strSqlWhr, ref strSqlHav, true))
        {
            throw new ESProgException("cRuleGridExcel." + "getSql_parseWhere_" + "()：" + m_oExp.ErrDescription);
        }

        // 添加sql语句.
        if (!string.IsNullOrEmpty(strSqlWhr))
        {
            lstWhere.Add(strSqlWhr);
        }

        if (!string.IsNullOrEmpty(strSqlHav))
        {
            lstHaving.Add(strSqlHav);
        }

        // The XML from GetSpec's third output is recorded under "where".
        Add2AllExpr_(finalSql, "where");

        #endregion
    }
    /// <summary>
    /// 将匹配字段的条件加入where或having语句
    /// </summary>
    /// <remarks></remarks>
    private void remarkWhereAppend(ref Dictionary<string, string> lstResult, ref Dictionary<string, string> lstFrom,
        ref List<string> lstWhere, ref List<string> lstGroupBy, ref List<string> lstHaving)
    {
        if (FillManner.HasMatchOp == false)
        {
            return;
        }

        #region 以set开始的语句分解出表达式,然后分解出每个表达式的等号右边.

        // The target table's database name is added to FROM once, so the matched target columns
        // can be referenced.
        string sTabName = CaxFunc.getCaxTabName_DB(this.TargetDt);

        if (!lstFrom.ContainsKey(sTabName))
        {
            lstFrom.Add(sTabName, sTabName);
        }

        XmlElement root = null;
        string strXml = "";
        string strPath = "";
        string strfinalSql = "";
        string strSqlHav = "";
        string finalCol = "";
        string strCond = "";

        foreach (cRuleCadWriter_Fill fill in FillManner)
        {
            if (fill.Op == Enum_RuleFillOp.esFillOpMatchWith)
            {
                // For each match fill, the target field reference (text of 6340, TargetDtName,
                // FldName) is compiled like a select column and recorded under "match".
                if (!m_oExp.Verify((ClESRule.ESRuleDataType)fill.FldType, string.Format("{0}.{1}.{2}", GetErrMsg(6340), this.TargetDtName, fill.FldName), ref strXml))
                {
                    throw new ESUserInputException(m_oExp.ErrDescription);
                }

                if (!m_oExp.GetSpec(strXml, (int)DbType, ref strPath, ref strfinalSql, ref strSqlHav, false))
                {
                    throw new ESUserInputException(m_oExp.ErrDescription);
                }

                root = m_xmllUtil.CreateElement("fld") as XmlElement;
                root.SetAttribute("finalSql", strfinalSql);
                m_xmllUtil.LoadXml(strPath);
                root.AppendChild(m_xmllUtil.DocumentElement);

                Add2AllExpr_(root, "match");

                finalCol = strfinalSql;

                // The condition equates the fill's compiled expression with the target column;
                // e.g. FinalSql "sum(A.x)" with target column "T.y" gives "sum(A.x)=T.y", which
                // goes to HAVING with "T.y" added to GROUP BY since the fill has a group function.
                // Without one it goes to WHERE, and repeated conditions or group items are
                // skipped.
                strCond = fill.FinalSql + "=" + finalCol;
                if (fill.HasGrpFunc)
                {
                    if (!lstHaving.Contains(strCond))
                    {
                        lstHaving.Add(strCond);
                    }

                    if (!lstGroupBy.Contains(finalCol))
                    {
                        lstGroupBy.Add(finalCol);
                    }
                }
                else
                {
                    if (!lstWhere.Contains(strCond))
                    {
                        lstWhere.Add(strCond);
                    }
                }
            }
        }


        #endregion

    }


    #endregion
    #endregion
}

/// <summary>
/// 过程构件制作
/// </summary>
/// <remarks></remarks>
public class cRuleCadWriters : BOList<cRuleCadWriter>
{
    public void Add(cRuleCadWriter item)
    {
        // Writers are keyed by RuleId.
        Add(item.RuleId, item);
    }
}
