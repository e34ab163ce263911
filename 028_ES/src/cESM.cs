/*
 * Connects this operator to its main database and to an optional local one, and keeps other stored
 * definitions consistent when a table, view or field is renamed. Connect must run first: it sets
 * the operator user and makes most helper repositories join this object's transaction.
 * RedefineRules resolves which table and field ids a rename touches. It then runs a fixed chain of
 * Commit* steps. Each step asks ESDataRef for the objects that refer to those ids and has the
 * matching repository rewrite their specs. SaveView, SaveTabInfo and SaveTabsInfo call it inside a
 * transaction after saving, so a thrown error abandons the save and the rewrites together.
 */
using System;
using System.Collections.Generic;

using Microsoft.VisualBasic;

using CLDBCommon;


public partial class cESM : BaseDBOperator
{
    /// <summary>
    /// IsStaticConn treats a connection as static when its session id equals this value exactly, or
    /// when the session id is empty.
    /// </summary>
    public const string cstStaticConnSesId = "a00000";

    private cRuleAgent sharedRuleAgent;
    private string extInfo;

    private CESEnum_IMesop msgOp;

    /// <summary>
    /// Backed by fileFormat, which starts as a new instance, so the getter is non-null until a
    /// caller assigns null.
    /// </summary>
    public CESEnum_fileFormat xlFileFormat { get { return fileFormat; } set { fileFormat = value; } }

    /// <summary>
    /// Returns an empty string rather than null when no local database object exists, so callers
    /// can test the result with IsNullOrEmpty.
    /// </summary>
    public string localConn
    {
        get
        {
            if (localDB == null)
                return "";
            return localDB.LocalDbKey;
        }
    }
    
    #region System settings    
    private cESSysSetting fwSetting;
    #endregion    

    private int curState;
    public bool SyncQueueImport = false;

    /// <summary>
    /// Assigned only in Connect, and only when a local database key is present; otherwise it stays
    /// null.
    /// </summary>
    private IDBAccessor localDba = null;

    private cTmp localTmp = null;
    private cTmpRepo joinedTmpRepo = null;
    private cRepCaseRepo joinedCaseRepo = null;

    private CESEnum_fileFormat fileFormat = new CESEnum_fileFormat();

