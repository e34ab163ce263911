/*
 * Builds a rule that selects rows from source tables and inserts them into a destination table or,
 * for mail and user rules, only produces the select. It also produces XML specs, a colored text
 * description and an XML config node for the rule. GetSpec_ first runs _PreCompile, which loads
 * the table list through Init, then calls _SO_getSql twice (form data outside and inside the
 * database). _SO_getSql fills destination columns via _SO_procDestFlds and where/having parts via
 * _SO_procFilterCond, then adds from, join and group-by parts through base helpers. DtDest
 * supplies the destination table, using the fixed in-memory user table from MakeRuleUserTable for
 * user rules.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Windows.Forms;

public class cRuleInsDT : cRuleBase
{
    public bool AttForm = false;  // 生成的单据是否作为附件
    public bool AttPdf = false;  // 生成的附件是否转PDF保存
    public bool UpdWhenExists = false;  // 当满足一定条件时更新

    /// <summary>
    /// Comma-separated source table names; _PreCompile appends the destination table and, for
    /// message rules, the user table to a copy before Init, so this field keeps only what was
    /// configured.
    /// </summary>
    public string Dts = "";

    /// <summary>
    /// Parsed with getSql_ParseJoin_ and combined with FilterCond into one boolean condition in
    /// _SO_procFilterCond.
    /// </summary>
    public string JoinCond = "";

    public string AttRtfIds = "";  // AttRtfIds以逗号分隔的字符串
    public string AttNames = "";  // AttNames：一般形式没有自动重命名，没有扩展名和逗号分隔
    public string AttShowRtfIds = "";
    /// <summary>
    /// Comma-separated names; MakeDesc lists them only when AttForm is set.
    /// </summary>
    public string AttShowRtfNames = "";

    /// <summary>
    /// Compared against Enum_RuleMsgTarget values written as integer text, either as an exact match
    /// or as a list checked with Pubfunc.f_itemExists.
    /// </summary>
    public string MsgTarget = "";  // 站内消息类型
    /// <summary>
    /// Expected as "table.column"; the part before the first dot is used as the user table name, or
    /// the whole string if there is no dot.
    /// </summary>
    public string SysUserFld = "";

    /// <summary>
    /// Enumerated as CESType_URuleFill items, one per filled destination column; for message rules
    /// the first item's Expr also takes part in the join to the user table.
    /// </summary>
    cURule_SetManner m_setManner = new cURule_SetManner();  // 此属性返给界面使用
    public cURule_SetManner SetManner
    {
        get
        {
            return m_setManner;
        }
    }

    /// <summary>
    /// User rules get a newly built user table on every call; other rules require loaded DBTables
    /// and look the table up by DtIdDest, throwing ESProgException when no table is loaded.
    /// </summary>
    private ESDBTable DtDest()
    {
        if (RuleType == Enum_RuleType.eRuleUser)
        {
            return MakeRuleUserTable();
        }
        else
        {
            if (DBTables.Count == 0)
            {
                throw new ESProgException(string.Format("cRuleInsDT.DtDest: no object for destinate table [{0}]", DtNameDest));
            }
            return DBTables.ItemById(DtIdDest);
        }
    }
    /// <summary>
    /// Both empty means nothing to replace. Otherwise the base content, the fill settings, Dts and
    /// DtNameDest are renamed in that order, and MakeDesc runs last so the stored description shows
    /// the new names.
    /// </summary>
    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        // 可以指定替换什么表，也可以指定替换期间是否依赖于字段名称；b两个都缺省，则存储原样
        if (string.IsNullOrEmpty(replaceDtName) && string.IsNullOrEmpty(replaceFldNames))
        {
            return;
        }

        base._ReplaceNameInContent(replaceDtName, replaceFldNames);

        m_setManner.updateExpr(replaceDtName, replaceFldNames);
        ChangDtNameWithNewOne_(ref Dts, replaceDtName);
        ChangDtNameWithNewOne_(ref DtNameDest, replaceDtName);
        MakeDesc();
    }
    protected override void _PreCompile(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        // Working copy so the configured Dts is not altered by the extra tables added below.
        string lastDts = Dts;
        if (RuleType != Enum_RuleType.eRuleUser)
        {
            Pubfunc.f_appItemToList(DtNameDest, ref lastDts, ",");
        }
        if (RuleType == Enum_RuleType.eRuleMessage)
        {
            string sysUserTabName;
            // Message rules also read the user table, so its name is added to the list Init loads.
            sysUserTabName = SysUserFld.Split('.')[0];
            Pubfunc.f_appItemToList(sysUserTabName, ref lastDts, ",");
        }
        Init(st, lastDts, "", replaceDtName, replaceFldNames);

        // Names are replaced only when a replacement was requested.
        if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
        {
            _ReplaceNameInContent(replaceDtName, replaceFldNames);
        }
    }

    /// <summary>
    /// Returns a specs element holding two spec children, usedb 0 and usedb 1, each with the
    /// generated SQL as an attribute when non-empty, plus a cond child when ExecCond is set. Any
    /// exception is recorded with SetErr and an empty string is returned.
    /// </summary>
    internal string GetSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        try
        {
            _PreCompile(st, replaceDtName, replaceFldNames);

            XmlElement xSpecs = m_xmllUtil.CreateElement("specs");
            string sql = "";
            XmlElement xSpec = null;
            //
            xSpec = m_xmllUtil.CreateElement("spec");
            xSpecs.AppendChild(xSpec);
            xSpec.SetAttribute("usedb", "0");
            _SO_getSql(out sql, false);
            if (!string.IsNullOrEmpty(sql))
            {
                xSpec.SetAttribute("sql", sql);
            }
            getSpec_(ref xSpec, false, null, Enum_esExpUseFor.esExpUseForUnknow, false);
            //
            xSpec = m_xmllUtil.CreateElement("spec");
            xSpecs.AppendChild(xSpec);
            xSpec.SetAttribute("usedb", "1");
            // Same build with form data read from the database, which makes _SO_getSql add the
            // form-variable tables and conditions.
            _SO_getSql(out sql, true);
            if (!string.IsNullOrEmpty(sql))
            {
                xSpec.SetAttribute("sql", sql);
            }
            getSpec_(ref xSpec, true, null, Enum_esExpUseFor.esExpUseForUnknow, false);
            //
            if (!string.IsNullOrEmpty(ExecCond))
            {
                XmlNode xCond = xSpecs.AppendChild(m_xmllUtil.CreateElement("cond"));
                xCond.InnerXml = GetExecCondSpec_(st, replaceDtName, replaceFldNames);
            }
            return xSpecs.OuterXml;
        }
        catch (Exception x)
        {
            SetErr("Error in cRuleInsDT.GetSpec_: " + x.Message, CESEnum_ErrType.Customed);
            return "";
        }
    }  // GetSpec_
    //
    // 生成单条SQL表达式
    private void _SO_getSql(out string sql, bool bFormDataInDB = false)
    {
        // 字段名Dictionary
        Dictionary<string, string> hashDest = new Dictionary<string, string>();
        // 表名Dictionary
        Dictionary<string, string> hashFrom = new Dictionary<string, string>();
        List<string> aryCond = new List<string>();
        List<string> aryCondInHaving = new List<string>();
        //
        List<string> aryGrp = new List<string>();

        // Each SQL build starts from cleared expression state, because the two builds in GetSpec_
        // share it.
        ClearAllExpr_();
        m_oExp.FormDataIn = bFormDataInDB ? 1 : 0;
        // 其他中间变量根据相应方法定义
        // 目标字段
        _SO_procDestFlds(ref hashDest);
        // Filter conditions must be parsed before the from list is built, since the later helpers
        // add to the same table and condition collections.
        _SO_procFilterCond(ref aryCond, ref aryCondInHaving);
        getSql_procSysVar_case(ref hashFrom, ref aryCond);
        getSql_getFrom(ref hashFrom, true, null);
        getSql_getJoinRcId(ref aryCond, hashFrom);
        // 处理Group By等
        bool bHasGrp = false;
        getSql_getGroupBy(ref bHasGrp, ref aryGrp, null, bFormDataInDB);
        string sUsrTbl;
        // Message rules select UserId and UserLogin from the user table, so with grouping both
        // columns must be in the group by or the select would not be grouped correctly.
        if (bHasGrp && RuleType == Enum_RuleType.eRuleMessage)
        {
            sUsrTbl = SysUserFld.Split('.')[0];
            if (!aryGrp.Contains(sUsrTbl + ".UserId"))
            {
                aryGrp.Add(sUsrTbl + ".UserId");
            }
            if (!aryGrp.Contains(sUsrTbl + ".UserLogin"))
            {
                aryGrp.Add(sUsrTbl + ".UserLogin");
            }
        }
        // 处理取表单中数据插入的addin字段
        if (bFormDataInDB)
        {
            getSql_formVarInDB(ref hashFrom, ref aryCond);
        }
        //
        ESDBTable dtDest = DtDest();
        string sqlexec = "";
        //
        sql = "select ";
        sql += Set2String_(hashDest, ",", true, " as ", false);
        if (hashFrom.Count > 0)
            sql = sql + " from " + Set2String_(hashFrom, ",", true, " as ", false);
        if (aryCond.Count > 0)
            sql = sql + " where " + Set2String_(aryCond, " and ");
        if (bHasGrp)
        {
            if (aryGrp.Count > 0)
                sql = sql + " group by " + Set2String_(aryGrp, ",");
            if (aryCondInHaving.Count > 0)
                sql = sql + " having " + Set2String_(aryCondInHaving, " and ");
        }
        // Without grouping the query is wrapped to drop duplicate rows, e.g. "select x from T"
        // becomes "select distinct * from (select x from T) as a".
        if (!bHasGrp)
        {
            sql = string.Format("select distinct * from ({0}) as a", sql);
        }
        //
        if (RuleType == Enum_RuleType.eRuleMail || RuleType == Enum_RuleType.eRuleUser)
        {
            sqlexec = sql;
        }
        else if (RuleType == Enum_RuleType.eRuleMessage)
        {
            // 插入站内消息
            sqlexec = string.Format("insert into {0}({1}) select * from ({2}) b", dtDest.RefName(true), HashKey2String(hashDest, ","), sql);
            // The Target column is selected with the text "0 as Target", and the string replace
            // depends on that text. If MsgTarget is exactly the passer value, one insert with
            // Target 1 is produced. If the list holds both the messenger and the passer values,
            // two statements joined by ";" are produced, first with Target 0 and then with Target
            // 1. Otherwise the single insert keeps Target 0.
            if (MsgTarget == ((int)Enum_RuleMsgTarget.rmtOpRcPasser).ToString())
            {
                sqlexec = sqlexec.Replace("0 as Target", "1 as Target");
            }
            else
            {
                if (Pubfunc.f_itemExists(((int)Enum_RuleMsgTarget.rmtOpRcMsger).ToString(), MsgTarget))
                {
                    if (Pubfunc.f_itemExists(((int)Enum_RuleMsgTarget.rmtOpRcPasser).ToString(), MsgTarget))
                    {
                        sqlexec = sqlexec + ";" + sqlexec.Replace("0 as Target", "1 as Target");
                    }
                }
            }
        }
        else
        {
            // Other rule types insert straight from the select, without a derived table.
            sqlexec = string.Format("insert into {0}({1}) {2}", dtDest.RefName(true), HashKey2String(hashDest, ","), sql);
        }
        sql = sqlexec;
    }
    //
    private void _SO_procDestFlds(ref Dictionary<string, string> hash)
    {
        XmlElement xFld = null;
        string sqlSpec = "";
        bool bHasGrp = false;
        XmlElement xspc = null;
        ESDBTable dtDest = DtDest();
        foreach (CESType_URuleFill it in SetManner)
        {
            // 获取单个字段设定sql
            _ParseExpression(ref m_oAllExpr, it.Expr, (ClESRule.ESRuleDataType)it.BaseType, ref sqlSpec, ref bHasGrp, ref xspc);
            xFld = m_xmllUtil.CreateElement("fld");
            xFld.SetAttribute("finalSql", sqlSpec);
            // 填充expSpec
            xFld.AppendChild(xspc);
            // 获取expfunc和参数
            Add2AllExpr_(xFld, "select");
            // 添加到哈希
            hash.Add(dtDest.Fields.Item(it.FldName).RealName, sqlSpec);
        }
        // 计算附加属性
        switch (RuleType)
        {
            case Enum_RuleType.eRuleMail:
                hash.Add(cst_SysFld_AppId, cst_SysVar_AppId);
                hash.Add("CreTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, DBMSType2));
                hash.Add("EmType", ((int)CESEnum_mailType.emDm).ToString());
                hash.Add("RcId", cst_SysVar_RcId);
                break;
            case Enum_RuleType.eRuleSms:
                hash.Add(cst_SysFld_AppId, cst_SysVar_AppId);
                hash.Add("CreTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, DBMSType2));
                hash.Add("SmType", ((int)CESEnum_SmType.smDm).ToString());
                hash.Add("Pri", "3");
                hash.Add("RelaId", cst_SysVar_RcId);
                break;
            case Enum_RuleType.eRuleMessage:
                hash.Add(cst_SysFld_AppId, cst_SysVar_AppId);
                hash.Add("CreTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, DBMSType2));
                //
                string sSysUserTabName = SysUserFld.Split('.')[0];
                hash.Add("UserId", sSysUserTabName + ".UserId");
                hash.Add("UserLogin", sSysUserTabName + ".UserLogin");
                hash.Add("SourceType", "1");
                // The rule id is quoted so it is stored as a string literal.
                hash.Add("SourceId", string.Format("'{0}'", RuleId));
                hash.Add("State", "0");
                // Placeholder value; _SO_getSql may rewrite it to 1 depending on MsgTarget.
                hash.Add("Target", "0");
                hash.Add("SendTime", SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, DBMSType2));
                hash.Add("FromDisp", "'system'");
                break;
        }
    }
    //
    private void _SO_procFilterCond(ref List<string> aryCond, ref List<string> aryHave)
    {
        if (RuleType == Enum_RuleType.eRuleMessage
            || !string.IsNullOrEmpty(FilterCond)
            || !string.IsNullOrEmpty(JoinCond))
        {
            string cond = "";
            if (!string.IsNullOrEmpty(FilterCond))
            {
                cond = "(" + FilterCond + ")";
            }
            if (!string.IsNullOrEmpty(JoinCond))
            {
                if (!string.IsNullOrEmpty(cond))
                {
                    cond = cond + " " + GetErrMsg(6306) + " ";
                }
                cond += getSql_ParseJoin_(JoinCond);
            }
            if (RuleType == Enum_RuleType.eRuleMessage)
            {
                if (!string.IsNullOrEmpty(cond))
                {
                    cond = cond + " " + GetErrMsg(6306) + " ";
                }
                // Message rules need at least one fill item here, because the first item's
                // expression is compared with the user field.
                cond += string.Format("{0}={1}", SetManner.Item(0).Expr, SysUserFld);
            }
            if (!string.IsNullOrEmpty(cond))
            {
                string whSql = "", haveSql = "";
                _ParseExpression(ref m_oAllExpr, cond, ClESRule.ESRuleDataType.esDataTypeBool, ref whSql, ref haveSql, "where");
                if (!string.IsNullOrEmpty(whSql))
                {
                    aryCond.Add(whSql);
                }
                if (!string.IsNullOrEmpty(haveSql))
                {
                    aryHave.Add(haveSql);
                }
            }
        }
    }
    //
    public void MakeDesc()
    {
        try
        {
            const string cst_par2 = ">";
            string sCrt = Environment.NewLine;
            //
            string desc = _makeDesc_uruleTrigger();
            // Dts
            string sDt = "<" + GetErrMsg(6319);
            if (!string.IsNullOrEmpty(Dts))
            {
                sDt = sDt + "," + Dts;
            }
            sDt = sDt + cst_par2;
            //
            string sJoin = _makeDesc_join(JoinCond);
            // where
            string sCond = _makeDesc_where();
            //
            desc += sCrt + _makeDesc_getDataFrom(sDt, !string.IsNullOrEmpty(sJoin) || !string.IsNullOrEmpty(sCond));
            if (!string.IsNullOrEmpty(sJoin))
            {
                desc += sCrt + sJoin;
            }
            if (!string.IsNullOrEmpty(sCond))
            {
                desc += sCrt + sCond;
            }
            //
            string sFillIn = "";
            // sFillIn is filled by reference for the blue node added below.
            desc = desc + sCrt + _makeDesc_fillInto(DtNameDest, ref sFillIn);
            //
            string sFldSide = GetErrMsg(35815) + sCrt + SetManner.Desc;
            desc = desc + sCrt + sFldSide;
            //
            string sExecCond = _makeDesc_ExecCond(ExecCond, ref desc);
            //
            if (RuleType == Enum_RuleType.eRuleMail)
            {
                string sAttach = GetErrMsg(35624);
                if (string.IsNullOrEmpty(AttRtfIds) && !AttForm)
                {
                    sAttach = sAttach + sCrt + cstSpace + GetErrMsg(35625);
                }
                else
                {
                    if (!string.IsNullOrEmpty(AttRtfIds))
                    {
                        // Lists each comma-separated name from AttNames on its own indented line.
                        string[] aRtf = AttNames.Split(',');
                        for (int i = 0; i < aRtf.Length; i++)
                        {
                            sAttach = sAttach + sCrt + cstSpace + aRtf[i];
                        }
                    }
                    if (AttForm)
                    {
                        sAttach = sAttach + sCrt + cstSpace + GetErrMsg(35626);
                        if (!string.IsNullOrEmpty(AttShowRtfNames))
                        {
                            sAttach = sAttach + sCrt + cstSpace + GetErrMsg(35627);
                            string[] aShowRtf = AttShowRtfNames.Split(',');
                            for (int i = 0; i < aShowRtf.Length; i++)
                            {
                                sAttach = sAttach + sCrt + cstSpace + aShowRtf[i];
                            }
                        }
                    }
                }
                //
                desc = desc + sCrt + sAttach;
            }
            //
            XmlElement xdesc = m_xmllUtil.CreateElement("desc");
            xdesc.SetAttribute("txt", desc);
            if (!string.IsNullOrEmpty(sDt))
            {
                // Colors are RGB: red for tables, olive for join, green for conditions, blue for
                // the fill target and fields.
                _makeDesc_newRGBNode(ref xdesc, sDt, 255, 0, 0);
            }
            if (!string.IsNullOrEmpty(sJoin))
            {
                _makeDesc_newRGBNode(ref xdesc, sJoin, 192, 192, 0);
            }
            if (!string.IsNullOrEmpty(sCond))
            {
                _makeDesc_newRGBNode(ref xdesc, sCond, 0, 128, 0);
            }
            if (!string.IsNullOrEmpty(sFillIn))
            {
                _makeDesc_newRGBNode(ref xdesc, sFillIn, 0, 0, 255);
            }
            if (!string.IsNullOrEmpty(sFldSide))
            {
                _makeDesc_newRGBNode(ref xdesc, sFldSide, 0, 0, 255);
            }
            if (!string.IsNullOrEmpty(sExecCond))
            {
                _makeDesc_newRGBNode(ref xdesc, sExecCond, 0, 128, 0);
            }
            //
            RuleDesc = xdesc.OuterXml;
        }
        catch (Exception x)
        {
            SetErr("Error in cRuleInsDt.MakeDesc: " + x.Message, CESEnum_ErrType.Customed);
            RuleDesc = "";
        }
    }
    //
    internal XmlElement _SO(XmlDocument doc)
    {
        XmlElement xRule = doc.CreateElement("Rule");
        xRule.SetAttribute("RuleName", RuleName);
        xRule.SetAttribute("RuleType", ((int)RuleType).ToString());
        xRule.SetAttribute("FilterCond", FilterCond);
        xRule.SetAttribute("Op", Op);
        xRule.SetAttribute("AppOrder", AppOrder.ToString());
        xRule.SetAttribute("DBType", ((int)DbType).ToString());

        xRule.SetAttribute("DtNameDest", DtNameDest);
        xRule.SetAttribute("DTs", Dts);
        xRule.SetAttribute("JoinCond", JoinCond);
        xRule.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
        xRule.SetAttribute("DistinctFromSelf", DistinctFromSelf ? "1" : "0");

        xRule.SetAttribute("AttForm", AttForm ? "1" : "0");
        xRule.SetAttribute("AttPdf", AttPdf ? "1" : "0");
        xRule.SetAttribute("AttRtfNames", AttNames);
        xRule.SetAttribute("AttShowRtfNames", AttShowRtfNames);

        xRule.SetAttribute("AppHide", AppHide ? "1" : "0");
        xRule.SetAttribute("AppMenu", AppMenu ? "1" : "0");
        xRule.SetAttribute("AppVBA", AppVBA ? "1" : "0");
        xRule.SetAttribute("MsgTarget", MsgTarget);
        xRule.SetAttribute("RuleRemark", RuleRemark);
        xRule.SetAttribute("UpdWhenExists", UpdWhenExists ? "1" : "0");
        xRule.SetAttribute("ExecCond", ExecCond);
        //
        xRule.AppendChild(m_setManner.SaveAsConfigNode(doc));

        return xRule;
    }
    //
    public ESDBTable MakeRuleUserTable()
    {
        ESDBTable UserTab = new ESDBTable();
        UserTab.Name = ResourceExternal.LoadResString("35870", "用户表");
        UserTab.Fields.Add(1, ResourceExternal.LoadResString("35871", "姓名"), "UserName", CESEnum_BaseType.esBaseTypeString, true, true);
        UserTab.Fields.Add(2, ResourceExternal.LoadResString("35872", "显示名"), "DispName", CESEnum_BaseType.esBaseTypeString, false, false);
        UserTab.Fields.Add(3, ResourceExternal.LoadResString("35873", "部门全称"), "DeptFullName", CESEnum_BaseType.esBaseTypeString, false, false);
        UserTab.Fields.Add(4, ResourceExternal.LoadResString("35874", "登录名"), "UserLogin", CESEnum_BaseType.esBaseTypeString, true, true);
        UserTab.Fields.Add(5, ResourceExternal.LoadResString("35875", "微信号"), "WxAccount", CESEnum_BaseType.esBaseTypeString, false, false);
        UserTab.Fields.Add(6, ResourceExternal.LoadResString("35876", "手机号"), "MobilePhone", CESEnum_BaseType.esBaseTypeString, false, true);
        UserTab.Fields.Add(7, ResourceExternal.LoadResString("35877", "电子邮件"), "Email", CESEnum_BaseType.esBaseTypeString, false, true);
        UserTab.Fields.Add(8, ResourceExternal.LoadResString("35878", "企业微信账号"), "WxUserId", CESEnum_BaseType.esBaseTypeString, false, true);
        UserTab.Fields.Add(9, ResourceExternal.LoadResString("35879", "钉钉UserID"), "DingUserId", CESEnum_BaseType.esBaseTypeString, false, true);
        UserTab.Fields.Add(10, ResourceExternal.LoadResString("35885", "飞书UserID"), "FsUserId", CESEnum_BaseType.esBaseTypeString, false, true);
        UserTab.Fields.Add(11, ResourceExternal.LoadResString("35883", "用户状态"), "AccState", CESEnum_BaseType.esBaseTypeNum, false, false);
        return UserTab;
    }
}
/// <summary>
/// A list of these rules with no members of its own.
/// </summary>
public class cRuleInsDTs : BOList<cRuleInsDT>
{
}
