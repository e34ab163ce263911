/*
 * Maps a business object made of one main table and any number of related sub-tables onto SQL.
 * Subclasses declare tables, fields and key relations with SetMainTable, AddSubTable,
 * AddFldInMain, AddFldInSub and AddFk during set-up, and the connect methods then join every
 * BOTable to this object's accessor so all of them share one connection and transaction. Reads
 * fetch the main table first and then each requested sub-table, either by the main keys or through
 * a filter join, and queue the sub-table queries in one batch where the DBMS allows it. Delete
 * checks restrict relations, then cascades, nulls or defaults dependent rows before removing the
 * main rows, while Add and Update write the main table and the selected sub-tables and mark the
 * in-memory rows saved on success. LogAction writes one row per call to the ES_Log table through
 * the same accessor.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

/// <summary>
/// 集合类的基类。  
/// 作为一个集合类，它可能单表，也可能多表 , 如果关联表中对象继承自BOTable 或 BoSet 实现。
/// </summary>
public  abstract  class BOSet: BaseDBOperator
{
    /// <summary>
    /// Base of the error codes in ErrCode: restrict_delete has this value and the next two codes
    /// follow it.
    /// </summary>
    private const int cstErrStart = 10120;
    private const char cstSplitChar = ',';

    #region 变量定义
    /// <summary>
    /// The main table. This field is never reassigned, only refilled, and it is rejoined to the
    /// accessor on each connect.
    /// </summary>
    private BOTable m_oMainTable = new BOTable();                                            // 本集合的主表
    /// <summary>
    /// Sub-tables keyed by table name with case-insensitive lookup, so "Step" and "STEP" name one
    /// entry. It is internal, so other types in the assembly can read it too.
    /// </summary>
    internal Dictionary<string, BOTable> m_hSubTables = new Dictionary<string, BOTable>(StringComparer.OrdinalIgnoreCase);          // 本集合的相关表
    /// <summary>
    /// Per-sub-table settings from AddSubTable: fetch flag, save action, relation type and default
    /// order. It is keyed like m_hSubTables, and AddSubTable and ClearSubTables change both
    /// dictionaries together.
    /// </summary>
    protected Dictionary<string, _TableProp> m_hSubTableProp = new Dictionary<string, _TableProp>(StringComparer.OrdinalIgnoreCase); // 表的附带属性
    /// <summary>
    /// Relations in processing order. _AddFk inserts a relation that has a father table just before
    /// the father's own relation, so descendants come before their ancestors. Delete and the
    /// restrict checks walk this list in that order.
    /// </summary>
    private List<_Rela> m_lRelations = new List<_Rela>();                                       // 关系列表
    /// <summary>
    /// Links to tables outside the set. Only AddActualFk adds to it, and only Delete reads it,
    /// through _DelActualRela.
    /// </summary>
    private List<_Rela> m_lActualRelations = new List<_Rela>();
    /// <summary>
    /// The first relation registered for each sub-table name, case-insensitive. Later relations for
    /// the same sub-table stay only in m_lRelations, and _GetFkOfSubTable consults this dictionary
    /// before scanning the list.
    /// </summary>
    private Dictionary< string, _Rela> m_hFk = new Dictionary<string,_Rela>(StringComparer.OrdinalIgnoreCase);     // 外键关系

    /// <summary>
    /// Row buffer for the ES_Log table. _InitLog defines it and LogAction fills it.
    /// </summary>
    private BOTable m_oLogTable = new BOTable();  // 日志记录
    #endregion 变量定义

    protected abstract void Init_();
    protected abstract void GetBO_();
    protected abstract void SetBO_();

    /// <summary>
    /// 获取主表
    /// </summary>
    public BOTable MainTable
    {
        get { return m_oMainTable; }
    }

    #region 表定义 fields 增删(初始化时调用)
    private void _CheckTableDefined(string tableName)
    {
        if (!m_hSubTables.ContainsKey(tableName))
        {
            throw new ESProgException(String.Format("Table '{0}' not defined", tableName));
        }
    }

    /// <summary>
    /// Returns the registered sub-table, matching the name case-insensitively. An unknown name
    /// throws ESProgException rather than returning null, which is why AddAk and _GetTableName test
    /// m_hSubTables before calling this.
    /// </summary>
    public BOTable SubTable(string tableName)
    {
        BOTable ret;
        if (!m_hSubTables.TryGetValue(tableName, out ret))
        {
            throw new ESProgException(String.Format("Table '{0}' not defined", tableName));
        }
        return ret;
    }

    /// <summary>
    /// 仅取出 main table 的基本字段（pk and pk to fk fields )
    /// 用在查询可修改时的必要的字段数据
    /// </summary>
    protected String BasicFldsOfMain()
    {
        // Collects the main primary-key fields first, then every father-side key field of every
        // relation, skipping names already listed. For example, main key "id" plus a relation on
        // "id,code" yields "id,code".
        List<String> ls = new List<String>();
        foreach (BOFld f in MainTable.Flds.Values)
        {
            if (f.IsPk)
            {
                ls.Add(f.FldName);
            }
        }

        int i;
        foreach (_Rela rela in m_lRelations)
        {
            for (i = 0; i < rela.Pks.Count; i++)
            {
                if (!ls.Contains(rela.Pks[i]))
                {
                    ls.Add(rela.Pks[i]);
                }
            }
        }

        return String.Join(",", ls.ToArray());
    }
    #endregion 表定义 fields 增删(初始化时调用)

    #region 关联表 的增删 & 主、关联表访问
    /// <summary>
    /// Defines the ES_Log table (in database db when one is given), with LogId drawn from the
    /// SysIdLogId system id and SqlStmt as text. It then joins the table to this object's accessor,
    /// so log rows go through the same connection and transaction.
    /// </summary>
    internal void _InitLog(string db = "")
    {
        if (db == "")
        {
            m_oLogTable.SetTableName("ES_Log", "", "", "", "");
        }
        else
        {
            m_oLogTable.SetTableName("ES_Log", "", "", "", db);
        }
        m_oLogTable.AddField("LogId", ESDataTypes.String, "", "", 0, true, CESEnum_SysId.SysIdLogId, false, "", "");
        m_oLogTable.AddField("LogType", ESDataTypes.Integer);
        m_oLogTable.AddField("OpTime", ESDataTypes.DateTime);
        m_oLogTable.AddField("SesId", ESDataTypes.String);
        m_oLogTable.AddField("UserId", ESDataTypes.Integer);
        m_oLogTable.AddField("UserLogin", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("UserName", ESDataTypes.String, "", "", 300, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("Computer", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("Ip", ESDataTypes.String, "", "", 2000, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("FuncName", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("OpDesc", ESDataTypes.String, "", "", 500, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("RtId", ESDataTypes.String);
        m_oLogTable.AddField("RcId", ESDataTypes.String);
        m_oLogTable.AddField("WiId", ESDataTypes.String);
        m_oLogTable.AddField("AppNo", ESDataTypes.Integer);
        m_oLogTable.AddField("AgentId", ESDataTypes.Integer);
        m_oLogTable.AddField("AgentLogin", ESDataTypes.String, "", "", 50, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("AgentName", ESDataTypes.String, "", "", 300, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("SqlStmt", ESDataTypes.Text, "", "", 0, false, CESEnum_SysId.none, false, "", "");
        m_oLogTable.AddField("LoginType", ESDataTypes.Integer);

        // This join runs after the fields are defined. Every call from _ConnectTablesToDba repeats
        // the definition and rejoins the current accessor.
        m_oLogTable.JoinTrans(this);
    }

    /// <summary>
    /// Connect()
    /// </summary>
    /// <param name="st"></param>
    /// <param name="otherDB"></param>
    /// <param name="localDbKey"></param>
    /// <remarks></remarks>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        // The four-argument base overload opens the connection, and only after that can the tables
        // join it.
        Connect(st, otherDB, localDbKey, "");
        _ConnectTablesToDba();
    }
    // 类型用CLDBCommon.IDBAccessor，不用 AgensDBAccessor.CAgensDBAccessor，这样就不需要在 BOSetServerForClient 中再重载下边的 Connect 方法，会出错
    /// <summary>
    /// Connect()
    /// </summary>
    /// <param name="dba"></param>
    /// <remarks></remarks>
    public new void Connect(IDBAccessor dba)
    {
        // Nothing is opened here: the given accessor is stored as is, the tables join it, and
        // DBMSType2 takes its DBMS type.
        m_oDba = dba;
        _ConnectTablesToDba();
        DBMSType2 = m_oDba.DBMSType;
    }

    public void ConnectLocal(string key = "", string fileName = "")
    {
        // Each base connect or join below is followed by _ConnectTablesToDba so that the main, sub
        // and log tables move to the new accessor.
        base.ConnectLocal(key, fileName);
        _ConnectTablesToDba();
    }

    public void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        _ConnectTablesToDba();
    }
    public void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        _ConnectTablesToDba();
    }

    /// <summary>
    /// Sub-tables registered with AddSubTable after this runs stay unjoined until the next connect
    /// or JoinTrans call.
    /// </summary>
    protected void _ConnectTablesToDba()
    {
        // 不逐个判断哪些连接上了 m_oDba, 直接重连不会有影响
        // m_oDba 改变，连接也改变
        m_oMainTable.JoinTrans(this);
        foreach (BOTable t in m_hSubTables.Values)
        {
            t.JoinTrans(this);
        }

        _InitLog("");
    }
    #endregion 关联表 的增删 & 主、关联表访问

    #region BOSet Prepare - 配置主表信息 / 增加字段 / 添加关联字段 (通常由BOSet子类开发人员在设计时添加)
    /// <summary>
    /// 设置主表信息(通常由BOSet子类开发人员在设计时添加)
    /// </summary>
    /// <param name="tableName">主表名</param>
    /// <param name="viewName"></param>
    /// <param name="tableNameDisp">数据表名称显示名</param>
    /// <param name="tableAlias"></param>
    /// <param name="dftOrderFlds"></param>
    protected void SetMainTable(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", string dftOrderFlds = "",
     string db = "")
    {
        m_oMainTable.SetTableName(tableName, viewName, tableNameDisp, tableAlias, db);
        m_oMainTable.DftOrderFlds = dftOrderFlds;
    }

    /// <summary>
    /// 添加关联表(通常由BOSet子类开发人员在设计时添加)
    /// </summary>
    /// <param name="tableName"></param>
    /// <param name="viewName"></param>
    /// <param name="tableNameDisp"></param>
    /// <param name="tableAlias"></param>
    /// <param name="getIt"></param>
    /// <param name="saveAction"></param>
    /// <param name="relaType"></param>
    /// <param name="db"></param>
    /// <param name="dftOrderFlds"></param>
    protected void AddSubTable(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", Boolean getIt = false, Enum_SaveAction saveAction = Enum_SaveAction.none, Enum_RelaType relaType = Enum_RelaType.One2Many, string db = "", string dftOrderFlds = "")
    {
        // A name that is already registered (case-insensitive) is ignored along with all of its
        // new settings, so the first AddSubTable call for a table wins. The new table is not
        // joined to the accessor here; that happens on the next connect.
        if (!m_hSubTables.ContainsKey(tableName))
        {
            BOTable t = new BOTable();
            t.SetTableName(tableName, viewName, tableNameDisp, tableAlias, db);
            m_hSubTables.Add(tableName, t);

            // The settings are stored under the same key as the table. Add, Update,
            // UpdateSubTable, GetOne, GetList and _GetSubTable read them later.
            _TableProp tp = new _TableProp();
            tp.GetIt = getIt;
            tp.SaveAction = saveAction;
            tp.RelaType = relaType;
            tp.DftOrderFlds = dftOrderFlds;
            m_hSubTableProp.Add(tableName, tp);
        }
    }

    /// <summary>
    /// 主表字段定义(通常由BOSet子类开发人员在设计时添加)
    /// </summary>
    /// <param name="fldName">字段名</param>
    /// <param name="dataType">数据类型</param>
    /// <param name="fldNameDisp">字段显示名</param>
    /// <param name="fldAlias">别名</param>
    /// <param name="strLen">数据类型为string，定义字符串长度</param>
    /// <param name="isPk">是否是主键</param>
    /// <param name="sysIdName">字段是系统ID的类型</param>
    /// <param name="isReadonly">定义为只读，不更新</param>
    /// <param name="fldExpr"></param>
    /// <param name="selfFk"></param>
    protected void AddFldInMain(string fldName
    , ESDataTypes dataType = ESDataTypes.String
    , string fldNameDisp = ""
    , string fldAlias = ""
    , int strLen = 0
    , Boolean isPk = false
    , CESEnum_SysId sysIdName = CESEnum_SysId.none
    , Boolean isReadonly = false
    , string fldExpr = ""
    , string selfFk = ""
    , int selfPrompt = 0
    , bool isAbstractFld = false
    , bool blobIsFile = true
    , string dftBlobFileName = ""
    , bool noRead = false
    , bool isIdentity = false
    , bool isHierarchyid = false
    )
    {
        // The first seven arguments go by position and the rest by name, so the optional
        // parameters here need not follow AddField's own order.
        m_oMainTable.AddField(fldName, dataType, fldNameDisp, fldAlias, strLen, isPk, sysIdName,
                isReadonly: isReadonly, fldExpr: fldExpr, selfFk: selfFk, selfPrompt: selfPrompt
                ,isAbstractFld:isAbstractFld, blobIsFile:blobIsFile, dftBlobFileName:dftBlobFileName
                ,noRead:noRead
                ,isIdentity: isIdentity
        ,isHierarchyid:isHierarchyid
        );
    }

    /// <summary>
    /// 关联表字段定义(通常由BOSet子类开发人员在设计时添加)
    /// </summary>
    /// <param name="tableName"></param>
    /// <param name="fldName">字段名</param>
    /// <param name="dataType">数据类型</param>
    /// <param name="fldNameDisp">字段显示名</param>
    /// <param name="fldAlias">别名</param>
    /// <param name="strLen">数据类型为string，定义字符串长度</param>
    /// <param name="isPk">是否是主键</param>
    /// <param name="sysIdName">字段是系统ID的类型</param>
    /// <param name="isReadonly">定义为只读，不更新</param>
    /// <param name="fldExpr"></param>
    protected void AddFldInSub(string tableName, string fldName
    , ESDataTypes dataType = ESDataTypes.String
    , string fldNameDisp = ""
    , string fldAlias = ""
    , int strLen = 0
    , Boolean isPk = false
    , CESEnum_SysId sysIdName = CESEnum_SysId.none
    , Boolean isReadonly = false
    , string fldExpr = ""
    , bool blobIsFile = true
    , string dftBlobFileName = ""
    , bool isAbstractFld = false
    , bool noRead = false
    , bool isIdentity = false
    , bool isHierarchyid = false
    )
    {
        // Indexes the dictionary directly, so a table that was not added with AddSubTable first
        // raises KeyNotFoundException. Unlike AddFldInMain, this method offers no selfFk or
        // selfPrompt.
        m_hSubTables[tableName].AddField(fldName, dataType, fldNameDisp, fldAlias, strLen, isPk, sysIdName,
                isReadonly: isReadonly, fldExpr: fldExpr, isAbstractFld:isAbstractFld
                ,blobIsFile:blobIsFile, dftBlobFileName:dftBlobFileName, noRead:noRead
                ,isIdentity: isIdentity
                ,isHierarchyid:isHierarchyid
                );
    }

    // AddFk("相关表", "PkFlds", "FkFlds"), PkFlds、FkFlds 以逗号分割
    protected void AddFk(string subTable, string pks, string fks
        , Enum_DelAction delAction = Enum_DelAction.cascade
        , Enum_DelAction updAction = Enum_DelAction.none)
    {
        // An empty father table hangs the sub-table directly off the main table.
        _AddFk("", subTable, pks, fks, delAction, updAction);
    }

    protected void AddFk(string fatherTable, string subTable, string pks, string fks,
        Enum_DelAction delAction = Enum_DelAction.cascade, Enum_DelAction updAction = Enum_DelAction.none)
    {
        // fatherTable names another sub-table whose relation should already be registered. The new
        // relation is placed just ahead of that one (see _AddFk).
        _AddFk(fatherTable, subTable, pks, fks, delAction, updAction);
    }


    /// <summary>
    /// Pairs are given flat as key, field, key, field and so on; see the pair form of _AddFk.
    /// </summary>
    protected void AddFk_nouse(string subTable, params string[] pairs)
    {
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
        _Rela rela = _AddFk(subTable, Enum_DelAction.restrict, Enum_DelAction.none, pairs);
        // The number is stored as the relation's own error code. When it is non-zero,
        // _RestrictDelete reports it together with the collected row descriptions instead of
        // restrict_delete.
        rela.RestrictErrCode = restrictDesc;
    }

    protected void AddRestrictFk(string subTable, int restrictDesc, string pks, string fks)
    {
        _Rela rela = _AddFk("", subTable, pks, fks, Enum_DelAction.restrict, Enum_DelAction.none);
        rela.RestrictErrCode = restrictDesc;
    }


    private _Rela _AddFk(string subTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        // Pair form with no father table.
        return _AddFk(subTable, "", delAction, updAction, pairs);
    }

    /// <summary>
    /// Reads pairs two at a time: pairs[0] is a father key, pairs[1] the matching sub-table field,
    /// and so on. These names keep their case, unlike the comma form, which lowercases them. An odd
    /// count throws IndexOutOfRangeException on the last pair.
    /// </summary>
    private _Rela _AddFk(string subTable, string fatherTable, Enum_DelAction delAction, Enum_DelAction updAction, params string[] pairs)
    {
        _Rela ret = new _Rela();
        ret.SubTableName = subTable;
        ret.DelAction = delAction;
        ret.UpdAction = updAction;
        ret.FatherTableName = fatherTable;

        // The relation takes the sub-table's database only if the sub-table was registered before
        // the relation. Otherwise Db stays null and TableSpec yields the bare name.
        if (m_hSubTables.ContainsKey(subTable))
        {
            ret.Db = m_hSubTables[subTable].Db;
        }

        for (int i = 0; i < pairs.Length; i += 2)
        {
            ret.Pks.Add(pairs[i]);
            ret.Fks.Add(pairs[i + 1]);
        }

        if (string.IsNullOrEmpty(fatherTable))
        {
            m_lRelations.Add(ret);
        }
        else
        {
            // The relation goes just before its father's relation so that it is processed first.
            // If the father has no relation in the list yet, nothing is inserted into
            // m_lRelations, and the relation can be reached only through m_hFk.
            for (int i = 0; i < m_lRelations.Count; i++)
            {
                if (m_lRelations[i].SubTableName == fatherTable)
                {
                    m_lRelations.Insert(i, ret);
                    break;
                }
            }
        }
        if (!m_hFk.ContainsKey(subTable))
        {
            m_hFk.Add(subTable, ret);
        }

        return ret;
    }

    /// <summary>
    /// AddFk, 添加 FK(外键)
    /// </summary>
    /// <param name="subTable"></param>
    /// <param name="pks">专递来的外键(PK)，以逗号分割的字符串，如 "SubProcId,TransId"</param>
    /// <param name="fks">外键在FK表中所对应的字段名，同样是以逗号分割的字符串，如 "Tmp_SubProcId,Tmp_TransId" </param>
    /// <param name="delAction">缺省 cascade </param>
    /// <param name="updAction">缺省 none </param>
    private _Rela _AddFk(string fatherTable, string subTable, string pks, string fks,
        Enum_DelAction delAction = Enum_DelAction.cascade, Enum_DelAction updAction = Enum_DelAction.none)
    {
        _Rela ret = new _Rela();
        ret.SubTableName = subTable;
        ret.DelAction = delAction;
        ret.UpdAction = updAction;
        ret.FatherTableName = fatherTable;

        if (m_hSubTables.ContainsKey(subTable))
        { ret.Db = m_hSubTables[subTable].Db; }

        // Both lists are lowercased and split on commas without trimming, so "SubProcId, TransId"
        // yields "subprocid" and " transid" with its space. The two lists pair up by position;
        // _RelaSpec reads Fks by the Pks count.
        String [] _pks = pks.ToLower().Split(',');
        String []_fks= fks.ToLower().Split(',');
        ret.Pks.AddRange(_pks);
        ret.Fks.AddRange(_fks);

        if (!m_lRelations.Contains(ret))
        {
            if (string.IsNullOrEmpty(fatherTable))
            {
                m_lRelations.Add(ret);
            }
            else
            {
                for (int i = 0; i < m_lRelations.Count; i++)
                {
                    if (m_lRelations[i].SubTableName == fatherTable)
                    {
                        m_lRelations.Insert(i, ret);
                        break;
                    }
                }
            }
        }

        if (!m_hFk.ContainsKey(subTable))
        {
            m_hFk.Add(subTable, ret);
        }

        return ret;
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
    /// Records a single-field link from a main key field to a field of a table outside the set.
    /// Both actions are set to cascade, but Delete uses the link only to blank or trim the outside
    /// values through _DelActualRela.
    /// </summary>
    protected void AddActualFk(string subTable, string pkFld, string fkFld)
    {
        _Rela rela = new _Rela();
        rela.SubTableName = subTable;
        rela.DelAction = Enum_DelAction.cascade;
        rela.UpdAction = Enum_DelAction.cascade;
        rela.Pks.Add(pkFld.ToLower());
        rela.Fks.Add(fkFld.ToLower());
        m_lActualRelations.Add(rela);
    }

    protected void AddAk(string tableName, string akFlds)
    {
        BOTable t = null;
        // An empty table name targets the main table.
        if (string.IsNullOrEmpty(tableName))
        {
            t = MainTable;
        }
        // A name that is not a sub-table key returns without adding an alternate key.
        else if (!m_hSubTables.ContainsKey(tableName)) { return; }
        else { t = SubTable(tableName); }
        t.AddAk(akFlds, 0);
    }

    /// <summary>
    /// 要取得哪些相关表 的数据 ? 返回值为 subtable name list(GetIt 判断相关表是否应该取得)
    /// </summary>
    protected string SubTablesToGet_()
    {
        // Builds a comma list of the sub-tables whose GetIt flag is set. For example, A with
        // GetIt, B without and C with gives "A,C". An empty result makes GetOne and GetList skip
        // sub-tables.
        string ret = "";
        foreach (string tName in m_hSubTableProp.Keys)
        {
            if (m_hSubTableProp[tName].GetIt)
            {
                if (ret != "") { ret += ","; }
                ret += tName;
            }
        }
        return ret;
    }
    #endregion  BOSet Prepare

    #region BOSet Functions
    #region action log - 记录系统操作日志

    /// <summary>
    /// 记录系统操作日志
    /// </summary>
    protected bool LogAction(int funcName, string opDesc = "", CESEnum_AppNo appNo = CESEnum_AppNo.ExcelClient,
              CESEnum_LogType logType = CESEnum_LogType.UserOperation, string rtId = "", string rcId = "", string wiId = "",
              bool commit = false, string appDb = "")
    {
        // Turns the numeric function id into its message text through GetErrMsg and logs under
        // that text.
        string funcNameS = GetErrMsg(funcName);
        return LogAction(funcName: funcNameS, opDesc: opDesc, appNo: appNo, logType: logType, rtId: rtId,
            rcId: rcId, wiId: wiId, commit: commit, appDb: appDb);
    }

    /// <summary>
    /// LogAction 记录系统操作日志(传递 appDb 时，在应用库中取得 LogId)
    /// </summary>
    /// <param name="funcName"></param>
    /// <param name="opDesc"></param>
    /// <param name="appNo"></param>
    /// <param name="logType"></param>
    /// <param name="rtId"></param>
    /// <param name="rcId"></param>
    protected Boolean LogAction(string funcName, string opDesc = "", CESEnum_AppNo appNo = CESEnum_AppNo.ExcelClient,
                                CESEnum_LogType logType = CESEnum_LogType.UserOperation, string rtId = "", string rcId = "", string wiId = "",
                                bool commit = false, string appDb = "")
    {
        // i stays 0: the log buffer holds one row, and every field is set on that row.
        int i = 0;
        // Clears the previous log row so that fields not set below start empty.
        m_oLogTable.ClearValues();
        Boolean transactStart = false;
        try
        {
            // OpDesc is cut to its first 2000 characters. A null opDesc throws at this check, and
            // the catch then records the error and returns false.
            if (opDesc.Length > 2000)
            {
                opDesc = opDesc.Substring(0, 2000);
            }
            // Only a call with commit true starts a transaction of its own. Otherwise the row is
            // written within whatever transaction the caller holds on the shared accessor.
            if (commit)
            {
                BeginTrans(ref transactStart);
            }
            string logId = "";
            // When the accessor is on the "ESSystem" database and appDb is given, the log id comes
            // from a second accessor built from st with db set to appDb. The row itself is still
            // written through m_oDba.
            if (appDb != "" && m_oDba.db == "ESSystem")
            {
                var stApp = st;
                stApp.db = appDb;
                var dbaApp = DBHelper.CreateDba(stApp);
                logId = DBHelper.GetSysId_s(dbaApp, CESEnum_SysId.SysIdLogId, 1);
            }
            else
            {
                logId = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLogId, 1);
            }

            m_oLogTable.SetFldValue("LogId", logId, 0);
            m_oLogTable.SetFldValue("SesId", m_oConnState.loginInfo.sesId, i);
            m_oLogTable.SetFldValue("UserId", m_oConnState.loginInfo.userId, i);
            m_oLogTable.SetFldValue("UserLogin", m_oConnState.loginInfo.userLogin, i);
            m_oLogTable.SetFldValue("UserName", m_oConnState.loginInfo.userName, i);
            m_oLogTable.SetFldValue("Computer", m_oConnState.clientInfo.computerName, i);
            m_oLogTable.SetFldValue("Ip", m_oConnState.clientInfo.ip, i);
            m_oLogTable.SetFldValue("AgentId", m_oConnState.loginInfo.agentId, i);
            m_oLogTable.SetFldValue("AgentLogin", m_oConnState.loginInfo.agentLogin, i);
            m_oLogTable.SetFldValue("AgentName", m_oConnState.loginInfo.agentName, i);
            m_oLogTable.SetFldValue("AppNo", m_oConnState.loginInfo.appNo, i);
            m_oLogTable.SetFldValue("LoginType", m_oConnState.loginInfo.loginType, i);
            // OpTime takes the DBMS-specific system date-time expression from dbFuncSpec and is
            // passed with the plainText value state instead of as an ordinary value.
            m_oLogTable.SetFldValue("OpTime", dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), i, false, null, Enum_FldValueState.plainText);
            m_oLogTable.SetFldValue("LogType", logType, i);
            m_oLogTable.SetFldValue("FuncName", funcName, i);
            // An empty opDesc falls back to the function name.
            m_oLogTable.SetFldValue("OpDesc", opDesc != "" ? opDesc : funcName, i);
            m_oLogTable.SetFldValue("RtId", rtId, i);
            m_oLogTable.SetFldValue("RcId", rcId, i);
            m_oLogTable.SetFldValue("WiId", wiId, i);
            // Inserts without a uniqueness check. On failure, the log table's error is copied and
            // false is returned, and the finally block ends any transaction this call started.
            bool b = m_oLogTable.Add2DB(-1, "", false);
            if (!b)
            {
                SetErr(m_oLogTable.ErrInfo);
                return false;
            }
            if (commit)
            {
                return CommitTrans(ref transactStart);
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            // Runs on every exit path with the flag from BeginTrans, so an early return or an
            // exception still ends a transaction this call began.
            EndTrans(transactStart);
        }
    }

    protected string GetDisplayName(Enum_DispName resourceId)
    {
        return GetDisplayName((int)resourceId);
    }
    /// <summary>
    /// Id 0 returns "" without a lookup. Any exception from ResourceExternal.ErrMsg is swallowed
    /// and also yields "".
    /// </summary>
    protected string GetDisplayName(int resourceId)
    {
        if (resourceId == 0)
        {
            return "";
        }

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

    protected string GetErrMsg2(int errcode, params string[] paras)
    {
        return ResourceExternal.ErrMsg2(errcode, paras);
    }
    #endregion
    #region operations to values of table(s)
    /// <summary>
    /// After Add, Update, Delete, ignoring unsuccessful cases
    /// </summary>
    protected void ClearValues()
    {
        // Clears the row values of the main table and every sub-table but keeps the filters.
        // GetOne calls this first so that stale rows never mix with the fetched ones.
        m_oMainTable.ClearValues();

        foreach (BOTable t in m_hSubTables.Values)
        {
            t.ClearValues();
        }
    }
    protected void ClearFilter()
    {
        // Clears the filters of all tables but keeps their values.
        m_oMainTable.ClearFilter();

        foreach (BOTable t in m_hSubTables.Values)
        {
            t.ClearFilter();
        }
    }
    /// <summary>
    /// 清除关联表数据,清除条件 
    /// </summary>
    public void ClearValuesAndFilter()
    {
        m_oMainTable.ClearValuesAndFilter();
        foreach (KeyValuePair<string, BOTable> t in m_hSubTables)
        {
            t.Value.ClearValuesAndFilter();
        }
    }

    /// <summary>
    /// Reads row 0 of the main table. The type argument goes to BOTable.GetFldValue, and the result
    /// comes back as object.
    /// </summary>
    protected object GetMainFldValue<T>(string fldName)
    {
        return m_oMainTable.GetFldValue<T>(fldName, 0, false);
    }

    /// <summary>
    /// 不仅仅是设置主表的值, 还会自动设置关联表的 fk 值
    /// </summary>
    protected void SetMainFldValue(string fldName,object v)
    {
        // After setting the main field, copies the value into the matching fk of every loaded row
        // of each registered sub-table whose relation uses this field as a key. For example,
        // setting FlowId to 7 with relation flowid→tmp_flowid and three sub rows writes 7 into
        // tmp_flowid of rows 0 to 2. Rows added later are not updated.
        m_oMainTable.SetFldValue(fldName, v);
        BOTable oneSubTable;
        int i, j;
        foreach (_Rela rela in m_lRelations)
        {
            if (m_hSubTables.ContainsKey(rela.SubTableName))
            {
                for (i = 0; i < rela.Pks.Count; i++)
                {
                    // Both names are lowercased before comparing, so the case of fldName does not
                    // matter.
                    if (rela.Pks[i].ToLower() == fldName.ToLower())
                    {
                        oneSubTable = m_hSubTables[rela.SubTableName];
                        for (j = 0; j < oneSubTable.RecordNum; j++)
                        {
                            oneSubTable.SetFldValue(rela.Fks[i], v, j);
                        }
                    }
                }
            }
        }
    }

    protected void SetSubFldValue(string tname, string fldName, object v, int index = 0)
    {
        // Direct indexer: an unregistered tname throws KeyNotFoundException.
        m_hSubTables[tname].SetFldValue(fldName, v, index);
    }

    #endregion
    #region get data methods
    /// <summary>
    /// GetOne: 还原主表和相关表的数据
    /// </summary>
    /// <param name="simpleMain">只取出键字段(简略信息)</param>
    /// <param name="subTableNames">要取出的相关表列表，逗号间割，为空则用 AddSubTable 设的属性值</param>
    /// <returns></returns>
    /// <remarks></remarks>
    protected bool GetOne(bool simpleMain = false, string subTableNames = "", string mainFlds = "", bool filterInMainOnly = true, bool onlyGetMainTable = false)
    {
        // 00. 数据变量初始化
        ClearValues();
        IESRecordset rs = null;
        try
        {
            bool ret = false;
            // Without explicit names, the GetIt defaults apply unless onlyGetMainTable is set.
            // Explicit names are fetched even when onlyGetMainTable is set.
            if (!onlyGetMainTable && subTableNames == "")
            {
                subTableNames = SubTablesToGet_();
            }
            // The main table is read with getFirstRec true, so only the first record of the result
            // is kept even when the filter matches more.
            ret = _GetMainTable(true, filterInMainOnly, simpleMain, false, "", mainFlds);
            if (!ret)
            {
                return false;
            }
            // 主表查不到数据
            if (m_oMainTable.RecordNum == 0)
            {
                // No main row: the call succeeds and no sub-table is fetched.
                return true;
            }
            // 不需要获取相关表
            if (string.IsNullOrEmpty(subTableNames)) // simple
            {
                return true;
            }
            string[] subTablesArray = subTableNames.Split(',');
            // Batching needs more than one sub-table and a DBMS other than Access. In batch mode,
            // each _GetSubTable call only queues its query, because m_oDba.inQryBatch is set, and
            // the results are read after ExecQueryBatch.
            bool useBatch = subTablesArray.Length > 1 && m_oDba.DBMSType != DBMSTypes.Access;
            // 开启批处理
            if (useBatch)
            {
                m_oDba.BeginQueryBatch();
            }
            // With a filter on the main table, sub-tables follow the filter join. Without one, sub
            // rows are fetched by the keys of main record 0.
            bool sthIsFiltered = MainTable.HasFilter_();
            // 循环子表
            foreach (string subTableName in subTablesArray)
            {
                if (sthIsFiltered)
                {
                    ret = GetSubTableByFilter(subTableName, false, false);
                }
                else
                {
                    ret = GetSubTableByPk(subTableName, 0, false, false);
                }
                if (!ret)
                {
                    return false;
                }
            }
            // 执行批处理，循环结果集
            if (useBatch)
            {
                if (!m_oDba.ExecQueryBatch())
                {
                    throw new ESDBException(m_oDba.errDescription);
                }
                if (m_oDba.rsListLengh > 0)
                {
                    // Result sets come back in queue order, so result j belongs to
                    // subTablesArray[j]. A failed read returns with that table's error before
                    // ClearRsList runs.
                    for (int j = 0; j < m_oDba.rsListLengh; j++)
                    {
                        rs = m_oDba.get_rsListItem(j);
                        BOTable table = SubTable(subTablesArray[j]);
                        if (!table.GetListFromRs(rs))
                        {
                            SetErr(table.ErrInfo);
                            return false;
                        }
                    }
                    m_oDba.ClearRsList();
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            // using on rs disposes the last recordset that was taken, and does nothing when rs is
            // null.
            using (rs)
            {
            }
        }
    }

    /// <summary>
    /// 从DB或用户提供的主表结果集获得主表数据
    /// </summary>
    /// <param name="getFirstRec">仅取出 rs 的第一条记录</param>
    /// <param name="filterInMainOnly">仅主表有filter</param>
    /// <returns></returns>
    internal bool _GetMainTable(bool getFirstRec = false, bool filterInMainOnly = true, bool getPkOnly = false, bool append = false, string orderBy = "", string getFlds = "", bool hasDistinct = false)
    {
        // Field list: an explicit getFlds wins; otherwise the pk fields when getPkOnly is set;
        // otherwise "", meaning all fields.
        string flds = getFlds;
        if (getFlds == "")
        {
            if (getPkOnly)
            { flds = m_oMainTable.PkFlds; }
        }

        bool ret = true;
        if (filterInMainOnly) // 仅主表有filter 为　true ,根据主表主键查相关表将交给用户处理
        {
            // With filters on the main table only, BOTable runs its own query, returning either
            // the first record or the full list.
            if (getFirstRec)  // 仅取出 rs 的第一条记录
                ret = m_oMainTable.GetOne(flds);
            else
                ret = m_oMainTable.GetList(false, flds, orderBy, append, 0, false);
            if (!ret)
            {
                SetErr(m_oMainTable.ErrInfo);
            }
            return ret;
        }
        else
        {
            IESRecordset rs = null;
            try
            {
                // where part
                cESParams arrW = new cESParams();
                string where = "";
                string fromPart = _FromPart(m_oMainTable, true);
                bool fromMultiTable = false;

                // _GetMainPrepare merges each filtered sub-table into the from list, together with
                // its pk = fk path, and sets fromMultiTable. In that case main fields must carry
                // the view name as a prefix.
                _GetMainPrepare(ref fromPart, ref where, ref arrW, ref fromMultiTable);

                if (fromMultiTable)
                {
                    flds = MainTable.FldNames(EnumFldPrefix.viewName, false, false, false, false, flds, false, false, false, true, false, true);
                    if (!string.IsNullOrEmpty(orderBy)) // sqlServer sql must add table prefix - "ls.flowid" instead of "flowid"
                    {
                        orderBy = MainTable.ViewName + "." + orderBy.Replace(",", "," + MainTable.ViewName + ".");
                    }
                }
                else
                {
                    if (String.IsNullOrEmpty(flds)) // all flds
                    {
                        flds = "*";
                    }
                }
                string sql = SqlHelper.MakeSql(flds, fromPart, where, orderBy, false, hasDistinct);
                rs = m_oDba.ExecQuery(sql, arrW);

                // In query-batch mode the result is not read here; it is collected after
                // ExecQueryBatch.
                if (!m_oDba.inQryBatch)
                {
                    ret = m_oMainTable.GetListFromRs(rs, append, getFirstRec ? 1 : 0);
                    if (!ret)
                    {
                        SetErr(MainTable.ErrInfo);
                    }
                    rs.Close();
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
                using (rs)
                {
                }
            }
        }

    }

    /// <summary>
    /// Builds the join that selects main rows by all filters. The main filter and every sub-table
    /// filter are joined with and; each filtered sub-table is merged into the from list along with
    /// its path to the main table, and the pk = fk terms for that path are appended. The ref
    /// arguments are overwritten, not extended.
    /// </summary>
    private void _GetMainPrepare(
        ref string fromPart, ref string where, ref cESParams arrW, ref bool fromMultiTable)
    {
        arrW = new cESParams();
        where = "";
        fromPart = _FromPart(m_oMainTable, true, true);
        fromMultiTable = false;

        where = m_oMainTable.GetWherePartByFilter(ref arrW, EnumFldPrefix.viewName);

        string subWhere = "";
        //相关表
        foreach (BOTable t in m_hSubTables.Values)
        {
            subWhere = t.GetWherePartByFilter(ref arrW, EnumFldPrefix.viewName);
            if (subWhere != "")
            {
                if (where == "") { where = subWhere; }
                else { where += " and " + subWhere; }

                Pubfunc.f_mergeSet(_FromPartOfMainAndSub(t, true, true), ref fromPart, ',');
                fromMultiTable = true;
                where = _sqlWherePkEqFk(t.TableName, where, true);
            }
        }
    }

    /// <summary>
    /// 由主键从DB取出对应的主表的记录集 OR 从DB取 主表 按条件查询 符合条件的记录集
    /// </summary>
    /// <param name="filterInMainOnly">仅主表有filter</param> 
    /// <param name="getFirstRec">仅取出结果集的第一条记录</param>
    /// <returns></returns>
    /// <remarks></remarks>
    protected IESRecordset GetMainRs(bool filterInMainOnly = true, bool getPkOnly = false, string orderBy = "", string getFlds = "", bool getFirstRec = false, bool asAlias = true, bool distinct = false)
    {
        // Returns an open recordset instead of filling MainTable, so the caller reads and closes
        // it. A null result means the error has been stored through SetErr.
        string flds = getFlds;
        if (getFlds == "")
        {
            if (getPkOnly)
            { flds = m_oMainTable.PkFlds; }
        }

        if (filterInMainOnly) // 仅主表有filter 为　true ,根据主表主键查相关表将交给用户处理
        {
            // With filters on the main table only, this delegates to BOTable.GetRs, and a null
            // result copies the table's error.
            IESRecordset rs = MainTable.GetRs(distinct: distinct, flds: flds, orderBy: orderBy, getFirstRec: getFirstRec ? 1 : 0, asAlias: asAlias);
            if (rs == null)
            {
                SetErr(m_oMainTable.ErrInfo);
            }
            return rs;
        }

        try
        {
            // where part
            cESParams arrW = new cESParams();
            string where = "";
            string fromPart = _FromPart(m_oMainTable, true, true);
            bool fromMultiTable = false;

            // 主表的 where
            where = m_oMainTable.GetWherePartByFilter(ref arrW, EnumFldPrefix.viewName);

            // 相关表 if has filter
            string subWhere = "";
            foreach (BOTable t in m_hSubTables.Values)
            {
                subWhere = t.GetWherePartByFilter(ref arrW, EnumFldPrefix.viewName);
                if (subWhere != "")
                {
                    if (where == "") { where = subWhere; }
                    else { where += " and " + subWhere; }

                    Pubfunc.f_mergeSet(_FromPartOfMainAndSub(t, true, true), ref fromPart, ',');

                    fromMultiTable = true;
                    where = _sqlWherePkEqFk(t.TableName, where, true);
                }
            }

            // With joins, both the field list and the order list get view-name prefixes. Without
            // joins, an empty list becomes "*" and named fields still pass through FldNames.
            if (fromMultiTable)
            {
                flds = MainTable.FldNames(EnumFldPrefix.viewName, asAlias, false, false, false, flds, true, false, false, false, false, true);
                if (!string.IsNullOrEmpty(orderBy))
                {
                    orderBy = MainTable.FldNames(EnumFldPrefix.viewName, false, false, false, false, orderBy, false, false, false, false, false, true);
                }
            }
            else
            {
                if (String.IsNullOrEmpty(flds)) // all flds
                {
                    flds = "*";
                }
                else
                {
                    flds = MainTable.FldNames(EnumFldPrefix.viewName, asAlias, false, false, false, flds, true, false, false, false, false, true);
                }
            }
            string sql = SqlHelper.MakeSql(flds, fromPart, where, orderBy, false, distinct, getFirstRec ? 1 : 0, 0, m_oDba.DBMSType);
            IESRecordset rsWz = m_oDba.ExecQuery(sql, arrW);
            return rsWz;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }


    /// <summary>
    /// 从DB取主表及相关表的数据
    /// </summary>
    /// <param name="selectMainOnly">只返回主表的记录集</param>
    /// <param name="subTableNames">要取出的相关表列表，逗号间割，为空则用 AddSubTable 设的属性值</param>
    /// <param name="hasDistinct">sql distinct keyword part</param>
    /// <returns></returns>
    /// <remarks></remarks>
    protected Boolean GetList(bool filterInMainOnly = true, bool append = false, string orderBy = "", bool selectMainOnly = false, string mainFlds = "", string subTableNames = "", bool hasDistinct = false, bool subHasDistinct = false)
    {
        // 00. 数据变量初始化
        IESRecordset rs = null;
        try
        {
            // Unlike GetOne, nothing is cleared first; append is passed to every table read.
            bool ret = false;
            // 需要获取相关表
            string sTName = "";
            // selectMainOnly skips sub-tables entirely. Otherwise, explicit names win over the
            // GetIt defaults.
            if (!selectMainOnly)
            {
                if (!String.IsNullOrEmpty(subTableNames))
                {
                    sTName = subTableNames;
                }
                else
                {
                    sTName = SubTablesToGet_();
                }
            }
            // All matching main rows are fetched (getFirstRec false), with the given order and
            // distinct flag.
            ret = _GetMainTable(false, filterInMainOnly, false, append, orderBy, mainFlds, hasDistinct);
            if (!ret)
            {
                return false;
            }
            
            // 主表查不到数据
            if (MainTable.RecordNum == 0)
            {
                return true;
            }
            if (string.IsNullOrEmpty(sTName)) // simple
            {
                return true;
            }
            string[] aTName = sTName.Split(',');
            bool useBatch = aTName.Length > 1 && m_oDba.DBMSType != DBMSTypes.Access;
            // 开启批处理
            if (useBatch)
            {
                m_oDba.BeginQueryBatch();
            }
            bool sthIsFiltered = MainTable.HasFilter_();
            // 循环子表
            int i;
            for (i = 0; i < aTName.Length; i++)
            {
                if(sthIsFiltered)
                { 
                    ret = GetSubTableByFilter(aTName[i], append, subHasDistinct);
                }
                else{
                    // Index -1 keeps only the join conditions, so the children of all selected
                    // main records are fetched in one query per sub-table.
                    ret = GetSubTableByPk(aTName[i], -1, append, subHasDistinct);
                }
                if (!ret)
                {
                    return false;
                }
            }
            // 执行批处理，循环结果集
            if (useBatch)
            {
                // As in GetOne, a failing batch throws and the catch block records the error.
                if (!m_oDba.ExecQueryBatch())
                {
                    throw new ESDBException(m_oDba.errDescription);
                }
                if (m_oDba.rsListLengh > 0)
                {
                    // As in GetOne, result i belongs to aTName[i] because results return in queue
                    // order.
                    for (i = 0; i < m_oDba.rsListLengh; i++)
                    {
                        rs = m_oDba.get_rsListItem(i);
                        BOTable table = SubTable(aTName[i]);
                        if (!table.GetListFromRs(rs, append))
                        {
                            SetErr(table.ErrInfo);
                            return false;
                        }
                    }
                    m_oDba.ClearRsList();
                }
            }
            // ret holds the result of the last sub-table call, which is true at this point.
            return ret;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            using (rs)
            {
            }
        }

    }

    /// <summary>
    /// 从主表定位到相关表的记录
    /// </summary>
    /// <param name="subTableName"></param>
    /// <param name="indexInMain"></param>
    /// <returns>相关表中匹配记录的索引，以逗号分割</returns>
    protected string LocateInSubTable(string subTableName, int indexInMain = 0)
    {
        // An empty main table, an index past the last main row, or a sub-table without a relation
        // in m_hFk returns "" instead of raising an error.
        if (MainTable.RecordNum == 0)
            return "";
        if (indexInMain > MainTable.RecordNum - 1)
            return "";
        if (!m_hFk.ContainsKey(subTableName))
            return "";

        Boolean found = true;
        string ret = "";

        BOTable stab = SubTable(subTableName);
        _Rela rela = m_hFk[subTableName];
        // Compares the field text of every key pair. For example, main key text "12" against sub
        // fk texts "12", "13", "12" gives "0,2". Only the first relation registered for the
        // sub-table is used.
        for (int i = 0; i < stab.RecordNum; i++)
        {
            found = true;
            for (int j = 0; j < rela.Pks.Count; j++)
            {
                if (MainTable.GetFldText(rela.Pks[j], indexInMain) != stab.GetFldText(rela.Fks[j], i))
                {
                    found = false;
                    break;
                }
            }
            if (found)
            {
                if (ret != "") ret += ",";
                ret += i;
            }
        }
        return ret;
    }

    #endregion get data methods
    #region restrictdelete auxiliary functions

    // 判断是否符合删除条件
    private Boolean _RestrictDelete()
    {
        // Counts the rows of each restrict sub-table and stops at the first non-zero count. It
        // reports the sub-table's display name when the sub-table is registered and its raw name
        // otherwise, and returns true when the delete must be refused.
        IESRecordset rs = null;
        try
        {
            Boolean bDelete = false;
            string tableName = "";
            cESParams arrW = new cESParams();
            foreach (_Rela rela in m_lRelations)
            {
                if (rela.DelAction == Enum_DelAction.restrict)
                {
                    arrW.Clear();

                    arrW = _GetWhereParamsOfSubTable(rela);

                    // Count query on the sub-table in the relation's database, with parameters
                    // from _GetWhereParamsOfSubTable.
                    rs = m_oDba.SelectTable(rela.SubTableName, "count(*)", arrW, null, rela.Db);
                    if (rs.get_fieldsInt(0, 0) > 0)
                    {
                        bDelete = true;
                        tableName = rela.SubTableName;
                        if (!m_hSubTables.ContainsKey(rela.SubTableName)) break;
                        tableName = m_hSubTables[rela.SubTableName].TableNameDisp;
                        break;
                    }

                }
            }
            if (bDelete)
                SetErr((int)ErrCode.restrict_delete, CESEnum_ErrType.UserError, tableName);
            return bDelete;
        }
        finally
        {
            using (rs)
            {
            }
        }
    }

    /// <summary>
    /// Checks the restrict relations against the main filter, with table-name prefixes.
    /// Descriptions of the blocking rows are written to restrictDesc, joined by splitChar.
    /// </summary>
    protected string RestrictDeleteKeys(ref string restrictDesc, string descFlds = "", string splitChar = ",")
    {
        cESParams arrW = new cESParams();
        string whereMain = MainTable.GetWherePartByFilter(ref arrW, EnumFldPrefix.tableName);
        string restrictKeys = "";

        _RestrictDelete(whereMain, arrW, ref restrictKeys, ref restrictDesc, descFlds, splitChar: splitChar);
        return restrictKeys;
    }


    /// <summary>
    /// Delete uses this overload. The collected texts go into locals that are dropped, so only the
    /// found flag and the error already set by the check remain.
    /// </summary>
    private Boolean _RestrictDelete(string whereMain, cESParams wherePara)
    {
        string sss = "";
        string ddd = "";
        bool found = _RestrictDelete(whereMain, wherePara, ref ddd, ref sss, MainTable.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, true, false, false, false, true), ",");
        return found;
    }

    /// <summary>
    /// Builds a from list that starts with the main table, adds the relation's sub-table, then each
    /// father up the chain. For example, C under B under the main table gives the main part, C's
    /// part and B's part. Registered tables use their own _FromPart; others appear by name or as a
    /// db-qualified name with an alias.
    /// </summary>
    private string _FromPartOfMainAndSub(_Rela rela, bool fromView = true)
    {
        string fromPart = m_oMainTable._FromPart(fromView, true);

        string fatherTable = "";
        var currect = rela;
        bool b = true;
        BOTable t = null;
        string part = "";

        while (b)
        {
            if (m_hSubTables.ContainsKey(currect.SubTableName))
            {
                t = SubTable(currect.SubTableName);
                part = t._FromPart(fromView, true);
            }
            else
            {
                part = string.IsNullOrEmpty(rela.Db) ? currect.SubTableName : currect.TableSpec(st.dbmsType) + " as " + currect.SubTableName;
            }
            Pubfunc.f_appItemToList(part, ref fromPart);
            fatherTable = currect.FatherTableName;
            if (!string.IsNullOrEmpty(fatherTable))
            {
                // The walk continues only while the father has a relation of its own, so a father
                // without one ends the list.
                b = _GetFkOfSubTable(fatherTable, ref currect);
            }
            else
            {
                b = false;
            }
        }
        return fromPart;
    }

    private string _FromPartOfMainAndSub(string subtableName, bool fromView = false, bool withAs = true)
    {
        if (!m_hSubTables.ContainsKey(subtableName)) return "";
        var stab = SubTable(subtableName);
        return _FromPartOfMainAndSub(stab, fromView, withAs);
    }
    /// <summary>
    /// Same walk as above, but by table object, looking each table's relation up by name. It stops
    /// when no relation is found, or when the father is empty or is not a registered sub-table.
    /// </summary>
    private string _FromPartOfMainAndSub(BOTable t, bool fromView = false, bool withAs = true)
    {
        string fromPart = m_oMainTable._FromPart(fromView, withAs);
        _Rela rela = null;
        var currect = t;
        string fatherTableName = "";
        bool found = false;
        while (currect != null)
        {
            Pubfunc.f_appItemToList(currect._FromPart(fromView, withAs), ref fromPart);

            found = _GetFkOfSubTable(currect.TableName, ref rela);
            currect = null;
            if (found)
            {
                fatherTableName = rela.FatherTableName;
                if (!string.IsNullOrEmpty(fatherTableName) && m_hSubTables.ContainsKey(fatherTableName))
                { currect = SubTable(fatherTableName); }
            }
        }

        return fromPart;
    }

    private string _FromPart(BOTable t, bool fromView = false, bool withAs = true)
    {
        return t._FromPart(fromView, withAs);
    }

    /// <summary>
    /// 检查相关表中是否有 restrict 约束的记录
    /// </summary>
    /// <param name="restrictKeys"></param>
    /// <param name="descFlds">要列出的相关表中的描述字段名</param>
    /// <param name="restrictDesc">删除碰到restrict的相关表中的描述字段的字段值，要传给应用报错</param>
    /// <returns></returns>
    private Boolean _RestrictDelete(string whereMain, cESParams wherePara, ref string restrictKeys, ref string restrictDesc, string descFlds = "", string splitChar = ",")
    {
        // For each restrict relation in list order, selects description fields of the sub rows
        // linked to the main rows matched by whereMain. The first relation that has rows stops the
        // loop, sets the error and makes the method return true; restrictDesc gets one abstract
        // per row.
        IESRecordset rs = null;
        try
        {
            string sql = "";
            string where = "";
            bool bDelete = false;
            string tableName = "";
            string desc = "";
            string dftDescFlds = "";
            string allFldsOfTable = "";
            BOTable t = null;
            string[] flds = null;
            int pos = 0;
            foreach (_Rela r in m_lRelations)
            {
                if (r.DelAction == Enum_DelAction.restrict)
                {
                    if (m_hSubTables.ContainsKey(r.SubTableName))
                    {
                        t = SubTable(r.SubTableName);
                        // Registered sub-tables first try one FldNames selection and fall back to
                        // a second if it returns nothing. Unregistered ones list their fk fields
                        // as "sub.fk as fk".
                        dftDescFlds = t.FldNames(EnumFldPrefix.tableName, false, false, true, false, "", true, true, false, false, false, true);
                        if(string.IsNullOrEmpty(dftDescFlds)) 
                            dftDescFlds = t.FldNames(EnumFldPrefix.tableName, false, false, true, false, "", true, false, false, false, false, true);
                    }
                    else
                    {
                        dftDescFlds = "";
                        foreach (string fk in r.Fks)
                        {
                            Pubfunc.f_appItemToList(r.SubTableName + "." + fk + " as " + fk, ref dftDescFlds);
                        }
                    }

                    // When the sub-table is not registered, its fk fields are listed instead.
                    flds = dftDescFlds.Split(',');
                    allFldsOfTable = "";
                    // Strips " as " aliases to get the column names the recordset carries. For
                    // example, "T.code as code,T.name" gives "code,T.name".
                    for (int i = 0; i < flds.Length; i++)
                    {
                        pos = flds[i].IndexOf(" as ");
                        Pubfunc.f_appItemToList(pos >= 0 ? flds[i].Substring(pos + 4) : flds[i], ref allFldsOfTable);
                    }
                    where = whereMain;
                    // Adds the pk = fk terms from this relation up to the main table.
                    _sqlWherePkEqFK(r, ref where);
                    sql = "select " + dftDescFlds + " from " + _FromPartOfMainAndSub(r, false);
                    if (where != "") sql += " where " + where;
                    rs = m_oDba.ExecQuery(sql, wherePara);
                    if (rs.rowCount > 0)
                    {
                        bDelete = true;
                        tableName = r.SubTableName;
                        if (m_hSubTables.ContainsKey(r.SubTableName))
                            tableName = m_hSubTables[r.SubTableName].TableNameDisp;

                        while (!rs.eof)
                        {
                            if (restrictDesc != "")
                                restrictDesc += splitChar;
                            desc = DBHelper.RecAbstract(rs, allFldsOfTable, m_oDba.DBMSType, false, ",");
                            restrictDesc += desc;
                            rs.MoveNext();
                        }
                        // A relation without its own error code reports restrict_delete with the
                        // table name. One with a code reports that code with the collected
                        // descriptions.
                        if(r.RestrictErrCode == 0)
                        {
                            SetErr((int)ErrCode.restrict_delete, CESEnum_ErrType.UserError, tableName);
                            break;
                        }
                        else
                        {
                            SetErr(r.RestrictErrCode, CESEnum_ErrType.Customed, restrictDesc);
                            break;
                        }
                    }
                }
            }

            return bDelete;

        }
        finally
        {
            using (rs)
            {
            }
        }
    }


    #endregion
    #region operations of table Values and handle the relationship between tables

    /// <summary>
    /// 主表 together 相关表的数据的 删除 (byFilter(true) or ByKey(False))
    /// </summary>
    /// <param name="byFilter">是否按设置的filter,false: 按主表主键数据</param>
    /// <param name="commit">因为处理相关表可能会开始一个transaction</param>
    /// <returns></returns>
    /// <remarks></remarks>
    protected Boolean Delete(Boolean byFilter = false, bool commit = true, bool checkRestrict = true)
    {
        // Order of steps: restrict check, optional transaction, cascade, setnull or setdefault on
        // dependent rows, clearing of outside links, then the main delete. There is no catch, so
        // exceptions from the SQL steps propagate once EndTrans has run.
        Boolean transactStart = false;
        try
        {
            cESParams arrW = new cESParams();
            string where = "";
            if (byFilter)
            {
                where = m_oMainTable.GetWherePartByFilter(ref arrW, EnumFldPrefix.tableName);
                if (string.IsNullOrEmpty(where))
                {
                    where = "1=2"; // protect no delete all confusion
                }
                // Loads the main key values under the filter so that _DelActualRela has per-row
                // values to clear.
                if (m_lActualRelations.Count > 0)
                {
                    m_oMainTable.GetList(false, m_oMainTable.PkFlds);
                }
            }
            else
            {
                where = m_oMainTable.GetWherePartByPk(ref arrW, EnumFldPrefix.tableName, false, -1, false, false);
            }
            string _where = where;
            string sql = "";
            // 1. 检查 restrict 约束的相关表
            if (checkRestrict && _RestrictDelete(where, arrW))
            {
                // A refusal happens before BeginTrans, so nothing is open to roll back, and
                // _RestrictDelete has already set the error.
                return false;
            }

            string tName = "";
            string allKeyFlds = "";
            string fPart = "";
            BOTable t = null;
            string subTableSpec = "";
            if (commit)
            {
                BeginTrans(ref transactStart);
            }
            BOTable subt = null;
            // 2. 与本集合中的相关表操作: 联动删除 or 置空 or 置缺省值
            foreach (_Rela rela in m_lRelations)
            {
                // Relations are visited in list order, where deeper sub-tables come before their
                // fathers. A grandchild is therefore deleted while the child rows its join passes
                // through still exist.
                if (rela.DelAction != Enum_DelAction.none)
                {
                    tName = rela.SubTableName;
                    _where = where;
                    _sqlWherePkEqFK(rela, ref _where);

                    fPart = _FromPartOfMainAndSub(rela, false);
                    switch (rela.DelAction)
                    {
                        case Enum_DelAction.cascade:
                            // SQL Server form: "delete T from <joins>". Other DBMS types get the
                            // exists rewrite below.
                            sql = "delete " + tName + " from " + fPart;
                            if (_where != "") { sql += " where " + _where; }

                            // InsertData2_d_ receives the same database, table, from list and
                            // where clause just before the rows are deleted.
                            DBHelper.InsertData2_d_(m_oDba, st, rela.Db, tName, fPart, _where, arrW);

                            if (m_oDba.DBMSType != DBMSTypes.SqlServer)
                            {
                                if (m_hSubTables.ContainsKey(rela.SubTableName))
                                {
                                    t = SubTable(rela.SubTableName);
                                    subTableSpec = t._FromPart(false, true);
                                }
                                else
                                {
                                    subTableSpec = string.IsNullOrEmpty(rela.Db) ? rela.SubTableName : rela.TableSpec(st.dbmsType) + " as " + rela.SubTableName;
                                }
                                Pubfunc.f_removeItemFromList(subTableSpec, ref fPart, ",");
                                // The sub-table is removed from the from list, and the statement
                                // becomes "delete from T where exists (select * from <rest> where
                                // <conditions>)", with "1=1" when there are no conditions.
                                sql = string.Format("delete from {0} where exists (select * from {1} where {2})", subTableSpec, fPart, _where != "" ? _where : "1=1");
                            }
                            m_oDba.ExecSql(ref sql, arrW);
                            break;
                        case Enum_DelAction.setnull:
                        case Enum_DelAction.setdefault:
                            // SQLite drops the bracketed sub-table name from the from list before
                            // the update.
                            if (m_oDba.DBMSType == DBMSTypes.Sqlite)
                            { 
                                Pubfunc.f_removeItemFromList(SqlHelper.AddSquareBrackets(tName, m_oDba.DBMSType), ref fPart, ","); 
                            }
                            // SubTable throws for an unregistered name, so setnull and setdefault
                            // need the sub-table to be registered.
                            subt = SubTable(tName);

                            sql = "update " + tName + " set ";
                            for (int j = 0; j < rela.Fks.Count; j++)
                            {
                                if (rela.DelAction == Enum_DelAction.setnull)
                                {
                                    allKeyFlds = "null";
                                }
                                else
                                {
                                    // setdefault writes each sub field's default value as SQL
                                    // text. For example, Fks a and b give "set
                                    // a=<default>,b=<default>".
                                    allKeyFlds = subt.Flds[rela.Fks[j]].DftValue(true).ToString();
                                }

                                if (j > 0) sql += ",";
                                sql += rela.Fks[j] + "=" + allKeyFlds;
                            }
                            sql += " from " + fPart;
                            sql += " where " + _where;

                            m_oDba.ExecSql(ref sql, arrW);
                            // RefreshUpdTime runs over the same rows after the update.
                            DBHelper.RefreshUpdTime(m_oDba, tName, fPart, _where, arrW);
                            break;
                        default:
                            break;
                    }
                }
            }

            // 3. 外部表的关联字段置空
            if (m_lActualRelations.Count > 0)
            { 
                foreach (_Rela rela in m_lActualRelations)
                {
                    _DelActualRela(rela);
                }
            }

            // 4. 删本集合中的主表记录
            bool ret = true;
            // The main rows are deleted last, after every dependent table has been handled.
            ret = m_oMainTable.Delete(byFilter);
            if (!ret)
            {
                m_err = m_oMainTable.ErrInfo;
                return false;
            }

            if (commit)
            {
                ret = CommitTrans(ref transactStart);
            }
            return ret;
        }
        finally
        {
            EndTrans(transactStart);
        }
    }

    /// <summary>
    /// 将外键制空
    /// </summary>
    /// <remarks>暂时支持外部实体为单键的物理实体</remarks>
    private void _DelActualRela(_Rela rela)
    {
        // Handles single-field links only; a multi-field relation is skipped without an error.
        if (rela.Pks.Count > 1)
            return;

        cESParams arrW = new cESParams();

        // 外键只能是一个字段
        BOFld fld = MainTable.Flds[rela.Pks[0]];
        var prevLa = rela.Fks[0];

        var fldPVal = "";
        var sql = "";
        var tables = "";
        var where = "";
        // 主实体(MainTable)的记录可能会关联外部表的多条记录
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            // Single quotes are doubled because the value is pasted into the SQL text. Empty key
            // values are skipped.
            fldPVal = fld.Value(i, false).ToString().Replace("'", "''");
            if (fldPVal == "")
                continue;

            // 循环主实体的每条记录，并将外键制空
            sql = string.Format("update {0} set {1}='' where {2}='{3}'", rela.TableSpec(st.dbmsType),
               prevLa, prevLa, fldPVal);
            // Blanks the outside rows whose field equals the key exactly.
            m_oDba.ExecSql(ref sql, arrW);
            DBHelper.RefreshUpdTime(m_oDba, rela.TableSpec(st.dbmsType), "", string.Format("{0}='{1}'", prevLa, fldPVal), arrW);

            // 从逗号分割的外键列表中去掉该值, 3,4,5 to 3,5
            if (m_oDba.DBMSType == DBMSTypes.SqlServer)
            {
                // Removes the key from comma lists by wrapping the column in commas. "3,4,5"
                // becomes ",3,4,5,"; replacing ",4," with "," gives ",3,5,"; substring from
                // position 2 with length minus 2 leaves "3,5". Rows equal to the key were blanked
                // above and are excluded.
                tables = string.Format("replace(','+{0}+',', ',{1},',',')", prevLa, fldPVal);
                sql = string.Format("update {0} set {1}=substring({2},2,len({3})-2) where ','+{4}+',' like '%,{5},%' and {6}<>'{7}'", rela.TableSpec(st.dbmsType),
                   prevLa, tables, tables, prevLa, fldPVal, prevLa, fldPVal);
            }
            else if (m_oDba.DBMSType == DBMSTypes.MySql)
            {
                // MySQL form: || concatenation with len().
                tables = string.Format("replace(','||{0}||',', ',{1},',',')", prevLa, fldPVal);
                sql = string.Format("update {0} set {1}=substring({2},2,len({3})-2) where ','||{4}||',' like '%,{5},%' and {6}<>'{7}'", rela.TableSpec(st.dbmsType),
                   prevLa, tables, tables, prevLa, fldPVal, prevLa, fldPVal);
            }
            else if (m_oDba.DBMSType == DBMSTypes.PostgreSql || m_oDba.DBMSType == DBMSTypes.Sqlite)
            {
                // PostgreSQL and SQLite use || concatenation and length().
                tables = string.Format("replace(','||{0}||',', ',{1},',',')", prevLa, fldPVal);
                sql = string.Format("update {0} set {1}=substring({2},2,length({3})-2) where ','||{4}||',' like '%,{5},%' and {6}<>'{7}'", rela.TableSpec(st.dbmsType),
                   prevLa, tables, tables, prevLa, fldPVal, prevLa, fldPVal);
            }
            else
                throw new Exception("_DelActualRela Not Supported");

            m_oDba.ExecSql(ref sql, arrW);

            // 刷新相关表的 updTime 
            if (m_oDba.DBMSType == DBMSTypes.SqlServer)
            {
                where = string.Format("','+{0}+',' like '%,{1},%' and {2}<>'{3}'", prevLa, fldPVal, prevLa, fldPVal);
            }
            else
            {
                where = string.Format("','||{0}||',' like '%,{1},%' and {2}<>'{3}'", prevLa, fldPVal, prevLa, fldPVal);
            }

            // Refreshes the update time of rows that still held the key inside a list.
            DBHelper.RefreshUpdTime(m_oDba, rela.TableSpec(st.dbmsType), "", where, arrW);
        }
    }

    /// <summary>
    /// Writes the main rows first, then each sub-table whose save action is add or add_upd or that
    /// is named in subtables. The first failing sub-table stops the loop with its error. Rows are
    /// marked saved only when every write succeeds and, if commit is set, the commit succeeds too.
    /// </summary>
    protected Boolean Add(bool commit = true, string subtables = "", bool checkUnique = true)
    {
      bool transactStart = false;
      try
      {
        if (commit)
        {
          BeginTrans(ref transactStart);
        }
        bool ret = false;
        // 主表数据的增加
        ret = m_oMainTable.Add2DB(-1, "", checkUnique);
        if (!ret)
        {
          m_err = m_oMainTable.ErrInfo;
          return false;
        }
        SetBOTable(m_oMainTable);

        List<string> subTablesToSave = new List<string>();
        if (subtables != "")
        {
            // subtables is split on commas without trimming, and List.Contains then matches table
            // names case-sensitively.
            subTablesToSave = new List<string>(subtables.Split(','));
        }

        // 相关表数据的增加
        foreach (BOTable t in m_hSubTables.Values)
        {
          if (m_hSubTableProp[t.TableName].SaveAction == Enum_SaveAction.add 
              || m_hSubTableProp[t.TableName].SaveAction == Enum_SaveAction.add_upd
            || subTablesToSave.Contains(t.TableName))
          {
            ret = t.Add2DB(-1, "", checkUnique);
            if (!ret)
            {
              m_err = t.ErrInfo;
              break;
            }
            SetBOTable(t);  
          }
        }

        if (!ret)
        {
          return false;
        }

        // 数据库事物的提交
        if (commit)
        {
          ret = CommitTrans(ref transactStart);
        }

        // 内存中保存过的数据标志为已经保存过
        if (ret)
        {
            _MarkSaved();
        }
        return ret;
      }
      finally
      {
        EndTrans(transactStart);
      }
    }

    /// <summary>
    /// BOSet的Update
    /// </summary>
    /// <param name="commit">
    /// 是否commit
    /// </param>
    /// <param name="subtables">
    /// 要强制更新的相关表，以逗号分割
    /// </param>
    /// <param name="ignoreDftAction">
    /// true: 只更新 subtables 中的相关表
    /// false: 按默认的 saveAction 操作, 同时更新 subtables 中的相关表
    /// </param>
    /// <param name="mainTabFlds">主表进行更新的字段</param>
    /// <returns></returns>
    /// <remarks></remarks>
    protected Boolean Update(bool commit = true, string subtables = "", bool ignoreDftAction = false, string mainTabFlds = "")
    {
        // Propagates key changes to unregistered related tables first, then rewrites the selected
        // sub-tables, and updates the main table last. Any failure returns false and leaves the
        // open transaction to EndTrans.
        bool isTransStarted = false;
        try
        {
            if (commit)
            {
                BeginTrans(ref isTransStarted);
            }

            bool ret = true;

            foreach (_Rela rela in m_lRelations)
            {
                // _UpdRela skips registered sub-tables, which UpdateSubTable rewrites below.
                _UpdRela(rela);
            }

            cESParams arrW = new cESParams();
            m_oMainTable.GetWherePartByPk(ref arrW, EnumFldPrefix.tableName, false, -1, false, true);

            List<string> subTablesToUpdate = new List<string>();
            if (subtables != "")
            {
                subTablesToUpdate = new List<string>(subtables.Split(','));
            }

            foreach (BOTable t in m_hSubTables.Values)
            {
                if (ignoreDftAction && (!subTablesToUpdate.Contains(t.TableName)))
                    continue;
                if (!ignoreDftAction
                    && m_hSubTableProp[t.TableName].SaveAction != Enum_SaveAction.update
                    && m_hSubTableProp[t.TableName].SaveAction != Enum_SaveAction.add_upd
                    && !subTablesToUpdate.Contains(t.TableName))
                    continue;
                // commit false keeps each sub-table update inside this method's transaction.
                ret = UpdateSubTable(t.TableName, false, "", null, "", t.Db);
                if (!ret)
                {
                    return false;
                }
                SetBOTable(t);
            }

            // mainTabFlds limits which main fields are written.
            ret = m_oMainTable.Update2DB(-1, "", mainTabFlds);
            if (!ret)
            {
                m_err = m_oMainTable.ErrInfo;
                return false;
            }

            SetBOTable(m_oMainTable);

            if (commit)
            {
                ret = CommitTrans(ref isTransStarted);
            }

            // 内存中保存过的数据标志为已经保存过
            if (ret)
            {
                _MarkSaved();
            }
            return ret;
        }
        finally
        {
            EndTrans(isTransStarted);
        }
    }

    // 附加操作子表,子表公共方法
    private cESParams _GetWhereParamsOfSubTable(_Rela rela, bool useOld = false)
    {
        // Parameters are keyed by fk names and take main field values, read with the old-value
        // flag when useOld is set. _RestrictDelete sends this set with its count query.
        cESParams ret = new cESParams();

        string pK = "";
        string fK = "";
        object v = null;
        BOFld fld = new BOFld();

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            for (int j = 0; j < rela.Pks.Count; j++)
            {
                pK = rela.Pks[j];
                fK = rela.Fks[j];
            }
            fld = MainTable.Flds[pK];
            v = fld.Value(i, useOld);
            DBHelper.SetColObject(ref ret, fK, v, fld.DataType, v == null);
        }
        return ret;
    }

    /// <summary>
    /// Finds the relation through m_hFk first, then the list. When there is none, it returns null,
    /// not an empty set.
    /// </summary>
    private cESParams _GetWhereParamsOfSubTable(string subTableName, bool useOld = false)
    {
        cESParams ret = new cESParams();
        _Rela rela = null;
        if (m_hFk.ContainsKey(subTableName))
            rela = m_hFk[subTableName];
        else
        {
            foreach (_Rela r in m_lRelations)
            {
                if (r.SubTableName == subTableName)
                {
                    rela = r;
                    break;
                }
            }
        }
        if (rela == null)
            return null;
        return _GetWhereParamsOfSubTable(rela, useOld);
    }

    private void _DelRela(_Rela rela)
    {
        // none and restrict return at once. For each main row, arrP pairs each fk with the key
        // read with the old-value flag. setnull passes arrW, with the fks set to null, to
        // UpdateTable; every other action deletes the sub rows matching arrP.
        if (rela.DelAction == Enum_DelAction.none || rela.DelAction == Enum_DelAction.restrict) return;
        cESParams arrW = new cESParams();
        cESParams arrP = new cESParams();

        object v = null;
        object oldVal = null;
        BOFld fld = new BOFld();
        bool setnull = rela.DelAction == Enum_DelAction.setnull;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            arrW.Clear();
            arrP.Clear();
            for (int j = 0; j < rela.Pks.Count; j++)
            {
                fld = MainTable.Flds[rela.Pks[j]];
                v = fld.Value(i, true); // i = record row, true =  useOldValues
                oldVal = fld.Value(i, false);
                DBHelper.SetColObject(ref arrP, rela.Fks[j], v, fld.DataType, false);
                if (setnull)
                {
                    DBHelper.SetCol(ref arrW, rela.Fks[j], "", fld.DataType, true);
                }
                else
                {
                    DBHelper.SetColObject(ref arrW, rela.Fks[j], oldVal, fld.DataType, false);
                }

            }
            if (setnull)
            {
                m_oDba.UpdateTable(rela.SubTableName, arrW, arrP);
            }
            else
            {
                m_oDba.DeleteTable(rela.SubTableName, arrP);
            }
        }
    }

    private void _UpdRela(_Rela rela)
    {
        // Registered sub-tables return at once, as do none and restrict. For each main row, arrP
        // holds fk = the key read with the old-value flag, and arrW holds the replacement: null
        // for setnull, the main field's default for setdefault, and otherwise the value read
        // without that flag, so a changed key moves into the related rows.
        if (m_hSubTables.ContainsKey(rela.SubTableName)) { return; }
        if (rela.UpdAction == Enum_DelAction.none || rela.UpdAction == Enum_DelAction.restrict) return;
        cESParams arrW = new cESParams();
        cESParams arrP = new cESParams();

        object v = null;
        object oldVal = null;
        BOFld fld = new BOFld();
        bool setnull = rela.UpdAction == Enum_DelAction.setnull;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            arrW.Clear();
            arrP.Clear();
            for (int j = 0; j < rela.Pks.Count; j++)
            {
                fld = MainTable.Flds[rela.Pks[j]];
                v = fld.Value(i, true); // i = record row, true =  useOldValues
                oldVal = fld.Value(i, false);
                if(rela.UpdAction == Enum_DelAction.setdefault)
                {
                    oldVal = fld.DftValue(false);
                }
                DBHelper.SetColObject(ref arrP, rela.Fks[j], v, fld.DataType, false);
                if (setnull)
                {
                    DBHelper.SetCol(ref arrW, rela.Fks[j], "", fld.DataType, true);
                }
                else
                {
                    DBHelper.SetColObject(ref arrW, rela.Fks[j], oldVal, fld.DataType, false);
                }

            }

            // 更新相关表的数据
            m_oDba.UpdateTable(rela.SubTableName, arrW, arrP);
        }
    }

    /// <summary>
    /// 更新相关表
    /// 一对一: 直接更新相关表
    /// 一对多: 删除主表对应的相关表记录后重新添加
    /// </summary>
    /// <param name="tname"></param>
    /// <param name="commit"></param>
    /// <param name="whereMain"></param>
    /// <param name="whereParam"></param>
    /// <param name="flds"></param>
    /// <returns>True操作成功;False操作失败</returns>
    /// <remarks></remarks>
    protected bool UpdateSubTable(string tname, bool commit = true, string whereMain = "", cESParams whereParam = null, string flds = "", string db="")
    {
        // One2One updates the rows in place. One2Many deletes every stored child row of the main
        // key and re-adds the in-memory rows: for example, stored a, b, c with a and d in memory
        // ends as a, d. Relation type None changes nothing before SetBOTable.
        bool transactStart = false;
        string subFrom = "";
        try
        {
            bool ret = true;
            BOTable t = m_hSubTables[tname];

            if (commit)
            {
                BeginTrans(ref transactStart);
            }

            Enum_RelaType relType = m_hSubTableProp[tname].RelaType;

            switch (relType)
            {
                // 如果和本表由一对一的关系则更新相关表
                case Enum_RelaType.One2One:
                    ret = t.Update2DB(-1, "", flds);

                    if (!ret)
                    {
                        m_err = t.ErrInfo;
                        return false;
                    }
                    break;
                // 如果本表是一对多的主表则删除相关表记录后重新添加
                case Enum_RelaType.One2Many:
                    // One2Many needs main rows to build the key where clause, so an empty main
                    // table is reported as a program error.
                    if (m_oMainTable.RecordNum == 0)
                    {
                        SetErr((int)ErrCode.pk_in_maintable_must_set, CESEnum_ErrType.ProgramErr);
                        return false;
                    }

                    cESParams arrW = whereParam;
                    string where = whereMain;
                    // Without a where clause from the caller, the main primary keys build it.
                    if (whereMain == "")
                    {
                        arrW = new cESParams();
                        where = m_oMainTable.GetWherePartByPk(ref arrW, EnumFldPrefix.tableName, false, -1, false, true);
                    }

                    string fkNameEqPkValue = "";
                    string sqlDelete = "";
                    fkNameEqPkValue = _sqlWherePkEqFk(tname, where, false);
                    string fromPart = _FromPartOfMainAndSub(t, false, true);
                    sqlDelete = "delete " + tname + " from " + fromPart;
                    DBHelper.InsertData2_d_(m_oDba, st, db, tname, fromPart, fkNameEqPkValue, arrW);
                    if (fkNameEqPkValue != "")
                    {
                        sqlDelete += " where " + fkNameEqPkValue;
                    }
                    // Same exists rewrite as in Delete for DBMS types other than SQL Server.
                    if (m_oDba.DBMSType != DBMSTypes.SqlServer)
                    {
                        subFrom = t._FromPart(false, true);
                        Pubfunc.f_removeItemFromList(subFrom, ref fromPart, ",");
                        sqlDelete = string.Format("delete from {0} where exists (select * from {1} where {2})", subFrom, fromPart, fkNameEqPkValue != "" ? fkNameEqPkValue : "1=1");
                    }
                    m_oDba.ExecSql(ref sqlDelete, arrW);

                    // Re-adding skips the uniqueness check because the old rows were just removed.
                    ret = t.Add2DB(-1, flds, false);
                    if (!ret)
                    {
                        m_err = t.ErrInfo;
                        return false;
                    }
                    break;
            }
            SetBOTable(t);

            if (commit)
            {
                ret = CommitTrans(ref transactStart);
            }
            return ret;
        }
        finally
        {
            EndTrans(transactStart);
        }

    }

    /// <summary>
    /// mainRecIndex -1 fetches the children of every main record matched by the filters; 0 or more
    /// limits the fetch to that main row.
    /// </summary>
    protected bool GetSubTableByPk(string tname, int mainRecIndex = 0, bool append = false, bool hasDistinct = false)
    {
        return _GetSubTable(tname, true, mainRecIndex, append, hasDistinct);
    }
    protected bool GetSubTableByFilter(string tname, bool append = false, bool hasDistinct = false)
    {
        return _GetSubTable(tname, false, 0, append, hasDistinct);
    }

    /// <summary>
    /// Removes every sub-table definition and setting but keeps the relations. Those relations then
    /// name unregistered tables, which the from and where builders handle by raw name.
    /// </summary>
    protected void ClearSubTables()
    {
        m_hSubTables.Clear();
        m_hSubTableProp.Clear();
    }

    /// <summary>
    /// 取出某一个相关表的数据
    /// </summary>
    /// <param name="tname"></param>
    /// <param name="byPk">表明是按主表的主键来取出相关表的数据</param>
    /// <param name="mainRecIndex">主表中记录的索引</param>
    /// <param name="append">相关表数据是否追加的取出来</param>
    /// <param name="hasDistinct">sql distinct keyword part</param>
    private Boolean _GetSubTable(string tname, bool byPk, int mainRecIndex = 0, bool append = false, bool hasDistinct = false)
    {
        IESRecordset rs = null;
        try
        {
            // Direct indexer: an unregistered tname throws, and the catch turns that into SetErr
            // and false.
            BOTable t = m_hSubTables[tname];
            cESParams arrW = new cESParams();
            string where = "";
            string fromPart = "";

            bool _u1 = false; // useless
            // Reuses the main-with-filters join, so sub rows are limited to main rows that pass
            // every filter.
            _GetMainPrepare(ref fromPart, ref where, ref arrW, ref _u1);

            where = _sqlWherePkEqFk(tname, where, true);

            // By pk, only the children of the given main record are fetched; index -1 keeps the
            // join conditions alone.
            if (byPk && mainRecIndex >= 0)
            {
                string pkWhere = m_oMainTable.GetWherePartByPk(ref arrW, EnumFldPrefix.viewName, false, mainRecIndex, false, false);
                if (!string.IsNullOrEmpty(pkWhere))
                {
                    Pubfunc.f_appItemToList(pkWhere, ref where, " and ");
                }
            }

            string flds = t.FldNames(EnumFldPrefix.viewName, false, false, false, false, "", false, false, false, false, false, true);
            string subFrom = _FromPartOfMainAndSub(t, true, true);
            // Merges the filter join's from list into the sub-table's own path to the main table.
            Pubfunc.f_mergeSet(fromPart, ref subFrom, ',');

            string orderBy = "";
            // Sub rows are ordered by the DftOrderFlds given to AddSubTable, mapped to
            // view-prefixed names.
            if (m_hSubTableProp.ContainsKey(tname) && !string.IsNullOrEmpty(m_hSubTableProp[tname].DftOrderFlds) )
            {
                orderBy = t.FldNames(EnumFldPrefix.viewName, false, false, false, false, m_hSubTableProp[tname].DftOrderFlds, false, false, false, false, false, true);
            }

            string sql = SqlHelper.MakeSql(flds, subFrom, where, orderBy, false, hasDistinct);
            rs = m_oDba.ExecQuery(sql, arrW);

            // In batch mode the query is only queued; GetOne or GetList reads its result after
            // ExecQueryBatch.
            if(!m_oDba.inQryBatch)
            {
                if (!t.GetListFromRs(rs, append))
                {
                    SetErr(t.ErrInfo);
                    return false;
                }

                rs.Close();
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            using (rs)
            {
            }
        }
    }

    /// <summary>
    /// 保存时使用，还原数据集的修改状态
    /// </summary>
    private void _MarkSaved()
    {
        // Marks only main row 0, but every row of each sub-table.
        m_oMainTable._MarkSaved(0);
        int i;
        foreach (BOTable t in m_hSubTables.Values)
        {
            for (i = 0; i < t.RecordNum; i++)
            { t._MarkSaved(i); }
        }
    }

    /// <summary>
    /// fromView picks view-name or table-name prefixes, and the chain is always followed up to the
    /// main table.
    /// </summary>
    private string _sqlWherePkEqFk(string subTableName, string whereMain = "",bool fromView = false)
    {
        return _sqlWherePkEqFk(subTableName, fromView ? EnumFldPrefix.viewName : EnumFldPrefix.tableName, whereMain, false);
    }

    private void _sqlWherePkEqFK(_Rela rela, ref string where, bool fromView = false)
    {
        _sqlWherePkEqFK(rela, ref where, fromView ? EnumFldPrefix.viewName : EnumFldPrefix.tableName);
    }

    // 相关表与主表(逐级经父表)之间的 pk = fk 条件
    protected string _sqlWherePkEqFk(string subTableName, EnumFldPrefix prefix, string whereMain = "", bool notExtend = false)
    {
        // Walks from the sub-table up through father names until it reaches the main table or a
        // table without a relation, appending father.pk = sub.fk at each step. For example, C
        // under B under main table M adds "B.x=C.x and M.y=B.y". notExtend stops after the first
        // step.
        string ret = whereMain;
        _Rela rela = null;
        var bResult = false;
        var currect = subTableName;
        while(!string.IsNullOrEmpty(currect) && currect != this.m_oMainTable.TableName)
        {
            bResult = _GetFkOfSubTable(currect, ref rela);
            if(!bResult) break;
            Pubfunc.f_appItemToList(_RelaSpec(rela, prefix), ref ret, " and ");
            if(notExtend)
                break;
            currect = rela.FatherTableName;
        }
        return ret;
    }

    private void _sqlWherePkEqFK(_Rela rela, ref string where,
    EnumFldPrefix prefix, bool notExtend = false)
    {
        // Same walk, but it starts from the given relation object instead of a name lookup, so a
        // relation that is not the first for its sub-table is joined on its own keys.
        var curRela = rela;
        var read = true;
        string fatherTableName = "";
        while (read)
        {
            Pubfunc.f_appItemToList(_RelaSpec(curRela, prefix), ref where, " and ");
            fatherTableName = curRela.FatherTableName;
            if(notExtend) 
                return;
            if(!string.IsNullOrEmpty(fatherTableName))
            {
                read = _GetFkOfSubTable(fatherTableName, ref curRela);
            }else{
                read = false;
            }
        }
    }

    private bool _GetFkOfSubTable(string subTableName, ref _Rela rela) 
    {
        // m_hFk is checked first, then the list in order, and the first match wins. When nothing
        // matches, rela is left as it was and false is returned.
        bool ret = false;
        if (m_hFk.ContainsKey(subTableName))
        {
            rela = m_hFk[subTableName];
            ret = true;
        }
        else
        {
            foreach (_Rela r in m_lRelations)
            {
                if (r.SubTableName == subTableName)
                {
                    rela = r;
                    ret = true;
                    break;
                }
            }
        }
        return ret;
    }

    private string _GetTableName(string tname, bool viewName = false)
    {
        // An empty name or the main table's name gives the main table. A registered sub-table
        // gives its view or table name, and any other name is returned as passed.
        string ret = "";
        if (string.IsNullOrEmpty(tname)|| tname == m_oMainTable.TableName)
        {
            ret = viewName ? m_oMainTable.ViewName : m_oMainTable.TableName;
        }
        else
        {
            ret = tname;
            if (m_hSubTables.ContainsKey(tname))
            {
                BOTable t = SubTable(tname);
                ret = viewName ? t.ViewName : t.TableName;
            }
        }
        return ret;
    }

    private string _RelaSpec(_Rela rela, bool fromView)
    {
        return _RelaSpec(rela, fromView ? EnumFldPrefix.viewName : EnumFldPrefix.tableName);
    }

    // 当前关联表和父表进行关联的语句 with prefix: father.pk = sub.fk
    private string _RelaSpec(_Rela rela, EnumFldPrefix tablePrefix = EnumFldPrefix.tableName)
    { 
        string fatherTable = "";
        string subTable = "";
        // The enum argument binds to the EnumFldPrefix overload below, where an empty father name
        // resolves to the main table.
        fatherTable = _GetTableName(rela.FatherTableName, tablePrefix);
        subTable = _GetTableName(rela.SubTableName, tablePrefix);
        string fkValueEqualPkValue = "";

        // Keys pair by position. For example, Pks flowid,ver and Fks tmp_flowid,tmp_ver with main
        // Flow and sub Step give "Flow.flowid=Step.tmp_flowid and Flow.ver=Step.tmp_ver".
        for (int i = 0; i < rela.Pks.Count; i++)
        {
            if (fkValueEqualPkValue != "") { fkValueEqualPkValue += " and "; }
            fkValueEqualPkValue += fatherTable + "." + rela.Pks[i] + "=" +
                subTable + "." + rela.Fks[i];
        }
        return fkValueEqualPkValue;
    }

    private string _GetTableName(string tname, EnumFldPrefix prefix = EnumFldPrefix.tableName)
    {
        // Unregistered names come back unchanged. For known tables, the prefix chooses the table,
        // view or alias name, and any other prefix value leaves the name as passed.
        string ret = tname;
        BOTable t = null;
        if (string.IsNullOrEmpty(tname) || tname == m_oMainTable.TableName)
        {
            t = m_oMainTable;
        }
        else if (m_hSubTables.ContainsKey(tname))
        {
            t = SubTable(tname);
        }

        if(t == null)
        {
            return ret;
        }

        switch (prefix)
        {
            case EnumFldPrefix.tableName:
                ret = t.TableName;
                break;
            case EnumFldPrefix.viewName:
                ret = t.ViewName;
                break;
            case EnumFldPrefix.tableAlias:
                ret = t.TableAlias;
                break;
        }
        return ret;
    }
    #endregion
    #endregion BOSet Functions

    /// <summary>
    /// One key relation: father key fields in Pks matched by position to the sub-table fields in
    /// Fks, with delete and update actions and an optional father sub-table.
    /// </summary>
    private class _Rela
    {
        public string Db;
        public int RestrictErrCode = 0;  // restrict - errCode

        /// <summary>
        /// A null Db gives the bare sub-table name. Otherwise the result is Db, then the
        /// DBMS-specific separator from SqlHelper, then the name.
        /// </summary>
        public string TableSpec(DBMSTypes dbms)
        {
            if (Db != null)
            {
                return Db + SqlHelper.DBNameSepTName(dbms) + SubTableName;
            }
            return SubTableName;
        }

        /// <summary>
        /// 相关表的表名
        /// </summary>
        public string SubTableName = "";
        /// <summary>
        /// 删除表间action类型
        /// </summary>
        public Enum_DelAction DelAction = Enum_DelAction.cascade;

        /// <summary>
        /// 更新表间action类型
        /// </summary>
        public Enum_DelAction UpdAction = Enum_DelAction.cascade;

        public System.Collections.Generic.List<string> Pks = new List<string>();

        public System.Collections.Generic.List<string> Fks = new List<string>();

        public string FatherTableName = ""; //父表的表名，为空则为主表
    }

    /// <summary>
    /// Settings per sub-table, stored by AddSubTable. RelaType defaults to One2Many, which makes
    /// UpdateSubTable delete and re-add the rows.
    /// </summary>
    protected class _TableProp
    {
        /// <summary>
        /// 取数时是否取得该相关表
        /// </summary>
        /// <remarks></remarks>
        public bool GetIt = false;

        /// <summary>
        /// 保存时是否保存该相关表
        /// </summary>
        /// <remarks></remarks>
        public bool SaveIt = false;

        /// <summary>
        /// 与相关表的关系(One2One or One2Many)
        /// 主要是对于Update时的特殊操作时需要
        /// </summary>
        /// <remarks></remarks>
        public Enum_RelaType RelaType;
        /// <summary>
        /// 保存时，相关表的处理方式
        /// </summary>
        public Enum_SaveAction SaveAction;
        /// <summary>
        /// 对相关表的记录按某固定字段排序,为空则按表数据先后顺序
        /// </summary>
        public string DftOrderFlds = "";
        public string AttchJoin = "";
        public _TableProp()
        {
            GetIt = false;
            SaveIt = false;
            RelaType = Enum_RelaType.One2Many;
        }
    }

    /// <summary>
    /// Used for both delete and update actions. _UpdRela treats none and restrict as no-ops, and
    /// Delete handles restrict only in its up-front check.
    /// </summary>
    protected enum Enum_DelAction
    {
        /// <summary>
        /// 相关表没有设为删除时动作
        /// </summary>
        none = 0,
        /// <summary>
        /// 删除本表记录时，联动删除相关表
        /// </summary>
        /// <remarks></remarks>
        cascade = 1,
        /// <summary>
        /// 删除本表记录时，若相关表有数据则不允许删除
        /// </summary>
        restrict = 2,
        /// <summary>
        /// 删除本表记录时，把相关表对应记录的对应相关字段值制空
        /// </summary>
        setnull = 3,
        /// <summary>
        /// 删除本表记录时，把相关表对应记录的对应相关字段使用缺省值
        /// </summary>
        setdefault = 4
    }

    protected enum Enum_GetBy
    {
        byPk = 0,
        byFilter = 1
    }

    /// <summary>
    /// 与相关表的关系类型
    /// </summary>
    /// <remarks></remarks>
    protected enum Enum_RelaType
    {
        /// <summary>
        /// None makes UpdateSubTable neither update nor re-add rows.
        /// </summary>
        None = 0,
        One2One = 1,
        One2Many = 2
    }


    /// <summary>
    /// add and add_upd enlist a sub-table in Add; update and add_upd enlist it in Update. none
    /// leaves it to the subtables argument.
    /// </summary>
    protected enum Enum_SaveAction
    {
        none = 0,
        add = 1,
        update = 2,
        add_upd = 3
    }

    /// <summary>
    /// restrict_delete is reported by the restrict checks, and pk_in_maintable_must_set by
    /// UpdateSubTable when the main table has no rows.
    /// </summary>
    private enum ErrCode
    {
        restrict_delete = 10120,
        pk_in_maintable_must_set = 10121,
        undefined = 10122
    }
    /// <summary>
    /// Protected, so only subclasses create sets; the field initializers create the tables and
    /// lists.
    /// </summary>
    protected BOSet()
    {
    }
}
