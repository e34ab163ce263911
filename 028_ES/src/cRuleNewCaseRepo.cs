/*
 * Maps cRuleNewCase rule objects to and from database tables and runs their add, update, delete,
 * fetch and XML import operations. Init_ adds two sub-tables to the base rule tables: a one-to-one
 * table of new-case settings and a one-to-many table of fill rows. Both are linked to the main
 * table by RuleId with cascade delete. Reads go through GetOne or GetList, which filter MainTable,
 * load records and then call _GetBO to build objects. Writes go through Add or Update, which
 * prepare the object, rebuild its spec, copy it into the tables with _SetBO, and then save and log
 * inside a transaction. ImportRule and RefreshSpec_ reuse these same write paths.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using ClESRule;
using System.Xml;

/// <summary>
/// This class is to access ESRuleNewCase and related tables
/// </summary>
public class cRuleNewCaseRepo : cRuleBaseRepo
{
    public cRuleNewCaseRepo() : base() { }

    #region boset
    /// <summary>
    /// Calls the base setup first so the shared rule tables exist before the new-case sub-tables
    /// and their foreign keys are attached to them.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();

        #region ES_RuleNewCase
        // Registers the settings sub-table over the view ES_v_RuleNewCase as a one-to-one child
        // saved by add-or-update; _GetBO reads only the first row matching a rule and _SetBO
        // writes row 0.
        AddSubTable(ESDBNames.Table_RuleNewCase,
            "ES_v_RuleNewCase",
            "",
            "",
            true,
            BOSet.Enum_SaveAction.add_upd,
            BOSet.Enum_RelaType.One2One);

        // RuleId is the only settings field registered with the last flag set to true, and it is
        // also the column the foreign key below links on.
        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_RuleId,
            CLDBCommon.ESDataTypes.String,
            "",
            "",
            20,
            true);

        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_RtIdDest,
            CLDBCommon.ESDataTypes.String,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",
            20,
            false);

        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_FillerType,
            CLDBCommon.ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",
            0,
            false);

        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_FillerRtfId,
            CLDBCommon.ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",
            0,
            false);
        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_IfQuickOpen,
            CLDBCommon.ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",
            0,
            false);

        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_AutoCommit,
            CLDBCommon.ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",
            0,
            false);

        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_DistinctFromSelf,
            CLDBCommon.ESDataTypes.Int,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",
            0,
            false);
        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_IsDistinct,
            CLDBCommon.ESDataTypes.Int,
            "",
            "",
            0,
            false);

        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_UpdTime,
            CLDBCommon.ESDataTypes.LargeTime,
            GetDisplayName(Enum_DispName.ES_HomeInfo_Id),
            "",
            0,
            false);

        // RtNameDest is read back in _GetBO, but _SetBO never sets it.
        AddFldInSub(ESDBNames.Table_RuleNewCase,
            ESDBNames.Fld_RtNameDest,
            CLDBCommon.ESDataTypes.String,
            "",
            "",
            0,
            false,
            CESEnum_SysId.none,
            true);

        // Links this table's RuleId to the main table's RuleId, declared to cascade on delete.
        this.AddFk(ESDBNames.Table_RuleNewCase, "RuleId", "RuleId",
            BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        #endregion

        #region ES_URuleFillRt
        // Registers the fill sub-table as one-to-many: one row per entry in the rule's FillManner,
        // each tied to the rule by RuleId.
        AddSubTable(ESDBNames.Table_URuleFillRt,
            "ES_v_URuleFillRt",
            "",
            "",
            true,
            BOSet.Enum_SaveAction.add_upd,
            BOSet.Enum_RelaType.One2Many);

        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_RuleId,
            CLDBCommon.ESDataTypes.String,
            "",
            "",
            20,
            false);

        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_RtfIdDest,
            CLDBCommon.ESDataTypes.Int,
            "",
            "",
            0,
            false);
        // Fill expressions are stored as strings of up to 3000 characters.
        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_Expr, 
            CLDBCommon.ESDataTypes.String, 
            "", 
            "", 
            3000, 
            false);

        AddFldInSub(ESDBNames.Table_URuleFillRt, 
            ESDBNames.Fld_IfIndex, 
            CLDBCommon.ESDataTypes.Int, 
            "", 
            "", 
            0, 
            false);

        // FldName, BaseType, RttId, Style and RtfNo are registered with the extra trailing
        // arguments. _GetBO reads all but RtfNo, and _SetBO writes none of them.
        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_FldName,
            CLDBCommon.ESDataTypes.String,
            "",
            "",
            0,
            false,
            CESEnum_SysId.none,
            true);

        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_BaseType,
            CLDBCommon.ESDataTypes.Int,
            "",
            "",
            0,
            false,
            CESEnum_SysId.none,
            true);
        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_RttId,
            CLDBCommon.ESDataTypes.Int,
            "",
            "",
            0,
            false,
            CESEnum_SysId.none,
            true);
        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_Style,
            CLDBCommon.ESDataTypes.Int,
            "",
            "",
            0,
            false,
            CESEnum_SysId.none,
            true);
        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_RtfNo,
            CLDBCommon.ESDataTypes.Int,
            "",
            "",
            0,
            false,
            CESEnum_SysId.none,
            true);

        AddFldInSub(ESDBNames.Table_URuleFillRt,
            ESDBNames.Fld_UpdTime,
            CLDBCommon.ESDataTypes.LargeTime,
            "",
            "",
            0,
            false);
        // Same cascade link as the settings table, so fill rows are tied to their rule's main row
        // by RuleId.
        this.AddFk(ESDBNames.Table_URuleFillRt, 
            ESDBNames.Fld_RuleId, 
            ESDBNames.Fld_RuleId,
            BOSet.Enum_DelAction.cascade, 
            BOSet.Enum_DelAction.none);
        #endregion
    }
    #endregion

    #region zubojt
    /// <summary>
    /// Only defers to the base; the object mapping lives in the private _GetBO.
    /// </summary>
    protected override void GetBO_()
    {
        base.GetBO_();
    }
    /// <summary>
    /// x must be the final one
    /// </summary>
    /// <param name="index"></param>
    /// <returns>cRuleNewCase</returns>
    private cRuleNewCase _GetBO(int index = 0)
    {
        // Builds the rule for the main-table record at index. _GetBO0 fills the common fields
        // first so RuleId is known. Both sub-tables are then scanned for rows with that RuleId,
        // because after a list load they hold rows for every loaded rule.
        cRuleNewCase x = new cRuleNewCase();
        // Marked as loaded so that ImportRule, which receives this object through GetOne, takes
        // the Update path instead of Add.
        x.ExistsInDB = true;
        //first let base class retrieve
        cRuleBase s = (cRuleBase)x;
        // The cast refers to the same object, so _GetBO0 fills the common fields of x directly.
        _GetBO0(ref s,index);
        //then self
        BOTable tb = null;
        tb = SubTable(ESDBNames.Table_RuleNewCase);
        //retrieve writable field of main table
        for (int i = 0; i < tb.RecordNum; i++)
        {
            // Skips settings rows that belong to other rules loaded in the same batch.
            if (tb.GetFldValue<string>(ESDBNames.Fld_RuleId, i) != x.RuleId) { continue; }
            x.RtIdDest = tb.GetFldValue<string>(ESDBNames.Fld_RtIdDest, i);
            x.FillerType = tb.GetFldValue<int>(ESDBNames.Fld_FillerType, i);
            x.FillerRtfId = tb.GetFldValue<int>(ESDBNames.Fld_FillerRtfId, i);
            // Flags are stored as integers and only an exact 1 becomes true; a stored 2 reads back
            // as false.
            x.IfQuickOpen = tb.GetFldValue<int>(ESDBNames.Fld_IfQuickOpen, i) == 1;
            x.AutoCommit = tb.GetFldValue<int>(ESDBNames.Fld_AutoCommit, i) == 1;
            x.DistinctFromSelf = tb.GetFldValue<int>(ESDBNames.Fld_DistinctFromSelf, i) == 1;
            x.IsDistinct = tb.GetFldValue<int>(ESDBNames.Fld_IsDistinct, i) == 1;
            //aux
            x.RtNameDest = tb.GetFldValue<string>(ESDBNames.Fld_RtNameDest, i);

            //stop loop since only one is expected
            break;
        }

        //sub table 2
        tb = SubTable(ESDBNames.Table_URuleFillRt);
            
        CESType_URuleFillRt ftr = null;
        for (int i = 0; i < tb.RecordNum; i++)
        {
            // Same per-rule filter; each matching fill row becomes one FillManner entry.
            if (tb.GetFldValue<string>(ESDBNames.Fld_RuleId, i) != x.RuleId) { continue; }
            ftr = new CESType_URuleFillRt();
            ftr.RtfIdDest = tb.GetFldValue<int>(ESDBNames.Fld_RtfIdDest, i);
            ftr.Expr = tb.GetFldValue<string>(ESDBNames.Fld_Expr, i);
            ftr.IfIndex = tb.GetFldValue<int>(ESDBNames.Fld_IfIndex, i) == 1;
            ftr.FldName = tb.GetFldValue<string>(ESDBNames.Fld_FldName, i);
            ftr.BaseType = (CESEnum_BaseType)tb.GetFldValue<int>(ESDBNames.Fld_BaseType, i);
            ftr.RttId = tb.GetFldValue<int>(ESDBNames.Fld_RttId, i);
            ftr.Style = (CESEnum_TabStyle)tb.GetFldValue<int>(ESDBNames.Fld_Style, i);
            // Entries are keyed by the destination field id as text; for example, RtfIdDest 57 is
            // stored under "57" with 57 as the second key.
            x.FillManner.Add(ftr.RtfIdDest.ToString(), ftr, ftr.RtfIdDest);
        }

        // If no sub-table rows match, the rule still comes back with default settings and an empty
        // FillManner.
        return x;
    }
    /// <summary>
    /// Only defers to the base; the object-to-table copy is done by the private _SetBO.
    /// </summary>
    protected override void SetBO_()
    {
        base.SetBO_();
    }
    /// <summary>
    /// Clears all table values first so rows from an earlier load or save are not written again.
    /// _SetBO0 then writes the common fields, followed by row 0 of the settings table and one fill
    /// row per entry.
    /// </summary>
    private void _SetBO(cRuleNewCase x)
    {
        //clear existing field values first
        ClearValues();
        //first let base class manage common fields
        _SetBO0(x);
        //for first sub-table in relationship
        int index = 0;
        BOTable tb = SubTable(ESDBNames.Table_RuleNewCase);
        //now let me manage writable fields
        tb.SetFldValue(ESDBNames.Fld_RuleId, x.RuleId, x.OldId, index);
        tb.SetFldValue(ESDBNames.Fld_RtIdDest, x.RtIdDest);
        tb.SetFldValue(ESDBNames.Fld_FillerType, x.FillerType);
        tb.SetFldValue(ESDBNames.Fld_FillerRtfId, x.FillerRtfId);
        // Booleans are written as 1 or 0, which matches the == 1 test in _GetBO.
        tb.SetFldValue(ESDBNames.Fld_IfQuickOpen, x.IfQuickOpen ? 1 : 0);
        tb.SetFldValue(ESDBNames.Fld_AutoCommit, x.AutoCommit ? 1 : 0);
        tb.SetFldValue(ESDBNames.Fld_DistinctFromSelf, x.DistinctFromSelf ? 1 : 0);
        tb.SetFldValue(ESDBNames.Fld_IsDistinct, x.IsDistinct ? 1 : 0);

        tb = SubTable(ESDBNames.Table_URuleFillRt);
        CESType_URuleFillRt ftr = null;
        // Writes fill row i for FillManner item i; only RuleId, RtfIdDest, Expr and IfIndex are
        // set here.
        for (int i = 0; i < x.FillManner.Count; i++)
        {
            ftr = x.FillManner.Item(i);

            tb.SetFldValue(ESDBNames.Fld_RuleId, x.RuleId, x.OldId, i);
            tb.SetFldValue(ESDBNames.Fld_RtfIdDest, ftr.RtfIdDest, i);
            tb.SetFldValue(ESDBNames.Fld_Expr, ftr.Expr, i);
            tb.SetFldValue(ESDBNames.Fld_IfIndex, ftr.IfIndex ? 1 : 0, i);
        }
    }
    #endregion

    #region task-specific function
    public bool Add(ref cRuleNewCase x, CLDBCommon.IDBAccessor dba = null)
    {
        // Records whether BeginTrans opened the transaction here; the finally block passes it to
        // EndTrans, so every early return after BeginTrans still reaches EndTrans.
        bool ifinner = false;
        try
        {
            // With a caller's accessor, the save joins that accessor's transaction instead of
            // standing alone.
            if (dba != null)
            { JoinTrans(dba); }

            // Errors are reset before preparing and building the spec, so HasError below reflects
            // only this call.
            x.ErrInfo.Reset();
            cRuleBase basex = (cRuleBase)x;
            this.PrepareSave_(ref basex);

            _CheckFillRtDataEncrypt(x);

            // Rebuilds the rule's spec from its current state before saving; any build problem is
            // recorded in ErrInfo.
            x.RuleSpec = x._specFactory(m_oConnState);

            // A preparation or spec error returns before any table values are set or a transaction
            // begins.
            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            //save to database
            _SetBO(x);
            // The transaction begins only after _SetBO has copied the object into the tables.
            BeginTrans(ref ifinner);
            // Calls the inherited BOSet insert; on false the method returns and EndTrans still
            // runs.
            if (!this.Add(false))
            {
                return false;
            }
            
            //log
            int lid = (int)Enum_LogDesc.ELOG_AddRuleDef;
            int lid2 = (int)Enum_LogDesc.ELOG_AddRuleDef_2;
            // The log entry is written before the commit and carries the rule name.
            LogAction(lid, GetErrMsg(lid2, x.RuleName), CESEnum_AppNo.ExcelClient,
                CESEnum_LogType.UserOperation);
            basex = (cRuleBase)x;
            // The object is refreshed from the database only when the commit succeeds.
            bool cmt = CommitTrans(ref ifinner);
            if (cmt)
            { basex.RefreshByDB_(); }
            return cmt;
        }
        catch (System.Exception ex)
        {
            // Any exception becomes a custom error on the repository and a false result.
            SetErr("Error in cRuleNewCase.Add: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(ifinner);
        }
    }
    /// <summary>
    /// 根据规则id
    /// 获取规则对象
    /// </summary>
    /// <param name="id">规则id</param>
    /// <param name="getMoreInfo2Export">是否详细导出</param>
    /// <returns></returns>
    public cRuleNewCase GetOne(string id,bool getMoreInfo2Export=false)
    {
        // The repository keeps filters and loaded rows between calls, so each lookup clears them
        // first.
        ClearValuesAndFilter();

        MainTable.SetFilter(ESDBNames.Fld_RuleId, id);

        // Returns null when no rule has this id.
        if (!this.GetOne(false, "", "", true)) { return null; }

        // Builds the object from record 0, the first and only expected match.
        cRuleNewCase x = _GetBO();

        //如果是导出
        if (getMoreInfo2Export)
        {
            //获取更多信息
            _getMoreInfo0(ref x);
        }
        return x;
    }
    /// <summary>
    /// Looks up a rule by name within one table id; the object is returned without the extra export
    /// names.
    /// </summary>
    public cRuleNewCase GetOne(string name, string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter(ESDBNames.Fld_RuleName, name);
        MainTable.SetFilter(ESDBNames.Fld_RtId, rtId);

        if (!this.GetOne(false, "", "", true)) { return null; }

        return _GetBO();
    }
    /// <summary>
    /// Deletes by rule id inside a transaction and logs the id.
    /// </summary>
    public bool Delete(string ruleId)
    {
        bool ifinner = false;
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter(ESDBNames.Fld_RuleId, ruleId);

            BeginTrans(ref ifinner);
            // Inherited delete on the filtered rule; the sub-tables are declared with cascade
            // foreign keys to it.
            if (!this.Delete(true, false, true))
            {
                return false;
            }

            int lid = (int)Enum_LogDesc.ELOG_DelRuleDef;
            int lid2 = (int)Enum_LogDesc.ELOG_DelRuleDef_2;
            LogAction(lid, GetErrMsg(lid2, ruleId), CESEnum_AppNo.ExcelClient,
                CESEnum_LogType.UserOperation);

            // Logging happens before the commit; the commit result is the method result.
            return CommitTrans(ref ifinner);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in cRuleNewCase.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(ifinner);
        }

    }
    /// <summary>
    /// Follows the same steps as Add, but passes the replacement table and field names into the
    /// spec build and saves with the inherited Update.
    /// </summary>
    public bool Update(ref cRuleNewCase x, CLDBCommon.IDBAccessor dba = null, 
        string replaceDtName = "", string replaceFldNames="")
    {
        bool ifinner = false;
        try
        {
            if (dba != null)
            { JoinTrans(dba); }

            x.ErrInfo.Reset();
            cRuleBase basex = (cRuleBase)x;
            this.PrepareSave_(ref basex);

            _CheckFillRtDataEncrypt(x);

            // Passing replaceDtName and replaceFldNames lets the spec be rebuilt with renamed
            // tables or fields.
            x.RuleSpec = x._specFactory(m_oConnState, replaceDtName, replaceFldNames);

            if (x.ErrInfo.HasError())
            {
                SetErr(x.ErrInfo);
                return false;
            }

            //save to database
            _SetBO(x);
            BeginTrans(ref ifinner);
            if (!this.Update())
            {
                return false;
            }

            int lid = (int)Enum_LogDesc.ELOG_UptRuleDef;
            int lid2 = (int)Enum_LogDesc.ELOG_UptRuleDef_2;
            LogAction(lid, GetErrMsg(lid2, x.RuleName), CESEnum_AppNo.ExcelClient,
                CESEnum_LogType.UserOperation);


            basex = (cRuleBase)x;
            bool cmt = CommitTrans(ref ifinner);
            if (cmt)
            { basex.RefreshByDB_(); }
            return cmt;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in cRuleNewCase.Update: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(ifinner);
        }
    }
    /// <summary>
    /// Rebuilds and resaves the specs of the new-case rules in a comma-separated id list, applying
    /// optional name replacements; an empty list has nothing to do and counts as success.
    /// </summary>
    internal bool RefreshSpec_(string ruleIds, string replaceDtName="", string replaceFldNames="")
    {
        if (string.IsNullOrEmpty(ruleIds))
        {
            return true;
        }
        try
        {
            ClearValuesAndFilter();
            // For example, "R1,R2,R3" sets an "in" filter on R1 and then appends R2 and R3. Ids
            // are not trimmed, so in "R1, R2" the second id keeps its leading space.
            string[] ids = ruleIds.Split(',');
            MainTable.SetFilter(ESDBNames.Fld_RuleId, ids[0], "in");
            for (int i = 1; i < ids.Length; i++)
            {
                MainTable.AddValue2Filter(ESDBNames.Fld_RuleId, ids[i]);
            }
            // Restricts the load to new-case rules, so other rule types in the list are ignored.
            MainTable.SetFilter(ESDBNames.Fld_RuleType, (int)Enum_RuleType.eRuleNewCase);

            if (!GetList(true, false)) { return false; }

            cRuleNewCase x = null;
            List<cRuleNewCase> lst = new List<cRuleNewCase>();
            // All objects are built before any update, because Update calls _SetBO, which clears
            // and overwrites the loaded tables.
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                x = this._GetBO(i);
                lst.Add(x);
            }

            for(int i=0;i<lst.Count;i++)
            {
                x = lst[i];
                // Stops at the first failed update; rules already saved in earlier iterations are
                // not undone here.
                if (!Update(ref x,null, replaceDtName, replaceFldNames)) { return false; }
            }

            return true;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in cRuleNewCase.RefreshSpec_: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
    /// <summary>
    /// Returns the rules whose ids are in ruleIds, or null on failure or exception so callers can
    /// tell an error from an empty list.
    /// </summary>
    public cRuleNewCases GetList(string ruleIds, bool containDisabled=false)
    {

        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilterIn(ESDBNames.Fld_RuleId, ruleIds);
            if (!containDisabled)
            {
                // Unless containDisabled is set, rules whose Op matches "9" under a "not like"
                // filter are excluded.
                MainTable.SetFilter(ESDBNames.Fld_Op,
                    "9", "not like");
            }

            if (!GetList(true, false)) { return null; }

            cRuleNewCases lst = new cRuleNewCases();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                // Each main-table record i becomes one object, with its sub-table rows matched by
                // RuleId.
                lst.Add(this._GetBO(i));
            }
            return lst;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in cRuleNewCaseRepo.GetList:" + ex.Message,
                CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    /// <summary>
    /// Collects the filler field id and every fill destination id into one comma list. It then
    /// reads ES_v_Rtfs to attach table and field names, which are used when exporting.
    /// </summary>
    private void _getMoreInfo0(ref cRuleNewCase x)
    {
        string allrtfid = "";

        #region 取得相关单据字段
        // Zero means the rule has no filler field, so nothing is added for it.
        if (x.FillerRtfId != 0)
        {
            Pubfunc.f_appItemToList(
                x.FillerRtfId.ToString(), ref allrtfid, ",", false);
        }
        foreach (CESType_URuleFillRt ele in x.FillManner)
        {
            Pubfunc.f_appItemToList(
                ele.RtfIdDest.ToString(), ref allrtfid, ",", false);
        }
        #endregion

        #region 取得字段名和单据名
        // With no field ids collected there is nothing to look up.
        if (string.IsNullOrEmpty(allrtfid)) { return; }
        {
            // Uses a separate BOTable on the repository's connection, so the loaded rule tables
            // are left untouched.
            BOTable rft = new BOTable();

            rft.Connect(this.m_oDba);
            rft.SetTableName("ES_v_Rtfs");
            rft.AddField(ESDBNames.Fld_RtfId, ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            rft.AddField(ESDBNames.Fld_DtName, ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            rft.AddField(ESDBNames.Fld_FldName, ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
            rft.SetFilterIn(ESDBNames.Fld_RtfId, allrtfid);
            // A query failure is handed to ThrowError with the table's error info.
            if (!rft.GetList(false))
            { ThrowError(rft.ErrInfo); }
            if (rft.RecordNum == 0) { return; }

            int rftid = 0;
            string dtname = "";
            string fldname = "";
            for (int i = 0; i < rft.RecordNum; i++)
            {
                rftid = rft.GetFldValue<int>(ESDBNames.Fld_RtfId, i);
                dtname = rft.GetFldText(ESDBNames.Fld_DtName, i);
                fldname = rft.GetFldText(ESDBNames.Fld_FldName, i);
                // The filler field's name and table name go onto the rule itself.
                if (x.FillerRtfId == rftid)
                {
                    x.m_rtfName = fldname;
                    x.m_DTName = dtname;
                }

                // Sets DtName on the first fill entry with this destination id, then stops
                // scanning the entries.
                foreach (CESType_URuleFillRt ele in x.FillManner)
                {
                    if (ele.RtfIdDest == rftid)
                    {
                        ele.DtName = dtname;
                        break;
                    }
                }
            }

        #endregion
        }
    }
    /// <summary>
    /// Creates or overwrites a new-case rule from a Rule XML element. Without ruleId a new rule is
    /// made in rtId; with ruleId the stored rule is loaded and its fields are replaced from the
    /// XML.
    /// </summary>
    internal cRuleBase ImportRule(XmlElement ele, string rtId,string ruleId="")
    {
        cRuleNewCase x = new cRuleNewCase();
        x.RtId = rtId;

        #region get existing if any
        // When ruleId is given, the object created above (including its RtId) is replaced by the
        // loaded rule; an unknown id returns null.
        if (!string.IsNullOrEmpty(ruleId))
        {
            x = this.GetOne(ruleId);
            if (x == null) { return null; }
        }
        #endregion

        // Missing attributes fall back to an empty string or 0.
        x.RuleName = Pubfunc.getNodeAttr(ele, "RuleName", "");
        x.RuleType = (Enum_RuleType)Pubfunc.getNodeAttr(ele, "RuleType", 0);
        x.FilterCond = Pubfunc.getNodeAttr(ele, "FilterCond", "");
        x.Op = Pubfunc.getNodeAttr(ele, "Op", "");
        x.AppOrder = Pubfunc.getNodeAttr(ele, "AppOrder", 0);
        x.DbType = (CLDBCommon.DBMSTypes)Pubfunc.getNodeAttr(ele, "DBType", 0);
        x.AppHide = Pubfunc.getNodeAttr(ele, "AppHide", 0)!=0;
        x.AppMenu = Pubfunc.getNodeAttr(ele, "AppMenu", 0) != 0;
        x.AppVBA = Pubfunc.getNodeAttr(ele, "AppVBA", 0) != 0;
        x.UseIsNull = Pubfunc.getNodeAttr(ele, "UseIsNull", 0) != 0;
        x.RtNameDest = Pubfunc.getNodeAttr(ele, "RtNameDest", "");

        cTmpRepo tpro = new cTmpRepo();
        tpro.Connect(this.m_oDba);

        // The destination table id is looked up by name through cTmpRepo.
        x.RtIdDest = tpro.GetRtIdByName(x.RtNameDest);
        x.FillerType = Pubfunc.getNodeAttr(ele, "FillerType", 0);
        x.IfQuickOpen = Pubfunc.getNodeAttr(ele, "IfQuickOpen", 0) != 0;
        x.AutoCommit = Pubfunc.getNodeAttr(ele, "AutoCommit", 0) != 0;
        x.m_rtfName = Pubfunc.getNodeAttr(ele, "rtfName", "");
        x.RuleRemark = Pubfunc.getNodeAttr(ele, "RuleRemark", "");
        x.ReSave = Pubfunc.getNodeAttr(ele, "ReSave", 0) != 0;
        x.ExecCond = Pubfunc.getNodeAttr(ele, "ExecCond", "");

        //get Filler Rtf Id
        ESRtFieldRepo fldr = new ESRtFieldRepo();
        fldr.Connect(m_oDba);
        int rtfId = 0;
        // The filler field is resolved only when rtfName is present, using the DTName attribute
        // within the source table rtId.
        if (!String.IsNullOrEmpty(x.m_rtfName))
        {
            rtfId = fldr.GetRtfId(
                Pubfunc.getNodeAttr(ele, "DTName", ""),
                x.m_rtfName, rtId);
            x.FillerRtfId = rtfId;
        }

        x.DistinctFromSelf = Pubfunc.getNodeAttr(ele, "DistinctFromSelf", 0) != 0;
        x.IsDistinct = Pubfunc.getNodeAttr(ele, "IsDistinct", 0) != 0;
        //rule fill
        XmlElement fillerele = (XmlElement)ele.SelectSingleNode("Manners");

        string fldName = "";
        // Existing fill entries are cleared, so the XML's Manners element fully replaces them.
        x.FillManner.Clear();
        // Each Manner is resolved against the destination table RtIdDest; a field that does not
        // resolve returns 0 and is skipped.
        foreach (XmlElement mannerEle in fillerele.ChildNodes)
        {
            fldName = Pubfunc.getNodeAttr(mannerEle, "FldName", "");
            rtfId = fldr.GetRtfId(
                Pubfunc.getNodeAttr(mannerEle, "DTName", ""), fldName,
                x.RtIdDest);

            if (rtfId == 0) { continue; }
            //only return match fields
            x.FillManner.Add(rtfId, fldName,
                Pubfunc.getNodeAttr(mannerEle, "expr", ""),
                Pubfunc.getNodeAttr(mannerEle, "ifIndex", 0) != 0,
                (CESEnum_BaseType)Pubfunc.getNodeAttr(mannerEle, "BaseType", 0)
                );
        }
        // Descriptions are rebuilt after the new entries are in place.
        x.FillManner.MakeDesc();

        x.MakeDesc();
        
        bool ifsuccess = false;
        // Loaded rules are updated and new ones are added.
        if (x.ExistsInDB)
        {
            ifsuccess = this.Update(ref x);
        }
        else
        {
            ifsuccess = this.Add(ref x);
        }
        // Returns null on failure; the error has been recorded on the repository by Add or Update.
        if (!ifsuccess) { return null; }
        else
        { return x; }
    }
    #endregion
}
