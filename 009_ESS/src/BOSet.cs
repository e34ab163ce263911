/*
 * Groups one main BOTable with named sub-tables and a list of foreign-key links, and reads, adds,
 * updates and deletes them as one unit. A subclass describes the structure first: SetMainTable,
 * AddSubTable, the AddFld methods and the AddFk family. It then connects, which joins every table
 * and the log table to one shared accessor and transaction. Reads load the main rows first, then
 * each requested sub-table through joins built by walking FatherTable links in fkList; with more
 * than one sub-table these queries are batched and their results read back in order. Add and
 * Update write main and sub-tables in a fixed order, call SetBOTable after each write, and mark
 * rows saved on success. Delete checks restrict links first, then applies cascade, setnull or
 * setdefault to dependent tables, and only then deletes the main rows.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;

/// <summary>
/// Setup order matters for subclasses. Call AddSubTable before AddFldInSub, and before the AddFk
/// call that names the table, so the FK can copy the table's Db. Register a father table's FK
/// before any FK that names it as FatherTable. Add all sub-tables before connecting, because only
/// tables present at connect time are joined to the accessor.
/// </summary>
public abstract class BOSet : BaseDBOperator
{
    /// <summary>
    /// Error code passed to SetErr, with the blocking table's display name as its argument, when a
    /// restrict link finds dependent rows and carries no RestrictDesc of its own.
    /// </summary>
    private const int ErrCodeRestrictExists = 10120;
    /// <summary>
    /// Splits field lists in CreateFk and CheckRestrict, so "id,code" becomes two names. Spaces are
    /// not trimmed, so lists must be written without them.
    /// </summary>
    private const char FldSeparator = ',';
    /// <summary>
    /// Created once in the constructor and never replaced. Every main-table read and write in this
    /// class goes through this instance.
    /// </summary>
    private BOTable mainTable;
    protected abstract void Init_();
    protected abstract void GetBO_();
    protected abstract void SetBO_();
    public BOTable MainTable { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return mainTable; } }
    /// <summary>
    /// Keyed by the name given to AddSubTable, with the same keys as subTableInfos. Lookups use the
    /// default case-sensitive string comparison.
    /// </summary>
    internal Dictionary<string, BOTable> subTables;
    /// <summary>
    /// Chooses which sub-tables Add and Update write by default. add is written only by Add, update
    /// only by Update, and add_upd by both. none is written only when the table is named in the
    /// subtables argument.
    /// </summary>
    protected enum Enum_SaveAction
    {
        none,
        add,
        update,
        add_upd
    }
    protected enum Enum_GetBy
    {
        byPk,
        byFilter
    }
    /// <summary>
    /// Serves as both the delete action and the update action of an FkInfo. In Delete, cascade
    /// removes dependent rows, setnull and setdefault rewrite their key fields, restrict blocks
    /// through CheckRestrict, and none is skipped.
    /// </summary>
    protected enum Enum_DelAction
    {
        none,
        cascade,
        restrict,
        setnull,
        setdefault
    }
    /// <summary>
    /// Read by UpdateSubTable. One2One updates the sub rows in place. One2Many deletes every linked
    /// row and inserts the current rows again. None does neither, but SetBOTable still runs.
    /// </summary>
    protected enum Enum_RelaType
    {
        None,
        One2One,
        One2Many
    }
    /// <summary>
    /// One link from a father table to SubTableName. PkFlds[i] of the father pairs with FkFlds[i]
    /// of the child by position. An empty FatherTable means the main table; a sub-table name in
    /// FatherTable builds a chain that FindFk follows upward.
    /// </summary>
    private class FkInfo
    {
        public string SubTableName;
        public string Db;
        /// <summary>
        /// Puts Db and a dot in front of the name only when Db is set. For example, Db "db2" and
        /// SubTableName "T_Item" give "db2.T_Item"; a null Db gives just "T_Item".
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string FullSubTableName() { return Db != null ? Db + "." + SubTableName : SubTableName; }
        /// <summary>
        /// The constructor sets both actions to cascade. CreateFk and CreateFkWithFather then
        /// overwrite them with their arguments, whose update action defaults to none, so only
        /// AddActualFk keeps cascade for both.
        /// </summary>
        public Enum_DelAction DelAction;
        public Enum_DelAction UpdAction;
        public List<string> PkFlds;
        public List<string> FkFlds;
        /// <summary>
        /// When nonzero, this value is the error code CheckRestrict reports as a user error, with
        /// the collected row descriptions as its argument. At 0 it falls back to
        /// ErrCodeRestrictExists.
        /// </summary>
        public int RestrictDesc;
        /// <summary>
        /// ResolveTableName maps an empty value to the main table. Otherwise this holds a sub-table
        /// name, and the chain walks continue from it.
        /// </summary>
        public string FatherTable;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public FkInfo()
        {
            SubTableName = "";
            DelAction = Enum_DelAction.cascade;
            UpdAction = Enum_DelAction.cascade;
            PkFlds = new List<string>();
            FkFlds = new List<string>();
            FatherTable = "";
        }
    }
    /// <summary>
    /// Per-sub-table settings, stored in subTableInfos beside the BOTable and under the same key.
    /// </summary>
    private class SubTableInfo
    {
        /// <summary>
        /// When true, SubTablesToGet_ lists the table, so GetOne and GetList load it whenever the
        /// caller passes no explicit table list.
        /// </summary>
        public bool GetIt;
        public bool Reserved;
        public Enum_RelaType RelaType;
        public Enum_SaveAction SaveAction;
        /// <summary>
        /// When set, QuerySubTable maps this list through FldNames and uses it as the ORDER BY of
        /// the sub-table query.
        /// </summary>
        public string DftOrderFlds;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public SubTableInfo()
        {
            DftOrderFlds = "";
            GetIt = false;
            Reserved = false;
            RelaType = Enum_RelaType.One2Many;
        }
    }
    /// <summary>
    /// Must stay in step with subTables: AddSubTable adds to both and ClearSubTables clears both.
    /// Add, Update and UpdateSubTable index this dictionary by each sub-table's TableName, which
    /// must therefore equal the key used at registration.
    /// </summary>
    private Dictionary<string, SubTableInfo> subTableInfos;
    /// <summary>
    /// Order matters here. Delete, CheckRestrict and HasRestrictRecords walk the list from the
    /// front. CreateFk places an FK whose father is a sub-table just before that father's own
    /// entry, so deeper tables are handled before the tables they hang from.
    /// </summary>
    private List<FkInfo> fkList;
    /// <summary>
    /// Filled only by AddActualFk and read only by Delete, which passes each entry to
    /// ClearActualFk. These links are not in fkList or fkBySubTable, so they take no part in joins
    /// or restrict checks.
    /// </summary>
    private List<FkInfo> actualFkList;
    /// <summary>
    /// Holds only the first FK registered for each sub-table. FindFk, LocateInSubTable and
    /// BuildFkParamsBySubTable prefer this entry, so a later FK to the same table is reachable only
    /// by scanning fkList.
    /// </summary>
    private Dictionary<string, FkInfo> fkBySubTable;
    /// <summary>
    /// The table LogAction inserts into. Its name and fields are set by InitLogTable, which runs on
    /// every connect.
    /// </summary>
    private BOTable logTable;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected BOSet()
    {
        // All collections start empty so that subclass setup code can call AddSubTable, AddFk and
        // the other setup methods at once; sub-tables get no accessor until a Connect or JoinTrans
        // overload runs.
        mainTable = new BOTable();
        subTables = new Dictionary<string, BOTable>();
        subTableInfos = new Dictionary<string, SubTableInfo>();
        fkList = new List<FkInfo>();
        actualFkList = new List<FkInfo>();
        fkBySubTable = new Dictionary<string, FkInfo>();
        logTable = new BOTable();
    }

    /// <summary>
    /// Succeeds silently for a registered name and throws ESProgException for any other, with the
    /// same message SubTable uses.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void CheckSubTable(string e)
    {
        if (!subTables.ContainsKey(e))
            throw new ESProgException(string.Format("Table not found in subtablename {0} used in BOSet.Init_", e));
    }
    /// <summary>
    /// Uses TryGetValue, so an unknown name raises ESProgException rather than the dictionary's
    /// KeyNotFoundException.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public BOTable SubTable(string tableName)
    {
        BOTable ret;
        if (!subTables.TryGetValue(tableName, out ret))
            throw new ESProgException(string.Format("Table not found in subtablename {0} used in BOSet.Init_", tableName));

        return ret;
    }

    /// <summary>
    /// Returns the main table's PK field names, followed by every FK PkFlds entry not yet in the
    /// list, joined by commas. For example, PK "id" plus an FK on "id,code" gives "id,code". The
    /// duplicate check is a case-sensitive List.Contains.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string BasicFldsOfMain()
    {
        List<string> flds = new List<string>();
        foreach (BOFld fld in MainTable.Flds.Values)
        {
            if (fld.IsPk)
                flds.Add(fld.FldName);
        }
        foreach (FkInfo fk in fkList)
        {
            for (int ii = 0; ii < fk.PkFlds.Count; ii++)
            {
                if (!flds.Contains(fk.PkFlds[ii]))
                    flds.Add(fk.PkFlds[ii]);
            }
        }
        return string.Join(",", flds.ToArray());
    }

    /// <summary>
    /// Rebuilds the log table's definition: its name, with db used only when non-empty, and its
    /// fixed field list. It then joins the table to the current accessor. _ConnectTablesToDba calls
    /// it with "", so the db branch is reached only through direct callers.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    internal void InitLogTable(string db = "")
    {
        if (db == "")
            logTable.SetTableName("V_TF_Sys_Log_Main", "", "", "", "");
        else
            logTable.SetTableName("V_TF_Sys_Log_Main", "", "", "", db);

        // 构建Action日志数据库表
        logTable.AddField("logId", ESDataTypes.Tstring, "", "", 0, true, CESEnum_SysId.SysIdLogId, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        // These field names are the exact keys LogAction fills, so a rename must be made in both
        // places. logId is the only field flagged as key and the only one tied to a system id
        // kind.
        logTable.AddField("sesId", ESDataTypes.Tlong, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("lastTime", ESDataTypes.Tdatetime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("userId", ESDataTypes.Tstring, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("userLogin", ESDataTypes.Tstring, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("userName", ESDataTypes.Tstring, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("computerName", ESDataTypes.Tstring, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("ip", ESDataTypes.Tstring, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("agentId", ESDataTypes.Tstring, "", "", 100, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("agentLogin", ESDataTypes.Tstring, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("agentName", ESDataTypes.Tstring, "", "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("appNo", ESDataTypes.Tstring, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("opTime", ESDataTypes.Tstring, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("logType", ESDataTypes.Tstring, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("funcName", ESDataTypes.Tstring, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("opDesc", ESDataTypes.Tstring, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("rtId", ESDataTypes.Tstring, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("rcId", ESDataTypes.Tstring, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        logTable.AddField("wiId", ESDataTypes.Tint, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        // Joining m_oDba puts the log insert on the same accessor as the data tables, so LogAction
        // with commit false runs inside the caller's open transaction.
        logTable.JoinTrans(m_oDba);
    }
    /// <summary>
    /// The base class connects first; only then can the tables be joined to the new connection.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
        _ConnectTablesToDba();
    }
    /// <summary>
    /// Takes the given accessor as m_oDba directly, without the base Connect, so this set shares
    /// that accessor's connection and transaction.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void Connect(IDBAccessor dba)
    {
        m_oDba = dba;
        _ConnectTablesToDba();
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
        _ConnectTablesToDba();
    }
    /// <summary>
    /// Each JoinTrans overload and ConnectLocal re-join every table after the base call. Without
    /// this, tables would keep the previous accessor and write outside the shared transaction.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        _ConnectTablesToDba();
    }
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        _ConnectTablesToDba();
    }
    /// <summary>
    /// Joins the main table and every sub-table to this operator, then rebuilds the log table. A
    /// sub-table added after this runs has no accessor until the next connect.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void _ConnectTablesToDba()
    {
        mainTable.JoinTrans(this as BaseDBOperator);
        foreach (BOTable final2 in subTables.Values)
        {
            final2.JoinTrans(this as BaseDBOperator);
        }
        InitLogTable("");
    }


    /// <summary>
    /// Unlike sub-tables, whose default order lives in SubTableInfo, the main table's default order
    /// is stored on the BOTable itself.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void SetMainTable(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", string dftOrderFlds = "", string db = "")
    {
        mainTable.SetTableName(tableName, viewName, tableNameDisp, tableAlias, db);
        mainTable.DftOrderFlds = dftOrderFlds;
    }

    /// <summary>
    /// A repeated name returns early, so the first registration and its settings are kept and later
    /// arguments are dropped without error.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddSubTable(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", bool getIt = false, Enum_SaveAction saveAction = Enum_SaveAction.none, Enum_RelaType relaType = Enum_RelaType.One2Many, string db = "", string dftOrderFlds = "")
    {
        if (subTables.ContainsKey(tableName))
            return;
        BOTable ins = new BOTable();
        ins.SetTableName(tableName, viewName, tableNameDisp, tableAlias, db);
        subTables.Add(tableName, ins);
        subTableInfos.Add(tableName, new SubTableInfo
        {
            GetIt = getIt,
            SaveAction = saveAction,
            RelaType = relaType,
            DftOrderFlds = dftOrderFlds
        });
    }

    /// <summary>
    /// Forwards to BOTable.AddField with the trailing arguments fixed to 0, "", "", noRead, false,
    /// true, true, the same fixed values InitLogTable passes for the log fields.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFldInMain(string fldName, ESDataTypes dataType = ESDataTypes.Tstring, string fldNameDisp = "", string fldAlias = "", int strLen = 0,
        bool isPk = false, CESEnum_SysId sysIdName = CESEnum_SysId.none, bool isReadonly = false, string fldExpr = "", string selfFk = "", int selfPrompt = 0, bool isAbstractFld = false, bool blobIsFile = true, string dftBlobFileName = "", bool noRead = false)
    {
        mainTable.AddField(fldName, dataType, fldNameDisp, fldAlias, strLen, isPk, sysIdName, isReadonly, fldExpr, selfFk, selfPrompt, isAbstractFld, blobIsFile, dftBlobFileName, 0, "", "", noRead, false, true, true);
    }

    /// <summary>
    /// subTables[tableName] throws KeyNotFoundException if the table was not added first. selfFk
    /// and selfPrompt are fixed to "" and 0 for sub-table fields.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFldInSub(string tableName, string fldName, ESDataTypes dataType = ESDataTypes.Tstring, string fldNameDisp = "", string fldAlias = "", int strLen = 0, bool isPk = false, CESEnum_SysId sysIdName = CESEnum_SysId.none, bool isReadonly = false, string fldExpr = "", bool blobIsFile = true, string dftBlobFileName = "", bool isAbstractFld = false, bool noRead = false)
    {
        subTables[tableName].AddField(fldName, dataType, fldNameDisp, fldAlias, strLen, isPk, sysIdName, isReadonly, fldExpr, "", 0, isAbstractFld, blobIsFile, dftBlobFileName, 0, "", "", noRead, false, true, true);
    }

    /// <summary>
    /// Links the main table to subTable: CreateFk receives an empty father. The update action
    /// defaults to none here, which overrides FkInfo's cascade default.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFk(string subTable, string pks, string fks, Enum_DelAction delAction = Enum_DelAction.cascade, Enum_DelAction updAction = Enum_DelAction.none)
    {
        CreateFk("", subTable, pks, fks, delAction, updAction);
    }

    /// <summary>
    /// Links subTable to another sub-table named fatherTable instead of to the main table.
    /// fatherTable must already have its own FK, or the new link is left out of fkList.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFk(string fatherTable, string subTable, string pks, string fks, Enum_DelAction delAction = Enum_DelAction.cascade, Enum_DelAction updAction = Enum_DelAction.none)
    {
        CreateFk(fatherTable, subTable, pks, fks, delAction, updAction);
    }

    /// <summary>
    /// Builds one FkInfo from two comma lists. Pairs are matched by position after lowercasing, so
    /// pks "ID,Code" and fks "MainId,MainCode" give PkFlds [id, code] and FkFlds [mainid,
    /// maincode]. The two lists are not checked for equal length.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private FkInfo CreateFk(string fatherTable, string subTable, string pks, string fks, Enum_DelAction delAction = Enum_DelAction.cascade, Enum_DelAction updAction = Enum_DelAction.none)
    {
        FkInfo fk = new FkInfo();
        fk.SubTableName = subTable;
        fk.DelAction = delAction;
        fk.UpdAction = updAction;
        fk.FatherTable = fatherTable;
        // Db is copied only if the sub-table is already registered; otherwise it stays null and
        // FullSubTableName returns the bare name.
        if (subTables.ContainsKey(subTable))
            fk.Db = subTables[subTable].Db;
        string[] pkArr = pks.ToLower().Split(FldSeparator);
        string[] fkArr = fks.ToLower().Split(FldSeparator);
        fk.PkFlds.AddRange(pkArr);
        fk.FkFlds.AddRange(fkArr);
        if (!fkList.Contains(fk))
        {
            // A link from the main table goes to the end of fkList.
            if (string.IsNullOrEmpty(fatherTable))
                fkList.Add(fk);
            else
            {
                // A link with a father goes just before the first entry whose SubTableName equals
                // fatherTable. For example, [A] and then AddFk("A", "B", ...) gives [B, A]. If no
                // such entry exists, the loop adds nothing to fkList, though fkBySubTable still
                // receives the FK below.
                for (int i = 0; i < fkList.Count; i++)
                {
                    if (fkList[i].SubTableName == fatherTable)
                    {
                        fkList.Insert(i, fk);// 有父子表，将子表的fk项放到父表前面
                        break;
                    }
                }
            }
        }

        // A second FK for the same sub-table is not stored here, so the first registration stays
        // the one FindFk returns.
        if (!fkBySubTable.ContainsKey(subTable))
            fkBySubTable.Add(subTable, fk);
        return fk;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFk_nouse(string subTable, params string[] pairs)
    {
        CreateFkByPairs(subTable, Enum_DelAction.cascade, Enum_DelAction.none, pairs);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFk_nouse(string subTable, Enum_DelAction delAction, params string[] pairs)
    {
        CreateFkByPairs(subTable, delAction, Enum_DelAction.none, pairs);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFk_nouse(string subTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        CreateFkByPairs(subTable, delAction, updAction, pairs);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddRestrictFk_nouse(string subTable, int restrictDesc, params string[] pairs)
    {
        FkInfo fk = CreateFkByPairs(subTable, Enum_DelAction.restrict, Enum_DelAction.none, pairs);
        fk.RestrictDesc = restrictDesc;
    }

    /// <summary>
    /// Registers a restrict link from the main table. restrictDesc becomes the user-error code
    /// CheckRestrict reports when dependent rows exist; 0 keeps the generic ErrCodeRestrictExists
    /// message.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddRestrictFk(string subTable, int restrictDesc, string pks, string fks)
    {
        FkInfo fk = CreateFk("", subTable, pks, fks, Enum_DelAction.restrict, Enum_DelAction.none);
        fk.RestrictDesc = restrictDesc;
    }

    /// <summary>
    /// Link from the main table given as alternating field names; it passes an empty father to
    /// CreateFkWithFather.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private FkInfo CreateFkByPairs(string subTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        return CreateFkWithFather(subTable, "", delAction, updAction, pairs);
    }


    /// <summary>
    /// Reads pairs as pk, fk, pk, fk, so ("id", "mainid", "code", "maincode") gives PkFlds [id,
    /// code] and FkFlds [mainid, maincode]. Names keep their case, unlike CreateFk. An odd count
    /// makes pairs[i + 1] run past the end and throw IndexOutOfRangeException.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private FkInfo CreateFkWithFather(string subTable, string fatherTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        FkInfo fk = new FkInfo();
        fk.SubTableName = subTable;
        fk.DelAction = delAction;
        fk.UpdAction = updAction;
        fk.FatherTable = fatherTable;
        if (subTables.ContainsKey(subTable))
            fk.Db = subTables[subTable].Db;

        for (int i = 0; i < pairs.Length; i += 2)
        {
            fk.PkFlds.Add(pairs[i]);
            fk.FkFlds.Add(pairs[i + 1]);
        }

        // Placement follows the same rule as CreateFk: appended when there is no father, otherwise
        // inserted before the father's entry or left out if that entry is missing.
        if (string.IsNullOrEmpty(fatherTable))
            fkList.Add(fk);
        else
        {
            for (int i = 0; i < fkList.Count; i++)
            {
                if (fkList[i].SubTableName == fatherTable)
                {
                    fkList.Insert(i, fk);// 有父子表，将子表的fk项放到父表前面
                    break;
                }
            }
        }

        if (!fkBySubTable.ContainsKey(subTable))
            fkBySubTable.Add(subTable, fk);
        return fk;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFk_nouse(string fatherTable, string subTable, Enum_DelAction delAction, params string[] pairs)
    {
        CreateFkWithFather(subTable, fatherTable, delAction, Enum_DelAction.none, pairs);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddFk_nouse(string fatherTable, string subTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        CreateFkWithFather(subTable, fatherTable, delAction, updAction, pairs);
    }


    /// <summary>
    /// Records one lowercased field pair with both actions set to cascade, but only in
    /// actualFkList. Such a link has no father and no Db, and is used only by Delete through
    /// ClearActualFk.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddActualFk(string subTable, string pkFld, string fkFld)
    {
        FkInfo fk = new FkInfo();
        fk.SubTableName = subTable;
        fk.DelAction = Enum_DelAction.cascade;
        fk.UpdAction = Enum_DelAction.cascade;
        fk.PkFlds.Add(pkFld.ToLower());
        fk.FkFlds.Add(fkFld.ToLower());

        actualFkList.Add(fk);
    }

    /// <summary>
    /// A null or empty tableName targets the main table. A name that is not a registered sub-table
    /// returns without doing anything instead of throwing.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void AddAk(string tableName, string akFlds) // null 主表
    {
        BOTable akTable = null;
        if (string.IsNullOrEmpty(tableName))
            akTable = MainTable;
        else
        {
            if (!subTables.ContainsKey(tableName))
                return;
            akTable = SubTable(tableName);
        }
        akTable.AddAk(akFlds, 0);
    }

    /// <summary>
    /// Joins, in dictionary order, the names of every sub-table whose GetIt is true. For example,
    /// GetIt on T1 and T3 gives "T1,T3". Returns "" when none is flagged, which makes GetOne and
    /// GetList skip sub-tables.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string SubTablesToGet_()
    {
        string ret = "";
        foreach (string key in subTableInfos.Keys)
        {
            if (subTableInfos[key].GetIt == true)
            {
                if (ret != "")
                    ret += ",";
                ret += key;
            }
        }
        return ret;
    }

    /// <summary>
    /// Maps the numeric function id to text through GetErrMsg and logs that text with the string
    /// overload.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool LogAction(int funcName, string opDesc = "", CESEnum_AppNo appNo = CESEnum_AppNo.ExcelClient,
        CESEnum_LogType logType = CESEnum_LogType.UserOperation, string rtId = "", string rcId = "", string wiId = "",
        bool commit = false, string appDb = "")
    {
        string func = GetErrMsg(funcName);
        return LogAction(func, opDesc, appNo, logType, rtId, rcId, wiId, commit, appDb);
    }

    /// <summary>
    /// Fills row 0 of the log table with session, user, client and operation data, then inserts it.
    /// Returns false, with the error stored through SetErr, if the insert fails or anything throws.
    /// EndTrans runs in finally on every path.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool LogAction(string funcName, string opDesc = "", CESEnum_AppNo appNo = CESEnum_AppNo.ExcelClient,
        CESEnum_LogType logType = CESEnum_LogType.UserOperation, string rtId = "", string rcId = "", string wiId = "",
        bool commit = false, string appDb = "")
    {
        int n = 0;
        // Clears the previous log row so values from an earlier call cannot leak into this one.
        logTable.ClearValues();
        bool trans01 = false;
        try
        {
            if (commit == true)
                BeginTrans(ref trans01);
            string logId = "";
            // Only when appDb is given and the current accessor's db equals CConstAppDB.sAppdbName
            // is the log id drawn through a separate accessor created for appDb. The row itself is
            // still inserted through logTable's accessor.
            if (appDb != "" && m_oDba.db == CConstAppDB.sAppdbName)
            {
                CESTypeConnState st1 = st;
                st1.db = appDb;
                IDBAccessor dba2 = DBHelper.CreateDba(st1);
                logId = DBHelper.GetSysId_s(dba2, CESEnum_SysId.SysIdLogId, 1);
            }
            else
                logId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLogId, 1);
            logTable.SetFldValue("logId", logId, n);
            logTable.SetFldValue("sesId", m_oConnState.loginInfo.sesId, n);
            logTable.SetFldValue("userId", m_oConnState.loginInfo.userId, n);
            logTable.SetFldValue("userLogin", m_oConnState.loginInfo.userLogin, n);
            logTable.SetFldValue("userName", m_oConnState.loginInfo.userName, n);
            logTable.SetFldValue("computerName", m_oConnState.clientInfo.computerName, n);
            logTable.SetFldValue("ip", m_oConnState.clientInfo.ip, n);
            logTable.SetFldValue("agentId", m_oConnState.loginInfo.agentId, n);
            logTable.SetFldValue("agentLogin", m_oConnState.loginInfo.agentLogin, n);
            logTable.SetFldValue("agentName", m_oConnState.loginInfo.agentName, n);
            logTable.SetFldValue("appNo", m_oConnState.loginInfo.appNo, n);
            // Unlike every other field, opTime is set with the text of dbFuncSpec(dbfSysDateTime)
            // and flagged plainText.
            logTable.SetFldValue("opTime", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), n, false, null, Enum_FldValueState.plainText);
            logTable.SetFldValue("logType", logType, n);
            logTable.SetFldValue("funcName", funcName, n);
            // An empty opDesc falls back to funcName, so the description column is filled whenever
            // funcName is.
            logTable.SetFldValue("opDesc", opDesc == "" ? funcName : opDesc, n);
            logTable.SetFldValue("rtId", rtId, n);
            logTable.SetFldValue("rcId", rcId, n);
            logTable.SetFldValue("wiId", wiId, n);
            if (!logTable.Add2DB())
            {
                SetErr(logTable.ErrInfo);
                return false;
            }
            // With commit false the method returns true after the insert and leaves committing to
            // the caller's transaction.
            if (commit == true)
            {
                return CommitTrans(ref trans01);
            }

            return true;
        }
        catch (Exception exception)
        {
            SetErr(exception);
            return false;
        }
        finally
        {
            EndTrans(trans01);
        }
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string GetDisplayName(Enum_DispName resourceId)
    {
        return GetDisplayName((int)resourceId);
    }

    /// <summary>
    /// Id 0 returns "" without a lookup. Any exception from ResourceExternal.ErrMsg is swallowed
    /// and also yields "".
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string GetDisplayName(int resourceId)
    {
        if (resourceId == 0)
            return "";
        string ret = "";
        try
        {
            ret = ResourceExternal.ErrMsg(resourceId);
        }
        catch
        {
            ret = "";
        }
        return ret;
    }

    /// <summary>
    /// Passes straight to ResourceExternal.ErrMsg2. Unlike GetDisplayName, exceptions reach the
    /// caller.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string GetErrMsg2(int errcode, params string[] paras)
    {
        return ResourceExternal.ErrMsg2(errcode, paras);
    }

    /// <summary>
    /// Clears row values in the main table and in every sub-table, but leaves their filters in
    /// place; ClearFilter does the reverse and ClearValuesAndFilter does both.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void ClearValues()
    {
        mainTable.ClearValues();
        foreach (BOTable subT in subTables.Values)
            subT.ClearValues();
    }



    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void ClearFilter()
    {
        mainTable.ClearFilter();
        foreach (BOTable subT in subTables.Values)
            subT.ClearFilter();
    }



    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void ClearValuesAndFilter()
    {
        mainTable.ClearValuesAndFilter();
        foreach (var kvp in subTables)
            kvp.Value.ClearValuesAndFilter();
    }



    /// <summary>
    /// Forwards to the main table's generic getter, but the result is typed object, so callers
    /// still cast.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected object GetMainFldValue<T>(string fldName)
    {
        return mainTable.GetFldValue<T>(fldName);
    }

    /// <summary>
    /// Sets the field on the main table, then copies the same value into the paired FK field of
    /// every existing row of each registered sub-table linked directly to the main table. For
    /// example, with an FK main.id to T1.mainid, SetMainFldValue("ID", 5) sets mainid to 5 in every
    /// T1 row.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void SetMainFldValue(string fldName, object v)
    {
        mainTable.SetFldValue(fldName, v);
        // 有外键的子表，相同字段要赋相同的值
        // 子表未填主表疏链，也是修改相应的值
        foreach (FkInfo fk in fkList)
        {
            // Only links whose father is empty or the main table's name take part; links between
            // sub-tables are not followed.
            if (subTables.ContainsKey(fk.SubTableName) && (string.IsNullOrEmpty(fk.FatherTable) || fk.FatherTable == mainTable.TableName))
            {
                for (int ii = 0; ii < fk.PkFlds.Count; ii++)
                {
                    // The field name is matched case-insensitively, so "ID" finds the lowercased
                    // "id" that CreateFk stores.
                    if (fk.PkFlds[ii].ToLower() == fldName.ToLower())
                    {
                        BOTable subTable = subTables[fk.SubTableName];
                        // Only rows already present are updated; sub-table rows added after this
                        // call do not get the value.
                        for (int i = 0; i < subTable.RecordNum; i++)
                        {
                            subTable.SetFldValue(fk.FkFlds[ii], v, i);
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Writes only the named sub-table, with no FK propagation. An unknown tname throws
    /// KeyNotFoundException.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void SetSubFldValue(string tname, string fldName, object v, int index = 0)
    {
        subTables[tname].SetFldValue(fldName, v, index);
    }

    /// <summary>
    /// Loads one main record through GetMainList, then each requested sub-table. Errors are stored
    /// with SetErr and reported as false. Zero main rows or an empty table list return true after
    /// the main read.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool GetOne(bool simpleMain = false, string subTableNames = "", string mainFlds = "", bool filterInMainOnly = true, bool onlyGetMainTable = false)
    {
        // Clears earlier values first, so a failed or empty read leaves no stale rows behind.
        ClearValues();
        IESRecordset oRs = null;
        bool ret = false;
        try
        {
            // onlyGetMainTable suppresses only the default GetIt list; an explicit subTableNames
            // is still loaded.
            if(!onlyGetMainTable && subTableNames == "")
                subTableNames = SubTablesToGet_();
            ret = GetMainList(true, filterInMainOnly, simpleMain, mainFlds: mainFlds);

            if (!ret)
                return false;
            if (mainTable.RecordNum == 0)
                return true;
            if (string.IsNullOrEmpty(subTableNames))
                return true;
            // 取子表
            string[] ts = subTableNames.Split(',');
            // Batching is used only for two or more sub-tables and when the DBMS type is not WORD.
            // In a batch, QuerySubTable only queues its query, and rows are filled after
            // ExecQueryBatch.
            bool exec = ts.Length > 1 && m_oDba.DBMSType != CLDBCommon.DBMSTypes.WORD;


            // 同步的进行查询请求服务器
            if (exec)
                m_oDba.BeginQueryBatch();
            // A filter on the main table sends every sub-table through GetSubTableByFilter,
            // otherwise through GetSubTableByPk; both paths end in QuerySubTable.
            bool filter = MainTable.HasFilter();
            foreach (string tname in ts)
            {
                // 查询子表
                if (filter)
                    // 只要主表设置了合法字段集,且有值,就用filter取子表,否则用pk取.
                    ret = GetSubTableByFilter(tname);
                else
                    ret = GetSubTableByPk(tname);
                if (!ret)
                    return false;
            }
            if (exec)
            {
                if (!m_oDba.ExecQueryBatch())
                    throw new ESDBException(m_oDba.errDescription);
                // 执行完毕之后逐个取值
                for (int i = 0; i < m_oDba.rsListLengh; i++)
                {
                    oRs = m_oDba.get_rsListItem(i);
                    // Batch result i is read into ts[i], so results must come back in the order
                    // the queries were queued. Names are not trimmed, and "T1, T2" makes SubTable
                    // throw for " T2".
                    BOTable bo = SubTable(ts[i]);
                    if (!bo.GetListFromRs(oRs)) // 从RS中填充BO
                    {
                        this.SetErr(bo.ErrInfo);
                        return false;
                    }
                }
            }
            return true;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            if (oRs != null)
                oRs.Dispose();
        }
    }

    /// <summary>
    /// Reads main rows. Fields come from mainFlds if given; otherwise simpleMain selects only the
    /// PK fields. With filterInMainOnly the BOTable reads with its own filter; otherwise the query
    /// also applies every sub-table's filter through joins.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    internal bool GetMainList(bool simpleGet = false, bool filterInMainOnly = true, bool simpleMain = false, bool append = false, string orderBy = "", string mainFlds = "", bool distinct = false)
    {
        string getFlds = mainFlds;
        if (mainFlds == "")
        {
            if (simpleMain)
                getFlds = mainTable.PkFlds;
        }

        bool ret = true;
        // simpleGet selects BOTable.GetOne, otherwise GetList with append and orderBy; failures
        // copy the table's error.
        if (filterInMainOnly)
        {
            if (simpleGet)
                ret = mainTable.GetOne(getFlds);
            else
                ret = mainTable.GetList(false, getFlds, orderBy, append);
            if (!ret)
                SetErr(mainTable.ErrInfo);
            return ret;
        }
        IESRecordset oRs = null;
        try
        {
            cESParams param = new cESParams();
            string where = "";
            // BuildMainFilter overwrites fromFlds, where and param, so these initial values serve
            // only as defaults.
            string fromFlds = TableFromPart(mainTable, true, true);
            bool foundIt = false;

            // 主表作为父表，被引用表作为子表，取各子表的过滤条件补全主表查询
            BuildMainFilter(ref fromFlds, ref where, ref param, ref foundIt);

            // When a sub-table filter added joins, column names get the view prefix so they stay
            // unambiguous. orderBy "a,b" with view V becomes "V.a,V.b".
            if (foundIt)
            {
                getFlds = MainTable.FldNames(EnumFldPrefix.viewName, false, false, false, false, getFlds, false);
                if (!string.IsNullOrEmpty(orderBy))
                    orderBy = MainTable.ViewName + "." + orderBy.Replace(",", "," + MainTable.ViewName + ".");
            }
            else if (string.IsNullOrEmpty(getFlds))
                getFlds = "*";

            string fromWhere = SqlHelper.MakeSql(getFlds, fromFlds, where, orderBy, false, distinct);
            oRs = m_oDba.ExecQuery(fromWhere, param);
            // Inside a query batch the recordset is not read here; rows are filled later by the
            // batch caller. simpleGet passes 1 as the last argument of GetListFromRs, otherwise 0.
            if (!m_oDba.inQryBatch)
            {
                ret = mainTable.GetListFromRs(oRs, append, simpleGet ? 1 : 0);
                if (!ret)
                    SetErr(MainTable.ErrInfo);
                oRs.Close();
            }

            return ret;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            if (oRs != null)
                oRs.Dispose();
        }
    }

    /// <summary>
    /// Starts from the main filter, then for each sub-table with a non-empty filter ANDs that
    /// filter in, merges that table's FK-chain tables into fromFlds, ANDs the PK=FK joins back to
    /// the main table, and sets foundIt. The single param collects the parameters of every filter
    /// in the order their text is appended.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void BuildMainFilter(ref string fromFlds, ref string where, ref cESParams param, ref bool foundIt)
    {
        param = new cESParams();
        where = "";
        fromFlds = TableFromPart(mainTable, true, true);
        foundIt = false;
        where = mainTable.GetWherePartByFilter(ref param, EnumFldPrefix.viewName);
        string subWhere = "";
        foreach (BOTable sb1 in subTables.Values)// 取各子表，补全过滤条件
        {
            subWhere = sb1.GetWherePartByFilter(ref param, EnumFldPrefix.viewName);
            if (subWhere != "")
            {
                if (where == "")
                    where = subWhere;
                else
                    where = where + " and " + subWhere;

                // 将子表过滤列加入flds中
                Pubfunc.f_mergeSet(FromTablesOfSub(sb1, true, true), ref fromFlds, ',');

                foundIt = true;
                where = WherePkEqFk(sb1.TableName, where, true);
            }
        }
    }

    /// <summary>
    /// Works like GetMainList but returns the open recordset instead of filling the main table; the
    /// caller must dispose it. Returns null after SetErr on failure. getFirstRec passes 1 to GetRs
    /// or MakeSql, and the DBMS type is passed to MakeSql.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected IESRecordset GetMainRs(bool filterInMainOnly = true, bool getPkOnly = false, string orderBy = "", string getFlds = "", bool getFirstRec = false,
        bool asAlias = true, bool distinct = false)
    {
        string getFlds2 = getFlds;
        if (getFlds == "")
        {
            if (getPkOnly)
                getFlds2 = mainTable.PkFlds;
        }

        if (filterInMainOnly)
        {
            IESRecordset oRs1 = MainTable.GetRs(distinct, getFlds2, orderBy, getFirstRec ? 1 : 0, asAlias, false);
            if (oRs1 == null)
                SetErr(mainTable.ErrInfo);
            return oRs1;
        }

        try
        {
            cESParams param = new cESParams();
            string str1 = "";
            string str2 = TableFromPart(mainTable, true, true);
            bool foundIt = false;


            // 主表作为父表，被引用表作为子表，取主表的各记录的外键字段值，根据这些值去被引用表取记录
            str1 = mainTable.GetWherePartByFilter(ref param, EnumFldPrefix.viewName);
            string str4 = "";
            foreach (BOTable sb1 in subTables.Values)// 取各子表，补全过滤条件
            {
                str4 = sb1.GetWherePartByFilter(ref param, EnumFldPrefix.viewName);
                if (str4 != "")
                {
                    if (str1 == "")
                        str1 = str4;
                    else
                        str1 = str1 + " and " + str4;

                    // 将子表过滤列加入flds中
                    Pubfunc.f_mergeSet(FromTablesOfSub(sb1, true, true), ref str2);

                    foundIt = true;
                    str1 = WherePkEqFk(sb1.TableName, str1, true);
                }
            }

            // Here orderBy is mapped through FldNames rather than prefixed by text replacement as
            // in GetMainList.
            if (foundIt)
            {
                getFlds2 = MainTable.FldNames(EnumFldPrefix.viewName, asAlias, false, false, false, getFlds2, true);
                if (!string.IsNullOrEmpty(orderBy))
                    orderBy = MainTable.FldNames(EnumFldPrefix.viewName, false, false, false, false, orderBy, false);

            }
            else if (string.IsNullOrEmpty(getFlds2))
                getFlds2 = "*";
            string sql = SqlHelper.MakeSql(getFlds2, str2, str1, orderBy, false, distinct, getFirstRec ? 1 : 0, m_oDba.DBMSType);
            IESRecordset oRs2 = m_oDba.ExecQuery(sql, param);
            return oRs2;

        }
        catch (Exception ex)
        {

            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// Loads all matching main rows and then sub-tables, like GetOne. selectMainOnly skips
    /// sub-tables even when subTableNames is given. append keeps existing rows in every table, and
    /// hasDistinct reaches the main query only.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool GetList(bool filterInMainOnly = true, bool append = false, string orderBy = "", bool selectMainOnly = false, string mainFlds = "", string subTableNames = "", bool hasDistinct = false) // 并返回主表
    {
        IESRecordset oRs = null;
        try
        {
            bool ret = false;
            // selStr : 子表名列表,比如t1,t2,t3
            string selStr = "";
            if (!selectMainOnly)
            {
                if (!string.IsNullOrEmpty(subTableNames))
                    selStr = subTableNames;
                else
                    selStr = SubTablesToGet_();
            }
                
            // Zero main rows, or no sub-table to load, returns true right after the main read.
            ret = GetMainList(false, filterInMainOnly, false, append, orderBy, mainFlds, hasDistinct);
            if (!ret)
                return false;
            if (MainTable.RecordNum == 0)
                return true;
            if (string.IsNullOrEmpty(selStr)) // 为空说明不需要其他子表
                return true;

            // 取子表
            string[] ts = selStr.Split(',');
            bool exec = ts.Length > 1 && m_oDba.DBMSType != CLDBCommon.DBMSTypes.WORD;


            // 同步的进行查询请求服务器
            if (exec)
                m_oDba.BeginQueryBatch();
            bool filter = MainTable.HasFilter();

            // 查询子表
            for (int i = 0; i < ts.Length; i++)
            {
                // The main-table filter decides the route for every table, and the PK route passes
                // -1 as the main record index.
                if (filter)
                    // 只要主表设置了合法字段集,且有值,就用filter取子表,否则用pk取.
                    ret = GetSubTableByFilter(ts[i], append);
                else
                    ret = GetSubTableByPk(ts[i], -1, append);
                if (!ret)
                    return false;
            }

            if (exec)
            {
                if (!m_oDba.ExecQueryBatch())
                    throw new ESDBException(m_oDba.errDescription);
                oRs = m_oDba.get_rsListItem(0);
                for (int i = 0; i < m_oDba.rsListLengh; i++)
                {
                    oRs = m_oDba.get_rsListItem(i);
                    BOTable bo = SubTable(ts[i]);
                    if (!bo.GetListFromRs(oRs, append)) // 从RS中填充BO
                    {
                        this.SetErr(bo.ErrInfo);
                        return false;
                    }
                }
            }

            return ret;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            if (oRs != null)
                oRs.Dispose();
        }
    }

    /// <summary>
    /// Returns a comma list of sub-table row indexes whose FK field text equals the PK text of main
    /// row indexInMain. For example, main id "7" and sub mainid values "7", "3", "7" give "0,2".
    /// Returns "" when the main table is empty, the index is past the last row, or no FK is
    /// registered for the name.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string LocateInSubTable(string subTableName, int indexInMain = 0)
    {
        if (this.MainTable.RecordNum == 0)
            return "";
        if (indexInMain > this.MainTable.RecordNum - 1)
            return "";
        if (!fkBySubTable.ContainsKey(subTableName))
            return ""; // 传入的表名不是当前内容的子表，认定为错误
        bool same = true;
        string ret = "";
        BOTable bo = SubTable(subTableName);
        FkInfo bx = fkBySubTable[subTableName];
        for (int i = 0; i < bo.RecordNum; i++)
        {
            same = true;
            for (int j = 0; j < bx.PkFlds.Count; j++)
            {
                // Values are compared as text from GetFldText, so both sides must format the same
                // way to match.
                if (MainTable.GetFldText(bx.PkFlds[j], indexInMain)
                    != bo.GetFldText(bx.FkFlds[j], i))
                {
                    same = false;
                    break;
                }
            }
            if (same)
            {
                if (ret != "")
                    ret += ",";
                ret += i;
            }
        }
        return ret;
    }

    /// <summary>
    /// For each restrict link in fkList, counts dependent rows with a parameter set built by
    /// BuildFkParams. The first link with a count above 0 stops the loop and sets
    /// ErrCodeRestrictExists with that table's display name.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool HasRestrictRecords()
    {
        IESRecordset rs = null;
        try
        {
            bool result = false;
            string str2 = "";
            cESParams param = new cESParams();

            foreach (FkInfo fk in fkList)
            {
                if (fk.DelAction == Enum_DelAction.restrict)
                {
                    param.Clear();
                    param = BuildFkParams(fk); // 将fk的pair项对应的主表参数值设置到param中

                    rs = m_oDba.SelectTable(fk.SubTableName, "count(*)", param, null, fk.Db);

                    if (rs.get_fieldsInt(0) > 0)
                    {
                        result = true;
                        str2 = fk.SubTableName;
                        if (subTables.ContainsKey(fk.SubTableName))
                            str2 = subTables[fk.SubTableName].TableNameDisp;
                        break;
                    }
                }

            }
            if (result)
                SetErr(ErrCodeRestrictExists, CESEnum_ErrType.ProgramErr, str2);
            return result;
        }
        finally
        {
            if (rs != null)
                rs.Dispose();
        }
    }

    /// <summary>
    /// Runs CheckRestrict against the main table's current filter, with table-name prefixes.
    /// Descriptions of every blocking row are added to restrictDesc, separated by splitChar.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string RestrictDeleteKeys(ref string restrictDesc, string descFlds = "", string splitChar = ",")
    {                                                     // 本类型删除，是否存在引用约束
        cESParams param = new cESParams();
        string where = MainTable.GetWherePartByFilter(ref param, EnumFldPrefix.tableName);

        string pks = "";
        CheckRestrict(where, param, ref pks, ref restrictDesc, descFlds, splitChar);
        return pks;
    }

    // 检查本类型是否被其他类型的记录引用
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool HasRestrictRefs(string pWherefk, cESParams param)
    {
        // Delete calls this check. A true result means a restrict link found dependent rows, and
        // the error has already been set inside CheckRestrict.
        string restrictDesc = "";
        string keys = "";
        bool result = CheckRestrict(pWherefk, param, ref keys, ref restrictDesc, MainTable.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, true));
        return result;
    }

    /// <summary>
    /// Builds a FROM list starting with the main table and then each table up the FatherTable chain
    /// from startFk. For links main to A and A to B, starting at B's link gives main, B, A.
    /// FatherTable links must not form a cycle, or this loop does not end.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string FromTablesOfFk(FkInfo startFk, bool asView = true)
    {
        string str4 = mainTable.Xh2Aobj0ok(asView, true);
        string str2 = "";
        FkInfo fk0 = startFk;
        bool foundFk = true;
        BOTable bo = null;
        while (foundFk)
        {
            string str3;
            // A registered table contributes its own FROM text from Xh2Aobj0ok. Any other table
            // contributes its plain name, or "db.name name" when startFk has a Db.
            if (subTables.ContainsKey(fk0.SubTableName))
            {
                bo = SubTable(fk0.SubTableName);
                str3 = bo.Xh2Aobj0ok(asView, true);
            }
            else
                str3 = string.IsNullOrEmpty(startFk.Db) ? fk0.SubTableName : fk0.FullSubTableName() + " " + fk0.SubTableName;

            Pubfunc.f_appItemToList(str3, ref str4, ",");
            str2 = fk0.FatherTable;
            if (!string.IsNullOrEmpty(str2)/* 表示有父表，递归取外键 */)
                foundFk = FindFk(str2, ref fk0);
            else
                foundFk = false;
        }
        return str4;
    }

    /// <summary>
    /// Returns "" for an unregistered name instead of throwing, then builds the same FROM list as
    /// FromTablesOfSub.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string FromTablesOfSubName(string subTableName, bool asView = false, bool notExtend = true)
    {
        // 找到该表的外键，含递归到字表
        if (!subTables.ContainsKey(subTableName))
            return "";
        BOTable bo = SubTable(subTableName);
        return FromTablesOfSub(bo, asView, notExtend);
    }

    /// <summary>
    /// Like FromTablesOfFk but walks from a BOTable. The walk stops at the first table without an
    /// FK or with a father that is not a registered sub-table, so unregistered fathers are left out
    /// of the FROM list.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string FromTablesOfSub(BOTable pBo, bool asView = false, bool notExtend = true)
    {
        string str4 = mainTable.Xh2Aobj0ok(asView, notExtend);
        FkInfo fk = null;//所有外键
        BOTable bo = pBo;
        string str2 = "";
        bool foundFk = false;
        while (bo != null)
        {
            Pubfunc.f_appItemToList(bo.Xh2Aobj0ok(asView, notExtend), ref str4, ",");
            foundFk = FindFk(bo.TableName, ref fk);
            //取不到也是表示根表，跳出
            bo = null;
            if (foundFk == true)
            {
                str2 = fk.FatherTable;
                if (!string.IsNullOrEmpty(str2)/* 表示有父表，递归取外键 */ && subTables.ContainsKey(str2))
                    bo = SubTable(str2);
            }
        }
        return str4;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string TableFromPart(BOTable bo, bool asView = false, bool notExtend = true)
    {
        return bo.Xh2Aobj0ok(asView, notExtend);
    }

    /// <summary>
    /// For each restrict link in fkList order, selects descriptive columns of the dependent table
    /// joined back to the main table under pWherefk. At the first link with rows it collects every
    /// row's description into restrictDesc, sets the error, and stops, so only one blocking table
    /// is reported.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool CheckRestrict(string pWherefk, cESParams param, ref string keys, ref string restrictDesc, string descFlds = "", string splitChar = ",")
    {
        IESRecordset oRs = null;
        try
        {
            string sql2 = "";
            bool result = false;

            string keysAbstracts = "", keyAbstract = "", descflds1 = "", descflds2 = "", str4 = "";
            BOTable bo = null;
            string[] dsflds = null;
            int datapos = 0;

            foreach (FkInfo fk in fkList)
            {
                // 遇到restrict类型的，就检查依次检查其他表对应是否存在记录
                if (fk.DelAction == Enum_DelAction.restrict)
                {
                    // For a registered sub-table, the description columns come from FldNames with
                    // its extra flag set, falling back to the general list when that flag gives
                    // none.
                    if (subTables.ContainsKey(fk.SubTableName))
                    {
                        bo = SubTable(fk.SubTableName);
                        descflds1 = bo.FldNames(EnumFldPrefix.tableName, false, false, true, false, "", true, true);
                        if (string.IsNullOrEmpty(descflds1)) // 如果没有_相关列则显示一般字段
                            descflds1 = bo.FldNames(EnumFldPrefix.tableName, false, false, true, false, "", true); // 显示一般列
                    }
                    else
                    {
                        // For an unregistered table, the FK fields themselves, written as
                        // "table.field", serve as the description columns.
                        descflds1 = "";
                        foreach (string fkFld in fk.FkFlds)
                            Pubfunc.f_appItemToList(fk.SubTableName + "." + fkFld, ref descflds1, ",");
                    }
                    // Table prefixes are stripped and the names joined with "_". For example,
                    // "T.a,T.b" becomes "a_b", the field spec RecAbstract uses to describe each
                    // row.
                    dsflds = descflds1.Split(FldSeparator);
                    descflds2 = "";
                    for (int n = 0; n < dsflds.Length; n++)
                    {
                        datapos = dsflds[n].IndexOf(".");
                        Pubfunc.f_appItemToList(datapos >= 0 ? dsflds[n].Substring(datapos + 1) : dsflds[n], ref descflds2, "_");
                    }

                    // The caller's condition is extended with the PK=FK joins along the link's
                    // chain, using table names.
                    keysAbstracts = pWherefk;
                    AppendFkWhere(fk, ref keysAbstracts, false);

                    str4 = "select " + descflds1 + " from " + FromTablesOfFk(fk, false);
                    if (keysAbstracts != "")
                        str4 = str4 + " where " + keysAbstracts;

                    oRs = m_oDba.ExecQuery(str4, param);
                    if (oRs.rowCount > 0)
                    {
                        result = true;
                        sql2 = fk.SubTableName;
                        if (subTables.ContainsKey(fk.SubTableName))
                            sql2 = subTables[fk.SubTableName].TableNameDisp;

                        // Each row adds one description, with "-" between its fields and splitChar
                        // between rows.
                        while (!oRs.eof)
                        {
                            if (restrictDesc != "")
                                restrictDesc = restrictDesc + splitChar;
                            keyAbstract = DBHelper.RecAbstract(oRs, descflds2, false, "-");
                            restrictDesc = restrictDesc + keyAbstract;
                            oRs.MoveNext();
                        }
                        if (fk.RestrictDesc == 0)
                        {
                            SetErr(ErrCodeRestrictExists, CESEnum_ErrType.ProgramErr, sql2);
                            break;
                        }
                        else
                        {
                            SetErr(fk.RestrictDesc, CESEnum_ErrType.userErr, new string[] { restrictDesc });
                            break;
                        }
                    }
                }
            }
            return result;
        }
        finally
        {
            if (oRs != null)
                oRs.Dispose();
        }
    }
    #region 数据访问
    // Delete, byFilter 为true则是按筛选条件删除；否则按主表主键删除
    // commit 为true表示该函数决定是否提交，否则由上层函数决定是否提交

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool Delete(bool byFilter = false, bool commit = true, bool checkRestrict = true)
    {
        // Deletes the main rows: by the main filter when byFilter is true, otherwise by the main
        // PK. Restrict links are checked first, then every other link's action runs on its
        // dependent table, then actual links, and finally the main delete. With commit false the
        // caller owns the transaction, and EndTrans runs in finally either way.
        bool trans01 = false;
        try
        {
            cESParams param = new cESParams();
            string mainWhere = "";

            if (byFilter)
            {
                mainWhere = mainTable.GetWherePartByFilter(ref param, EnumFldPrefix.tableName);
                // An empty filter becomes the never-true "(1 <> 1)", so a missing filter deletes
                // nothing rather than every row.
                if (string.IsNullOrEmpty(mainWhere))
                    mainWhere = string.Format("(1 <> 1)"); // 什么也不满足
                // Main PK values are loaded only when actual links exist, because ClearActualFk
                // reads them row by row.
                if (actualFkList.Count > 0)//只有要级联删除关系的表，才需要把pkfld取出来
                    mainTable.GetList(false, mainTable.PkFlds);
            }
            else
                mainWhere = mainTable.GetWherePartByPk(ref param, EnumFldPrefix.tableName);
            string fkWhere = mainWhere;
            string str1 = "";


            // The restrict check runs before the transaction opens; a blocked delete returns false
            // with the error already set.
            if (checkRestrict && HasRestrictRefs(mainWhere, param))
                return false;


            string sql1 = "";
            string value1 = "";
            string str2 = "";
            if (commit)
                BeginTrans(ref trans01);

            BOTable subBo = null;

            foreach (FkInfo fk in fkList)
            {
                // Restrict links are not matched by any case of the switch, so they only block and
                // never change data.
                if (fk.DelAction != Enum_DelAction.none)
                {
                    sql1 = fk.SubTableName;
                    fkWhere = mainWhere;
                    // Each statement joins the dependent table back to the main table with table
                    // names. For example, "delete T1 from M, T1 where M.id=? And M.id=T1.mainid",
                    // with parameters from the main where.
                    AppendFkWhere(fk, ref fkWhere, false);
                    str2 = FromTablesOfFk(fk, false); // 不取视图名

                    switch (fk.DelAction)
                    {
                        case Enum_DelAction.cascade:
                            str1 = "delete " + sql1 + " from " + str2;
                            if (fkWhere != "")
                                str1 = str1 + " where " + fkWhere;
                            m_oDba.ExecSql(ref str1, param, null);
                            break;
                        // setnull and setdefault need a registered sub-table, since SubTable
                        // throws for any other name. setnull writes the literal null into every FK
                        // field.
                        case Enum_DelAction.setnull:
                            subBo = SubTable(sql1);
                            str1 = "update " + sql1 + " set ";

                            // set 多个fl
                            for (int ii = 0; ii < fk.FkFlds.Count; ii++)
                            {
                                value1 = fk.DelAction == Enum_DelAction.setnull ? "null" : subBo.Flds[fk.FkFlds[ii]].DftValue(true).ToString();
                                if (ii > 0)
                                    str1 += ",";
                                str1 = str1 + fk.FkFlds[ii] + "=" + value1;
                            }
                            str1 = str1 + " from " + str2;
                            str1 = str1 + " where " + fkWhere;
                            m_oDba.ExecSql(ref str1, param, null);
                            break;

                        // setdefault puts the text of each FK field's DftValue(true) straight into
                        // the SET clause of the statement.
                        case Enum_DelAction.setdefault:
                            subBo = SubTable(sql1);
                            str1 = "update " + sql1 + " set ";

                            for (int ii = 0; ii < fk.FkFlds.Count; ii++)
                            {
                                value1 = fk.DelAction == Enum_DelAction.setnull ? "null" : subBo.Flds[fk.FkFlds[ii]].DftValue(true).ToString();
                                if (ii > 0)
                                    str1 += ",";
                                str1 = str1 + fk.FkFlds[ii] + "=" + value1;
                            }
                            str1 = str1 + " from " + str2;
                            str1 = str1 + " where " + fkWhere;
                            m_oDba.ExecSql(ref str1, param, null);
                            break;
                    }
                }
            }

            // Actual links are cleared after the FK actions and before the main rows are deleted.
            if (actualFkList.Count > 0)
            {
                foreach (FkInfo actualFk in actualFkList)
                {
                    ClearActualFk(actualFk);
                }
            }


            bool deleted = true;

            // commit参数，外部可决定bset的delete流程，是commit还是留待外部
            deleted = mainTable.Delete(byFilter);
            if (!deleted)
            {
                m_err =  mainTable.ErrInfo;
                return false;
            }

            if (commit)
                deleted = CommitTrans(ref trans01);

            return deleted;
        }
        finally
        {
            EndTrans(trans01);
        }
    }

    /// <summary>
    /// Handles only single-field links; links with more than one key field return at once. Runs two
    /// statements for each main row whose key text is not empty.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ClearActualFk(FkInfo pR)
    {
        if (pR.PkFlds.Count > 1)
            return;//不支持多key的表

        cESParams param = new cESParams();
        BOFld fatherKeyFld = MainTable.Flds[pR.PkFlds[0]];
        string subFld = pR.FkFlds[0];
        string sql1 = "";
        string val1 = "";
        string tempTable = "";
        string tet = "";

        // 循环每条记录，取出fatherKeyFld字段值
        for (int il = 0; il < MainTable.RecordNum; il++)
        {
            val1 = fatherKeyFld.Value(il).ToString();
            if (val1 == "")
                continue;

            tet = "Update {0} Set {1}=? Where {2} In(Select Top 1 {2} From {0} Where {1}=?) And {1}=?";
            sql1 = string.Format(tet, pR.FullSubTableName(), subFld, subFld, val1); // 置外键为null
            m_oDba.ExecSql(ref sql1, param, null);

            tempTable = string.Format("DerKeyTempk*subFld*_{0}", subFld, val1);
            tet = "select {1} into {2} from {0} where {4}=?;update {0} set {6}=? where {6} in(select {1} from {3});Drop Table {2}";
            sql1 = string.Format(tet, pR.FullSubTableName(), subFld, tempTable, tempTable, subFld, val1, subFld, val1);
            m_oDba.ExecSql(ref sql1, param, null);
        }

    }
    #endregion

    /// <summary>
    /// Inserts the main row first, then SetBOTable(main), then each sub-table whose SaveAction is
    /// add or add_upd or whose name is in subtables. The first failed insert stops the loop with
    /// m_err set, and nothing is committed. Rows are marked saved only after success.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool Add(bool commit = true, string subtables = "", bool checkUnique = true)
    {
        bool trans01 = false;

        try
        {
            if (commit)
                BeginTrans(ref trans01);

            // 自身add,并取lastId和lastPks;
            bool ret = false;
            ret = mainTable.Add2DB(checkUnique: checkUnique);

            if (!ret)
            {
                m_err = mainTable.ErrInfo;
                return false;
            }


            SetBOTable(mainTable); // 回调生成BO中的字段值,如自动编号,PK值

            // 子表add
            List<string> subts = new List<string>();
            // Names are split on commas without trimming, and a listed name overrides the table's
            // SaveAction.
            if (subtables != "")
                subts = new List<string>(subtables.Split(','));

            foreach (BOTable subT in subTables.Values)
            {
                if (subTableInfos[subT.TableName].SaveAction == Enum_SaveAction.add || subTableInfos[subT.TableName].SaveAction == Enum_SaveAction.add_upd
                    || subts.Contains(subT.TableName))
                {
                    ret = subT.Add2DB();
                    if (!ret)
                    {
                        m_err = subT.ErrInfo; 
                        break;
                    }

                    SetBOTable(subT);// 回调生成BO中的字段值,如自动编号,PK值
                }
            }
            // If no sub-table qualifies, ret still holds the main insert's result.
            if (!ret)
                return false;

            if(commit)
                ret = CommitTrans(ref trans01);
            // With commit false, rows are marked saved even though the caller has not committed
            // yet.
            if (ret)
            {
                // 回调
                MarkAllSaved();
            }
            return ret;
        }
        finally
        {
            EndTrans(trans01);
        }
    }

    /// <summary>
    /// Runs link update actions first, then qualifying sub-tables through UpdateSubTable, then the
    /// main row, calling SetBOTable after each. Any failure returns false with the error set, and
    /// nothing is committed.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool Update(bool commit = true, string subtables = "", bool ignoreDftAction = false)
    {
        bool trans01 = false;
        
        try
        {
            if (commit)
                BeginTrans(ref trans01);
            
            bool ret = true;

            // ApplyUpdAction returns early for registered sub-tables, so only tables known solely
            // through an FK are rewritten here.
            foreach (FkInfo fk in fkList)
                ApplyUpdAction(fk);

            cESParams param = new cESParams();
            MainTable.GetWherePartByPk(ref param, EnumFldPrefix.tableName, false, -1, false, true);

            // 子表 update
            List<string> subts = new List<string>();
            if (subtables != "")
                subts = new List<string>(subtables.Split(','));

            foreach (BOTable subT in subTables.Values)
            {
                // ignoreDftAction true writes only the tables named in subtables. Otherwise a
                // table qualifies by SaveAction update or add_upd, or by being listed.
                if(ignoreDftAction)
                {
                    if (!subts.Contains(subT.TableName))
                        continue;
                }
                else
                {
                    if (subTableInfos[subT.TableName].SaveAction != Enum_SaveAction.update && subTableInfos[subT.TableName].SaveAction != Enum_SaveAction.add_upd
                    && !subts.Contains(subT.TableName))
                        continue;
                }
                ret = UpdateSubTable(subT.TableName, false);// 以主表当前主键值为子表的外键值，修改子表内容
                if (!ret)
                    return false;

                SetBOTable(subT);// 回调生成BO中的字段值,如自动编号,PK值
            }
            ret = mainTable.Update2DB();
            if (!ret)
            {
                m_err = mainTable.ErrInfo;
                return false;
            }
            SetBOTable(mainTable); // 回调生成BO中的字段值,如自动编号,PK值

            if (commit)
                ret = CommitTrans(ref trans01);
            if (ret)
            {
                // 回调
                MarkAllSaved();
            }
            return ret;
        }
        finally
        {
            EndTrans(trans01);
        }
    }



    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private cESParams BuildFkParams(FkInfo pR, bool orgValue = false) // 将pR的pair项对应的主表参数值赋值到param中
    {
        cESParams param = new cESParams();
        string str1 = "", str2 = "";
        object o1 = null;
        BOFld fld = new BOFld();

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            for (int n = 0; n < pR.PkFlds.Count; n++)
            {
                str1 = pR.PkFlds[n];
                str2 = pR.FkFlds[n];
            }
            fld = MainTable.Flds[str1];
            o1 = fld.Value(i, orgValue);
            DBHelper.SetCol(ref param, str2, o1, fld.DataType, o1 == null);
        }
        return param;
    }
    /// <summary>
    /// Finds the link the same way FindFk does, the dictionary first and then a scan of fkList, and
    /// returns null when the table has no link.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private cESParams BuildFkParamsBySubTable(string subTName, bool orgValue = false) // 将某fk的主表参数值设置到param中
    {
        cESParams param = new cESParams();
        FkInfo fk = null;
        if (fkBySubTable.ContainsKey(subTName))
            fk = fkBySubTable[subTName];
        else
        {
            foreach (FkInfo item in fkList)
            {
                if (item.SubTableName == subTName)
                {
                    fk = item;
                    break;
                }
            }
        }
        if (fk == null)
            return null;

        return BuildFkParams(fk, orgValue);
    }

    /// <summary>
    /// Ignores none and restrict. For each main row, param2 matches the FK fields against the PK
    /// values read with the flag set to true. setnull then sets those fields to null, and any other
    /// action deletes the matching rows.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ApplyDelAction(FkInfo fk) // 处理子表的数据设置问题
    {
        if (fk.DelAction == BOSet.Enum_DelAction.none || fk.DelAction == Enum_DelAction.restrict)
            return;
        cESParams param = new cESParams(); // 子表参数 
        cESParams param2 = new cESParams(); // 当前表参数 

        object o1 = null;
        object o2 = null;
        BOFld fld = new BOFld();
        bool setNull = fk.DelAction == BOSet.Enum_DelAction.setnull;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            param.Clear();
            param2.Clear();
            for (int n = 0; n < fk.PkFlds.Count; n++)
            {
                fld = MainTable.Flds[fk.PkFlds[n]];
                o1 = fld.Value(i, true);
                o2 = fld.Value(i, false);
                DBHelper.SetCol(ref param2, fk.FkFlds[n], o1, fld.DataType);
                if (setNull)
                    DBHelper.SetCol(ref param, fk.FkFlds[n], "", fld.DataType, true);
                else
                    DBHelper.SetCol(ref param, fk.FkFlds[n], o2, fld.DataType, false);

            }
            if (setNull)
                m_oDba.UpdateTable(fk.SubTableName, param, param2);
            else
                m_oDba.DeleteTable(fk.SubTableName, param2);
        }
    }

    /// <summary>
    /// For each main row, rewrites FK fields matching the PK values read with the flag set to true.
    /// setnull writes null, setdefault writes the field's DftValue(false), and any other action
    /// writes the current value; for example, cascade with id changed from 5 to 8 sets mainid to 8
    /// where it was 5.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ApplyUpdAction(FkInfo fk) // 处理子表的数据设置问题
    {
        // Registered sub-tables return here, since Update writes them itself through
        // UpdateSubTable.
        if (subTables.ContainsKey(fk.SubTableName))
            return; // 子表设置过数据后就不再设置
        if (fk.UpdAction == BOSet.Enum_DelAction.none || fk.UpdAction == Enum_DelAction.restrict)
            return;
        cESParams param = new cESParams(); // 子表参数 
        cESParams param2 = new cESParams(); // 当前表参数 
        object o1 = null;
        object o2 = null;
        BOFld fld = new BOFld();
        bool setNull = fk.UpdAction == BOSet.Enum_DelAction.setnull;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            param.Clear();
            param2.Clear();
            for (int n = 0; n < fk.PkFlds.Count; n++)
            {
                fld = MainTable.Flds[fk.PkFlds[n]];
                o1 = fld.Value(i, true);
                o2 = fld.Value(i, false);
                if (fk.UpdAction == Enum_DelAction.setdefault)
                    o2 = fld.DftValue(false);
                DBHelper.SetCol(ref param2, fk.FkFlds[n], o1, fld.DataType);
                if (setNull)
                    DBHelper.SetCol(ref param, fk.FkFlds[n], "", fld.DataType, true);
                else
                    DBHelper.SetCol(ref param, fk.FkFlds[n], o2, fld.DataType);

            }
            m_oDba.UpdateTable(fk.SubTableName, param, param2);
        }
    }

    // 对子表的增删改函数，如需要可以补充自定义的GetSubTable/DelSubTable/UpdateSubTable/AddSubTable函数
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool UpdateSubTable(string tname, bool commit = true, string whereMain = "", cESParams whereParam = null, string flds = "")
    {
        // Writes one sub-table according to its RelaType, opening its own transaction only when
        // commit is true, then calls SetBOTable. An unknown tname throws KeyNotFoundException.
        bool trans01 = false;
        try
        {
            bool result = true;
            BOTable subT = subTables[tname];
            if (commit)
                BeginTrans(ref trans01);

            switch (subTableInfos[tname].RelaType)
            {
                case Enum_RelaType.One2One:
                    result = subT.Update2DB(-1, "", flds);
                    if (!result)
                    {
                        m_err = subT.ErrInfo;
                        return false;
                    }
                    break;
                case Enum_RelaType.One2Many:
                    {
                        // One2Many requires at least one main row; otherwise it fails with error
                        // 10121 before deleting anything.
                        if (mainTable.RecordNum == 0)
                        {
                            SetErr(10121, CESEnum_ErrType.ProgramErr);
                            return false;
                        }
                        // 主表一条记录对应副表多条记录，先要删除
                        cESParams wherefk2 = whereParam;
                        string wherefk = whereMain;

                        // Without a caller-supplied condition, the condition and its parameters
                        // come from the main table's PK.
                        if (whereMain == "")
                        {
                            wherefk2 = new cESParams();
                            wherefk = mainTable.GetWherePartByPk(ref wherefk2, EnumFldPrefix.tableName, false, -1, false, true);
                        }

                        string subWhere = "";
                        string sql1 = "";
                        // 将此条件转为子表的条件
                        subWhere = WherePkEqFk(tname, wherefk);

                        // Every stored row linked to the main key is deleted, then all current
                        // rows are inserted. For example, rows held in the BOTable as A and C,
                        // against stored A, B and C, leave only A and C.
                        sql1 = "delete " + tname + " from " + FromTablesOfSub(subT, false, true);
                        if (subWhere != "")
                            sql1 = sql1 + " where " + subWhere;
                        m_oDba.ExecSql(ref sql1, wherefk2, null);
                        result = subT.Add2DB(-1, flds, false);
                        if (!result)
                        {
                            m_err = subT.ErrInfo;
                            return false;
                        }
                    }
                    break;
            }
            SetBOTable(subT);// 回调生成BO中的字段值,如自动编号,PK值
            if (commit)
                result = CommitTrans(ref trans01);

            return result;
        }
        finally
        {
            EndTrans(trans01);
        }
    }
    #region 数据访问
    /// <summary>
    /// GetSubTableByPk and GetSubTableByFilter are thin wrappers over QuerySubTable and differ only
    /// in the byPk flag they pass.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool GetSubTableByPk(string tname, int mainRecIndex = 0, bool append = false)
    {
        return QuerySubTable(tname, true, mainRecIndex, append);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected bool GetSubTableByFilter(string tname, bool append = false)
    {
        return QuerySubTable(tname, false, 0, append);
    }
    #endregion

    /// <summary>
    /// Removes sub-table definitions and settings only. Links in fkList and fkBySubTable remain, so
    /// they then refer to unregistered tables.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected void ClearSubTables()
    {
        subTables.Clear();
        subTableInfos.Clear();
    }

    /// <summary>
    /// Selects the sub-table's view-prefixed fields from its FK-chain tables plus the tables
    /// BuildMainFilter needed. The condition is every table's filter plus the join from this table
    /// back to the main table. Outside a batch it fills the BOTable, appending when asked; errors
    /// become SetErr and false.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool QuerySubTable(string pTableName, bool byPk, int mainRecIndex = 0, bool append = false)
    {
        IESRecordset oRs = null;

        try
        {
            BOTable subBo = subTables[pTableName];
            // 取过滤条件，并增加主表条件

            cESParams param = new cESParams();
            string str1 = "", str2 = "";
            bool foundIt = false;

            BuildMainFilter(ref str2, ref str1, ref param, ref foundIt);
            str1 = WherePkEqFk(pTableName, str1, true);

            string selFlds = subBo.FldNames(EnumFldPrefix.viewName);
            string str3 = FromTablesOfSub(subBo, true, true);
            Pubfunc.f_mergeSet(str2, ref str3, ',');

            string str5 = "";
            // The default order applies only when a DftOrderFlds value was registered for this
            // table.
            if (subTableInfos.ContainsKey(pTableName) && !string.IsNullOrEmpty(subTableInfos[pTableName].DftOrderFlds))
                str5 = subBo.FldNames(EnumFldPrefix.viewName, false, false, false, false, subTableInfos[pTableName].DftOrderFlds);

            string str4 = SqlHelper.MakeSql(selFlds, str3, str1, str5);
            oRs = m_oDba.ExecQuery(str4, param);  // 结合表中的subBo.filter
            // Inside a query batch the rows are not read here; the batch caller fills the table
            // from the batched result.
            if (!m_oDba.inQryBatch && !subBo.GetListFromRs(oRs, append))
            {
                SetErr(subBo.ErrInfo); return false;
            }
            oRs.Close();
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            if(oRs != null)
                oRs.Dispose();
        }
    }

    /// <summary>
    /// Marks main row 0 and every row of every sub-table as saved.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void MarkAllSaved()
    {
        mainTable._MarkSaved(0);
        foreach (BOTable subT in subTables.Values)
        {
            for (int i = 0; i < subT.RecordNum; i++)
                subT._MarkSaved(i);
        }
    }

    // 返回主表pk和子表Fk相等的where部分
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string WherePkEqFk(string pSubTableName, string whereMain = "", bool asTable = false)
    {
        // asTable true selects view-name prefixes, and false selects table names.
        return _sqlWherePkEqFk(pSubTableName, asTable ? EnumFldPrefix.viewName : EnumFldPrefix.tableName, whereMain);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void AppendFkWhere(FkInfo pR, ref string keys, bool asTable = false)
    {
        AppendFkChainWhere(pR, ref keys, asTable ? EnumFldPrefix.viewName : EnumFldPrefix.tableName);
    }

    // 返回主表pk和所递归的外键相等的where部分
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    protected string _sqlWherePkEqFk(string subTableName, EnumFldPrefix prefix, string whereMain = "", bool notExtend = false)
    {
        // Walks from subTableName up through FatherTable links, ANDing each link's join to
        // whereMain. It stops at the main table, an empty father, a table without an FK, or after
        // one step when notExtend is set. For links main to A and A to B, B gives "A.id=B.aid and
        // M.id=A.mainid".
        string str1 = whereMain;
        FkInfo fk = null;
        bool foundFk = false;
        string str2 = subTableName;
        while (!string.IsNullOrEmpty(str2) && str2 != mainTable.TableName)
        {
            foundFk = FindFk(str2, ref fk);
            if (!foundFk)
                break;
            Pubfunc.f_appItemToList(FkJoinCondition(fk, prefix), ref str1, " and ");
            if (notExtend)
                break;
            str2 = fk.FatherTable;
        }
        return str1;
    }

    /// <summary>
    /// Same walk as _sqlWherePkEqFk, but it starts from the given FkInfo itself, so its first join
    /// comes from startFk even if fkBySubTable holds a different link for that table.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void AppendFkChainWhere(FkInfo startFk, ref string pWherefk, EnumFldPrefix prefix, bool notExtend = false)
    {
        FkInfo fk0 = startFk;
        bool foundFk = true;
        string str2 = "";
        while (foundFk)
        {
            Pubfunc.f_appItemToList(FkJoinCondition(fk0, prefix), ref pWherefk, " and ");
            str2 = fk0.FatherTable;
            // 只执行一次递归
            if (notExtend)
                break;
            if (!string.IsNullOrEmpty(str2)/* 表示有父表，递归取外键 */)
                foundFk = FindFk(str2, ref fk0);
            else
                foundFk = false;
        }
    }

    /// <summary>
    /// Tries fkBySubTable first, then the first matching entry in fkList. pR is left unchanged when
    /// nothing matches.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool FindFk(string pTableName, ref FkInfo pR)
    {
        bool result = false;
        if (fkBySubTable.ContainsKey(pTableName))
        {
            pR = fkBySubTable[pTableName];
            result = true;
        }
        else
        {
            foreach (FkInfo item in fkList)
            {
                if (item.SubTableName == pTableName)
                {
                    pR = item;
                    result = true;
                    break;
                }
            }
        }
        return result;
    }

    /// <summary>
    /// An empty name or the main table's name resolves to the main table. A registered sub-table
    /// gives its view name or table name. Any other name is returned unchanged.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string GetTableName(string tableName, bool asTable = false) // 取某表名，默认返回主表名
    {
        string str1 = "";
        if (string.IsNullOrEmpty(tableName) || tableName == mainTable.TableName)
            str1 = asTable ? mainTable.ViewName : mainTable.TableName;
        else
        {
            str1 = tableName;
            if (subTables.ContainsKey(tableName))
            {
                BOTable bo = SubTable(tableName);
                str1 = asTable ? bo.ViewName : bo.TableName;
            }
        }
        return str1;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string FkCondition(FkInfo pR, bool asTable)
    {
        return FkJoinCondition(pR, asTable ? EnumFldPrefix.viewName : EnumFldPrefix.tableName);
    }

    // 明确返回两个表相等的部分
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string FkJoinCondition(FkInfo pR, EnumFldPrefix prefix = EnumFldPrefix.tableName)
    {
        // Builds "father.pk=sub.fk" for each pair, joined by " And ". For example, views V_M and
        // V_T1 with PkFlds [id, code] and FkFlds [mid, mcode] give "V_M.id=V_T1.mid And
        // V_M.code=V_T1.mcode".
        string str1 = "";
        string str2 = "";
        str1 = ResolveTableName(pR.FatherTable, prefix); // 取有效的表名，如果没有设置，则是当前表名
        str2 = ResolveTableName(pR.SubTableName, prefix);

        string str3 = "";
        for (int ii2 = 0; ii2 < pR.PkFlds.Count; ii2++)
        {
            if (str3 != "")
                str3 += " And ";
            str3 = str3 + str1 + "." + pR.PkFlds[ii2] + "=" + str2 + "." + pR.FkFlds[ii2];
        }
        return str3;
    }

    /// <summary>
    /// An empty name or the main table's name picks the main BOTable, and a registered name picks
    /// that sub-table. Any other name, or a prefix outside tableName, viewName and tableAlias,
    /// returns tableName as passed.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private string ResolveTableName(string tableName, EnumFldPrefix prefix = EnumFldPrefix.tableName) // 根据表名返回前缀名或者用户定义的表名
    {
        string result = tableName;
        BOTable bo = null;
        if (string.IsNullOrEmpty(tableName) || tableName == mainTable.TableName)
            bo = mainTable;
        else if (subTables.ContainsKey(tableName))
            bo = SubTable(tableName);
        if (bo == null)
            return result;

        switch (prefix)
        {
            case EnumFldPrefix.tableName:
                result = bo.TableName;
                break;
            case EnumFldPrefix.viewName:
                result = bo.ViewName;
                break;
            case EnumFldPrefix.tableAlias:
                result = bo.TableAlias;
                break;
        }
        return result;
    }
}
