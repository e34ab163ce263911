/*
 * Maps web API writer rules between the repository's tables and cRuleWebApiWriter objects. Init_
 * declares two sub tables joined to the main table on RuleId: a one-to-one table for the
 * destination web API, join condition and data sets, and a one-to-many table of fill definitions.
 * Reads filter the main table, load rows, and then turn each row into an object with _GetBO, which
 * also scans both sub tables for rows with the same RuleId. Writes go the other way: OnSetBo_
 * clears the tables and refills them from one object, and Add or Update then save them inside a
 * transaction. XmlToRule builds or reloads a rule from XML and saves it through that same path.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;

public class cRuleWebApiWriterRepo : cRuleBaseRepo
{
    public cRuleWebApiWriterRepo() 
    { 
    }

    /// <summary>
    /// Adds this rule kind's tables on top of the base rule tables. Both sub tables declare a
    /// cascade delete action on RuleId, so one key links all three tables.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();

        AddSubTable("ES_RuleWebApiWriter", "ES_v_RuleWebApiWriter", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One);
        AddFldInSub("ES_RuleWebApiWriter", "RuleId", ESDataTypes.String, "", "", (int)20, true, CESEnum_SysId.none, false);
        AddFldInSub("ES_RuleWebApiWriter", "WebApiIdDest", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", (int)0, false, CESEnum_SysId.none);
        AddFldInSub("ES_RuleWebApiWriter", "DistinctFromSelf", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", (int)0, false, CESEnum_SysId.none);
        AddFldInSub("ES_RuleWebApiWriter", "SDts", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", (int)1000, false, CESEnum_SysId.none);
        AddFldInSub("ES_RuleWebApiWriter", "JoinCond", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", (int)4000, false, CESEnum_SysId.none);
        AddFldInSub("ES_RuleWebApiWriter", "UpdTime", ESDataTypes.DBTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", (int)0, false, CESEnum_SysId.none);
        AddFldInSub("ES_RuleWebApiWriter", "WebApiNameDest", ESDataTypes.String, "", "", (int)0, false, CESEnum_SysId.none, true, "");

        AddFk("ES_RuleWebApiWriter", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);

        // The fill table is read through the view ES_v_URuleFillApi. The columns added with a
        // trailing true (TabType, ApiTid, FldName, TabName, BaseType) are read by _GetBO but never
        // set by OnSetBo_.
        AddSubTable("ES_URuleFillRt", "ES_v_URuleFillApi", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_URuleFillRt", "RuleId", ESDataTypes.String, "", "", (int)20, false, CESEnum_SysId.none, false);
        AddFldInSub("ES_URuleFillRt", "RtfIdDest", ESDataTypes.Int, "", "", (int)0, false, CESEnum_SysId.none, false, "");
        AddFldInSub("ES_URuleFillRt", "Expr", ESDataTypes.String, "", "", (int)3000, false, CESEnum_SysId.none);
        AddFldInSub("ES_URuleFillRt", "TabType", ESDataTypes.Int, "", "", (int)0, false, CESEnum_SysId.none, true, "");
        AddFldInSub("ES_URuleFillRt", "ApiTid", ESDataTypes.Int, "", "", (int)0, false, CESEnum_SysId.none, true, "");
        AddFldInSub("ES_URuleFillRt", "FldName", ESDataTypes.String, "", "", (int)0, false, CESEnum_SysId.none, true, "");
        AddFldInSub("ES_URuleFillRt", "TabName", ESDataTypes.String, "", "", (int)0, false, CESEnum_SysId.none, true, "");
        AddFldInSub("ES_URuleFillRt", "BaseType", ESDataTypes.Int, "", "", (int)0, false, CESEnum_SysId.none, true, "");
        AddFldInSub("ES_URuleFillRt", "UpdTime", ESDataTypes.DBTime, "", "", (int)0, false, CESEnum_SysId.none);
        AddFk("ES_URuleFillRt", "RuleId", "RuleId", BOSet.Enum_DelAction.cascade);
    }

    protected override void GetBO_()
    {
        base.GetBO_();
    }
    /// <summary>
    /// Builds a rule from main-table row rowIdx. The base part comes from _GetBO0. Each loop scans
    /// the whole sub table and keeps only rows whose RuleId equals the rule's, so it works when
    /// several rules are loaded at once, as in GetList. ExistsInDB is set so that XmlToRule updates
    /// such a rule instead of adding it.
    /// </summary>
    cRuleWebApiWriter _GetBO(int rowIdx = 0)
    {
        cRuleWebApiWriter rules = new cRuleWebApiWriter();
        rules.ExistsInDB = true;

        // _GetBO0 takes the base type by ref, so the object goes in through a cRuleBase local that
        // is the same instance as rules.
        cRuleBase ruleBase = rules;
        base._GetBO0(ref ruleBase, rowIdx);
        BOTable sbt = null;

        sbt = SubTable("ES_RuleWebApiWriter");
        for (int i = 0; i < sbt.RecordNum; i++)
        {
            if (sbt.GetFldValue<string>("RuleId", i) != rules.RuleId)
            {
                continue;
            }

            rules.WebApiIdDest = sbt.GetFldValue<int>("WebApiIdDest", i);

            // Stored as an int: only 1 reads as true, and any other value reads as false.
            rules.DistinctFromSelf = sbt.GetFldValue<int>("DistinctFromSelf", i) == 1;
            rules.WebApiNameDest = sbt.GetFldValue<string>("WebApiNameDest", i);
            rules.Dts = sbt.GetFldValue<string>("SDts", i);
            rules.JoinCond = sbt.GetFldValue<string>("JoinCond", i);

            // One-to-one table: the first matching row wins and the loop stops.
            break;
        }

        sbt = SubTable("ES_URuleFillRt");
        CESType_RuleFillApi_Req rt = null;
        for (int i = 0; i < sbt.RecordNum; i++)
        {
            if (sbt.GetFldValue<string>("RuleId", i) != rules.RuleId)
            {
                continue;
            }
            rt = new CESType_RuleFillApi_Req();
            rt.WebApiApiFIdDest = sbt.GetFldValue<int>("RtfIdDest", i);

            rt.Expr = sbt.GetFldValue<string>("Expr", i);
            rt.WebApiApiTIdDest = sbt.GetFldValue<int>("ApiTid", i);
            rt.TabType = (CESEnum_WebApiTabType)sbt.GetFldValue<int>("TabType", i);
            rt.WebApiFldName = sbt.GetFldValue<string>("FldName", i);
            rt.m_sTabName = sbt.GetFldValue<string>("TabName", i);
            rt.BaseType = (CESEnum_BaseType)sbt.GetFldValue<int>("BaseType", i);

            // Each fill definition is keyed by its destination field id as text; for example,
            // field 37 goes under key "37".
            rules.FillManner.Add(rt.WebApiApiFIdDest.ToString(), rt, rt.WebApiApiFIdDest);
        }

        return rules;
    }

    protected override void SetBO_()
    {
        base.SetBO_();
    }

    /// <summary>
    /// Copies a rule into the tables for saving. ClearValues drops any loaded records first, so
    /// anything read earlier must already have been turned into objects. Only row 0 of the
    /// one-to-one table is written. Fill row i comes from FillManner item i, and only RuleId
    /// (passed with OldId), RtfIdDest and Expr are set.
    /// </summary>
    void OnSetBo_(cRuleWebApiWriter x)
    {
        ClearValues();

        //通用信息
        _SetBO0(x);

        int rowIdx = 0;

        // 保存规则约定到ES_RuleWebApiWriter表
        BOTable sbt = SubTable("ES_RuleWebApiWriter");
        sbt.SetFldValue("RuleId", x.RuleId, x.OldId, rowIdx);

        sbt.SetFldValue("WebApiIdDest", x.WebApiIdDest);

        sbt.SetFldValue("DistinctFromSelf", x.DistinctFromSelf ? 1 : 0);
        sbt.SetFldValue("SDts", x.Dts);
        sbt.SetFldValue("JoinCond", x.JoinCond);
        // 保存填报定义到ES_URuleFillRt表
        sbt = SubTable("ES_URuleFillRt");
        CESType_RuleFillApi_Req rt = null;
        for (int i = 0; i < x.FillManner.Count; i++)
        {
            rt = x.FillManner.Item(i);
            sbt.SetFldValue("RuleId", x.RuleId, x.OldId, i);
            sbt.SetFldValue("RtfIdDest", rt.WebApiApiFIdDest, i);
            sbt.SetFldValue("Expr", rt.Expr, i);

        }
    }

    /// <summary>
    /// Inserts a new rule. PrepareSave_ and MakeRuleSpec run and are checked before any table is
    /// filled or a transaction begins, so a spec error returns false without touching the database.
    /// When dba is given, the repository first joins that caller's transaction. After a successful
    /// commit the object is refreshed from the database. The finally block passes flag, set through
    /// BeginTrans, to EndTrans on every exit, including early returns and exceptions.
    /// </summary>
    public bool Add(ref cRuleWebApiWriter x, IDBAccessor dba = null)
    {
        bool flag = false;
        try
        {
            if (dba != null) { JoinTrans(dba); }
            x.ErrInfo.Reset();
            cRuleBase rules = x;
            PrepareSave_(ref rules);
            // Add passes no replacement names here; Update forwards its replaceDtName and
            // replaceFldNames in the same spot.
            x.RuleSpec = x.MakeRuleSpec(m_oConnState, "", "");
            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            OnSetBo_(x);

            BeginTrans(ref flag);

            if (Add(false) == false)
            {
                return false;
            }

            this.LogAction(85901, GetErrMsg(85902, new string[] { x.RuleName }));

            bool ret = CommitTrans(ref flag);
            if (ret)
                x.RefreshByDB_();

            return ret;
        }
        catch (System.Exception e)
        {
            SetErr("Error in cRuleWebApiWriter.Add: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }


    /// <summary>
    /// Loads one rule by id from main-table row 0 and returns null when no row is found. With
    /// getDestWebApi, the destination web API is also loaded through a separate ESWebApiRepo on
    /// this repository's connection state.
    /// </summary>
    public cRuleWebApiWriter GetOne(string id, bool getDestWebApi = false)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RuleId", id);

        if (!GetOne(false))
        {
            return null;
        }

        cRuleWebApiWriter rule = _GetBO();

        if (getDestWebApi)
        {
            ESWebApiRepo webRepo = new ESWebApiRepo();
            webRepo.Connect(this.m_oConnState);
            rule.WebApiDest = webRepo.GetOne(rule.WebApiIdDest, true);
        }

        return rule;
    }

    /// <summary>
    /// Both filters apply to the same query, so a rule is found only when its name and RtId both
    /// match.
    /// </summary>
    public cRuleWebApiWriter GetOne(string name, string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RuleName", name);

        MainTable.SetFilter("RtId", rtId);

        if (!GetOne(false))
        {
            return null;
        }

        return _GetBO();
    }


    /// <summary>
    /// Deletes the rule by id inside a transaction and logs the action. Init_ declares both sub
    /// tables with a cascade delete action on RuleId. An exception sets the error and returns
    /// false, and EndTrans in finally always runs.
    /// </summary>
    public bool Delete(string ruleId)
    {
        bool flag = false;

        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("RuleId", ruleId);
            this.BeginTrans(ref flag);

            if (!this.Delete(true, false))
            {
                return false;
            }
            this.LogAction(85903, this.GetErrMsg(85904, new string[]
            {
                ruleId
            }));

            return this.CommitTrans(ref flag);
        }
        catch (System.Exception e)
        {
            SetErr("Error in cRuleWebApiWriter.Delete: " + e.Message, CESEnum_ErrType.Customed);
            return false;            
        }
        finally
        {
            this.EndTrans(flag);
        }
    }



    /// <summary>
    /// Follows the same order as Add but saves with Update. replaceDtName and replaceFldNames go
    /// into MakeRuleSpec, which is how RefreshSpec_ passes its rnDts and rnFieldNames through.
    /// </summary>
    public bool Update(ref cRuleWebApiWriter x, CLDBCommon.IDBAccessor dba = null
        , string replaceDtName = "", string replaceFldNames = "")
    {
        bool flag = false;

        try
        {
            if (dba != null) { JoinTrans(dba); }
            x.ErrInfo.Reset();
            cRuleBase rules = x;
            PrepareSave_(ref rules);
            x.RuleSpec = x.MakeRuleSpec(m_oConnState, replaceDtName, replaceFldNames);

            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            OnSetBo_(x);

            BeginTrans(ref flag);

            if (!Update(false, "", false, ""))
            {
                return false;
            }

            this.LogAction(85905, GetErrMsg(85906, new string[] { x.RuleName }));

            bool ret = CommitTrans(ref flag);
            if (ret)
                x.RefreshByDB_();

            return ret;

        }
        catch (System.Exception e)
        {
            SetErr("Error in cRuleWebApiWriter.Update: " + e.Message, CESEnum_ErrType.Customed);
            return false;
            
        }
        finally
        {
            EndTrans(flag);
        }
    }

    //刷新规则定义
    internal bool RefreshSpec_(string ws, string rnDts = "", string rnFieldNames = "")
    {
        // An empty id list means there is nothing to refresh and counts as success.
        if (string.IsNullOrEmpty(ws)) { return true; }

        try
        {
            this.ClearValuesAndFilter();
            // ws is a comma-separated id list: "A,B,C" sets an in-filter with A, then adds B and C
            // to it. Only rows with RuleType 14 are kept as well.
            string[] ruleIds = ws.Split(',');
            this.MainTable.SetFilter("RuleId", ruleIds[0], "in");
            for (int i = 1; i < ruleIds.Length; i++)
            {
                this.MainTable.AddValue2Filter("RuleId", ruleIds[i]);
            }
            this.MainTable.SetFilter("RuleType", 14);

            if (!GetList(true))
            {
                return false;
            }
            cRuleWebApiWriter rule = null;
            List<cRuleWebApiWriter> rules = new List<cRuleWebApiWriter>();
            // Every row is turned into an object before the first Update, because Update calls
            // OnSetBo_, which clears the loaded tables; reading and updating in one loop would
            // read cleared rows.
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                rule = this._GetBO(i);
                rules.Add(rule);
            }

            for (int i = 0; i < rules.Count; i++)
            {
                rule = rules[i];

                // Each rule is saved by its own Update call. The first failure stops the loop and
                // returns false, and the rules after it are left untouched.
                if (!this.Update(ref rule, null, rnDts, rnFieldNames))
                {
                    return false;
                }
            }
            return true;
        }
        catch (System.Exception er)
        {
            SetErr("Error in cRuleWebApiWriter.RefreshSpec_: " + er.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }


    /// <summary>
    /// Lists rules, optionally limited to the ids given as one string to SetFilterIn. Unless
    /// containDisabled is true, rows whose Op matches "9" under a not-like filter are left out.
    /// Returns null on a load failure or an exception.
    /// </summary>
    public cRuleWebApiWriters GetList(string ruleIds = "", bool containDisabled = false)
    {

        try
        {
            this.ClearValuesAndFilter();
            if (!string.IsNullOrEmpty(ruleIds))
            {
                this.MainTable.SetFilterIn("RuleId", ruleIds);
            }
            if (!containDisabled)
            {
                this.MainTable.SetFilter("Op", 9.ToString(), "not like");
            }
            if (!this.GetList(true))
            {
                return null;
            }
            cRuleWebApiWriters rules = new cRuleWebApiWriters();
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                rules.Add(_GetBO(i));
            }
            return rules;
        }
        catch (System.Exception e)
        {
            SetErr("Error in cRuleWebApiWriter.GetList:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    internal cRuleWebApiWriters GetRefRules(int webApiId)
    {
        try
        {
            this.ClearValuesAndFilter();

            BOTable subT = this.SubTable("ES_RuleWebApiWriter");
            // The filter is on the one-to-one sub table's WebApiIdDest, not on the main table, so
            // the result is the rules that write to this web API.
            subT.SetFilter("WebApiIdDest", webApiId);

            if (!this.GetList(false))
            {
                return null;
            }

            cRuleWebApiWriters rules = new cRuleWebApiWriters();
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                rules.Add(_GetBO(i));
            }
            return rules;
        }
        catch (System.Exception e)
        {
            SetErr("Error in cRuleWebApiWriter.GetRefRules:" + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Creates or updates a rule from an XML element. All web APIs are loaded first so that the
    /// names in the XML can be turned into ids. With a ruleId, the stored rule is loaded and its
    /// fields overwritten; that object replaces the one that received rtId, so rtId is not applied
    /// to it. Returns null if the rule is not found, the destination name is unknown, or the save
    /// fails.
    /// </summary>
    internal cRuleBase XmlToRule(XmlElement root, string rtId, string ruleId = "")
    {
        //生成规则前，取得webapi定义
        ESWebApis webs;

        ESWebApiRepo webRepo = new ESWebApiRepo();
        webRepo.Connect(this.st);

        CESType_FilterWebApi filter = new CESType_FilterWebApi();
        webs = webRepo.GetAll(filter, true);

        cRuleWebApiWriter rule = new cRuleWebApiWriter();
        rule.RtId = rtId;

        if (!string.IsNullOrEmpty(ruleId))
        {
            rule = this.GetOne(ruleId);
            if (rule == null) return null;
        }

        rule.RuleName = Pubfunc.getNodeAttr(root, "RuleName", "");
        rule.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(root, "RuleType", 0);
        rule.FilterCond = Pubfunc.getNodeAttr(root, "FilterCond", "");

        rule.ExecCond = Pubfunc.getNodeAttr(root, "ExecCond", "");
        rule.JoinCond = Pubfunc.getNodeAttr(root, "JoinCond", "");
        rule.Dts = Pubfunc.getNodeAttr(root, "DTs", "");

        rule.Op = Pubfunc.getNodeAttr(root, "Op", "");
        rule.AppOrder = Pubfunc.getNodeAttr(root, "AppOrder", 0);

        rule.DbType = (CLDBCommon.DBMSTypes)Pubfunc.getNodeAttr(root, "DBType", 0);

        // Flag attributes are integers, and any non-zero value means true.
        rule.AppHide = (Pubfunc.getNodeAttr(root, "AppHide", 0) != 0);
        rule.AppMenu = (Pubfunc.getNodeAttr(root, "AppMenu", 0) != 0);
        rule.AppVBA = (Pubfunc.getNodeAttr(root, "AppVBA", 0) != 0);

        rule.UseIsNull = (Pubfunc.getNodeAttr(root, "UseIsNull", 0) != 0);


        rule.WebApiNameDest = Pubfunc.getNodeAttr(root, "WebApiNameDest", "");

        // The destination is matched by name. An unknown name stops the import with error 6260
        // before any fill definitions are read.
        if (webs.Item(rule.WebApiNameDest) != null)
        {        
            rule.WebApiIdDest = webs.Item(rule.WebApiNameDest).Id;
        }
        else
        {
            SetErr("Error in " +
                    ResourceExternal.ErrMsg(6260, new string[] { "WebApiNameDest: " + rule.WebApiNameDest }), CESEnum_ErrType.Customed);
            return null;
        }

        rule.RuleRemark = Pubfunc.getNodeAttr(root, "RuleRemark", "");


        rule.DistinctFromSelf = (Pubfunc.getNodeAttr(root, "DistinctFromSelf", 0) != 0);
        //有些是Manners，有些是MannersReq，兼容
        XmlNode manners = root.SelectSingleNode("Manners");
        if (manners == null)
            manners = root.SelectSingleNode("MannersReq");
        XmlElement mannersEle = (XmlElement)manners;
        String fldName = "";

        // Fill definitions are replaced, not merged, so a reloaded rule keeps only what the XML
        // lists.
        rule.FillManner.Clear();
        CESEnum_BaseType baseType = CESEnum_BaseType.esBaseTypeString;
        foreach (XmlElement ele in mannersEle.ChildNodes)
        {
            fldName = Pubfunc.getNodeAttr(ele, "FldName", "");
            // GetApiFId maps the table and field names to a field id under the destination API and
            // reports the base type through baseType. An id of 0 means no match and the entry is
            // dropped, so a FldName the API lacks leaves no fill row.
            int n = webs.GetApiFId(rule.WebApiIdDest, Pubfunc.getNodeAttr(ele, "TabName", ""), fldName, ref baseType);
            if (n == 0)
            {
                continue;
            }
            rule.FillManner.Add(n, fldName, Pubfunc.getNodeAttr(ele, "expr", ""), baseType);

        }
        // Descriptions are rebuilt only after the fill list is complete, first for the fill list
        // and then for the whole rule.
        rule.FillManner.MakeDesc();
        
        rule.MakeDesc();
       
            bool ret = false;
            // _GetBO sets ExistsInDB on a rule loaded by GetOne, so a loaded rule is updated and a
            // fresh one is added.
            if (rule.ExistsInDB)
            {
                ret = Update(ref rule);
            }
            else
            {
                ret = Add(ref rule);
            }

            if (!ret)
                return null;
            return rule;
        
    }
}
