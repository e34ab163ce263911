/*
 * Maintains a business object made of one main BOTable and named sub-tables that are linked by
 * foreign-key definitions (_FkDef) held in m_arrFks, m_hashSub2Fk and m_arrActualFks. A subclass
 * declares the structure through SetMainTable, AddSubTable, AddFldInMain/AddFldInSub and the AddFk
 * family, and then connects, which attaches every table and the ES_Log table to this object's
 * accessor. Reads (GetOne, GetList, GetMainRs) query the main table first and then each sub-table,
 * joined to it by father.pk=child.fk predicates built along the foreign-key chain; when more than
 * one sub-table is requested, the sub-table queries are batched. Writes (Add, Update, Delete) can
 * share one transaction, and they apply cascade, set-null, set-default and restrict rules to the
 * sub-tables around the main-table change. LogAction writes one row into ES_Log.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;

public abstract partial class BOSet : BaseDBOperator
{

    //-------------------------------Main-table and Sub-table------------------------------
    /// <summary>
    /// --------------Main-table-or-Sub-table Field--------------------------
    /// Get main table
    /// </summary>
    public BOTable MainTable
    {
        // m_MainTable is created when the field is initialised, so this property is not null even
        // before SetMainTable names the table.
        get { return m_MainTable; }
    }


    /// <summary>
    /// The lookup ignores case, because m_SubTables is built with StringComparer.OrdinalIgnoreCase;
    /// an unknown name throws ESProgException.
    /// </summary>
    private void _CheckSubTable(string tableName)
    {
        if (!m_SubTables.ContainsKey(tableName))
            throw new ESProgException(string.Format("Table '{0}' not defined", tableName));
    }

    /// <summary>
    /// Get sub table
    /// </summary>
    public BOTable SubTable(string tableName)
    {
        BOTable tb;

        // An unknown name throws instead of returning null, so callers that may pass an
        // unregistered name (AddAk, MakeDbViewNameList, _TableNameOf) test ContainsKey first.
        if (!m_SubTables.TryGetValue(tableName, out tb))
            throw new ESProgException(string.Format("Table '{0}' not defined", tableName));
        return tb;
    }

    /// <summary>
    /// 主表中与子表关联可能用到的基本字段(Pk＋外键定义中的主表字段)，以逗号分隔
    /// </summary>
    protected string BasicFldsOfMain()
    {
        // Pk fields are taken in the main table's field order, then the father-side field names of
        // every fk in m_arrFks are appended if not yet present. Example: pk "id" and an fk with
        // arrPks ["id","code"] give "id,code".
        List<string> arrFlds = new List<string> { };

        foreach (BOFld DF in MainTable.Flds.Values)
        {
            if (DF.IsPk == true)
                arrFlds.Add(DF.FldName);
        }

        foreach (_FkDef fk in m_arrFks)
        {
            for (int i = 0; i < fk.arrPks.Count; i++)
            {
                // List.Contains compares with the default string comparison, so a name is skipped
                // only when it matches an existing entry exactly.
                if (!arrFlds.Contains(fk.arrPks[i]))
                    arrFlds.Add(fk.arrPks[i]);
            }
        }
        return string.Join(",", arrFlds.ToArray());
    }

    //------------------------log---------------------
    internal void _CreateLogDef(string db = "")
    {
        // ES_Log is registered in both branches; db is passed on only when it is not empty, and
        // otherwise the database argument is an empty string.
        if (db == "")
            logDefTable.SetTableName("ES_Log", "", "", "", "");
        else
            logDefTable.SetTableName("ES_Log", "", "", "", db);

        // LogId is the only key column and gets its value from the SysIdLogId system id; LogAction
        // also fetches that id explicitly before the insert.
        logDefTable.AddField("LogId", ESDataTypes.ESString, "", "", 0, true, CESEnum_SysId.SysIdLogId);
        logDefTable.AddField("LogType", ESDataTypes.ESShort);
        logDefTable.AddField("OpTime", ESDataTypes.ESTimeStamp);
        logDefTable.AddField("SesId", ESDataTypes.ESString);
        logDefTable.AddField("UserId", ESDataTypes.ESShort);
        logDefTable.AddField("UserLogin", ESDataTypes.ESString, "", "", 50);
        logDefTable.AddField("UserName", ESDataTypes.ESString, "", "", 300);
        logDefTable.AddField("Computer", ESDataTypes.ESString, "", "", 50);
        logDefTable.AddField("Ip", ESDataTypes.ESString, "", "", 2000);
        logDefTable.AddField("FuncName", ESDataTypes.ESString, "", "", 50);
        logDefTable.AddField("OpDesc", ESDataTypes.ESString, "", "", 500);
        logDefTable.AddField("RtId", ESDataTypes.ESString);
        logDefTable.AddField("RcId", ESDataTypes.ESString);
        logDefTable.AddField("WiId", ESDataTypes.ESString);
        logDefTable.AddField("AppNo", ESDataTypes.ESShort);
        logDefTable.AddField("AgentId", ESDataTypes.ESShort);
        logDefTable.AddField("AgentLogin", ESDataTypes.ESString, "", "", 50);
        logDefTable.AddField("AgentName", ESDataTypes.ESString, "", "", 300);
        logDefTable.AddField("SqlStmt", ESDataTypes.ESMemo);
        logDefTable.AddField("LoginType", ESDataTypes.ESShort);

        // Joining this object's transaction makes the log insert in LogAction run on the same
        // accessor, and inside the same transaction when LogAction is asked to commit.
        logDefTable.JoinTrans(this);
    }


    //---------------------BO Connection--------------------
    public virtual void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        // The call with four arguments goes to the inherited Connect overload; the tables are then
        // attached to the accessor that it set up.
        Connect(st, otherDB, localDbKey, "");
        _ConnectTablesToDba();
    }

    public virtual void Connect(IDBAccessor dba)
    {
        // An accessor passed in from outside replaces m_oDba directly, and DBMSType2 is copied
        // from it so that later dialect choices follow this connection.
        m_oDba = dba;
        _ConnectTablesToDba();
        this.DBMSType2 = m_oDba.DBMSType;
    }

    /// <summary>
    /// The base ConnectLocal is hidden with new so that tables are re-attached after a local
    /// connection. A call made through a BaseDBOperator reference would skip the re-attach.
    /// </summary>
    public new void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
        _ConnectTablesToDba();
    }

    public virtual void JoinTrans(IDBAccessor dba)
    {
        // After joining another transaction, each table must be re-attached, or the tables would
        // keep running on their previous accessor.
        base.JoinTrans(dba);
        _ConnectTablesToDba();
    }

    public virtual void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        _ConnectTablesToDba();
    }

    /// <summary>
    /// Every connect or join path ends here. Sub-tables added after this call are not attached
    /// until one of those paths runs again.
    /// </summary>
    protected void _ConnectTablesToDba()
    {
        m_MainTable.JoinTrans(this);
        foreach (BOTable tb in m_SubTables.Values)
            tb.JoinTrans(this);
        // The log table definition is built on every attach, so it uses the current connection as
        // well.
        _CreateLogDef();
    }

    protected void SetMainTable(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", string dftOrderFlds = "", string db = "")
    {
        // db and dftOrderFlds go to the main BOTable. The other names describe the main table's
        // view, display name and alias.
        m_MainTable.SetTableName(tableName, viewName, tableNameDisp, tableAlias, db);
        m_MainTable.DftOrderFlds = dftOrderFlds;
    }

    protected void AddSubTable(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", bool getIt = false, Enum_SaveAction saveAction = BOSet.Enum_SaveAction.none, Enum_RelaType relaType = BOSet.Enum_RelaType.One2Many, string db = "", string dftOrderFlds = "")
    {
        // A second call with an already registered name does nothing, and the first definition and
        // its properties are kept. The table and its _TableProp are added under the same key
        // because Add and Update look up m_hSubTableProp by tb.TableName.
        if (!m_SubTables.ContainsKey(tableName))
        {
            BOTable tb = new BOTable();
            tb.SetTableName(tableName, viewName, tableNameDisp, tableAlias, db);
            m_SubTables.Add(tableName, tb);
            // GetIt marks the table for SubTablesToGet_. SaveAction selects the table in Add and
            // Update, RelaType picks the rewrite strategy in UpdateSubTable, and DftOrderFlds
            // orders __GetTableValue.
            m_hSubTableProp.Add(tableName, new _TableProp { GetIt = getIt, SaveAction = saveAction, RelaType = relaType, DftOrderFlds = dftOrderFlds });
        }
    }

    protected void AddFldInMain(string fldName, ESDataTypes dataType = ESDataTypes.ESString, string fldNameDisp = "", string fldAlias = "", int strLen = 0, bool isPk = false
        , CESEnum_SysId sysIdName = CESEnum_SysId.none, bool isReadonly = false, string fldExpr = "", string selfFk = "",
        int selfPrompt = 0, bool isAbstractFld = false, bool blobIsFile = true, string dftBlobFileName = "", bool noRead = false, bool isIdentity = false, bool isHierarchyid = false)
    {
        // Every option is forwarded unchanged. The last three are passed by name, so their order
        // in BOTable.AddField does not matter here.
        m_MainTable.AddField(fldName, dataType, fldNameDisp, fldAlias, strLen, isPk, sysIdName, isReadonly, fldExpr, selfFk, selfPrompt, isAbstractFld, blobIsFile, dftBlobFileName, noRead: noRead, isIdentity: isIdentity, isHierarchyid: isHierarchyid);
    }

    protected void AddFldInSub(string tableName, string fldName, ESDataTypes dataType = ESDataTypes.ESString, string fldNameDisp = "", string fldAlias = "", int strLen = 0, bool isPk = false
        , CESEnum_SysId sysIdName = CESEnum_SysId.none, bool isReadonly = false, string fldExpr = "", bool blobIsFile = true, string dftBlobFileName = "",
         bool isAbstractFld = false, bool noRead = false, bool isIdentity = false, bool isHierarchyid = false)
    {
        // An unregistered tableName throws KeyNotFoundException from the dictionary indexer.
        // selfFk and selfPrompt are always sent as "" and 0, so only main-table fields can carry
        // them.
        m_SubTables[tableName].AddField(fldName, dataType, fldNameDisp, fldAlias, strLen, isPk, sysIdName, isReadonly, fldExpr, "", 0, isAbstractFld, blobIsFile, dftBlobFileName, noRead: noRead, isIdentity: isIdentity, isHierarchyid: isHierarchyid);
    }


    /// <summary>
    /// Define foregin key for sub-tables
    /// </summary>
    protected void AddFk(string subTable, string pks, string fks, Enum_DelAction delAction = BOSet.Enum_DelAction.cascade, Enum_DelAction updAction = BOSet.Enum_DelAction.none)
    {
        // pks holds father-side fields and fks holds child-side fields, separated by FldSepChar
        // and matched by position. An empty father makes the main table the parent. Deleting
        // defaults to cascade and updating defaults to none.
        _AddFk2("", subTable, pks, fks, delAction, updAction);
    }

    protected void AddFk(string fatherTable, string subTable, string pks, string fks, Enum_DelAction delAction = BOSet.Enum_DelAction.cascade, Enum_DelAction updAction = BOSet.Enum_DelAction.none)
    {
        _AddFk2(fatherTable, subTable, pks, fks, delAction, updAction);
    }

    protected void AddFk_nouse(string subTable, params string[] pairs)
    {
        // pairs alternate father and child field names, for example
        // "id","orderid","code","ordercode".
        _AddFk(subTable, Enum_DelAction.cascade, Enum_DelAction.none, pairs);
    }

    protected void AddFk_nouse(string subTable, Enum_DelAction delAction, params string[] pairs)
    {
        _AddFk(subTable, delAction, Enum_DelAction.none, pairs);
    }

    protected void AddFk_nouse(string subTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        _AddFk(subTable, delAction, updAction, pairs);
    }

    protected void AddRestrictFk_nouse(string subTable, int restrictDesc, params string[] pairs)
    {
        // restrictDesc is a message resource id; _restrictDeleteKeys reports it in place of
        // ErrRestrictDelete when this key blocks a delete.
        _FkDef fk = _AddFk(subTable, Enum_DelAction.restrict, Enum_DelAction.none, pairs);
        fk.restrictDesc = restrictDesc;
    }

    protected void AddRestrictFk(string subTable, int restrictDesc, string pks, string fks)
    {
        // This is the comma-list form of AddRestrictFk_nouse; field names are lower-cased by
        // _AddFk2.
        _FkDef fk = _AddFk2("", subTable, pks, fks, Enum_DelAction.restrict, Enum_DelAction.none);
        fk.restrictDesc = restrictDesc;
    }

    //pairs：fld pairs  "mainfld1","subfld1","mainfld2","subfld2"
    //delAction: 1=级联(cascade),2=限制(restrict)，3-设空(setnull),4-设缺省(setdefault)
    private _FkDef _AddFk(string subTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        // An empty fatherTable makes the fk hang directly under the main table.
        return _AddFk(subTable, "", delAction, updAction, pairs);
    }

    private _FkDef _AddFk(string subTable, string fatherTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        _FkDef fk = new _FkDef();
        fk.subTable = subTable;
        fk.delAction = delAction;
        fk.updAction = updAction;
        fk.fatherTable = fatherTable;
        if (m_SubTables.ContainsKey(subTable))
        {
            // subTableDb is taken only from a sub-table that is already registered. For other
            // tables it stays null, and WholeDbTName then returns the bare table name.
            fk.subTableDb = m_SubTables[subTable].Db;
        }

        // The loop reads two entries per step, father field first and child field second. An odd
        // number of entries throws IndexOutOfRangeException on the last step. Unlike _AddFk2, the
        // names keep their case.
        for (int i = 0; i < pairs.Length; i += 2)
        {
            fk.arrPks.Add(pairs[i]);
            fk.arrFks.Add(pairs[i + 1]);
        }

        // With a father, the fk is inserted just before the first entry whose subTable is that
        // father, so children come before their parents in m_arrFks. Delete walks this list, so
        // grandchild rows are removed while the child rows that join them to the main table still
        // exist. If no entry has that father as subTable, the fk goes only into m_hashSub2Fk.
        if (string.IsNullOrEmpty(fatherTable))
            m_arrFks.Add(fk);
        else
        {
            for (int i = 0; i < m_arrFks.Count; i++)
            {
                if (m_arrFks[i].subTable == fatherTable)
                {
                    m_arrFks.Insert(i, fk);
                    break;
                }
            }
        }
        // Only the first fk per sub-table is stored here. _findFk, LocateInSubTable and the
        // join-chain builders therefore use that one; later fks for the same table are reached
        // only through m_arrFks.
        if (!m_hashSub2Fk.ContainsKey(subTable))
            m_hashSub2Fk.Add(subTable, fk);
        return fk;
    }

    private _FkDef _AddFk2(string fatherTable, string subTable, string pks, string fks, Enum_DelAction delAction = Enum_DelAction.cascade, Enum_DelAction updAction = Enum_DelAction.none)
    {
        _FkDef fk = new _FkDef();
        fk.subTable = subTable;
        fk.delAction = delAction;
        fk.updAction = updAction;
        fk.fatherTable = fatherTable;
        if (m_SubTables.ContainsKey(subTable))
        {
            fk.subTableDb = m_SubTables[subTable].Db;
        }

        string[] arrPks, arrFks;
        char[] charsSep = new char[] { FldSepChar };
        // Both lists are lower-cased and split on FldSepChar without trimming, so "id, code" keeps
        // a leading space. The two lists are not checked for equal length; _PkEqFkExpr indexes
        // arrFks by the position in arrPks.
        arrPks = pks.ToLower().Split(charsSep);
        arrFks = fks.ToLower().Split(charsSep);
        fk.arrPks.AddRange(arrPks);
        fk.arrFks.AddRange(arrFks);

        if (!m_arrFks.Contains(fk))
        {
            // The ordering rule matches _AddFk: with a father, the fk goes before the father's own
            // entry, and it is left out of the list when no entry has that father as subTable.
            if (string.IsNullOrEmpty(fatherTable))
                m_arrFks.Add(fk);
            else
            {
                for (int i = 0; i < m_arrFks.Count; i++)
                {
                    if (m_arrFks[i].subTable == fatherTable)
                    {
                        m_arrFks.Insert(i, fk);
                        break;
                    }
                }
            }
        }
        if (!m_hashSub2Fk.ContainsKey(subTable))
            m_hashSub2Fk.Add(subTable, fk);
        return fk;
    }

    protected void AddFk_nouse(string fatherTable, string subTable, Enum_DelAction delAction, params string[] pairs)
    {
        _AddFk(subTable, fatherTable, delAction, Enum_DelAction.none, pairs);
    }

    protected void AddFk_nouse(string fatherTable, string subTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        _AddFk(subTable, fatherTable, delAction, updAction, pairs);
    }


    /// <summary>
    /// These keys live only in m_arrActualFks. They are never joined by the read paths and are used
    /// only by Delete through _DelActualRela, which works on a single pk field and treats subTable
    /// as a raw table name.
    /// </summary>
    protected void AddActualFk(string subTable, string pkFld, string fkFld)
    {
        _FkDef fk = new _FkDef();
        fk.subTable = subTable;
        fk.delAction = Enum_DelAction.cascade;
        fk.updAction = Enum_DelAction.cascade;
        // The pk name is lower-cased, and _DelActualRela uses it to index MainTable.Flds.
        fk.arrPks.Add(pkFld.ToLower());
        fk.arrFks.Add(fkFld.ToLower());
        m_arrActualFks.Add(fk);
    }

    /// <summary>
    /// Add alternative key of a Table
    /// </summary>
    protected void AddAk(string tableName, string akFlds)
    {
        // The akFlds string is passed to BOTable.AddAk with a second argument of 0.
        BOTable tb = null;
        // An empty tableName means the main table; an unknown sub table name adds nothing.
        if (string.IsNullOrEmpty(tableName))
            tb = m_MainTable;
        else if (!m_SubTables.ContainsKey(tableName))
            return;
        else
            tb = SubTable(tableName);
        tb.AddAk(akFlds, 0);
    }

    /// <summary>
    /// Names are taken in the enumeration order of m_hSubTableProp and joined with commas. An empty
    /// result means no table is marked GetIt.
    /// </summary>
    protected string SubTablesToGet_()
    {
        string s = "";
        foreach (string tname in m_hSubTableProp.Keys)
        {
            if (m_hSubTableProp[tname].GetIt)
            {
                if (s != "")
                    s = s + ",";
                s = s + tname;
            }
        }
        return s;
    }

    /// <summary>
    /// 记录操作日志
    /// </summary>
    /// <param name="funcName">操作功能的资源号，取其资源文本作为功能名</param>
    ///  <param name="opDesc">操作描述，为空时取功能名</param>
    protected bool LogAction(int funcName, string opDesc = "", CESEnum_AppNo appNo = CESEnum_AppNo.ExcelClient, CESEnum_LogType logType = CESEnum_LogType.UserOperation, string rtId = "", string rcId = "", string wiId = "", bool commit = false, string appDb = "")
    {
        // The resource id is turned into text by GetErrMsg, and that text is logged as the
        // function name.
        string desc = GetErrMsg(funcName);
        return LogAction(desc, opDesc, appNo, logType, rtId, rcId, wiId, commit, appDb);
    }

    protected bool LogAction(string funcName, string opDesc = "", CESEnum_AppNo appNo = CESEnum_AppNo.ExcelClient, CESEnum_LogType logType = CESEnum_LogType.UserOperation, string rtId = "", string rcId = "",string wiId = "", bool commit = false, string appDb = "")
    {
        // The log table holds only one row, at index 0.
        int rno = 0;

        // Values from the previous call are cleared first, so no field carries over into this log
        // row.
        logDefTable.ClearValues();

        bool succ = false;
        try
        {
            // opDesc is cut to 2000 characters. A null opDesc throws here, and the catch below
            // turns that into false.
            if (opDesc.Length > 2000)
                opDesc = opDesc.Substring(0, 2000);

            // With commit, this call owns its own transaction. succ is shared with CommitTrans and
            // with EndTrans in finally.
            if (commit == true)
                BeginTrans(ref succ);

            // get logId from system id of the application db
            string logId = "";
            // When the connection points at ESSystem and an application database is named, a
            // separate accessor is created from this.st with db replaced by appDb, so the LogId
            // comes from that database's id sequence. In all other cases the current accessor
            // supplies the id.
            if (appDb != "" && this.m_oDba.db == "ESSystem")
            {
                CESTypeConnState st = this.st;
                st.db = appDb;
                IDBAccessor dba = DBHelper.CreateDba(st);
                logId = DBHelper.GetSysId_s(dba, CESEnum_SysId.SysIdLogId, 1);
            }
            else
            {
                logId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLogId, 1);
            }


            // Identity, client and agent columns are copied from the login state of the
            // connection, and only the operation-specific columns come from the arguments.
            logDefTable.SetFldValue("LogId", logId, rno);
            logDefTable.SetFldValue("SesId", m_oConnState.loginInfo.sesId, rno);
            logDefTable.SetFldValue("UserId", m_oConnState.loginInfo.userId, rno);
            logDefTable.SetFldValue("UserLogin", m_oConnState.loginInfo.userLogin, rno);
            logDefTable.SetFldValue("UserName", m_oConnState.loginInfo.userName, rno);
            logDefTable.SetFldValue("Computer", m_oConnState.clientInfo.computerName, rno);
            logDefTable.SetFldValue("Ip", m_oConnState.clientInfo.ip, rno);
            logDefTable.SetFldValue("AgentId", m_oConnState.loginInfo.agentId, rno);
            logDefTable.SetFldValue("AgentLogin", m_oConnState.loginInfo.agentLogin, rno);
            logDefTable.SetFldValue("AgentName", m_oConnState.loginInfo.agentName, rno);
            logDefTable.SetFldValue("AppNo", m_oConnState.loginInfo.appNo, rno);
            logDefTable.SetFldValue("LoginType", m_oConnState.loginInfo.loginType, rno);
            
            // OpTime gets the text that dbFuncSpec returns for the DBMS system date-time function,
            // passed with Enum_FldValueState.plainText; the other fields are set without that
            // state.
            logDefTable.SetFldValue("OpTime", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), rno, false, null, Enum_FldValueState.plainText);
            logDefTable.SetFldValue("LogType", logType, rno);
            logDefTable.SetFldValue("FuncName", funcName, rno);
            // An empty opDesc falls back to the function name, so the description column is filled
            // whenever funcName is.
            logDefTable.SetFldValue("OpDesc", (opDesc==""?funcName:opDesc), rno);
            logDefTable.SetFldValue("RtId", rtId, rno);
            logDefTable.SetFldValue("RcId", rcId, rno);
            logDefTable.SetFldValue("WiId", wiId, rno);

            // The third argument false is the flag that Add passes as checkUnique. On failure the
            // table's error is copied, and the finally block still runs EndTrans.
            if (!logDefTable.Add2DB(-1, "", false))
            {
                SetErr(logDefTable.ErrInfo);
                return false;
            }

            if (commit == true)
                return CommitTrans(ref succ);

            return true;
        }
        catch (Exception e11)
        {
            SetErr(e11);
            return false;
        }
        finally
        {

            // This runs on every exit path, including the early returns and the catch.
            EndTrans(succ);
        }
    }


    /// <summary>
    /// 根据资源ID获取显示名
    /// </summary>
    /// <param name="resourceId">资源Id</param>
    /// <returns>显示名</returns>
    protected string GetDisplayName(Enum_DispName resourceId)
    {
        return GetDisplayName((int)resourceId);
    }

    protected string GetDisplayName(int resourceId)
    {
        // Resource id 0 short-circuits to "", and any exception from the resource lookup also
        // yields "" instead of propagating.
        if (resourceId == 0)
            return "";
        string str = "";
        try
        {
            str = ResourceExternal.ErrMsg(resourceId);
        }
        catch
        {
            str = "";
        }
        return str;
    }


    //-------------------------error-----------------------------
    protected string GetErrMsg2(int errcode, params string[] paras)
    {
        // Formatting is delegated to ResourceExternal.ErrMsg2 with the given parameters.
        return ResourceExternal.ErrMsg2(errcode, paras);
    }


    /* 收集本业务对象全部字段值和过滤条件后（主表SetData,子表BeginUpdate,AddRow;所有表Filter()), 清除这些值，(对象可继续使用,不需要重建)
            用于将BO实例替代临时变量 */
    /// <summary>
    /// Clear fields value
    /// </summary>
    protected void ClearValues()
    {
        // Values are cleared table by table while filters stay in place, so GetOne can re-read
        // with the same conditions.
        m_MainTable.ClearValues();
        foreach (BOTable tb in m_SubTables.Values)
            tb.ClearValues();
    }

    protected void ClearFilter()
    {
        // Filters are cleared on every table and field values are kept; ClearValuesAndFilter does
        // both.
        m_MainTable.ClearFilter();
        foreach (BOTable tb in m_SubTables.Values)
            tb.ClearFilter();
    }

    public void ClearValuesAndFilter()
    {
        m_MainTable.ClearValuesAndFilter();
        foreach (KeyValuePair<string, BOTable> kv in m_SubTables)
            kv.Value.ClearValuesAndFilter();
    }

    protected object GetMainFldValue<T>(string fldName)
    {

        // Only row 0 of the main table is read.
        return m_MainTable.GetFldValue<T>(fldName, 0);
    }

    protected void SetMainFldValue(string fldName, object v)
    {
        // Row 0 of the main table is set first. The value is then copied into the matching child
        // field of every row of each registered sub-table whose fk lists fldName among its father
        // fields, compared without case. Example: an fk with arrPks ["id"] and arrFks ["orderid"]
        // makes SetMainFldValue("ID", 5) set orderid=5 on every row of that sub-table.
        m_MainTable.SetFldValue(fldName, v, 0);
        BOTable tb;
        int i, j;
        foreach (_FkDef fk in m_arrFks)
        {
            if (m_SubTables.ContainsKey(fk.subTable))
            {
                for (i = 0; i < fk.arrPks.Count; i++)
                {
                    if (fk.arrPks[i].ToLower() == fldName.ToLower())
                    {
                        tb = m_SubTables[fk.subTable];
                        for (j = 0; j < tb.RecordNum; j++)
                        {
                            tb.SetFldValue(fk.arrFks[i], v, j);
                        }
                    }
                }
            }
        }
    }

    protected void SetSubFldValue(string tname, string fldName, object v, int index = 0)
    {
        // An unregistered tname throws KeyNotFoundException from the indexer.
        this.m_SubTables[tname].SetFldValue(fldName, v, index);
    }

    // GetOne
    // Description:
    //    It gets one record of the main table and the related records of sub-tables.
    // Arguments:
    //   simpleMain: false, get all main table fields; true, only get pk fields
    //   subTableNames: sub-tables to get, concated by ",", no space. default = sub-tables marked to get.
    //   mainFlds: fields of main table to get, concated by "," and no space.
    //   filterInMainOnly: false, filter of sub table is also used for selecting main table
    //   onlyGetMainTable: true, sub-tables are not got when subTableNames is empty
    protected bool GetOne(bool simpleMain = false, string subTableNames = ""
        , string mainFlds = "", bool filterInMainOnly = true,
         bool onlyGetMainTable = false)
    {
        // Previous values are cleared so that a read returning no rows leaves every table empty;
        // filters are kept and drive the query.
        ClearValues();
        IESRecordset rs = null;
        try
        {
            bool succ = false;
            // With no names given and onlyGetMainTable false, the tables marked GetIt are read.
            if (!onlyGetMainTable && subTableNames == "")
                subTableNames = SubTablesToGet_();
            //maintable
            succ = __GetMtable(true, filterInMainOnly, simpleMain, false, "", mainFlds, false);
            if (!succ) return false;
            // When no main record matches, the method reports success with all sub-tables left
            // empty.
            if (m_MainTable.RecordNum == 0)
                return true;

            //subtables
            if (string.IsNullOrEmpty(subTableNames))
                return true;

            char[] charsSep = new char[] { FldSepChar };
            string[] arrTable = subTableNames.Split(charsSep);
            // Batching needs at least two sub-tables and a known DBMS type. In batch mode
            // __GetTableValue only queues its query while m_oDba.inQryBatch is set, and the
            // results are read after ExecQueryBatch.
            bool runBatch = arrTable.Length > 1 && m_oDba.DBMSType != DBMSTypes.NotSet;
            if (runBatch)
                m_oDba.BeginQueryBatch();
            // A filtered main table makes each sub-table query reuse that filter through the
            // joins. Otherwise the children of main row 0 are selected by its pk values.
            bool manyOne = MainTable.HasFilter();
            foreach (string tname in arrTable)
            {
                if (manyOne)
                    succ = GetSubTableByFilter(tname, false, false);
                else
                    succ = GetSubTableByPk(tname, 0, false, false);
                if (!succ)
                    return false;
            }

            if (runBatch)
            {
                if (!m_oDba.ExecQueryBatch())
                {
                    throw new ESDBException(m_oDba.errDescription);
                }
                if (m_oDba.rsListLengh > 0)
                {
                    // Result i is matched to arrTable[i], which relies on the queries having been
                    // queued in the same order as the loop above.
                    for (int i = 0; i < m_oDba.rsListLengh; i++)
                    {
                        rs = m_oDba.get_rsListItem(i);
                        BOTable tb = SubTable(arrTable[i]);
                        if (!tb.GetListFromRs(rs, false, 0))
                        {
                            SetErr(tb.ErrInfo);

                            return false;
                        }

                    }
                    // The accessor's result list is cleared after every result has been loaded
                    // into its table.
                    m_oDba.ClearRsList();
                }
            }

            return true;

        }
        catch (Exception e11000)
        {
            SetErr(e11000);
            return false;
        }
        finally
        {
            if (rs != null)
                rs.Dispose();

        }

    }

    internal bool __GetMtable(
        bool getIt = false,
        bool filterInMainOnly = true,
        bool getPkOnly = false,
        bool append = false,
        string orderBy = "",
        string mainFlds = "",
        bool hasDistinct = false)
    {
        string truncateFields = mainFlds;
        // A pk-only read without explicit fields restricts the select list to the main table's pk
        // fields.
        if (mainFlds == "" && getPkOnly)
        {
            truncateFields = m_MainTable.PkFlds;
        }

        bool succ = true;
        // When only the main filter counts, the read is delegated to BOTable: GetOne when one
        // record is wanted, GetList otherwise. Any sub-table filters are ignored.
        if (filterInMainOnly)
        {
            if (getIt)
                succ = m_MainTable.GetOne(truncateFields, false);
            else
                succ = m_MainTable.GetList(false, truncateFields, orderBy, append, 0, false);
            if (!succ)
                SetErr(m_MainTable.ErrInfo);
            return succ;
        }

        IESRecordset rs = null;
        try
        {
            cESParams whereParam = new cESParams();
            string whereStr = "";
            //Get filter where_part
            string arrViewNames = _ViewNameOf(m_MainTable, true, true);
            bool filterInSub = false;
            // __GetWhereClause resets all four ref arguments, so the values assigned just above
            // are replaced. It also reports whether any sub-table filter added joins.
            __GetWhereClause(ref arrViewNames, ref whereStr, ref whereParam, ref filterInSub);
            if (filterInSub)
            {
                // Once sub-tables are joined into the FROM list, main fields are qualified with
                // the main view name to avoid ambiguous columns. orderBy is prefixed the same way,
                // for example "a,b" on view V becomes "V.a,V.b".
                truncateFields = m_MainTable.FldNames(EnumFldPrefix.viewName, false, false, false, false
                    , truncateFields, false, false, false, true, false);
                if(!string.IsNullOrEmpty(orderBy))
                    orderBy = m_MainTable.ViewName + "." + orderBy.Replace(",", "," + m_MainTable.ViewName + ".");
            }
            else if (string.IsNullOrEmpty(truncateFields))
                truncateFields = "*";

            // The SQL is always generated for the MsSqlSvr dialect here.
            string s = SqlHelper.MakeSql(truncateFields, arrViewNames, whereStr, orderBy
                , false, hasDistinct, 0, 0, DBMSTypes.MsSqlSvr);
            rs = m_oDba.ExecQuery(s, whereParam);
            // Inside a query batch the recordset is not read here; the batch results are collected
            // later by the caller.
            if (!m_oDba.inQryBatch)
            {
                // getIt passes 1 as the third argument of GetListFromRs, and otherwise 0 is
                // passed.
                succ = m_MainTable.GetListFromRs(rs, append, (getIt ? 1 : 0));
                if (!succ)
                    SetErr(m_MainTable.ErrInfo);
                rs.Close();
            }

            return succ;
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            if (rs != null)
                rs.Dispose();
        }
    }

    private void __GetWhereClause(ref string arrViewNames, ref string whereStr, ref cESParams whereParam, ref bool filterInSub)
    {
        whereParam = new cESParams();
        whereStr = "";
        //Get filter where_part
        arrViewNames = _ViewNameOf(m_MainTable, true, true);
        filterInSub = false;
        // The main filter is combined with the filter of every sub-table using " and ". Each
        // sub-table that has a filter adds its view chain to the FROM set and its pk=fk chain to
        // the condition. Example: main "M.status=@p", sub S "S.qty>@q" and fk M.id=S.mid give
        // "M.status=@p and S.qty>@q and M.id=S.mid" over views "M,S".
        whereStr = m_MainTable.GetWherePartByFilter(ref whereParam, EnumFldPrefix.viewName);

        string s = "";
        foreach (BOTable tb in m_SubTables.Values)
        {
            // All filters write their parameters into the same whereParam, so parameter names
            // across tables end up in a single set.
            s = tb.GetWherePartByFilter(ref whereParam, EnumFldPrefix.viewName);
            if (s != "")
            {
                if (whereStr == "")
                    whereStr = s;
                else
                    whereStr = whereStr + " and " + s;

                Pubfunc.f_mergeSet(MakeDbViewNameList(tb, true, true), ref arrViewNames, ',');
                filterInSub = true;
                whereStr = _sqlWherePkEqFk(tb.TableName, whereStr, true);
            }
        }
    }

    /// <summary>
    /// Get the result of sql query
    /// </summary>
    protected IESRecordset GetMainRs(bool filterInMainOnly = true, bool getPkOnly = false, string orderBy = "", string getFlds = ""
        , bool getFirstRec = false, bool asAlias = true, bool distinct = false)
    {
        // The caller owns the returned recordset and must dispose it; on failure null is returned
        // and the error is set.
        string truncateFields = getFlds;
        if (getFlds == "" && getPkOnly)
            truncateFields = m_MainTable.PkFlds;
        if (filterInMainOnly)
        {
            // In the simple path the main table builds its own query, and getFirstRec passes 1 in
            // place of 0.
            IESRecordset rsx = MainTable.GetRs(distinct, truncateFields, orderBy, getFirstRec ? 1 : 0, asAlias);
            if (rsx == null)
                SetErr(m_MainTable.ErrInfo);
            return rsx;
        }

        try
        {
            cESParams whereParam = new cESParams();
            string whereStr = "";
            //Get filter where_part
            string arrViewNames = _ViewNameOf(m_MainTable, true, true);
            bool filterInSub = false;
            // This inline code builds the same where clause as __GetWhereClause.
            whereStr = m_MainTable.GetWherePartByFilter(ref whereParam, EnumFldPrefix.viewName);

            string s2 = "";
            foreach (BOTable tb in m_SubTables.Values)
            {
                s2 = tb.GetWherePartByFilter(ref whereParam, EnumFldPrefix.viewName);
                if (s2 != "")
                {
                    if (whereStr == "")
                        whereStr = s2;
                    else
                        whereStr = whereStr + " and " + s2;

                    Pubfunc.f_mergeSet(MakeDbViewNameList(tb, true, true), ref arrViewNames, ',');
                    filterInSub = true;
                    whereStr = _sqlWherePkEqFk(tb.TableName, whereStr, true);
                }
            }
            if (filterInSub)
            {
                // With joins, the requested fields are qualified by the main view name and asAlias
                // is passed through. orderBy is mapped through FldNames as well, so its names
                // carry the view prefix.
                truncateFields = MainTable.FldNames(EnumFldPrefix.viewName, asAlias, false, false, false
                       , truncateFields, true, false, false, false, false);
                if (!string.IsNullOrEmpty(orderBy))
                    orderBy = MainTable.FldNames(EnumFldPrefix.viewName, false, false, false, false
                        , orderBy, false, false, false, false, false);
            }
            else
            {
                // Without joins, an empty field list selects "*". Otherwise the fields are still
                // mapped through FldNames so that aliases apply.
                if (string.IsNullOrEmpty(truncateFields))
                    truncateFields = "*";
                else
                    truncateFields = MainTable.FldNames(EnumFldPrefix.viewName, asAlias, false, false, false
                       , truncateFields, true, false, false, false, false);
            }

            string s;
            IESRecordset rs;
            // Unlike __GetMtable, this query uses the accessor's own DBMS type, and getFirstRec
            // passes 1 as the row-count argument.
            s = SqlHelper.MakeSql(truncateFields, arrViewNames, whereStr, orderBy
                , false, distinct, getFirstRec ? 1 : 0, 0, m_oDba.DBMSType);
            rs = m_oDba.ExecQuery(s, whereParam, null);
            return rs;

        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }

    /// <summary>
    /// Get list records of all tables
    /// </summary>
    protected bool GetList(bool filterInMainOnly = true, bool append = false, string orderBy = "", bool selectMainOnly = false
        , string mainFlds = "", string subTableNames = "", bool hasDistinct = false, bool subHasDistinct = false)
    {
        IESRecordset rs = null;

        try
        {
            bool succ = false;

            string subToGet = "";
            // selectMainOnly skips the sub-tables. Otherwise an explicit list wins over the tables
            // marked GetIt.
            if (selectMainOnly == false)
            {
                if (!(string.IsNullOrEmpty(subTableNames)))
                    subToGet = subTableNames;
                else
                    subToGet = SubTablesToGet_();
            }
            //maintable
            succ = __GetMtable(false, filterInMainOnly: filterInMainOnly, 
                hasDistinct: hasDistinct, append: append, orderBy: orderBy, mainFlds: mainFlds);
            if (!succ) return false;
            if (MainTable.RecordNum == 0)
                return true;

            //subtables
            if (string.IsNullOrEmpty(subToGet))
                return true;

            char[] charsSep = new char[] { FldSepChar };
            string[] arrTables = subToGet.Split(charsSep);
            bool runBatch = arrTables.Length > 1 && m_oDba.DBMSType != DBMSTypes.NotSet;
            if (runBatch)
                m_oDba.BeginQueryBatch();
            // A filtered main table reads children through the filter joins. Otherwise
            // mainRecIndex -1 drops the single-row pk condition in __GetTableValue, so the
            // children of every joined main row are fetched.
            bool manyOne = MainTable.HasFilter();
            for (int i = 0; i < arrTables.Length; i++)
            {
                if (manyOne)
                    succ = GetSubTableByFilter(arrTables[i], append, subHasDistinct);
                else
                    succ = GetSubTableByPk(arrTables[i], -1, append, subHasDistinct);
                if (!succ)
                    return false;
            }

            // The batch results are matched to arrTables by position, in the same way as in
            // GetOne.
            if (runBatch)
            {
                // This ExecQueryBatch result is checked, as in GetOne.
                if (!m_oDba.ExecQueryBatch())
                {
                    throw new ESDBException(m_oDba.errDescription);
                }
                if (m_oDba.rsListLengh > 0)
                {
                    for (int i = 0; i < m_oDba.rsListLengh; i++)
                    {
                        rs = m_oDba.get_rsListItem(i);
                        BOTable tb = SubTable(arrTables[i]);
                        if (!tb.GetListFromRs(rs, append, 0))
                        {
                            SetErr(tb.ErrInfo);

                            return false;
                        }

                    }
                    m_oDba.ClearRsList();
                }
            }

            return succ;
        }
        catch (Exception e11)
        {
            SetErr(e11);
            return false;
        }
        finally
        {
            if (rs != null)
                rs.Dispose();
        }
    }


    /// <summary>
    /// Locate the sub-tableName's record which  the main-table's record cursor refers
    /// </summary>
    /// <param name="subTableName"></param>
    /// <returns>record index list in the sub-table which are related to the  main-table, separated by comma</returns>
    protected string LocateInSubTable(string subTableName, int indexInMain = 0)
    {
        // A main index past the last record, and a sub-table without an fk in m_hashSub2Fk, both
        // return "".
        if (MainTable.RecordNum == 0)
            return "";

        if (indexInMain > MainTable.RecordNum - 1)
            return "";
        if (!m_hashSub2Fk.ContainsKey(subTableName))
            return "";

        bool match = true;
        string rtn = "";
        BOTable subTb = SubTable(subTableName);
        _FkDef fk = m_hashSub2Fk[subTableName];
        // Each child row is compared field by field as text with main row indexInMain, using the
        // first fk registered for that sub-table. Example: matches at rows 0 and 2 return "0,2".
        for (int i = 0; i < subTb.RecordNum; i++)
        {
            match = true;
            for (int j = 0; j < fk.arrPks.Count; j++)
            {
                if (MainTable.GetFldText(fk.arrPks[j], indexInMain) != subTb.GetFldText(fk.arrFks[j], i))
                {
                    match = false;
                    break;
                }
            }
            if (match)
            {
                if (rtn != "")
                    rtn = rtn + ",";
                rtn = rtn + i;
            }
        }
        return rtn;
    }

    //check if records of restrict foreign keys refer to the main table's records
    private bool _isDeleteRestricted()
    {
        // For each restrict fk in list order, child rows are counted with count(*), and the first
        // fk that has any rows stops the scan.
        IESRecordset rs = null;
        try
        {
            bool bDeleteRestricted = false;
            string tableNameDisp = "";

            cESParams whereParam = new cESParams();
            foreach (_FkDef fk in m_arrFks)
            {
                if (fk.delAction == Enum_DelAction.restrict)
                {
                    whereParam.Clear();
                    whereParam = MakeDbParam(fk, false);
                    rs = m_oDba.SelectTable(fk.subTable, "count(*)", whereParam, null, fk.subTableDb, null, null);
                    // The count is read from the first column of the first row of the recordset.
                    if (rs.get_fieldsInt(0, 0) > 0)
                    {
                        bDeleteRestricted = true;
                        tableNameDisp = fk.subTable;
                        if (m_SubTables.ContainsKey(fk.subTable))
                            tableNameDisp = m_SubTables[fk.subTable].TableNameDisp;
                        break;
                    }
                }
            }
            if (bDeleteRestricted == true)
                SetErr(ErrRestrictDelete, CESEnum_ErrType.DataErr, tableNameDisp);

            return bDeleteRestricted;

        }
        finally
        {
            if (rs != null)
                rs.Dispose();
        }
    }

    //about restrict fk, return 1st key value str
    protected string RestrictDeleteKeys(
        ref string restrictDesc,
        string descFlds = "",
        string splitChar = ","
        )
    {
        cESParams whereParam = new cESParams();
        // The main filter is qualified with table names, so it can be combined with the joins that
        // _restrictDeleteKeys builds.
        string whereStr = MainTable.GetWherePartByFilter(ref whereParam, EnumFldPrefix.tableName, false);

        string keysResult = "";
        // restrictDesc is not cleared first, so new record abstracts are appended after whatever
        // text the caller passes in.
        _restrictDeleteKeys(whereStr, whereParam, ref keysResult, ref restrictDesc, descFlds, splitChar);
        return keysResult;
    }


    private bool _isDeleteRestricted(string whereStr, cESParams whereParam)
    {
        string s1 = "";
        string s2 = "";
        // The key and description strings are thrown away, and only the restricted flag is
        // returned, which Delete uses.
        bool isRestricted = _restrictDeleteKeys(whereStr, whereParam, ref s2, ref s1, MainTable.FldNames(EnumFldPrefix.none, false, false, false, false
           , "", false, true, false, false, false), ",");
        return isRestricted;
    }

    private string MakeDbViewNameList(_FkDef fk, bool withDbName = true)
    {
        // The list starts with the main view. It then walks up from fk's sub-table through each
        // fatherTable until the father is empty or has no fk. Example: fk C under father B, and B
        // under the main table M, give "M,C,B".
        string rtn = m_MainTable.DbViewName(withDbName, true);
        _FkDef fkReal = fk;
        bool hasFk = true;
        BOTable tb = null;
        string parent = "";
        string tName = "";
        while (hasFk)
        {
            // A registered table contributes its db-qualified view name. Any other table
            // contributes its raw name, or "db-qualified as name" when a database was recorded.
            if (m_SubTables.ContainsKey(fkReal.subTable))
            {
                tb = SubTable(fkReal.subTable);
                tName = tb.DbViewName(withDbName, true);
            }
            else
                tName = string.IsNullOrEmpty(fk.subTableDb) ? fkReal.subTable :
                  fkReal.WholeDbTName(st.dbmsType) + " as " + fkReal.subTable;
            Pubfunc.f_appItemToList(tName, ref rtn, ",");
            parent = fkReal.fatherTable;
            if (!string.IsNullOrEmpty(parent))
                hasFk = _findFk(parent, ref fkReal);
            else
                hasFk = false;
        }
        return rtn;

    }

    private string MakeDbViewNameList(string subTable, bool withDbName = false, bool withAlias = true)
    {
        if (!m_SubTables.ContainsKey(subTable))
            return "";

        BOTable tb = SubTable(subTable);
        return MakeDbViewNameList(tb, withDbName, withAlias);
    }

    private string MakeDbViewNameList(BOTable subTable, bool withDbName = false, bool withAlias = true)
    {
        // This walk follows registered sub-tables only: it stops at the first father that is
        // empty, has no fk, or is not in m_SubTables.
        string rtn = m_MainTable.DbViewName(withDbName, withAlias);
        _FkDef fk = null;
        BOTable tb = subTable;
        string parent = "";
        bool findFk = false;
        while (tb != null)
        {
            Pubfunc.f_appItemToList(tb.DbViewName(withDbName, withAlias), ref rtn, ",");
            findFk = _findFk(tb.TableName, ref fk);
            tb = null;
            if (findFk)
            {
                parent = fk.fatherTable;
                if (!string.IsNullOrEmpty(parent) && m_SubTables.ContainsKey(parent))
                    tb = SubTable(parent);
            }
        }
        return rtn;

    }

    private string _ViewNameOf(BOTable tb, bool withDbName = false, bool withAlias = true)
    {
        return tb.DbViewName(withDbName, withAlias);
    }

    private bool _restrictDeleteKeys(
        string whereStr,
        cESParams whereParam,
        ref string restrictKeyValue,
        ref string restrictDesc,
        string descFlds = "",
        string splitChar = ","
    )
    {
        IESRecordset rs = null;
        string strSql = "";
        string whereJoin = "";
        bool isRestricted = false;
        string tableNameDisp = "";
        string recAbstract = "";
        string dpFlds = "";
        string dispFlds = "";
        BOTable tb = null;
        string[] arrDispFld = null;
        int aasPos = 0;

        try
        {
            // Only restrict fks are examined, in m_arrFks order, and the first one with matching
            // child rows ends the loop.
            foreach (_FkDef fk in m_arrFks)
            {
                if (fk.delAction != Enum_DelAction.restrict)
                    continue;

                if (m_SubTables.ContainsKey(fk.subTable))
                {
                    tb = SubTable(fk.subTable);
                    // A registered sub-table supplies its display field list through FldNames.
                    // When that comes back empty, a second FldNames call with one flag changed is
                    // used instead.
                    dpFlds = tb.FldNames(EnumFldPrefix.tableName, false, false, true, false, "", true, true, false, false, false);
                    if (string.IsNullOrEmpty(dpFlds))
                        dpFlds = tb.FldNames(EnumFldPrefix.tableName, false, false, true, false, "", true, false, false, false, false);
                }
                else
                {
                    // A sub table that is not registered lists its fk fields instead.
                    dpFlds = "";
                    // For a table that is not registered, the fk fields are selected as
                    // "table.field as field".
                    foreach (string fkFld in fk.arrFks)
                    {
                        Pubfunc.f_appItemToList(fk.subTable + "." + fkFld + " as " + fkFld, ref dpFlds, ",");
                    }
                }
                char[] charsSep = new char[] { FldSepChar };
                arrDispFld = dpFlds.Split(charsSep);

                dispFlds = "";
                for (int i = 0; i < arrDispFld.Length; i++)
                {
                    // Each "expr as alias" entry is reduced to its alias so that RecAbstract can
                    // read the column by name. Example: "T.code as code,T.name" becomes
                    // "code,T.name".
                    aasPos = arrDispFld[i].IndexOf(" as ");
                    Pubfunc.f_appItemToList(aasPos >= 0 ? arrDispFld[i].Substring(aasPos + 4) : arrDispFld[i], ref dispFlds, ",");
                }

                // The caller's where clause is extended with the pk=fk chain from this fk up to
                // the main table, which ties child rows to the main records being deleted.
                whereJoin = whereStr;
                __appendEqual(fk, ref whereJoin, false);
                strSql = "select " + dpFlds + " from " + MakeDbViewNameList(fk, false);
                if (whereJoin != "")
                    strSql = strSql + " where " + whereJoin;

                //查询该表中是否有符合本Table过滤条件的记录
                rs = m_oDba.ExecQuery(strSql, whereParam, null);
                // An abstract of every blocking row is appended to restrictDesc, separated by
                // splitChar.
                if (rs.rowCount > 0)
                {
                    isRestricted = true;
                    tableNameDisp = fk.subTable;
                    if (m_SubTables.ContainsKey(fk.subTable))
                        tableNameDisp = m_SubTables[fk.subTable].TableNameDisp;
                    while (!rs.eof)
                    {
                        if (restrictDesc != "")
                            restrictDesc = restrictDesc + splitChar;
                        recAbstract = DBHelper.RecAbstract(rs, dispFlds, this.m_oDba.DBMSType);
                        restrictDesc = restrictDesc + recAbstract;
                        rs.MoveNext();
                    }

                    // Without a custom resource, the generic ErrRestrictDelete message names the
                    // table. Otherwise the fk's own resource is formatted with the collected
                    // abstracts. In both cases only the first restricting fk is reported.
                    if (fk.restrictDesc == 0)
                    {
                        SetErr(ErrRestrictDelete, CESEnum_ErrType.DataErr, tableNameDisp);
                        break;
                    }
                    SetErr(fk.restrictDesc, default(CESEnum_ErrType), restrictDesc);
                    break;
                }
            }
            return isRestricted;
        }
        finally
        {
            if (rs != null)
                rs.Dispose();
        }
    }

    /// <summary>
    /// delete(bDatafilter=false) or delete filtered records(bDatafilter=true) from all tables
    /// </summary>   
    protected bool Delete(bool byFilter = false, bool commit = true, bool checkRestrict = true)
    {
        bool succ = false;
        try
        {
            cESParams whereParam = new cESParams();
            string whereStr = "";

            // byFilter deletes what the main filter selects, while the default deletes the loaded
            // main rows by pk, all rows (-1).
            if (byFilter == true)
            {
                whereStr = m_MainTable.GetWherePartByFilter(ref whereParam, EnumFldPrefix.tableName, false);
                // An empty filter becomes "1=2", so a delete by filter with no conditions matches
                // nothing instead of every row.
                if (string.IsNullOrEmpty(whereStr))
                    whereStr = "1=2";
                // _DelActualRela walks the loaded main rows, so with actual fks the pk values of
                // the filtered rows are loaded first.
                if (m_arrActualFks.Count > 0)
                    m_MainTable.GetList(false, m_MainTable.PkFlds, "", false, 0, false);
            }
            else
                whereStr = m_MainTable.GetWherePartByPk(ref whereParam, EnumFldPrefix.tableName, false, -1, false, false);
            string tSqlWhere = whereStr;
            string sqlstmt = "";

            // The restrict check runs before the transaction is opened and returns false with the
            // error already set.
            if (checkRestrict)
            {
                //restrict delete check
                if (_isDeleteRestricted(whereStr, whereParam))
                    return false;
            }

            string linkTname = "";
            string a1 = "";
            BOTable tb = null;
            string viewName = "";
            if (commit)
                BeginTrans(ref succ);

            // none and restrict fks are skipped. The others run in m_arrFks order, where children
            // come before their parents.
            foreach (_FkDef fk in m_arrFks)
            {
                if (fk.delAction == Enum_DelAction.none)
                    continue;
                if (fk.delAction == Enum_DelAction.restrict) continue;

                linkTname = fk.subTable;
                tSqlWhere = whereStr;
                // tSqlWhere starts again from the main condition for each fk, and then receives
                // that fk's join chain.
                __appendEqual(fk, ref tSqlWhere, false);

                viewName = MakeDbViewNameList(fk, false);
                switch (fk.delAction)
                {
                    case Enum_DelAction.cascade:
                        // This is the SQL Server form "delete T from joins where ...".
                        // InsertData2_d_ is called with the same target, join list and condition
                        // before the statement runs.
                        sqlstmt = "delete " + linkTname + " from " + viewName;
                        if (tSqlWhere != "")
                            sqlstmt = sqlstmt + " where " + tSqlWhere;
                        DBHelper.InsertData2_d_(m_oDba, this.st, fk.subTableDb, linkTname, viewName, tSqlWhere,
                            whereParam);

                        // Other DBMSs get the target removed from the join list and a correlated
                        // "delete from T where exists (select * from rest where cond)", using
                        // "1=1" when there is no condition. Example: views "M,C" and target C give
                        // "delete from C where exists (select * from M where M.id=C.mid ...)".
                        if (m_oDba.DBMSType != DBMSTypes.MsSqlSvr)
                        {
                            if (m_SubTables.ContainsKey(fk.subTable))
                            {
                                tb = SubTable(fk.subTable);
                                a1 = tb.DbViewName(false, true);
                            }
                            else
                                a1 = string.IsNullOrEmpty(fk.subTableDb) ? fk.subTable : fk.WholeDbTName(st.dbmsType) + " as " + fk.subTable;
                            Pubfunc.f_removeItemFromList(a1, ref viewName, ",");
                            sqlstmt = string.Format("delete from {0} where exists (select * from {1} where {2})"
                                , a1, viewName, (tSqlWhere != "" ? tSqlWhere : "1=1"));
                        }
                        m_oDba.ExecSql(ref sqlstmt, whereParam);
                        break;
                    case Enum_DelAction.setnull:
                    case Enum_DelAction.setdefault:
                        // On Postgres the target is removed from the FROM list, because the
                        // updated table is already named after UPDATE.
                        if (m_oDba.DBMSType == DBMSTypes.Postgres)
                            Pubfunc.f_removeItemFromList(SqlHelper.AddSquareBrackets(linkTname, m_oDba.DBMSType), ref viewName, ",");
                        // setnull and setdefault need a registered sub-table here, because
                        // SubTable throws for any other name.
                        tb = SubTable(linkTname);
                        sqlstmt = "update " + linkTname + " set ";
                        // Each child fk field is set to null or to the text of its default value,
                        // written literally into the SQL. Example: setnull on [mid] gives "update
                        // C set mid=null from ... where ...".
                        for (int j = 0; j < fk.arrFks.Count; j++)
                        {
                            if (fk.delAction == Enum_DelAction.setnull)
                                a1 = "null";
                            else
                                a1 = tb.Flds[fk.arrFks[j]].DftValue(true).ToString();
                            if (j > 0)
                                sqlstmt = sqlstmt + ",";
                            sqlstmt = sqlstmt + fk.arrFks[j] + "=" + a1;
                        }

                        sqlstmt = sqlstmt + " from " + viewName;
                        sqlstmt = sqlstmt + " where " + tSqlWhere;
                        m_oDba.ExecSql(ref sqlstmt, whereParam);
                        DBHelper.RefreshUpdTime(m_oDba, linkTname, viewName, tSqlWhere, whereParam);
                        break;
                }
            }

            // Actual fks are cleared after the sub-table actions and before the main rows are
            // deleted.
            foreach (_FkDef fk in m_arrActualFks)
            {
                _DelActualRela(fk);
            }


            bool succ2 = true;
            // The main table deletes with the same byFilter choice. A failure copies its error,
            // and EndTrans in finally still runs.
            succ2 = m_MainTable.Delete(byFilter, -1, -1);
            if (!succ2)
            {
                m_err = m_MainTable.ErrInfo;
                return false;
            }

            if (commit)
                succ2 = CommitTrans(ref succ);
            return succ2;
        }
        finally
        {
            EndTrans(succ);
        }
    }

    //强行清空某字段所形成的自身指向关系
    private void _DelActualRela(_FkDef fk)
    {
        // Only single-field actual keys are handled; keys with more fields are left alone.
        if (fk.arrPks.Count > 1)
            return;
        cESParams whereParam = new cESParams();
        BOFld fkFld = MainTable.Flds[fk.arrPks[0]];
        string fkName = fk.arrFks[0];
        string pkValue = "";
        string s = "";
        string replaceExpr = "";
        string whereStr = "";
        // Main rows whose father value is empty are skipped, and single quotes in the value are
        // doubled before it is placed into the SQL text.
        for (int i = 0; i < MainTable.RecordNum; i++)
        {

            pkValue = fkFld.Value(i, false).ToString();
            if (pkValue == "") continue;
            pkValue = pkValue.Replace("'", "''");
            //update all record
            s = string.Format("update {0} set {1}='' where {2}='{3}'", fk.WholeDbTName(this.st.dbmsType), fkName, fkName, pkValue);
            this.m_oDba.ExecSql(ref s, whereParam);
            DBHelper.RefreshUpdTime(this.m_oDba, fk.WholeDbTName(this.st.dbmsType), "", string.Format("{0}='{1}'", fkName, pkValue),
                            whereParam);
            //remove record one by one
            if (m_oDba.DBMSType == DBMSTypes.MsSqlSvr)
            {
                // The second statement removes the value from comma-separated lists. The field is
                // wrapped in commas, ",v," is replaced by ",", and the outer commas are cut.
                // Example: "a,v,b" gives ",a,v,b,", then ",a,b,", and finally "a,b". Rows that
                // equal v exactly are excluded because the first statement already cleared them.
                replaceExpr = string.Format("replace(','+{0}+',', ',{1},',',')", fkName, pkValue);
                s = string.Format("update {0} set {1}=substring({2},2,len({3})-2) where ','+{4}+',' like '%,{5},%' and {6}<>'{7}'",
                    fk.WholeDbTName(this.st.dbmsType), fkName, replaceExpr, replaceExpr, fkName, pkValue, fkName, pkValue);
            }
            else if (m_oDba.DBMSType == DBMSTypes.OleDB)
            {
                replaceExpr = string.Format("replace(','||{0}||',', ',{1},',',')", fkName, pkValue);
                s = string.Format("update {0} set {1}=substring({2},2,len({3})-2) where ','||{4}||',' like '%,{5},%' and {6}<>'{7}'",
                    fk.WholeDbTName(this.st.dbmsType), fkName, replaceExpr, replaceExpr, fkName, pkValue, fkName, pkValue);
            }
            else if (m_oDba.DBMSType == DBMSTypes.SQLite || m_oDba.DBMSType == DBMSTypes.Postgres)
            {
                replaceExpr = string.Format("replace(','||{0}||',', ',{1},',',')", fkName, pkValue);
                s = string.Format("update {0} set {1}=substring({2},2,length({3})-2) where ','||{4}||',' like '%,{5},%' and {6}<>'{7}'",
                    fk.WholeDbTName(this.st.dbmsType), fkName, replaceExpr, replaceExpr, fkName, pkValue, fkName, pkValue);
            }
            else
                throw new Exception("_DelActualRela Not Supported");
            this.m_oDba.ExecSql(ref s, whereParam);

            // RefreshUpdTime receives the same like condition that the removal used, written with
            // the DBMS's string concatenation.
            if (m_oDba.DBMSType == DBMSTypes.MsSqlSvr)
                whereStr = string.Format("','+{0}+',' like '%,{1},%' and {2}<>'{3}'", fkName, pkValue, fkName, pkValue);
            else
                whereStr = string.Format("','||{0}||',' like '%,{1},%' and {2}<>'{3}'", fkName, pkValue, fkName, pkValue);
            DBHelper.RefreshUpdTime(m_oDba, fk.WholeDbTName(this.st.dbmsType), "", whereStr,
                whereParam);
        }
    }
    protected bool Add(bool commit = true, string subtables = "", bool checkUnique = true)
    {
        bool succ = false;
        try
        {
            if (commit == true)
                BeginTrans(ref succ);
            bool succ2 = false;
            // The main rows are inserted before any sub-table, so child rows are written after the
            // rows they refer to.
            succ2 = m_MainTable.Add2DB(-1, "", checkUnique);
            if (!succ2)
            {
                m_err = m_MainTable.ErrInfo;
                return false;
            }
            SetBOTable(m_MainTable);

            List<string> l = new List<string>();
            if (subtables != "")
            {
                char[] charsSep = new char[] { FldSepChar };
                l = new List<string>(subtables.Split(charsSep));
            }

            // A sub-table is saved when its SaveAction is add or add_upd, or when the caller names
            // it. The first failure stops the loop and leaves its error in m_err.
            foreach (BOTable tb in m_SubTables.Values)
            {
                if (m_hSubTableProp[tb.TableName].SaveAction == BOSet.Enum_SaveAction.add
                    || m_hSubTableProp[tb.TableName].SaveAction == BOSet.Enum_SaveAction.add_upd
                    || l.Contains(tb.TableName))
                {
                    succ2 = tb.Add2DB(-1, "", checkUnique);
                    if (!succ2)
                    {
                        m_err = tb.ErrInfo;
                        break;
                    }
                    SetBOTable(tb);
                }
            }

            // With no sub-table selected, succ2 still holds the main table's result.
            if (!succ2)
                return false;

            if (commit == true)
                succ2 = CommitTrans(ref succ);

            // Saved state is marked whenever the writes succeed, including calls with commit
            // false, where no commit has happened yet.
            if (succ2)
                _SetSaved();
            return succ2;
        }
        finally
        {
            EndTrans(succ);

        }
    }

    protected bool Update(bool commit = true, string subtables = "", bool ignoreDftAction = false, string mainTabFlds = "")
    {
        bool succ = false;
        try
        {
            if (commit == true)
                BeginTrans(ref succ);
            bool succ2 = true;

            // Update actions are applied first. _UpdRestrict acts only on tables that are not
            // registered, since registered sub-tables are rewritten below.
            foreach (_FkDef fk in m_arrFks)
            {
                _UpdRestrict(fk);
            }
            cESParams whereParam = new cESParams();

            m_MainTable.GetWherePartByPk(ref whereParam, EnumFldPrefix.tableName, false, -1, false, true);

            List<string> subtablesList = new List<string>();
            if (subtables != "")
            {
                char[] charsSep = new char[] { FldSepChar };
                subtablesList = new List<string>(subtables.Split(charsSep));
            }


            foreach (BOTable tb in m_SubTables.Values)
            {
                // With ignoreDftAction only the listed tables are saved. Otherwise update or
                // add_upd tables are saved, plus any listed ones.
                if (ignoreDftAction)
                {
                     if (!subtablesList.Contains(tb.TableName))
                         continue;
                }
                else if (m_hSubTableProp[tb.TableName].SaveAction != BOSet.Enum_SaveAction.update
                    && m_hSubTableProp[tb.TableName].SaveAction != BOSet.Enum_SaveAction.add_upd
                    && !subtablesList.Contains(tb.TableName))
                    continue;

                // commit false keeps the sub-table rewrite inside this method's transaction, and
                // the empty whereMain makes it use the main pk of every loaded row.
                succ2 = UpdateSubTable(tb.TableName, false,"",null, "",tb.Db);
                if (!succ2)
                    return false;
                SetBOTable(tb);
            }

            // The main rows are written after their sub-tables; mainTabFlds is passed to Update2DB
            // as its third argument.
            succ2 = m_MainTable.Update2DB(-1, "", mainTabFlds);
            if (!succ2)
            {
                m_err = m_MainTable.ErrInfo;
                return false;
            }

            SetBOTable(m_MainTable);


            if (commit == true)
                succ2 = CommitTrans(ref succ);

            if (succ2)
                _SetSaved();
            return succ2;
        }
        finally
        {
            EndTrans(succ);
        }
    }

    //make parameter by _FkDef and the value of main table's primary key field
    private cESParams MakeDbParam(_FkDef fk, bool oldValue = false)
    {
        cESParams rtn = new cESParams();
        string fldMain = "";
        string fldSub = "";
        object fldValue = null;
        BOFld fldObj = new BOFld();
        for (int i = 0; i < m_MainTable.RecordNum; i++)
        {
            for (int j = 0; j < fk.arrPks.Count; j++)
            {
                fldMain = fk.arrPks[j];
                fldSub = fk.arrFks[j];
            }
            fldObj = m_MainTable.Flds[fldMain];
            fldValue = fldObj.Value(i, oldValue);
            DBHelper.SetColObject(ref rtn, fldSub, fldValue, fldObj.DataType, fldValue == null);
        }
        return rtn;
    }

    //make parameter by the foreign key of the sub table
    private cESParams MakeDbParam(string subTable, bool oldValue = false)
    {
        _FkDef fk = null;
        // The fk comes from the hash or from a list scan, as in _findFk. A sub-table with no fk
        // returns null instead of an empty set.
        if (m_hashSub2Fk.ContainsKey(subTable))
            fk = m_hashSub2Fk[subTable];
        else
        {
            foreach (_FkDef fks in m_arrFks)
            {
                if (fks.subTable == subTable)
                {
                    fk = fks;
                    break;
                }
            }
        }
        if (fk == null)
            return null;
        return MakeDbParam(fk, oldValue);
    }

    //for main-delete: set foreign keys to nulls, or delete the sub records
    private void _ApplyDelAction(_FkDef fk)
    {
        // none and restrict leave the child rows unchanged.
        if (fk.delAction == Enum_DelAction.none || fk.delAction == Enum_DelAction.restrict)
            return;
        object pkValue = null;
        object pkValueNew = null;
        cESParams newValue = new cESParams();
        cESParams condition = new cESParams();
        BOFld fldObj = new BOFld();
        bool setNull = fk.delAction == Enum_DelAction.setnull;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            newValue.Clear();
            condition.Clear();
            for (int j = 0; j < fk.arrPks.Count; j++)
            {
                fldObj = MainTable.Flds[fk.arrPks[j]];
                pkValue = fldObj.Value(i, true);
                pkValueNew = fldObj.Value(i, false);
                // Child rows are matched by the father's old value, which Value(i, true) reads.
                DBHelper.SetColObject(ref condition, fk.arrFks[j], pkValue, fldObj.DataType);
                if (setNull)
                    DBHelper.SetCol(ref newValue, fk.arrFks[j], "", fldObj.DataType, true);
                else
                    DBHelper.SetColObject(ref newValue, fk.arrFks[j], pkValueNew, fldObj.DataType);
            }

            if (setNull)
                m_oDba.UpdateTable(fk.subTable, newValue, condition);
            else
                m_oDba.DeleteTable(fk.subTable, condition);
        }
    }

    //for main-change foreigen keys to Nulls and default
    private void _UpdRestrict(_FkDef fk)
    {
        // Registered sub-tables are skipped, as are none and restrict actions.
        if (m_SubTables.ContainsKey(fk.subTable))
            return;
        if (fk.updAction == Enum_DelAction.none || fk.updAction == Enum_DelAction.restrict)
            return;
        object pkValue;
        object pkValueNew;
        cESParams condition = new cESParams();
        cESParams newValue = new cESParams();
        BOFld fldObj = new BOFld();
        bool setNull = fk.updAction == Enum_DelAction.setnull;
        for (int i = 0; i < m_MainTable.RecordNum; i++)
        {
            condition.Clear();
            newValue.Clear();
            for (int j = 0; j < fk.arrPks.Count; j++)
            {
                fldObj = m_MainTable.Flds[fk.arrPks[j]];
                pkValue = fldObj.Value(i, true);
                pkValueNew = fldObj.Value(i, false);
                // For setdefault, the new child value is the father field's default instead of its
                // new value.
                if (fk.updAction == Enum_DelAction.setdefault)
                {
                    pkValueNew = fldObj.DftValue(false);
                }
                // The condition uses the old father value and the new values come from the action
                // chosen above. Example: cascade with id changed from 5 to 7 runs roughly "update
                // S set mid=7 where mid=5" for that row.
                DBHelper.SetColObject(ref condition, fk.arrFks[j], pkValue, fldObj.DataType);
                if (setNull == true)
                {
                    DBHelper.SetCol(ref newValue, fk.arrFks[j], "", fldObj.DataType, true);
                }
                else
                {
                    DBHelper.SetColObject(ref newValue, fk.arrFks[j], pkValueNew, fldObj.DataType);
                }

            }

            // on update when pkvalue changed
            //update with condition of old value and set new value
            m_oDba.UpdateTable(fk.subTable, newValue, condition);
        }
    }

    /// <summary>
    /// Update some fields of sub-table(default : all fields ) according to the filter selection of main table.
    /// </summary>
    protected bool UpdateSubTable(string tname, bool commit = true,
        string whereMain = "", cESParams whereParam = null, string flds = "", string db = "")
    {
        bool succ = false;
        string subViewName = "";
        try
        {
            bool succ2 = true;
            // An unregistered tname throws KeyNotFoundException, which is not caught here;
            // EndTrans still runs.
            BOTable tb = m_SubTables[tname];
            if (commit == true)
                BeginTrans(ref succ);

            BOSet.Enum_RelaType relaType = m_hSubTableProp[tname].RelaType;
            // One2One updates the rows in place. One2Many deletes the existing children of the
            // main rows and re-inserts all current rows. Any other relation type writes nothing
            // and goes straight to SetBOTable and the commit.
            switch (relaType)
            {
                case BOSet.Enum_RelaType.One2One:
                    succ2 = tb.Update2DB(-1, "", flds);
                    if (!succ2)
                    {
                        m_err = tb.ErrInfo;
                        return false;
                    }
                    break;
                case BOSet.Enum_RelaType.One2Many:
                    // A rewrite with no main rows fails, because there would be no pk to bound the
                    // delete.
                    if (m_MainTable.RecordNum == 0)
                    {
                        SetErr((int)ESErr.pk_in_maintable_must_set, CESEnum_ErrType.ProgramErr);
                        return false;
                    }

                    cESParams withWhere = whereParam;
                    string withWhere1 = whereMain;
                    // Without a caller condition, the main pk of all loaded rows is used along
                    // with its own parameters.
                    if (whereMain == "")
                    {
                        withWhere = new cESParams();
                        withWhere1 = m_MainTable.GetWherePartByPk(ref withWhere, EnumFldPrefix.tableName, false, -1, false, true);
                    }

                    string strSql, viewName;
                    strSql = "";

                    // The pk=fk chain from this sub-table up to the main table is added with
                    // table-name prefixes.
                    withWhere1 = _sqlWherePkEqFk(tname, withWhere1, false);

                    viewName = MakeDbViewNameList(tb, false, true);
                    strSql = "delete " + tname + " from " + viewName;
                    DBHelper.InsertData2_d_(m_oDba, this.st, db, tname, viewName, withWhere1,
                       withWhere);
                    if (withWhere1 != "")
                        strSql = strSql + " where " + withWhere1;

                    // As in Delete, only SQL Server uses the joined "delete T from" form, and
                    // other DBMSs use a correlated exists subquery.
                    if (m_oDba.DBMSType != DBMSTypes.MsSqlSvr)
                    {
                        subViewName = tb.DbViewName(false, true);
                        Pubfunc.f_removeItemFromList(subViewName, ref viewName, ",");
                        strSql = string.Format("delete from {0} where exists (select * from {1} where {2})"
                            , subViewName, viewName, (withWhere1 != "" ? withWhere1 : "1=1"));
                    }

                    m_oDba.ExecSql(ref strSql, withWhere);

                    // The current rows are re-inserted without a unique check, because the old
                    // rows were just deleted.
                    succ2 = tb.Add2DB(-1, flds, false);
                    if (!succ2)
                    {
                        m_err = tb.ErrInfo;
                        return false;
                    }
                    break;

            }

            SetBOTable(tb);

            if (commit == true)
                succ2 = CommitTrans(ref succ);

            return succ2;
        }
        finally
        {
            EndTrans(succ);
        }
    }

    /// <summary>
    /// get one record of a sub-table
    /// </summary>   
    protected bool GetSubTableByPk(string tname, int mainRecIndex = 0,
        bool append = false, bool hasDistinct = false)
    {
        return __GetTableValue(tname, true, mainRecIndex, append, hasDistinct);
    }

    /// <summary>
    /// get all tables of a sub-table which meets the filter selection of main table  
    /// </summary>
    protected bool GetSubTableByFilter(string tname, bool append = false, bool hasDistinct = false)
    {
        return __GetTableValue(tname, false, 0, append, hasDistinct);
    }

    /// <summary>
    /// Remove sub-tables and fk definition
    /// </summary>
    /// <returns></returns>
    protected void ClearSubTables()
    {
        // Only the tables and their properties are removed. The fk lists stay, so later joins
        // treat those tables as unregistered names.
        m_SubTables.Clear();
        m_hSubTableProp.Clear();
    }

    private bool __GetTableValue(string subTname, bool getIt, int mainRecIndex = 0, bool append = false,
        bool hasDistinct = false)
    {
        IESRecordset rs = null;
        try
        {
            BOTable tb = m_SubTables[subTname];
            cESParams whereParam = new cESParams();
            string whereStr = "";

            //Get filter where_part
            string arrViewNames = "";
            bool filterInSub = false;
            // The where clause holds the main filter and every sub-table filter. The join chain
            // from this sub-table up to the main table is then added.
            __GetWhereClause(ref arrViewNames, ref whereStr, ref whereParam, ref filterInSub);
            whereStr = _sqlWherePkEqFk(subTname, whereStr, true);

            // By pk, only the children of the given main record are fetched; index -1 keeps the
            // join conditions alone.
            if (getIt && mainRecIndex >= 0)
            {
                string pkWhere = m_MainTable.GetWherePartByPk(ref whereParam, EnumFldPrefix.viewName, false, mainRecIndex, false, false);
                if (!string.IsNullOrEmpty(pkWhere))
                {
                    Pubfunc.f_appItemToList(pkWhere, ref whereStr, " and ");
                }
            }

            // Only this sub-table's fields are selected. The joined tables serve to filter its
            // rows.
            string truncateFields = tb.FldNames(EnumFldPrefix.viewName, false, false, false, false);
            string viewNames = MakeDbViewNameList(tb, true, true);
            // The sub-table's own view chain is merged with the views that the filters need, so
            // every table referenced in the where clause appears in FROM.
            Pubfunc.f_mergeSet(arrViewNames, ref viewNames, ',');
            string orderBy = "";
            // Sub-table rows are ordered by the DftOrderFlds given in AddSubTable, qualified by
            // the sub-table's view name.
            if (m_hSubTableProp.ContainsKey(subTname) && !string.IsNullOrEmpty(m_hSubTableProp[subTname].DftOrderFlds))
            {
                orderBy = tb.FldNames(EnumFldPrefix.viewName, false, false, false, false
                    , m_hSubTableProp[subTname].DftOrderFlds, false, false, false, false, false);
            }

            // As in __GetMtable, the dialect passed is always MsSqlSvr.
            string s = SqlHelper.MakeSql(truncateFields, viewNames, whereStr, orderBy
                , false, hasDistinct, 0, 0, DBMSTypes.MsSqlSvr);
            rs = m_oDba.ExecQuery(s, whereParam, null);
            // Inside a query batch only the query is queued, and GetOne and GetList load the
            // result later by position.
            if (!m_oDba.inQryBatch)
            {
                if (tb.GetListFromRs(rs, append, 0) == false)
                {
                    SetErr(tb.ErrInfo);
                    return false;
                }
                rs.Close();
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
            if (rs != null)
                rs.Dispose();
        }
    }


    /*返回客户端后调用
     去掉所有值和ADORcd的状态：ESSRVCMD_INS(增加),ESSRVCMD_UPD(修改),ESSRVCMD_DEL(删除),ESSRVCMD_NOUPD(未修改).
        */
    private void _SetSaved()
    {
        // Only row 0 of the main table is marked, while every row of each sub-table is marked.
        m_MainTable._MarkSaved(0);

        foreach (BOTable tb in m_SubTables.Values)
        {
            for (int i = 0; i < tb.RecordNum; i++)
            {
                tb._MarkSaved(i);
            }
        }
    }


    #region help
    private string _sqlWherePkEqFk(string subTableName, string whereMain = "", bool withViewName = false)
    {
        // The bool is turned into a view-name or table-name prefix, and the whole chain is
        // extended.
        return _sqlWherePkEqFk(subTableName, withViewName ? EnumFldPrefix.viewName : EnumFldPrefix.tableName, whereMain, false);
    }

    private void __appendEqual(_FkDef fk, ref string rtn, bool withViewName = false)
    {
        // The bool is mapped to a prefix in the same way, and the walk is not limited to the first
        // step.
        __appendEqual(fk, ref rtn, withViewName ? EnumFldPrefix.viewName : EnumFldPrefix.tableName, false);
    }

    protected string _sqlWherePkEqFk(string subTableName, EnumFldPrefix prefix, string whereMain = "", bool notExtend = false)
    {
        string rtn = whereMain;
        _FkDef fk = null;
        bool findFk = false;
        string parent = subTableName;
        // The walk goes from the sub-table up through its fathers. It appends "father.pk=child.fk"
        // at each step and stops at the main table, at an empty father, or at a table without an
        // fk. Example: C under B and B under M with whereMain "X" give "X and B.id=C.bid and
        // M.id=B.mid".
        while (!string.IsNullOrEmpty(parent) && parent != this.m_MainTable.TableName)
        {
            findFk = _findFk(parent, ref fk);
            if (!findFk)
                break;
            Pubfunc.f_appItemToList(_PkEqFkExpr(fk, prefix), ref rtn, " and ");
            // notExtend stops after the first link, which gives only the direct parent join.
            if (notExtend)
                break;
            parent = fk.fatherTable;
        }
        return rtn;
    }

    //append [fk.fatherTable.pk = fk.subTable.fk] along the foreign key chain
    private void __appendEqual(_FkDef fk, ref string rtn, EnumFldPrefix prefix, bool notExtend = false)
    {
        _FkDef fk0 = fk;
        bool hasFk = true;
        string parent = "";
        while (hasFk)
        {
            // The walk starts from the given fk and continues until the father is empty or has no
            // fk; unlike _sqlWherePkEqFk, it does not stop at the main table's name.
            Pubfunc.f_appItemToList(_PkEqFkExpr(fk0, prefix), ref rtn, " and ");
            parent = fk0.fatherTable;
            if (notExtend)
                return;
            if (!string.IsNullOrEmpty(parent))
                hasFk = _findFk(parent, ref fk0);
            else
                hasFk = false;
        }
    }

    //get _FkDef via fktable name
    private bool _findFk(string tableName, ref _FkDef fk)
    {
        bool rtn = false;
        // The hash holds the first fk added for each sub-table, and the list is scanned only when
        // the hash has no entry.
        if (m_hashSub2Fk.ContainsKey(tableName))
        {
            fk = m_hashSub2Fk[tableName];
            rtn = true;
        }
        else
        {
            foreach (BOSet._FkDef fks in m_arrFks)
            {
                if (fks.subTable == tableName)
                {
                    fk = fks;
                    rtn = true;
                    break;
                }
            }
        }
        return rtn;
    }

    private string _TableNameOf(string tableName, bool useViewName = false)
    {
        string rtn = "";
        // An empty name or the main table's name resolves to the main table. A registered
        // sub-table gives its table or view name, and any other name is returned as it was given.
        if (string.IsNullOrEmpty(tableName) || tableName == m_MainTable.TableName)
            rtn = useViewName ? m_MainTable.ViewName : m_MainTable.TableName;
        else
        {
            rtn = tableName;
            if (m_SubTables.ContainsKey(tableName))
            {
                BOTable tb = SubTable(tableName);
                rtn = useViewName ? tb.ViewName : tb.TableName;
            }
        }
        return rtn;
    }

    private string _PkEqFkExpr(_FkDef fk, bool useViewName)
    {
        return _PkEqFkExpr(fk, useViewName ? EnumFldPrefix.viewName : EnumFldPrefix.tableName);
    }

    private string _PkEqFkExpr(_FkDef fk, EnumFldPrefix prefix = EnumFldPrefix.tableName)
    {
        // The prefix is an EnumFldPrefix, so this resolves to the enum overload of _TableNameOf,
        // and an empty father resolves to the main table.
        string fatherName = _TableNameOf(fk.fatherTable, prefix);
        string subName = _TableNameOf(fk.subTable, prefix);
        string rtn = "";
        for (int i = 0; i < fk.arrPks.Count; i++)
        {
            if (rtn != "")
                rtn = rtn + " and ";
            // Pairs are joined with " and ", for example "M.id=C.mid and M.code=C.mcode".
            rtn = rtn + fatherName + "." + fk.arrPks[i] + "=" + subName + "." + fk.arrFks[i];
        }
        return rtn;
    }

    private string _TableNameOf(string tableName, EnumFldPrefix prefix = EnumFldPrefix.tableName)
    {
        string rtn = tableName;
        BOTable tb = null;
        // Prefixes other than tableName, viewName and tableAlias keep the name as it was passed
        // in.
        if (string.IsNullOrEmpty(tableName) || tableName == m_MainTable.TableName)
            tb = m_MainTable;
        else if (m_SubTables.ContainsKey(tableName))
            tb = SubTable(tableName);
        if (tb == null)
            return rtn;
        switch (prefix)
        {
            case EnumFldPrefix.tableName:
                rtn = tb.TableName;
                break;
            case EnumFldPrefix.viewName:
                rtn = tb.ViewName;
                break;
            case EnumFldPrefix.tableAlias:
                rtn = tb.TableAlias;
                break;
        }
        return rtn;
    }
    #endregion
}
