/*
 * Maps "insert detail" rules between cRuleInsDetail objects and storage. Each rule has its base
 * rule record, one ES_RuleInsDetail row with the destination template, table and matcher, and any
 * number of ES_URuleFill rows that make up its SetManner list. Reads set filters on MainTable,
 * then GetBOFromRepo_ builds the base part, copies the matching detail row and calls BindSubBO for
 * the fill rows. Add and Update run the other way: they prepare and validate the object, stage it
 * through SaveBO_, then save, log and commit in a transaction. Most entry points clear the
 * repository's shared values and filters first, because every call reuses the same tables.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;

public class cRuleInsDetailRepo: cRuleBaseRepo
{
    public cRuleInsDetailRepo():base()
    {
    }

    /// <summary>
    /// Registers both sub tables after the base mapping, each linked to the main rule by RuleId.
    /// DtName, RtNameDest, FldName and BaseType are registered with a different flag from the other
    /// fields, and SaveBO_ never writes them. They are only read back.
    /// </summary>
    protected override void Init_()
    {
	    base.Init_();
	    AddSubTable("ES_RuleInsDetail", "ES_v_RuleInsDeta", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
	    AddFldInSub("ES_RuleInsDetail", "RuleId", CLDBCommon.ESDataTypes.Char, "", "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_RuleInsDetail", "RtIdDest", CLDBCommon.ESDataTypes.Char, "", "", 20, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_RuleInsDetail", "DtIdDest", CLDBCommon.ESDataTypes.Numeric, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_RuleInsDetail", "Matcher", CLDBCommon.ESDataTypes.Char, "", "", 3000, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_RuleInsDetail", "UpdTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_RuleInsDetail", "DtName", CLDBCommon.ESDataTypes.Char, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false);
	    AddFldInSub("ES_RuleInsDetail", "RtNameDest", CLDBCommon.ESDataTypes.Char, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false);
	    AddFldInSub("ES_RuleInsDetail", "DistinctFromSelf", CLDBCommon.ESDataTypes.Numeric, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    // The first delete action given for the RuleId link is cascade.
	    AddFk("ES_RuleInsDetail", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
	    AddSubTable("ES_URuleFill", "ES_v_URuleFill", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
	    AddFldInSub("ES_URuleFill", "RuleId", CLDBCommon.ESDataTypes.Char, "", "", 20, true, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_URuleFill", "FldIdDest", CLDBCommon.ESDataTypes.Numeric, "", "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_URuleFill", "Expr", CLDBCommon.ESDataTypes.Char, "", "", 3000, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_URuleFill", "IsUnique", CLDBCommon.ESDataTypes.Numeric, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_URuleFill", "Ord", CLDBCommon.ESDataTypes.Numeric, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFldInSub("ES_URuleFill", "FldName", CLDBCommon.ESDataTypes.Char, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false);
	    AddFldInSub("ES_URuleFill", "BaseType", CLDBCommon.ESDataTypes.Numeric, "", "", 0, false, CESEnum_SysId.none, true, "", true, "", false, false, false);
	    AddFldInSub("ES_URuleFill", "UpdTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false);
	    AddFk("ES_URuleFill", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    protected override void GetBO_()
    {
	    base.GetBO_();
    }

    /// <summary>
    /// Builds one rule from row pi_iRow of the main table. A list query can load detail rows for
    /// several rules, so the loop scans for the row whose RuleId matches and stops at the first
    /// one. If no row matches, the destination fields keep their defaults.
    /// </summary>
    private cRuleInsDetail GetBOFromRepo_(int pi_iRow = 0)
    {
        cRuleInsDetail boRule = new cRuleInsDetail();
        boRule.ExistsInDB = true;
        // A ref argument must have exactly the parameter's type, so the object is passed through a
        // cRuleBase variable that refers to the same instance.
        cRuleBase boRuleBase = boRule;
        _GetBO0(ref boRuleBase, pi_iRow);
        BOTable sub = null;

        sub = SubTable("ES_RuleInsDetail");
        for (int i = 0; i < sub.RecordNum; i++)
        {
            if (sub.GetFldValue<string>("RuleId", i) == boRule.RuleId)
            {
                boRule.RtIdDest = sub.GetFldValue<string>("RtIdDest", i);
                boRule.DtIdDest = sub.GetFldValue<int>("DtIdDest", i);
                boRule.Matcher = sub.GetFldValue<string>("Matcher", i);
                boRule.DtNameDest = sub.GetFldValue<string>("DtName", i);
                boRule.RtNameDest = sub.GetFldValue<string>("RtNameDest", i);
                // Any nonzero value counts as true, so a stored 2 gives true here. IsUnique in
                // BindSubBO treats only 1 as true.
                boRule.DistinctFromSelf= sub.GetFldValue<int>("DistinctFromSelf", i)==0?false:true;
                break;
            }
        }

        BindSubBO(ref boRule);

        return boRule;
    }

    /// <summary>
    /// Rebuilds bo.SetManner from the ES_URuleFill rows whose RuleId equals bo.RuleId. The list is
    /// cleared first, so repeated calls do not pile up entries.
    /// </summary>
    private void BindSubBO(ref cRuleInsDetail bo)
    {
        BOTable sub = null;

        sub = SubTable("ES_URuleFill");
        CESType_URuleFill si = null;
        
        bo.SetManner.Clear();

        for (int i = 0; i < sub.RecordNum; i++)
        {
            if (sub.GetFldValue<string>("RuleId", i) != bo.RuleId)
                continue;

            si = new CESType_URuleFill();

            si.FldIdDest = sub.GetFldValue<int>("FldIdDest", i);
            si.Expr = sub.GetFldValue<string>("Expr", i);
            // Only a stored 1 gives true, so a stored 2 would read as false.
            si.IsUnique = sub.GetFldValue<int>("IsUnique", i) == 1;
            // The numbers are cast straight to the enum types with no range check, so an unknown
            // stored value stays as a raw enum number.
            si.Ord =(CESEnum_OrdType) sub.GetFldValue<int>("Ord", i);
            si.BaseType = (CESEnum_BaseType)sub.GetFldValue<int>("BaseType", i);
            si.FldName = sub.GetFldValue<string>("FldName", i);

            // Each entry is added under its field name together with its destination field id.
            bo.SetManner.Add(si.FldName, si, si.FldIdDest);
        }
    }

    protected override void SetBO_()
    {
	    base.SetBO_();
    }

    /// <summary>
    /// Stages a rule for saving. ClearValues drops anything staged by an earlier call, _SetBO0
    /// stages the base fields, the single detail row goes in at index 0, and fill entry l goes in
    /// at row l. If SetManner is empty, no fill rows are staged.
    /// </summary>
    private void SaveBO_(cRuleInsDetail bo)
    {
	    ClearValues();
	    _SetBO0(bo);
	    int i=0;
    	
	    BOTable subTable = SubTable("ES_RuleInsDetail");
	    // RuleId is the only field set with both the current id and bo.OldId.
	    subTable.SetFldValue("RuleId", bo.RuleId, bo.OldId, i);
	    subTable.SetFldValue("RtIdDest", bo.RtIdDest, i, false);
	    subTable.SetFldValue("DtIdDest", bo.DtIdDest, i, false);
	    subTable.SetFldValue("Matcher", bo.Matcher, i, false);
	    subTable.SetFldValue("DistinctFromSelf", bo.DistinctFromSelf ?1:0, i, false);

        CESType_URuleFill si = null;

        for (int l = 0; l < bo.SetManner.Count; l++)
        {
            si = bo.SetManner.Item(l);

            subTable = SubTable("ES_URuleFill");
            subTable.SetFldValue("RuleId", bo.RuleId, bo.OldId, l);
            subTable.SetFldValue("FldIdDest", si.FldIdDest, l, false);
            subTable.SetFldValue("Expr", si.Expr, l, false);
            subTable.SetFldValue("IsUnique", si.IsUnique ? 1 : 0, l, false);
            subTable.SetFldValue("Ord", (int)si.Ord, l, false);
        }
    }

    /// <summary>
    /// Order matters here. An outer accessor is joined first, errors are reset, and the spec is
    /// generated with no replacements. Any error collected so far stops the call before anything is
    /// staged or a transaction opens. The commit only happens after the save and the log entry
    /// succeed. EndTrans in finally also runs on the early returns and on exceptions. Exceptions
    /// come back as false with the message stored through SetErr.
    /// </summary>
    public bool Add(ref cRuleInsDetail x, CLDBCommon.IDBAccessor dba = null)
    {
        bool bTrans_ = false;

        try
        {
            if (dba != null)
            {
                this.JoinTrans(dba);
            }
            x.ErrInfo.Reset();

            cRuleBase baseRule = x;
            PrepareSave_(ref baseRule);
            _CheckUpdRtDataEncrypt(x, x.SetManner);
            x.RuleSpec = x.GenSpec(m_oConnState, "", "");
            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }
            SaveBO_(x);

            // The transaction starts only after staging, so a rule that fails validation never
            // opens one.
            BeginTrans(ref bTrans_);
            if (!this.Add(false, "", true))
            {
                return false;
            }

            LogAction(35831, GetErrMsg(35832, x.RuleName), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

            bool bCommit = CommitTrans(ref bTrans_);

            if (bCommit)
            {
                // The object is reloaded from the database only after a successful commit. After a
                // failure it keeps the values the caller gave it.
                x.RefreshByDB_();
            }
            return bCommit;

        }
        catch (Exception ex)
        {
            SetErr("Error in RuleInsDetail.Add: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans_);
        }
    }

    /// <summary>
    /// Returns null when no rule with this id is found. Otherwise it builds the object from row 0.
    /// </summary>
    public cRuleInsDetail GetOne(string id)
    {
        ClearValuesAndFilter();

        MainTable.SetFilter("RuleId", id);

        if (!GetOne(false, ""))
        {
            return null;
        }

        return GetBOFromRepo_();
    }

    /// <summary>
    /// Finds a rule by its name within the template rtId instead of by id.
    /// </summary>
    public cRuleInsDetail GetOne(string name, string rtId)
    {
        ClearValuesAndFilter();

        MainTable.SetFilter("RuleName", name);
        MainTable.SetFilter("RtId", rtId);

        if (!GetOne(false, ""))
        {
            return null;
        }

        return GetBOFromRepo_();
    }

    /// <summary>
    /// Deletes the rules matching the id filter inside a transaction and logs the id, not a name.
    /// Failures and exceptions return false.
    /// </summary>
    public bool Delete(string ruleId)
    {
        bool bTrans_ = false;

        try
        {
            ClearValuesAndFilter();

            MainTable.SetFilter("RuleId", ruleId);

            BeginTrans(ref bTrans_);

            if (!Delete(true, false, true))
            {
                return false;
            }

            LogAction(35833, GetErrMsg(35834, ruleId),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

            return CommitTrans(ref bTrans_);
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleInsDetail.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans_);
        }
    }

    /// <summary>
    /// Works the same way as Add, except that replaceDtName and replaceFldNames go to GenSpec.
    /// RefreshSpec_ relies on this to rebuild stored specs.
    /// </summary>
    public bool Update(ref cRuleInsDetail x, CLDBCommon.IDBAccessor dba = null,
        string replaceDtName = "", string replaceFldNames = "")
    {
        bool bTrans_ = false;

        try
        {
            if (dba != null)
            {
                this.JoinTrans(dba);
            }
            x.ErrInfo.Reset();

            cRuleBase baseRule = x;
            PrepareSave_(ref baseRule);
            _CheckUpdRtDataEncrypt(x, x.SetManner);
            x.RuleSpec = x.GenSpec(m_oConnState, replaceDtName, replaceFldNames);

            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            SaveBO_(x);

            BeginTrans(ref bTrans_);
            if (!this.Update(false, "", false, ""))
            {
                return false;
            }

            LogAction(35835, GetErrMsg(35836, x.RuleName),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);

            bool bCommit = CommitTrans(ref bTrans_);

            if (bCommit)
            {
                x.RefreshByDB_();
            }
            return bCommit;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleInsDetail.Update: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans_);
        }
    }

    /// <summary>
    /// An empty or null list counts as success with nothing to do. For "R1,R2,R3", R1 opens an "in"
    /// filter on RuleId, and R2 and R3 are added to it. The query is also limited to insert-detail
    /// rules.
    /// </summary>
    internal bool RefreshSpec_(string ruleIds, string replaceDtName="", string replaceFldNames = "")
    {
        if (string.IsNullOrEmpty(ruleIds))
            return true;

        try
        {
            ClearValuesAndFilter();

            string[] arr = ruleIds.Split(',');

            MainTable.SetFilter("RuleId", arr[0], "in");
            for (int i = 1; i < arr.Length; i++)
            {
                MainTable.AddValue2Filter("RuleId", arr[i]);
            }
            MainTable.SetFilter("RuleType",(int)Enum_RuleType.eRuleInsDetail);

            if (!GetList(true, false))
                return false;

            cRuleInsDetail rule = null;
            List<cRuleInsDetail> ls = new List<cRuleInsDetail>();

            // All objects are built before the first Update, because Update calls SaveBO_, which
            // calls ClearValues on these same tables. Reading from MainTable between updates could
            // then see the restaged data.
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                rule = GetBOFromRepo_(i);
                ls.Add(rule);
            }

            for (int i = 0; i < ls.Count; i++)
            {
                rule = ls[i];

                // The loop stops at the first failed update. Rules earlier in the list have
                // already gone through their own Update calls.
                if (!this.Update(ref rule, null, replaceDtName, replaceFldNames))
                {
                    return false;
                }
            }

            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleInsDetail.RefreshSpec_: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// ruleIds goes whole to SetFilterIn. Unless containDisabled is set, rules whose Op matches the
    /// disabled code are dropped in the query itself. Returns null on a failed query or an
    /// exception.
    /// </summary>
    public cRuleInsDetails GetList(string ruleIds,bool  containDisabled=false)
    {
        try
        {
            ClearValuesAndFilter();

            MainTable.SetFilterIn("RuleId", ruleIds);

            if(!containDisabled)
                MainTable.SetFilter("Op", ((int)Enum_esRuleOp.eDisabled).ToString(),"not like");

            if (!GetList(true, false))
                return null;

            cRuleInsDetails rules = new cRuleInsDetails();

            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                rules.Add(GetBOFromRepo_(i));
            }

            return rules;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// AssignFilter_ can change bGetUsr before the query runs. Disabled rules are skipped after
    /// loading, by checking whether the disabled code is one of the items in Op. The result is
    /// keyed by RuleId.
    /// </summary>
    public cRuleInsDetails GetAll(CESType_FilterRule filter)
    {
        ClearValuesAndFilter();
        bool bGetUsr = true;
        this.AssignFilter_(filter, ref bGetUsr);

        if (!GetList(bGetUsr, false))
        {
            return null;
        }
        cRuleInsDetails bos = new cRuleInsDetails();
        cRuleInsDetail bo = null;

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            bo = GetBOFromRepo_(i);
            if (!filter.ContainDisabled)
            {
                if (Pubfunc.f_itemExists(((int)Enum_esRuleOp.eDisabled).ToString(), bo.Op))
                    continue;
            }
            bos.Add(bo.RuleId, bo);
        }

        return bos;
    }

    /// <summary>
    /// Builds a rule from an XML element and saves it. When sameId is given, the stored rule is
    /// loaded and overwritten instead, and it keeps its stored RtId rather than rtId. Missing
    /// attributes fall back to "" or 0, and numeric flags read any nonzero value as true.
    /// </summary>
    internal cRuleBase ImportOne(XmlElement rule, string rtId,string sameId="")
    {
        cRuleInsDetail bo = new cRuleInsDetail();
        bo.RtId = rtId;
        if (!string.IsNullOrEmpty(sameId))
        {
            bo = GetOne(sameId);
            if (bo == null)
            {
                return null;
            }
        }

        bo.RuleName = Pubfunc.getNodeAttr(rule, "RuleName", "");
        bo.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(rule, "RuleType", 0);

        bo.FilterCond = Pubfunc.getNodeAttr(rule, "FilterCond", "");
        bo.Op = Pubfunc.getNodeAttr(rule, "Op", "");
        bo.AppOrder = Pubfunc.getNodeAttr(rule, "AppOrder", 0);
        bo.DbType = (CLDBCommon.DBMSTypes)Pubfunc.getNodeAttr(rule, "DBType", 0);
        bo.AppHide = Pubfunc.getNodeAttr(rule, "AppHide", 0) == 0 ? false : true;
        bo.AppMenu = Pubfunc.getNodeAttr(rule, "AppMenu", 0) == 0 ? false : true;
        bo.AppVBA = Pubfunc.getNodeAttr(rule, "AppVBA", 0) == 0 ? false : true;
        bo.UseIsNull = Pubfunc.getNodeAttr(rule, "UseIsNull", 0) == 0 ? false : true;
        bo.UpdTmpCase = Pubfunc.getNodeAttr(rule, "UpdTmpCase", 0) == 0 ? false : true;
        bo.UpdWfHisData = Pubfunc.getNodeAttr(rule, "UpdWfHisData", 0) == 0 ? false : true;

        bo.RuleRemark = Pubfunc.getNodeAttr(rule, "RuleRemark", "");
        bo.DistinctFromSelf = Pubfunc.getNodeAttr(rule, "DistinctFromSelf", 0) == 0 ? false : true;
        bo.NotTriggerWi = Pubfunc.getNodeAttr(rule, "NotTriggerWi", 0) == 0 ? false : true;
	    bo.ReSave = Pubfunc.getNodeAttr(rule, "ReSave", 0) == 0 ? false : true;
        bo.ExecCond = Pubfunc.getNodeAttr(rule, "ExecCond", "");

        bo.RtNameDest = Pubfunc.getNodeAttr(rule, "RtNameDest","");
        cTmpRepo temRepo = new cTmpRepo();
		temRepo.Connect(m_oDba);
        // The destination template is resolved by its name from the XML, through a separate
        // repository on this repository's connection.
        bo.RtIdDest = temRepo.GetRtIdByName(bo.RtNameDest);

        bo.DtNameDest = Pubfunc.getNodeAttr(rule, "DtNameDest","");
        ESDBTableRepo tblRepo = new ESDBTableRepo();
        tblRepo.Connect(m_oDba);
        ESDBTable tbl = tblRepo.GetOne(bo.DtNameDest, true, true,false);
        // Import fails if the destination table name is not found, passing on that repository's
        // error.
        if (tbl == null)
        {
            SetErr(tblRepo.ErrInfo);
            return null;
        }
        // The table must be mapped to the resolved destination template. For example, a table
        // mapped only to other templates stops the import here.
        if (!Pubfunc.f_itemExists(bo.RtIdDest, tbl.MapByRtIds))
        {
            SetErr(string.Format("Table '{0}' is not defined on template '{1}'", bo.DtNameDest, bo.RtNameDest), CESEnum_ErrType.Customed, "");
            return null;
        }
        bo.DtIdDest = tbl.Id;

        bo.Matcher = Pubfunc.getNodeAttr(rule, "Matcher", "");

        XmlElement vNode = (XmlElement)rule.SelectSingleNode("Manners");
        // Fill entries are read from the Manners child and matched against the destination table's
        // fields.
        bo.SetManner.LoadFromConfigNode(vNode, tbl.Fields);
        
        
        bo.MakeDesc();

	    bool bOK=false;
        // A rule loaded through sameId was marked ExistsInDB by GetBOFromRepo_, so it is updated.
        // Other rules are added.
        if (bo.ExistsInDB)
        {
            bOK=Update(ref bo);
        }
        else
        {
            bOK=Add(ref bo);
        }

        if (!bOK)
        {
            return null;
        }

        return bo;
    }

    /// <summary>
    /// Queries only the fill sub table for one rule, and reports failure by calling ThrowError
    /// rather than returning null. A temporary rule holding just the id lets BindSubBO build the
    /// list.
    /// </summary>
    internal cURule_SetManner GetManner_(string ruleId)
    {
        BOTable sub = SubTable("ES_URuleFill");
        sub.ClearValuesAndFilter();
        sub.SetFilter("RuleId", ruleId);
        if (!sub.GetList())
        {
            ThrowError(sub.ErrInfo);
        }

		cRuleInsDetail rule=new cRuleInsDetail();
		rule.RuleId=ruleId;
        BindSubBO(ref rule);

        return rule.SetManner;
    }

}
