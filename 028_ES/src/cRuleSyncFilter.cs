/*
 * Produces a "specs" element with two "spec" children, each holding a count(1) query over rows
 * matching the rule's filter. The first uses usedb="0" and reads form data natively. The second
 * uses usedb="1", reads it from the dataset and adds form variables from the database. _PreCompile
 * initialises the base rule with Dts and RtId and optionally renames names. Each _getSql call
 * clears the expression tree and rebuilds its alias dictionary and condition lists, putting
 * non-statistic filter parts in WHERE and statistic parts in HAVING. Failures are recorded with
 * SetErr and return an empty string.
 */
using System;
using System.Xml;
using System.Collections.Generic;

using ClESRule;
using CLDBCommon;

public class cRuleSyncFilter : cRuleBase
{
    public string Dts = "";

	// A public sub new constructor
    public cRuleSyncFilter()
    {
        // Every sync filter starts with the base UseIsNull option switched on.
        this.UseIsNull = true;
    }

	protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
	{
		// Unlike the record-id rule, RtId is passed to Init even when Dts is set.
		Init(st, Dts, RtId, replaceDtName, replaceFldNames);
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
        ChangDtNameWithNewOne_(ref Dts, replaceDtName);
    }

    internal string GetSpecXml(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
	{
		try
		{
			// Renaming is applied only when a replacement table or field name is given.
			this._PreCompile(st, replaceDtName, replaceFldNames);

			XmlElement specsNode = m_xmllUtil.CreateElement("specs");
			string strSql = "";

			XmlElement specNode = null;
			specNode = m_xmllUtil.CreateElement("spec");
			specsNode.AppendChild(specNode);
			specNode.SetAttribute("usedb", "0");
            // strSql is shared by both passes, and each _getSql call assigns it anew before its
            // sql attribute is set.
            this._getSql(ref strSql);

            if (!string.IsNullOrEmpty(strSql))
            {
                specNode.SetAttribute("sql", strSql);
            }
			this.getSpec_(ref specNode, false);

			specNode = m_xmllUtil.CreateElement("spec");
			specsNode.AppendChild(specNode);
			specNode.SetAttribute("usedb", "1");
            // The second pass turns on dataset reading and form variables in the database.
            this._getSql(ref strSql, true);

            if (!string.IsNullOrEmpty(strSql))
            {
                specNode.SetAttribute("sql", strSql);
            }
			this.getSpec_(ref specNode, true);

			return specsNode.OuterXml;
		}
		catch (Exception ex)
		{
			this.SetErr("Error in cRuleSyncFilter.GetSpec_: " + ex.Message);
			return "";
		}
    }

    private void _getSql(ref string strSql, bool bHasCaseVarCol = false)
    {
        Dictionary<string, string> dicTableAlias = new Dictionary<string, string>();
        List<string> lstJoinCond = new List<string>();
        List<string> lstJoinHaving = new List<string>();

        // Cleared at the start of each pass, so the second pass does not keep expressions from the
        // first.
        ClearAllExpr_();
        m_oExp.FormDataIn = bHasCaseVarCol ? 1 : 0;  // inDataset : inNative
        getSql_procWhere_(ref lstJoinCond, ref lstJoinHaving);

        getSql_procSysVar_case(ref dicTableAlias, ref lstJoinCond);
        getSql_getFrom(ref dicTableAlias, true);

        getSql_getJoinRcId(ref lstJoinCond, dicTableAlias);

        if (bHasCaseVarCol)
        {
            getSql_formVarInDB(ref dicTableAlias, ref lstJoinCond);
        }

        // compute count sql
        strSql = "select count(1)";
        if (dicTableAlias.Count > 0)
        {
            strSql = strSql + " from " + Set2String_(dicTableAlias, ",", true, " as ");
        }

        if (lstJoinCond.Count > 0)
        {
            strSql = strSql + " where " + Set2String_(lstJoinCond, " and ");
        }

        if (lstJoinHaving.Count > 0)
        {
            strSql = strSql + " having " + Set2String_(lstJoinHaving, " and ");
        }
    }

    private void getSql_procWhere_(ref List<string> oSqls, ref List<string> oGroupFilter)
    {
        string filterCond = this.FilterCond;
        if (string.IsNullOrEmpty(filterCond))
        {
            return;
        }

        string sqlUnstat = "";
        string sqlStat = "";
        // This overload returns the non-statistic part and the statistic part of the filter as two
        // separate SQL strings.
        _ParseExpression(ref this.m_oAllExpr, filterCond, ClESRule.ESRuleDataType.esBoolExpr, ref sqlUnstat, ref sqlStat, "where");

        if (!string.IsNullOrEmpty(sqlUnstat))
        {
            oSqls.Add(sqlUnstat);
        }

        if (!string.IsNullOrEmpty(sqlStat))
        {
            oGroupFilter.Add(sqlStat);
        }
    }
}
