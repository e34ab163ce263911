/*
 * Turns an update rule into XML specs that set fields of one destination table from expressions.
 * GetSpecXml pre-compiles against the tables related to DtNameDest, then runs _getSql twice,
 * native (usedb="0") and dataset (usedb="1"). Each run yields an UPDATE for ordinary fields, a
 * SELECT for picture and link fields, and, when ReSave is set, a SELECT of record ids. The specs
 * also carry a lock statement, a statement clearing the changed flag, and the execution condition
 * when one exists.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml;

using ClESRule;
using CLDBCommon;

public class cRuleUpd : cRuleBase
{
	/// <summary>
	/// Holds the field settings, each naming a destination field, its expression and the SQL
	/// computed for it.
	/// </summary>
	private cURule_SetManner m_oSetManner = new cURule_SetManner();
	public cURule_SetManner SetManner
    {
        get
        {
            return this.m_oSetManner;
        }
    }

	private ESDBTable _tabEntity()
	{
        // Returns null when no tables are loaded; otherwise the table is looked up by DtIdDest.
        if (DBTables.Count == 0) return null;
        return DBTables.ItemById(this.DtIdDest);
	}

	// A public sub new constructor
	public cRuleUpd()
	{
        this.RuleType = Enum_RuleType.eRuleUpd;
	}

	protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
	{
		if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
		{
			return;
		}

		base._ReplaceNameInContent(replaceDtName, replaceFldNames);
		// Setting expressions and the destination name are renamed too, and MakeDesc then rebuilds
		// the description so it shows the new names.
		SetManner.updateExpr(replaceDtName, replaceFldNames);
		ChangDtNameWithNewOne_(ref DtNameDest, replaceDtName);

        this.MakeDesc();
	}

	protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
	{
        ESDBTableRepo tbl = new ESDBTableRepo();
        tbl.Connect(st);
        // The tables related to DtNameDest become the table list for Init, and the RtId slot is
        // left empty.
        string relaDtNames = tbl.GetRelaDtNames("", this.DtNameDest);

		Init(st, relaDtNames, "", replaceDtName, replaceFldNames);
		if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
		{
			this._ReplaceNameInContent(replaceDtName, replaceFldNames);
		}
    }

    internal string GetSpecXml(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
	{
		try
		{
			this._PreCompile(st, replaceDtName, replaceFldNames);

			XmlElement specsNode = m_xmllUtil.CreateElement("specs");
			string strSql = "";
			string strSqlForSelect = "";
			string strSqlRereadRcId = "";
			XmlElement oAllExpr = null;

            XmlElement specNode = null;
            specNode = m_xmllUtil.CreateElement("spec");
            specsNode.AppendChild(specNode);
            specNode.SetAttribute("usedb", "0");
            // oAllExpr receives a clone of the expression tree made inside _getSql, and that clone
            // is handed to getSpec_.
            this._getSql(ref strSql, ref strSqlForSelect, ref strSqlRereadRcId, ref oAllExpr);
			if (!string.IsNullOrEmpty(strSql))
			{
				specNode.SetAttribute("sql", strSql);
			}
			if (!string.IsNullOrEmpty(strSqlForSelect))
			{
				specNode.SetAttribute("sqlForSelect", strSqlForSelect);
			}
			if (!string.IsNullOrEmpty(strSqlRereadRcId))
			{
				specNode.SetAttribute("sqlResave", strSqlRereadRcId);
			}
			getSpec_(ref specNode, false, oAllExpr);

			specNode = m_xmllUtil.CreateElement("spec");
			specsNode.AppendChild(specNode);
			specNode.SetAttribute("usedb", "1");
            this._getSql(ref strSql, ref strSqlForSelect, ref strSqlRereadRcId, ref oAllExpr, true);
			if (!string.IsNullOrEmpty(strSql))
			{
				specNode.SetAttribute("sql", strSql);
			}
			if (!string.IsNullOrEmpty(strSqlForSelect))
			{
				specNode.SetAttribute("sqlForSelect", strSqlForSelect);
			}
			if (!string.IsNullOrEmpty(strSqlRereadRcId))
			{
				specNode.SetAttribute("sqlResave", strSqlRereadRcId);
			}
			getSpec_(ref specNode, true, oAllExpr);

			string strTo = "";
			ESDBTable tbl = this._tabEntity();
			strTo = tbl.RefName(true);
			string strSqlClear = "";

			if (st.dbmsType != CLDBCommon.DBMSTypes.dbmsUnknow)
			{
                // Placeholders filled below are {0} the rep-cases table, {1} the destination
                // table, {2} the changed flag field, {3} the RtId system variable and {4} the RcId
                // field. The statement sets the four InServer columns to 2 on rep-case rows of
                // this RtId whose destination record is flagged as changed. The two forms differ
                // only in where the _Rep alias is declared.
                strSqlClear = "update {0} _Rep set lockInServer=2,setNStateInServer=2,lockDeleteInServer=2,HidInServer=2";
                // commitByDataWriter=1 is added unless NotTriggerWi is set.
                if (!NotTriggerWi)
                {
                    strSqlClear += ",commitByDataWriter=1";
                }
                strSqlClear += " from {1} t";
			}
			else
			{
                strSqlClear = "update _Rep set lockInServer=2,setNStateInServer=2,lockDeleteInServer=2,HidInServer=2";
                if (!NotTriggerWi)
                {
                    strSqlClear += ",commitByDataWriter=1";
                }
                strSqlClear += " from {0} _Rep,{1} t";
			}

            strSqlClear += " where t.{2}=1 and _Rep.RtId={3} and t.{4}=_Rep.RcId";
			strSqlClear = string.Format(strSqlClear, cRuleBase.cst_SysTab_Repcases, strTo, _sysFldName(CESEnum_SysFld.sysChanged), cRuleBase.cst_SysVar_RtId,
				_sysFldName(CESEnum_SysFld.sysRcId));
			specsNode.SetAttribute("sqlForLock", strSqlClear);

			// Resets the changed flag from 1 to 0 across the whole destination table.
			strSqlClear = "update " + strTo + " set " + _sysFldName(CESEnum_SysFld.sysChanged);
			strSqlClear += "=0 where " + _sysFldName(CESEnum_SysFld.sysChanged) + "=1";
			specsNode.SetAttribute("sqlClearChg", strSqlClear);

			if (!string.IsNullOrEmpty(ExecCond))
			{
				XmlNode condNode = specsNode.AppendChild(this.m_xmllUtil.CreateElement("cond"));
				condNode.InnerXml = this.GetExecCondSpec_(st, replaceDtName, replaceFldNames);
			}

			return specsNode.OuterXml;
		}
		catch (Exception ex)
		{
			SetErr("Error in cRuleUpd.GetSpec_: " + ex.Message);
			return "";
		}
    }

    private void _getSql(ref string strSql, ref string strSqlForSelect, ref string strSqlRereadRcId, ref XmlElement oExprAll, bool bHasCaseVarCol = false)
    {
        Dictionary<string, string> dicTableAlias = new Dictionary<string, string>();
        List<string> lstSqlJoinCond = new List<string>();

        // 1 reads form data from the dataset, 0 reads it natively.
        this.m_oExp.FormDataIn = (bHasCaseVarCol ? 1 : 0);   //  inDataset : inNative
        ClearAllExpr_();

        // Settings are parsed before the filter, and both add to the shared expression tree.
        this._LoadSetValExprAll();
        this._LoadFilterCondExpr(ref lstSqlJoinCond);

        // m_oAllExpr is reset to this clone at the end, so tree changes made by the steps in
        // between do not persist.
        oExprAll = (XmlElement)this.m_oAllExpr.CloneNode(true);

        // DAG tables
        this._addTab2Dict(ref dicTableAlias, true);

        getSql_procSysVar_case(ref dicTableAlias, ref lstSqlJoinCond);

        getSql_getJoinRcId(ref lstSqlJoinCond, dicTableAlias);

        if (bHasCaseVarCol)
        {
            getSql_formVarInDB(ref dicTableAlias, ref lstSqlJoinCond);
        }

        this._procNewValToSqlExpr(dicTableAlias, lstSqlJoinCond, bHasCaseVarCol);

        ESDBTable oTab = this._tabEntity();
        string strTabName = _AddSquareBrackets(oTab.Name);
        string strSqlSet = "";
        string strSqlRcIderCellTypes = "";
        foreach (CESType_URuleFill setM in this.SetManner)
        {
            // Picture and link settings are kept out of SET and go into a select list instead.
            // Example: table [T], RealFldName Photo, FldIdDest 7, FinalSql x gives "[T].Photo as
            // F7,x as Photo".
            if (setM.BaseType == CESEnum_BaseType.esBaseTypePic || setM.BaseType == CESEnum_BaseType.esBaseTypeLink)
            {
                if (!string.IsNullOrEmpty(strSqlRcIderCellTypes)) strSqlRcIderCellTypes += ",";
                strSqlRcIderCellTypes += string.Format("{0}.{1} as F{2}", strTabName, setM.RealFldName, setM.FldIdDest);

                strSqlRcIderCellTypes += string.Format(",{0} as {1}", setM.FinalSql, setM.RealFldName);

                continue;
            }

            if (!string.IsNullOrEmpty(strSqlSet)) strSqlSet += ",";

            // Other settings become "RealFldName=FinalSql" pairs joined by commas.
            strSqlSet = strSqlSet + setM.RealFldName + "=" + setM.FinalSql;
        }

        string _from = "";
        if (dicTableAlias.Count > 0)
        {
            // The table-alias separator is " as " only when DbType is unknown; otherwise it is a
            // single space.
            _from = " from " + Set2String_(dicTableAlias, ",", true, DbType == DBMSTypes.dbmsUnknow ? " as " : " ");
        }

        string _where = "";
        if (lstSqlJoinCond.Count > 0)
        {
            _where = " where " + Set2String_(lstSqlJoinCond, " and ");
        }

        // The destination is removed after _from is built, so _from_without_top_tab lists only the
        // other tables.
        if (dicTableAlias.ContainsKey(strTabName))
        {
            dicTableAlias.Remove(strTabName);
        }

        string _from_without_top_tab = Set2String_(dicTableAlias, ",", true, " as ");

        if (!string.IsNullOrEmpty(strSqlSet))
        {
            // For a destination in a linked server, the target comes from RefName_UpdDS_DM and the
            // destination-name prefix is stripped from the WHERE clause. No changed flag is set in
            // that case.
            if (DBMSType2 == DBMSTypes.dbmsLinkServer && oTab.InLinkServer)
            {
                strSql = string.Format("update {0} set {1} {2} {3}", 
                    oTab.RefName_UpdDS_DM(), 
                    strSqlSet, 
                    _from_without_top_tab=="" ? "" : " from "+ _from_without_top_tab, 
                    _where.Replace(SqlHelper.AddSquareBrackets(oTab.Name, DBMSType2) + ".", "")
                    );
            }
            else
            {
                strSql = "update " + strTabName + " set " + strSqlSet;

                // Setting the changed flag marks updated rows for the lock and clear statements.
                // It is skipped for linked-server tables.
                if (!oTab.InLinkServer)
                {
                    strSql = strSql + "," + _sysFldName(CESEnum_SysFld.sysChanged) + "=1";
                }
                // 根据标识符决定使用 from 还是 join

                if (DBMSType2 == DBMSTypes.dbmsMSSC || DBMSType2 == DBMSTypes.dbmsMSSQL2016)
                {
                    strSql = strSql + (_from_without_top_tab == "" ? "" : " from " + _from_without_top_tab) + _where;
                }
                else
                {
                    strSql = strSql + _from + _where;
                }
            }
        }

        if (!string.IsNullOrEmpty(strSqlRcIderCellTypes))
        {
            // RtId, RcId, Rn and Cn columns are appended so each selected row can be located.
            strSqlRcIderCellTypes = strSqlRcIderCellTypes + string.Format(",{0}.{1}", strTabName, _sysFldName(CESEnum_SysFld.sysRtId));
            strSqlRcIderCellTypes = strSqlRcIderCellTypes + string.Format(",{0}.{1}", strTabName, _sysFldName(CESEnum_SysFld.sysRcId));
            strSqlRcIderCellTypes = strSqlRcIderCellTypes + string.Format(",{0}.{1}", strTabName, _sysFldName(CESEnum_SysFld.sysRn));
            strSqlRcIderCellTypes = strSqlRcIderCellTypes + string.Format(",{0}.{1}", strTabName, _sysFldName(CESEnum_SysFld.sysCn));
            strSqlForSelect = "select " + strSqlRcIderCellTypes;

            strSqlForSelect = strSqlForSelect + _from + _where;
        }

        if (ReSave)
        {
            // With ReSave, this selects the RcId of every destination row matched by the same FROM
            // and WHERE.
            strSqlRereadRcId = "select ";
            strSqlRereadRcId = strSqlRereadRcId + string.Format("{0}.{1}", strTabName, _sysFldName(CESEnum_SysFld.sysRcId));

            strSqlRereadRcId = strSqlRereadRcId + _from + _where;
        }

        this.m_oAllExpr = oExprAll;
    }

    private void _LoadFilterCondExpr(ref List<string> a_arrSqlGroupFilterOut, string a_strFilterCond = "")
	{
		// An explicit a_strFilterCond overrides the rule's FilterCond; an empty result means there
		// is no filter to load.
		string filterCond = string.IsNullOrEmpty(a_strFilterCond) ? this.FilterCond : a_strFilterCond;
		if (string.IsNullOrEmpty(filterCond))
		{
			return;
		}

		string strSqlParse = "";
		ESDBTable oTab = this._tabEntity();
		bool bUseIsNullOff = false;
		// For a linked-server destination whose FDS type is unknown or Access, UseIsNull is
		// switched off during parsing. It is restored afterwards only if it had been on.
		if (DBMSType2 == DBMSTypes.dbmsLinkServer && oTab.InLinkServer)
		{
			if (oTab.FdsDbmsType == DBMSTypes.dbmsUnknow || oTab.FdsDbmsType == DBMSTypes.dbmsAccess)
			{
				if (this.m_oExp.UseIsNull)
				{
					this.m_oExp.UseIsNull = false;
					bUseIsNullOff = true;
				}
			}
		}

		bool bIsStat = false;
		this._ParseExpression(ref this.m_oAllExpr, filterCond, ClESRule.ESRuleDataType.esBoolExpr, ref strSqlParse, ref bIsStat, "where");
		if (bUseIsNullOff)
		{
			this.m_oExp.UseIsNull = true;
		}

		if (bIsStat)
		{
			// A filter on an update rule may not use statistical functions.
			throw new ESUserInputException(35857, new string[] { this.FilterCond });
		}

		// Throws only when parsing reported an error and produced nothing.
		if (string.IsNullOrEmpty(strSqlParse) && !string.IsNullOrEmpty(this.m_oExp.ErrDescription))
		{
			throw new ESProgException(35858, new string[] { "RuleUpd._getSql_parseWhere: " + this.m_oExp.ErrDescription });
		}

		if (!string.IsNullOrEmpty(strSqlParse))	// 可能仅包含如：value=field的词，被简化致此处解析出的strSqlParse为空
		{
			a_arrSqlGroupFilterOut.Add("(" + strSqlParse + ")");
		}
	}

	/// <summary>
	/// process setting value without RcId
	/// </summary>
	/// <param name="a_dicExternTabsIn"></param>
	/// <param name="a_arrSqlJoinCond"></param>
	/// <param name="bHasCaseVarCol"></param>
	private void _procNewValToSqlExpr(Dictionary<string, string> a_dicExternTabsIn, List<string> a_arrSqlJoinCond, bool bHasCaseVarCol = false)
	{
		// strOldVal lists every alias except the destination as a FROM list. Example: {"a" ->
		// "Orders", "[Items]" -> "[Items]"} gives "Orders as a,[Items]".
		string strTabName = _AddSquareBrackets(this._tabEntity().Name);
		string strOldVal = "";
		foreach (string key in a_dicExternTabsIn.Keys)
		{
			if (key == strTabName)
			{
				continue;
			}

			if (!string.IsNullOrEmpty(strOldVal)) strOldVal += ",";
			strOldVal += a_dicExternTabsIn[key];
			if (a_dicExternTabsIn[key] != key)
			{
				strOldVal = strOldVal + " as " + key;
			}
		}

		// All join conditions, joined with AND, become the subquery's WHERE.
		string strOldVal2Where = Set2String_(a_arrSqlJoinCond, " and ");
		CESType_URuleFill setM = null;
		for (int i = 0; i < this.SetManner.Count; i++)
		{
			setM = this.SetManner.Item(i);
			// Only non-picture, non-link settings that reference aggregates are wrapped in
			// subqueries.
			if (setM.BaseType != CESEnum_BaseType.esBaseTypePic && setM.BaseType != CESEnum_BaseType.esBaseTypeLink && setM.IsRefAgg)
			{
				this._procOneNewValToSqlExpr(ref setM, strOldVal, strOldVal2Where, bHasCaseVarCol);
			}
		}
	}

	private void _procOneNewValToSqlExpr(ref CESType_URuleFill setM, string strOldVal, string strOldVal2Where, bool bHasCaseVarCol = false)
	{
		// These guards repeat the caller's check, so the method does nothing for other settings.
		if (setM.BaseType == CESEnum_BaseType.esBaseTypePic || setM.BaseType == CESEnum_BaseType.esBaseTypeLink)	// not deal pic or link
		{
			return;
		}

		if (!setM.IsRefAgg)
		{
			return;
		}

		// A fresh root collects this setting's expression so getSql_getGroupBy can derive GROUP BY
		// columns from it.
		XmlElement strValExprOld = this.m_xmllUtil.CreateElement("root");
		Add2AllExpr_(setM.ExprNode, "select", ref strValExprOld);
		bool bReadDBVal = false;
		List<string> arrSqlGroupBy = new List<string> ();
		getSql_getGroupBy(ref bReadDBVal, ref arrSqlGroupBy, strValExprOld, bHasCaseVarCol, _AddSquareBrackets(this.DtNameDest));

		string strTmp = "select " + setM.FinalSql;
		if (!string.IsNullOrEmpty(strOldVal))
		{
			strTmp = strTmp + " from " + strOldVal;
		}

		if (!string.IsNullOrEmpty(strOldVal2Where))
		{
			strTmp = strTmp + " where " + strOldVal2Where;
		}

		if (arrSqlGroupBy.Count > 0)
		{
			strTmp = strTmp + " group by " + Set2String_(arrSqlGroupBy, ",");
		}

		// Example: FinalSql "sum(a.Qty)", strOldVal "Orders as a" and where "c" give "(select
		// sum(a.Qty) from Orders as a where c)", with any GROUP BY appended before the closing
		// bracket.
		setM.FinalSql = "(" + strTmp + ")";
	}

	/// <summary>
	/// ---------------------------------------
	/// 也有计算语法树到 select 的含义，与主函数中不总是计算setM.finalSql有别
	/// </summary>
	private void _LoadSetValExprAll()
	{
		string oneVal = "";
		ESDBTable oTab = this._tabEntity();
		if (oTab == null)
		{
			// A user input exception is thrown when the destination table is not among the loaded
			// tables.
			throw new ESUserInputException("No table named " + this.DtNameDest + " in the tables of " + this.RuleName);
		}

		XmlElement strValExpr = null;
		XmlElement strValExpr_repaired = null;
		bool übKnownVar = false;
		foreach (CESType_URuleFill setM in this.SetManner)
		{
			übKnownVar = false;
			// The flag returned by parsing is stored as IsRefAgg, and it later decides whether the
			// setting is wrapped in a subquery.
			this._ParseExpression(ref m_oAllExpr, setM.Expr, (ClESRule.ESRuleDataType)setM.BaseType, ref oneVal, ref übKnownVar, ref strValExpr, "");

			setM.FinalSql = oneVal;
			setM.IsRefAgg = übKnownVar;
			setM.RealFldName = oTab.Fields.Item(setM.FldName).RealName;

			// The parsed expression is wrapped in a "fld" element carrying finalSql. That element
			// is kept in ExprNode for the subquery step and added to the shared tree under
			// "select".
			strValExpr_repaired = this.m_xmllUtil.CreateElement("fld");
			strValExpr_repaired.SetAttribute("finalSql", oneVal);
			strValExpr_repaired.AppendChild(strValExpr);
			setM.ExprNode = strValExpr_repaired;

			Add2AllExpr_(strValExpr_repaired, "select");
		}
	}

    private void _addTab2Dict(ref Dictionary<string, string> dicAdded, bool bMustHave = false, bool deleteExp = false)
    {
        // The dictionary is filled from getSql_getFrom only when it is empty.
        if (dicAdded.Count == 0)
        {
            getSql_getFrom(ref dicAdded, true);
        }

        if (!bMustHave && !deleteExp)
        {
            return;
        }
        ESDBTable oTab = this._tabEntity();
        string strTabName = _AddSquareBrackets(oTab.Name);
        string val = oTab.RefName(true);
        // bMustHave adds the destination under its bracketed name with RefName(true) as the value;
        // deleteExp removes it, so setting both flags adds and then removes it.
        if (bMustHave && !dicAdded.ContainsKey(strTabName)) dicAdded.Add(strTabName, val);
        if (deleteExp && dicAdded.ContainsKey(strTabName)) dicAdded.Remove(strTabName);
    }

    
	/// <summary>
	/// Builds the description text from the trigger prefix, message 35807 with the destination
	/// name, the optional filter, the settings and the execution condition. It stores this as a
	/// "desc" element with coloured ranges: the table name red, the filter and execution condition
	/// green, and the settings blue.
	/// </summary>
	public void MakeDesc()
	{
		string strSpace = cstSpace;
		string strCRLF = System.Environment.NewLine;

		string pre = this._makeDesc_uruleTrigger();
		string afterOrLeft = this.DtNameDest;

		string strWhere = "";
		if (!string.IsNullOrEmpty(this.FilterCond))
		{
			strWhere = "<" + this.GetErrMsg(35808);   // Filter condition
			strWhere = strWhere + strCRLF + strSpace + this.FilterCond;
			strWhere += ">";
		}

		string sErrMsg = this.GetErrMsg(35807, afterOrLeft);
		pre = pre + sErrMsg;

		if (!string.IsNullOrEmpty(this.FilterCond))
		{
            sErrMsg = this.GetErrMsg(35805);   // with condition:
			pre = pre + sErrMsg;
			pre = pre + strCRLF + strWhere;
		}

        sErrMsg = this.GetErrMsg(35806);   // setting:
		sErrMsg = sErrMsg + strCRLF + this.SetManner.Desc;
		pre = pre + strCRLF + sErrMsg;

		string callCond = _makeDesc_ExecCond(this.ExecCond, ref pre);

		XmlElement rangeNodes = this.m_xmllUtil.CreateElement("desc");
		rangeNodes.SetAttribute("txt", pre);

		afterOrLeft = "[" + afterOrLeft + "]";
		_makeDesc_newRGBNode(ref rangeNodes, afterOrLeft, 255, 0, 0);

		if (!string.IsNullOrEmpty(strWhere))
		{
            _makeDesc_newRGBNode(ref rangeNodes, strWhere, 0, 128, 0);
		}

        _makeDesc_newRGBNode(ref rangeNodes, sErrMsg, 0, 0, 255);

		if (!string.IsNullOrEmpty(callCond))
		{
            _makeDesc_newRGBNode(ref rangeNodes, callCond, 0, 128, 0);
        }

		this.RuleDesc = rangeNodes.OuterXml;
	}

	internal XmlElement getXmlBySelf(XmlDocument doc)
	{
		// Serialises the rule's properties as attributes, writing booleans as "1" or "0" and enums
		// as integers, and appends the settings as a child node.
		XmlElement oNode = doc.CreateElement("Rule");
		oNode.SetAttribute("RuleName", RuleName);
		oNode.SetAttribute("RuleType", ((int)RuleType).ToString());
		oNode.SetAttribute("FilterCond", FilterCond);
		oNode.SetAttribute("ExecCond", ExecCond);
		oNode.SetAttribute("Op", Op);
		oNode.SetAttribute("AppOrder", AppOrder.ToString());
		oNode.SetAttribute("AppHide", AppHide?"1":"0");
		oNode.SetAttribute("AppMenu", AppMenu?"1":"0");
		oNode.SetAttribute("AppVBA", AppVBA?"1":"0");
        oNode.SetAttribute("UseIsNull", this.UseIsNull ? "1" : "0");
        oNode.SetAttribute("DBType", ((int)DbType).ToString());
		oNode.SetAttribute("DtNameDest", DtNameDest);
		oNode.SetAttribute("UpdTmpCase", UpdTmpCase ? "1" : "0");
        oNode.SetAttribute("UpdWfHisData", UpdWfHisData ? "1" : "0");
        oNode.SetAttribute("NotTriggerWi", this.NotTriggerWi ? "1" : "0");
        oNode.SetAttribute("RuleRemark", this.RuleRemark);
        oNode.SetAttribute("ReSave", this.ReSave ? "1" : "0");

		oNode.AppendChild(this.SetManner.SaveAsConfigNode(doc));

		return oNode;
	}
}
