/*
 * Stores and compiles rules that delete records of a destination table type. cRuleDelCaseRepo maps
 * a cRuleDelCase onto the common rule tables plus a one-to-one ES_RuleDelCase row that holds the
 * destination type. It wraps add, update and delete in transactions that also write a
 * user-operation log entry, and before each save the rule rebuilds its RuleSpec through GenSpec_.
 * cRuleDelDetail, a separate rule class, loads its related tables in _PreCompile and then runs
 * _GenOneSpec twice, without and with form-data mode. Each run produces delete, backup, picture,
 * link and resave SQL, which MakeRowForRuleSpec_ packs into a specs XML string. __getRuleX
 * rebuilds a rule from XML attributes and saves it, and GetNodeRet writes a rule's attributes back
 * out as XML.
 */
using com.alvorio.elasticsearch.core;
using System;
using System.Xml;
using System.Data;
using System.Collections.Generic;

using CLDBCommon;
using ClESRule;
using ClESNfs;

public class cRuleDelCaseRepo : cRuleBaseRepo
{
    public cRuleDelCaseRepo():base() { }

    /// <summary>
    /// Attaches the ES_RuleDelCase sub table, read through the ES_v_RuleDelCase view and related
    /// one-to-one with the main rule row, so each rule carries a single destination row keyed by
    /// RuleId.
    /// </summary>
    protected override void Init_()
    {
        // Base setup runs first so the common rule table is defined before the sub table and its
        // key link are attached to it.
        base.Init_();

        AddSubTable("ES_RuleDelCase", "ES_v_RuleDelCase", "", "", true,
            BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);

        AddFldInSub("ES_RuleDelCase", "RuleId", ESDataTypes.esString, "", "", 20, true, CESEnum_SysId.none); 
        AddFldInSub("ES_RuleDelCase", "RtIdDest", ESDataTypes.esString, "", "", 20, false, CESEnum_SysId.none);
        // RtNameDest is only read: _SetBO never writes it, and _GetBO copies it from the loaded
        // row.
        AddFldInSub("ES_RuleDelCase", "RtNameDest", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_RuleDelCase", "UpdTime", ESDataTypes.esDate, "", "", 0, false, CESEnum_SysId.none);

        // Links the sub table's RuleId to the main RuleId, with cascade as the delete action, so
        // removing a rule carries its destination row with it.
        AddFk("ES_RuleDelCase", "RuleId", "RuleId",
           BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    protected override void GetBO_()
    {
        base.GetBO_();
    }

    /// <summary>
    /// Turns record idxRec of the loaded tables into a cRuleDelCase. Common columns come from
    /// _GetBO0, and the destination fields come from the sub row with the same RuleId, found by
    /// scanning rather than by index, so this also works after GetList has loaded many rules. If no
    /// sub row matches, RtIdDest and RtNameDest keep their defaults.
    /// </summary>
    private cRuleDelCase _GetBO(int idxRec = 0)
    {
        cRuleDelCase rClsU = new cRuleDelCase();
        // Marks the object as loaded, which makes __getRuleX send it to Update instead of Add.
        rClsU.ExistsInDB = true;

        // _GetBO0 takes the base type by ref, so the object is passed through a base-typed
        // variable.
        cRuleBase rCls = rClsU as cRuleBase;

        _GetBO0(ref rCls, idxRec, false);

        BOTable oTblSub;
        oTblSub = SubTable("ES_RuleDelCase");
        for (int i = 0; i < oTblSub.RecordNum; i++)
        {
            if (oTblSub.GetFldValue<string>("RuleId", i, false) != rClsU.RuleId)
                continue;
            rClsU.RtIdDest = oTblSub.GetFldValue<string>("RtIdDest", i, false);
            rClsU.RtNameDest = oTblSub.GetFldValue<string>("RtNameDest", i, false);
            break;
        }

        return rClsU;
    }

    protected override void SetBO_()
    {
        base.SetBO_();
    }

    /// <summary>
    /// Writes one rule into record 0 of the repo's tables, ready for Add or Update. ClearValues
    /// runs first so that values left by an earlier load or save are not written with it.
    /// </summary>
    private void _SetBO(cRuleDelCase rClsU)
    {
        ClearValues();

        _SetBO0(rClsU);

        int idxRec = 0;
        BOTable oTblSub = SubTable("ES_RuleDelCase");
        oTblSub.SetFldValue("RuleId", rClsU.RuleId, rClsU.OldId, idxRec, null,
            Enum_FldValueState.normal, true, false);
        oTblSub.SetFldValue("RtIdDest", rClsU.RtIdDest, idxRec, false, null,
            Enum_FldValueState.normal, true, false, true);
    }

    /// <summary>
    /// Inserts a new rule. The spec is generated and checked before any table is filled or any
    /// transaction is opened, so a rule whose spec fails is rejected with its ErrInfo copied to the
    /// repo and nothing written. When dba is given, the repo joins that accessor's transaction.
    /// After a commit the object is refreshed from the database, and any exception becomes a custom
    /// error and a false result.
    /// </summary>
    public bool Add(ref cRuleDelCase x, IDBAccessor dba = null)
    {
        bool bTrans = false;
        bool bRet;

        try
        {
            if (dba != null)
                JoinTrans(dba); ;

            x.ErrInfo.Reset();

            cRuleBase rCls = x as cRuleBase;
            PrepareSave_(ref rCls);
            x.RuleSpec = x.GenSpec_(m_oConnState);
            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            _SetBO(x);

            // bTrans records whether this call opened the transaction, and EndTrans in finally
            // receives it on every exit path, including the early false returns and exceptions.
            BeginTrans(ref bTrans);

            if (!Add(false, "", true))
                return false;

            // The log entry is written only after a successful insert and before the commit;
            // GetErrMsg fills message 35820 with the rule name.
            LogAction(35819, GetErrMsg(35820, new string[] { x.RuleName }),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "",
                "", false, "");

            bRet = CommitTrans(ref bTrans);
            if (bRet)
                x.RefreshByDB_();
            return bRet;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleDelCase.Add: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Returns null both when no rule has this id and when the read fails.
    /// </summary>
    public cRuleDelCase GetOne(string id)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RuleId", id, "=", null, false);
        if (!GetOne(false, "", "", true, false))
            return null;

        return _GetBO(0);
    }
    /// <summary>
    /// Both filters apply together, so a rule name is looked up only within table type rtId.
    /// </summary>
    public cRuleDelCase GetOne(string name, string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RuleName", name, "=", null, false);
        MainTable.SetFilter("RtId", rtId, "=", null, false);
        if (!GetOne(false, "", "", true, false))
            return null;

        return _GetBO(0);
    }

    /// <summary>
    /// Deletes by RuleId inside a transaction of its own and logs the id, since the rule's name is
    /// not loaded here. Unlike Add and Update, it takes no outer accessor to join.
    /// </summary>
    public bool Delete(string ruleId)
    {
        bool bTrans = false;
        bool bRet;

        try
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("RuleId", ruleId, "=", null, false);

            BeginTrans(ref bTrans);

            if (!Delete(true, false, true))
                return false;

            LogAction(35821, GetErrMsg(35822, new string[] { ruleId }),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "",
                "", false, "");

            bRet = CommitTrans(ref bTrans);

            return bRet;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleDelCase.Delete: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Same flow as Add, except that GenSpec_ also receives replaceDtName and replaceFldNames, so a
    /// rename of a table or of fields is applied while the spec is rebuilt before the stored rows
    /// are updated.
    /// </summary>
    public bool Update(ref cRuleDelCase x, IDBAccessor dba = null,
        string replaceDtName = "", string replaceFldNames = "")
    {
        bool bTrans = false;
        bool bRet;

        try
        {
            if (dba != null)
                JoinTrans(dba); ;

            x.ErrInfo.Reset();

            cRuleBase rCls = x as cRuleBase;
            PrepareSave_(ref rCls);
            x.RuleSpec = x.GenSpec_(m_oConnState, replaceDtName, replaceFldNames);
            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            _SetBO(x);

            BeginTrans(ref bTrans);

            if (!Update(false, "", false, ""))
                return false;

            LogAction(35823, GetErrMsg(35824, new string[] { x.RuleName }), CESEnum_AppNo.ExcelClient,
                CESEnum_LogType.UserOperation, "", "", "", false, "");

            bRet = CommitTrans(ref bTrans);
            if (bRet)
                x.RefreshByDB_();
            return bRet;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleDelCase.Update: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    //刷新生成表达式 replaceDtName: 要被替换的数据表  replaceFldNames：要被替换的字段
    internal bool RefreshSpec_(string ruleIds, string replaceDtName = "", string replaceFldNames = "")
    {
        // An empty id list means there is nothing to refresh and counts as success.
        if (string.IsNullOrEmpty(ruleIds))
            return true;
        try
        {
            ClearValuesAndFilter();

            // Example: "12,15" gives ids ["12","15"]. The first id sets an "in" filter and the
            // loop adds "15" to it, giving RuleId in (12,15). Split does not trim, so "12, 15"
            // would pass " 15".
            string[] ids = ruleIds.Split(',');

            MainTable.SetFilter("RuleId", ids[0], "in", null, false);
            for (int i = 1; i < ids.Length; i++)
                MainTable.AddValue2Filter("RuleId", ids[i]);

            // Only rows with RuleType 7 are refreshed; other ids in the list are left out.
            MainTable.SetFilter("RuleType", 7, "=", null, false);
            if (!GetList(true, false, "", false, "", "", false, false))
                return false;

            cRuleDelCase oDelRule = null;
            // All matching rules are read into this list before any update, because Update calls
            // _SetBO, whose ClearValues would wipe the loaded records that _GetBO(i) still has to
            // read.
            List<cRuleDelCase> arrRuleDel = new List<cRuleDelCase>();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                oDelRule = _GetBO(i);
                arrRuleDel.Add(oDelRule);
            }

            // The first failed Update stops the loop and returns false. No transaction is opened
            // around the loop, so rules already processed are not undone here.
            for (int i = 0; i < arrRuleDel.Count; i++)
            {
                oDelRule = arrRuleDel[i];
                if (!Update(ref oDelRule, null, replaceDtName, replaceFldNames))
                    return false;
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleDelCase.RefreshSpec_: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Returns null rather than an empty collection on failure, with the message stored through
    /// SetErr.
    /// </summary>
    public cRuleDelCases GetList(string ruleIds, bool containDisabled = false)
    {
        try
        {
            ClearValuesAndFilter();


            // SetFilterIn splits ruleIds on commas itself, whereas RefreshSpec_ splits them by
            // hand.
            MainTable.SetFilterIn("RuleId", ruleIds, false, ',');
            if (!containDisabled)
                MainTable.SetFilter("Op", 9.ToString(), "not like", null, false);

            if (!GetList(true, false, "", false, "", "", false, false))
                return null;

            cRuleDelCases rRet = new cRuleDelCases();
            for (int i = 0; i < MainTable.RecordNum; i++)
                rRet.Add(_GetBO(i));

            return rRet;
        }
        catch (Exception e)
        {
            SetErr(e.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    /// <summary>
    /// Builds a cRuleDelCase for table type dt from XML attributes and saves it. With a ruleId, the
    /// stored rule is loaded and overwritten, and it keeps its stored RtId instead of dt. Null is
    /// returned when that rule is missing or the save fails. Missing attributes fall back to "" or
    /// 0, and integer flags become true for any nonzero value; for example, AppHide="2" gives true.
    /// </summary>
    internal cRuleBase __getRuleX(XmlElement xml, string dt, string ruleId = "")
    {
        cRuleDelCase rClsU = new cRuleDelCase();
        rClsU.RtId = dt;
        if (!string.IsNullOrEmpty(ruleId))
        {
            rClsU = GetOne(ruleId);
            if (rClsU == null)
                return null;
        }

        rClsU.RuleName = Pubfunc.getNodeAttr(xml, "RuleName", "");
        rClsU.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(xml, "RuleType", 0);
        rClsU.FilterCond = Pubfunc.getNodeAttr(xml, "FilterCond", "");
        rClsU.Op = Pubfunc.getNodeAttr(xml, "Op", "");
        rClsU.AppOrder = Pubfunc.getNodeAttr(xml, "AppOrder", 0);
        rClsU.DbType = (DBMSTypes)Pubfunc.getNodeAttr(xml, "DBType", 0);
        rClsU.AppHide = Pubfunc.getNodeAttr(xml, "AppHide", 0) != 0 ;
        rClsU.AppMenu = Pubfunc.getNodeAttr(xml, "AppMenu", 0) != 0 ;
        rClsU.AppVBA = Pubfunc.getNodeAttr(xml, "AppVBA", 0) != 0 ;
        rClsU.UseIsNull = Pubfunc.getNodeAttr(xml, "UseIsNull", 0) != 0 ;
        rClsU.RuleRemark = Pubfunc.getNodeAttr(xml, "RuleRemark", "");
        rClsU.ExecCond = Pubfunc.getNodeAttr(xml, "ExecCond", "");
        rClsU.RtNameDest = Pubfunc.getNodeAttr(xml, "RtNameDest", "");
        // The XML names the destination type, which is turned into an id through cTmpRepo on this
        // repo's own accessor.
        cTmpRepo oTmpRepo = new cTmpRepo();
        oTmpRepo.Connect(m_oDba);
        rClsU.RtIdDest = oTmpRepo.GetRtIdByName(rClsU.RtNameDest);

        rClsU.MakeDesc();

        bool bRet = false;
        // Only rules loaded through GetOne have ExistsInDB set by _GetBO, so those are updated.
        if (rClsU.ExistsInDB)
            bRet = Update(ref rClsU);
        else
            bRet = Add(ref rClsU);

        if (!bRet)
            return null;
        return rClsU;
    }
}


/// <summary>
/// Rule that deletes rows of the destination table DtNameDest whose type is RtIdDest and that match
/// FilterCond, compiled into SQL for both the application and the database mode.
/// </summary>
public class cRuleDelDetail : cRuleBase
{
    public string RtNameDest = "";     //目标表类型名称
    /// <summary>
    /// Holds the connection state given to the latest _PreCompile.
    /// </summary>
    CESTypeConnState m_oStDt = default(CESTypeConnState);

    public cRuleDelDetail() :base() 
    {
        RuleType = Enum_RuleType.eRuleDelDetail;
    }
    /// <summary>
    /// Throws when no tables are loaded, as happens before _PreCompile has run; otherwise looks the
    /// destination up by DtIdDest.
    /// </summary>
    private ESDBTable _DtDest()
    {
        if (DBTables.Count == 0)
            throw new ESProgException(
                string.Format("cRuleDelDetail.DtDest: no object for destinate table [{0}]", DtNameDest));
        return DBTables.ItemById(DtIdDest);
    }

    /// <summary>
    /// Does nothing when both replacement values are empty. After the base replacement, DtNameDest
    /// is renamed too, and MakeDesc runs last so the description shows the new name.
    /// </summary>
    protected override void _ReplaceNameInContent(string replaceDtName = "", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(replaceDtName) &&
            string.IsNullOrEmpty(replaceFldNames))
            return;

        base._ReplaceNameInContent(replaceDtName, replaceFldNames);

        ChangDtNameWithNewOne_(ref DtNameDest, replaceDtName, false);

        MakeDesc();
    }

    /// <summary>
    /// Loads the destination table and the tables related to it for RtIdDest into this rule through
    /// Init, which _DtDest and expression parsing depend on, then applies renames only when one is
    /// given.
    /// </summary>
    protected override void _PreCompile(CESTypeConnState st,
        string replaceDtName = "", string replaceFldNames = "")
    {
        //找到DtNameDeset用到的所有表
        ESDBTableRepo oRepoDt = new ESDBTableRepo();
        oRepoDt.Connect(st, "", "");
        string arr = oRepoDt.GetRelaDtNames(RtIdDest, DtNameDest);
        Init(st, arr, "", replaceDtName, replaceFldNames);
        m_oStDt = st;
        if (!string.IsNullOrEmpty(replaceDtName) ||
            !string.IsNullOrEmpty(replaceFldNames))
            _ReplaceNameInContent(replaceDtName, replaceFldNames);
    }

    /// <summary>
    /// Returns the spec as XML: a specs root with two spec children, one with usedb="0" built
    /// without form-data mode and one with usedb="1" built with it. Each child holds only the
    /// non-empty SQL attributes plus whatever getSpec_ adds, and a cond child is appended when
    /// ExecCond is set. For example, a destination with no picture or link fields gives spec
    /// elements without sqlForPic and sqlForLink. Any error yields "" with the message stored.
    /// </summary>
    internal string MakeRowForRuleSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        try
        {
            _PreCompile(st, replaceDtName, replaceFldNames);
            XmlElement root = m_xmllUtil.CreateElement("specs");

            string sql, sqlPic, sqlLink, backsql, sqlResave;
            XmlElement nodeSpec = null;

            nodeSpec = m_xmllUtil.CreateElement("spec");
            root.AppendChild(nodeSpec);  //应用库
            nodeSpec.SetAttribute("usedb", "0");
            // _GenOneSpec clears the rule's expressions on entry, so the two passes share no
            // parsed state.
            _GenOneSpec(out sql, out sqlPic, out sqlLink, out backsql, out sqlResave, false);
            if (!string.IsNullOrEmpty(sql))
                nodeSpec.SetAttribute("sql", sql);
            if (!string.IsNullOrEmpty(sqlPic))
                nodeSpec.SetAttribute("sqlForPic", sqlPic);
            if (!string.IsNullOrEmpty(sqlLink))
                nodeSpec.SetAttribute("sqlForLink", sqlLink);
            if (!string.IsNullOrEmpty(backsql))
                nodeSpec.SetAttribute("baksql", backsql);
            if (!string.IsNullOrEmpty(sqlResave))
                nodeSpec.SetAttribute("sqlResave", sqlResave);
            getSpec_(ref nodeSpec);

            nodeSpec = m_xmllUtil.CreateElement("spec");
            root.AppendChild(nodeSpec);  //数据库
            nodeSpec.SetAttribute("usedb", "1");
            _GenOneSpec(out sql, out sqlPic, out sqlLink, out backsql, out sqlResave, true);
            if (!string.IsNullOrEmpty(sql))
                nodeSpec.SetAttribute("sql", sql);
            if (!string.IsNullOrEmpty(sqlPic))
                nodeSpec.SetAttribute("sqlForPic", sqlPic);
            if (!string.IsNullOrEmpty(sqlLink))
                nodeSpec.SetAttribute("sqlForLink", sqlLink);
            if (!string.IsNullOrEmpty(backsql))
                nodeSpec.SetAttribute("baksql", backsql);
            if (!string.IsNullOrEmpty(sqlResave))
                nodeSpec.SetAttribute("sqlResave", sqlResave);
            getSpec_(ref nodeSpec, true);

            if (!string.IsNullOrEmpty(ExecCond))
            {
                XmlNode nodeCond = root.AppendChild(m_xmllUtil.CreateElement("cond"));
                nodeCond.InnerXml = GetExecCondSpec_(st, replaceDtName, replaceFldNames);
            }

            return root.OuterXml;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleInsDetail.GetSpec_: " + e.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
    }

    /// <summary>
    /// Builds the five SQL strings for one mode; any that do not apply stay "". Tables and
    /// conditions gathered from the filter, system variables, joins and, in form-data mode, form
    /// variables collect in arrHKFldList and condList. sDt then lists every table and sDt2 every
    /// table except the destination.
    /// </summary>
    private void _GenOneSpec(out string sql, out string sqlPic, out string sqlLink, out string backsql,
        out string sqlResave, bool bFormDataMode = false)
    {
        Dictionary<string, string> arrHKFldList = new Dictionary<string, string>();
        List<string> condList = new List<string>();

        sql = "";
        sqlPic = "";
        sqlLink = "";
        backsql = "";
        sqlResave = "";

        ClearAllExpr_();
        m_oExp.FormDataIn = bFormDataMode ? 1 : 0;

        __getDelCond(out condList);

        getSql_procSysVar_case(ref arrHKFldList, ref condList);
        getSql_getFrom(ref arrHKFldList);

        ESDBTable dtDest = _DtDest();

        string dtDestId = _AddSquareBrackets(dtDest.Name);
        // The destination joins the table set before the join conditions are collected, so that
        // step sees it.
        if (!arrHKFldList.ContainsKey(dtDestId))
            arrHKFldList.Add(dtDestId, dtDestId);
        getSql_getJoinRcId(ref condList, arrHKFldList);

        if (bFormDataMode)
            getSql_formVarInDB(ref arrHKFldList, ref condList); ;

        string dtDestBak = _AddSquareBrackets(dtDest.NameBak());

        string sDt = Set2String_(arrHKFldList, ",", true, " as ", false);  //删除时不需要别名
        if (arrHKFldList.ContainsKey(dtDestId))
            arrHKFldList.Remove(dtDestId);
        string sDt2 = Set2String_(arrHKFldList, ",", true, " as ", false);  //删除时不需要别名

        // Limits the delete to rows of the destination type, e.g. for table [A] and RtIdDest R5
        // the condition is [A].<RtId field> = 'R5', followed by " and " and the other conditions.
        string sCond = string.Format("{0}.{1} = '{2}'", dtDestId, _sysFldName(CESEnum_SysFld.sysRtId), RtIdDest);
        //如果有共同字段，将相应条件写上
        if (condList.Count > 0)
            sCond = sCond + " and " + Set2String_(condList, " and ");

        // Outside MSSQL2000, the delete names only the destination and reaches other tables
        // through an EXISTS subquery tied to it by sCond, e.g. "delete from [A] where exists
        // (select * from [B] where ...)". With no other table it is a plain delete. MSSQL2000 uses
        // the "delete [A] from tables" join form over sDt.
        if (DBMSType2 != DBMSTypes.esMSSQL2000)
        {
            if (sDt2 != "") //必须要delete
                sql = string.Format("delete from {0} where exists (select * from {1} where {2})",
                                dtDestId, sDt2, sCond);
            else
                sql = string.Format("delete from {0} where {1}", dtDestId, sCond);
        }
        else
        {
            sql = string.Format("delete {0} from {1} where {2}", dtDestId, sDt, sCond);
        }

        //备份表
        Dictionary<string, string> arrFldList = new Dictionary<string, string>();
        string sPic = "", sLink = "";

        // Virtual fields are skipped. Each picture field adds "dest.field=a.PicNo" to sPic and
        // each link field adds "dest.field=a.LinkNo" to sLink, joined with " or ".
        foreach (ESDBField fld in dtDest.Fields)
        {
            if (fld.IsVirtual)
                continue;
            arrFldList.Add(fld.RealName, dtDestId + "." + fld.RealName);
            switch (fld.BaseType)
            {
                case CESEnum_BaseType.esBaseTypePic:
                    Pubfunc.f_appItemToList(string.Format("{0}.{1}=a.PicNo", dtDestId, fld.RealName),
                        ref sPic, " or ", false);
                    break;
                case CESEnum_BaseType.esBaseTypeLink:
                    Pubfunc.f_appItemToList(string.Format("{0}.{1}=a.LinkNo", dtDestId, fld.RealName),
                        ref sLink, " or ", false);
                    break;
            }
        }

        if (!string.IsNullOrEmpty(sPic))
        {
            // Deletes picture rows whose RcId belongs to a row matched by sCond and whose PicNo
            // equals any picture field of that row. It uses sDt because the destination's columns
            // are needed.
            if (DBMSType2 != DBMSTypes.esMSSQL2000)
                sqlPic = string.Format("delete from ES_CasePic a where exists (select * from {0} where {1} and {2}.{3}=a.RcId and ({4}))",
                              sDt, sCond, dtDestId, _sysFldName(CESEnum_SysFld.sysRcId), sPic);
            else
                sqlPic = string.Format("delete a from {0},ES_CasePic a where {1} and {2}.{3}=a.RcId and ({4})",
                              sDt, sCond, dtDestId, _sysFldName(CESEnum_SysFld.sysRcId), sPic);
        }

        if (!string.IsNullOrEmpty(sLink))
        {
            if (DBMSType2 != DBMSTypes.esMSSQL2000)
                sqlLink = string.Format("delete from ES_CaseLink a where exists (select * from {0} where {1} and {2}.{3}=a.RcId and ({4}))",
                              sDt, sCond, dtDestId, _sysFldName(CESEnum_SysFld.sysRcId), sLink);
            else
                sqlLink = string.Format("delete a from {0},ES_CaseLink a where {1} and {2}.{3}=a.RcId and ({4})",
                              sDt, sCond, dtDestId, _sysFldName(CESEnum_SysFld.sysRcId), sLink);
        }

        // If a real field already has one of these system names, Dictionary.Add throws
        // ArgumentException, which MakeRowForRuleSpec_ turns into an error and "".
        arrFldList.Add(_sysFldName(CESEnum_SysFld.sysRtId), dtDestId + "." + _sysFldName(CESEnum_SysFld.sysRtId));
        arrFldList.Add(_sysFldName(CESEnum_SysFld.sysRcId), dtDestId + "." + _sysFldName(CESEnum_SysFld.sysRcId));
        arrFldList.Add(_sysFldName(CESEnum_SysFld.sysRn), dtDestId + "." + _sysFldName(CESEnum_SysFld.sysRn));
        arrFldList.Add(_sysFldName(CESEnum_SysFld.sysCn), dtDestId + "." + _sysFldName(CESEnum_SysFld.sysCn));
        arrFldList.Add(_sysFldName(CESEnum_SysFld.sysRc1), dtDestId + "." + _sysFldName(CESEnum_SysFld.sysRc1));
        arrFldList.Add(_sysFldName(CESEnum_SysFld.sysWiId), dtDestId + "." + _sysFldName(CESEnum_SysFld.sysWiId));
        // Copies the rows matched by the delete condition into the NameBak() backup table. Column
        // names and values are both taken from arrFldList, so they line up pairwise.
        backsql = string.Format("insert into {0}({1}) select {2} from {3} where {4}", dtDestBak, 
            HashKey2String(arrFldList, ","), Set2String_(arrFldList, ",", false, "", false), sDt, sCond);

        // With ReSave set, selects the RcIds of the rows the delete condition matches.
        if (ReSave)
            sqlResave = string.Format("select {0}.{1} from {2} where {3}", 
                dtDestId, _sysFldName(CESEnum_SysFld.sysRcId), sDt, sCond);
    }

    /// <summary>
    /// An empty FilterCond gives no condition. Otherwise the filter is parsed as a SQL
    /// where-expression into m_oAllExpr, and an unknown field raises user error 35857 with the
    /// filter text. The result is wrapped in parentheses so that an "or" inside it stays grouped
    /// after the " and " join, e.g. "... and (x or y)".
    /// </summary>
    private void __getDelCond(out List<string> arCond)
    {
        arCond = new List<string>();

        if (string.IsNullOrEmpty(FilterCond))
            return;

        string rule = "";
        bool hasFldNotFound = false;
        _ParseExpression(ref m_oAllExpr, FilterCond, ESRuleDataType.esRdtSqlExpr, 
            ref rule, ref hasFldNotFound, "where");
        if (hasFldNotFound)
            throw new ESUserInputException(
                35857, new string[] { FilterCond });

        if (!string.IsNullOrEmpty(rule))
            arCond.Add("(" + rule + ")");
    }

    /// <summary>
    /// Sets RuleDesc to a desc element. Its txt joins the trigger text, message 35809 with the
    /// destination type and table, 35804 or 35805 depending on whether FilterCond is empty, the
    /// where text on a new line, and the execution condition. Highlight nodes then mark the table
    /// and type names in red (255,0,0) and the where and condition texts in green (0,128,0).
    /// </summary>
    public void MakeDesc()
    {
        string sCRLF = Environment.NewLine;

        string desc = _makeDesc_uruleTrigger();
        desc = desc + GetErrMsg(35809, new string[] { RtNameDest, DtNameDest });
        if (string.IsNullOrEmpty(FilterCond))
            desc += GetErrMsg(35804, new string[0]);
        else
            desc += GetErrMsg(35805, new string[0]);

        string sDesc2 = _makeDesc_where();
        if (!string.IsNullOrEmpty(sDesc2))
            desc = desc + sCRLF + sDesc2;
        // _makeDesc_ExecCond may extend desc through ref and returns the part that is highlighted
        // below.
        string sDesc3 = _makeDesc_ExecCond(ExecCond, ref desc);

        XmlElement nodeRuleDesc = m_xmllUtil.CreateElement("desc");
        nodeRuleDesc.SetAttribute("txt", desc);
        if (!string.IsNullOrEmpty(DtNameDest))
            _makeDesc_newRGBNode(ref nodeRuleDesc, DtNameDest, 255, 0, 0);
        if (!string.IsNullOrEmpty(sDesc2))
            _makeDesc_newRGBNode(ref nodeRuleDesc, sDesc2, 0, 128, 0);
        if (!string.IsNullOrEmpty(RtNameDest))
            _makeDesc_newRGBNode(ref nodeRuleDesc, RtNameDest, 255, 0, 0);
        if (!string.IsNullOrEmpty(sDesc3))
            _makeDesc_newRGBNode(ref nodeRuleDesc, sDesc3, 0, 128, 0);

        RuleDesc = nodeRuleDesc.OuterXml;
    }

    /// <summary>
    /// Writes the rule's settings as attributes of a Rule element, with enums as their integer
    /// values and flags as "1" or "0", which is the form __getRuleX reads back for the attributes
    /// the two share.
    /// </summary>
    internal XmlElement GetNodeRet(XmlDocument doc)
    {
        XmlElement nodeRetRule = doc.CreateElement("Rule");
        nodeRetRule.SetAttribute("RuleName", RuleName);
        nodeRetRule.SetAttribute("RuleType", ((int)RuleType).ToString());
        nodeRetRule.SetAttribute("FilterCond", FilterCond);
        nodeRetRule.SetAttribute("Op", Op);
        nodeRetRule.SetAttribute("AppOrder", AppOrder.ToString());
        nodeRetRule.SetAttribute("DBType", ((int)DbType).ToString());
        nodeRetRule.SetAttribute("DtNameDest", DtNameDest);
        nodeRetRule.SetAttribute("RtNameDest", RtNameDest);
        nodeRetRule.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
        nodeRetRule.SetAttribute("AppHide", AppHide ? "1" : "0");
        nodeRetRule.SetAttribute("AppMenu", AppMenu ? "1" : "0");
        nodeRetRule.SetAttribute("AppVBA", AppVBA ? "1" : "0");
        nodeRetRule.SetAttribute("UpdTmpCase", UpdTmpCase ? "1" : "0");
        nodeRetRule.SetAttribute("UpdWfHisData", UpdWfHisData ? "1" : "0");
        nodeRetRule.SetAttribute("RuleRemark", RuleRemark);
        nodeRetRule.SetAttribute("ExecCond", ExecCond);
        nodeRetRule.SetAttribute("ReSave", ReSave ? "1" : "0");
        return nodeRetRule;
    }
}

/// <summary>
/// Typed list of cRuleDelDetail rules.
/// </summary>
public class cRuleDelDetails : BOList<cRuleDelDetail>
{
    public cRuleDelDetails() :base() { }
}
