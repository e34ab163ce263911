/*
 * Stores notice templates in ES_TmpNotice, one per RtId and login app, each holding a rule
 * expression (Expr) and the filter spec generated from it (Spec), and keeps the notice data
 * derived from them in step. Save and Delete write the template, flag the matching ES_Tmp row
 * through HasNoticeExp, and then re-evaluate cases in ES_RepCase and rebuild ES_Notice rows, all
 * inside one transaction. The NoticeState and SetNStateInServer columns of ES_RepCase are the
 * state these steps share: _SetCases2Renew sets SetNStateInServer to 1, the batch renewals consume
 * the 1 and 2 values, and _ClearNoticeNotFit turns NoticeState 0 and 1 into deleted and inserted
 * notices. A connect method must run first, because almost every method reads
 * m_oConnState.loginInfo.appId and runs SQL through m_oDba.
 */
using System;
using System.Linq;
using CLDBCommon;

/// <summary>
/// Every connect and JoinTrans variant below is declared with new, so the rejoin of dataRefRepo
/// only happens when the call is made through an ESTmpNoticeRepo reference.
/// </summary>
public class ESTmpNoticeRepo : BOSet
{
    /// <summary>
    /// Each connect variant rejoins dataRefRepo to this set's accessor afterwards. Writes made through dataRefRepo
    /// then share this set's transaction.
    /// </summary>
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
        // Runs after the base call so that dataRefRepo joins whatever accessor the base call
        // leaves in m_oDba.
        dataRefRepo.JoinTrans(m_oDba);
    }

    public new void Connect(CLDBCommon.IDBAccessor dba)
    {
        base.Connect(dba);
        dataRefRepo.JoinTrans(m_oDba);
    }

    public new void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
        dataRefRepo.JoinTrans(m_oDba);
    }

    public new void JoinTrans(CLDBCommon.IDBAccessor dba)
    {
        base.JoinTrans(dba);
        dataRefRepo.JoinTrans(m_oDba);
    }

    /// <summary>
    /// Passes x itself to dataRefRepo, not m_oDba.
    /// </summary>
    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        dataRefRepo.JoinTrans(x);
    }

    /// <summary>
    /// Used only by Save to record which rule types, fields, tables and columns a notice expression
    /// refers to; the connect overrides keep it on this set's accessor.
    /// </summary>
    private ESDataRef dataRefRepo = new ESDataRef();

    public ESTmpNoticeRepo()
    {
        // Init_ declares the table layout once, before any query or save can run.
        Init_();
    }

    protected override void Init_()
    {
        // The main table is ES_TmpNotice and reads go through the ES_v_TmpNotice view. The raw SQL
        // in _ClearNoticeNotFit also addresses these tables under the ESSystem database.
        SetMainTable("ES_TmpNotice", "ES_v_TmpNotice", "", "", "", "ESSystem");
        // RtId and AppId are the two main fields with the sixth argument set to true, and GetOne,
        // Delete and CheckUnique each work on that pair.
        this.AddFldInMain("RtId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "");
        this.AddFldInMain("AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "");
        this.AddFldInMain("Expr", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
        this.AddFldInMain("Spec", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
        this.AddFldInMain("ExpHasDate", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
        this.AddFldInMain("HasEndTime", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
        this.AddFldInMain("ValidDays", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "");
        this.AddFldInMain("Db", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "");

        // Notices generated for cases, linked to a template by AppId and RtId through the foreign
        // key declared below.
        this.AddSubTable("ES_Notice", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "ESSystem");
        this.AddFldInSub("ES_Notice", "Id", ESDataTypes.String, "", "", 20, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "AppId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "RcId", ESDataTypes.String, "", "", 20, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "RtId", ESDataTypes.String, "", "", 20, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "Title", ESDataTypes.String, "", "", 200, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "Content", ESDataTypes.String, "", "", 2000, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "NoticeType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "ValidDays", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Notice", "CreTime", ESDataTypes.Time, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFk("ES_Notice", "AppId,RtId", "AppId,RtId", Enum_DelAction.none, Enum_DelAction.none);

        // Case rows whose NoticeState and SetNStateInServer columns are updated by the state
        // helpers in this class.
        this.AddSubTable("ES_RepCase", "");
        this.AddFldInSub("ES_RepCase", "RcId", ESDataTypes.String, "", "", 20, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_RepCase", "RtId", ESDataTypes.String, "", "", 20, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_RepCase", "NoticeState", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_RepCase", "SetNStateInServer", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");

        // Template list. HasNoticeExp is set to 1 when a notice template is saved and reset to 0
        // when one is deleted, and RtName is copied from here into loaded templates.
        this.AddSubTable("ES_Tmp", "", "", "", true);
        this.AddFldInSub("ES_Tmp", "RtId", ESDataTypes.String, "", "", 20, true, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Tmp", "HasNoticeExp", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Tmp", "RtName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_Tmp", "UpdTime", ESDataTypes.Time, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");

        this.AddFk("ES_Tmp", "RtId", "RtId", BOSet.Enum_DelAction.none, BOSet.Enum_DelAction.none);

        this.AddSubTable("ES_v_TmpNotice", "");
        this.AddFldInSub("ES_v_TmpNotice", "AppId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "RtId", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "Expr", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "Spec", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "ExpHasDate", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "HasEndTime", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "ValIdDays", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "RtName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
        this.AddFldInSub("ES_v_TmpNotice", "ObjId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
    }

    /// <summary>
    /// Left empty: rows are mapped to and from ESTmpNotice by _GetOneFromMainTable and
    /// _SetTmpNotice_toFields.
    /// </summary>
    protected override void GetBO_()
    {
    }

    /// <summary>
    /// Reads one main-table row into a new ESTmpNotice and fills RtName from the ES_Tmp subtable.
    /// </summary>
    private ESTmpNotice _GetOneFromMainTable(int row = 0)
    {
        ESTmpNotice x = new ESTmpNotice();
        // With no records, the fresh object is returned with ExistsInDB left unset.
        if (MainTable.RecordNum == 0)
            return x;

        x.ExistsInDB = true;

        x.RtId = MainTable.GetFldValue<string>("RtId", row);
        x.AppId = MainTable.GetFldValue<int>("AppId", row);
        x.Expr = MainTable.GetFldValue<string>("Expr", row);
        // Expr_0 keeps the loaded expression so that Save can tell whether Expr was edited.
        x.Expr_0 = x.Expr;
        x.Spec = MainTable.GetFldValue<string>("Spec", row);
        x.ExpHasSysDate = MainTable.GetFldValue<int>("ExpHasDate", row) == 0 ? false : true;
        x.HasEndTime = MainTable.GetFldValue<int>("HasEndTime", row) == 0 ? false : true;
        x.ValidDays = MainTable.GetFldValue<int>("ValidDays", row);
        x.Db = MainTable.GetFldValue<string>("Db", row);
        // Only rows already held in the ES_Tmp subtable are searched. The first RtId match wins,
        // and if nothing matches RtName stays unset.
        BOTable tbl = this.SubTable("ES_Tmp");
        for (int i = 0; i < tbl.RecordNum; i++)
        {
            if (tbl.GetFldValue<string>("RtId", i) == x.RtId)
            {
                x.RtName = tbl.GetFldValue<string>("RtName", i);
                break;
            }
        }

        return x;
    }

    protected override void SetBO_()
    {
    }

    private void _SetTmpNotice_toFields(ESTmpNotice x)
    {
        // Clearing first ensures that row 0 of the main and ES_Tmp tables holds only this
        // template's values when Save writes them. Db is not written here.
        this.ClearValues();
        int row = 0;
        this.MainTable.SetFldValue("RtId", x.RtId, x.RtId, row);
        this.MainTable.SetFldValue("AppId", x.AppId, x.AppId, row);
        this.MainTable.SetFldValue("Expr", x.Expr, row);
        this.MainTable.SetFldValue("Spec", x.Spec, row);
        this.MainTable.SetFldValue("ExpHasDate", x.ExpHasSysDate ? 1 : 0, row);
        this.MainTable.SetFldValue("HasEndTime", x.HasEndTime ? 1 : 0, row);
        this.MainTable.SetFldValue("ValidDays", x.ValidDays, row);
        BOTable tbl = this.SubTable("ES_Tmp");
        // Setting HasNoticeExp to 1 marks the template as having a notice expression. Save writes
        // only that column of ES_Tmp.
        tbl.SetFldValue("RtId", x.RtId, x.RtId, row);
        tbl.SetFldValue("HasNoticeExp", 1, row);
    }

    public ESTmpNotice GetOne(string rtId)
    {
        // The template is looked up by RtId within the logged-in app. The result is null when
        // GetOne finds nothing or fails.
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("RtId", rtId);
        this.MainTable.SetFilter("AppId", m_oConnState.loginInfo.appId);
        if (!GetOne())
            return null;

        return _GetOneFromMainTable();
    }

    /// <summary>
    /// rtIds is passed to SetFilterIn, so one call can delete several templates. It returns false
    /// after recording error 41506 if any step throws.
    /// </summary>
    public bool Delete(string rtIds)
    {
        bool bOutTrans = false;
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("AppId", m_oConnState.loginInfo.appId);
            this.MainTable.SetFilterIn("RtId", rtIds);
            // BeginTrans sets bOutTrans, and CommitTrans and EndTrans then receive the same flag.
            // EndTrans in the finally block also runs when the early return false is taken.
            this.BeginTrans(ref bOutTrans);
            if (!Delete())
                return false;

            BOTable tbl = this.SubTable("ES_Notice");
            tbl.SetFilter("AppId", m_oConnState.loginInfo.appId);
            tbl.SetFilterIn("RtId", rtIds);
            // NoticeType 2 is the type _ClearNoticeNotFit gives the notices it inserts, so only
            // generated notices of these templates are removed.
            tbl.SetFilter("NoticeType", 2);
            if(!tbl.Delete())
                this.ThrowError(tbl.ErrInfo);
            tbl = this.SubTable("ES_Tmp");
            // This subtable is cleared before filtering, so leftover values from a Save cannot
            // leak into the update.
            tbl.ClearValuesAndFilter();
            tbl.SetFilterIn("RtId", rtIds);
            tbl.SetFldValue("HasNoticeExp", 0);
            if(!tbl.UpdateByFilter("HasNoticeExp"))
                this.ThrowError(tbl.ErrInfo);

            // This must come after the main rows are deleted: the insert in _ClearNoticeNotFit
            // joins ES_TmpNotice, so within this transaction it no longer recreates notices for
            // the removed templates.
            _TmpNotice_s_removed(rtIds);

            bool bRet = this.CommitTrans(ref bOutTrans);
            if (bRet)
                this.LogAction(41507, GetErrMsg(41507, new string[0]), CESEnum_AppNo.SysConsole, CESEnum_LogType.UserOperation);
            return bRet;
        }
        catch (System.Exception e)
        {
            SetErr(41506, new string[] { e.Message });
            return false;
        }
        finally
        {
            this.EndTrans(bOutTrans);
        }
    }

    /// <summary>
    /// Inserts when x.ExistsInDB is false and updates otherwise. Error 41502 or 41504 is recorded
    /// and false returned on any failure, and x is refreshed from the database after a successful
    /// commit.
    /// </summary>
    public bool Save(ref ESTmpNotice x)
    {
        bool bIsInsert = !x.ExistsInDB;
        if (bIsInsert)
            x.AppId = m_oConnState.loginInfo.appId;
        // Because refIdMapOperator and userName stay empty, _CheckRuleCond keeps x.Expr exactly as
        // entered.
        string refIdMapOperator = "";
        bool bOutTrans = false;
        try
        {
            ESType_RuleRelation ruleRelationRcCond = new ESType_RuleRelation();
            // The spec is regenerated only on insert or when Expr differs from the value loaded
            // into Expr_0. If nothing changed, the relation lists passed below come from a newly
            // built ESType_RuleRelation.
            bool bExprChged = bIsInsert || x.Expr != x.Expr_0;
            if (bExprChged)
            {
                // This fills x.Spec and ruleRelationRcCond. It throws before the transaction
                // starts when the expression yields no filter, so nothing has been written by
                // then.
                _GenNExprSpec(ref x, ref ruleRelationRcCond, refIdMapOperator);
            }
            _SetTmpNotice_toFields(x);
            this.BeginTrans(ref bOutTrans);
            if (bIsInsert)
            {
                if (!MainTable.Add2DB())
                    ThrowError(MainTable.ErrInfo);
            }
            else
            {
                if (!MainTable.Update2DB())
                    ThrowError(MainTable.ErrInfo);
            }
            BOTable tbl = this.SubTable("ES_Tmp");
            // Only the HasNoticeExp column of the ES_Tmp row prepared in _SetTmpNotice_toFields is
            // updated.
            if (!tbl.Update2DB(-1,"","HasNoticeExp"))
                ThrowError(tbl.ErrInfo);
            // The reference lists come from the regenerated relation, or are empty lists from a
            // new object when Expr is unchanged.
            if (!dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInNoticeExp, x.RtId, ruleRelationRcCond.RelaRtts, ruleRelationRcCond.RelaRtfs, ruleRelationRcCond.RelaDataTables, ruleRelationRcCond.RelaDataFields, refIdMapOperator))
                ThrowError(dataRefRepo.ErrInfo);
            if (bExprChged)
            {
                // On insert x.ExistsInDB is still false at this point, so _GenNoticeAfterTmpChged
                // skips resetting earlier case states.
                _GenNoticeAfterTmpChged(x);
            }

            bool bRet = this.CommitTrans(ref bOutTrans);
            if (bRet)
            {
                //重新获取更新公共区的数据
                x.RefreshByDB_();
                this.LogAction(bIsInsert ? 41503 : 41505, "", CESEnum_AppNo.SysConsole, CESEnum_LogType.UserOperation);
            }
            return bRet;
        }
        catch (System.Exception e)
        {
            SetErr(bIsInsert ? 41502 : 41504, new string[] { e.Message });
            return false;
        }
        finally
        {
            this.EndTrans(bOutTrans);
        }
    }

    /// <summary>
    /// Compiles cond for notice use through cRuleChgFormState and returns the generated filter. A
    /// null or empty filter throws runImp.ErrInfo. The relations found come back in
    /// ruleRelationRcCond.
    /// </summary>
    private string _CheckRuleCond(string rtId, ref string cond,ref bool bUsedInDB,ref ESType_RuleRelation ruleRelationRcCond,string refIdMapOperator="", string userName="")
    {
        //检查条件是否正确 取出相关的特征值
        //返回过滤条件
        string strFilter = "";
        cRuleChgFormState runImp = new cRuleChgFormState();
        runImp.Usage = Enum_esExpUseFor.esNoticeWhere;
        runImp.RtId = rtId;
        runImp.FilterCond = cond;
        runImp.UseIsNull = false;
        // With a non-empty refIdMapOperator or userName, runImp may rewrite FilterCond, and cond
        // is then replaced by that rewritten text.
        strFilter = runImp._MakeRowForRuleSpec(m_oConnState, refIdMapOperator, userName);
        if (string.IsNullOrEmpty(strFilter))
            ThrowError(runImp.ErrInfo);
        //修改替换了IdMapOperator内容就去取出来以免作业中库对应的规则编码不同步
        if (!string.IsNullOrEmpty(refIdMapOperator) || !string.IsNullOrEmpty(userName)) cond = runImp.FilterCond;
        ruleRelationRcCond = runImp.Rela;
        return strFilter;
    }

    private void _GenNExprSpec(ref ESTmpNotice x,ref ESType_RuleRelation ruleRelationRcCond, string refIdMapOperator="", string userName="")
    {
        // x.Expr is passed by ref, so it takes on the rewritten condition whenever _CheckRuleCond
        // replaces it.
        string strFilter = _CheckRuleCond(x.RtId, ref x.Expr, ref x.ExpHasSysDate,ref ruleRelationRcCond, refIdMapOperator, userName);
        
        x.Spec = strFilter;
    }

    /// <summary>
    /// Recompiles the expression of every listed template in the login app with the given map and
    /// user name, then writes back the possibly rewritten Expr and the new Spec.
    /// </summary>
    internal void _UpdateAllExpIdMapOperator(string rtIds, string refIdMapOperator, string userName)
    {
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("AppId", m_oConnState.loginInfo.appId);
        this.MainTable.SetFilterIn("RtId", rtIds);
        if (!this.MainTable.GetList())
            ThrowError(MainTable.ErrInfo);
        string strRtId = "";
        string strExpr = "";
        string strSpec = "";
        bool bChged = false;
        ESType_RuleRelation ruleRelationRcCond=new ESType_RuleRelation();
        
        for (int row = 0; row < MainTable.RecordNum; row++)
        {
            strRtId = MainTable.GetFldValue<string>("RtId", row);
            strExpr = MainTable.GetFldValue<string>("Expr", row);
            strSpec = MainTable.GetFldValue<string>("Spec", row);
            strSpec = _CheckRuleCond(strRtId, ref strExpr, ref bChged, ref ruleRelationRcCond, refIdMapOperator, userName);
            MainTable.SetFldValue("Expr", strExpr, row);
            MainTable.SetFldValue("Spec", strSpec, row);
        }
        // One batch update of only the Expr and Spec columns runs after the loop, so a throw while
        // compiling any row leaves this call with nothing written.
        if(!MainTable.Update2DB(-1, "", "Expr,Spec"))
            ThrowError(MainTable.ErrInfo);
    }

    /// <summary>
    /// Runs inside Save's transaction. It evaluates the new Spec against every case of the
    /// template, flags cases for renewal when the expression uses the system date, and then
    /// rebuilds notices for the whole app.
    /// </summary>
    private void _GenNoticeAfterTmpChged(ESTmpNotice x)
    {
        if (x.ExistsInDB)
        {//规则变了
            _RenewNoticeCaseState(x.RtId);
        }
        // With type 0 no state condition is appended, so every case under this RtId is covered.
        string sql_ = _GetSql4ScalarInRCs(x.Spec, x.RtId, true);
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        this.m_oDba.ExecSql(ref sql_, pars);
        if (x.ExpHasSysDate)
            _SetCases2Renew(x.RtId, true);
        _ClearNoticeNotFit(x.AppId);
    }

    /// <summary>
    /// Re-evaluates the given case after it is saved. A NoticeState of 1 is reset to 0 first, and
    /// the spec statement is then limited to cases whose NoticeState is neither 2 nor 4.
    /// </summary>
    private void _NoticeUpdIsInCase(string rcIds, string spec, bool sysDate, int appId=0)
    {
        BOTable tbl = this.SubTable("ES_RepCase");
        tbl.ClearValuesAndFilter();
        tbl.SetFilter("NoticeState", 1);
        // SetFilter is used here, not SetFilterIn as in _SetCases2Renew.
        tbl.SetFilter("RcId", rcIds);
        tbl.SetFldValue("NoticeState", 0);
        tbl.SetFldValue("SetNStateInServer", 0);
        if(!tbl.UpdateByFilter("NoticeState,SetNStateInServer"))
            this.ThrowError("Error in ESTmpNotice._GenNoticeAfterCaseSave: " + tbl.ErrDescription);
        string sql_ = _GetSql4ScalarInRCs(spec, rcIds, false, 5);
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        this.m_oDba.ExecSql(ref sql_, pars);
        if (sysDate)
            _SetCases2Renew(rcIds);
        _ClearNoticeNotFit(appId, "");
    }

    /// <summary>
    /// Sets SetNStateInServer to 1 on cases with both state columns at 0. keyId is matched against
    /// RtId or RcId. For example, "R1" uses an equality filter and "R1,R2" uses an IN filter.
    /// </summary>
    private void _SetCases2Renew(string keyId, bool isRtId =false)
    {
        BOTable tbl = this.SubTable("ES_RepCase");
        tbl.ClearValuesAndFilter();
        string keyFld = isRtId ? "RtId" : "RcId";
        bool b1rec = keyId.IndexOf(',') < 0;
        if (b1rec)
        {
            tbl.SetFilter(keyFld, keyId);
        }
        else
        {
            tbl.SetFilterIn(keyFld, keyId);
        }
        tbl.SetFilter("NoticeState", 0);
        tbl.SetFilter("SetNStateInServer", 0);
        tbl.SetFldValue("SetNStateInServer", 1);
        if(!tbl.UpdateByFilter("SetNStateInServer"))
            ThrowError(tbl.ErrInfo);
    }

    /// <summary>
    /// The order matters. NoticeState is reset first on cases with SetNStateInServer 2, the type-6
    /// statement is restricted to SetNStateInServer=2, and only after it runs is that flag cleared.
    /// Clearing the flag earlier would leave the statement with no rows.
    /// </summary>
    private void _BatchChgCaseNotice(ESTmpNotice x)
    {
        _setNewOkState(x.RtId, true);
        string sql_ = _GetSql4ScalarInRCs(x.Spec, x.RtId, true, 6);
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        this.m_oDba.ExecSql(ref sql_, pars);
        _setNewOkState(x.RtId, false);
        if (x.ExpHasSysDate)
            _SetCases2Renew(x.RtId,true);
        _ClearNoticeNotFit(x.AppId, x.RtId);
    }

    /// <summary>
    /// Runs the spec statement only on cases flagged by _SetCases2Renew (NoticeState 0,
    /// SetNStateInServer 1), then rebuilds notices for this template.
    /// </summary>
    private void _BatchClearCaseNotice(ESTmpNotice x)
    {
        string sql_ = _GetSql4ScalarInRCs(x.Spec, x.RtId, true, 4);
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        this.m_oDba.ExecSql(ref sql_, pars);
        _ClearNoticeNotFit(x.AppId, x.RtId);
    }

    private string _GetSql4ScalarInRCs(string expr,string keyIds,bool keyIsTmp=false, int type=0)
    {
        //根据 推荐延时规则 或 处理方案 来查找它们下面的 处理单 进行规则判断，返回表现式的其它值
        cRuleAgent tmpAgent = new cRuleAgent();
        tmpAgent.JoinTrans(this.m_oDba);
        string sql_ = tmpAgent.getFinalSql_(expr);
        // Quotes are doubled before the list is split. For example, "A,B'C" becomes "A,B''C", then
        // "'A','B''C'", and finally ".RtId in ('A','B''C')". A single id "R1" gives ".RtId='R1'".
        keyIds = keyIds.Replace("'", "''");
        bool b1rec = keyIds.IndexOf(',') < 0;
        if(!b1rec)
            keyIds = "'" + keyIds.Replace(",","','") + "'";
        if(keyIsTmp)
        {
            if (b1rec) 
                sql_ = sql_.Replace(".RcId=@rcId", string.Format(".RtId='{0}'", keyIds));
            else
                sql_ = sql_.Replace(".RcId=@rcId", string.Format(".RtId in ({0})", keyIds));
        }
        else
        {
            if (b1rec)
                sql_ = sql_.Replace(".RcId=@rcId", string.Format(".RcId='{0}'", keyIds));
            else
                sql_ = sql_.Replace(".RcId=@rcId", string.Format(".RcId in ({0})", keyIds));
        }
        // For types 4, 5 and 6 the whole statement goes through string.Format, which replaces {0}
        // with t_sysVar_Case. Any other type returns the statement without formatting.
        switch(type)
        {
        case 4:
            sql_ += " and {0}.NoticeState=0 and {0}.SetNStateInServer=1";
            sql_ = string.Format(sql_, "t_sysVar_Case");
                break;
        case 5:
            sql_ += " and {0}.NoticeState<>2 and {0}.NoticeState<>4";
            sql_ = string.Format(sql_, "t_sysVar_Case");
            break;
        case 6:
            sql_ += " and {0}.SetNStateInServer=2";
            sql_ = string.Format(sql_, "t_sysVar_Case");
            break;
        }
        return sql_;
    }

    /// <summary>
    /// Sets b1rec to true when keyIds contains no comma. The returned string is empty.
    /// </summary>
    private string _GetCaseState(string keyIds, ref bool b1rec, bool keyIsTmp=false)
    {
        b1rec = keyIds.IndexOf(',') < 0;
        string keyIds_ = keyIds;
        if(!b1rec)
            keyIds_ = "'" + keyIds_.Replace(",","','") + "'";

        return "";
    }

    /// <summary>
    /// Resets case states for the removed templates, then rebuilds notices across the whole login
    /// app.
    /// </summary>
    private void _TmpNotice_s_removed(string rtIds)
    {
        _RenewNoticeCaseState(rtIds);
        _ClearNoticeNotFit(m_oConnState.loginInfo.appId, "");
    }

    private void _ResetNoticeStateOfRecalc(string rtIds)
    {
        _setNewOkState(rtIds, true);
    }

    /// <summary>
    /// On cases of the listed templates whose NoticeState is not 2, both NoticeState and
    /// SetNStateInServer are reset to 0. The result of the update is not checked.
    /// </summary>
    private void _RenewNoticeCaseState(string rtIds)
    {
        BOTable tbl = this.SubTable("ES_RepCase");
        tbl.ClearFilter();
        tbl.SetFilterIn("RtId", rtIds);
        tbl.SetFilter("NoticeState", 2, "<>");
        tbl.SetFldValue("NoticeState", 0);
        tbl.SetFldValue("SetNStateInServer", 0);
        tbl.UpdateByFilter("NoticeState,SetNStateInServer");
    }

    /// <summary>
    /// Both values are staged, but only one column is written: NoticeState when bChgState is true,
    /// SetNStateInServer otherwise. Either way only cases with SetNStateInServer 2 are affected.
    /// </summary>
    private void _setNewOkState(string keyIds,bool bChgState=true  )
    {
        BOTable tbl = this.SubTable("ES_RepCase");
        tbl.ClearFilter();
        tbl.SetFilterIn("RtId", keyIds);
        tbl.SetFilter("SetNStateInServer", 2);
        tbl.SetFldValue("NoticeState", 0);
        tbl.SetFldValue("SetNStateInServer", 0);
        if (bChgState)
            tbl.UpdateByFilter("NoticeState");
        else
            tbl.UpdateByFilter("SetNStateInServer");
    }
    /// <summary>
    /// First deletes notices whose case has NoticeState 0, narrowed to rtId when one is given. Then
    /// it inserts a type-2 notice for every case of the app's templates with NoticeState 1 that has
    /// none yet. The insert is never narrowed by rtId.
    /// </summary>
    private void _ClearNoticeNotFit(int appId,string rtId="")
    {
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        string sql_ = "";
        if (string.IsNullOrEmpty(rtId))
        {
            sql_ = "delete {1} from ESSystem..ES_Notice n  where exists (select 1 from ES_RepCase rc where n.AppId={0} and rc.NoticeState=0 and n.RcId=rc.RcId)";
            // SQL Server needs the alias after delete in a "delete ... from ... n" statement; for
            // other DBMS types the slot is left empty.
            sql_ = string.Format(sql_, appId, m_oDba.DBMSType == CLDBCommon.DBMSTypes.MSSqlSvr ? "n" : "");
        }
        else
        {
            sql_ = "delete {2} from ESSystem..ES_Notice n  where exists (select 1 from ES_RepCase rc where n.AppId={0} and n.RtId='{1}' and rc.NoticeState=0 and n.RcId=rc.RcId)";
            sql_ = string.Format(sql_, appId, rtId.Replace("'", "''"), m_oDba.DBMSType == CLDBCommon.DBMSTypes.MSSqlSvr ? "n" : "");
        }
        // "ESSystem..Table" is SQL Server's default-schema form, so it is reduced to
        // "ESSystem.Table" for other DBMS types.
        if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSSqlSvr)
            sql_ = sql_.Replace("ESSystem..","ESSystem.");
        this.m_oDba.ExecSql(ref sql_, pars);
        sql_ = "insert into ESSystem..ES_Notice (Id,Title,Content,NoticeType,RcId,RtId,ValidDays,CreTime,AppId) select RcId,RcDesc,RcDesc,{0},RcId,rc.RtId,x.ValidDays,{1},{2} from ES_RepCase rc, ESSystem..ES_TmpNotice x where x.AppId={2} and x.RtId=rc.RtId and rc.NoticeState={3} and not exists(select 1 from ESSystem..ES_Notice where RcId=rc.RcId and AppId={2})";
        // Fills in NoticeType 2, the DBMS's current-datetime function, the app id and NoticeState
        // 1. The notice Id and RcId are both taken from the case's RcId.
        sql_ = string.Format(sql_, 2, SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, m_oDba.DBMSType), appId, 1);
        if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.MSSqlSvr)
            sql_ = sql_.Replace("ESSystem..", "ESSystem.");
        this.m_oDba.ExecSql(ref sql_, pars);
    }

    /// <summary>
    /// 检查处理规则重复名称
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    public bool CheckUnique(string rtId)
    {
        // Stages the RtId and login AppId key in row 0 and lets the main table test for an
        // existing row; a false result copies its error.
        ClearValues();
        MainTable.SetFldValue("RtId", rtId, 0);
        MainTable.SetFldValue("AppId", m_oConnState.loginInfo.appId, 0);
        bool bRet = MainTable.CheckUnique();
        if (!bRet)
            SetErr(MainTable.ErrInfo);
        return bRet;
    }

    /// <summary>
    /// Re-evaluates the listed templates on the current database through _BatchChgCaseNotice. It
    /// does nothing for an empty list and throws if loading fails.
    /// </summary>
    internal void _RenewTodayTmpNotices(string rtIds="")
    {
        if (string.IsNullOrEmpty(rtIds))
            return;
        ESTmpNotices tmps = _GetDbNotices(rtIds);
        if (tmps == null)
            this.ThrowError(this.ErrInfo);
        if (tmps.Count == 0)
            return;
        foreach (ESTmpNotice x in tmps)
        {
            _BatchChgCaseNotice(x);
        }
    }

    /// <summary>
    /// Walks every template in the table and applies _BatchClearCaseNotice on the database named in
    /// its Db column. It returns false and rolls back the open transaction on any failure.
    /// </summary>
    internal bool _RenewTodayTmpNoticesInOtherDb()
    {
        try
        {
            ESTmpNotices tmps = _GetDbNotices();
            if (tmps == null)
                return false;
            if (tmps.Count == 0)
                return true;
            string db = "";
            CESTypeConnState tOneSt = this.st;
            foreach (ESTmpNotice x in tmps)
            {
                // Each change of Db from the previous item commits the previous database's work,
                // reconnects through this class's Connect and begins a new transaction. Items with
                // the same Db that are not adjacent therefore reconnect again.
                if (x.Db != db)
                {
                    if (db != "") this.m_oDba.CommitTrans();
                    db = x.Db;
                    tOneSt.db = x.Db;
                    this.Connect(tOneSt, "", "");
                    this.m_oDba.BeginTrans();
                }
                _BatchClearCaseNotice(x);
            }
            this.m_oDba.CommitTrans();
            return true;
        }
        catch (System.Exception exp)
        {
            SetErr(exp);
            if (this.m_oDba.inTrans)
                this.m_oDba.RollbackTrans();
        }
        return false;
    }

    /// <summary>
    /// Re-evaluates one case against its template's Spec. It throws when the template cannot be
    /// loaded and does nothing when the Spec is empty.
    /// </summary>
    internal void _RenewStateAfterCaseSave(string rtId, string rcId)
    {
        ESTmpNotice x = this.GetOne(rtId);
        if(x == null)
            ThrowError(ErrInfo);
        if(string.IsNullOrEmpty(x.Spec))
            return;
        _NoticeUpdIsInCase(rcId, x.Spec, x.ExpHasSysDate, m_oConnState.loginInfo.appId);
    }

    private ESTmpNotices _GetDbNotices(string rtIdS="")
    {
        ClearValuesAndFilter();
        // With no ids, no filter is set, so templates of every app and database are loaded. With
        // ids, the list is limited to those RtIds on the connection's current Db.
        bool bToday = string.IsNullOrEmpty(rtIdS);
        if(!bToday)
        {
            MainTable.SetFilterIn("RtId", rtIdS);
            MainTable.SetFilter("Db", m_oConnState.db);
        }
        if(!GetList(true,  false, bToday ? "Db" : "",  bToday))
            return null;
        ESTmpNotices tmps = new ESTmpNotices();
        ESTmpNotice tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = _GetOneFromMainTable(i);
            tmps.Add(tmp);
        }
        return tmps;
    }

    /// <summary>
    /// Reads templates straight from the ES_v_TmpNotice view. userId 0 returns all of the app's
    /// templates; any other value keeps only objects listed for that user in ES_DesignAcl.
    /// </summary>
    public ESTmpNotices GetAllForDesigner(int userId)
    {
        CLDBCommon.cESParams pars = new CLDBCommon.cESParams();
        string sql_ = "";
        sql_ = "select * from ES_v_TmpNotice where appId=?";
        // The positional ? markers are bound in the order the parameters are added, so appId must
        // come before userId.
        DBHelper.SetCol(ref pars, "appId", m_oConnState.loginInfo.appId);
        if (userId != 0)
        {
            sql_ += " and objId in (select objId from ES_DesignAcl where userId=?)";
            DBHelper.SetCol(ref pars, "userId", userId);
        }
        CLDBCommon.IESRecordset rs = null;
        try
        {
            rs = this.m_oDba.ExecQuery(sql_, pars);
            ESTmpNotices tmps = new ESTmpNotices();
            ESTmpNotice tmp = null;
            while (!rs.eof)
            {
                // These items do not set ExistsInDB, Expr_0 or Db, unlike those built by
                // _GetOneFromMainTable.
                tmp = new ESTmpNotice();
                tmp.RtId = rs.get_fieldsText("rtId");
                tmp.RtName = rs.get_fieldsText("rtName");
                tmp.AppId = rs.get_fieldsInt("appId");
                tmp.Expr = rs.get_fieldsText("expr");
                tmp.Spec = rs.get_fieldsText("spec");
                tmp.ExpHasSysDate = rs.get_fieldsInt("expHasDate") == 0 ? false : true;
                tmp.HasEndTime = rs.get_fieldsInt("hasEndTime") == 0 ? false : true;
                tmp.ValidDays = rs.get_fieldsInt("validDays");
                // The list is keyed by RtId.
                tmps.Add(tmp.RtId, tmp);
                rs.MoveNext();
            }
            return tmps;
        }
        catch (System.Exception e)
        {
            SetErr(41508, new string[] { e.Message });
            return null;
        }
        finally
        {
            // The recordset is disposed on success and on failure alike; an error records 41508
            // and returns null.
            if (rs != null)
            {
                rs.Dispose();
                rs = null;
            }
        }
    }
}
