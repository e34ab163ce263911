/*
 * Loads, saves, deletes and imports update rules: a base rule plus one target-table row and a set
 * of per-field fill settings. Init_ adds two sub tables tied to the main rule by RuleId. Reads set
 * filters on the main table, then GetBO builds a cRuleUpd from a main row and its matching
 * sub-table rows. Writes go the other way: SetBO fills the tables, and Add or Update then saves
 * them inside a transaction and logs the action. RefreshSpec_ and ImportFromXml_ reuse GetBO, Add
 * and Update to rebuild stored specs or create rules from XML.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CLDBCommon;

/// <summary> 仓储：数据增改规则 </summary>
public class cRuleUpdRepo : cRuleBaseRepo{
    public cRuleUpdRepo()
    {

    }

    /// <summary>
    /// base.Init_ runs first, so the sub tables below are added after whatever the base repository
    /// sets up. Index [0] is the one-to-one target-table row; index [1] holds the one-to-many fill
    /// settings.
    /// </summary>
    protected  override void Init_() {
        base.Init_();

//===== 从表构造 =====
        // [0]
        AddSubTable("ES_RuleUpd", "ES_v_RuleUpd", "", "", true,
                                  BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);

        AddFldInSub("ES_RuleUpd", "RuleId",  ESDataTypes.text, "", "", 20, true);
        AddFldInSub("ES_RuleUpd", "DtIdDest",  ESDataTypes.autoInt);
        // DtName is read-only: SetBO never writes it, and GetBO copies it into DtNameDest.
        AddFldInSub("ES_RuleUpd", "DtName", ESDataTypes.text, isReadonly: true);
        AddFldInSub("ES_RuleUpd", "UpdTime", ESDataTypes.dateTime);

        // Joins the sub row to the main rule on RuleId. The first action given is cascade and the
        // second is none.
        this.AddFk("ES_RuleUpd", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // [1]
        AddSubTable("ES_URuleFill", "ES_v_URuleFill", "", "", true, BOSet.Enum_SaveAction.add_upd,
                                  BOSet.Enum_RelaType.One2Many);

        AddFldInSub("ES_URuleFill", "RuleId", ESDataTypes.text, "", "", 20, true);
        AddFldInSub("ES_URuleFill", "FldIdDest", ESDataTypes.autoInt, "", "", 0, true);
        AddFldInSub("ES_URuleFill", "Expr", ESDataTypes.text, "", "", 3000);
        AddFldInSub("ES_URuleFill", "IsUnique", ESDataTypes.autoInt);
        AddFldInSub("ES_URuleFill", "Ord", ESDataTypes.autoInt);
        // FldName and BaseType are read-only. GetSetManner_ reads them, but SetBO writes only
        // RuleId, FldIdDest, Expr, IsUnique and Ord.
        AddFldInSub("ES_URuleFill", "FldName", ESDataTypes.text, isReadonly: true);
        AddFldInSub("ES_URuleFill", "BaseType", ESDataTypes.autoInt, isReadonly: true);
        AddFldInSub("ES_URuleFill", "UpdTime", ESDataTypes.dateTime);

        this.AddFk("ES_URuleFill", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    protected override void GetBO_()
    {
    }

    /// <summary>
    /// Builds a rule from main-table row iRow. It then scans ES_RuleUpd for the first row whose
    /// RuleId matches; if none matches, DtIdDest and DtNameDest keep their defaults. ExistsInDB is
    /// set to true, which is what sends ImportFromXml_ down the Update path for an existing rule.
    /// </summary>
    private  cRuleUpd GetBO(int iRow = 0)
    {
        cRuleUpd rule = new cRuleUpd();
        rule.ExistsInDB = true;

        cRuleBase rBase = rule;
        // A ref argument must have the parameter's exact type, so the rule passes through a
        // cRuleBase variable. The code afterwards keeps using rule, so it depends on _GetBO0
        // filling that same object.
        _GetBO0(ref rBase, iRow, false);
        BOTable rtbl = null;

        rtbl = SubTable("ES_RuleUpd");
        for (int i = 0; i < rtbl.RecordNum; i++)
        {
            if (rtbl.GetFldValue<string>("RuleId", i) == rule.RuleId)
            {
                rule.DtIdDest = rtbl.GetFldValue<int>("DtIdDest", i);
                rule.DtNameDest = rtbl.GetFldValue<string>("DtName", i);
              
                break;
            }
        }


        GetSetManner_(ref rule);

        return rule;
    }

    /// <summary>
    /// Rebuilds rule.SetManner from every ES_URuleFill row whose RuleId equals rule.RuleId. Each
    /// entry is keyed by FldName and FldIdDest.
    /// </summary>
    private void GetSetManner_(ref cRuleUpd rule) {
        BOTable  rtbl = SubTable("ES_URuleFill");
    
        CESType_URuleFill su = null;
        // Clearing first means that loading the same rule twice does not leave duplicate settings.
        rule.SetManner.Clear();

        for (int i = 0; i < rtbl.RecordNum; i++)
        {
            if (rtbl.GetFldValue<string>("RuleId", i) == rule.RuleId) 
            {
                su= new  CESType_URuleFill();
                su.FldIdDest = rtbl.GetFldValue<int>("FldIdDest", i);
                su.Expr= rtbl.GetFldValue<string>("Expr", i);
                // Only a stored 1 becomes true; 0 or any other value becomes false.
                su.IsUnique = rtbl.GetFldValue<int>("IsUnique", i)==1;
                su.Ord = (CESEnum_OrdType)rtbl.GetFldValue<int>("Ord", i);
                su.BaseType = (CESEnum_BaseType) rtbl.GetFldValue<int>("BaseType", i);
                su.FldName = rtbl.GetFldValue<string>("FldName", i);
                rule.SetManner.Add(su.FldName, su, su.FldIdDest);
            }
        }
    }


    protected override void SetBO_()
    {
    }

    /// <summary>
    /// ClearValues comes first so rows from an earlier load or save are not written back with this
    /// rule. The target row always goes into row 0. Fill setting i goes into row i, in SetManner
    /// order.
    /// </summary>
    private void SetBO(cRuleUpd rule) {
        ClearValues();

        _SetBO0(rule);

        int irow = 0;
        BOTable rtbl = SubTable("ES_RuleUpd");

        // RuleId receives both the current id and OldId, as the main row does through _SetBO0.
        rtbl.SetFldValue("RuleId", rule.RuleId, rule.OldId, irow);
        rtbl.SetFldValue("DtIdDest", rule.DtIdDest, irow, getOldV: false);

        

        CESType_URuleFill su = null;
        for (int i = 0; i < rule.SetManner.Count; i++)
        {
            su = rule.SetManner.Item(i);

            rtbl = SubTable("ES_URuleFill");
            rtbl.SetFldValue("RuleId", rule.RuleId, rule.OldId, i);
            rtbl.SetFldValue("FldIdDest", su.FldIdDest, i, getOldV: false);
            rtbl.SetFldValue("Expr", su.Expr, i, getOldV: false);
            rtbl.SetFldValue("IsUnique", su.IsUnique?1:0, i, getOldV: false);
            rtbl.SetFldValue("Ord", (int)su.Ord , i, getOldV: false);

        }
    }

    /// <summary> 增加一条目标值填充规则 </summary>
    public bool Add(ref cRuleUpd x, CLDBCommon.IDBAccessor dba = null) {
        // The order matters. Errors are reset, then the rule is prepared, checked and given its
        // spec XML. Only if no error was raised are the tables filled and inserted.
        bool startRT = false;
        try
        {
            // When an accessor is given, the save joins that accessor's transaction.
            if (dba != null)
                JoinTrans(dba);

            x.ErrInfo.Reset();
            cRuleBase ruleBase = (cRuleBase)x;
            // PrepareSave_ takes a ref cRuleBase, so the rule is passed through a base-typed
            // variable.
            this.PrepareSave_(ref ruleBase);

            _CheckUpdRtDataEncrypt(x, x.SetManner);//增数据增改设置的名称

            //摘要内容：反映增、改设置
            x.RuleSpec = x.GetSpecXml(this.m_oConnState);
            // A single check here covers PrepareSave_, _CheckUpdRtDataEncrypt and GetSpecXml. An
            // error from any of them stops the save before any table is touched.
            if (x.ErrInfo.HasError())
            {
                this.SetErr(x.ErrInfo);
                return false;
            }

            SetBO(x);
                                    
            // BeginTrans sets startRT, and the same flag goes to CommitTrans and to EndTrans in
            // finally. That way the early returns and exceptions also reach EndTrans.
            BeginTrans(ref startRT);
            if (!Add(commit: false))
            {
                return false;
            }
            
            // Update logs under the same two message numbers, so adds and updates look alike in
            // the log.
            LogAction(35854, 
                GetErrMsg(35855, x.RuleName),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false,"");

            bool r = this.CommitTrans(ref startRT);
            // The rule reloads itself from the database only after a successful commit.
            if (r)
                x.RefreshByDB_();

            return r;
        }
        catch (Exception e)
        {
            SetErr("Error in RuleUpd.Add: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(startRT);
        }
    }

    /// <summary> 取一条目标值填充规则 </summary>
    public   cRuleUpd GetOne(string id) {
        // Returns null when no main row matches. Otherwise the first loaded row becomes the rule.
        ClearValuesAndFilter();

        MainTable.SetFilter("RuleId", id);
        if (!GetOne())
            return null;

        return GetBO();
    }

    public   cRuleUpd GetOne(string name, string rtId)
    {
        // Looks a rule up by its name within one RtId rather than by id.
        ClearValuesAndFilter();

        MainTable.SetFilter("RuleName", name);
        MainTable.SetFilter("RtId", rtId);
        if (!GetOne())
            return null;

        cRuleUpd rule = GetBO();
        
        return rule;
    }

    /// <summary> 删除一个规则 </summary>
    public bool Delete(string ruleId) {
        // The rule is deleted inside a transaction, and the log entry is written before the
        // commit. A failed delete returns false, and the finally block still calls EndTrans.
        bool startRT = false;

        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("RuleId", ruleId);

            BeginTrans(ref startRT);
            if (!Delete(true, false, true))
                return false;

            LogAction(35852, 
                GetErrMsg(35853, ruleId),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");

            return CommitTrans(ref startRT);
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleQry.Delete: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(startRT);
        }
    }

    /// <summary> 更新一条目标值填充规则 </summary>
    public bool Update(ref cRuleUpd x, CLDBCommon.IDBAccessor dba = null,
               string replaceDtName="", string replaceFldNames="")
    {
        // Works like Add, but replaceDtName and replaceFldNames are passed on to GetSpecXml.
        bool startRT = false;
        try
        {
            if (dba != null)
                JoinTrans(dba);

            x.ErrInfo.Reset();

            cRuleBase ruleBase = (cRuleBase)x;
            this.PrepareSave_(ref ruleBase);

            _CheckUpdRtDataEncrypt(x, x.SetManner);//增数据增改设置的名称

            //摘要内容：反映增、改设置
            x.RuleSpec = x.GetSpecXml(this.m_oConnState, replaceDtName, replaceFldNames);
            if (x.ErrInfo.HasError())
            {
                // When names are being replaced, the error gets "(RtId,RuleName)" appended. A
                // failure inside RefreshSpec_'s batch then shows which rule it came from.
                if (replaceDtName != "" || replaceFldNames != "")
                    x.ErrInfo.AppendErrMsg("(" + x.RtId + "," + x.RuleName + ")");
                    
                this.SetErr(x.ErrInfo);
                return false;
            }


            SetBO(x);

            BeginTrans(ref startRT);
            if (!Update())
                return false;

            LogAction(35854, 
                GetErrMsg(35855, x.RuleName),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false,"");

            bool r = CommitTrans(ref startRT);
            if (r)
                x.RefreshByDB_();

            return r;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleUpd.Update: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(startRT);
        }
    }

    /// <summary>
    /// Rebuilds the spec of every listed rule with RuleType 1 by re-saving it. A null or empty list
    /// returns true and does nothing.
    /// </summary>
    internal bool RefreshSpec_(string ruleIds, string replaceDtName = "", string replaceFldNames="")
    {
        if (string.IsNullOrEmpty(ruleIds))
            return true;

        try
        {
            ClearValuesAndFilter();
            string[] ids = ruleIds.Split(',');
            // For "a,b,c" the first id opens an "in" filter and the loop appends b and c.
            MainTable.SetFilter("RuleId", ids[0],  "in");

            for (int i = 1; i < ids.Length; i++)
                MainTable.AddValue2Filter("RuleId", ids[i]);

            MainTable.SetFilter("RuleType", 1);

            if (!GetList())
                return false;

            cRuleUpd rule = null;
            List<cRuleUpd> lst = new List<cRuleUpd>();
            // All rules are built before any Update runs. Update calls SetBO, and SetBO's
            // ClearValues would wipe the main rows that GetBO(i) reads.
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                rule = GetBO(i);
                lst.Add(rule);
            }

            for (int i = 0; i < lst.Count; i++)
            {
                rule = lst[i];
                // Each Update uses its own transaction, so a failure stops the loop and leaves
                // earlier rules already saved.
                if (!Update(ref rule, null, replaceDtName, replaceFldNames))
                    return false;
            }

            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in cRuleUpd.RefreshSpec_: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    
    /// <summary>
    /// 根据规则Id，获取设置项
    /// </summary>
    /// <returns></returns>
    internal  cURule_SetManner getSetMannerById(string ruleId) {
        // Only the fill-settings table is queried; the main and target tables are not read.
        BOTable rtbl = SubTable("ES_URuleFill");

        rtbl.ClearValuesAndFilter();

        rtbl.SetFilter("RuleId", ruleId);

        // A failed query throws through ThrowError instead of returning a value.
        if (!rtbl.GetList(false))
            ThrowError(rtbl.ErrInfo);

        // A bare rule carrying only RuleId is enough for GetSetManner_ to match the rows.
        cRuleUpd rule = new cRuleUpd();
        rule.RuleId = ruleId;
        GetSetManner_(ref rule);

        return rule.SetManner;
    }

    /// <summary>
    /// Returns null on a failed query or an exception; the error is recorded either way.
    /// </summary>
    public  cRuleUpds GetList(string ruleIds, bool containDisabled=false)
    {
        try
        {
            ClearValuesAndFilter();

            MainTable.SetFilterIn("RuleId", ruleIds);
            // Unless containDisabled is set, only rows whose Op is not like "9" are kept.
            if(!containDisabled)
                MainTable.SetFilter("Op", 9.ToString(),  "not like");

            if (!GetList())
                return null;

            cRuleUpds cs = new cRuleUpds();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                cRuleUpd rule = GetBO(i);

                cs.Add(rule);
            }

            return cs;
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }

    /// <summary>
    /// With existedRuleId, the new rule is replaced by the stored one. Its RtId then stays as
    /// stored, and ExistsInDB leads to Update; otherwise the result is added under toRtId.
    /// </summary>
    internal cRuleBase ImportFromXml_(XmlElement xn,  string toRtId, string existedRuleId = "")
    {
        cRuleUpd rule = new cRuleUpd();
        rule.RtId = toRtId;

        if (!string.IsNullOrEmpty(existedRuleId))
        {
            rule = GetOne(existedRuleId);
            if (rule == null)
                return null;
        }

        rule.RuleName = Pubfunc.getNodeAttr(xn, "RuleName");
        // A missing numeric attribute reads as 0, and a missing flag reads as false.
        rule.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(xn, "RuleType", 0);
        rule.FilterCond = Pubfunc.getNodeAttr(xn, "FilterCond");
        rule.ExecCond = Pubfunc.getNodeAttr(xn, "ExecCond");
        rule.Op = Pubfunc.getNodeAttr(xn, "Op");
        rule.AppOrder = Pubfunc.getNodeAttr(xn, "AppOrder", 0);

        rule.DbType = (DBMSTypes)Pubfunc.getNodeAttr(xn, "DBType", 0);
        rule.AppHide = Pubfunc.getNodeAttr(xn, "AppHide", 0) != 0;
        rule.AppMenu = Pubfunc.getNodeAttr(xn, "AppMenu", 0) != 0;
        rule.AppVBA = Pubfunc.getNodeAttr(xn, "AppVBA", 0) != 0;
        rule.UseIsNull = Pubfunc.getNodeAttr(xn, "UseIsNull", 0) != 0;
        rule.UpdTmpCase = Pubfunc.getNodeAttr(xn, "UpdTmpCase", 0) != 0;
        rule.UpdWfHisData = Pubfunc.getNodeAttr(xn, "UpdWfHisData", 0) != 0;

        rule.NotTriggerWi = Pubfunc.getNodeAttr(xn, "NotTriggerWi", 0) != 0;
        rule.RuleRemark = Pubfunc.getNodeAttr(xn, "RuleRemark");
        rule.ReSave = Pubfunc.getNodeAttr(xn, "ReSave", 0) != 0;       
        
        rule.DtNameDest = Pubfunc.getNodeAttr(xn, "DtNameDest");

        //去supertable取这个目标表
        ESDBTableRepo tableRepo = new ESDBTableRepo();
        // The table lookup reuses this repository's database accessor.
        tableRepo.Connect(this.m_oDba);
        ESDBTable destTable = tableRepo.GetOne(rule.DtNameDest, true, false, false);
        // An unknown target table copies the table repository's error and aborts the import before
        // anything is saved.
        if (destTable == null)
        {
            SetErr(tableRepo.ErrInfo);
            return null;
        }

        rule.DtIdDest = destTable.Id;

        XmlElement xcs = (XmlElement)xn.SelectSingleNode("Manners");

        // Settings are matched against the destination table's fields, so DtIdDest and the field
        // list come from the same table.
        rule.SetManner.LoadFromConfigNode(xcs, destTable.Fields);


        rule.MakeDesc();

        bool r = false;
        if (rule.ExistsInDB)
        {
            r = Update(ref rule);
        }
        else
        {
            r = Add(ref rule);
        }

        if (!r)
            return null;

        return rule;
    }
}