    /// <summary>
    /// The four-argument overload runs first, and m_sLocalDbKey is read only after it, so that call
    /// decides whether a local accessor is built and the local database attached. For a non-static
    /// connection, the operator is looked up from the session id and must have a non-zero UserId. A
    /// static connection instead copies userId straight from the login info. The helper
    /// repositories are wired up last, after the user is known.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        Connect(st, otherDB, localDbKey, "");
        // With an empty local key, no local accessor is created, and localDba keeps its previous
        // value.
        if (!string.IsNullOrEmpty(m_sLocalDbKey))
        {
            localDba = DBHelper.CreateDba2Local(m_sLocalDbKey, "");
            localDB.AttachLocalDB(st, m_sLocalDbKey);
        }
        // Only non-static sessions have an operator record to look up. A static session has no
        // real session id, so the user id is taken as given.
        if (!IsStaticConn(st))
        {
            curOperator = DBHelper.GetOperator(m_oDba, st.loginInfo.sesId);
            if (curOperator.UserId == 0)
                ThrowError(53168); //当以 DirectConn 方式连接时，访问的数据库的登录用户必须在该数据库中存在
        }
        else
            curOperator.UserId = st.loginInfo.userId;
        // These helpers join this object's transaction so their writes commit or roll back
        // together with it. syncSettingRepo and fwRepo connect separately instead.
        procInstRepo.JoinTrans(this, localDB);
        casePicRepo.JoinTrans(this);
        syncQueueRepo.JoinTrans(this);
        // Pointed at the "ESSystem" database name, not at the database in the connection state.
        syncSettingRepo.Connect(st, "ESSystem", "");
        fwRepo.Connect(st);
        stdAutoIdRepo.JoinTrans(this);
    }

    /// <summary>
    /// For example: a null or empty sesId returns true, and "a00000" returns true. CompareOrdinal
    /// is case-sensitive, so "A00000" or any other id returns false.
    /// </summary>
    public static bool IsStaticConn(CESTypeConnState st)
    {
        return string.IsNullOrEmpty(st.loginInfo.sesId) ||
            string.CompareOrdinal(st.loginInfo.sesId, cstStaticConnSesId) == 0;
    }

    /// <summary>
    /// Only the exact empty string returns false. Any other value is split on commas, and
    /// WritePicFile is called once per piece. The method returns true without checking what each
    /// write did. Split keeps empty entries, so "7,,9" makes three calls, the middle one with an
    /// empty number. chartPath is passed by ref, so a value changed by one write is what the next
    /// write receives.
    /// </summary>
    public bool GetFileByMbFormList(string picNos, string chartPath)
    {
        if (picNos == "")
        {
            return false;
        }
        else
        {
            string[] arrNos = picNos.Split(',');
            foreach (string eachNo in arrNos)
            {
                casePicRepo.WritePicFile("", eachNo, ref chartPath);
            }
            return true;
        }
    }

    /// <summary>
    /// Two lookups run in sequence. The report case for rcId supplies the template id (RtId). The
    /// template is then refreshed into the local database and read back from there. The case
    /// repository connects through st, and the template repository through m_oConnState.
    /// </summary>
    public cTmp GetTmpFromLocalWithRefreshTmp(string rcId)
    {
        cRepCaseRepo cRCRepo = new cRepCaseRepo();
        cRCRepo.Connect(st);
        cRepCase oRepCase = cRCRepo.GetOne(rcId);
        // A failed case lookup records that repository's error and returns null before oRepCase is
        // used.
        if (cRCRepo.ErrNumber != 0)
        {
            SetErr(cRCRepo.ErrInfo);
            return null;
        }
        string tmpId = oRepCase.RtId;

        cTmpRepo tmpRepo = new cTmpRepo();
        tmpRepo.Connect(m_oConnState);
        
        //update local db
        tmpRepo.PrepareLocalTemplate(localDB, tmpId);
        cTmp oTmpLocal = tmpRepo.GetOne_Local(tmpId, m_sLocalDbKey);
        // The error is recorded, but whatever GetOne_Local produced is still returned. Callers
        // must check the error state as well as the return value.
        if (tmpRepo.ErrNumber != 0)
        {
            SetErr(tmpRepo.ErrInfo);
        }
        return oTmpLocal;
    }

    /// <summary>
    /// Returns "" when RedefineRenameParam yields neither table ids nor table names, or when no
    /// table id or field ids can be resolved. Otherwise it runs every Commit* step in a fixed
    /// order. Only CommitRtLinkToExpr, CommitRtOpCondExpr and CommitRefInStdFilter feed the
    /// returned comma list; the other steps only write. Most steps join this object's transaction,
    /// so a ThrowError in any of them stops the chain and reaches the caller's catch.
    /// </summary>
    internal string RedefineRules(string oldDBName, string newDBName = "", string setName = "", int setId = 0, string include = "", int rtTabId = 0, string refRerIds = "")
    {
        string refDBTableIds = "";
        string tables = "";
        RulePubFunc.RedefineRenameParam(ref refDBTableIds, ref tables, oldDBName, newDBName, setName);
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return "";

        // The caller's setId and include are used as they are. The lookup from the table
        // definition happens only when both are empty.
        int refTabId = setId;
        string refFldIds = include;
        if (setId == 0 && string.IsNullOrEmpty(include))
            GetFieldsFromOldDBTable(ref refTabId, ref refFldIds, oldDBName, newDBName, setName);
        if (refTabId == 0 && string.IsNullOrEmpty(refFldIds))
            return "";
        string retIds = "";
        string curIds = "";

        // f_mergeSet folds each step's comma list into retIds, using ',' as the separator.
        curIds = CommitRtLinkToExpr(refDBTableIds, tables, refTabId, refFldIds);
        Pubfunc.f_mergeSet(curIds, ref retIds, ',');

        // This step and the three task refreshes below receive the caller's include, not the
        // derived refFldIds. When include was empty and the fields came from
        // GetFieldsFromOldDBTable, these steps see no field ids.
        curIds = CommitRtOpCondExpr(refDBTableIds, tables, refTabId, include);
        Pubfunc.f_mergeSet(curIds, ref retIds, ',');

        CommitRefreshAfterDelTask(refDBTableIds, tables, refTabId, include);
        CommitRefreshAfterResaveTask(refDBTableIds, tables, refTabId, include);
        CommitRefreshInitDataTask(refDBTableIds, tables, refTabId, include);

        CommitCustomQry(refDBTableIds, tables, refTabId, refFldIds);
        CommitRuleCalcExpr(refDBTableIds, tables, refTabId, refFldIds);
        CommitRefInQry(refDBTableIds, tables, refTabId, refFldIds);
        CommitRefInView(refDBTableIds, tables, refTabId, refFldIds);
        CommitRefInFillStd(refDBTableIds, tables, refTabId, refFldIds);

        curIds = CommitRefInStdFilter(refDBTableIds, tables, refTabId, refFldIds);
        Pubfunc.f_mergeSet(curIds, ref retIds, ',');

        CommitRefreshWf(refDBTableIds, tables, refTabId, refFldIds);
        CommitRefreshCommitByCond(refDBTableIds, tables, refTabId, refFldIds);
        CommitRefreshNotice(refDBTableIds, tables, refTabId, refFldIds);

        CommitRtLockExpr(refDBTableIds, tables, refTabId, refFldIds);
        CommitCmdQry(refDBTableIds, tables, refTabId, refFldIds);
        CommitQryLinkToExpr(refDBTableIds, tables, refTabId, refFldIds);
        CommitRefInMbKpi(refDBTableIds, tables, refTabId, refFldIds);
        CommitSyncSetting(refDBTableIds, tables, refTabId, refFldIds);

        // These two steps work on the runtime table given by rtTabId and refRerIds, not on the
        // database table id resolved above.
        CommitTableNotnull(refDBTableIds, tables, rtTabId, refRerIds);
        CommitRefInAttchFld(refDBTableIds, tables, refTabId, refFldIds);
        CommitRtTableGrpSort(refDBTableIds, tables, rtTabId, refRerIds);

        return retIds;
    }

    #region mMulReDefine

    /// <summary>
    /// Loads runtime table rtTabId and builds its group fields. For each group field with a sort
    /// list, it runs the list through one simple query's GetSpec_ against the renamed tables. The
    /// result is collected as "fieldId:sortFields". For example, field 12 whose sort list resolves
    /// to "B" adds "12:B". If the table has group fields, UpdateGrp saves the collection, even when
    /// it is empty.
    /// </summary>
    private void CommitRtTableGrpSort(string refDBTableIds, string tables, int rtTabId, string rtFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        ESRtTableRepo tabRepo = new ESRtTableRepo();
        tabRepo.JoinTrans(this);
        ESRtTable oRtTab = tabRepo.GetOne(rtTabId);
        oRtTab.SetGrpFields();
        if (oRtTab.GrpFields.Count > 0)
        {
            string sortFlds = "";
            string grpSorts = "";
            cRuleQry qry = new cRuleQry();
            qry.RuleType = Enum_RuleType.eRuleQrySimple;
            // The single constant fill item is added once. The same qry object is reused for every
            // field, and only SortFlds changes between iterations.
            ESRuleQry_FillSet fillSet = qry.FillManner;
            ESRuleQry_FillItem fillItem = new ESRuleQry_FillItem();
            fillItem.BaseType = CESEnum_BaseType.esBaseTypeString;
            fillItem.Expr = "1";
            fillSet.Add(fillItem);
            foreach (ESRtField eachFld in oRtTab.GrpFields)
            {
                if (!string.IsNullOrEmpty(eachFld.GrpSortFlds))
                {
                    qry.SortFlds = eachFld.GrpSortFlds;
                    qry.GetSpec_(st, refDBTableIds, tables, false);
                    // SortFlds is read back after GetSpec_, so the stored value is the resolved
                    // form rather than the original text.
                    sortFlds = qry.SortFlds;
                    Pubfunc.f_appItemToList(string.Format("{0}:{1}", eachFld.Id.ToString(), sortFlds), ref grpSorts, ",");
                }
            }
            tabRepo.UpdateGrp(oRtTab, grpSorts);
        }
    }

    /// <summary>
    /// Unlike its siblings, this step also drops the table-id filter when refDBTableIds is empty
    /// and only table names were supplied.
    /// </summary>
    private void CommitRefInAttchFld(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInAttchFld, refTabId == 0 || string.IsNullOrEmpty(refDBTableIds) ? "" : refTabId.ToString(), refFldIds, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        ESAttchFieldRepo repo = new ESAttchFieldRepo();
        repo.JoinTrans(this);
        repo.ReplaceDtOrDfNames(refIds, refDBTableIds, tables);
    }

    private void CommitRefInMbKpi(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInMbKpi, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        MbKpiRepository repo = new MbKpiRepository(st);
        repo.JoinTrans(this);
        repo.OneClickAddKpiFromMbKpis(refIds, refDBTableIds, tables);
    }

    /// <summary>
    /// Both outputs are reset first, so a missing table yields 0 and "", which makes RedefineRules
    /// return "". The new name is used when one is given, otherwise the old one. Without setName,
    /// every field id of the table is collected. In rename mode, setName holds "old:new" pairs, and
    /// only the part before each colon is looked up. For example, "A:B,C:D" on a table that has A
    /// but not C collects just A's id.
    /// </summary>
    private void GetFieldsFromOldDBTable(ref int refTabId, ref string refFldIds, string oldDBName, string newDBName = "", string setName = "")
    {
        refTabId = 0;
        refFldIds = "";

        string dbName = string.IsNullOrEmpty(newDBName) ? oldDBName : newDBName;

        ESDBTableRepo tblRepo = new ESDBTableRepo();
        tblRepo.Connect(m_oDba);
        ESDBTable oRefTab = tblRepo.GetOne(dbName, true);
        if (oRefTab == null)
            return;
        refTabId = oRefTab.Id;

        if (string.IsNullOrEmpty(setName))
        {
            foreach (ESDBField eachFld in oRefTab.Fields)
            {
                int fldId = eachFld.Id;
                Pubfunc.f_appItemToList(fldId.ToString(), ref refFldIds, ",");
            }
            
        }
        else//rename mode
        {
            string sKey = "";
            foreach (string eachDataRef in setName.Split(','))
            {
                // An entry with no colon uses the whole entry as the key.
                sKey = eachDataRef.Split(':')[0];
                if (oRefTab.Fields.ContainsKey(sKey))
                {
                    Pubfunc.f_appItemToList(oRefTab.Fields.Item(sKey).Id.ToString(), ref refFldIds, ",");
                }
            }
        }
    }

    /// <summary>
    /// Looks up the standard objects that refer to the renamed data. The one filter is then reused
    /// four times, with stdType switched to dropdown, list, tree and form control in turn, and
    /// every matching object has its spec refreshed. The first null result or failed refresh
    /// throws, and the remaining kinds are left untouched.
    /// </summary>
    private void CommitRefInFillStd(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInFillStd, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        CESType_FilterDropdown filter = new CESType_FilterDropdown();
        filter.Ids = refIds;

        ESStdDropdownRepo ddRepo = new ESStdDropdownRepo();
        ddRepo.JoinTrans(this);
        filter.stdType = CESEnum_StdType.stdDropdown;
        ESStdDropdowns dropdowns = ddRepo.GetAll(filter, false);
        // Lists and trees are fetched with GetAll(filter, true, true), dropdowns and form controls
        // with GetAll(filter, false). Dropdowns and form controls are refreshed by ref, so the
        // repository can swap the object.
        if (dropdowns == null)
            ThrowError(ddRepo.ErrInfo);
        if (dropdowns.Count > 0)
        {
            ESStdDropdown oDropdown = null;
            for (int iDd = 0; iDd < dropdowns.Count; iDd++)
            {
                oDropdown = dropdowns.Item(iDd);
                if (!ddRepo.RefreshSpec(ref oDropdown, null, refDBTableIds, tables))
                    ThrowError(ddRepo.ErrInfo);
            }
        }

        ESStdListRepo listRepo = new ESStdListRepo();
        listRepo.JoinTrans(this);
        filter.stdType = CESEnum_StdType.stdList;
        ESStdLists lists = listRepo.GetAll(filter, true, true);
        if (lists == null)
            ThrowError(listRepo.ErrInfo);
        if (lists.Count > 0)
        {
            ESStdList oList = null;
            for (int iList = 0; iList < lists.Count; iList++)
            {
                oList = lists.Item(iList);
                if (!listRepo.RefreshSpec(oList, null, refDBTableIds, tables))
                    ThrowError(listRepo.ErrInfo);
            }
        }

        ESStdTreeRepo treeRepo = new ESStdTreeRepo();
        treeRepo.JoinTrans(this);
        filter.stdType = CESEnum_StdType.stdTree;
        ESStdTrees trees = treeRepo.GetAll(filter, true, true);
        if (trees == null)
            ThrowError(treeRepo.ErrInfo);
        if (trees.Count > 0)
        {
            ESStdTree oTree = null;
            for (int iTree = 0; iTree < trees.Count; iTree++)
            {
                oTree = trees.Item(iTree);
                if (!treeRepo.RefreshSpec(oTree, null, refDBTableIds, tables))
                    ThrowError(treeRepo.ErrInfo);
            }
        }

        ESStdFormControlRepo fcRepo = new ESStdFormControlRepo();
        fcRepo.JoinTrans(this);
        filter.stdType = CESEnum_StdType.stdFormControl;
        ESStdFormControls formControls = fcRepo.GetAll(filter, false);
        if (formControls == null)
            ThrowError(fcRepo.ErrInfo);
        if (formControls.Count > 0)
        {
            ESStdFormControl oFormControl = null;
            for (int iFc = 0; iFc < formControls.Count; iFc++)
            {
                oFormControl = formControls.Item(iFc);
                if (!fcRepo.RefreshSpec(ref oFormControl, null, refDBTableIds, tables))
                    ThrowError(fcRepo.ErrInfo);
            }
        }
    }

    /// <summary>
    /// Reads the reference list directly rather than through ReDefine_GetSetDataRefs, because both
    /// RefId and ObjName are needed. A null or empty list returns "" here instead of throwing. It
    /// returns the referenced names, not the list or tree ids, and RedefineRules merges them into
    /// its result.
    /// </summary>
    private string CommitRefInStdFilter(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return "";

        ESDataRef drRepo = new ESDataRef();
        drRepo.Connect(m_oDba);
        ESDataRefList drs = drRepo._GetRefList(Enum_DataRef_RefType.eRefInStdFilter, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");
        if (drs == null)
            return "";
        if (drs.Count == 0)
            return "";

        // Groups the names by owning standard object. For example, refs (5,"F1"), (5,"F2"),
        // (8,"F3") give {5:"F1,F2", 8:"F3"}.
        Dictionary<string, string> stdRefs = new Dictionary<string, string>();
        string ownerId = "";
        string refNames = "";
        string curRefNames = "";
        string stdIds = "";
        foreach (ESDataRefItem eachDataRef in drs)
        {
            ownerId = eachDataRef.RefId;
            refNames = eachDataRef.ObjName;
            if (!stdRefs.ContainsKey(ownerId))
                stdRefs.Add(ownerId, refNames);
            else
            {
                curRefNames = stdRefs[ownerId];
                Pubfunc.f_appItemToList(refNames, ref curRefNames, ",");
                stdRefs[ownerId] = curRefNames;
            }
            Pubfunc.f_appItemToList(ownerId, ref stdIds, ",");
        }

        string retIds = "";
        string stdRefNames = "";
        CESType_FilterDropdown filter = new CESType_FilterDropdown();
        filter.Ids = stdIds;

        // The same id filter is used for lists and trees. Objects whose id is not a dictionary
        // key, or whose name list is empty, are skipped.
        ESStdListRepo listRepo = new ESStdListRepo();
        listRepo.JoinTrans(this);
        ESStdLists lists = listRepo.GetAll(filter, true, true);
        foreach (ESStdList eachList in lists)
        {
            if (stdRefs.ContainsKey(eachList.Id.ToString()))
            {
                stdRefNames = stdRefs[eachList.Id.ToString()];
                if (!string.IsNullOrEmpty(stdRefNames))
                {
                    // A failure here throws ESProgException carrying the repository's description,
                    // rather than going through ThrowError.
                    if (!listRepo.RefreshFilterOnRtf(eachList, stdRefNames, refDBTableIds, tables))
                        throw new ESProgException(listRepo.ErrDescription);
                    Pubfunc.f_appItemToList(stdRefNames, ref retIds, ",");
                }
            }
        }

        ESStdTreeRepo treeRepo = new ESStdTreeRepo();
        treeRepo.JoinTrans(this);
        ESStdTrees trees = treeRepo.GetAll(filter, true, true);
        foreach (ESStdTree eachTree in trees)
        {
            if (stdRefs.ContainsKey(eachTree.Id.ToString()))
            {
                stdRefNames = stdRefs[eachTree.Id.ToString()];
                if (!string.IsNullOrEmpty(stdRefNames))
                {
                    if (!treeRepo.RefreshFldFilters(eachTree, stdRefNames, refDBTableIds, tables))
                        throw new ESProgException(treeRepo.ErrDescription);
                    Pubfunc.f_appItemToList(stdRefNames, ref retIds, ",");
                }
            }
        }
        return retIds;
    }

    /// <summary>
    /// The same referencing ids are handed to eleven rule repositories in a fixed order, all joined
    /// to this transaction. The procedures repository uses _ReplaceSpecs instead of RefreshSpec_.
    /// The first failing repository throws, and the ones after it are not run.
    /// </summary>
    private void CommitRuleCalcExpr(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInRuleExp, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        cRuleQryRepo repo = new cRuleQryRepo();
        repo.JoinTrans(this);
        if (!repo.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(repo.ErrInfo);

        cRuleUpdRepo up = new cRuleUpdRepo();
        up.JoinTrans(this);
        if (!up.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(up.ErrInfo);

        cRuleNewCaseRepo nc = new cRuleNewCaseRepo();
        nc.JoinTrans(this);
        if (!nc.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(nc.ErrInfo);

        cRuleDelCaseRepo dc = new cRuleDelCaseRepo();
        dc.JoinTrans(this);
        if (!dc.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(dc.ErrInfo);

        cRuleInsDetailRepo ndt = new cRuleInsDetailRepo();
        ndt.JoinTrans(this);
        if (!ndt.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(ndt.ErrInfo);

        cRuleDelDetailRepo dt = new cRuleDelDetailRepo();
        dt.JoinTrans(this);
        if (!dt.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(dt.ErrInfo);

        cRuleInsDTRepo ndd = new cRuleInsDTRepo();
        ndd.JoinTrans(this);
        if (!ndd.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(ndd.ErrInfo);

        cRuleWebApiReaderRepo wr = new cRuleWebApiReaderRepo();
        wr.JoinTrans(this);
        if (!wr.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(wr.ErrInfo);

        cRuleWebApiWriterRepo ww = new cRuleWebApiWriterRepo();
        ww.JoinTrans(this);
        if (!ww.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(ww.ErrInfo);
        
        cRuleProceduresRepo pd = new cRuleProceduresRepo();
        pd.JoinTrans(this);
        if (!pd._ReplaceSpecs(refIds, refDBTableIds, tables))
            ThrowError(pd.ErrInfo);
        
        cRuleNewWordRepo nw = new cRuleNewWordRepo();
        nw.JoinTrans(this);
        if (!nw.RefreshSpec_(refIds, refDBTableIds, tables))
            ThrowError(nw.ErrInfo);
    }

    /// <summary>
    /// Returns the referencing ids after updating them, so RedefineRules can merge them into its
    /// result; "" means nothing was updated.
    /// </summary>
    private string CommitRtLinkToExpr(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return "";

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInOpCondRtLink, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return "";

        ESRtFieldRepo repo = new ESRtFieldRepo();
        repo.JoinTrans(this);
        repo.UpdateLinkOpSpecs(refIds, refDBTableIds, tables);
        return refIds;
    }

    /// <summary>
    /// Looks up the same reference kind (eRefInOpCondRtLink) as CommitRtLinkToExpr, but applies the
    /// ids to queries. It returns the include argument, and RedefineRules discards the value.
    /// </summary>
    private string CommitQryLinkToExpr(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return "";

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInOpCondRtLink, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return "";

        ESQryRepo repo = new ESQryRepo();
        repo.JoinTrans(this);
        repo.UpdateLinkSpec(refIds, refDBTableIds, tables);
        return include;
    }

    /// <summary>
    /// Does no reference lookup; it refreshes sync settings for m_oConnState.db. Its repository
    /// uses its own Connect to "ESSystem" rather than JoinTrans like its siblings.
    /// </summary>
    private void CommitSyncSetting(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        ESSyncSettingRepo repo = new ESSyncSettingRepo();
        repo.Connect(m_oConnState, "ESSystem", "");
        repo.RefreshSpec(m_oConnState.db, refDBTableIds, tables);
    }

    /// <summary>
    /// The table and field ids go into the last two filter slots of the lookup, with the first two
    /// left empty. This asks for references by field rather than by table.
    /// </summary>
    private void CommitTableNotnull(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string retIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInNotNullCond, "", "", refTabId == 0 ? "" : refTabId.ToString(), refFldIds);
        if (string.IsNullOrEmpty(retIds))
            return;

        ESRtFieldRepo repo = new ESRtFieldRepo();
        repo.JoinTrans(this);
        repo.UpdateNotNullConds(refTabId, retIds, refDBTableIds, tables);
    }

    /// <summary>
    /// Tree filters are rewritten, and the ids are returned for merging into RedefineRules' result.
    /// </summary>
    private string CommitRtOpCondExpr(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return "";

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInOpCond, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return "";

        ESRtFieldRepo repo = new ESRtFieldRepo();
        repo.JoinTrans(this);
        repo.UpdateTreeFilters(refIds, refDBTableIds, tables);
        return refIds;
    }

    private void CommitCustomQry(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInCustomQry, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        ESTmpBase repo = new ESTmpBase();
        repo.JoinTrans(this);
        repo.GetFuncCfgCompResult(refIds, refDBTableIds, tables);
    }

    /// <summary>
    /// Lock, lock-delete and hide expression references are combined into one list, so a single
    /// GetRuleCompResult call covers all three. The step returns early only when all three lookups
    /// are empty.
    /// </summary>
    private void CommitRtLockExpr(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInLockExp, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");
        string lockDelRefIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInLockDeleteExp, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");
        string lockHidRefIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInHidExp, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");

        Pubfunc.f_mergeSet(lockHidRefIds, ref refIds, ',');
        Pubfunc.f_mergeSet(lockDelRefIds, ref refIds, ',');

        if (string.IsNullOrEmpty(refIds))
            return;
        
        ESTmpBase repo = new ESTmpBase();
        repo.JoinTrans(this);
        repo.GetRuleCompResult(refIds, refDBTableIds, tables);
    }

    /// <summary>
    /// Queries ESDataRef for one reference kind and returns the RefIds as a comma list. For
    /// example, items with RefId 3 and 7 give "3,7". An empty list returns "", and a null list goes
    /// through ThrowError with the lookup's error.
    /// </summary>
    private string ReDefine_GetSetDataRefs(Enum_DataRef_RefType refType, string refTabId, string refFldIds, 
        string refTabId4Fld, string refFldIds4Fld)
    {
        ESDataRef drRepo = new ESDataRef();
        drRepo.Connect(m_oDba);
        ESDataRefList drs = drRepo._GetRefList(refType, refTabId, refFldIds, refTabId4Fld, refFldIds4Fld);
        if (drs == null) { ThrowError(drRepo.ErrInfo); }
        if (drs.Count == 0) { return ""; }

        string sRet = "";
        foreach (ESDataRefItem eachDataRef in drs) { Pubfunc.f_appItemToList(eachDataRef.RefId, ref sRet, ","); }

        return sRet;
    }

    /// <summary>
    /// Like the overload above, but also fills refNames with the ObjNames, in the same order as the
    /// ids. refNames is reset only when the list is non-empty; on an empty list it keeps the
    /// caller's value, which every caller sets to "".
    /// </summary>
    private string ReDefine_GetSetDataRefs(ref string refNames, Enum_DataRef_RefType refType, string refTabId, string refFldIds,
        string refTabId4Fld, string refFldIds4Fld)
    {
        ESDataRef drRepo = new ESDataRef();
        drRepo.Connect(m_oDba);
        ESDataRefList drs = drRepo._GetRefList(refType, refTabId, refFldIds, refTabId4Fld, refFldIds4Fld);
        if (drs == null) { ThrowError(drRepo.ErrInfo); }
        if (drs.Count == 0) { return ""; }

        string sRet = "";
        refNames = "";
        foreach (ESDataRefItem eachDataRef in drs)
        {
            Pubfunc.f_appItemToList(eachDataRef.RefId, ref sRet, ",");
            Pubfunc.f_appItemToList(eachDataRef.ObjName, ref refNames, ",");
        }

        return sRet;
    }

    /// <summary>
    /// Loads the referencing queries and refreshes each by ref, so the repository may replace the
    /// object. The first failure throws.
    /// </summary>
    private void CommitRefInQry(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInQry, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        ESQryRepo repo = new ESQryRepo();
        repo.JoinTrans(this);
        cESQrys qrys = repo.GetAll(true, refIds, false);
        if (qrys == null)
            ThrowError(repo.ErrInfo);
        cESQry oQry = null;
        for (int iQry = 0; iQry < qrys.Count; iQry++)
        {
            oQry = qrys[iQry];
            if (!repo.RefreshSpec(ref oQry, refDBTableIds, tables))
                ThrowError(repo.ErrInfo);
        }
    }

    /// <summary>
    /// Loads the referencing views and refreshes each view's spec. A null load or a failed refresh
    /// throws.
    /// </summary>
    private void CommitRefInView(string refDBTableIds, string tables, int refTabId, string refFldIds)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInView, refTabId == 0 ? "" : refTabId.ToString(), refFldIds, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        ESDBViewRepo repo = new ESDBViewRepo();
        repo.JoinTrans(this);
        ESDBViews views = repo.GetAll(refIds);
        if (views == null)
            ThrowError(repo.ErrInfo);
        ESDBView oView = null;
        for (int iView = 0; iView < views.Count; iView++)
        {
            oView = views[iView];
            if (!repo.RefreshSpec(oView, refDBTableIds, tables))
                ThrowError(repo.ErrInfo);
        }
    }

    /// <summary>
    /// Delete tasks need both the ids and the object names, so the step skips when either list is
    /// empty.
    /// </summary>
    private void CommitRefreshAfterDelTask(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refNames = "";
        string refIds = ReDefine_GetSetDataRefs(ref refNames, Enum_DataRef_RefType.eRefInDelTask, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds) || string.IsNullOrEmpty(refNames))
            return;

        ESDelTaskRepo repo = new ESDelTaskRepo();
        repo.JoinTrans(this);
        if (!repo.RefreshSpec(refIds, refNames, refDBTableIds, tables))
            ThrowError(repo.ErrInfo);
    }

    private void CommitRefreshAfterResaveTask(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refNames = "";
        string refIds = ReDefine_GetSetDataRefs(ref refNames, Enum_DataRef_RefType.eRefInResaveTask, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds) || string.IsNullOrEmpty(refNames))
            return;

        ESResaveTaskRepo repo = new ESResaveTaskRepo();
        repo.JoinTrans(this);
        if (!repo.RefreshSpec(refIds, refNames, refDBTableIds, tables))
            ThrowError(repo.ErrInfo);
    }

    /// <summary>
    /// Same pattern as the delete and resave tasks, but calls RefreshSpec_ on the init-data task
    /// repository.
    /// </summary>
    private void CommitRefreshInitDataTask(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refNames = "";
        string refIds = ReDefine_GetSetDataRefs(ref refNames, Enum_DataRef_RefType.eRefInInitDataTask, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds) || string.IsNullOrEmpty(refNames))
            return;

        ESInitDataTaskRepo repo = new ESInitDataTaskRepo();
        repo.JoinTrans(this);
        if (!repo.RefreshSpec_(refIds, refNames, refDBTableIds, tables))
            ThrowError(repo.ErrInfo);
    }

    /// <summary>
    /// Rewrites workflow link expressions; the repository call's result is not checked here.
    /// </summary>
    private void CommitRefreshWf(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInWfLinkExp, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        cWorkflowRepo repo = new cWorkflowRepo();
        repo.JoinTrans(this);
        repo.RefreshLinkExp_(refIds, refDBTableIds, tables);
    }

    private void CommitRefreshCommitByCond(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInWfCommitByCondExp, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        cWorkflowRepo repo = new cWorkflowRepo();
        repo.JoinTrans(this);
        repo.RefreshCommitByCondExp_(refIds, refDBTableIds, tables);
    }

    /// <summary>
    /// Rewrites notice expressions through _UpdateAllExpIdMapOperator; its result is not checked.
    /// </summary>
    private void CommitRefreshNotice(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInNoticeExp, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        ESTmpNoticeRepo repo = new ESTmpNoticeRepo();
        repo.JoinTrans(this);
        repo._UpdateAllExpIdMapOperator(refIds, refDBTableIds, tables);
    }

    /// <summary>
    /// Rewrites command query specs through _RefreshSmCmdSpec; its result is not checked.
    /// </summary>
    private void CommitCmdQry(string refDBTableIds, string tables, int refTabId, string include)
    {
        if (string.IsNullOrEmpty(refDBTableIds) && string.IsNullOrEmpty(tables))
            return;

        string refIds = ReDefine_GetSetDataRefs(Enum_DataRef_RefType.eRefInCmdQry, refTabId == 0 ? "" : refTabId.ToString(), include, "", "");
        if (string.IsNullOrEmpty(refIds))
            return;

        ESSmCmdQryRepo repo = new ESSmCmdQryRepo();
        repo.JoinTrans(this);
        repo._RefreshSmCmdSpec(refIds, refDBTableIds, tables);
    }
    #endregion
    
    /// <summary>
    /// A view counts as new when its Id is 0 or it does not exist in the database. New views get
    /// creator fields, existing ones get updater fields. Rename pairs are collected before saving.
    /// Save, rule redefinition and the log entry all run inside one transaction. A failed Save
    /// returns false with the repository's error. Any exception becomes a custom error and returns
    /// false.
    /// </summary>
    public bool SaveView(ref ESDBView v)
    {
        bool isLocalTransOpen = false;
        ClearErr();
        try
        {
            bool bNew = (v.Id == 0 || !v.ExistsInDB);
            bool bViewNameChanged = false;
            if (!bNew)
                bViewNameChanged = (v.Name != v.Name_0);
            // Taken before Save runs, so the pre-save name is what RedefineRules receives.
            string oldDBName = v.Name_0;
            
            if (bNew)
            {
                v.CreUid = st.loginInfo.userId;
                v.CreUName = st.loginInfo.userName;
            }
            else
            {
                v.UpdUid = st.loginInfo.userId;
                v.UpdUName = st.loginInfo.userName;
            }

            //-rename fields
            string refDataIds = "";
            string refNames = "";
            // DirectSql views and new views collect no rename pairs. When the view name changed,
            // every field is listed; otherwise only fields whose name differs from a non-empty
            // Name_0. For example, field 14 renamed from "Qty" to "Amount" adds "Qty:Amount" and
            // "14". A field with an empty Name_0 under a renamed view adds "Amount:Amount".
            if (!bNew && v.DefineType != CESEnum_ViewDefineType.DirectSql)
            {
                foreach (ESDBField eachFld in v.Fields)
                {
                    if (bViewNameChanged || (!string.IsNullOrEmpty(eachFld.Name_0) && eachFld.Name != eachFld.Name_0) )
                    {
                        Pubfunc.f_appItemToList((string.IsNullOrEmpty(eachFld.Name_0) ? eachFld.Name : eachFld.Name_0) + ":" + eachFld.Name, ref refNames, ",");
                        Pubfunc.f_appItemToList(eachFld.Id.ToString(), ref refDataIds, ",");
                    }
                }
            }

            ESDBViewRepo repo = new ESDBViewRepo();
            repo.JoinTrans(this);

            // isLocalTransOpen records whether this call opened a transaction. CommitTrans and
            // EndTrans both receive it, so they act on that same record.
            BeginTrans(ref isLocalTransOpen);
            if (!repo.Save(ref v))
            {
                SetErr(repo.ErrInfo);
                return false;
            }

            // The current name goes in the first name slot and the pre-save name in the second.
            // The pairs go in as setName, the view id as setId and the field ids as include. A
            // non-zero setId means the table-field lookup is skipped. The returned id list is
            // discarded.
            RedefineRules(v.Name, oldDBName, refNames, v.Id, refDataIds);

            //*** 写系统日志 ***
            ESLogRepo logRepo = new ESLogRepo();
            // The log repository connects on its own instead of joining this transaction.
            logRepo.Connect(st);
            ESLogItem itemNow;

            if (bNew)
                itemNow = new ESLogItem(
                    ResourceExternal.Name(53128) //"存储视图定义"
                    , ResourceExternal.ErrMsg(53129, new string[] { v.Name }) //"创建视图:{0}"
                    , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            else
                itemNow = new ESLogItem(
                       ResourceExternal.Name(53132) //"存储视图定义"
                    , ResourceExternal.ErrMsg(53133, new string[] { v.Name }) //"修改视图:{0}"
                    , CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");

            logRepo.Add(itemNow, null);
            
            // The view is reloaded from the database only after a successful commit.
            bool RetV = CommitTrans(ref isLocalTransOpen);
            if (RetV)
                v.RefreshByDB_();

            return RetV;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESM.SaveView: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            // Runs on every exit path, including the early return after a failed Save and the
            // catch branch.
            EndTrans(isLocalTransOpen);
        }
    }

    /// <summary>
    /// Updates one runtime table inside a transaction. If its name differs from Name_0,
    /// RedefineRules is called with DtId as setId and the table's own Id as rtTabId, which also
    /// drives the not-null and group-sort steps. Update failures go through ThrowError and end up
    /// as a custom error with a false result.
    /// </summary>
    public bool SaveTabInfo(ref ESRtTable t)
    {
        bool isLocalTransOpen = false;
        ClearErr();
        try
        {
            ESRtTableRepo repo = new ESRtTableRepo();
            repo.JoinTrans(m_oDba);

            BeginTrans(ref isLocalTransOpen);
            if (!repo.Update(ref t))
                ThrowError(repo.ErrInfo);

            //render assist
            if (t.Name != t.Name_0)
                RedefineRules(t.Name, t.Name_0, "", t.DtId, "", t.Id);

            bool RetV = CommitTrans(ref isLocalTransOpen);
            if (RetV)
                t.RefreshByDB_();

            return RetV;
        }
        catch (Exception ex)
        {
            SetErr("Error in cESM.SaveTabInfo: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(isLocalTransOpen);
        }
    }
    /// <summary>
    /// Updates every table in ts, with renames propagated per table, all inside one transaction.
    /// The first failure throws, nothing is committed, and the method returns false.
    /// </summary>
    public bool SaveTabsInfo(ref ESRtTables ts)
    {
        bool isLocalTransOpen = false;
        ClearErr();
        try
        {
            ESRtTableRepo repo = new ESRtTableRepo();
            repo.JoinTrans(m_oDba);

            BeginTrans(ref isLocalTransOpen);
            {
                ESRtTable t = null;
                for (int iFltr = 0; iFltr < ts.Count; iFltr++)
                {
                    t = ts.Item(iFltr);

                    if (!repo.Update(ref t))
                        ThrowError(repo.ErrInfo);

                    //render assist
                    if (t.Name != t.Name_0)
                        RedefineRules(t.Name, t.Name_0, "", t.DtId, "", t.Id);
                }
            }

            bool RetV = CommitTrans(ref isLocalTransOpen);
            if (RetV)
                ts.ReindexByName();

            return RetV;
        }
        catch (Exception ex)
        {
            SetErr("Error in cESM.SaveTabsInfo: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(isLocalTransOpen);
        }
    }
}
