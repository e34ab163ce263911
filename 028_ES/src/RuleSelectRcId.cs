/*
 * Builds an XML "spec" element whose sql attribute holds a query for the record ids (aliased
 * ExcelServerRCID) of rows that match the rule's filter together with its join condition.
 * GetSpecXml first runs _PreCompile, which initialises the base rule for the connection state and
 * can rename table and field names. It then clears the shared expression state, and _getSql fills
 * a table-alias dictionary and a list of conditions that are joined with AND into one statement. A
 * condition that uses statistical functions is rejected, and any failure in GetSpecXml is recorded
 * with SetErr and gives an empty string.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using ClESRule;
using CLDBCommon;

public class cRuleSelectRcId : cRuleBase
{
	public Enum_esExpUseFor Usage;
    public string Dts = "";
	public string JoinCond = "";

	// A public sub new constructor
	public cRuleSelectRcId()
	{}

	protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
	{
		// When Dts is empty, the rule's RtId is passed to Init in its place; when Dts is set, an
		// empty string fills that slot.
		Init(st, Dts, string.IsNullOrEmpty(Dts)?RtId:"", replaceDtName, replaceFldNames);
		if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
		{
			this._ReplaceNameInContent(replaceDtName, replaceFldNames);
		}
	}

	protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
	{
		if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
		{
			return;
		}

		base._ReplaceNameInContent(replaceDtName, replaceFldNames);
		if (!string.IsNullOrEmpty(JoinCond))
		{
			// JoinCond belongs to this class, so it is renamed here in addition to the base
			// content.
			RulePubFunc.ReplaceNameInJoinCondXml(ref this.JoinCond, replaceDtName, replaceFldNames);
		}
		ChangDtNameWithNewOne_(ref Dts, replaceDtName);
    }

    internal string GetSpecXml(CESTypeConnState a_oCS, string replaceDtName = "", string replaceFldNames = "", bool bHasCaseVarCol = false)
	{
		try
		{
			_PreCompile(a_oCS, replaceDtName, replaceFldNames);
			// Runs after renaming and before parsing, so only expressions parsed in this call are
			// collected for getSpec_.
			ClearAllExpr_();

			string strSql = "";
            _getSql(ref strSql, bHasCaseVarCol);

            XmlElement oSpec = null;
            oSpec = this.m_xmllUtil.CreateElement("spec");
			oSpec.SetAttribute("usedb", "1");
			oSpec.SetAttribute("sql", strSql);

			getSpec_(ref oSpec, true);

			return oSpec.OuterXml;
		}
		catch (Exception ex)
		{
			this.SetErr("Error in cRuleFormState.GetSpec_: " + ex.Message);
			return "";
		}
	}

	private void _getSql(ref string a_strSql, bool bHasCaseVarCol = false)
	{
		Dictionary<string, string> dicTmp = new Dictionary<string, string>();
		List<string> lstTmp = new List<string>();

		// Here FormDataIn is set to 1 unconditionally, whereas the sync filter and update rules
		// switch it on bHasCaseVarCol.
		this.m_oExp.FormDataIn = 1;
		this.m_oExp.ThiscaseVarOn1RcId = bHasCaseVarCol;

		// The filter and the join condition are parsed as a single boolean expression.
		string filterCondStr = _CombineFilterAndJoin(FilterCond, JoinCond);

		string finalSql = "";
		bool isStat = false;
		_ParseExpression(ref this.m_oAllExpr, filterCondStr, ClESRule.ESRuleDataType.esBoolExpr, ref finalSql, ref isStat, "where");
		if (isStat)
		{
			// isStat reports whether the parsed condition used a statistical function, which this
			// query does not allow.
			throw new ESUserInputException("Error in cRuleSelectRcId._getSql: " + ResourceExternal.LoadResString(43603, "条件中不能使用统计函数"));
		}

        
        // compute condition sql
        if (!string.IsNullOrEmpty(finalSql))
        {
            lstTmp.Add("(" + finalSql + ")");
        }

        //  DAG main dt
        getSql_getFrom(ref dicTmp, true);

        //  DAG Joins
        getSql_getJoinRcId(ref lstTmp, dicTmp);

        //  DAG FormVar
        if (bHasCaseVarCol)
        {
            getSql_formVarInDB(ref dicTmp, ref lstTmp);
        }

        //  Add RCID
        bool hasRepCase = false;
        string rcIdName = "";
        string asTabName = "";

        // The first alias whose table is the rep-cases system table supplies the RcId column. If
        // none matches, asTabName is left holding the last key visited.
        foreach (string k in dicTmp.Keys)
        {
            asTabName = k;

            if (dicTmp[k] == cRuleBase.cst_SysTab_Repcases)
            {
                hasRepCase = true;
                rcIdName = k + ".RcId";

                break;
            }
        }

        //  Add another RepCase table
        if (!hasRepCase)
        {
            // Example: with dicTmp {"t1" -> "Orders"}, no rep-cases alias is found, so
            // t_sysVar_Case is added and "t_sysVar_Case.RcId = t1.ExcelServerRCID" links it. If
            // dicTmp was empty, no link condition is added.
            dicTmp.Add("t_sysVar_Case", cRuleBase.cst_SysTab_Repcases);
            rcIdName = "t_sysVar_Case.RcId";

            if (asTabName != "")
            {
                lstTmp.Add(rcIdName + " = " + asTabName + ".ExcelServerRCID");
            }
        }

        //  set sql
        finalSql = Set2String_(lstTmp, " and ");
        {
            string strTmp = getTabAlias_(enum_fromTableType.tbRepCase, 0, "");
            // The RcId system placeholder in the conditions is replaced by the RcId column of the
            // rep-case alias returned by getTabAlias_.
            finalSql = finalSql.Replace(cRuleBase.cst_SysVar_RcId, strTmp + ".RcId");
            a_strSql = "select " + rcIdName + " as ExcelServerRCID";
            a_strSql = a_strSql + " from " + Set2String_(dicTmp, ",", true, " as ");
            a_strSql = a_strSql + " where " + finalSql;
        }
    }
}
