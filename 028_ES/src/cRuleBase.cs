/*
 * Turns rule conditions written in the rule editor into SQL text and XML execution specs, and
 * holds the stored fields of a rule. A call such as GetConditonSpec_ sets RtId, runs Init to load
 * the data tables and Rt tables and connect the expression parser m_oExp, then has the parser
 * check the text and emit a spec XML that is stored under m_oAllExpr. The getSql_ helpers scan
 * m_oAllExpr by each node's symbol attribute to fill the from, where and group-by lists, and
 * getSpec_ wraps the SQL with params, Rtt fields and relation ids. Every XML element is created by
 * or loaded into the shared m_xmllUtil document, so nodes can be moved between trees, and parsing
 * must come before the SQL and spec steps that read m_oAllExpr. The _makeDesc_ helpers build
 * readable descriptions from the same fields.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using ClESRule;
using CLDBCommon;
using System.Text.RegularExpressions;

/// <summary>
/// Base for concrete rule types: they reuse the protected parsing, SQL and spec helpers below, and
/// a type that is asked to precompile must override _PreCompile, which throws here.
/// </summary>
public class cRuleBase : BOItem
{
	/// <summary>
	/// Placed after a line break in the texts built by _makeDesc_where and _makeDesc_ExecCond, so
	/// the condition starts indented on its own line.
	/// </summary>
	protected const string cstSpace = "    "; //为规则第一行缩进
	/// <summary>
	/// Members are message ids looked up through GetErrMsg; the and entry is the connective placed
	/// between join terms, between join and filter text, and the point where _makeDesc_autoCut
	/// breaks lines; join prefixes the join description.
	/// </summary>
	protected enum ErrCode
	{
		and=6306,
		/// <summary>本表</summary>
		thisform=6319,
		join=35607,
		where=35608,
		Undefined=-1
	}
    /// <summary>
    /// Line break used inside the description strings built by the _makeDesc_ helpers.
    /// </summary>
    protected static readonly string cstRtn = Environment.NewLine;
    /// <summary>
    /// Variable tokens as they appear in the text attribute of parsed expression nodes;
    /// _getSpec_newParams and m_oUseSysVarNow find nodes by exact equality with these strings, so a
    /// token here must match what the parser emits character for character.
    /// </summary>
    public static readonly string cst_SysVar_userName = "{vUserName}";// 登录用户的姓名
    public static readonly string cst_SysVar_userLogin = "{vUserLogin}";// 登录用户帐户
    public static readonly string cst_SysVar_userDisp = "{vUserDisp}";// 登录用户显示信息
    public static readonly string cst_SysVar_userDept = "{vDept}";// 登录用户部门名
    public static readonly string cst_SysVar_userWorkDept = "{vUserWorkDept}";// 工作部门
    /// <summary>
    /// 部门ID
    /// </summary>
    public static readonly string cst_SysVar_userDeptId = "{vDeptNo}";
    /// <summary>
    /// 组织ID
    /// </summary>
    public static readonly string cst_SysVar_userOrg = "{vOrg}";
    public static readonly string cst_SysVar_currentDate = "{vDate}";
    public static readonly string cst_SysVar_currentDateTime = "{vNow}";// vNow当前时间
    /// <summary>
    /// cst_SysVar_RcId is also written verbatim into generated where text by getSql_formVarInDB and
    /// registered as a param of the same name, so the SQL and the param list refer to the same
    /// placeholder.
    /// </summary>
    public static readonly string cst_SysVar_RcId = "<rcid>";
    public static readonly string cst_SysVar_Rc1 = "<rc1>";
    public static readonly string cst_SysVar_RtId = "<rtid>";
    public static readonly string cst_SysVar_RepFillTime = "{vRepTime}";
    public static readonly string cst_SysVar_RepRevLastTime = "{vRepLTime}";
    public static readonly string cst_SysVar_RepFillDate = "{vRepDate}";
    public static readonly string cst_SysVar_RepRevLastDate = "{vRepLDate}";
    public static readonly string cst_SysVar_currentTask = "{vTask}";
    public static readonly string cst_SysVar_RepState = "{vRepState}";
    /// <summary>
    /// 锁定状态
    /// </summary>
    public static readonly string cst_SysVar_RepLockState = "{vRepLockState}";
    /// <summary>
    /// 本系统应用
    /// </summary>
    public static readonly string cst_SysVar_AppId = "<AppId>";
    public static readonly string cst_SysVar_tmpName = "{vTmpName}";
    public static readonly string cst_SysVar_caseDesc = "{vDesc}";
    public static readonly string cst_SysVar_CreBy = "{vCreBy}";
    public static readonly string cst_SysVar_userTodo = "{vUserTodo}";
    public static readonly string cst_SysVar_DlDate = "{vDlDate}";
    public static readonly string cst_SysVar_ComBy = "{vComBy}";
    public static readonly string cst_SysVar_NextTask = "{vNextTask}";
    public static readonly string cst_SysVar_NextUser = "{vNextUser}";
    public static readonly string cst_SysVar_BeforeYestoday = "{vBeforeYesterday}";
    public static readonly string cst_Constant_NULL = "NULL";
    /// <summary>
    /// 接口专用参数
    /// </summary>
    public static readonly string cst_Rule_input = "@@input.";
    public static readonly string cst_Rule_sms = "@@sms."; //短信消息体列
    public static readonly string cst_SysFld_AppId = "AppId";//系统参数
    public static readonly string cst_SysVar_userMobilePhone = "{vUserMobilePhone}";// 登录用户 手机号码
    public static readonly string cst_SysVar_userAgentName = "{vUserAgentName}";// 代理人的姓名
    public static readonly string cst_SysVar_userDeptFullName = "{vDeptFullName}";// 登录用户部门全名
    public static readonly string cst_SysVar_userOrgFullName = "{vOrgFullName}";// 登录用户组织全名
    /// <summary>
    /// Table that getSql_procSysVar_case puts in the from list under every alias it makes for a
    /// system-operator node.
    /// </summary>
    public static readonly string cst_SysTab_Repcases = "ES_RepCase";

    // 为ProcQry 专用
    public static readonly string cst_Tmp_ProcRecordsetTab_NotMS = "ProcRecordsetTab";
    public static readonly string cst_Tmp_ProcRecordsetTab = "@ProcRecordsetTab";
    public static readonly string cst_SysVar_WebApiBody = "{vWebApiBody}";
    public static readonly string cst_SysVar_Pro_Func_Params = "{vProParams}";


	/// <summary>
	/// When true, getSql_getJoinRcId adds no RcId equality between the rule's data tables.
	/// </summary>
	public bool NotAddRcIdRel;

	public bool AppHide;
	public bool AppMenu;
	public bool AppVBA;

	public bool DistinctFromSelf;
	public int DsId;

	public int UseTrans;

	public string DtNameDest;
	public string RtIdDest = "";
	public string RtIdDestInLock = "", RtIdDestInLockDelete = "", RtIdDestInNotice = "", RtIdDestInHid = "", RtIdDestAutoCommit = "";

	public bool ReSave;

	public int DtIdDest;

	#region private var
	/// <summary>
	/// Created on first use by the m_oExp property; one parser instance serves every parse call of
	/// this object, so settings made in InitExp_ (connection, table names, Rt, UseIsNull) carry
	/// over to later calls.
	/// </summary>
	private ClESRule.CESExpresstion _oExp; //规则解析器

	//以下为DB中规则表字段，
	private string _rId = "";
	/// <summary>
	/// Snapshot of RuleId taken in RefreshByDB_ and exposed as OldId, so the value loaded from the
	/// database stays readable after RuleId is changed.
	/// </summary>
	private string m_oRuleId_Old;
	private string _rName = "";
    private string m_oRuleName_Old;
    public string RuleId { get { return _rId; } set { _rId = value; } }
	internal string OldId { get { return m_oRuleId_Old; } set { m_oRuleId_Old = value; } }
	/// <summary>
	/// 规则名称
	/// </summary>
    public string RuleName {
        get { return _rName; }
        set { 
            _rName = value; 
        } 
    }
	/// <summary>
	/// 用于区分原始值和UI改变值
	/// </summary>
	public string RuleName_0 { get { return m_oRuleName_Old; } internal set { m_oRuleName_Old = value; } }
	/// <summary>
	/// 规则描述
	/// </summary>
	private string _rSpec = "";
	public string RuleSpec
	{
		get { return _rSpec; }
		internal set { _rSpec = value; }
	}
    /// <summary>
    /// Parses RuleSpec on every read; for a web-API reader rule it returns the outer XML of
    /// specs/specReq, otherwise "" without touching RuleSpec. For that rule type RuleSpec must be
    /// well-formed XML, since LoadXml throws an XmlException on anything else, "" included.
    /// </summary>
    internal string m_oRuleSpec
    {
        get
        {
            if (RuleType == Enum_RuleType.eRuleWebApiReader)
            {
                System.Xml.XmlDocument oSpecDoc=new XmlDocument();
                oSpecDoc.LoadXml(RuleSpec);
                XmlNode oSpecWebApi = oSpecDoc.SelectSingleNode("specs/specReq");
                if (oSpecWebApi != null)
                {
                    return oSpecWebApi.OuterXml;
                }
            }
            return "";
        }
    }

    /// <summary>
    /// Same pattern for both procedure rule types, returning the outer XML of specs/specParam; ""
    /// when the node is absent or the type differs.
    /// </summary>
    internal string m_oRuleSpec_Pro
    {
        get
        {
            if (RuleType == Enum_RuleType.eRuleProcedureQry 
                || RuleType == Enum_RuleType.eRuleProcedureExec)
            {
                System.Xml.XmlDocument oSpecDoc = new XmlDocument();
                oSpecDoc.LoadXml(RuleSpec);
                XmlNode oSpecNode = oSpecDoc.SelectSingleNode("specs/specParam");
                if (oSpecNode != null)
                {
                    return oSpecNode.OuterXml;
                }
            }
            return "";
        }
    }

    /// <summary>
    /// Only a procedure query rule yields specs/specTmpTabSql; a procedure exec rule gets "" here
    /// and from m_oRuleSpec_ExecSql below.
    /// </summary>
    internal string m_oRuleSpec_TmpTabSql
    {
        get
        {
            if (RuleType == Enum_RuleType.eRuleProcedureQry)
            {
                System.Xml.XmlDocument oSpecDoc = new XmlDocument();
                oSpecDoc.LoadXml(RuleSpec);
                XmlNode oSpecNode = oSpecDoc.SelectSingleNode("specs/specTmpTabSql");
                if (oSpecNode != null)
                {
                    return oSpecNode.OuterXml;
                }
            }
            return "";
        }
    }

    internal string m_oRuleSpec_ExecSql
    {
        get
        {
            if (RuleType == Enum_RuleType.eRuleProcedureQry)
            {
                System.Xml.XmlDocument oSpecDoc = new XmlDocument();
                oSpecDoc.LoadXml(RuleSpec);
                XmlNode oSpecNode = oSpecDoc.SelectSingleNode("specs/specExecSql");
                if (oSpecNode != null)
                {
                    return oSpecNode.OuterXml;
                }
            }
            return "";
        }
    }

    private string _rDesc = "";
	public string RuleDesc
	{
		get { return _rDesc; }
		internal set { _rDesc = value; }
	}

    private Enum_RuleType _rType;
	public Enum_RuleType RuleType
    {
        get { return _rType; }
        set { _rType = value; }
    }

    private string _rtId = "";
	public string RtId
	{
		get { return _rtId; }
		set { _rtId = value; }
	}

    private string _filter = "";
	public string FilterCond
	{
		get { return _filter; }
		set { _filter = value; }
	}

    private int _dispOrder;
	public int AppOrder
	{
		get { return _dispOrder; }
		set { _dispOrder = value; }
	}

    private string _opType = "";
	public string Op
	{
		get { return _opType; }
		set { _opType = value; }
	}

    private CLDBCommon.DBMSTypes _dbType;
    public CLDBCommon.DBMSTypes DbType
    {
        get { return _dbType; }
        set { _dbType = value; }
    }

    private string _wrt = "";
	public string WftIds
	{
		get { return _wrt; }
		set { _wrt = value; }
	}

    private string _wrtName = "";
	public string WftNames
	{
		get { return _wrtName; }
		set { _wrtName = value; }
	}

    private int _ver = 0;
    public int Ver
    {
        get { return _ver; }
        internal set { _ver = value; }
    }

    private bool _useIsNull = false;
    public bool UseIsNull
    {
        get { return _useIsNull; }
        set { _useIsNull = value; }
    }

	public bool UpdTmpCase { get {return _UpdTmpCase;} set{_UpdTmpCase=value;}}
	bool _UpdTmpCase;

	public bool UpdWfHisData { get {return _UpdWfHisData;} set{_UpdWfHisData=value;}}
	bool _UpdWfHisData;

    /// <summary>
    /// DB 兼容性级别 用于判定 完整连接语法
    /// </summary>
    private int m_iDbCompatibilityLevel;
    /// <summary>
    /// Filled by Init from the connected database; _getSql_JoinCondSql does nothing when it is 80
    /// or lower, leaving *= and =* conditions in the where list as written.
    /// </summary>
    public int DbCompatibilityLevel {
        get { return m_iDbCompatibilityLevel; }
        set { m_iDbCompatibilityLevel = value; }
    }
    /// <summary>
    /// 是否触发工作流程
    /// </summary>
    private bool _notTriggerWi = false;
    /// <summary>
    /// Read by m_oIsChanged: when true, a stored old filter no longer counts as a change.
    /// </summary>
    public bool NotTriggerWi
    {
        get { return _notTriggerWi; }
        set { _notTriggerWi = value; }
    }

    private string m_rem;
    /// <summary>
    /// 备注
    /// </summary>
    public string RuleRemark {
        get { return m_rem; }
        set { m_rem = value; }
    }

	#endregion

	/// <summary>
	/// True when any old snapshot field is non-empty, except that the old filter only counts while
	/// NotTriggerWi is false. Example: m_oFilterCond_Old = "a=1" and the other four empty: with
	/// NotTriggerWi false the first group is false, bRet is false and the result is true; with
	/// NotTriggerWi true bRet is true and the result is false.
	/// </summary>
	internal bool m_oIsChanged
	{
		get
		{
			bool bRet =
				(string.IsNullOrEmpty(m_oFilterCond_Old)
                    || this.NotTriggerWi                // 如果不触发工作流程，不用比对
					)
				&& (string.IsNullOrEmpty(m_oOp_Old)
				&& string.IsNullOrEmpty(m_oWftIds_Old)
				&& string.IsNullOrEmpty(m_oWftNames_Old))
				&& string.IsNullOrEmpty(m_oJoinCond_Old);
			return !bRet;
		}
	}
    public ESDBTables DBTables { get { return _tabs; } }
    public ESRtTables RtTables { get { return _rts; } }
    public ESType_RuleRelation Rela { get { return _relaWithRts; } }
    protected XmlElement AllExpr_ { get { return m_oAllExpr; } }

	/// <summary>
	/// 获取该规则的执行条件
	/// </summary>
    public string ExecCondSpec
    {
        get {
            // A substring test guards the XML parse, so a RuleSpec without "specs" returns empty
            // without parsing; once it contains "specs" it must parse as XML. The result is the
            // inner XML of specs/cond, or empty when that node is absent.
            if (this.RuleSpec.Contains("specs"))
            {
                System.Xml.XmlDocument doc = new XmlDocument();
                doc.LoadXml(this.RuleSpec);
                XmlNode root = doc.SelectSingleNode("specs/cond");
                if (root != null)
                {
                    return root.InnerXml;
                }
            }
            return string.Empty;
        }
    }

    /// <summary>
    /// User-editable execution condition; _ReplaceNameInExecCondition rewrites it in place, and
    /// GetExecCondSpec_ builds specs from a copy of it.
    /// </summary>
    private string _execCond;
	/// <summary>
	/// 用户可更改的 执行条件
	/// </summary>
	public string ExecCond
	{
		get{return _execCond;}
		set{_execCond=value;}
	}


	#region CESType_UniqueObj 接口实现
	protected bool FormDataInTempTable_()
	{
		return true;
	}
	/// <summary>
	/// Called after loading from the database: marks the object as existing there and snapshots id
	/// and name, so OldId and RuleName_0 report the loaded values until the next refresh.
	/// </summary>
	internal override void RefreshByDB_()
	{
		ExistsInDB = true;
		m_oRuleId_Old = RuleId;
		m_oRuleName_Old = RuleName;
	}
	#endregion
	/// <summary>
	/// Lazily creates the parser; it still has to go through InitExp_ (normally via Init) before
	/// Verify or GetSpec, since only InitExp_ connects it and sets its tables and Rt.
	/// </summary>
	protected CESExpresstion m_oExp
	{
		get
		{
			if (_oExp == null)
			{
				_oExp = new CESExpresstion();
			}
			return _oExp;
		}
	}

	//清空规则信息
	private void _clearRule()
	{
		// Puts the persisted fields back to their defaults; DbType becomes eMSSqlSvr, which drives
		// bracket quoting in _AddSquareBrackets and the alias keyword in _getJoinTabRefName until
		// a caller sets another type.
		RuleId = "";
		RuleName = "";
		RuleDesc = "";
		RuleSpec = "";
		RtId = "";
		FilterCond = "";
		AppOrder = 0;
		Op = "";
		DbType = CLDBCommon.DBMSTypes.eMSSqlSvr;
		WftIds = "";
		WftNames = "";
		Ver = 0;
		UseIsNull = false;
	}
	/// <summary>
	/// A null dts empties the current table collection in place instead of replacing it, while a
	/// null rts keeps the current Rt tables; Init always passes a non-null table collection, either
	/// loaded or new and empty.
	/// </summary>
	private void _setTabRts_(ESDBTables dts, ESRtTables rts=null)
	{
        if(dts == null)
            DBTables.Clear();
        else
            _tabs = dts;
        
        if (rts != null)
            _rts = rts;
	}

	public cRuleBase()
	{
		_clearRule();
	}

    /// <summary>
    /// Old values of filter, workflow ids and names, op and join; m_oIsChanged treats any non-empty
    /// one as a pending change. They are internal so other classes of the assembly fill them.
    /// </summary>
    internal string m_oFilterCond_Old = "";
    internal string m_oWftIds_Old = "";
    internal string m_oWftNames_Old = "";
    internal string m_oOp_Old = "";
    internal string m_oJoinCond_Old = "";
    /// <summary>
    /// Data tables and Rt tables of the rule, replaced by Init through _setTabRts_ and read by the
    /// SQL builders, DealChangeName_ and RtTabsCreated.
    /// </summary>
    private ESDBTables _tabs = new ESDBTables();
    private ESRtTables _rts = new ESRtTables();
    /// <summary>
    /// Owner document of every element this class creates and scratch document for LoadXml; because
    /// m_oAllExpr, spec nodes and parsed nodes all belong to it, they can be appended to one
    /// another without importing. Each LoadXml replaces the document's content.
    /// </summary>
    internal XmlDocument m_xmllUtil = new XmlDocument();
    /// <summary>
    /// Root of all parsed expressions, with one child per position name such as cond or where
    /// holding parsed spec nodes; null until ClearAllExpr_ or Add2AllExpr_ creates it.
    /// </summary>
    protected XmlElement m_oAllExpr = null;
    /// <summary>
    /// Once-only guard for _getRelaDts, set after the table ids were appended.
    /// </summary>
    private bool _getRelaDts_UseIsNull;
    /// <summary>
    /// Comma lists of related data tables, fields, Rtts and Rtfs, filled by _getRelaDts,
    /// getRela_Dt_ and getRela_Rt_ and read through Rela.
    /// </summary>
    private ESType_RuleRelation _relaWithRts = new ESType_RuleRelation();
    /// <summary>
    /// When parent is null a new root element is made and handed back through ref, so passing
    /// m_oAllExpr creates it on first use. targetParent is used as a relative XPath to find an
    /// existing child, else a child of that name is appended. Example: a null parent and "cond"
    /// give &lt;root&gt;&lt;cond&gt;inputNode&lt;/cond&gt;&lt;/root&gt;, and a second call with
    /// "cond" adds a sibling under the same cond element.
    /// </summary>
    internal void Add2AllExpr_(XmlElement inputNode, string targetParent, ref XmlElement parent)
    {
        if(parent == null)
        {
            parent=m_xmllUtil.CreateElement("root");
        }

        XmlNode theParent = parent.SelectSingleNode(targetParent);
        if (theParent == null)
        {
            theParent = m_xmllUtil.CreateElement(targetParent);
            parent.AppendChild(theParent);
        }
        theParent.AppendChild(inputNode);
    }

    /// <summary>
    /// Adds to the shared m_oAllExpr tree, creating its root if needed.
    /// </summary>
    internal void Add2AllExpr_(XmlElement inputNode, string targetParent)
    {
        Add2AllExpr_(inputNode, targetParent, ref m_oAllExpr);
    }

    /// <summary>
    /// Loads the XML text into m_xmllUtil and appends its document element; AppendChild moves the
    /// element out of the scratch document, so a later LoadXml does not take it away. Malformed
    /// text throws XmlException.
    /// </summary>
    internal void Add2AllExpr_(string childXmlSpec, string targetParent)
    {
        m_xmllUtil.LoadXml(childXmlSpec);
        XmlElement childNode= m_xmllUtil.DocumentElement;
        Add2AllExpr_(childNode, targetParent);
    }
    /// <summary>
    /// Replaces the expression tree with an empty root; getConSql_ and getNotNullConSql_ call it
    /// before adding their own parse so nodes from earlier parses add no tables, where items or
    /// params.
    /// </summary>
    protected void ClearAllExpr_()
    {
        m_oAllExpr = this.m_xmllUtil.CreateElement("root");
    }

    /// <summary>
    /// True when the tree below oRoot holds a group function flagged ifgrpby=1; oRoot itself is not
    /// tested.
    /// </summary>
    internal bool CheckRuleType_(XmlElement oRoot)
    {
        return HasGroupByItem_(oRoot);
    }

    /// <summary>
    /// joinSpec is XML whose root has one element per comparison, with attributes left, op, right
    /// and the flags leftT and rightT. Each item becomes left+op+right, an operand flagged "1"
    /// getting the GetErrMsg(6340) text and a dot in front; items are joined by the ErrCode.and
    /// message between spaces. Example: &lt;j&gt;&lt;c left="a.x" op="=" right="b.y"/&gt;&lt;/j&gt;
    /// gives "a.x=b.y". Every failure, such as bad XML or non-element children, is rethrown as
    /// ESProgException carrying only the message.
    /// </summary>
    protected string getSql_ParseJoin_(string joinSpec)
    {
        try { 
        
            string joinResult = "";//Join 解析结果
            string onceJoinResult = "";
            bool isThisForm = false;
            m_xmllUtil.LoadXml(joinSpec);
            XmlElement oRoot = m_xmllUtil.DocumentElement;
            foreach (XmlElement n in oRoot.ChildNodes)
            {
                isThisForm = _getAttrParam(n, "leftT", "0") == "1";
                onceJoinResult = _addTabNameBefore_ThisForm(_getAttrParam(n, "left", ""), isThisForm);
                onceJoinResult += n.GetAttribute("op");
                isThisForm = _getAttrParam(n, "rightT", "0") == "1";
                onceJoinResult += _addTabNameBefore_ThisForm(_getAttrParam(n, "right", ""), isThisForm);

                // The connective goes only before the second and later items, so a single item has
                // none.
                if (!string.IsNullOrEmpty(joinResult))
                {
                    joinResult += " " + GetErrMsg((int)ErrCode.and) + " ";
                }

                joinResult += onceJoinResult;
            }
            return joinResult;
        }
        catch(Exception err)
        {
            throw new ESProgException("Error in cRule.getSql_ParseJoin_: " + err.Message);
        }
    }


    /// <summary>
    /// 从节点中获取相应属性值
    /// </summary>
    /// <param name="n"></param>
    /// <param name="nodeName"></param>
    /// <param name="defaultVal"></param>
    /// <returns></returns>
    private string _getAttrParam(XmlElement n, string nodeName, string defaultVal)
    {
        // Checks for the attribute node itself, so a missing attribute yields defaultVal while a
        // present but empty one yields "". Example: on <x a=""/> with default "0", attribute a
        // returns "" and attribute b returns "0".
        string retVal = defaultVal;
        if (n.Attributes.GetNamedItem(nodeName) != null)
        {
            retVal = n.GetAttribute(nodeName);
        }
        return retVal; 
    }

    /// <summary>
    /// Casts to XmlElement, so a node that is not an element throws InvalidCastException.
    /// </summary>
    private string _getAttrParam(XmlNode n, string nodeName, string defaultVal)
    {
        return _getAttrParam((XmlElement)n, nodeName, defaultVal);
    }

    /// <summary>
    /// Reads the attribute as text and parses it with int.Parse; only a missing attribute yields
    /// the default, so an empty or non-numeric value throws FormatException. Example: inSubQry=""
    /// fails, while no inSubQry attribute at all returns the given 0.
    /// </summary>
    private int _getAttrParam(XmlElement n, string nodeName, int defaultVal)
    {
        string sRetValue = _getAttrParam(n, nodeName, defaultVal.ToString());
        return int.Parse(sRetValue);
    }

    private int _getAttrParam(XmlNode n, string nodeName, int defaultVal)
    {
        return _getAttrParam((XmlElement)n, nodeName, defaultVal);
    }

    /// <summary>
    /// Prefixes the operand with the GetErrMsg(6340) text and a dot when it is flagged as
    /// this-form; otherwise it is returned unchanged.
    /// </summary>
    private string _addTabNameBefore_ThisForm(string expr, bool isThisForm)
    {
        if (isThisForm)
        {
            expr = GetErrMsg(6340) + "." + expr;
        }
        return expr;
    }

    /// <summary>
    /// For each system-operator node, content from its first '[' to the end is taken as a table
    /// key, passed through SqlHelper.AddSquareBrackets, and turned into an alias of the tbFormVar
    /// kind; each new alias maps to ES_RepCase in hFrom. With a non-empty key a where item
    /// alias.RcId=key.&lt;RcId field&gt; is added, and the rule table whose bracketed name equals
    /// the key joins hFrom under that key. Without '[' the key is empty, so only the ES_RepCase
    /// entry is added and no where item.
    /// </summary>
    protected void getSql_procSysVar_case( ref Dictionary<string, string> hFrom, ref List<string> coWhere, XmlElement allExpr = null )
    {
        XmlElement tmpAllExpr;
        if(allExpr == null)
        {
            tmpAllExpr = this.m_oAllExpr;
        }
        else
        {
            tmpAllExpr = allExpr;
        }
        // allExpr null means the shared tree; when no system-operator node exists both collections
        // stay unchanged.
        XmlNodeList oList = tmpAllExpr.SelectNodes(".//*[@symbol=" + ((int)ClESRule.ESRuleSymbolType.esSysOperator).ToString() + "]");
        if (oList.Count == 0)
        {
            return;
        }
        string content = "";
        string tabKey = ""; string tabAlias = "";
        string tabKeyAlias = "";
        int nPos = -1;
        foreach (XmlElement n in oList)
        {
            content = n.GetAttribute("content");
            nPos = content.IndexOf('[');
            if (nPos >= 0)
                tabKeyAlias = content.Substring(nPos, content.Length - nPos);
            else
                tabKeyAlias = "";
            
            tabKey = SqlHelper.AddSquareBrackets(tabKeyAlias, DBMSType2);
            tabAlias = getTabAlias_(enum_fromTableType.tbFormVar, 0, tabKey);
            // Aliases already in hFrom are skipped, so repeated operators on the same key add one
            // table and one where item.
            if (!hFrom.ContainsKey(tabAlias))
            {
                hFrom.Add(tabAlias, cst_SysTab_Repcases);
                if (!string.IsNullOrEmpty(tabKey))
                {
                    coWhere.Add(tabAlias + ".RcId=" + tabKey + "." + _sysFldName(CESEnum_SysFld.sysRcId));
                    // The matching rule table is added under the key so the RcId comparison refers
                    // to a table in from; if the key is already present nothing is added.
                    foreach (ESDBTable oTab in this._tabs)
                    {
                        if (_AddSquareBrackets(oTab.Name) == tabKey)
                        {
                            if (hFrom.ContainsKey(tabKey))
                                continue;
                            hFrom.Add(tabKey, oTab.RefName(true));
                            break;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// 将条件中 *= / =* 形式的外连接转换为 left join 子句，
    /// 转换后的条件从where中去除，参与连接的表从from集合中去除
    /// </summary>
    /// <param name="tables">from 表集合</param>
    /// <param name="where">where 条件集合</param>
    /// <returns>连接子句</returns>
    protected string _getSql_JoinCondSql(Dictionary<string, string> tables, List<string> where)
    {
        // At compatibility level 80 or lower both collections are left untouched and "" is
        // returned.
        if (DbCompatibilityLevel <= 80)
        {
            return string.Empty;
        }
        string sRet = "";
        // Field pattern: optional '(', optional bracketed table name captured lazily as tb, a dot,
        // the column, and one further character that is not ')'. Example: in "A.x *= B.y and
        // C.z=1" it matches "A.x " and "B.y " with tb A and B, the trailing space being that last
        // character.
        string fldPattern = @"(\(?(\[)?(?<tb>\S+?)(\])?\.(\[)?\S+(\])?[^\)])";
        List<string> patterns = new List<string>();
        patterns.Add(string.Format(@"(?<a>{0})\s*(?<c>(\*\=|\=\*))\s*(?<b>{0})", fldPattern));
        // Variant for operands wrapped as isnull(field,default); when the parser runs with
        // UseIsNull it is tried first, and because each pattern scans the already rewritten text,
        // the bare pattern no longer sees the fields inside a wrapper that was converted.
        string isNullPattern = string.Format(@"isnull\((?<a>{0}),[^\)]*?\)\s*(?<c>(\*\=|\=\*))\s*isnull\((?<b>{0}),[^\)]*?\)", fldPattern);
        if (m_oExp.UseIsNull)
        {
            patterns.Insert(0, isNullPattern);
        }

        List<JoinCond> joins = new List<JoinCond>();
        string cond = "";
        int start, len;
        for (int i = 0; i < where.Count; i++)
        {
            cond = where[i];
            // Items without an outer-join operator are left exactly as they are; the others are
            // rewritten and re-spaced below.
            if (!cond.Contains("*=") && !cond.Contains("=*"))
            {
                continue;
            }
            foreach (string pattern in patterns)
            {
                foreach (Match m in Regex.Matches(cond, pattern))
                {
                    JoinCond oJoin = new JoinCond();
                    // For "*=" the left operand's table is the master (the side whose rows are
                    // kept) and the right one the slave; "=*" swaps them. The ON text is the match
                    // with the operator turned into "=", e.g. "A.x = B.y ".
                    oJoin.OP = m.Result("${c}");
                    oJoin.MasterTable = m.Result(oJoin.OP == "*=" ? "${a}" : "${b}");
                    oJoin.SlaveTable = m.Result(oJoin.OP == "=*" ? "${a}" : "${b}");
                    oJoin.Cond = m.Value.Replace(oJoin.OP, "=");
                    // A match that begins with '(' but does not end with ')' took a parenthesis
                    // from the surrounding text; the overwrite then starts one character later and
                    // the ON text drops that '(' so the remaining condition keeps balanced
                    // parentheses.
                    if (m.ToString().StartsWith("(") && !m.ToString().EndsWith(")"))
                    {
                        start = m.Index + 1;
                        len = m.Length - 1;
                        oJoin.Cond = m.Value.Replace(oJoin.OP, "=").TrimStart('(');
                    }
                    else
                    {
                        start = m.Index;
                        len = m.Length;
                    }
                    // Master and slave are cut down to their tb group and bracketed, so they
                    // become table keys that can be looked up in tables.
                    oJoin.MasterTable = SqlHelper.AddSquareBrackets(Regex.Match(oJoin.MasterTable, fldPattern).Result("${tb}"), DBMSType2);
                    oJoin.SlaveTable = SqlHelper.AddSquareBrackets(Regex.Match(oJoin.SlaveTable, fldPattern).Result("${tb}"), DBMSType2);
                    joins.Add(oJoin);
                    // The matched span is overwritten in place with len-4 spaces plus "1=1 ",
                    // keeping the string length, so the positions of later matches, taken from the
                    // text as it was when this pattern's scan began, still point at the right
                    // places. Example: "A.x *= B.y " (11 characters) becomes seven spaces and "1=1
                    // ".
                    cond = cond.Substring(0, start) + new string(' ', len - 4) + "1=1 " + cond.Substring(start + len);
                }
            }
            // Removes the placeholder together with an adjacent "and", then collapses runs of
            // whitespace. Example: "A.x *= B.y and C.z=1" ends as " C.z=1"; an item that was only
            // the outer join ends as " 1=1 " and stays in the where list.
            cond = Regex.Replace(cond, @"\s+1=1\s+and ", " ");
            cond = Regex.Replace(cond, @" and\s+1=1 ", " ");
            where[i] = Regex.Replace(cond, @"\s+", " ");
        }
        if (joins.Count == 0)
        {
            return sRet;
        }

        // 主表（不作为从表出现的表）
        List<string> rootTabs = new List<string>();
        // 所有从表
        List<string> slaveTabs = new List<string>();
        // 从表：其依赖的主表
        Dictionary<string, List<string>> slaveMasters = new Dictionary<string, List<string>>();
        // slaveMasters maps each slave table to its direct masters, without duplicates.
        foreach (JoinCond oJoin in joins)
        {
            if (!slaveTabs.Contains(oJoin.SlaveTable))
            {
                slaveTabs.Add(oJoin.SlaveTable);
            }
            if (!slaveMasters.ContainsKey(oJoin.SlaveTable))
            {
                List<string> masters = new List<string>();
                masters.Add(oJoin.MasterTable);
                slaveMasters.Add(oJoin.SlaveTable, masters);
            }
            else if (!slaveMasters[oJoin.SlaveTable].Contains(oJoin.MasterTable))
            {
                slaveMasters[oJoin.SlaveTable].Add(oJoin.MasterTable);
            }
        }
        // Roots are masters that never appear as a slave, in first-seen order; each heads a join
        // chain.
        foreach (JoinCond oJoin in joins)
        {
            if (!slaveTabs.Contains(oJoin.MasterTable) && !rootTabs.Contains(oJoin.MasterTable))
            {
                rootTabs.Add(oJoin.MasterTable);
            }
        }

        // 展开每个从表依赖的全部主表，并检查循环依赖
        Stack<string> stack = new Stack<string>();
        string top = "";
        // Expands each slave's master list to every table it depends on transitively; a slave that
        // ends up among its own masters is a cycle and raises an exception with message 35630 and
        // the table name. Example: A *= B and B *= A give slave B the masters A and then B, so B
        // is reported.
        foreach (string slave in slaveMasters.Keys)
        {
            foreach (string master in slaveMasters[slave])
            {
                stack.Push(master);
            }
            while (stack.Count > 0)
            {
                top = stack.Pop();
                if (slaveMasters.ContainsKey(top))
                {
                    foreach (string master in slaveMasters[top])
                    {
                        if (!slaveMasters[slave].Contains(master))
                        {
                            slaveMasters[slave].Add(master);
                            stack.Push(master);
                        }
                    }
                }
            }
            if (slaveMasters[slave].Contains(slave))
            {
                throw new Exception(GetErrMsg(35630) + slave);
            }
        }

        // 主表：其下所有从表
        Dictionary<string, List<string>> rootSlaves = new Dictionary<string, List<string>>();
        // For each root, collects every slave whose expanded master list contains the root or a
        // slave already reached. Example: A *= B and B *= C give root A the slaves B and C.
        foreach (string root in rootTabs)
        {
            stack.Clear();
            rootSlaves.Add(root, new List<string>());
            stack.Push(root);
            while (stack.Count > 0)
            {
                top = stack.Pop();
                foreach (string slave in slaveMasters.Keys)
                {
                    if (slaveMasters[slave].Contains(top) && !rootSlaves[root].Contains(slave))
                    {
                        rootSlaves[root].Add(slave);
                        stack.Push(slave);
                    }
                }
            }
        }

        List<string> groupRoots = new List<string>();
        List<string> groupSlaves = new List<string>();
        List<string> orderedSlaves = new List<string>();
        List<string> joinedTabs = new List<string>();
        bool found;
        string joinSql;
        string onCond;
        // Each pass builds one join group and removes its roots from rootSlaves, so the loop ends
        // once every root is used.
        while (rootSlaves.Count > 0)
        {
            // 找出有共同从表的一组主表
            found = true;
            // Groups roots transitively: the first root enumerated starts the group, and any root
            // sharing a slave with the group joins it, repeating until a full scan adds nothing.
            while (found)
            {
                found = false;
                foreach (string root in rootSlaves.Keys)
                {
                    if (groupRoots.Contains(root))
                    {
                        continue;
                    }
                    if (groupRoots.Count == 0)
                    {
                        found = true;
                        groupRoots.Add(root);
                        groupSlaves.AddRange(rootSlaves[root]);
                    }
                    else
                    {
                        foreach (string slave in rootSlaves[root])
                        {
                            if (groupSlaves.Contains(slave))
                            {
                                found = true;
                                groupRoots.Add(root);
                                groupSlaves.AddRange(rootSlaves[root]);
                                break;
                            }
                        }
                    }
                }
            }

            // Roots of a group are chained with "inner join ... on 1=1", a cross join that lets
            // the later left joins refer to any of them. Example: A *= B and C *= B give roughly
            // "A inner join C on 1=1 left join B on A.x = B.y and C.z = B.w", with table names as
            // _getJoinTabRefName renders them.
            joinSql = "";
            foreach (string root in groupRoots)
            {
                if (joinSql == "")
                {
                    joinSql = _getJoinTabRefName(root, tables);
                }
                else
                {
                    joinSql = joinSql + " inner join " + _getJoinTabRefName(root, tables) + " on 1=1 ";
                }
                joinedTabs.Add(root);
            }

            foreach (string root in groupRoots)
            {
                orderedSlaves.Clear();
                // One pass moves each slave to the position of the last of its masters found after
                // it, so it follows that master in the join. Example: [C, B] where C depends on A
                // and B: B is at 1, so C is removed and inserted at 1, giving [B, C].
                orderedSlaves.AddRange(rootSlaves[root]);
                // 从表排在其所依赖的表之后
                foreach (string slave in orderedSlaves.ToArray())
                {
                    int curIndex = orderedSlaves.IndexOf(slave);
                    int masterIndex = 0;
                    for (int k = 0; k < orderedSlaves.Count; k++)
                    {
                        if (slaveMasters[slave].Contains(orderedSlaves[k]))
                        {
                            masterIndex = k;
                        }
                    }
                    if (masterIndex > curIndex)
                    {
                        orderedSlaves.Remove(slave);
                        orderedSlaves.Insert(masterIndex, slave);
                    }
                }
                // joinedTabs spans all groups, so a table is left-joined only once; its ON clause
                // ANDs every converted condition whose slave it is.
                for (int k = 0; k < orderedSlaves.Count; k++)
                {
                    cond = orderedSlaves[k];
                    if (!joinedTabs.Contains(cond))
                    {
                        joinedTabs.Add(cond);
                        joinSql = joinSql + " left join " + _getJoinTabRefName(cond, tables) + " on ";
                        onCond = string.Empty;
                        foreach (JoinCond oJoin in joins)
                        {
                            if (oJoin.SlaveTable == orderedSlaves[k])
                            {
                                if (onCond == string.Empty)
                                {
                                    onCond += oJoin.Cond;
                                }
                                else
                                {
                                    onCond = onCond + " and " + oJoin.Cond;
                                }
                            }
                        }
                        joinSql += onCond;
                    }
                }
                rootSlaves.Remove(root);
            }
            // Groups are separated by commas, so the result is a from-list fragment.
            if (sRet != "")
            {
                sRet += ",";
            }
            sRet += joinSql;
            groupRoots.Clear();
            groupSlaves.Clear();
        }

        // Every table taking part in a converted join is removed from tables, its key found
        // through Pubfunc.GetKeyIgnoreCase, so the caller's from list does not name it again
        // beside the returned text.
        string tabKey = "";
        foreach (JoinCond oJoin in joins)
        {
            tabKey = Pubfunc.GetKeyIgnoreCase(tables, oJoin.MasterTable);
            if (tables.ContainsKey(tabKey))
            {
                tables.Remove(tabKey);
            }
            tabKey = Pubfunc.GetKeyIgnoreCase(tables, oJoin.SlaveTable);
            if (tables.ContainsKey(tabKey))
            {
                tables.Remove(tabKey);
            }
        }
        return sRet;
    }

    /// <summary>
    /// Tries the exact key, then a case-insensitive lookup; a found entry is rendered as "reference
    /// as key" for SQL Server or "reference key" otherwise, or just the reference when it equals
    /// the key. When no entry is found, the looked-up key text is returned as is.
    /// </summary>
    private string _getJoinTabRefName(string tabName, Dictionary<string, string> tables)
    {
        string sKey = tabName;
        if (!tables.ContainsKey(sKey))
        {
            sKey = Pubfunc.GetKeyIgnoreCase(tables, sKey);
        }
        if (tables.ContainsKey(sKey))
        {
            Dictionary<string, string> oTab = new Dictionary<string, string>();
            oTab.Add(sKey, tables[sKey]);
            sKey = Set2String_(oTab, ",", true, DbType == CLDBCommon.DBMSTypes.eMSSqlSvr ? " as " : " ", false);
        }
        return sKey;
    }

    /// <summary>
    /// 获取from子句，返回from子句中的表名和表别名
    /// </summary>
    /// <param name="hFrom">返回参数，Key为表名，Value为表引用名</param>
    /// <param name="onlyIncludeUsedDBTab">
    /// true 即只取已经引用过的表</param>
    protected void getSql_getFrom(ref Dictionary<string, string> hFrom, bool onlyIncludeUsedDBTab = false, XmlElement validExprs = null)
    {
		// validExprs defaults to the shared tree; with neither, hFrom is left unchanged. Entries
		// are added in this order: data tables, Rtt temp tables, for update rules the primary
		// tables, then text-variable tables; a key already present is never overwritten.
		XmlElement oValidExprs = validExprs;
        if (validExprs == null)
        {
            oValidExprs = this.m_oAllExpr;
        }
        if (oValidExprs == null)
        {
            return;
        }
        _getSql_getFrom_getDBTab(ref hFrom, oValidExprs, onlyIncludeUsedDBTab);

		// Real temp tables used outside subqueries (inSubQry 0) are added by tempTabName as both
		// key and value; the name is bracketed only for non-SQL Server types.
		XmlNodeList oList = oValidExprs.SelectNodes(".//*[@symbol=" + ((int)ClESRule.ESRuleSymbolType.esRealTempTable).ToString() + " ]");
		int inSubQry = 0;
		string tabName = "";
        foreach (XmlElement n in oList)
        {
			inSubQry = _getAttrParam(n, "inSubQry", 0);
            if (inSubQry == 0)
            {
                tabName = _getAttrParam(n, "tempTabName", "");
                if (!string.IsNullOrEmpty(tabName))
                {
                    if (DbType != CLDBCommon.DBMSTypes.eMSSqlSvr)
                    {
                        tabName = SqlHelper.AddSquareBrackets(tabName, DBMSType2);
                    }
                    if (!hFrom.ContainsKey(tabName))
                    {
                        hFrom.Add(tabName, tabName);
                    }
                }
            }
        }
        #region  上报公式中的主表表名
        // In update rules a data field's primary attribute holds "table.field"; the part before
        // the first dot is added when it is neither a rule table nor already listed.
        if (this.RuleType == Enum_RuleType.eRuleUpd)
        {
            oList = oValidExprs.SelectNodes(".//*[@symbol=" + ((int)ClESRule.ESRuleSymbolType.esDataField).ToString() + " ]");
            foreach (XmlElement n in oList)
            {
                inSubQry = _getAttrParam(n, "inSubQry", 0);
                if (inSubQry == 0)
                {
                    tabName = _getAttrParam(n, "primary", "");
                    if (!string.IsNullOrEmpty(tabName))
                    {
                        tabName = tabName.Split('.')[0];
                        if ((!_tabs.ContainsKey(tabName)) && (!hFrom.ContainsKey(tabName)))
                        {
                            hFrom.Add(tabName, tabName);
                        }
                    }
                }
            }
        }
        #endregion
        _getSql_getFrom_getOtherTempTab(ref hFrom);

    }

    /// <summary>
    /// 从表达式中取出用到的数据表
    /// </summary>
    /// <param name="hFrom"></param>
    /// <param name="oValidExprs"></param>
    /// <param name="onlyIncludeUsedDBTab"></param>
    private void _getSql_getFrom_getDBTab(ref Dictionary<string, string> hFrom, XmlElement oValidExprs, bool onlyIncludeUsedDBTab = false)
    {
        // Each rule table is looked for among data-field nodes whose text contains its name
        // (bracketed for SQL Server) plus a dot; with onlyIncludeUsedDBTab false, tables no node
        // refers to are added as well.
        if (_tabs.Count == 0)
        {
            return;
        }
        string oWord = "";
        XmlNodeList oList;
        int inSubQry = 0;
        foreach (ESDBTable oTab in this._tabs)
        {
            oWord = _AddSquareBrackets(oTab.Name);
            oList = oValidExprs.SelectNodes(".//*[@symbol=" + ((int)ClESRule.ESRuleSymbolType.esDataField).ToString() + " and contains(@text,'" + oWord + ".')]");
            if (oList.Count != 0 || (!onlyIncludeUsedDBTab))
            {
                // The table is skipped only when every referencing node sits in a subquery: the
                // scan stops at the first node with inSubQry 0, so inSubQry stays non-zero only if
                // none had it. Example: one reference with inSubQry=1 leaves the table out;
                // another one at top level brings it back.
                inSubQry = 0;
                foreach (XmlElement n in oList)
                {
                    inSubQry = _getAttrParam(n, "inSubQry", 0);
                    if (inSubQry == 0)
                    {
                        break;
                    }
                }
                if (inSubQry == 0 && (!hFrom.ContainsKey(oWord)))
                {
                    // SQL Server maps the key to the table's reference name, and Oracle to that
                    // name without brackets and without any "db.." prefix; other DBMS types add
                    // nothing here.
                    if (DbType == CLDBCommon.DBMSTypes.eMSSqlSvr)
                    {
                        hFrom.Add(oWord, oTab.RefName(true));
                    }
                    if (DBHelper.IsOracle(DbType))
                    {
                        hFrom.Add(oWord, _TableRefName(oTab.RefName(true)));
                    }
                }
            }
        }
    }

    /// <summary>
    /// from中增加其他临时表（自定义表名）
    /// </summary>
    /// <param name="hFrom"></param>
    private void _getSql_getFrom_getOtherTempTab(ref Dictionary<string, string> hFrom)
    {
        // Text variables outside subqueries name temporary tables as "table.field", optionally
        // inside the null function; the table part becomes a from entry whose key equals its
        // value. This helper always reads m_oAllExpr.
        XmlNodeList oList = m_oAllExpr.SelectNodes(".//*[@symbol=" + ((int)ClESRule.ESRuleSymbolType.esTextVariable).ToString() + "]");
        int inSubQry = 0;
        string sWord = "";
        string sTabName = "";
        foreach (XmlElement n in oList)
        {
            inSubQry = _getAttrParam(n, "inSubQry", 0);
            if (inSubQry == 0)
            {
                sWord = _getAttrParam(n, "text", "");
                sTabName = _getDTName_incudeTheSymbolDot(sWord);
                if (!string.IsNullOrEmpty(sTabName) && (!hFrom.ContainsKey(sTabName)))
                {
                    hFrom.Add(sTabName, sTabName);
                }
            }
        }
    }

    /// <summary>
    /// 生成关联表ID
    /// </summary>
    protected void _getRelaDts()
    {
        // Runs once per object; each table id is appended to RelaDataTables through
        // Pubfunc.f_appItemToList.
        if (_getRelaDts_UseIsNull)
        {
            return;
        }
        for (int i = 0; i < _tabs.Count; i++)
        {
            Pubfunc.f_appItemToList(_tabs[i].Id.ToString(), ref _relaWithRts.RelaDataTables, ",", false);
        }
        _getRelaDts_UseIsNull = true;
    }


    /// <summary>
    /// Collects the Rtt and Rtf ids of this-form variables and real temp tables into the relation
    /// lists; an absent id attribute reads as 0 and is appended as such.
    /// </summary>
    protected void getRela_Rt_(XmlElement allExpr=null)
    {
        XmlElement tmpAllExpr = allExpr == null ? m_oAllExpr : allExpr;

        XmlNodeList oList = tmpAllExpr.SelectNodes(string.Format(
            ".//*[@symbol={0} or @symbol={1}]",
            ((int)ClESRule.ESRuleSymbolType.esThisFormVariable).ToString(),
            ((int)ClESRule.ESRuleSymbolType.esRealTempTable).ToString()));
        if (oList.Count == 0)
        {
            return;
        }
        int rttId = 0, rtfId = 0;
        string rttName = "";
        string rtfName = "";
        foreach (XmlElement n in oList)
        {
            _getFromRttProperty(n, ref rttId, ref rttName, ref rtfId, ref rtfName);
            Pubfunc.f_appItemToList(rttId.ToString(), ref _relaWithRts.RelaRtts, ",", false);
            Pubfunc.f_appItemToList(rtfId.ToString(), ref _relaWithRts.RelaRtfs, ",", false);
        }

    }

    /// <summary>
    /// Collects data-table and field ids of data-field nodes; a zero id, which is what an absent
    /// attribute reads as, is not appended.
    /// </summary>
    protected void getRela_Dt_(XmlElement allExpr=null)
    {
        XmlElement tmpAllExpr = allExpr == null ? m_oAllExpr : allExpr;

        XmlNodeList oList = tmpAllExpr.SelectNodes(string.Format(
            ".//*[@symbol={0}]",
            ((int)ClESRule.ESRuleSymbolType.esDataField).ToString()));
        if (oList.Count == 0)
        {
            return;
        }
        int dtId=0, fldId=0;
        foreach (XmlElement n in oList)
        {
            _getFromDtProperty_(n, ref dtId, ref fldId);
            if (dtId != 0)
            {
                Pubfunc.f_appItemToList(dtId.ToString(), ref _relaWithRts.RelaDataTables, ",", false);
            }
            if (fldId != 0)
            {
                Pubfunc.f_appItemToList(fldId.ToString(), ref _relaWithRts.RelaDataFields, ",", false);
            }
        }

    }

    /// <summary>
    /// Alias for a from-table kind, built by RulePubFunc.GetTabAlias_ from RtId, the Rtt id, the
    /// table name and DBMSType2.
    /// </summary>
    protected string getTabAlias_(enum_fromTableType tabType, int rttId = 0, string dtName = "")
    {
        return RulePubFunc.GetTabAlias_(tabType, this.RtId, rttId, dtName, DBMSType2);
    }

    protected void getSql_getJoinRcId(ref List<string> coWhere, Dictionary<string, string> hFrom)
    {

        // With one data table or none there is nothing to link, and NotAddRcIdRel turns the
        // linking off; only tables with MapByRtIds that are in hFrom take part below.
        if (this._tabs.Count <= 1)
        {
            return;
        }
        if (NotAddRcIdRel == true)
        {
            return;
        }
        ESDBTables thisFrms = new ESDBTables();
        string dbTabName = "";


        foreach (ESDBTable oTab in this._tabs)
        {
            if (string.IsNullOrEmpty(oTab.MapByRtIds))
            {
                continue;
            }
            dbTabName = _AddSquareBrackets(oTab.Name);
            if (!hFrom.ContainsKey(dbTabName))
            {

                continue;
            }
            else
            {
                thisFrms.Add(oTab);
            }
        }
        string sTempCo = "";
        string sFldRcId = _sysFldName(CESEnum_SysFld.sysRcId);
        // Each unordered pair of the collected tables is checked once; when their MapByRtIds lists
        // share an item, "ref1.<RcId field> = ref2.<RcId field>" is added. Example: "3,5" and
        // "5,8" share 5, so the pair is linked, while "3" and "8" are not.
        for (int i = 0; i < thisFrms.Count; i++)
        {
            for (int j = i + 1; j < thisFrms.Count; j++)
            {
                if (_hasData_sameUnits(thisFrms[i].MapByRtIds, thisFrms[j].MapByRtIds))
                {
                    sTempCo = thisFrms[i].RefName(true) + "."
                        + sFldRcId + " = " + thisFrms[j].RefName(true) + "." + sFldRcId;
                    coWhere.Add(sTempCo);
                }
            }
        }
    }

    /// <summary>
    /// 绑定API数据源 rcid 条件
    /// </summary>
    /// <param name="coWhere">条件</param>
    /// <param name="hFrom">From 语句</param>
    protected void getSql_getJoinApiTabRcId(ref List<string> coWhere, Dictionary<string, string> hFrom,ESWebApi api)
    {
        // Every web-API table present in hFrom gets "reference.<its RcId field> = @rcid", the
        // field name taken from api.WepApiSysFld; other tables are ignored, and unlike
        // getSql_getJoinRcId a single table is enough.
        ESDBTables thisFrms = new ESDBTables();
        string dbTabName = "";
        foreach (ESDBTable oTab in this._tabs)
        {
            if (oTab.IsWebApi == false)//如果不是 webapi 不符合条件 
            {
                continue;
            }
            dbTabName = _AddSquareBrackets(oTab.Name);
            if (!hFrom.ContainsKey(dbTabName))
            {

                continue;
            }
            else
            {
                thisFrms.Add(oTab);
            }
        }

        string sTempCo = "";
        for (int i = 0; i < thisFrms.Count; i++)
        {
            sTempCo = thisFrms[i].RefName(true) + "." + _AddSquareBrackets(api.WepApiSysFld[CESEnum_SysFld_WebApi.sysRcId]) + @" = @rcid";
            coWhere.Add(sTempCo); 
        }
    }

    /// <summary>
    /// hasGroupBy is both input and output: if the caller already set it, items are processed even
    /// when no group function exists. Entries come from the direct "select" child of the expression
    /// set, where each item's first child is the parsed expression, and hGroupBy never receives
    /// duplicates.
    /// </summary>
    protected void getSql_getGroupBy(ref bool hasGroupBy, ref List<string> hGroupBy, 
		XmlElement validExprs = null, bool thisFormDataInDB = false, string excludeDtName = "")
    {
		XmlElement oValidExprs = validExprs;
        if (validExprs == null)
        {
            oValidExprs = this.m_oAllExpr;
        }

        // Without a flagged group function and without the caller's flag nothing changes;
        // otherwise hasGroupBy turns true even when no select node follows, which
        // getNotNullConSql_ relies on to add rn and cn.
        if (!hasGroupBy && (!HasGroupByItem_(oValidExprs)))
        {
            return;
        }

        hasGroupBy = true;

        XmlNode oSelectItems = oValidExprs.SelectSingleNode("select");
        if (oSelectItems == null)
        {
            return;
        }

		XmlElement oRoot;
        string groupSpec = "";
        string validItems = "";
        string symbolString = "";
        XmlNodeList oList = null;
        foreach (XmlElement aRootNode in oSelectItems.ChildNodes)
        {
            oRoot = (XmlElement)aRootNode.ChildNodes.Item(0);
            // Items that are themselves aggregates need no group-by entry.
            if (IsAggregateItem_(oRoot))
            {
                continue;
            }

            // An item without an aggregate but with a field-like symbol on itself or below is
            // grouped by its whole finalSql attribute. An item mixing aggregates and fields
            // contributes the text of each field-like node that is not inside a flagged group
            // function, minus nodes whose text contains excludeDtName plus a dot.
            if (!HasGroupByItem_(oRoot))
            {
                //如果是无Group节点，但是有取数变量的表达式，那么认为是Group By 表达式
                if (IsGropByItem_2(oRoot, thisFormDataInDB))
                {
                    groupSpec = aRootNode.GetAttribute("finalSql");
                    if (!hGroupBy.Contains(groupSpec))
                    {
                        hGroupBy.Add(groupSpec);
                    }
                }
            }
            else
            {
                symbolString = "";
                if (thisFormDataInDB)
                {
                    symbolString = " or @symbol=" + ((int)ClESRule.ESRuleSymbolType.esThisFormVariable).ToString();
                }

                validItems = "(@symbol="
                    + ((int)ClESRule.ESRuleSymbolType.esDataField).ToString() + " or @symbol="
                    + ((int)ClESRule.ESRuleSymbolType.esRealTempTable).ToString() + " or @symbol="
                    + ((int)ClESRule.ESRuleSymbolType.esSysOperator).ToString() + " or @symbol="
                    + ((int)ClESRule.ESRuleSymbolType.esTextVariable).ToString() + symbolString + ") and count(ancestor::*[@symbol="
                    + ((int)ClESRule.ESRuleSymbolType.esGroupFunc).ToString() + " and @ifgrpby=1])=0";
                if (!string.IsNullOrEmpty(excludeDtName))
                {
                    validItems += string.Format(" and not(contains(@text,'{0}.'))",excludeDtName);
                }
                oList = oRoot.SelectNodes(".//*[" + validItems + "]");
                foreach (XmlElement n in oList)
                {
                    groupSpec = n.GetAttribute("text");
                    if (!hGroupBy.Contains(groupSpec))
                    {
                        hGroupBy.Add(groupSpec);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Searches descendants only, so a flagged group function at oRoot itself is not seen;
    /// _getExpr_bareExpr pairs it with IsAggregateItem_ to cover the root.
    /// </summary>
    protected bool HasGroupByItem_(XmlElement oRoot)
    {
        XmlNode oList = oRoot.SelectSingleNode(".//*[@symbol=" + ((int)ClESRule.ESRuleSymbolType.esGroupFunc).ToString() + " and @ifgrpby=1]");
        return !(oList == null);
    }
    /// <summary>
    /// True only when this node itself is a group function with ifgrpby 1; an absent symbol reads
    /// as -1 and never matches.
    /// </summary>
    private bool IsAggregateItem_(XmlElement exprNode)
    {
        bool isAggreate = (ClESRule.ESRuleSymbolType)(_getAttrParam(exprNode, "symbol", -1)) == ClESRule.ESRuleSymbolType.esGroupFunc &&
            _getAttrParam(exprNode, "ifgrpby", 0) == 1;
        return isAggreate;
    }

    /// <summary>
    /// True when the node itself, or any node below it, is a data field, text variable, system
    /// operator or real temp table; a this-form variable counts only when treatThisFormAsExtTabVar
    /// is true.
    /// </summary>
    private bool IsGropByItem_2(XmlElement n, bool treatThisFormAsExtTabVar = false)
    {
        bool isGroupBy = false;
        int symbol = _getAttrParam(n, "symbol", -1);
        switch ((ClESRule.ESRuleSymbolType)symbol)
        {
            case ESRuleSymbolType.esDataField:
            case ESRuleSymbolType.esTextVariable:
            case ESRuleSymbolType.esSysOperator:
            case ESRuleSymbolType.esRealTempTable:
                isGroupBy = true;
                break;
            case ESRuleSymbolType.esThisFormVariable:
                isGroupBy = treatThisFormAsExtTabVar;
                break;
        }
        if (isGroupBy)
        {
            return true;
        }

        string oFindPattern = ".//*[@symbol="
            + ((int)ClESRule.ESRuleSymbolType.esDataField).ToString() + " or @symbol="
            + ((int)ClESRule.ESRuleSymbolType.esRealTempTable).ToString() + " or @symbol="
            + ((int)ClESRule.ESRuleSymbolType.esSysOperator).ToString() + " or @symbol="
            + ((int)ClESRule.ESRuleSymbolType.esTextVariable).ToString();
        if (treatThisFormAsExtTabVar)
        {
            oFindPattern += " or @symbol=" + ((int)ClESRule.ESRuleSymbolType.esThisFormVariable).ToString();
        }
        oFindPattern += "]";

        XmlNodeList oList = n.SelectNodes(oFindPattern);
        if (oList.Count > 0)
        {
            return true;
        }
        return false;
    }

    /// <summary>
    /// 两个逗号分隔的字符串是否有相同的项目
    /// </summary>
    private bool _hasData_sameUnits(string a, string b, char split = ',')
    {
        // Items are compared exactly, without trimming, so "3, 5" against "5" is false because "
        // 5" differs from "5"; an empty or null side is always false.
        if (string.IsNullOrEmpty(a) || string.IsNullOrEmpty(b))
        {
            return false;
        }

        string[] ao = a.Split(split);
        string[] bo = b.Split(split);
        for (int i = 0; i < ao.Length; i++)
        {
            for (int j = 0; j < bo.Length; j++)
            {
                if (ao[i] == bo[j])
                {
                    return true;
                }
            }
        }
        return false;
    }

    protected string _sysFldName(CESEnum_SysFld fldName)
    {
        return SqlHelper.SysFldName(fldName);
    }

    /// <summary>
    /// 将字符串加上中括号
    /// </summary>
    /// <param name="word"></param>
    /// <returns></returns>
    protected string _AddSquareBrackets(string word)
    {
        // Only SQL Server names get brackets; for other DBMS types the word is returned unchanged,
        // and the from keys built with it follow the same rule.
        if (DbType != CLDBCommon.DBMSTypes.eMSSqlSvr)
        {
            return word;
        }
        return SqlHelper.AddSquareBrackets(word, DBMSType2);
    }

    /// <summary>
    /// Wraps numeric expressions in the DBMS null function with default 0, string and ntext ones
    /// with default ''; other base types are left as they are. Example: numeric "T.a" becomes
    /// "&lt;null function&gt;(T.a,0)".
    /// </summary>
    protected void _AddIsNull(CESEnum_BaseType exprType, CLDBCommon.DBMSTypes dbmstype, ref string exprTxt)
    {
        switch (exprType)
        {
            case CESEnum_BaseType.esBaseTypeNum:
                exprTxt = SqlHelper.IsNullFunc(dbmstype) + "(" + exprTxt + ",0)";
                break;
            case CESEnum_BaseType.esBaseTypeString:
            case CESEnum_BaseType.esBaseTypeNText:
                exprTxt = SqlHelper.IsNullFunc(dbmstype) + "(" + exprTxt + ",'')";
                break;
            default:
                break;
        }
    }

    /// <summary>
    /// Only Oracle gets the brackets and any "db.." prefix removed.
    /// </summary>
    protected string _TableRefName(string refName)
    {
        if (DBHelper.IsOracle(DbType))
        {
            return _DropSquareBrackets(refName);
        }

        return refName;
    }
    private string _DropSquareBrackets(string sName)
    {
        string sRet = sName;
        // Everything up to and including the first ".." is dropped, then all brackets. Example:
        // "[db]..[T1]" gives "T1".
        int index = sName.IndexOf("..");
        if (index >= 0)
        {
            sRet = sRet.Substring(index + 2);
        }

        return sRet.Replace("[", "").Replace("]", "");
    }

    /// <summary>
    /// 取.前面的表名部分，.后面的部分由fldName返回
    /// </summary>
    private string _getDTName_incudeTheSymbolDot(string fldSpec, ref string fldName)
    {
        // 1. 字符串去除IsNull标记
        // 2. 查找.
        // 3. 回传前后部分
        string sRet = fldSpec;
        // The null-function wrapper is found case-insensitively, and the text from seven
        // characters after its start up to the next comma is kept as the field spec. Example: with
        // "isnull" as the function name, "isnull([T1].[F1],0)" gives "[T1].[F1]".
        int nPos = sRet.ToLower().IndexOf(SqlHelper.IsNullFunc(DBMSType2).ToLower() + "(");
        if (nPos >= 0)
        {
            sRet = sRet.Substring(nPos + 7);
            nPos = sRet.IndexOf(",");
            sRet = sRet.Substring(0, nPos);
        }
        // Splits at the first dot: the table part is returned and the rest goes to fldName;
        // without a dot both come back empty. Example: "[T1].[F1]" gives "[T1]" and "[F1]".
        nPos = sRet.IndexOf(".");
        if (nPos >= 0)
        {
            fldName = sRet.Substring(nPos + 1);
            sRet = sRet.Substring(0, nPos);
        }
        else
        {
            fldName = "";
            sRet = "";
        }
        return sRet;
    }

    private string _getDTName_incudeTheSymbolDot(string fldSpec)
    {
        string tName = "";
        return _getDTName_incudeTheSymbolDot(fldSpec, ref tName);
    }

    /// <summary>
    /// Falls back to the string base type whenever the spec has no table or field part, or the
    /// table or field is not among the rule tables.
    /// </summary>
    protected CESEnum_BaseType _getFldBaseType(string fldSpec)
    {
        CESEnum_BaseType oRet = CESEnum_BaseType.esBaseTypeString;
        string tabName = "";
        string fldName = "";
        tabName = _getDTName_incudeTheSymbolDot(fldSpec, ref fldName);
        if (string.IsNullOrEmpty(tabName) || string.IsNullOrEmpty(fldName))
        {
            return oRet ;
        }
        if (!_tabs.ContainsKey(tabName))
        {
            return oRet;
        }
        ESDBTable oDB = _tabs.Item(tabName);
        if (!oDB.Fields.ContainsKey(fldName))
        {
            return oRet;
        }
        oRet = oDB.Fields.Item(fldName).BaseType;
        return oRet;

    }

    /// <summary>
    /// Joins the dictionary entries with split. With includeKeyInItem and a non-empty link, an
    /// entry whose value differs from its key is written "value link key" (or "key link value" with
    /// putKeyFirst); otherwise only the value. Example: {"[T1]":"dbo.T1", "X":"X"} with " as "
    /// gives "dbo.T1 as [T1],X".
    /// </summary>
    protected string Set2String_(Dictionary<string, string> set, string split = ",", bool includeKeyInItem = true, string linkKeyAndValueWith = "", bool putKeyFirst = false )
    {
        string sRet = "";
        string sItem = "";
        string itemVal = "";
        foreach (string tKey in set.Keys)
        {
            if (!string.IsNullOrEmpty(sRet))
            {
                sRet = sRet + split;
            }

            itemVal = set[tKey];

            if (includeKeyInItem && linkKeyAndValueWith != "" && itemVal != tKey)
            {
                if (putKeyFirst)
                {
                    sItem = tKey + linkKeyAndValueWith + set[tKey];
                }
                else
                {
                    sItem = set[tKey] + linkKeyAndValueWith + tKey;
                }
            }
            else
            {
                sItem = set[tKey];
            }
            sRet = sRet + sItem;
        }

        return sRet;
    }

    /// <summary>
    /// Keys only, in the dictionary's enumeration order, separated by split.
    /// </summary>
    protected string HashKey2String ( Dictionary<string, string> set, string split = ",")
    {
        string sRet = "";
        foreach (string tKey in set.Keys)
        {
            if (!string.IsNullOrEmpty(sRet))
            {
                sRet = sRet + split;
            }
            sRet = sRet + tKey;
        }
        return sRet;
    }

    /// <summary>
    /// A separator is added only after non-empty text, so leading empty items vanish: ["", "a"]
    /// gives "a".
    /// </summary>
    protected string Set2String_(List<string> set, string split = ",")
    {
        string sRet = "";
        foreach (string s in set)
        {
            if (!string.IsNullOrEmpty(sRet))
            {
                sRet = sRet + split;
            }
            sRet = sRet + s;
        }

        return sRet;
    }
    /// <summary>
    /// Creates the spec element with the usedb flag and the final SQL, adds params, Rtts and
    /// relation ids through the other overload, and adds a cax block only when caxDocType is
    /// non-zero.
    /// </summary>
    protected XmlElement getSpec_(string finalSql, 
        bool thisFormDataInDB = false, int caxDocType=0, XmlElement exprSet = null, bool withRuleProcParam=false)
    {
        XmlElement oRet = m_xmllUtil.CreateElement("spec");
        oRet.SetAttribute("usedb", (thisFormDataInDB ? "1" : "0"));
        oRet.SetAttribute("sql", finalSql);

        getSpec_(ref oRet, thisFormDataInDB, exprSet, Enum_esExpUseFor.esExpUseForUnknow, withRuleProcParam);
        if (caxDocType != 0)
        {
            _getSpec_caxArrValue(ref oRet, caxDocType);
        }

        return oRet;
    }

    /// <summary>
    /// 获取规范化文档。
    /// </summary>
    /// <param name="thisFormDataInDB">本表数据是否在DB的表内</param>
    protected void getSpec_(ref XmlElement specNode,
        bool thisFormDataInDB = false, XmlElement exprSet = null,
        Enum_esExpUseFor useFor = Enum_esExpUseFor.esExpUseForUnknow, bool withRuleProcParam = false)
    {
        // Params and Rtts come from exprSet or the shared tree; the rejection checks below run
        // only when this-form data is stored in the database.
        XmlElement tmpAllExpr = exprSet == null ? m_oAllExpr : exprSet;
        _getSpec_newParams(ref specNode, thisFormDataInDB, tmpAllExpr,withRuleProcParam);
        _getSpec_getRTT(ref specNode, tmpAllExpr);

        if (thisFormDataInDB)
        {
            // For rules whose Op list contains 2, 3, 6 or 7, any real temp table reference is
            // rejected with message 35856 followed by the referenced texts.
            if (Pubfunc.f_itemExists("3", this.Op, ",")
                || Pubfunc.f_itemExists("2", this.Op, ",")
                || Pubfunc.f_itemExists("6", this.Op, ",")
                || Pubfunc.f_itemExists("7", this.Op, ","))
            {
                XmlNodeList oList = tmpAllExpr.SelectNodes(_searchInXml(ESRuleSymbolType.esRealTempTable, ""));
                if (oList.Count > 0)
                {
                    string sMsg = "";
                    foreach (XmlElement n in oList)
                    {
                        Pubfunc.f_appItemToList(_getAttrParam(n, "text", ""), ref sMsg, ",", false);
                    }
                    sMsg = GetErrMsg(35856) + "\r\n" + sMsg;
                    throw new ESUserInputException(sMsg);
                }
            }

            // For lock, lock-delete, notice and hide expressions, this-form variables not yet
            // created (created=0) and real temp tables are rejected; the message names the
            // expression kind and lists rttName.rtfName pairs.
            if (useFor == Enum_esExpUseFor.esLockExp || useFor == Enum_esExpUseFor.eslockDeleteExp 
			    || useFor == Enum_esExpUseFor.esNoticeWhere || useFor == Enum_esExpUseFor.esHidExp)
			{
				XmlElement oExprRoot = tmpAllExpr;
				XmlNodeList oList = oExprRoot.SelectNodes(".//*[(@symbol=" + ((int)ClESRule.ESRuleSymbolType.esThisFormVariable).ToString()
					+ " and @created=0) or  @symbol=" + ((int)ClESRule.ESRuleSymbolType.esRealTempTable).ToString() + "]");
				if (oList.Count > 0)
				{
					string sList = "";
					foreach (XmlElement n in oList)
					{
						Pubfunc.f_appItemToList((_getAttrParam(n, "rttName", "") + "." + _getAttrParam(n, "rtfName", "")), ref sList, ",", false);
					}
					string sType = "";
					if (useFor == Enum_esExpUseFor.esLockExp)
					{
						sType = ResourceExternal.LoadResString("24118", "模板锁定条件");
					}
					else if (useFor == Enum_esExpUseFor.eslockDeleteExp)
					{
						sType = ResourceExternal.LoadResString("24133", "模板仅锁定删除条件");
					}
					else if (useFor == Enum_esExpUseFor.esNoticeWhere)
					{
						sType = ResourceExternal.LoadResString("24121", "模板公告条件");
					}
	                else if (useFor == Enum_esExpUseFor.esHidExp)
	                {
	                    sType = ResourceExternal.LoadResString("24148", "模板隐藏条件");
	                }
					string sFormat = ResourceExternal.LoadResString("24149", "@中不能使用未创建的本报表字段:");
					sList = ResourceExternal.ErrMsg(sFormat, new string[] { sType }) + "\r\n" + sList;
					throw new ESUserInputException(sList);
				}
			}
        }

        // Relation ids are collected last, so nothing is gathered when a rejection was thrown
        // above.
        getRela_Dt_(exprSet);
        getRela_Rt_(exprSet);
    }

    /// <summary>
    /// 获取参数信息，列表为 .//params
    /// </summary>
    /// <param name="exprSet"></param>
    private void _getSpec_newParams(ref XmlElement oRet, bool thisFormDataInDB = false, XmlElement exprSet = null, bool withRuleProcParam=false)
    {
        // Fills a params element from the expression set; it is attached to oRet only if at least
        // one param was added.
        XmlElement tmpAllExpr = exprSet == null ? m_oAllExpr : exprSet;

        XmlElement oParams = this.m_xmllUtil.CreateElement("params");

        //固定和当前案卷和用户相关的参数
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamToday, ESRuleSymbolType.esSysVariable, (cst_SysVar_currentDate));
        // These fixed system and user variables become params only when a node with exactly that
        // text appears; the lookup in _getSpec_newParam searches m_oAllExpr. All user ones share
        // esParamUser and are told apart by name.
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamNow, ESRuleSymbolType.esSysVariable, (cst_SysVar_currentDateTime));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamTaskName, ESRuleSymbolType.esSysVariable, (cst_SysVar_currentTask));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamRcId, ESRuleSymbolType.esSysVariable, (cst_SysVar_RcId));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamWebApiBody, ESRuleSymbolType.esSysVariable, (cst_SysVar_WebApiBody));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userName));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userDisp));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userLogin));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userDept));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userWorkDept));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userDeptId));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userOrg));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userDeptFullName));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userOrgFullName));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userMobilePhone));
        _getSpec_newParam(ref oParams, Enum_ParamType.esParamUser, ESRuleSymbolType.esUserVariable, (cst_SysVar_userAgentName));
        XmlNodeList oListRealField = null;
        // With this-form data in the database, an rcid param is added when any this-form variable
        // exists, and only variables not yet created become Rtf params; otherwise every this-form
        // variable does. Each Rtf param takes its data type, its text as name and its content as
        // description from the node.
        if (thisFormDataInDB)
        {
            if (_searchSymbol_inExpr(ESRuleSymbolType.esThisFormVariable))
            {
                _getSpec_newParam(ref oParams, Enum_ParamType.esParamRcId, Enum_ExpDataType.esDTypeString, (cst_SysVar_RcId), "");
                oListRealField = tmpAllExpr.SelectNodes(
                        string.Format(".//*[@symbol='{0}' and @created=0]",
                        ((int)ClESRule.ESRuleSymbolType.esThisFormVariable).ToString()));
            }
        }
        else
        {
            oListRealField = tmpAllExpr.SelectNodes(_searchInXml(ESRuleSymbolType.esThisFormVariable, ""));
        }
        if (oListRealField != null && oListRealField.Count > 0)
        {
            foreach (XmlElement n in oListRealField)
            {
                _getSpec_newParam(ref oParams,
                        Enum_ParamType.esParamRtfId,
                        (Enum_ExpDataType)(_getAttrParam(n, "dataType", 0)),
                        _getAttrParam(n, "text", ""),
                        _getAttrParam(n, "content", "")
                    );
            }
        }
        // Input-variable params are added for simple, cax and web-API reader queries and for a
        // rule type of 0.
        if (RuleType == Enum_RuleType.eRuleQrySimple || (int)RuleType == 0 || RuleType == Enum_RuleType.eRuleCaxQry || RuleType == Enum_RuleType.eRuleWebApiReader)
        {
            _getSpec_inputVarInParams(ref oParams);
        }

        // These rule types always get the rcid param, whether or not the expression uses it, and
        // mail, SMS and message rules also get a numeric AppId param.
        if (RuleType == Enum_RuleType.eRuleInsDetail || RuleType == Enum_RuleType.eRuleMail || RuleType == Enum_RuleType.eRuleSms || RuleType == Enum_RuleType.eRuleMessage)
        {
            _getSpec_newParam(ref oParams, Enum_ParamType.esParamRcId, Enum_ExpDataType.esDTypeString, (cst_SysVar_RcId), "");
        }

        if (RuleType == Enum_RuleType.eRuleMail || RuleType == Enum_RuleType.eRuleSms || RuleType == Enum_RuleType.eRuleMessage)
        {
            _getSpec_newParam(ref oParams, Enum_ParamType.esParamAppId, Enum_ExpDataType.esDTypeNum, (cst_SysVar_AppId), "");
        }
        
        // Procedure rules get the procedure-parameter param only when the caller asks for it with
        // withRuleProcParam.
        if (withRuleProcParam)
        {
            if (RuleType == Enum_RuleType.eRuleProcedureQry || RuleType == Enum_RuleType.eRuleProcedureExec)
            {
                _getSpec_newParam(ref oParams, Enum_ParamType.esParamProcParams, Enum_ExpDataType.esDTypeString, (cst_SysVar_Pro_Func_Params), "");
            }
        }

        if (oParams.ChildNodes.Count > 0)
        {
            oRet.AppendChild(oParams);
        }
    }


    /// <summary>
    /// True when any node in m_oAllExpr has this symbol.
    /// </summary>
    private bool _searchSymbol_inExpr(ESRuleSymbolType symbol)
    {
        XmlNode oNode = this.m_oAllExpr.SelectSingleNode(_searchInXml(symbol, ""));
        return !(oNode == null);
    }

    /// <summary>
    /// 表达式中出现该系统变量时加入参数
    /// </summary>
    private void _getSpec_newParam(ref XmlElement paramRoot, Enum_ParamType paramType, ESRuleSymbolType symbol, string paramName = "")
    {
        // Adds a param only when m_oAllExpr holds a node with this symbol and exactly this text;
        // its data type comes from the node's dataType attribute, read as 2 when absent.
        XmlNode oNode = this.m_oAllExpr.SelectSingleNode(_searchInXml(symbol, paramName));
        if (oNode == null)
        {
            return;
        }
        Enum_ExpDataType dataType = (Enum_ExpDataType)_getAttrParam(oNode, "dataType", 2);
        _getSpec_newParam(ref paramRoot, paramType, dataType, paramName, "");
    }

    /// <summary>
    /// Builds an XPath for nodes with the symbol, and with exactly this text when one is given; the
    /// text is placed between single quotes, so it must not contain one.
    /// </summary>
    protected string _searchInXml(ESRuleSymbolType symbol, string transText = "")
    {
        string sRet = "";
        if (string.IsNullOrEmpty(transText))
        {
            sRet = string.Format(".//*[@symbol='{0}']", (int)symbol);
        }
        else
        {
            sRet = string.Format(".//*[@symbol='{0}' and @text='{1}']", (int)symbol, transText);
        }
        return sRet;
    }

    protected void _getSpec_newParam(ref XmlElement paramRoot, Enum_ParamType paramType,
        Enum_ExpDataType baseType = Enum_ExpDataType.esDTypeString, string paramName = "", string desc = "")
    {
        // A param with the same kind and name is added only once, so the first call's data type
        // and description stay. Example: two calls for <rcid> under esParamRcId leave one param.
        // The name goes between single quotes in the XPath, as in _searchInXml.
        string sPath = string.Format("param[@paramsymbol={0} and @paramname='{1}']", (int)paramType, paramName);
        XmlNode oExist = paramRoot.SelectSingleNode(sPath);
        if (oExist != null)
        {
            return;
        }
        XmlElement oParam = m_xmllUtil.CreateElement("param");
        oParam.SetAttribute("paramsymbol", ((int)paramType).ToString());
        oParam.SetAttribute("basetype", ((int)baseType).ToString());
        oParam.SetAttribute("paramname", paramName);
        if (!string.IsNullOrEmpty(desc))
        {
            oParam.SetAttribute("desc", desc);
        }
        paramRoot.AppendChild(oParam);
    }

    /// <summary>
    /// Input and UI-input variables become esParamInputVar params named by their text; the
    /// description is the part of content between its first '.' and the next '['. Example: content
    /// "a.code[x]" gives "code". Content holding a dot must also have a '[' after it.
    /// </summary>
    private void _getSpec_inputVarInParams(ref XmlElement paramRoot)
    {
        string sPath = string.Format(".//*[@symbol='{0}' or @symbol='{1}']",
            (int)ESRuleSymbolType.esInputVariable, (int)ESRuleSymbolType.esUIInputVariable);
        XmlNodeList oListRealField = this.m_oAllExpr.SelectNodes(sPath);
        if (oListRealField.Count == 0)
        {
            return;
        }
        string content = "";
        int index = -1;
        foreach (XmlElement n in oListRealField)
        {
            content = _getAttrParam(n, "content", "");
            if (!string.IsNullOrEmpty(content))
            {
                index = content.IndexOf('.');
                if (index >= 0)
                {
                    content = content.Substring(index + 1);
                    index = content.IndexOf('[');
                    content = content.Substring(0, index);
                    _getSpec_newParam(ref paramRoot, Enum_ParamType.esParamInputVar,
                        (Enum_ExpDataType)(_getAttrParam(n, "dataType", 0)), _getAttrParam(n, "text", ""), content);
                }
            }
        }
    }

    /// <summary>
    /// Groups real temp table references into &lt;rtts&gt;&lt;t id name&gt;&lt;f id
    /// name/&gt;&lt;/t&gt;&lt;/rtts&gt;, one t per Rtt id and one f per Rtf id under it; the first
    /// name seen for an id stays, and nothing is attached when there is no reference.
    /// </summary>
    private void _getSpec_getRTT(ref XmlElement oRoot, XmlElement allExpr = null)
    {
        XmlElement tmpAllExpr = allExpr == null ? m_oAllExpr : allExpr;
        XmlNodeList rttAndRtf = tmpAllExpr.SelectNodes(_searchInXml(ESRuleSymbolType.esRealTempTable, ""));
        if (rttAndRtf.Count == 0)
        {
            return;
        }

        XmlElement rtRoot = m_xmllUtil.CreateElement("rtts");

        XmlElement rttEle, rtfEle;
        int rttId = 0, rtfId = 0;
        string rttName = "";
        string rtfName = "";
        foreach (XmlElement n in rttAndRtf)
        {
            _getFromRttProperty(n, ref rttId, ref rttName, ref rtfId, ref rtfName);

            rttEle = (XmlElement)rtRoot.SelectSingleNode(string.Format("t[@id='{0}']", rttId));
            if (rttEle == null)
            {
                rttEle = m_xmllUtil.CreateElement("t");
                rttEle.SetAttribute("id", rttId.ToString());
                rttEle.SetAttribute("name", rttName);
                rtRoot.AppendChild(rttEle);
            }
            rtfEle = (XmlElement)rttEle.SelectSingleNode("f[@id='" + rtfId + "']");
            if (rtfEle == null)
            {
                rtfEle = m_xmllUtil.CreateElement("f");
                rtfEle.SetAttribute("id", rtfId.ToString());
                rtfEle.SetAttribute("name", rtfName);
                rttEle.AppendChild(rtfEle);
            }
        }

        if (rtRoot.ChildNodes.Count > 0)
        {
            oRoot.AppendChild(rtRoot);
        }
    }

    /// <summary>
    /// Sets the four values only for real temp table and this-form variable nodes; for any other
    /// node the ref arguments keep what the caller passed. Absent attributes read as 0 or "".
    /// </summary>
    private void _getFromRttProperty(XmlElement n, ref int rttId, ref string rttName, ref int rtfId, ref string rtfName)
    {
        ESRuleSymbolType symbol = (ESRuleSymbolType)(_getAttrParam(n, "symbol", -1));
        if (symbol != ESRuleSymbolType.esRealTempTable
            && symbol != ESRuleSymbolType.esThisFormVariable
            )
        {
            return;
        }
        rttId = _getAttrParam(n, "rttId", 0);
        rtfId = _getAttrParam(n, "rtfId", 0);
        rttName = _getAttrParam(n, "rttName", "");
        rtfName = _getAttrParam(n, "rtfName", "");
    }

    /// <summary>
    /// Only data-field nodes set the ids; absent attributes read as 0, which getRela_Dt_ then
    /// skips.
    /// </summary>
    private void _getFromDtProperty_(XmlElement n, ref int dtId, ref int fldId)
    {
        if (_getAttrParam(n, "symbol", -1) != (int)ESRuleSymbolType.esDataField)
        {
            return;
        }
        dtId = _getAttrParam(n, "dtId", 0);
        fldId = _getAttrParam(n, "fldId", 0);
    }

    /// <summary>
    /// Builds a &lt;cax docType&gt; block with one t per caxTName and one f per caxFName under it,
    /// keeping the first dataType seen; the block is attached before the loop, so it exists
    /// whenever at least one text variable is present.
    /// </summary>
    private void _getSpec_caxArrValue(ref XmlElement cmscaseNode, int docType)
    {
        XmlNodeList oList = m_oAllExpr.SelectNodes(_searchInXml(ESRuleSymbolType.esTextVariable, ""));
        if (oList.Count == 0)
        {
            return;
        }
        XmlElement caxRoot = m_xmllUtil.CreateElement("cax");
        caxRoot.SetAttribute("docType", docType.ToString());
        cmscaseNode.AppendChild(caxRoot);
        string aTableName="";
        string aFldName="";
        int aDataType = 0;

        XmlElement tableNode, fldNode;
        foreach (XmlElement n in oList)
        {
            _getSpec_caxArrValue1(n, ref aTableName, ref aFldName, ref aDataType);

            tableNode = (XmlElement)caxRoot.SelectSingleNode("t[@name='" + aTableName + "']");
            if (tableNode == null)
            {
                tableNode = m_xmllUtil.CreateElement("t");
                tableNode.SetAttribute("name", aTableName);
                caxRoot.AppendChild(tableNode);
            }
            fldNode = (XmlElement)tableNode.SelectSingleNode("f[@name='" + aFldName + "']");
            if (fldNode == null)
            {
                fldNode = m_xmllUtil.CreateElement("f");
                fldNode.SetAttribute("name", aFldName);
                fldNode.SetAttribute("datatype", aDataType.ToString());

                tableNode.AppendChild(fldNode);
            }
        }
    }

    private void _getSpec_caxArrValue1(XmlElement n, ref string aTableName,
        ref string aFldName, ref int aDataType)
    {
        if (_getAttrParam(n, "symbol", -1) != (int)ESRuleSymbolType.esTextVariable)
        {
            return;
        }
        aTableName =_getAttrParam(n, "caxTName", "");
        aFldName = _getAttrParam(n, "caxFName", "");
        aDataType = _getAttrParam(n, "dataType", 0);
    }

    protected string getWfCondSpec()
    {
        return "";
    }

    /// <summary>
    /// Verifies the condition, has the parser produce the spec plus where and having text, then
    /// rebuilds the shared tree with that spec under "cond". The from list holds only tables
    /// actually used; system-operator case tables, and with thisFormDataInDB the this-form tables,
    /// add from entries plus where items ANDed to the parser's where text. The result starts with
    /// "select count(*)" when returnCol is empty, else "select 1 as returnCol", followed by the
    /// clauses that have content.
    /// </summary>
    protected void getConSql_(string condition, ref string finalSql, bool thisFormDataInDB = false,
        string tabNames = "", string fldNames = "", string returnCol = "")
    {
        // FormDataIn and any name replacements are set on the parser before Verify so they take
        // effect in this parse.
        m_oExp.FormDataIn = thisFormDataInDB ? 1 : 0;

        if (!string.IsNullOrEmpty(tabNames) || !string.IsNullOrEmpty(fldNames))
        {
            m_oExp.ReplaceDtOrDfNames(tabNames, fldNames);
        }

        string validExpr = "";
        if (!m_oExp.Verify(ESRuleDataType.esRuleConditionExpDataType, condition, ref validExpr))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }
        string guiSpec = "";
        string orderSql = "";
        string havingSql = "";
        if (!m_oExp.GetSpec(validExpr,  0, ref guiSpec, ref orderSql, ref havingSql, true))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }

        ClearAllExpr_();

        Add2AllExpr_(guiSpec, "cond");
        Dictionary<string, string> kReplace2Dt = new Dictionary<string, string>();// 数据表：别名
        List<string> WhereItem = new List<string>();
        getSql_getFrom(ref kReplace2Dt, true);
        getSql_procSysVar_case(ref kReplace2Dt, ref WhereItem, null);
        if (thisFormDataInDB)
        {
            getSql_formVarInDB(ref kReplace2Dt, ref WhereItem);
        }

        if (WhereItem.Count > 0)
        {
            if (!string.IsNullOrEmpty(orderSql))
            {
                orderSql += " and ";
            }
            orderSql += Set2String_(WhereItem, " and ");
        }

        bool hasRealField = false;
        List<string> hGroup = new List<string>();
        // The tree holds only a "cond" child, so getSql_getGroupBy finds no select node and hGroup
        // stays empty here; only the parser's having text can follow the where clause.
        getSql_getGroupBy(ref hasRealField, ref hGroup);



        string oSql = "";

        // Example: hFrom {"[T1]":"dbo.T1"}, where text "[T1].a>1" and returnCol "x" give "select 1
        // as x from dbo.T1 as [T1] where [T1].a>1".
        if (string.IsNullOrEmpty(returnCol))
        {
            oSql = (@"select count(*)");
        }
        else
        {
            oSql = string.Format(@"select 1 as {0}", returnCol);
        }

        if (kReplace2Dt.Count > 0)
        {
            oSql += " from " + Set2String_(kReplace2Dt, ",", true," as ",false);
        }
        if (!string.IsNullOrEmpty(orderSql))
        {
            oSql += " where " + orderSql;
        }
        if (hGroup.Count > 0)
        {
            oSql += " group by " + Set2String_(hGroup, ",");
        }
        if (!string.IsNullOrEmpty(havingSql))
        {
            oSql += " having " + havingSql;
        }
        finalSql = oSql;
    }

    /// <summary>
    /// Like getConSql_, but the spec goes under "where", the parser works with FormDataIn 0,
    /// this-form tables are not added, and the temp table of rttId is always in from under its
    /// alias. The select returns that table's cn and rn columns.
    /// </summary>
    protected void getNotNullConSql_(int rttId, string condition, ref string finalSql, string tabNames = "", string fldNames = "")
    {
        m_oExp.FormDataIn = 0;
        if (!string.IsNullOrEmpty(tabNames) || !string.IsNullOrEmpty(fldNames))
        {
            m_oExp.ReplaceDtOrDfNames(tabNames, fldNames);
        }

        string validExpr = "";
        if (!m_oExp.Verify(ESRuleDataType.esRuleConditionExpDataType, condition, ref validExpr))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }
        string guiSpec = "";
        string orderSql = "";
        string havingSql = "";
        if (!m_oExp.GetSpec(validExpr, 0, ref guiSpec, ref orderSql, ref havingSql, true))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }

        ClearAllExpr_();

        Add2AllExpr_(guiSpec, "where");
        Dictionary<string, string> kReplace2Dt = new Dictionary<string, string>();// 数据表：别名

        Dictionary<string, string> hFieldRename = new Dictionary<string, string>();// 原字段名：重命名
        // With alias t the select list becomes "t.cn as cn,t.rn as rn", produced from hFieldRename
        // by Set2String_.
        string tabKey = getTabAlias_(enum_fromTableType.tbTempTable, rttId);
        string cnKey = tabKey + ".cn";
        hFieldRename.Add("cn", cnKey);
        string rnKey = tabKey + ".rn";
        hFieldRename.Add("rn", rnKey);

        getSql_getFrom(ref kReplace2Dt, true);
        if (!kReplace2Dt.ContainsKey(tabKey))
        {
            kReplace2Dt.Add(tabKey, tabKey);
        }
        List<string> WhereItem = new List<string>();
        getSql_procSysVar_case(ref kReplace2Dt, ref WhereItem, null);
        if (WhereItem.Count > 0)
        {
            if (!string.IsNullOrEmpty(orderSql))
            {
                orderSql += " and ";
            }
            orderSql += Set2String_(WhereItem, " and ");
        }

        bool hasRealField = false;
        List<string> hGroup = new List<string>();
        getSql_getGroupBy(ref hasRealField, ref hGroup);
        // hasRealField turns true when the parsed condition holds a flagged group function; then,
        // or when there is having text, rn and cn are added to the group by so the select list
        // stays valid beside the aggregates.
        if (hasRealField || (!string.IsNullOrEmpty(havingSql)))
        {
            hGroup.Add(rnKey);
            hGroup.Add(cnKey);
        }

        string oSql = "select " + Set2String_(hFieldRename, ",", true," as ", false);

        if (kReplace2Dt.Count > 0)
        {
            oSql += " from " + Set2String_(kReplace2Dt, ",", true," as ",false);
        }
        if (!string.IsNullOrEmpty(orderSql))
        {
            oSql += " where " + orderSql;
        }
        if (hGroup.Count > 0)
        {
            oSql += " group by " + Set2String_(hGroup, ",");
        }
        if (!string.IsNullOrEmpty(havingSql))
        {
            oSql += " having " + havingSql;
        }
        finalSql = oSql;
    }

    /// <summary>
    /// 为本表存在数据库的表单变量增加查询表和条件
    /// </summary>
    /// <param name="hFrom">查询表集合</param>
    /// <param name="coWhere">查询条件集合</param>
    protected void getSql_formVarInDB(ref Dictionary<string, string> hFrom, ref List<string> coWhere, XmlElement allExpr=null)
    {
        // Only this-form variables already created (created not 0) are joined from the database;
        // each content must be "x.name", the part after the first dot naming the Rt table, looked
        // up by name and then by rttId. A found table adds "alias → bracketed name" to from and
        // "alias.<RcId field>=<rcid>" to where, once per alias; tables not found are skipped.
        XmlElement tmpAllExpr = allExpr;
        if (tmpAllExpr == null)
        {
            tmpAllExpr = this.m_oAllExpr;
        }
        XmlNodeList oListThisForm = null;
        //选取本表单的变量
        oListThisForm = tmpAllExpr.SelectNodes(".//*[@symbol=" + ((int)ClESRule.ESRuleSymbolType.esThisFormVariable).ToString() + " and @created!=0 ]");
        if (oListThisForm.Count == 0)
        {
            return;
        }
        string content = "";
        string rtfName = "";
        int rttId = 0;
        ESRtTable oESRttTheThisForm = null;
        string tabKey = "";

        foreach (XmlElement n in oListThisForm)
        {
            rttId = Pubfunc.getNodeAttr(n, "rttId", 0);
            content = Pubfunc.getNodeAttr(n, "content", "");
            rtfName = content.Split('.')[1];
            oESRttTheThisForm = this.RtTables.Item(rtfName);
            if (oESRttTheThisForm == null)
            {
                oESRttTheThisForm = this.RtTables.ItemById(rttId);
            }
            if (oESRttTheThisForm != null)
            {
                tabKey = RulePubFunc.GetTabAlias_(enum_fromTableType.tbThisFormData, this.RtId, rttId, rtfName , DBMSType2);
                if (!hFrom.ContainsKey(tabKey))
                {
                    hFrom.Add(tabKey, _AddSquareBrackets(rtfName));
                    coWhere.Add(string.Format("{0}.{1}={2}", tabKey, _sysFldName(CESEnum_SysFld.sysRcId), cst_SysVar_RcId));
                }
            }
        }
    }

    /// <summary>
    /// Connects the parser with the connection state, then restricts it to the given data tables
    /// and to RtId when those are set; UseIsNull is copied last and later read back by
    /// _getSql_JoinCondSql.
    /// </summary>
    protected void InitExp_(
        CESTypeConnState st,
        string DtNames = "")
    {
        m_oExp.Connect(st.server,
            st.port, st.getProxyInfo(), st.db, st.token, (int)st.dbmsType, (int)st.dbDriverType, st.isLocal != 0,
        st.isWeb, st.loginInfo.sesId);
		
        if (!string.IsNullOrEmpty(DtNames))
        {
            m_oExp.SetDts(DtNames);
        }
        if (!string.IsNullOrEmpty(RtId))
        {
            m_oExp.SetRt(RtId);
        }
        m_oExp.UseIsNull = UseIsNull;
    }

    /// <summary>
    /// The _ParseExpression overloads all call _getExpr_bareExpr and differ in three flags:
    /// conventToRootNode loads the node and computes hasGroupFunc, conventHavingSpec asks the
    /// parser for having text, and rootIsDouble only loads the node. This one sets none, so a node
    /// is only built when exprSetPosition is given.
    /// </summary>
    protected void _ParseExpression(ref XmlElement exprSet, string content,
        ClESRule.ESRuleDataType resultType, ref string targetExpr,
        string exprSetPosition = "")
    {
        XmlElement rootNode = null;
        string havingSql = "";
        bool isRangeCond = false;
        _getExpr_bareExpr(ref exprSet, content, resultType,
            ref targetExpr, ref havingSql,
            ref isRangeCond,ref rootNode,
            exprSetPosition, false, false, false);
    }

    /// <summary>
    /// Having text is requested; no aggregate check is made.
    /// </summary>
    protected void _ParseExpression(ref XmlElement exprSet, string content,
        ClESRule.ESRuleDataType resultType, ref string targetExpr, ref string havingExpr,
        string exprSetPosition = "")
    {
        XmlElement rootNode = null;
        bool isRangeCond = false;
        _getExpr_bareExpr(ref exprSet, content, resultType,
            ref targetExpr, ref havingExpr,
            ref isRangeCond, ref rootNode,
            exprSetPosition, false, true, false);
    }

    /// <summary>
    /// Aggregate check on, so hasGroupFunc is overwritten with the result.
    /// </summary>
    protected void _ParseExpression(ref XmlElement exprSet,string content,
        ClESRule.ESRuleDataType resultType,ref string targetExpr, ref bool hasGroupFunc,
        string exprSetPosition = "")
    {
        string havingSql = "";
        XmlElement rootNode = null;
        _getExpr_bareExpr(ref exprSet, content, resultType,
            ref targetExpr, 
            ref havingSql,
            ref hasGroupFunc, ref rootNode,
            exprSetPosition, true, false, false);
    }
    /// <summary>
    /// Same flags as the previous overload, and the parsed node is also handed back through
    /// targetNode.
    /// </summary>
    protected void _ParseExpression(ref XmlElement exprSet, string content,
        ClESRule.ESRuleDataType resultType, ref string targetExpr, ref bool hasGroupFunc,
        ref XmlElement targetNode,
        string exprSetPosition = "")
    {
        string havingSql = "";
        _getExpr_bareExpr(ref exprSet, content, resultType,
            ref targetExpr,
            ref havingSql,
            ref hasGroupFunc, ref targetNode,
            exprSetPosition, true, false, false);
    }


    /// <summary>
    /// Having text plus aggregate check; the node itself is not returned.
    /// </summary>
    protected void _ParseExpression(ref XmlElement exprSet, string content,
        ClESRule.ESRuleDataType resultType, ref string targetExpr, ref string havingExpr, ref bool hasGroupFunc,
        string exprSetPosition = "")
    {
        XmlElement rootNode = null;
        _getExpr_bareExpr(ref exprSet, content, resultType,
            ref targetExpr, ref havingExpr, ref hasGroupFunc, ref rootNode, exprSetPosition, true, true, false);
    }

    /// <summary>
    /// All three flags on, so the node is always loaded and returned through targetNode.
    /// </summary>
    protected void _ParseExpression(ref XmlElement exprSet, string content,
        ClESRule.ESRuleDataType resultType, ref string targetExpr, ref string havingExpr, ref bool hasGroupFunc,
        ref XmlElement targetNode,
        string exprSetPosition = "")
    {
        _getExpr_bareExpr(ref exprSet, content, resultType,
            ref targetExpr, ref havingExpr, ref hasGroupFunc, ref targetNode, exprSetPosition, true, true, true);
    }

    /// <summary>
    /// Verify failures become ESUserInputException with the parser's message, GetSpec failures
    /// ESProgException. The spec text is loaded as an element only when a flag or a position
    /// requires it; otherwise targetNode ends up null. With a position, the element is moved into
    /// exprSet under that child, creating exprSet's root when it is null.
    /// </summary>
    private void _getExpr_bareExpr(ref XmlElement exprSet, string content,
        ClESRule.ESRuleDataType resultType, ref string targetExpr, ref string havingExpr, ref bool hasGroupFunc,
        ref XmlElement targetNode,
        string exprSetPosition = "", bool conventToRootNode = false, bool conventHavingSpec = false, bool rootIsDouble = false)
    {
        string realSpec = "";
        if (!m_oExp.Verify(resultType, content, ref realSpec))
        {
            throw new ESUserInputException(m_oExp.ErrDescription);
        }

        string guiSpec = "";
        if (!m_oExp.GetSpec(realSpec, (int)DbType, ref guiSpec, ref targetExpr, ref havingExpr, conventHavingSpec))
        {
            throw new ESProgException("Error in _ParseExpression: " + m_oExp.ErrDescription);
        }
        XmlElement oRet = null;
        if(conventToRootNode || (!string.IsNullOrEmpty(exprSetPosition)) || rootIsDouble)
        {
            m_xmllUtil.LoadXml(guiSpec);
            oRet = m_xmllUtil.DocumentElement;
        }

        if (!string.IsNullOrEmpty(exprSetPosition))
        {
            Add2AllExpr_(oRet, exprSetPosition, ref exprSet);
        }

        // Checks the node itself as well as its descendants, since HasGroupByItem_ alone does not
        // test the root.
        if (conventToRootNode)
        {
            hasGroupFunc = IsAggregateItem_(oRet) || HasGroupByItem_(oRet);
        }

        targetNode = oRet;
    }

	/// <summary>
	/// replaceDtName must be "source:target"; without a colon the index access throws. With
	/// appendNew only the target name is appended to the comma list; otherwise the source item is
	/// replaced by the target through Pubfunc.f_replaceItemInList.
	/// </summary>
	protected void ChangDtNameWithNewOne_(ref string dtNames, string replaceDtName, bool appendNew = false)
	{
		if (string.IsNullOrEmpty(replaceDtName))
		{
			return;
		}
		string replaceOriginalName = "";
		string replaceTargetName = "";
		string[] dtNameCh = replaceDtName.Split(':');
		replaceOriginalName = dtNameCh[0];
		replaceTargetName = dtNameCh[1];
		if (appendNew)
		{
			Pubfunc.f_appItemToList(replaceTargetName, ref dtNames, ",", false);
			return;
		}
		Pubfunc.f_replaceItemInList(replaceOriginalName, replaceTargetName, ref dtNames, ",");
	}

    /// <summary>
    /// Steps in order: DBMS type and compatibility level, data tables by name or by rtIdOfDts, Rt
    /// tables of RtId, renames, then the parser. RtId must be set before the call, as
    /// GetConditonSpec_ does, or no Rt tables are loaded. The name list handed to the parser is
    /// built before the renames are applied.
    /// </summary>
    protected void Init(
        CESTypeConnState st,
        string dtNames,
        string rtIdOfDts = "",
        string replaceDtName = "",
        string replaceFldNames = ""
        )
    {
        DBMSType2 = st.dbmsType;
		string dtNameHash = dtNames;
        IDBM20 idbmRet = IDBMFactory.CreateIDBM(st.dbmsType, st);
        // An IDBM20 made by the factory for this DBMS type reads the level of database st.db.
        DbCompatibilityLevel = idbmRet.GetDbCompatibilityLevel(st.db);
        ESDBTables theDBTables = new ESDBTables();
        // With neither names nor an Rt id no repository is queried and the rule gets an empty
        // table collection; a null from GetAll becomes an ESProgException with the repository's
        // error text.
        if (!string.IsNullOrEmpty(dtNames) || !string.IsNullOrEmpty(rtIdOfDts))
        {
            string dtName = dtNames;
            ESDBTableRepo oDtRepo = new ESDBTableRepo();
            oDtRepo.Connect(st, "", "");
            CESType_FilterTable oFilter = new CESType_FilterTable();
            oFilter.dtNames = dtName;
            oFilter.rtId = rtIdOfDts;
            theDBTables = oDtRepo.GetAll(oFilter, true, true);
            if (theDBTables == null)
            {
                throw new ESProgException(oDtRepo.ErrDescription);
            }
        }
        //不设置对应数据表时，需要计算出用到的数据表集合
        if (string.IsNullOrEmpty(dtNameHash))
        {
            // When no names were given, the names of all tables loaded through rtIdOfDts become
            // the list handed to the parser.
            foreach (ESDBTable t in theDBTables)
            {
                Pubfunc.f_appItemToList(t.Name, ref dtNameHash, ",", false);
            }
        }

        ESRtTables theRts = null;
        if (!string.IsNullOrEmpty(RtId))
        {
            ESRtTableRepo oRtRepo = new ESRtTableRepo();
            oRtRepo.Connect(st, "", "");
            theRts = oRtRepo.GetRtTablesOnRt(RtId, true);
            if (theRts == null)
            {
                throw new ESProgException(oRtRepo.ErrDescription);
            }
        }
        _setTabRts_(theDBTables, theRts);

        DealChangeName_(replaceDtName, replaceFldNames);

        InitExp_(st, dtNameHash);

    }

    /// <summary>
    /// Appends &lt;rgb txt r g b&gt; under root; each colour part defaults to 0.
    /// </summary>
    protected void _makeDesc_newRGBNode(ref XmlElement root, string txt, int r=0, int g=0, int b=0)
    {
        //<rgb txt='...'  r='0' g='50' b='0'/>
        XmlElement node=m_xmllUtil.CreateElement("rgb");
        root.AppendChild(node);
        node.SetAttribute("txt", txt);
        node.SetAttribute("r", r.ToString());
        node.SetAttribute("g", g.ToString());
        node.SetAttribute("b", b.ToString());
        
    }
    /// <summary>
    /// Puts a line break before every connective that has a space on each side, so a long combined
    /// condition wraps at each term.
    /// </summary>
    protected string _makeDesc_autoCut(string s)
    {
        string sAnd = GetErrMsg((int)ErrCode.and);
        return s.Replace(" " + sAnd + " ", Environment.NewLine + " " + sAnd + " ");
    }
    /// <summary>
    /// 工作流程触发属性
    /// </summary>
    /// <returns></returns>
    protected string _makeDesc_uruleTrigger()
    {
        // Op is a comma list of Enum_esRuleOp numbers; each is described by
        // _makeDesc_uruleTrigger1 and the pieces are concatenated. A non-numeric item makes
        // int.Parse throw FormatException.
        if (string.IsNullOrEmpty(Op))
        {
            return "";
        }
        string s = "";
        string[] ops = Op.Split(',');
        for (int i = 0; i < ops.Length; i++)
        {
            s += _makeDesc_uruleTrigger1(ops[i]);
        }
        return s;

    }

    protected string _makeDesc_uruleTrigger1(string op)
    {
        string s = "";
        // Each listed op yields one message with a trailing comma; the manual, auto and new fill
        // ops choose a variant that includes WftNames when WftIds is set. Values not listed yield
        // "".
        switch ((Enum_esRuleOp)int.Parse(op))
        {
            case Enum_esRuleOp.eFill_ReadOnly:
                s = (GetErrMsg(35860) + ",");
                break;
            case Enum_esRuleOp.eFill_Manual:
            case Enum_esRuleOp.eFill_Auto:
                if (string.IsNullOrEmpty(WftIds))
                {
                    s = (GetErrMsg(35800) + ",");
                }
                else
                {
                    s = (GetErrMsg(35801, WftNames) + ",");
                }
                break;
            case Enum_esRuleOp.eFill_New:
                if (string.IsNullOrEmpty(WftIds))
                {
                    s = (GetErrMsg(35802) + ",");
                }
                else
                {
                    s = (GetErrMsg(35803, WftNames) + ",");
                }
                break;
            case Enum_esRuleOp.eFill_PreSave_new:
                s = (GetErrMsg(35863) + ",");
                break;
            case Enum_esRuleOp.eFill_Upd_tempSaveed:
                s = (GetErrMsg(35880) + ",");
                break;
            case Enum_esRuleOp.eFill_PreSave_upd:
                s = (GetErrMsg(35881) + ",");
                break;
            case Enum_esRuleOp.eFill_Interval:
                s = (GetErrMsg(35882, WftNames) + ",");
                break;
        }
        return s;
    }


    /// <summary>
    /// Returns "&lt;", the ErrCode.join text, the parsed join text with a break before each
    /// connective, and "&gt;"; empty input gives "".
    /// </summary>
    protected string _makeDesc_join(string joinCond)
    {
        if (string.IsNullOrEmpty(joinCond))
        {
            return "";
        }

        return "<" + GetErrMsg((int)ErrCode.join) + _makeDesc_autoCut(getSql_ParseJoin_(joinCond)) + ">"; 
    }

    /// <summary>
    /// Uses the FilterCond property, putting it on a new indented line after message 35808.
    /// </summary>
    protected string _makeDesc_where()
    {
        if (string.IsNullOrEmpty(FilterCond))
        {
            return "";
        }
        return "<" + GetErrMsg(35808) + cstRtn + cstSpace + FilterCond + ">";
    }


    /// <summary>
    /// Appends the section to s after a line break and also returns it on its own.
    /// </summary>
    protected string _makeDesc_fillManner(string fillManner, ref string s)
    {
        string sRet = GetErrMsg(35815) + cstRtn + fillManner;
        s = s + cstRtn + sRet;
        return sRet;
    }

    /// <summary>
    /// The message is chosen by FilterCond, not by cond: with no filter only message 35811 is added
    /// and cond is ignored.
    /// </summary>
    protected void _makeDesc_getDataFromWhere(ref string s, string cond)
    {
        if (string.IsNullOrEmpty(FilterCond))
        {
            s = s + GetErrMsg(35811);
            return;
        }
        s = s + GetErrMsg(35810);
        s = s + cstRtn + cond;
    }



    /// <summary>
    /// Message 35609, the table names and message 35610, followed by 35611 when a filter exists or
    /// 35612 when not.
    /// </summary>
    protected string _makeDesc_getDataFrom(string dtNames, bool hasFilter = false)
    {
        string s = GetErrMsg(35609) + dtNames + GetErrMsg(35610);
        if (hasFilter)
        {
            s += GetErrMsg(35611);
        }
        else
        {
            s += GetErrMsg(35612);
        }
        return s;

    }

    /// <summary>
    /// Sets destTable to "&lt;name&gt; " for the caller and returns message 35613 followed by that
    /// text and a colon.
    /// </summary>
    protected string _makeDesc_fillInto(string dtNameDest, ref string destTable)
    {
        destTable = "<" + dtNameDest + "> ";
        string s = GetErrMsg(35613) + destTable + ":";
        return s;
    }

    /// <summary>
    /// With a non-empty condition the indented section is appended to s after a break and also
    /// returned; otherwise s is unchanged and "" is returned.
    /// </summary>
    protected string _makeDesc_ExecCond(string execCond, ref string s)
    {
        if (!string.IsNullOrEmpty(execCond))
        {
            string s1 = GetErrMsg(35614) + cstRtn + cstSpace + execCond;
            s = s + cstRtn + s1;
            return s1;
        }
        return "";
    }

    /// <summary>
    /// Rewrites ExecCond through the parser only when the condition exists and at least one rename
    /// is given.
    /// </summary>
    protected void _ReplaceNameInExecCondition(string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(ExecCond))
        {
            return;
        }
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }
        ExecCond = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, ExecCond);
    }

    /// <summary>
    /// 取得执行条件的规格
    /// </summary>
    internal string GetExecCondSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        // A copy of ExecCond goes in, so the ref rewrite inside GetConditonSpec_ never changes
        // ExecCond; the result holds both spec variants or "" on failure.
        string execCond = ExecCond;
        return GetConditonSpec_(st, RtId, ref execCond, "", replaceDtName, replaceFldNames, true);
    }

    protected void _ReplaceNameInFilter(string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(FilterCond))
        {
            return;
        }
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }
        FilterCond = m_oExp.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldNames, FilterCond);
    }
    /// <summary>
    /// Has no base implementation; calling it on a type that does not override it throws
    /// ESProgException.
    /// </summary>
    protected virtual void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        throw new ESProgException("The virtual method _PreCompile() must be realized in derived class.");
    }

    /// <summary>
    /// 替换自定义名称
    /// </summary>
    /// <param name="replaceDtName">替换的数据表格式为[数据表原名]:[数据表目标名]</param>
    /// <param name="replaceFldNames">替换的字段格式:[字段所在数据表原名].[字段原名]:[字段目标名],...</param>
    protected virtual void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        // The parser's own table and field names are replaced first, then the filter and the
        // execution condition are rewritten through it.
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }

        m_oExp.ReplaceDtOrDfNames(replaceDtName, replaceFldNames);

        _ReplaceNameInFilter(replaceDtName, replaceFldNames);
        _ReplaceNameInExecCondition(replaceDtName, replaceFldNames);
    }

    /// <summary>
    /// 替换数据表或字段名
    /// </summary>
    /// <param name="replaceDtName"></param>
    /// <param name="replaceFldNames"></param>
    protected void DealChangeName_(string replaceDtName = "", string replaceFldNames = "")
    {
        // Renames tables and fields inside DBTables, not in expression text. A table rename
        // "source:target" changes the collection key only when the names differ; field renames are
        // comma items "table.field:newName", split at the first ':' and then the first '.'.
        // Example: "T1.F1:Amount" renames field F1 of table T1 to Amount.
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }

        bool changedName = false;
        string replaceOriginalName = "";
        string replaceTargetName = "";
        string[] dtNameCh;

        if (!string.IsNullOrEmpty(replaceDtName))
        {
            dtNameCh = replaceDtName.Split(':');
            replaceOriginalName = dtNameCh[0];
            replaceTargetName = dtNameCh[1];
            changedName = (replaceOriginalName != replaceTargetName);
            if (changedName)
            {
                DBTables.ChangeKey(replaceOriginalName, replaceTargetName);
            }
        }
        if (!string.IsNullOrEmpty(replaceFldNames))
        {
            string fldDtName = "";
            string fldName = "";
            string fldNewName = "";
            ESDBTable theTab=null;
            ESDBField theFld=null;
            string[] subStrArray = null;

            {
                subStrArray = replaceFldNames.Split(',');
                int lpos = -1;
                for (int i = 0; i < subStrArray.Length; i++)
                {
                    lpos = subStrArray[i].IndexOf(':');
                    fldName = subStrArray[i].Substring(0, lpos);
                    fldNewName = subStrArray[i].Substring(lpos + 1);
                    lpos = fldName.IndexOf('.');
                    fldDtName = fldName.Substring(0, lpos);
                    fldName = fldName.Substring(lpos + 1);
                    if (DBTables.ContainsKey(fldDtName))
                    {
                        theTab = DBTables.Item(fldDtName);
                        if (theTab.Fields.ContainsKey(fldName))
                        {
                            theFld = theTab.Fields.Item(fldName);
                            theFld.Name = (fldNewName);
                            // The real column name changes too, bracketed for SQL Server, only for
                            // tables with DsId 0 that are not BuiltIn; other tables keep their
                            // real column name.
                            if ((theTab.DsId == 0) && (!theTab.BuiltIn))
                            {
                                theFld.RealName = _AddSquareBrackets(fldNewName);
                            }
                        }
                    }
                }
            }
        }
    }


    /// <summary>
    /// 检查表达式是否使用当天日期或当前时间系统变量
    /// </summary>
    /// <returns></returns>
    internal bool m_oUseSysVarNow(XmlElement exprSet)
    {
        // True when {vDate} or {vNow} occurs as a system variable anywhere under exprSet.
        XmlNode oChildNode = null;

        oChildNode = exprSet.SelectSingleNode(_searchInXml(ESRuleSymbolType.esSysVariable, cst_SysVar_currentDate));
        if (oChildNode == null)
        {
            oChildNode = exprSet.SelectSingleNode(_searchInXml(ESRuleSymbolType.esSysVariable, cst_SysVar_currentDateTime));
        }

        return !(oChildNode == null);

    }

    /// <summary>
    /// 判定 规则公式是否包含 报表变量
    /// </summary>
    /// <param name="exprSet"></param>
    /// <param name="content"></param>
    /// <returns></returns>
    internal bool hasRptVar(XmlElement exprSet, ref string content)
    {
        // On a hit, content becomes message 35856, a line break and the comma list of the
        // referenced texts; otherwise content is left as passed.
        bool _hasRptVar = false;

        XmlNodeList oChildNodes = exprSet.SelectNodes(_searchInXml(ESRuleSymbolType.esRealTempTable, ""));
        _hasRptVar = oChildNodes.Count > 0;
        if (_hasRptVar)
        {
            string names = "";
            foreach (XmlElement n in oChildNodes)
            {
                Pubfunc.f_appItemToList(_getAttrParam(n, "text", ""), ref names, ",", false);
            }
            content = GetErrMsg(35856) + "\r\n" + names;
        }

        return _hasRptVar;
    }

    /// <summary>
    /// 拼接筛选器条件和join条件
    /// </summary>
    /// <param name="filterCond"></param>
    /// <param name="joinCond"></param>
    /// <returns></returns>
    protected string _CombineFilterAndJoin(string filterCond = "", string joinCond = "")
    {
        // The parsed join text comes first, then the filter in parentheses joined by the
        // ErrCode.and message. Example: a join item "A.x=B.y" and filter "c>1" give "A.x=B.y <and
        // text> (c>1)"; either part alone is returned without parentheses.
        if (string.IsNullOrEmpty(filterCond) && string.IsNullOrEmpty(joinCond))
        {
            return "";
        }
        string sJoinTmp = "";
        if (!string.IsNullOrEmpty(joinCond))
        {
            sJoinTmp = getSql_ParseJoin_(joinCond);
        }
        if (!string.IsNullOrEmpty(filterCond))
        {
            if (string.IsNullOrEmpty(sJoinTmp))
            {
                sJoinTmp = filterCond;
            }
            else
            {
                sJoinTmp = sJoinTmp
                    + " " + GetErrMsg((int)ErrCode.and) + " " + "("
                    + filterCond + ")";
            }
        }
        return sJoinTmp;
    }

    /// <summary>
    /// 检查临时表是否已经全部创建了
    /// </summary>
    /// <returns></returns>
    protected bool RtTabsCreated(string dtName = "")
    {
        // With an empty dtName every Rt table must be created; with a name, the Created flag of
        // the first table so named decides. A name not found, or no Rt tables at all, gives true.
        ESRtTable oRtt;
        for (int i = 0; i < this.RtTables.Count; i++)
        {
            oRtt = this.RtTables.Item(i);
            if (dtName == "")
            {
                if (!oRtt.Created)
                    return false;
            }
            else if (oRtt.Name == dtName)
            {
                return oRtt.Created;
            }

        }
        return true;
    }

    /// <summary>
    /// 取得条件的执行规格
    /// </summary>
    /// <param name="useSysVarNow">返回条件是否使用当天日期系统变量</param>
    /// <param name="joinCond">连接条件</param>
    /// <returns></returns>
    internal XmlElement
        GetConditonSpec_(
		CESTypeConnState st, string rtId , ref string valueFromEditor,
        ref bool useSysVarNow, ref string dtNames, ref string joinCond,
		bool thisFormDataInDB = false, bool hasRelaForm = true,
		string returnCol = "x",string replaceDtName="", string replaceFldNames=""
		)
    {
        // Any exception, user-input errors included, is recorded with SetErr and turned into a
        // null result, so callers must check for null.
        try
        {
			// RtId is set first because Init loads the Rt tables for it; Init receives dtNames
			// before they are renamed and applies the renames to DBTables itself.
			this.RtId = rtId;
			Init(st, dtNames, "", replaceDtName, replaceFldNames);
            m_oExp.ThiscaseVarOn1RcId = hasRelaForm;
            string sSql = "";

            // The editor text, the join condition and the table list are rewritten with the
            // renames and passed back to the caller through ref.
            if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
            {
                valueFromEditor = RulePubFunc.ReplaceNameInExpr(valueFromEditor, replaceDtName, replaceFldNames);
                joinCond = RulePubFunc.ReplaceNameInExpr(joinCond, replaceDtName, replaceFldNames);
                this.ChangDtNameWithNewOne_(ref dtNames, replaceDtName, false);
            }

            string sCond = _CombineFilterAndJoin(valueFromEditor, joinCond);
            getConSql_(sCond, ref sSql, thisFormDataInDB, replaceDtName, replaceFldNames, returnCol);

			//保存规则时候检查规则是否涉及到报表变量
            if (thisFormDataInDB)
            {
                string sMsg = "";
                // Storing this-form data in the database cannot be combined with real temp table
                // references; the check runs on the tree that getConSql_ has just built.
                if (hasRptVar(m_oAllExpr, ref sMsg))
                {
                    throw new ESUserInputException(sMsg);
                }
            }

			//检查规则是否涉及到当天日期系统变量
			useSysVarNow = m_oUseSysVarNow(m_oAllExpr);

            XmlElement guiSpec = null;

            // getSpec_ reads the tree just built by getConSql_; usedb is set again on the result.
            guiSpec = getSpec_(sSql, thisFormDataInDB,
				0, (XmlElement)null,false);
			guiSpec.SetAttribute("usedb", (thisFormDataInDB ? "1" : "0"));
            return guiSpec;
        }

        catch (Exception er)
        {
            SetErr("Error in cRuleQry.GetConditonSpec_: " + er.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

	/// <summary>
	/// Builds two specs from the same input, first with this-form data outside the database and
	/// then inside, and returns &lt;specs&gt; holding both. returnCol is "" so both SQL texts start
	/// with "select count(*)". "" is returned when either build fails, and onlyFirstSpec returns
	/// the first spec's XML alone.
	/// </summary>
	internal string GetConditonSpec_(
	CESTypeConnState st, string rtId, ref string valueFromEditor
		, string dtNames=""
		, string replaceDtName = "", string replaceFldNames = ""
		, bool onlyFirstSpec = false
		)

    {
        bool useSysVarNow = false;
        string joinCond = "";
        string dtNamesTmp = dtNames;
        string valueFromEditorOrig = valueFromEditor;
        XmlElement specsRoot = m_xmllUtil.CreateElement("specs");

        System.Xml.XmlElement guiSpecNode =
            GetConditonSpec_(
            st, rtId, ref valueFromEditor,
            ref useSysVarNow, ref dtNamesTmp, ref joinCond,
            false,
            true,
			"",
			replaceDtName , replaceFldNames
			);
        if (guiSpecNode == null)
        {
            return "";
        }
        if (onlyFirstSpec)
        {
            return guiSpecNode.OuterXml;
        }
        specsRoot.AppendChild(guiSpecNode);

        // The first call may have rewritten the inputs through ref, so the text and names as
        // passed in are restored before the second call.
        valueFromEditor = valueFromEditorOrig;
        dtNamesTmp = dtNames;
        joinCond = "";
        guiSpecNode =
            GetConditonSpec_(
            st, rtId, ref valueFromEditor,
            ref useSysVarNow, ref dtNamesTmp, ref joinCond,
            true,
            true,
			"",
			replaceDtName , replaceFldNames
			);
        if (guiSpecNode == null)
        {
            return "";
        }
        specsRoot.AppendChild(guiSpecNode);
        return specsRoot.OuterXml;
    }

    /// <summary>
    /// Returns the outer XML of the not-null spec, or "" when building it failed.
    /// </summary>
    internal string GetNotNullConditonSpec_(CESTypeConnState st, string rtId, int rttId, ref string condition,
        string dtNames = "", string replaceDtName = "", string replaceFldNames = "")
    {
        string dtNamesTmp = dtNames;
        XmlElement guiSpecNode = GetNotNullConditonSpec_(st, rtId, rttId, ref condition, ref dtNamesTmp, replaceDtName, replaceFldNames);
        if (guiSpecNode == null)
        {
            return "";
        }
        return guiSpecNode.OuterXml;
    }

    /// <summary>
    /// 取得非空条件的执行规格，结果中附加临时表的 rn, cn 列
    /// </summary>
    internal XmlElement GetNotNullConditonSpec_(CESTypeConnState st, string rtId, int rttId, ref string condition,
        ref string dtNames, string replaceDtName = "", string replaceFldNames = "")
    {
        // Same error handling as GetConditonSpec_: errors go to SetErr and null is returned.
        try
        {
            this.RtId = rtId;
            Init(st, dtNames, "", replaceDtName, replaceFldNames);
            m_oExp.ThiscaseVarOn1RcId = true;
            string sSql = "";
            if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
            {
                condition = RulePubFunc.ReplaceNameInExpr(condition, replaceDtName, replaceFldNames);
                this.ChangDtNameWithNewOne_(ref dtNames, replaceDtName, false);
            }
            getNotNullConSql_(rttId, condition, ref sSql, replaceDtName, replaceFldNames);

            XmlElement guiSpec = null;
            guiSpec = getSpec_(sSql, false, 0, (XmlElement)null, false);
            guiSpec.SetAttribute("usedb", "0");

            // Makes sure the spec lists the Rtt of rttId, creating rtts and its t element when the
            // expression did not refer to that table, then appends rn and cn fields with id 0 so
            // those two columns are described beside any real fields.
            XmlElement rtRoot = (XmlElement)guiSpec.SelectSingleNode("rtts");
            if (rtRoot == null)
            {
                rtRoot = m_xmllUtil.CreateElement("rtts");
                guiSpec.AppendChild(rtRoot);
            }
            XmlElement rttEle = Pubfunc.getNode(rtRoot, string.Format("t[@id='{0}']", rttId));
            if (rttEle == null)
            {
                rttEle = m_xmllUtil.CreateElement("t");
                rttEle.SetAttribute("id", rttId.ToString());
                rttEle.SetAttribute("name", "");
                rtRoot.AppendChild(rttEle);
            }
            XmlElement rtfEle = null;
            rtfEle = m_xmllUtil.CreateElement("f");
            rtfEle.SetAttribute("id", "0");
            rtfEle.SetAttribute("name", "rn");
            rttEle.AppendChild(rtfEle);
            rtfEle = m_xmllUtil.CreateElement("f");
            rtfEle.SetAttribute("id", "0");
            rtfEle.SetAttribute("name", "cn");
            rttEle.AppendChild(rtfEle);
            return guiSpec;
        }
        catch (Exception er)
        {
            SetErr("Error in cRuleBase.GetNotNullConditonSpec_: " + er.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

}
