/*
 * Queues rules for one case and applies them. InitForApp fills the shared case context (record
 * type, user, record id, case key kk, task name, rule cache). AppendRules and AppendRuleObj keep
 * the to-apply list ordered by AppOrder, and Pop hands out the next rule, setting m_oRuleQry when
 * it is a query rule. ApplyQry runs that query through GetRecordset, which calls ParseSpec,
 * FillParams and PrepareRtTables, then writes the rows into local tables inside a local
 * transaction and copies pictures and links. ExecRule runs the other rule types against the
 * server, and UpdWiData repeats their changes on the matching _wi tables. ExpandTableForWeb moves
 * a web template's coordinates after rows or columns are inserted.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;
using CLDBCommon;

/// <summary>
/// Members used here but not declared in the class, such as m_oDba, m_oConnState, m_sLocalDbKey,
/// st, DBMSType2, ErrInfo, SetErr and ThrowError, come from BaseDBOperator. Connect must run before
/// any method that reaches the database through them.
/// </summary>
public class cRuleAgent:BaseDBOperator
{
    /// <summary>
    /// spec_error is the code attached to the ESUserInputException thrown when a spec string cannot
    /// be parsed as XML.
    /// </summary>
    enum SpecErr
    {
        spec_error = 37201,
        Undefined = -1
    }

    const int cst_Err_SpecOp = 37200;
    /// <summary>
    /// The whole four-character string is one separator, because Split receives it in a string
    /// array rather than as separate characters. GetFillValue joins "realDb|name" entries with it,
    /// and GroupByDB splits on it.
    /// </summary>
    const string cst_sFillItemSplitChar = "*+-=";

    /// <summary>
    /// The query rule being applied. Pop sets it, and sets it to null when the popped rule is not a
    /// cRuleQry. ApplyQry, the fill methods, CreateDestLocalTable and UseMatchOrder dereference it,
    /// so Pop must have returned a query rule before they run. ParseSpec and PrepareSql read its
    /// IsDistinctFromSelf whenever it is set.
    /// </summary>
    cRuleQry m_oRuleQry;
    /// <summary>
    /// Rebuilt by CreateDestLocalTable on each ApplyQry that has rows, and written by
    /// FillCrossTable or FillSimpleTable.
    /// </summary>
    BOTable m_oDestLocalTable;
    /// <summary>
    /// Created once by EnsureLocalDba and then reused, so its transaction state carries over
    /// between calls. ApplyQry and FillCrossTable check inTrans and only commit or roll back a
    /// transaction they opened themselves.
    /// </summary>
    IDBAccessor m_oLocalDba;
    /// <summary>
    /// Context shared by every spec evaluation: FillParams binds RcId, UserId, TaskName and
    /// ProcParams from it, and KK picks the local spec variant and the rows read from local tables.
    /// </summary>
    CaseInfo m_tCaseInfo = new CaseInfo();
    /// <summary>
    /// Keys are compared case-insensitively. LoadUserInfo fills it. FillParams indexes it by
    /// parameter name without a presence check, so a user parameter missing after loading throws.
    /// FillSpecText reloads it when a name is missing.
    /// </summary>
    Dictionary<string, object> m_dUserInfo = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Ordered queue of pending rules, keyed by RuleId. Pop removes item 0, and AppendRuleObj
    /// inserts by AppOrder.
    /// </summary>
    RuleList m_oRulesToApply = new RuleList();
    /// <summary>
    /// Rules already popped. AppendRuleObj refuses any id in it, so without RuleCycle a rule runs
    /// at most once until Reset clears it.
    /// </summary>
    RuleList m_oRulesApplied = new RuleList();
    /// <summary>
    /// Procedure definitions cached by rule id. PrepareProcParams fills it. FillSimpleTable,
    /// GetFillValue and CreateDestLocalTable read Item(RuleId) without a check, so they rely on
    /// PrepareProcParams having cached that id first.
    /// </summary>
    cRuleProcedures m_oProcedures = new cRuleProcedures();
    /// <summary>
    /// The five case_* local tables, fetched once by PrepareLocalTables and reused for every later
    /// query rule.
    /// </summary>
    Dictionary<string, BOTable> m_dLocalTables = new Dictionary<string, BOTable>();
    /// <summary>
    /// Input variables by name, using the default case-sensitive comparer (unlike m_dUserInfo).
    /// FillParams looks them up by a parameter's desc attribute.
    /// </summary>
    Dictionary<string, string> m_dInputVars = new Dictionary<string, string>();
    LocalDB m_oLocalDB = new LocalDB();
    /// <summary>
    /// Cache from a source table name to "server&amp;catalog", or to an empty string when the table
    /// has no external data source. GetPicOrLinkRealDB fills it for the agent's lifetime.
    /// </summary>
    Dictionary<string, string> m_dRealDBs = new Dictionary<string, string>();

    public bool IsEmpty
    {
        get { return m_oRulesToApply.Count == 0; }
    }

    /// <summary>
    /// Separator between name:value pairs in InputVar; the setter matches it as a whole string, not
    /// per character.
    /// </summary>
    public string InputVarSpiltChar1 = ",";
    public string InputVarSpiltChar2 = ":";
    /// <summary>
    /// Write-only list parser. For example, "a:1,b:2" gives a=1 and b=2. A piece without the second
    /// separator is skipped, and only the first two parts are kept, so "a:1:2" stores a=1. A
    /// repeated name makes Dictionary.Add throw.
    /// </summary>
    public string InputVar
    {
        set
        {
            // Clearing first means each assignment replaces the whole set; AppendInputVar adds to
            // it instead.
            m_dInputVars.Clear();
            if (string.IsNullOrEmpty(value))
            {
                return;
            }
            string[] arr1 = value.Split(new string[] { InputVarSpiltChar1 }, StringSplitOptions.None);
            string[] arr2;
            foreach (string s in arr1)
            {
                arr2 = s.Split(new string[] { InputVarSpiltChar2 }, StringSplitOptions.None);
                if (arr2.Length > 1)
                {
                    m_dInputVars.Add(arr2[0], arr2[1]);
                }
            }
        }
    }

    /// <summary>
    /// Inserts or overwrites one input variable, so unlike the InputVar setter a repeated name
    /// never throws.
    /// </summary>
    public void AppendInputVar(string name, string value)
    {
        if (m_dInputVars.ContainsKey(name))
        {
            m_dInputVars[name] = value;
        }
        else
        {
            m_dInputVars.Add(name, value);
        }
    }

    /// <summary>
    /// Empties the cached user values, so the next FillSpecText lookup misses and reloads them.
    /// FillParams always calls LoadUserInfo before reading.
    /// </summary>
    public void ClearUserInfo()
    {
        m_dUserInfo.Clear();
    }

    /// <summary>
    /// Runs the base connection first, because m_sLocalDbKey is only known after it. The local
    /// database is attached only when that key is set.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey, "");
        if (string.IsNullOrEmpty(m_sLocalDbKey) == false)
        {
            m_oLocalDB.AttachLocalDB(st, m_sLocalDbKey);
        }
    }

    /// <summary>
    /// Values for &lt;{...}&gt; tokens in FillSpecText. They are checked before the user info and
    /// never trigger a reload.
    /// </summary>
    internal Dictionary<string, object> sysVarValues = new Dictionary<string, object>();
    /// <summary>
    /// Only non-empty arguments overwrite the case context, so passing defaults keeps what an
    /// earlier call set. A user id of 0 or equal to the current one changes nothing. A non-empty
    /// rtId also loads the RuleCycle flag (unless getRuleCycle is false) and the record tables,
    /// unless the caller passes rtts.
    /// </summary>
    public void InitForApp(string rtId = "", int userId = 0, string rcId = "", string kk = "", string taskName = "", ESRtTables rtts = null, cRules rules = null, bool getRuleCycle = true)
    {
        if (!string.IsNullOrEmpty(rtId))
        {
            m_tCaseInfo.RtId = rtId;
            if (getRuleCycle)
            {
                LoadRuleCycle(rtId);
            }
            if (rtts != null)
            {
                m_tCaseInfo.RtTables = rtts;
            }
            else
            {
                LoadRtTables(rtId);//将新case模式下的rtt加入缓存
            }
        }
        if (userId != 0 && userId != m_tCaseInfo.UserId)
        {
            m_tCaseInfo.UserId = userId;
        }

        if (!string.IsNullOrEmpty(rcId))
        {
            m_tCaseInfo.RcId = rcId;
        }

        if (!string.IsNullOrEmpty(kk))
        {
            m_tCaseInfo.KK = kk;
        }

        if (!string.IsNullOrEmpty(taskName))
        {
            m_tCaseInfo.TaskName = taskName;
        }

        if (rules != null)
        {
            m_tCaseInfo.Rules = rules;
        }
    }

    /// <summary>
    /// Reads the record type's tables either from the server connection or from the local database
    /// named by m_sLocalDbKey, and stores them as m_tCaseInfo.RtTables. A null result becomes an
    /// ESProgException carrying the repository's error text.
    /// </summary>
    void LoadRtTables(string rtId)
    {
        ESRtTables rtts = null;
        ESRtTableRepo repo = new ESRtTableRepo();
        if (string.IsNullOrEmpty(m_sLocalDbKey))
        {
            repo.Connect(m_oConnState);
        }
        else
        {
            repo.ConnectLocal(m_sLocalDbKey);
        }

        rtts = repo.GetRtTablesOnRt(rtId, true);
        if (rtts == null)
        {
            throw new ESProgException(repo.ErrDescription);
        }

        m_tCaseInfo.RtTables = rtts;
    }

    /// <summary>
    /// Copies the template's RuleCycle flag into the case. When RuleCycle is true, Pop stops
    /// recording rules as applied and AppendRuleObj always appends. The server path fetches by id,
    /// while the local path fills a cTmp that already has RtId set.
    /// </summary>
    void LoadRuleCycle(string rtId)
    {
        cTmpRepo repo = new cTmpRepo();
        cTmp tmp = null;
        if (string.IsNullOrEmpty(m_sLocalDbKey))
        {
            repo.Connect(m_oConnState);
            tmp = repo.GetOne(rtId);
        }
        else
        {
            tmp = new cTmp();
            tmp.RtId = rtId;
            repo.GetProp_Local(m_sLocalDbKey, ref tmp);
        }

        m_tCaseInfo.RuleCycle = tmp.Prop.RuleCycle;
    }

    /// <summary>
    /// Convenience entry for one spec that runs as the logged-in user and discards the total row
    /// count. With distinctFromSelf true, each temp table is built distinct from self unless a
    /// current query rule overrides it.
    /// </summary>
    public IESRecordset ApplySimple(string spec, int pageSize = 0, int pageNo = 1, string whereAppend = "", string ordBy = "", string rtId = "", string kk = "", ESRtTables rtts = null, bool distinctFromSelf = true)
    {
        InitForApp(rtId, m_oConnState.loginInfo.userId, "", kk, "", rtts);
        int totalRowCount = 0;
        return GetRecordset(spec, ref totalRowCount, pageSize, pageNo, whereAppend, ordBy, "", false, false,false, distinctFromSelf);
    }

    /// <summary>
    /// Same as the first overload but returns the total row count by ref and can turn off offset
    /// paging. It takes no rtts, so a new rtId always reloads tables through InitForApp.
    /// </summary>
    public IESRecordset ApplySimple(string spec, ref int totalRowCount, int pageSize = 0, int pageNo = 1, string whereAppend = "", string orderBy = "", string rtId = "", string kk = "",bool notUseOffset=false)
    {
        InitForApp(rtId, m_oConnState.loginInfo.userId, "", kk);
        return GetRecordset(spec, ref totalRowCount, pageSize, pageNo, whereAppend, orderBy, "", false, false,notUseOffset);
    }

    IESRecordset GetRecordset(string spec, ref int totalRowCount, int pageSize = 0, int pageNo = 1, string whereAppend = "", string orderBy = "", string caxLocalDb = "", bool appendOrder = false, bool orderFirst = false,bool notUseOffset=false, bool distinctFromSelf = true)
    {
        try
        {
            IESRecordset rs = null;
            string sql = "";
            cESParams ps = new cESParams();
            if (string.IsNullOrEmpty(caxLocalDb) == false)
            {
                // Copies the cax tables out of caxLocalDb before parsing, so the spec's SQL can
                // read them from the main database.
                if (MakeCaxTab(m_oDba, spec, caxLocalDb) == false)
                {
                    throw new ESProgException(ErrDescription);
                }
            }
            SpecSqls sqls = new SpecSqls();
            ParseSpec(spec, ref sqls, ref ps, false, false, distinctFromSelf);
            sql = sqls.Sql;
            if (string.IsNullOrEmpty(sql))
            {
                throw new ESProgException("there is no sql in spec node.");
            }

            // @rcid is replaced as a quoted literal, not bound as a parameter. Doubling the quotes
            // keeps the literal intact: O'Brien becomes 'O''Brien'.
            sql = sql.Replace("@rcid", "'"+m_tCaseInfo.RcId.Replace("'", "''")+"'");

            if (!string.IsNullOrEmpty(whereAppend))
            {
                AppendWhere(ref sql, whereAppend);
            }

            if (!string.IsNullOrEmpty(orderBy))
            {
                // On Oracle an orderBy that mentions rn is not appended, because there the rn
                // column comes from the outer select built after MakeSql, not from the SQL being
                // edited here.
                if (!DBHelper.IsOracle(sqls.DBType) || orderBy.IndexOf("rn") <= -1)
                {//如果需要对sql脚本，添加order by，如果脚本本身含有nocount，则否则不能添加成功
                    bool isNodocountEnd = sql.EndsWith(";set nocount off;");
                    if (isNodocountEnd)
                    {
                        sql = sql.Replace(";set nocount off;", "");
                    }
                    AppendOrderBy(ref sql, orderBy, appendOrder, orderFirst);
                    if (isNodocountEnd)
                    {
                        sql += ";set nocount off;";
                    }
                }
            }
            
            // Binds the collected parameters into the SQL text for the connection's DBMS and the
            // spec's data source. The Oracle flag comes from the spec's own DBType.
            sql = SqlHelper.MakeSql(sql, ps, DBMSType2, sqls.DsName, false, DBHelper.IsOracle(sqls.DBType));

            // Wraps the query as a join with the match temp table b, using the spec's matchRtfIds
            // as the join condition. The DBMS null function turns a missing b.rn into 0, which
            // FillCrossTable and FillOptions read as an unmatched row.
            if (DBHelper.IsOracle(sqls.DBType) && sqls.HasMatchOp)
            {
                sql = string.Format("select a.*,{3}(b.rn,0) as rn from ({0}) a, {1} b where {2}",
                    sql, sqls.TempTabName, sqls.MatchRtfIds, SqlHelper.IsNullFunc(DBMSType2));
            }

            // Applies pageSize and pageNo, and reports the unpaged count through totalRowCount.
            // AnswerIsTrue and ApplyQry read that count.
            rs = SqlHelper.getPageData(m_oDba, sql, pageSize, pageNo, ref totalRowCount, st.dbMajorVersion, true,notUseOffset);

            return rs;
        }
        catch (ESUserInputException ex)
        {
            // User-input errors pass out unwrapped, so callers can tell them from the program
            // errors wrapped below.
            throw ex;
        }
        catch (Exception ex)
        {
            // When the message names STRING_AGG and the server's major version is below the
            // threshold, a localized text naming the function replaces the raw database message.
            // Every other failure is wrapped with its own message.
            if (ex.Message.Contains("STRING_AGG") && st.dbMajorVersion < 868)//打开报表时如果用string_agg函数可能在版本2016会报错，此处捕获显示报错
            {
                string message = ResourceExternal.LoadResString("R35635", "函数 @ 需要 SQL Server 2017 及以上版本支持");
                string item = ResourceExternal.LoadResString("R6162", "字符串聚合");
                throw new ESProgException("Error in cRuleAgent.getRecordset_: " + ResourceExternal.ErrMsg(message, item));
            }
            throw new ESProgException("Error in cRuleAgent.getRecordset_: " + ex.Message);
        }
    }

    /// <summary>
    /// Adds a condition to the SQL text. If a where exists, the new condition is placed first and
    /// the old one is bracketed. For example, "select a from t where x=1 order by a" with "y=2"
    /// becomes "select a from t where (y=2) and (x=1) order by a". Otherwise " where y=2" goes
    /// before group by, before order by, or at the end, in that order of preference.
    /// </summary>
    void AppendWhere(ref string sql, string where)
    {
        if (InsertAtKeyword(ref sql, " where ", "(" + where + ") and ("))
        {
            string lower = sql.ToLower();
            // Skips past the inserted text to where the old condition begins. The 8 is the length
            // of the opening "(" plus ") and (", which surround the new condition.
            int condStart = lower.IndexOf(" where ") + " where ".Length + where.Length + 8;
            // The original condition ends where the group by, order by, limit or a following
            // statement begins.
            int condEnd = sql.Length;
            foreach (string end in new string[] { " group by ", " order by ", " limit ", ";" })
            {
                int pos = lower.IndexOf(end, condStart);
                if (pos >= 0 && pos < condEnd)
                {
                    condEnd = pos;
                }
            }
            // The old condition is closed just before the earliest following clause, so the added
            // condition combines with the whole original condition rather than only its first
            // term.
            sql = sql.Substring(0, condEnd) + ")" + sql.Substring(condEnd);
            return;
        }

        if (InsertAtKeyword(ref sql, " group by ", " where " + where, true))
        {
            return;
        }

        if (InsertAtKeyword(ref sql, " order by ", " where " + where, true))
        {
            return;
        }

        sql += " where " + where;
    }

    /// <summary>
    /// Case-insensitive search for the first occurrence of keyword. With before set, text goes in
    /// front of the keyword, otherwise right after it. A match at position 0 counts as not found,
    /// and the sql stays unchanged when false is returned.
    /// </summary>
    bool InsertAtKeyword(ref string sql, string keyword, string text, bool before = false)
    {
        bool found = false;
        int pos = sql.ToLower().IndexOf(keyword.ToLower());
        if (pos > 0)
        {
            if (before == true)
            {
                sql = sql.Substring(0, pos) + text + sql.Substring(pos);
            }
            else
            {
                sql = sql.Substring(0, pos + keyword.Length) + text + sql.Substring(pos + keyword.Length);
            }

            found = true;
        }
        return found;
    }

    /// <summary>
    /// Three results for an existing " order by a" and orderBy "rn": replace gives " order by rn",
    /// append with orderFirst gives " order by rn,a", and append alone gives " order by a,rn".
    /// Replacing drops everything after the old clause. With no order by present, the clause is
    /// added at the end.
    /// </summary>
    void AppendOrderBy(ref string sql, string orderBy, bool append = false, bool orderFirst = false)
    {
        string text = sql;
        int sta = text.IndexOf(" order by ", StringComparison.OrdinalIgnoreCase);
        if (sta >= 0)
        {
            string s1 = "";
            string s2 = "";
            s1 = sql.Substring(0, sta);
            s2 = sql.Substring(sta + " order by ".Length);
            if (append == true)
            {
                if (orderFirst == true)
                {
                    sql = s1 + " order by " + orderBy + "," + s2;
                }
                else
                {
                    sql = sql + "," + orderBy;
                }
            }
            else
            {
                sql = s1 + " order by " + orderBy;
            }
        }
        else
        {
            sql += " order by " + orderBy;
        }
    }

    /// <summary>
    /// Loads a spec's SQL set and parameters and prepares its temp tables. The local variant
    /// (usedb=0) is chosen only when useDb is false and a case key exists; otherwise the usedb=1
    /// spec is used. noRtts skips temp-table creation for rules that need no record tables.
    /// </summary>
    void ParseSpec(string spec, ref SpecSqls sqls, ref cESParams ps, bool noRtts = false, bool useDb = false, bool distinctFromSelf = true, IDBAccessor dbaSrc = null)
    {
        try
        {
            bool forLocal = !useDb;
            if (string.IsNullOrEmpty(m_tCaseInfo.KK))
            {
                forLocal = false;
            }
            XmlElement specEle = GetSpecElement(spec, forLocal);
            sqls.Load(specEle);
            FillParams(specEle, ref ps);


            if (!noRtts)
            {
                // A current query rule's IsDistinctFromSelf takes precedence over the argument, so
                // ApplyQry's hard-coded true only applies when no query rule is set.
                bool distinct = distinctFromSelf;
                if (m_oRuleQry != null)
                {
                    distinct = m_oRuleQry.IsDistinctFromSelf;
                }
                PrepareRtTables(specEle, Enum_RuleType.eRuleQry, distinct, dbaSrc);
            }
        }
        catch (ESUserInputException ex)
        {
            throw ex;
        }
        catch (Exception ex)
        {
            // Everything but user-input errors is rewrapped with the method name, which loses the
            // original exception type.
            throw new ESProgException("Error in cRuleAgent.parseSpec_: " + ex.Message);
        }
    }

    /// <summary>
    /// Like ParseSpec, but reads only the spec's sql attribute and passes the rule type on to the
    /// temp tables. Its catch lets ESProgException through unchanged and wraps all other
    /// exceptions, where ParseSpec lets ESUserInputException through instead.
    /// </summary>
    internal void PrepareSql(string spec, ref string sql, ref cESParams ps, bool noRtts = false, bool useDb = false, bool distinctFromSelf = true, IDBAccessor dbaSrc = null, Enum_RuleType ruleType= Enum_RuleType.eRuleQry)
    {
        try
        {
            bool forLocal = !useDb;
            if (string.IsNullOrEmpty(m_tCaseInfo.KK))
            {
                forLocal = false;
            }
            XmlElement specEle = GetSpecElement(spec, forLocal);
            sql = Pubfunc.getNodeAttr(specEle, "sql", "");
            FillParams(specEle, ref ps);
            if (!noRtts)
            {
                bool distinct = distinctFromSelf;
                if (m_oRuleQry != null)
                {
                    distinct = m_oRuleQry.IsDistinctFromSelf;
                }
                PrepareRtTables(specEle, ruleType, distinct, dbaSrc);
            }
        }
        catch (ESProgException ex)
        {
            throw ex;
        }
        catch (Exception ex)
        {
            throw new ESProgException("Error in cRuleAgent.parseSpec_: " + ex.Message);
        }
    }

    /// <summary>
    /// Binds one parameter for each child of &lt;params&gt;, choosing the source by its paramsymbol
    /// attribute. Record-field values are read together first by GetSimpleFldsV. Symbols not
    /// handled below bind nothing, so SQL that uses them stays unbound.
    /// </summary>
    void FillParams(XmlElement spec, ref cESParams ps)
    {
        XmlElement paramsEle = (XmlElement)spec.SelectSingleNode("params");
        if (paramsEle == null)
        {
            return;
        }

        if (paramsEle.ChildNodes.Count == 0)
        {
            return;
        }

        Dictionary<string, FldValue> fldValues = new Dictionary<string, FldValue>();
        GetSimpleFldsV(paramsEle, ref fldValues);

        Enum_ParamType symbol = Enum_ParamType.esParamRtfId;
        Enum_ExpDataType baseType = Enum_ExpDataType.esDTypeNone;
        string paramName = "";
        string desc = "";
        string fldKey = "";//F20
        FldValue fv = null;
        object value = null;
        bool isNull = false;

        foreach (XmlElement param in paramsEle.ChildNodes)
        {
            // The symbol, type, name and desc variables are reused across iterations.
            // ReadParamAttrs overwrites all four each time, with -1 or an empty string for missing
            // attributes.
            ReadParamAttrs(param, ref symbol, ref baseType, ref paramName, ref desc);
            switch (symbol)
            {
                case Enum_ParamType.esParamUser:
                    // Reloads user info without a forced refresh before every user parameter; the
                    // indexer then throws if the parameter name is not among the loaded values.
                    LoadUserInfo(m_tCaseInfo.UserId, false, m_oConnState.loginInfo.sesId);
                    DBHelper.SetColObject(ref ps, paramName, m_dUserInfo[paramName], DBHelper.ConvertExpType2DataType((int)baseType));
                    break;
                case Enum_ParamType.esParamTaskName:
                    DBHelper.SetCol(ref ps, paramName, m_tCaseInfo.TaskName, ESDataTypes.esString);
                    break;
                case Enum_ParamType.esParamInputVar:
                    // Input variables are matched by the desc attribute, not the parameter name. A
                    // missing one binds as NULL, with an empty string as its value.
                    if (m_dInputVars.ContainsKey(desc))
                    {
                        isNull = false;
                        value = m_dInputVars[desc];
                    }
                    else
                    {
                        isNull = true;
                        value = "";
                    }
                    DBHelper.SetColObject(ref ps,paramName, value, DBHelper.ConvertExpType2DataType((int)baseType), isNull);
                    break;
                case Enum_ParamType.esParamRtfId:
                    // The field key is the parameter name without its first and last character,
                    // and GetSimpleFldsV keys its values by the same F-prefixed name. For example,
                    // a five-character name with F12 in the middle gives the key F12 and the id
                    // 12. Each such name must have an entry, or the lookup throws.
                    fldKey = paramName.Substring(1, paramName.Length - 2);
                    fv = fldValues[fldKey];
                    DBHelper.SetColObject(ref ps, paramName, fv.Value, fv.DataType, fv.IsNull);
                    break;
                case Enum_ParamType.esParamRcId:
                    DBHelper.SetCol(ref ps, paramName, m_tCaseInfo.RcId, ESDataTypes.esString);
                    break;
                case Enum_ParamType.esParamUserId:
                    // The user id is bound with the string type, not as an integer.
                    DBHelper.SetCol(ref ps, paramName, m_tCaseInfo.UserId, ESDataTypes.esString);
                    break;
                case Enum_ParamType.esParamNow:
                    // Binds the function text from dbFuncSpec, with the final flag set, instead of
                    // a value computed in this process.
                    DBHelper.SetCol(ref ps, paramName, dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime), ESDataTypes.esDate, false,null,true);
                    break;
                case Enum_ParamType.esParamToday:
                    DBHelper.SetCol(ref ps, paramName, dbFuncSpec(CESEnum_dbFunc.dbfSysDate), ESDataTypes.esDate, false, null, true);
                    break;
                case Enum_ParamType.esParamAppId:
                    DBHelper.SetCol(ref ps, paramName, m_oConnState.loginInfo.appId, ESDataTypes.esInteger);
                    break;
                case Enum_ParamType.esParamWebApiBody:
                    // Only the exact WebApiBody system variable is bound, and always to an empty
                    // string; any other name under this symbol stays unbound.
                    if (paramName == cRuleBase.cst_SysVar_WebApiBody)
                    {
                        DBHelper.SetCol(ref ps, paramName, "", ESDataTypes.esString);
                    }
                    break;
                case Enum_ParamType.esParamProcParams:
                    DBHelper.SetCol(ref ps, paramName, m_tCaseInfo.ProcParams, ESDataTypes.esString, false, null, true);
                    break;
            }
        }
    }

    /// <summary>
    /// Creates one temp table for each &lt;t&gt; of the spec's &lt;rtts&gt;, through
    /// ESRtTableRepo.CreateTempTable on dbaSrc or m_oDba. For example, &lt;t id='12'&gt;&lt;f
    /// id='4'/&gt;&lt;f id='0'/&gt;&lt;f id='7'/&gt;&lt;/t&gt; yields table 12 with fields "4,7"
    /// and hasEmptyId set. A missing or empty &lt;rtts&gt; does nothing.
    /// </summary>
    void PrepareRtTables(XmlElement spec, Enum_RuleType ruleType = Enum_RuleType.eRuleQry, bool distinctFromSelf = true, IDBAccessor dbaSrc = null, bool fromRules = false)
    {
        XmlNode rtts = spec.SelectSingleNode("rtts");
        if (rtts == null)
        {
            return;
        }
        if (rtts.ChildNodes.Count == 0)
        {
            return;
        }

        //rtts格式如下
        //<rtts>
        //  <t id='12'>
        //    <f id='4'/>
        //  </t>
        //</rtts>

        int tabId = 0; //表Id
        int fldId =0;  //字段Id
        string fldIds = "";//字段Ids
        bool hasEmptyId = false;
        bool hasCn = false;
        int headMark= 0;
        ESRtTableRepo rtp = new ESRtTableRepo();
        IDBAccessor useDba = dbaSrc == null ? m_oDba : dbaSrc;

        foreach (XmlElement t in rtts.ChildNodes)
        {
            tabId = Pubfunc.getNodeAttr(t, "id", 0);
            // headMark defaults to -1 when the attribute is absent. That value and the id list are
            // passed straight to the repository.
            headMark =Pubfunc.getNodeAttr(t, "headMark", -1);
            fldIds = "";
            hasCn = false;
            foreach (XmlElement f in t.ChildNodes)
            {
                fldId = Pubfunc.getNodeAttr(f, "id", 0);
                if (fldId == 0)
                {
                    hasEmptyId = true;
                }
                if (fldId != 0)
                {
                    fldIds = fldIds + "," + fldId.ToString();
                }
                if (Pubfunc.getNodeAttr(f, "name", "") == "cn")
                {
                    hasCn = true;
                }
            }

            if (string.IsNullOrEmpty(fldIds) == false)
            {
                // Drops the leading comma left by the accumulation, turning ",4,7" into "4,7".
                fldIds = fldIds.Substring(1);
            }
            // A useTrans attribute (which MergeRuleRtts writes as 0) overrides the default -1.
            // int.Parse throws if the attribute is not an integer.
            int useTrans = -1;
            if (t.HasAttribute("useTrans"))
            {
                useTrans = int.Parse(t.GetAttribute("useTrans"));
            }
            // The creation flag is true only for new-case and new-word rules. A false return
            // becomes an ESUserInputException, which ParseSpec and ApplyQry report as a user
            // error.
            if (!rtp.CreateTempTable(useDba, tabId, fldIds, m_tCaseInfo.KK, hasEmptyId, headMark, distinctFromSelf, m_sLocalDbKey, hasCn,
                ruleType == Enum_RuleType.eRuleNewCase || ruleType == Enum_RuleType.eRuleNewWord, useTrans, fromRules))
            {
                throw new ESUserInputException(rtp.ErrDescription);
            }
        }

    }

    void LoadUserInfo(int userId, bool refresh = false, string sesId = "")
    {
        // Fills m_dUserInfo for the user and session. refresh is true only when FillSpecText needs
        // values that may have changed.
        RulePubFunc.f_getUserInfo(ref m_dUserInfo, m_oDba, userId, refresh, sesId);
    }

    /// <summary>
    /// Removes the first and last character when the text starts with "{", so "{abc}" becomes
    /// "abc". Other text is returned as is, and null or empty gives "".
    /// </summary>
    string TrimBraces(string text)
    {
        if (string.IsNullOrEmpty(text))
        {
            return "";
        }

        string result = text;
        if (result.Substring(0, 1) == "{")
        {
            result = result.Substring(1, result.Length - 2);
        }

        return result;
    }

    /// <summary>
    /// Reads the current case's values for every record-field parameter in one pass. It looks up
    /// each field's table, type, length, decimals and encryption flag in the local ES_v_Rtfs view,
    /// builds one local table object "T&lt;id&gt;" per table with those fields, and reads the kk
    /// row. The values land in the dictionary keyed "F&lt;fieldId&gt;".
    /// </summary>
    void GetSimpleFldsV(XmlElement paramsEle, ref Dictionary<string, FldValue> values)
    {
        XmlNodeList rtfParams = paramsEle.SelectNodes(string.Format("*[@paramsymbol={0}]", (int)Enum_ParamType.esParamRtfId));
        if (rtfParams.Count == 0)
        {
            return;
        }

        Enum_ParamType symbol = Enum_ParamType.esParamRtfId;
        Enum_ExpDataType baseType = Enum_ExpDataType.esDTypeNone;
        string paramName = "";
        string desc = "";
        BOTable rtfs = new BOTable();
        rtfs.ConnectLocal(m_sLocalDbKey, "");
        rtfs.SetTableName("ES_v_Rtfs", "", "", "", "");
        rtfs.AddField("RttId", ESDataTypes.esInteger);
        rtfs.AddField("RtfId", ESDataTypes.esInteger);
        rtfs.AddField("BaseType", ESDataTypes.esInteger);
        rtfs.AddField("D", ESDataTypes.esInteger);
        rtfs.AddField("L", ESDataTypes.esInteger);
        rtfs.AddField("DataEncrypt", ESDataTypes.esInteger);

        bool first = true;
        int rtfId = 0;

        foreach (XmlElement param in rtfParams)
        {
            ReadParamAttrs(param, ref symbol, ref baseType, ref paramName, ref desc);
            // Takes the field id from the name without its first two characters and its last one,
            // so a name with F12 between single delimiters yields 12.
            rtfId = Int32.Parse(paramName.Substring(2, paramName.Length - 3));
            if (first)
            {
                // The first id starts an "in" filter and later ids extend it, so one query returns
                // every field.
                rtfs.SetFilter("RtfId", rtfId, "in");
                first = false;
            }
            else
            {
                rtfs.AddValue2Filter("RtfId", rtfId);
            }
        }

        // Ordering by RttId keeps each table's fields together. The loop below relies on that,
        // switching tables only when the table name changes.
        if (rtfs.GetList(true, "", "RttId", false) == false)
        {
            throw new ESProgException(rtfs.ErrDescription);
        }

        string tabName = "";
        string lastTabName = "";
        string fldName = "";
        FldValue fv = new FldValue();
        BOTable localTab = null;
        for (int row = 0; row < rtfs.RecordNum; row++)
        {
            tabName = "T" + rtfs.GetFldText("RttId", row);

            // A new table name first reads and stores the previous table's row, then starts a new
            // table object. The last table is handled after the loop.
            if (tabName != lastTabName)
            {
                if (localTab != null)
                {
                    localTab.SetFilter("kk", m_tCaseInfo.KK, "=");
                    localTab.GetOne();
                    foreach (BOFld fld in localTab.Flds.Values)
                    {
                        // Only fields named F... hold record values; the kk column and other
                        // system columns are skipped.
                        if (fld.FldName.Substring(0, 1) != "F")
                            continue;

                        fv = new FldValue();
                        fv.FldId = int.Parse(fld.FldName.Substring(1));
                        fv.DataType = fld.DataType;
                        // Fields flagged as encrypted go through DBHelper.DataEncryptSM4 before
                        // being stored.
                        fv.Value = fld.Encrypted ? DBHelper.DataEncryptSM4(fld.Value(0, false)) : fld.Value(0, false);
                        values.Add(fld.FldName, fv);
                    }
                }

                localTab = CreateLocalDt(tabName);
                lastTabName = tabName;
            }

            fldName = "F" + rtfs.GetFldText("RtfId", row);

            // Each field's database type comes from the view's base type, length (L) and decimals
            // (D). The last flag passes the DataEncrypt setting, which later drives the Encrypted
            // check.
            localTab.AddField(fldName, DBHelper.BaseType2DataType((CESEnum_BaseType)rtfs.GetFldValue<int>("BaseType", row),
                rtfs.GetFldValue<int>("L", row), rtfs.GetFldValue<int>("D", row)),
                "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false,
                rtfs.GetFldValue<int>("DataEncrypt", row) == 1);
        }

        // Flushes the last table. Unlike the in-loop flush, it uses GetList and throws on failure,
        // with the method's name in the message.
        if (localTab != null)
        {
            localTab.SetFilter("kk", m_tCaseInfo.KK, "=");
            if (localTab.GetList(false) == false)
            {
                throw new ESProgException("_getSimpleFldsV: " + localTab.ErrDescription);
            }

            foreach (BOFld fld in localTab.Flds.Values)
            {
                if (fld.FldName.Substring(0, 1) != "F")
                    continue;

                fv = new FldValue();
                fv.FldId = int.Parse(fld.FldName.Substring(1));
                fv.DataType = fld.DataType;
                fv.Value = fld.Encrypted ? DBHelper.DataEncryptSM4(fld.Value(0, false)):fld.Value(0, false);
                values.Add(fld.FldName, fv);
            }
        }
    }

    /// <summary>
    /// Missing paramsymbol and basetype attributes become -1 casts, and missing names become empty
    /// strings, so callers get values rather than exceptions.
    /// </summary>
    void ReadParamAttrs(XmlElement param, ref Enum_ParamType symbol, ref Enum_ExpDataType baseType, ref string paramName, ref string desc)
    {
        symbol = (Enum_ParamType)Pubfunc.getNodeAttr(param, "paramsymbol", -1);
        baseType = (Enum_ExpDataType)Pubfunc.getNodeAttr(param, "basetype", -1);
        paramName = Pubfunc.getNodeAttr(param, "paramname", "");
        desc = Pubfunc.getNodeAttr(param, "desc", "");
    }

    /// <summary>
    /// Numbers map to float and dates to date; strings, NText and every other type map to string.
    /// </summary>
    ESDataTypes ExpType2DataType(Enum_ExpDataType expType)
    {
        ESDataTypes dataType = ESDataTypes.esString;
        switch (expType)
        {
            case Enum_ExpDataType.esDTypeNum:
                dataType = ESDataTypes.esFloat;
                break;
            case Enum_ExpDataType.esDTypeString:
            case Enum_ExpDataType.esDTypeNText:
                dataType = ESDataTypes.esString;
                break;
            case Enum_ExpDataType.esDTypeDate:
                dataType = ESDataTypes.esDate;
                break;
            default:
                dataType = ESDataTypes.esString;
                break;
        }
        return dataType;
    }

    /// <summary>
    /// Shared document reused by GetSpecElement, getRepVar, GetRepVarInRules, PrepareRulesRtTables
    /// and GetCaxFieldsSql. Each LoadXml replaces its content. Elements created or cloned from it
    /// share its OwnerDocument, which is why MergeRuleRtts can append clones to an rtts built by
    /// CreateElement.
    /// </summary>
    XmlDocument m_oXmlDoc = new XmlDocument();
    /// <summary>
    /// A root named specs (in any case) holds one &lt;spec&gt; for each variant, chosen by usedb: 0
    /// for local, 1 otherwise. A missing variant returns null, which callers then dereference. Any
    /// other root is returned as the spec itself. Parse failures become ESUserInputException with
    /// the spec_error code.
    /// </summary>
    XmlElement GetSpecElement(string spec, bool forLocal = true)
    {
        try
        {
            m_oXmlDoc.LoadXml(spec);
            XmlElement root = m_oXmlDoc.DocumentElement;
            if (root.Name.ToLower() == "specs")
            {
                int sta = forLocal ? 0 : 1;
                XmlNode node = root.SelectSingleNode(string.Format("spec[@usedb={0}]", sta));
                return (XmlElement)node;
            }
            return root;
        }
        catch (Exception ex)
        {
            throw new ESUserInputException((int)SpecErr.spec_error, ex.Message);
        }
    }

    /// <summary>
    /// Copies the cax tables named under /spec/cax from the local file caxLocalDb into dbaDest. The
    /// path is rooted at &lt;spec&gt;, so a specs root or a spec without &lt;cax&gt; returns true
    /// and copies nothing. Failures record the error and return false instead of throwing.
    /// </summary>
    bool MakeCaxTab(IDBAccessor dbaDest, string spec, string caxLocalDb)
    {
        try
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(spec);
            XmlElement caxEle = (XmlElement)doc.SelectSingleNode("/spec/cax");
            if (caxEle == null)
            {
                return true;
            }

            int docType = Pubfunc.getNodeAttr(caxEle, "docType", 0);
            string caxDD = CaxFunc.GetCaxDD(docType);
            // The same document is reloaded with the cax data dictionary. caxEle was selected
            // before the reload and still supplies the t and f elements below.
            doc.LoadXml(caxDD);
            XmlElement ddRoot = doc.DocumentElement;
            XmlNodeList tabs = caxEle.SelectNodes("t");
            string tabName = "";
            string fldName = "";
            string sqlType = "";
            int fldLen = 0;
            ESDataTypes dataType = ESDataTypes.esString;
            foreach (XmlElement tabEle in tabs)
            {
                tabName = Pubfunc.getNodeAttr(tabEle, "name", "");
                BOTable table = new BOTable();
                table.SetTableName(CaxFunc.getCaxTabName_DB(tabName), CaxFunc.getLocCaxTabName(tabName, docType.ToString()), "", "", "");
                foreach (XmlElement fldEle in tabEle.SelectNodes("f"))
                {
                    fldName = Pubfunc.getNodeAttr(fldEle, "name", "");
                    // Field type, SQL type and length come from the data dictionary for this table
                    // and field name.
                    CaxFunc.getFieldInfo(tabName, fldName, ref dataType, ref sqlType, ref fldLen, ddRoot, 0);
                    table.AddField(fldName, dataType, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, sqlType, "", false, false, true, true, "", false, false, false);
                }

                table.ConnectLocal(caxLocalDb, caxLocalDb);
                if (!table.GetList(false, "", "", false, 0, false))
                {
                    SetErr(table.ErrInfo);
                    return false;
                }

                // The table joins dbaDest's transaction, is created there, and then receives the
                // rows read from the local file.
                table.JoinTrans(dbaDest);
                table.Create(true, -1);
                if (!table.Add2DB(-1, "", true, -1, false, true))
                {
                    SetErr(table.ErrInfo);
                    return false;
                }
            }

            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleAgent.makeCaxTab_: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Builds the five case_* table objects on the first call only. Every call clears their values
    /// and filters, so rows left from the previous rule are not written again.
    /// </summary>
    void PrepareLocalTables()
    {
        if (m_dLocalTables.Count == 0)
        {
            foreach (string name in new string[] { "case_dd", "case_dd_rf", "case_dd_v", "case_pic", "case_link" })
            {
                m_dLocalTables.Add(name, m_oLocalDB.GetLocalTable(name));
            }
        }

        foreach (BOTable table in m_dLocalTables.Values)
        {
            table.ClearValuesAndFilter();
        }
    }

    /// <summary>
    /// Opens the local-database accessor on first use and keeps it for later calls.
    /// </summary>
    IDBAccessor EnsureLocalDba()
    {
        if (m_oLocalDba == null)
        {
            m_oLocalDba = GetLocalDba(m_sLocalDbKey, "");
        }
        return m_oLocalDba;
    }

    /// <summary>
    /// Applies the current query rule to the case. It first prepares the data source (web API
    /// reader or procedure), reads the rows, and then, inside a local transaction, fills options,
    /// the simple table or the cross table, and copies pictures and links. It returns false with
    /// ErrInfo set on failure. needFill is true only after a successful fill.
    /// </summary>
    public bool ApplyQry(bool hasMatchRng, ref bool needFill, ref bool bFillNotMatched, ref string insBatch, ref bool expanded, ref int totalNo, bool expandThenReturn = false, int blankRowsCount = 0, string caxLocalDb = "", object caxCaller = null, int pageSize = 0, int pageNo = 0, bool getLinkFile = false)
    {
        // Starts as true so that the catch blocks skip the rollback, and so never touch
        // m_oLocalDba, when a failure happens before the local accessor is opened.
        bool inTrans = true;
        try
        {
            needFill = false;
            bFillNotMatched = false;
            insBatch = "";
            string spec = m_oRuleQry.RuleSpec;
            string preSpec = m_oRuleQry.m_oRuleSpec_TmpTabSql;
            if (m_oRuleQry.RuleType != Enum_RuleType.eRuleCaxQry)
            {
                // Cax tables are only built for cax query rules; other rule types never use the
                // caxLocalDb argument.
                caxLocalDb = "";
            }

            if (m_oRuleQry.RuleType == Enum_RuleType.eRuleWebApiReader)
            {
                // For a web API reader, an optional parameter query runs on a new server
                // connection, and its rows go to ExecWebApiRule, which loads the API result in
                // local-db mode before the main spec reads it. A using on a null recordset is
                // allowed, so the call also runs without parameter rows.
                IESRecordset rsParams = null;
                if (!string.IsNullOrEmpty(m_oRuleQry.m_oRuleSpec))
                {
                    string sql = "";
                    cESParams ps = new cESParams();
                    IDBAccessor srvDba = DBHelper.CreateDba(m_oConnState);
                    PrepareSql(m_oRuleQry.m_oRuleSpec, ref sql, ref ps, false, false, m_oRuleQry.DistinctFromSelf, srvDba, m_oRuleQry.RuleType);
                    sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false, false);
                    rsParams = srvDba.CommitQuery(sql, null, null, true);
                    DBHelper.CasePicLinkDownloadUrlEncryptSM3_rs(rsParams, "");
                }

                cESM esm = new cESM();
                esm.Connect(m_oConnState, "", "");
                using (rsParams)
                {
                    esm.ExecWebApiRule(rsParams, m_oRuleQry.RuleId, true, m_tCaseInfo.RcId, Enum_DataIn.eDataInLocalDB);
                }
            }
            else if (m_oRuleQry.RuleType == Enum_RuleType.eRuleProcedureQry)
            {
                // No procedure parameter rows means nothing to query: the method returns success
                // with needFill false.
                if (!PrepareProcParams(m_oRuleQry.m_oRuleSpec_Pro, m_oRuleQry.RuleId, m_oRuleQry.DistinctFromSelf, false))
                {
                    needFill = false;
                    return true;
                }

                string sql = "";
                cESParams ps = new cESParams();
                if (m_oDba.DBMSType != DBMSTypes.mssql2000)
                {
                    // Outside SQL Server 2000, the placeholder table name in the spec and pre-spec
                    // gets a six-digit random suffix, so each run uses its own table. The pre-spec
                    // SQL runs first, then the procedure's result rows are copied into that table.
                    string tmpTab = cRuleBase.cst_Tmp_ProcRecordsetTab_NotMS + Pubfunc.RandomNumber(6);
                    spec = spec.Replace(cRuleBase.cst_Tmp_ProcRecordsetTab_NotMS, tmpTab);
                    preSpec = preSpec.Replace(cRuleBase.cst_Tmp_ProcRecordsetTab_NotMS, tmpTab);
                    if (preSpec != "")
                    {
                        PrepareSql(preSpec, ref sql, ref ps, false, false, m_oRuleQry.DistinctFromSelf, m_oDba, m_oRuleQry.RuleType);
                        m_oDba.ExecSql(ref sql, ps);
                    }

                    if (m_oRuleQry.m_oRuleSpec_ExecSql != "")
                    {
                        PrepareSql(m_oRuleQry.m_oRuleSpec_ExecSql, ref sql, ref ps, false, false, m_oRuleQry.DistinctFromSelf, m_oDba, m_oRuleQry.RuleType);
                        sql = SqlHelper.MakeSql(sql, ps, m_oDba.DBMSType, "", false, false);
                        IESRecordset procRs = m_oDba.CommitQuery(sql, ps, null, false);
                        using (procRs)
                        {
                            if (!procRs.eof)
                            {
                                // Every row's columns are gathered, as strings, into one parameter
                                // set, which a single InsertTable call writes into the renamed
                                // table.
                                cESParams rowParams = new cESParams();
                                int idx = 0;
                                while (!procRs.eof)
                                {
                                    idx = 0;
                                    for (int i = 0; i < procRs.fieldCount; i++)
                                    {
                                        DBHelper.SetColObject(ref rowParams, procRs.get_fieldName(i), procRs.get_fields(i), ESDataTypes.esString, false, null, false, idx);
                                        idx++;
                                    }
                                    procRs.MoveNext();
                                }
                                m_oDba.InsertTable(tmpTab, rowParams);
                            }
                        }
                    }
                }
                else if (m_oRuleQry.m_oRuleSpec_ExecSql != "")
                {
                    // On SQL Server 2000 the placeholder's first character is replaced with #,
                    // making a session temp table name. The exec SQL then fills it directly.
                    string tmpTab = "#" + cRuleBase.cst_Tmp_ProcRecordsetTab.Substring(1) + Pubfunc.RandomNumber(6);
                    spec = spec.Replace(cRuleBase.cst_Tmp_ProcRecordsetTab, tmpTab);
                    string fillSpec = m_oRuleQry.m_oRuleSpec_ExecSql.Replace(cRuleBase.cst_Tmp_ProcRecordsetTab, tmpTab);
                    PrepareSql(fillSpec, ref sql, ref ps, false, false, m_oRuleQry.DistinctFromSelf, m_oDba, m_oRuleQry.RuleType);
                    sql = SqlHelper.MakeSql(sql, ps, m_oDba.DBMSType, "", false, false);
                    m_oDba.ExecSql(ref sql, ps);
                }
            }

            IESRecordset data = null;
            int rowCount = 0;
            // When match order applies, rn goes in front of any existing order by, so duplicate
            // matches come out grouped for FillCrossTable's renumbering.
            if (UseMatchOrder())
            {
                data = GetRecordset(spec, ref rowCount, pageSize, pageNo, "", "rn", caxLocalDb, true, true, false, true);
            }
            else
            {
                data = GetRecordset(spec, ref rowCount, pageSize, pageNo, "", "", caxLocalDb, false, false, false, true);
            }

            totalNo = rowCount;
            // No rows ends the rule before any local transaction is opened.
            if (data.rowCount == 0)
            {
                needFill = false;
                return true;
            }

            EnsureLocalDba();
            // Remembers whether a caller's transaction is already open, so only a transaction
            // begun here is committed or rolled back here.
            inTrans = m_oLocalDba.inTrans;
            if (!inTrans)
            {
                m_oLocalDba.BeginTrans();
            }

            PrepareLocalTables();
            m_oDestLocalTable = CreateDestLocalTable();
            string pics = "";
            string links = "";
            if (m_oRuleQry.FillOp == Enum_RuleFillOp.esFillOpSetOption || m_oRuleQry.FillOp == Enum_RuleFillOp.esFillOpEditOption)
            {
                FillOptions(data);
            }
            else if (m_oRuleQry.FillManner.DestTabStyle == CESEnum_TabStyle.simple)
            {
                FillSimpleTable(data, ref pics, ref links);
            }
            else
            {
                // Without a match operation, more rows than blank template rows means the
                // destination grows, which the caller learns through expanded.
                if (!m_oRuleQry.FillManner.HasMatchOp && data.rowCount > blankRowsCount)
                {
                    expanded = true;
                }

                // expandThenReturn only asks whether expansion is needed. It rolls back its own
                // transaction and returns with needFill still false.
                if (expandThenReturn && expanded)
                {
                    if (!inTrans && m_oLocalDba.inTrans)
                    {
                        m_oLocalDba.RollbackTrans();
                    }
                    return true;
                }

                FillCrossTable(data, ref expanded, ref pics, ref links, ref insBatch, ref bFillNotMatched);
            }

            // Pictures and links listed during the fill are grouped by source "server&catalog" and
            // copied into the local case tables from the database that holds them.
            if (!string.IsNullOrEmpty(pics) || !string.IsNullOrEmpty(links))
            {
                Dictionary<string, string> picsByDb = new Dictionary<string, string>();
                Dictionary<string, string> linksByDb = new Dictionary<string, string>();
                if (!string.IsNullOrEmpty(pics))
                {
                    GroupByDB(pics, ref picsByDb);
                }
                if (!string.IsNullOrEmpty(links))
                {
                    GroupByDB(links, ref linksByDb);
                }

                foreach (string key in picsByDb.Keys)
                {
                    ESCasePic casePic = new ESCasePic();
                    string server = key.Split('&')[0];
                    string catalog = key.Split('&')[1];
                    // Copies from the main connection when the key names it. Otherwise a
                    // connection is built that reuses the main login, token and port.
                    if (server == m_oConnState.server && catalog == m_oConnState.db)
                    {
                        casePic.Connect(m_oConnState, "", "");
                    }
                    else
                    {
                        CESTypeConnState otherConn = new CESTypeConnState();
                        // A server starting with ".\" or equal to dbServer is replaced by the main
                        // connection's server name before connecting.
                        if (server.StartsWith(".\\"))
                        {
                            server = m_oConnState.server;
                        }
                        if (server == m_oConnState.dbServer)
                        {
                            server = m_oConnState.server;
                        }
                        otherConn.server = server;
                        otherConn.db = catalog;
                        otherConn.assigned = m_oConnState.assigned;
                        otherConn.port = m_oConnState.port;
                        otherConn.loginInfo = m_oConnState.loginInfo;
                        otherConn.token = m_oConnState.token;
                        IDBAccessor otherDba = DBHelper.CreateDba(otherConn);
                        // When the other database has no ES_CasePic table, the copy falls back to
                        // the main connection.
                        if (DBHelper.TableExists(otherDba, "ES_CasePic"))
                        {
                            casePic.Connect(otherConn, "", "");
                        }
                        else
                        {
                            casePic.Connect(m_oConnState, "", "");
                        }
                    }

                    // Any failed copy records the error, rolls back this method's transaction, and
                    // stops without copying the remaining groups.
                    if (!casePic.CopyToLocal(m_oLocalDba, m_tCaseInfo.KK, picsByDb[key], true, false))
                    {
                        SetErr(casePic.ErrInfo);
                        if (!inTrans && m_oLocalDba.inTrans)
                        {
                            m_oLocalDba.RollbackTrans();
                        }
                        return false;
                    }
                }

                // Links follow the same grouping and connection choice as pictures, checking
                // ES_CaseLink instead. getLinkFile is turned on when the other database has that
                // table.
                foreach (string key in linksByDb.Keys)
                {
                    ESCasePic casePic = new ESCasePic();
                    string server = key.Split('&')[0];
                    string catalog = key.Split('&')[1];
                    if (server == m_oConnState.server && catalog == m_oConnState.db)
                    {
                        casePic.Connect(m_oConnState, "", "");
                    }
                    else
                    {
                        CESTypeConnState otherConn = new CESTypeConnState();
                        if (server.StartsWith(".\\"))
                        {
                            server = m_oConnState.server;
                        }
                        if (server == m_oConnState.dbServer)
                        {
                            server = m_oConnState.server;
                        }
                        otherConn.server = server;
                        otherConn.db = catalog;
                        otherConn.assigned = m_oConnState.assigned;
                        otherConn.port = m_oConnState.port;
                        otherConn.loginInfo = m_oConnState.loginInfo;
                        otherConn.token = m_oConnState.token;
                        IDBAccessor otherDba = DBHelper.CreateDba(otherConn);
                        if (DBHelper.TableExists(otherDba, "ES_CaseLink"))
                        {
                            getLinkFile = true;
                            casePic.Connect(otherConn, "", "");
                        }
                        else
                        {
                            casePic.Connect(m_oConnState, "", "");
                        }
                    }

                    if (!casePic.CopyToLocal(m_oLocalDba, m_tCaseInfo.KK, linksByDb[key], false, getLinkFile))
                    {
                        SetErr(casePic.ErrInfo);
                        if (!inTrans && m_oLocalDba.inTrans)
                        {
                            m_oLocalDba.RollbackTrans();
                        }
                        return false;
                    }
                }
            }

            bool ok = true;
            // ok carries the commit result only for a transaction opened here; inside a caller's
            // transaction the caller commits.
            if (!inTrans && m_oLocalDba.inTrans)
            {
                ok = m_oLocalDba.CommitTrans();
            }
            needFill = true;
            return ok;
        }
        catch (ESUserInputException ex)
        {
            if (!inTrans && m_oLocalDba.inTrans)
            {
                m_oLocalDba.RollbackTrans();
            }
            // User-input errors are reported with their message alone; other errors below also get
            // the stack trace.
            SetErr("Error in cRuleAgent.ApplyQry: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        catch (Exception ex)
        {
            if (!inTrans && m_oLocalDba.inTrans)
            {
                m_oLocalDba.RollbackTrans();
            }
            SetErr("Error in cRuleAgent.ApplyQry: " + ex.Message + "\n  StackTrace:  " + ex.StackTrace, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Evaluates a query rule without filling anything and returns its rows, unpaged. A web API
    /// reader still runs its API call first, so the rows reflect the data it loads.
    /// </summary>
    public IESRecordset TestRuleQry(cRuleQry rule)
    {
        string spec = rule.RuleSpec;
        if (rule.RuleType == Enum_RuleType.eRuleWebApiReader)
        {
            IESRecordset rsParams = null;
            if (!string.IsNullOrEmpty(rule.m_oRuleSpec))
            {
                string sql = "";
                cESParams ps = new cESParams();
                IDBAccessor srvDba = DBHelper.CreateDba(m_oConnState);
                PrepareSql(rule.m_oRuleSpec, ref sql, ref ps, false, false, rule.DistinctFromSelf, srvDba, rule.RuleType);
                sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false, false);
                rsParams = srvDba.CommitQuery(sql, null, null, true);
            }

            cESM esm = new cESM();
            esm.Connect(m_oConnState, "", "");
            using (rsParams)
            {
                esm.ExecWebApiRule(rsParams, rule.RuleId, true, m_tCaseInfo.RcId, Enum_DataIn.eDataInLocalDB);
            }
        }

        int totalRowCount = 0;
        return GetRecordset(spec, ref totalRowCount, 0, 1, "", "", "", false, false, false, rule.DistinctFromSelf);
    }

    /// <summary>
    /// Computes the procedure argument string stored in m_tCaseInfo.ProcParams, which FillParams
    /// binds for the procedure-parameters symbol. An empty spec succeeds with empty parameters. A
    /// parameter query with no rows returns false, which callers treat as nothing to run.
    /// </summary>
    bool PrepareProcParams(string paramSpec, string ruleId, bool distinctFromSelf, bool fromServer = false)
    {
        IESRecordset rs = null;
        m_tCaseInfo.ProcParams = "";
        if (!string.IsNullOrEmpty(paramSpec))
        {
            string sql = "";
            cESParams ps = new cESParams();
            IDBAccessor srvDba = DBHelper.CreateDba(m_oConnState);
            PrepareSql(paramSpec, ref sql, ref ps, false, false, distinctFromSelf, srvDba, Enum_RuleType.eRuleQry);
            sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false, false);
            rs = srvDba.CommitQuery(sql, null, null, true);
            if (rs.eof)
            {
                return false;
            }

            // Decrypts the parameter rows and applies the download-URL transform before the
            // procedure reads its argument values from them.
            DBHelper.DataDecryptSM4_rs(rs, "");
            DBHelper.CasePicLinkDownloadUrlEncryptSM3_rs(rs, "");
            cRuleProcedure proc;
            // The procedure definition is loaded once per rule id, from the server when fromServer
            // is set and from the local database otherwise. It is kept in m_oProcedures, where
            // later fills read its parameter set.
            if (m_oProcedures.ContainsKey(ruleId))
            {
                proc = m_oProcedures.Item(ruleId);
            }
            else
            {
                cRuleProceduresRepo repo = new cRuleProceduresRepo();
                if (fromServer)
                {
                    repo.Connect(st, "", "");
                }
                else
                {
                    repo.ConnectLocal(m_sLocalDbKey, "");
                }
                proc = repo.GetOne(ruleId);
                proc.DBMSType2 = DBMSType2;
                m_oProcedures.Add(proc.RuleId, proc, 0);
            }

            using (rs)
            {
                m_tCaseInfo.ProcParams = proc._getProcedureParamValues(rs);
            }
        }
        return true;
    }

    /// <summary>
    /// Splits a list of "realDb|item" entries and groups the items by database. For example,
    /// "s&amp;d|p1" + separator + "|p2" gives key "s&amp;d" with "p1" and, for the empty key, the
    /// current server and database with "p2". Later items for an existing key are added through
    /// f_appItemToList with a comma.
    /// </summary>
    void GroupByDB(string items, ref Dictionary<string, string> byDb)
    {
        string[] arr = items.Split(new string[] { cst_sFillItemSplitChar }, StringSplitOptions.None);
        for (int i = 0; i < arr.Length; i++)
        {
            string key = arr[i].Split('|')[0];
            string value = arr[i].Split('|')[1];
            if (string.IsNullOrEmpty(key))
            {
                key = m_oConnState.server + "&" + m_oConnState.db;
            }

            if (byDb.ContainsKey(key))
            {
                string list = byDb[key];
                Pubfunc.f_appItemToList(value, ref list, ",", false);
                byDb[key] = list;
            }
            else
            {
                byDb.Add(key, value);
            }
        }
    }

    /// <summary>
    /// Match order applies when the fill has a match operation, except for a cross table whose
    /// first head mark index is 0; those rows are placed by cell instead. CreateDestLocalTable and
    /// FillOptions test the same cross-by-head condition.
    /// </summary>
    bool UseMatchOrder()
    {
        if (!m_oRuleQry.FillManner.HasMatchOp)
        {
            return false;
        }
        if (m_oRuleQry.FillManner.DestTabStyle == CESEnum_TabStyle.cross && m_oRuleQry.FillManner.GetFirstHeadMarkIndex() == 0)
        {
            return false;
        }
        return true;
    }

    /// <summary>
    /// Replaces the case's rows in the destination local table with the recordset. Parameters are
    /// laid out by column: position 0 is kk, then each data column except _rowNum and ord_*
    /// columns, then mark. Without a match operation or picture and link fields, the whole
    /// recordset is bulk-saved instead. When match order applies, it also renumbers rn and reports
    /// inserted groups in insBatch.
    /// </summary>
    void FillCrossTable(IESRecordset rs, ref bool expanded, ref string pics, ref string links, ref string insBatch, ref bool fillNotMatched)
    {
        m_oDestLocalTable.JoinTrans(m_oLocalDba);
        m_oDestLocalTable.ClearFilter();
        m_oDestLocalTable.SetFilter("kk", m_tCaseInfo.KK, "=");
        // Removes the case's previous rows first, so the fill replaces rather than adds.
        if (!m_oDestLocalTable.Delete(true, 0, -1))
        {
            throw new ESProgException(m_oDestLocalTable.ErrDescription);
        }

        BOTable casePic = m_dLocalTables["case_pic"];
        casePic.JoinTrans(m_oLocalDba);
        BOTable caseLink = m_dLocalTables["case_link"];
        caseLink.JoinTrans(m_oLocalDba);
        string fldName = "";
        int picRow = 0;
        int linkRow = 0;
        object value = null;
        int rn = 0;
        int lastRn = 0;
        int dupCount = 0;
        int groupCount = 0;
        int groupStart = 0;
        bool matchOrder = UseMatchOrder();
        bool hasNotMatched = false;
        int notMatchedCount = 0;
        cESParams ps = new cESParams();
        bool inTrans = m_oLocalDba.inTrans;
        if (!inTrans)
        {
            m_oLocalDba.BeginTrans();
        }

        int col = 0;
        int fieldCount = rs.fieldCount;
        List<ESRuleQry_FillItem> fillItems = new List<ESRuleQry_FillItem>();
        List<ESDataTypes> types = new List<ESDataTypes>();
        List<string> names = new List<string>();
        // Each parameter is sized to the recordset's row count, and the values set in the loop
        // below go to the table in one InsertTable call.
        ps.InitParam(0, "kk", ESDataTypes.esString, rs.rowCount);
        // The null item and string type at position 0 stand for kk, so fillItems[col] and
        // types[col] line up with the parameter positions used in the row loop.
        fillItems.Add(null);
        types.Add(ESDataTypes.esString);
        string ordFlds = "";
        try
        {
            bool hasPicOrLink = false;
            for (int i = 0; i < fieldCount; i++)
            {
                fldName = rs.get_fieldName(i);
                names.Add(fldName);
                if (fldName == "_rowNum")
                {
                    continue;
                }

                // ord_* columns only drive ordering: their names go to ordFlds for the bulk save
                // and they get no parameter.
                if (fldName.StartsWith("ord_"))
                {
                    Pubfunc.f_appItemToList(fldName, ref ordFlds, ",", false);
                    continue;
                }

                col++;
                ESDataTypes fieldType = rs.get_fieldType(i);
                // Blob columns are bound as strings.
                ps.InitParam(col, fldName, fieldType == ESDataTypes.esBlob ? ESDataTypes.esString : fieldType, rs.rowCount);
                ESRuleQry_FillItem item = m_oRuleQry.FillManner.Item(fldName);
                fillItems.Add(item);
                types.Add(fieldType);
                if (item != null && (item.BaseType == CESEnum_BaseType.esBaseTypeLink || item.BaseType == CESEnum_BaseType.esBaseTypePic))
                {
                    hasPicOrLink = true;
                }
            }

            // The bulk path decrypts and transforms the whole recordset and saves it under the
            // case key, ordered by the ord_* columns. No picture or link rows arise on this path.
            if (!m_oRuleQry.FillManner.HasMatchOp && !hasPicOrLink)
            {
                DBHelper.DataDecryptSM4_rs(rs, "");
                DBHelper.CasePicLinkDownloadUrlEncryptSM3_rs(rs, "");
                if (!m_oLocalDba.SaveIntoLocalDB(rs, m_oDestLocalTable.TableName, m_tCaseInfo.KK, ordFlds))
                {
                    throw new Exception(m_oLocalDba.errDescription);
                }
                if (!inTrans)
                {
                    m_oLocalDba.CommitTrans();
                }
                return;
            }

            col++;
            // mark is the last parameter position, after all data columns.
            ps.InitParam(col, "mark", ESDataTypes.esInteger, rs.rowCount);
            while (!rs.eof)
            {
                col = 0;
                ps.SetText(col, "kk", m_tCaseInfo.KK, false, false, null);
                for (int i = 0; i < fieldCount; i++)
                {
                    fldName = names[i];
                    if (fldName == "_rowNum" || fldName.StartsWith("ord_"))
                    {
                        continue;
                    }

                    col++;
                    if (fldName == "rn")
                    {
                        rn = rs.get_fieldsInt("rn", 0);
                        if (rn == 0)
                        {
                            hasNotMatched = true;
                            notMatchedCount++;
                        }
                        if (matchOrder)
                        {
                            if (rn == lastRn)
                            {
                                dupCount++;
                                groupCount++;
                            }
                            else
                            {
                                if (groupStart != 0 && groupCount > 0)
                                {
                                    // A group is reported as "start:count" only when it had
                                    // duplicates and a nonzero start, and only once the next rn
                                    // begins. The group still open at the end is reported after
                                    // the loop.
                                    Pubfunc.f_appItemToList(groupStart.ToString() + ":" + groupCount.ToString(), ref insBatch, ",", false);
                                }
                                groupCount = 0;
                                groupStart = rn + dupCount - notMatchedCount;
                            }
                            lastRn = rn;
                        }
                        DBHelper.SetCol(ref ps, "rn", rn + dupCount - notMatchedCount, ESDataTypes.esInteger, false, null, false, col);
                    }
                    else
                    {
                        // types[col] holds the recordset's own type for this column, so blob
                        // columns fall through to the text branch.
                        ESDataTypes fieldType = types[col];
                        if (rs.get_fieldIsNull(i))
                        {
                            ps.SetNull(col, fldName, fieldType);
                        }
                        else if (fieldType == ESDataTypes.esDate)
                        {
                            ps.SetDate(col, fldName, rs.get_fieldsDate(i, default(DateTime)), false, null);
                        }
                        else if (fieldType == ESDataTypes.esFloat)
                        {
                            ps.SetDouble(col, fldName, rs.get_fieldsDouble(i, 0d), false, null);
                        }
                        else if (fieldType == ESDataTypes.esInteger)
                        {
                            ps.SetInt(col, fldName, rs.get_fieldsInt(i, 0), false, null);
                        }
                        else
                        {
                            bool isPicOrLink = false;
                            if (fillItems[col] != null)
                            {
                                CESEnum_BaseType baseType = fillItems[col].BaseType;
                                if (baseType == CESEnum_BaseType.esBaseTypePic || baseType == CESEnum_BaseType.esBaseTypeLink)
                                {
                                    isPicOrLink = true;
                                }
                            }

                            if (!isPicOrLink)
                            {
                                // Ordinary string values are decrypted and URL-transformed before
                                // binding. Other text types are bound as read.
                                value = rs.get_fieldsText(i, null);
                                if (rs.get_fieldType(i) == ESDataTypes.esString)
                                {
                                    value = DBHelper.DataDecryptSM4(value);
                                    value = DBHelper.CasePicLinkDownloadUrlEncryptSM3(value);
                                }
                                ps.SetText(col, fldName, value.ToString(), false, false, null);
                            }
                            else
                            {
                                // Picture and link columns go through GetFillValue, which also
                                // adds case_pic or case_link rows and extends pics or links.
                                value = GetFillValue(rs, i, ref picRow, ref linkRow, ref pics, ref links);
                                DBHelper.SetColObject(ref ps, fldName, value, fieldType, false, null, false, col);
                            }
                        }
                    }

                }
                col++;
                // mark is 1 only for matched rows (rn > 0) of a fill with a match operation.
                ps.SetInt(col, "mark", m_oRuleQry.FillManner.HasMatchOp && rn > 0 ? 1 : 0, false, null);
                rs.MoveNext();
            }

            if (groupStart != 0 && groupCount > 0)
            {
                Pubfunc.f_appItemToList(groupStart.ToString() + ":" + groupCount.ToString(), ref insBatch, ",", false);
            }

            m_oLocalDba.InsertTable(m_oDestLocalTable.TableName, ps, "", "", 1);
            if (!inTrans)
            {
                m_oLocalDba.CommitTrans();
            }
        }
        catch (Exception ex)
        {
            if (!inTrans && m_oLocalDba.inTrans)
            {
                m_oLocalDba.RollbackTrans();
            }
            // Rolls back only a transaction opened here and rethrows as ESProgException with the
            // original message.
            throw new ESProgException(ex.Message);
        }

        Pubfunc.debug_log("after m_oDestLocalTable.Add2DB", "");
        // Picture and link rows collected during the loop are written after the destination rows.
        if (!casePic.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(casePic.ErrDescription);
        }
        if (!caseLink.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(caseLink.ErrDescription);
        }

        // Because && binds tighter than ||, expansion is reported when match order produced
        // duplicates, or when unmatched rows exist and the fill also writes unmatched rows.
        if (matchOrder && dupCount > 0 || m_oRuleQry.FillManner.FillIfNotMatch && hasNotMatched)
        {
            expanded = true;
        }
        if (m_oRuleQry.FillManner.FillIfNotMatch && hasNotMatched)
        {
            fillNotMatched = true;
        }
    }

    /// <summary>
    /// Row-by-row form of FillCrossTable. It uses the same rn renumbering and insBatch reporting
    /// but sets each value on the table object and writes with Add2DB. It skips only _rowNum, sends
    /// every other column, ord_* included, through GetFillValue, and sets mark only on matched
    /// rows.
    /// </summary>
    void FillCrossTableByRows(IESRecordset rs, ref bool expanded, ref string pics, ref string links, ref string insBatch, ref bool fillNotMatched)
    {
        m_oDestLocalTable.JoinTrans(m_oLocalDba);
        m_oDestLocalTable.ClearFilter();
        m_oDestLocalTable.SetFilter("kk", m_tCaseInfo.KK, "=");
        if (!m_oDestLocalTable.Delete(true, 0, -1))
        {
            throw new ESProgException(m_oDestLocalTable.ErrDescription);
        }

        BOTable casePic = m_dLocalTables["case_pic"];
        casePic.JoinTrans(m_oLocalDba);
        BOTable caseLink = m_dLocalTables["case_link"];
        caseLink.JoinTrans(m_oLocalDba);
        string fldName = "";
        int picRow = 0;
        int linkRow = 0;
        object value = null;
        int row = 0;
        int rn = 0;
        int lastRn = 0;
        int dupCount = 0;
        int groupCount = 0;
        int groupStart = 0;
        bool matchOrder = UseMatchOrder();
        bool hasNotMatched = false;
        int notMatchedCount = 0;
        while (!rs.eof)
        {
            SetFld(m_oDestLocalTable, "kk", m_tCaseInfo.KK, row);
            for (int i = 0; i < rs.fieldCount; i++)
            {
                fldName = rs.get_fieldName(i);
                if (fldName == "_rowNum")
                {
                    continue;
                }

                if (fldName == "rn")
                {
                    rn = rs.get_fieldsInt("rn", 0);
                    if (rn == 0)
                    {
                        hasNotMatched = true;
                        notMatchedCount++;
                    }
                    if (matchOrder)
                    {
                        if (rn == lastRn)
                        {
                            dupCount++;
                            groupCount++;
                        }
                        else
                        {
                            if (groupStart != 0 && groupCount > 0)
                            {
                                Pubfunc.f_appItemToList(groupStart.ToString() + ":" + groupCount.ToString(), ref insBatch, ",", false);
                            }
                            groupCount = 0;
                            groupStart = rn + dupCount - notMatchedCount;
                        }
                        lastRn = rn;
                    }
                    SetFld(m_oDestLocalTable, "rn", rn + dupCount - notMatchedCount, row);
                    if (m_oRuleQry.FillManner.HasMatchOp && rn > 0)
                    {
                        SetFld(m_oDestLocalTable, "mark", 1, row);
                    }
                }
                else
                {
                    value = GetFillValue(rs, i, ref picRow, ref linkRow, ref pics, ref links);
                    SetFld(m_oDestLocalTable, fldName, value, row);
                }
            }
            rs.MoveNext();
            row++;
        }

        if (groupStart != 0 && groupCount > 0)
        {
            Pubfunc.f_appItemToList(groupStart.ToString() + ":" + groupCount.ToString(), ref insBatch, ",", false);
        }

        Pubfunc.debug_log("before m_oDestLocalTable.Add2DB", "");
        if (!m_oDestLocalTable.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(m_oDestLocalTable.ErrDescription);
        }
        Pubfunc.debug_log("after m_oDestLocalTable.Add2DB", "");
        if (!casePic.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(casePic.ErrDescription);
        }
        if (!caseLink.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(caseLink.ErrDescription);
        }

        if (matchOrder && dupCount > 0 || m_oRuleQry.FillManner.FillIfNotMatch && hasNotMatched)
        {
            expanded = true;
        }
        if (m_oRuleQry.FillManner.FillIfNotMatch && hasNotMatched)
        {
            fillNotMatched = true;
        }
    }

    /// <summary>
    /// Sets one field value on a table row with the fixed flags used by every fill in this class.
    /// </summary>
    void SetFld(BOTable table, string fldName, object value, int row)
    {
        table.SetFldValue(fldName, value, row, false, null, Enum_FldValueState.normal, true, false, true);
    }

    /// <summary>
    /// Writes drop-down options instead of cell values. Each distinct box name gets one case_dd row
    /// and one case_dd_rf row, after the box's old rows are deleted, and each recordset row adds
    /// one case_dd_v value. The target field is the first fill item that is not a match-with item.
    /// </summary>
    void FillOptions(IESRecordset rs)
    {
        int rtfId = 0;
        string fldName = "";
        CESEnum_SpecialBaseType specialType = default(CESEnum_SpecialBaseType);
        CESEnum_BaseType baseType = CESEnum_BaseType.esBaseTypeNum;
        BOTable caseDD = m_dLocalTables["case_dd"];
        BOTable caseDDRf = m_dLocalTables["case_dd_rf"];
        BOTable caseDDV = m_dLocalTables["case_dd_v"];
        caseDD.JoinTrans(m_oLocalDba);
        caseDDRf.JoinTrans(m_oLocalDba);
        caseDDV.JoinTrans(m_oLocalDba);
        foreach (ESRuleQry_FillItem item in m_oRuleQry.FillManner)
        {
            if (item.Op != Enum_RuleFillOp.esFillOpMatchWith)
            {
                rtfId = item.RtfIdDest;
                baseType = item.BaseType;
                fldName = item.FldName;
                specialType = item.SpecialBaseType;
                break;
            }
        }

        Dictionary<string, string> done = new Dictionary<string, string>();
        // Box names look like r_<destTable>_<field>. With a match operation, _<rn> is added, plus
        // _<cn> for cross-by-head tables. For example, a match on rn 3 and cn 2 gives r_D_F_3_2.
        // Without a match, all rows share one box, with rn and cn left at 0.
        string cboPrefix = string.Format("r_{0}_{1}", m_oRuleQry.FillManner.DtNameDest, fldName);
        string cboName = cboPrefix;
        bool byCell = false;
        bool hasMatchOp = m_oRuleQry.FillManner.HasMatchOp;
        if (hasMatchOp && m_oRuleQry.FillManner.DestTabStyle == CESEnum_TabStyle.cross && m_oRuleQry.FillManner.GetFirstHeadMarkIndex() == 0)
        {
            byCell = true;
        }

        int rn = 0;
        int cn = 0;
        int ddRow = 0;
        int vRow = 0;
        string text = "";
        object raw = null;
        while (!rs.eof)
        {
            if (hasMatchOp)
            {
                rn = rs.get_fieldsInt("rn", 0);
                cboName = cboPrefix + "_" + rn;
                if (byCell)
                {
                    cn = rs.get_fieldsInt("cn", 0);
                    cboName = cboName + "_" + cn;
                }
            }

            // Old rows are cleared only the first time a box name appears, so values for the same
            // box collect in one list.
            if (!done.ContainsKey(cboName))
            {
                done.Add(cboName, cboName);
                caseDDRf.SetFilter("kk", m_tCaseInfo.KK, "=");
                caseDDRf.SetFilter("rtfId", rtfId, "=");
                if (hasMatchOp)
                {
                    caseDDRf.SetFilter("rn", rn, "=");
                    caseDDRf.SetFilter("cn", cn, "=");
                }
                if (!caseDDRf.Delete(true, 0, -1))
                {
                    throw new ESProgException(caseDDRf.ErrDescription);
                }

                caseDD.SetFilter("kk", m_tCaseInfo.KK, "=");
                caseDD.SetFilter("cboName", cboName, "=");
                if (!caseDD.Delete(true, 0, -1))
                {
                    throw new ESProgException(caseDD.ErrDescription);
                }

                caseDDV.SetFilter("kk", m_tCaseInfo.KK, "=");
                caseDDV.SetFilter("cboName", cboName, "=");
                if (!caseDDV.Delete(true, 0, -1))
                {
                    throw new ESProgException(caseDDV.ErrDescription);
                }

                SetFld(caseDD, "kk", m_tCaseInfo.KK, ddRow);
                SetFld(caseDD, "cboName", cboName, ddRow);
                SetFld(caseDD, "colOnSheet", 0, ddRow);
                SetFld(caseDD, "ddType", 1, ddRow);
                SetFld(caseDD, "canEdit", m_oRuleQry.FillOp == Enum_RuleFillOp.esFillOpEditOption ? 1 : 0, ddRow);
                SetFld(caseDD, "baseType", (int)baseType, ddRow);
                SetFld(caseDD, "waiting", 1, ddRow);
                SetFld(caseDD, "SpecialBaseType", (int)specialType, ddRow);
                SetFld(caseDDRf, "kk", m_tCaseInfo.KK, ddRow);
                SetFld(caseDDRf, "cboName", cboName, ddRow);
                SetFld(caseDDRf, "rtfId", rtfId, ddRow);
                SetFld(caseDDRf, "rttId", m_oRuleQry.FillManner.RttIdDest, ddRow);
                SetFld(caseDDRf, "rn", rn, ddRow);
                SetFld(caseDDRf, "cn", cn, ddRow);
                ddRow++;
            }

            SetFld(caseDDV, "kk", m_tCaseInfo.KK, vRow);
            SetFld(caseDDV, "cboName", cboName, vRow);
            // Reads the option value from the column F<rtfId>. Date options keep the text before
            // the first space and time options the text after it, so "D T" gives "D" or "T". Other
            // string values are decrypted.
            raw = rs.get_fields("F" + rtfId);
            text = raw == null ? "" : raw.ToString();
            if (specialType == CESEnum_SpecialBaseType.date || specialType == CESEnum_SpecialBaseType.time)
            {
                if (specialType == CESEnum_SpecialBaseType.date && !string.IsNullOrEmpty(text))
                {
                    text = text.Split(' ')[0];
                }
                else if (specialType == CESEnum_SpecialBaseType.time && !string.IsNullOrEmpty(text))
                {
                    text = text.Split(' ')[1];
                }
            }
            else
            {
                if (rs.get_fieldType("F" + rtfId) == ESDataTypes.esString)
                {
                    text = DBHelper.DataDecryptSM4(text);
                }
            }
            SetFld(caseDDV, "v", text, vRow);
            vRow++;
            rs.MoveNext();
        }

        // Writes the three option tables after all rows are built; the caller's transaction holds
        // them together.
        if (!caseDD.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(caseDD.ErrDescription);
        }
        if (!caseDDRf.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(caseDDRf.ErrDescription);
        }
        if (!caseDDV.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(caseDDV.ErrDescription);
        }
    }

    /// <summary>
    /// Updates the case's single row in the destination table. Only the first recordset row is
    /// read, since the loop walks columns without moving rows. Only columns named in the fill set
    /// are updated, matched on kk. Procedure rules without their own fill items use the procedure's
    /// parameter fill items.
    /// </summary>
    void FillSimpleTable(IESRecordset rs, ref string pics, ref string links)
    {
        m_oDestLocalTable.JoinTrans(m_oLocalDba);
        // Puts kk on row 0, since Update2DB below matches on kk.
        m_oDestLocalTable.SetFldValue("kk", m_tCaseInfo.KK, m_tCaseInfo.KK, 0, null, Enum_FldValueState.normal, true, false);
        BOTable casePic = m_dLocalTables["case_pic"];
        casePic.JoinTrans(m_oLocalDba);
        BOTable caseLink = m_dLocalTables["case_link"];
        caseLink.JoinTrans(m_oLocalDba);
        string fldName = "";
        int picRow = 0;
        int linkRow = 0;
        string updFlds = "";
        object value = null;
        ESRuleQry_FillSet fillSet = m_oRuleQry.FillManner;
        if (m_oRuleQry.RuleType == Enum_RuleType.eRuleProcedureQry && m_oRuleQry.FillManner.Count == 0)
        {
            fillSet = m_oProcedures.Item(m_oRuleQry.RuleId).ParamSet.GetFillItems();
        }

        for (int i = 0; i < rs.fieldCount; i++)
        {
            fldName = rs.get_fieldName(i);
            if (fillSet.ContainsKey(fldName))
            {
                value = GetFillValue(rs, i, ref picRow, ref linkRow, ref pics, ref links);
                Pubfunc.f_appItemToList(fldName, ref updFlds, ",", false);
                SetFld(m_oDestLocalTable, fldName, value, 0);
            }
        }

        if (!m_oDestLocalTable.Update2DB(-1, "kk", updFlds))
        {
            throw new ESProgException(m_oDestLocalTable.ErrDescription);
        }
        if (!casePic.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(casePic.ErrDescription);
        }
        if (!caseLink.Add2DB(-1, "", true, -1, false, true))
        {
            throw new ESProgException(caseLink.ErrDescription);
        }
    }

    /// <summary>
    /// Adds one case_pic row for a picture name and advances the shared row counter. An empty name
    /// adds nothing. For a simple destination table, the case's earlier pictures for the same field
    /// are deleted first, so the field keeps one picture.
    /// </summary>
    void AddCasePic(ref int row, string name, string path, string picType, int rtfId, int sheetId, int r, int c)
    {
        if (string.IsNullOrEmpty(name))
        {
            return;
        }

        BOTable casePic = m_dLocalTables["case_pic"];
        if (m_oRuleQry.FillManner.DestTabStyle == CESEnum_TabStyle.simple)
        {
            casePic.SetFilter("kk", m_tCaseInfo.KK, "=");
            casePic.SetFilter("rtfId", rtfId, "=");
            if (!casePic.Delete(true, 0, -1))
            {
                throw new ESProgException(casePic.ErrDescription);
            }
        }

        SetFld(casePic, "kk", m_tCaseInfo.KK, row);
        SetFld(casePic, "no", "", row);
        SetFld(casePic, "state", 1, row);
        SetFld(casePic, "name", name, row);
        SetFld(casePic, "type", picType, row);
        SetFld(casePic, "path", path, row);
        SetFld(casePic, "rtfId", rtfId, row);
        SetFld(casePic, "sh", sheetId, row);
        SetFld(casePic, "r", 0, row);
        SetFld(casePic, "c", 0, row);
        row = row + 1;
    }

    /// <summary>
    /// Link version of AddCasePic. The stored path is always empty, and for simple tables the
    /// field's earlier links are removed first.
    /// </summary>
    void AddCaseLink(ref int row, string name, int rtfId, int sheetId, int r, int c)
    {
        if (string.IsNullOrEmpty(name))
        {
            return;
        }

        BOTable caseLink = m_dLocalTables["case_link"];
        if (m_oRuleQry.FillManner.DestTabStyle == CESEnum_TabStyle.simple)
        {
            caseLink.SetFilter("kk", m_tCaseInfo.KK, "=");
            caseLink.SetFilter("rtfId", rtfId, "=");
            if (!caseLink.Delete(true, 0, -1))
            {
                throw new ESProgException(caseLink.ErrDescription);
            }
        }

        SetFld(caseLink, "kk", m_tCaseInfo.KK, row);
        SetFld(caseLink, "no", "", row);
        SetFld(caseLink, "state", 1, row);
        SetFld(caseLink, "name", name, row);
        SetFld(caseLink, "rtfId", rtfId, row);
        SetFld(caseLink, "sh", sheetId, row);
        SetFld(caseLink, "r", 0, row);
        SetFld(caseLink, "c", 0, row);
        SetFld(caseLink, "path", "", row);
        row = row + 1;
    }

    /// <summary>
    /// Returns the value to store for one recordset column, after decrypting and transforming
    /// strings. Non-fill columns return that value. A picture field returns its picture name, after
    /// adding a case_pic row and, for non-blob values, a "realDb|name" entry in pics. A link field
    /// returns its text, after adding a case_link row and a links entry.
    /// </summary>
    object GetFillValue(IESRecordset rs, int col, ref int picRow, ref int linkRow, ref string pics, ref string links)
    {
        string realDb = "";
        string fldName = rs.get_fieldName(col);
        object value = rs.get_fields(col);
        if (rs.get_fieldType(col) == ESDataTypes.esString)
        {
            value = DBHelper.DataDecryptSM4(value);
            value = DBHelper.CasePicLinkDownloadUrlEncryptSM3(value);
        }

        ESRuleQry_FillSet fillSet = m_oRuleQry.FillManner;
        if (m_oRuleQry.RuleType == Enum_RuleType.eRuleProcedureQry && m_oRuleQry.FillManner.Count == 0)
        {
            fillSet = m_oProcedures.Item(m_oRuleQry.RuleId).ParamSet.GetFillItems();
        }

        if (!fillSet.ContainsKey(fldName))
        {
            return value;
        }

        ESRuleQry_FillItem item = fillSet.Item(fldName);
        CESEnum_BaseType baseType = item.BaseType;
        if (baseType == CESEnum_BaseType.esBaseTypePic)
        {
            string name = "";
            string path = "";
            string picType = item.PicType;
            ReadPic(rs, col, ref picType, ref name, ref path);
            AddCasePic(ref picRow, name, path, picType, item.RtfIdDest, item.SheetId, 0, 0);
            // Blob pictures are already written to a file by ReadPic, so only named pictures need
            // a later copy from their source database.
            if (rs.get_fieldType(col) != ESDataTypes.esBlob)
            {
                GetPicOrLinkRealDB(item, ref realDb);
                Pubfunc.f_appItemToList(realDb + "|" + name, ref pics, cst_sFillItemSplitChar, false);
            }
            return name;
        }

        if (baseType == CESEnum_BaseType.esBaseTypeLink)
        {
            // A blob link column yields null and adds no link row; an empty link is returned as
            // is.
            if (rs.get_fieldType(col) == ESDataTypes.esBlob)
            {
                return null;
            }

            string link = rs.get_fieldsText(col, null);
            if (link == "")
            {
                return link;
            }

            AddCaseLink(ref linkRow, link, item.RtfIdDest, item.SheetId, 0, 0);
            GetPicOrLinkRealDB(item, ref realDb);
            Pubfunc.f_appItemToList(realDb + "|" + link, ref links, cst_sFillItemSplitChar, false);
            return link;
        }

        return value;
    }

    /// <summary>
    /// Finds the source database of a picture or link from the fill item's expression
    /// "Table.Field". Expressions with more than two dot parts give an empty result, meaning the
    /// current database. Results are cached by table name. A table with a data source id yields
    /// "DataSrc&amp;Catalog", the format GroupByDB splits on "&amp;".
    /// </summary>
    void GetPicOrLinkRealDB(ESRuleQry_FillItem item, ref string realDb)
    {
        try
        {
            string[] parts = item.Expr.Split('.');
            if (parts.Length > 2)
            {
                realDb = "";
                return;
            }

            string tabName = parts[0];
            if (m_dRealDBs.TryGetValue(tabName, out realDb))
            {
                return;
            }

            ESDBTableRepo repo = new ESDBTableRepo();
            repo.Connect(m_oConnState, "", "");
            ESDBTable table = repo.GetOne(tabName, true, false, false);
            if (table != null && table.DsId != 0)
            {
                realDb = table.DataSrc + "&" + table.Catalog;
            }
            else
            {
                realDb = "";
            }
            m_dRealDBs.Add(tabName, realDb);
        }
        catch (Exception ex)
        {
            // Lookup errors are recorded but not thrown, so the fill goes on using whatever realDb
            // holds.
            SetErr("Error in cRuleAgent.GetPicOrLinkRealDB: " + ex.Message, CESEnum_ErrType.Customed, "");
        }
    }

    /// <summary>
    /// Resolves a picture value to a name and file path. Cax queries use the text as both name and
    /// path, with the extension as type. Blob values are written to a new file. Names starting with
    /// P are kept without a path. Other names are looked up in the local case_pic table and, when
    /// their file exists, copied under a new name.
    /// </summary>
    void ReadPic(IESRecordset rs, int col, ref string picType, ref string name, ref string path)
    {
        string picName = "";
        string picPath = "";
        if (m_oRuleQry != null && m_oRuleQry.RuleType == Enum_RuleType.eRuleCaxQry)
        {
            picName = rs.get_fieldsText(col, "");
            name = picName;
            path = picName;
            if (!string.IsNullOrEmpty(picName))
            {
                picType = Path.GetExtension(picName);
            }
            return;
        }

        if (rs.get_fieldType(col) == ESDataTypes.esBlob)
        {
            bool failed = false;
            if (string.IsNullOrEmpty(picType))
            {
                // The type gets a leading dot, with .bmp when none is given, so it can be appended
                // straight to the file name.
                picType = ".bmp";
            }
            else
            {
                picType = "." + picType;
            }

            picName = Pubfunc.RandomNo();
            string dir = DBHelper.GetKKWkDir(m_oConnState, m_tCaseInfo.KK) + Path.DirectorySeparatorChar;
            picPath = dir + picName + picType;
            if (st.isWeb)
            {
                picPath = AppDomain.CurrentDomain.BaseDirectory + "chart" + Path.DirectorySeparatorChar + picName + picType;
            }

            // Adds a counter until the path is free: if X.bmp exists, X1.bmp and then X2.bmp are
            // tried. The counter is also added to the picture name.
            int n = 0;
            while (File.Exists(picPath))
            {
                n++;
                picPath = dir + picName + n.ToString() + picType;
                if (st.isWeb)
                {
                    picPath = AppDomain.CurrentDomain.BaseDirectory + "chart" + Path.DirectorySeparatorChar + picName + n.ToString() + picType;
                }
            }

            if (n > 0)
            {
                picName += n.ToString();
            }

            rs.ReadBlobToFile(col, picPath, ref failed);
            // When writing the blob fails, name and path both come back empty, and AddCasePic then
            // skips the picture.
            if (failed)
            {
                picName = "";
                picPath = "";
            }
        }
        else
        {
            picName = rs.get_fieldsText(col, null);
            if (!string.IsNullOrEmpty(picName) && !picName.StartsWith("P"))
            {
                cESParams ps = new cESParams();
                ps.SetText(0, "name", picName, false, false, null);
                IESRecordset picRs = m_oLocalDba.ExecQuery("select path,type from case_pic where name=?", ps, null);
                using (picRs)
                {
                    if (!picRs.eof)
                    {
                        path = picRs.get_fieldsText("path", null);
                        if (!string.IsNullOrEmpty(path) && File.Exists(path))
                        {
                            picType = picRs.get_fieldsText("type", null);
                            long ticks = DateTime.Now.Ticks;
                            string fileName = Path.GetFileName(path);
                            // Keeps the part from the last underscore on and puts the tick count
                            // in front. For example, a_b_c.jpg becomes <ticks>_c.jpg, and the tick
                            // count is raised until the name is free. The new picture name is the
                            // final tick value.
                            if (fileName.IndexOf("_") > -1)
                            {
                                fileName = fileName.Substring(fileName.LastIndexOf("_"));
                            }

                            string newPath = Pubfunc.FileSpec(m_sSourceFilePath, ticks.ToString() + fileName);
                            while (File.Exists(newPath))
                            {
                                ticks++;
                                newPath = Pubfunc.FileSpec(m_sSourceFilePath, ticks.ToString() + fileName);
                            }

                            File.Copy(path, newPath);
                            picPath = newPath;
                            picName = ticks.ToString();
                        }
                    }
                }
            }
        }

        name = picName;
        path = picPath;
    }

    /// <summary>
    /// Hands out the first queued rule, or null when the queue is empty. It sets m_oRuleQry for
    /// query rules and clears it otherwise. Unless RuleCycle is on, the rule is recorded as
    /// applied, except for web API readers, which can therefore be queued again.
    /// </summary>
    public void Pop(ref cRuleBase rule)
    {
        if (m_oRulesToApply.Count == 0)
        {
            rule = null;
            return;
        }

        if (m_oRulesToApply.Item(0) is cRuleQry)
        {
            m_oRuleQry = (cRuleQry)m_oRulesToApply.Item(0);
            rule = m_oRuleQry;
        }
        else
        {
            m_oRuleQry = null;
            rule = m_oRulesToApply.Item(0);
        }

        m_oRulesToApply.Remove(rule.RuleId);
        if (!m_tCaseInfo.RuleCycle && rule.RuleType != Enum_RuleType.eRuleWebApiReader)
        {
            m_oRulesApplied.Add(rule.RuleId, rule, 0);
        }
    }

    /// <summary>
    /// Queues a rule by AppOrder unless it is already queued or applied. An equal AppOrder goes
    /// after existing equals. For example, adding 3 to the orders [1,3,3,5] inserts it before 5.
    /// With RuleCycle on or useAppOrder false, it is always appended.
    /// </summary>
    public void AppendRuleObj(cRuleBase rule, bool useAppOrder = true)
    {
        if (m_oRulesApplied.ContainsKey(rule.RuleId))
        {
            return;
        }
        if (m_oRulesToApply.ContainsKey(rule.RuleId))
        {
            return;
        }

        int insertAt = -1;
        int last = m_oRulesToApply.Count - 1;
        bool addToEnd = false;
        if (m_oRulesToApply.Count == 0 || m_tCaseInfo.RuleCycle || !useAppOrder)
        {
            addToEnd = true;
        }
        else if (rule.AppOrder >= m_oRulesToApply.Item(last).AppOrder)
        {
            addToEnd = true;
        }
        else if (rule.AppOrder < m_oRulesToApply.Item(0).AppOrder)
        {
            insertAt = 0;
        }
        else
        {
            insertAt = 0;
            for (int i = 0; i < m_oRulesToApply.Count; i++)
            {
                if (rule.AppOrder < m_oRulesToApply.Item(i).AppOrder)
                {
                    insertAt = i;
                    break;
                }
            }
        }

        if (addToEnd)
        {
            m_oRulesToApply.Add(rule.RuleId, rule, 0);
        }
        if (insertAt >= 0)
        {
            m_oRulesToApply.Insert(insertAt, rule, rule.RuleId, 0);
        }
    }

    /// <summary>
    /// Queues rules named by a comma list of ids or names. With no cached rules, they are loaded
    /// from the local database: query rules, then other rules with SuperRuleType 2, merged and
    /// sorted by AppOrder or by position in the list. Cax readers and writers are skipped unless
    /// withCaxReader is set.
    /// </summary>
    public void AppendRules(string idsOrNames, bool para1IsName = false, bool withCaxReader = false, int wftId = 0, bool useAppOrder = true)
    {
        if (string.IsNullOrEmpty(idsOrNames))
        {
            return;
        }

        if (m_tCaseInfo.Rules == null || m_tCaseInfo.Rules.Count == 0)
        {
            CESType_FilterRule filter = new CESType_FilterRule();
            if (para1IsName)
            {
                filter.Names = idsOrNames;
            }
            else
            {
                filter.Ids = idsOrNames;
            }
            if (wftId != 0)
            {
                filter.wftId = wftId;
            }

            cRuleQryRepo qryRepo = new cRuleQryRepo();
            qryRepo.ConnectLocal(m_sLocalDbKey, "");
            cRuleQrys qrys = qryRepo.GetAll(filter);
            filter.SuperRuleType = 2;
            cRuleBaseRepo baseRepo = new cRuleBaseRepo();
            baseRepo.ConnectLocal(m_sLocalDbKey, "");
            cRules others = baseRepo.GetAll(filter);
            List<cRuleBase> all = new List<cRuleBase>();
            all.AddRange(qrys);
            all.AddRange(others);
            if (useAppOrder)
            {
                // List.Sort is not stable, so rules with equal AppOrder may come out in any order.
                all.Sort((x, y) => x.AppOrder - y.AppOrder);
            }
            else
            {
                List<string> keys = new List<string>(idsOrNames.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
                // Orders by position in the given list: "b,a" puts b before a. A rule whose id or
                // name is not in the list gets position -1 and sorts first.
                all.Sort((x, y) => para1IsName ? keys.IndexOf(x.RuleName) - keys.IndexOf(y.RuleName) : keys.IndexOf(x.RuleId) - keys.IndexOf(y.RuleId));
            }

            for (int i = 0; i < all.Count; i++)
            {
                // && binds tighter than ||, so withCaxReader admits every type, and otherwise only
                // non-cax rules pass.
                if (withCaxReader || all[i].RuleType != Enum_RuleType.eRuleCaxQry && all[i].RuleType != Enum_RuleType.eRuleCaxWriter)
                {
                    AppendRuleObj(all[i], useAppOrder);
                }
            }
            return;
        }

        // With cached rules, names are matched by a scan that keeps the first equal name, ids go
        // through Item, and unknown entries are skipped.
        string[] items = idsOrNames.Split(',');
        cRuleBase rule = null;
        for (int i = 0; i < items.Length; i++)
        {
            if (para1IsName)
            {
                for (int n = 0; n < m_tCaseInfo.Rules.Count; n++)
                {
                    rule = m_tCaseInfo.Rules[n];
                    if (rule.RuleName == items[i])
                    {
                        break;
                    }
                    rule = null;
                }
            }
            else
            {
                rule = m_tCaseInfo.Rules.Item(items[i]);
            }

            if (rule != null)
            {
                AppendRuleObj(rule, useAppOrder);
            }
        }
    }

    /// <summary>
    /// Returns the record tables and fields a spec reads, as an &lt;rtts&gt; XML string. For a
    /// specs root, the rtts of specReq, spec and specParam are merged in that order. The
    /// record-field parameters add one extra &lt;t&gt; with comma lists of table ids, table names
    /// and "tableId|fieldKey" pairs. Returns "" when nothing is found or on error.
    /// </summary>
    public string getRepVar(string spec)
    {
        try
        {
            string ids = "";
            string names = "";
            string fids = "";
            m_oXmlDoc.LoadXml(spec);
            XmlElement root = m_oXmlDoc.DocumentElement;
            XmlElement rtts = null;
            if (root.Name.ToLower() == "specs")
            {
                XmlElement specRtts = null;
                XmlElement reqRtts = null;
                XmlElement paramRtts = null;
                XmlNode paramNode = root.SelectSingleNode("specParam");
                if (paramNode != null)
                {
                    paramRtts = Pubfunc.getNode((XmlElement)paramNode, "rtts");
                    CollectRtfParams((XmlElement)paramNode, ref ids, ref names, ref fids);
                }

                XmlNode reqNode = root.SelectSingleNode("specReq");
                if (reqNode != null)
                {
                    reqRtts = Pubfunc.getNode((XmlElement)reqNode, "rtts");
                    CollectRtfParams((XmlElement)reqNode, ref ids, ref names, ref fids);
                }

                XmlNode specNode = root.SelectSingleNode("spec");
                if (specNode != null)
                {
                    specRtts = Pubfunc.getNode((XmlElement)specNode, "rtts");
                    CollectRtfParams((XmlElement)specNode, ref ids, ref names, ref fids);
                }

                List<XmlElement> list = new List<XmlElement>();
                if (reqRtts != null)
                {
                    list.Add(reqRtts);
                }
                if (specRtts != null)
                {
                    list.Add(specRtts);
                }
                if (paramRtts != null)
                {
                    list.Add(paramRtts);
                }
                // MergeRtts merges into the first element found, so the request spec's rtts take
                // the others' tables and fields.
                rtts = MergeRtts(list);
            }
            else
            {
                CollectRtfParams(root, ref ids, ref names, ref fids);
                rtts = Pubfunc.getNode(root, "rtts");
            }

            if (rtts == null)
            {
                rtts = m_oXmlDoc.CreateElement("rtts");
            }

            if (!string.IsNullOrEmpty(ids))
            {
                XmlElement t = m_oXmlDoc.CreateElement("t");
                t.SetAttribute("id", ids);
                t.SetAttribute("name", names);
                t.SetAttribute("fid", fids);
                rtts.AppendChild(t);
            }

            if (rtts.ChildNodes.Count > 0)
            {
                return rtts.OuterXml;
            }
            return "";
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleAgent.getRepVar: " + ex.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
    }

    /// <summary>
    /// Merges rtts elements into the first one and returns it. A table id missing from the target
    /// is cloned in whole, and an existing table gets only the field ids it lacks. For example,
    /// target t 12 with f 4, merged with t 12 (f 4, f 9) and t 15, gains f 9 and t 15. The caller's
    /// list loses its first item.
    /// </summary>
    XmlElement MergeRtts(List<XmlElement> list)
    {
        if (list == null || list.Count == 0)
        {
            return null;
        }
        if (list.Count == 1)
        {
            return list[0];
        }

        XmlElement target = list[0];
        list.RemoveAt(0);
        string tabId = "";
        string fldId = "";
        XmlElement targetTab = null;
        foreach (XmlElement rtts in list)
        {
            foreach (XmlElement t in rtts.ChildNodes)
            {
                tabId = t.GetAttribute("id");
                targetTab = (XmlElement)target.SelectSingleNode(string.Format("t[@id={0}]", tabId));
                if (targetTab == null)
                {
                    targetTab = (XmlElement)t.Clone();
                    target.AppendChild(targetTab);
                }
                else
                {
                    foreach (XmlElement f in t.ChildNodes)
                    {
                        fldId = f.GetAttribute("id");
                        if (targetTab.SelectSingleNode(string.Format("f[@id={0}]", fldId)) == null)
                        {
                            targetTab.AppendChild(f.Clone());
                        }
                    }
                }
            }
        }
        return target;
    }

    /// <summary>
    /// Rules-wide form of getRepVar. One rule goes through getRepVar; a procedure-exec rule passes
    /// its whole spec there, so its specParam is read too. Several rules get their rtts merged and
    /// their field parameters collected into one extra &lt;t&gt;. This path returns the rtts XML
    /// even when empty, whereas getRepVar returns "".
    /// </summary>
    public string GetRepVarInRules(cRules rules, Enum_DataIn iDataIn)
    {
        XmlElement spec = null;
        string result = "";
        if (rules.Count == 1)
        {
            cRuleBase single = rules.Item(0);
            if (single.RuleType == Enum_RuleType.eRuleProcedureExec)
            {
                result = getRepVar(single.RuleSpec);
            }
            else
            {
                spec = GetRuleSpecElement(single.RuleSpec, single.RuleType, iDataIn);
                result = getRepVar(spec.OuterXml);
            }
            return result;
        }

        XmlElement rtts = m_oXmlDoc.CreateElement("rtts");
        MergeRuleRtts(ref rtts, rules, iDataIn, false);
        string ids = "";
        string names = "";
        string fids = "";
        XmlNode paramNode = null;
        XmlDocument doc = new XmlDocument();
        foreach (cRuleBase rule in rules)
        {
            spec = GetRuleSpecElement(rule.RuleSpec, rule.RuleType, iDataIn);
            CollectRtfParams(spec, ref ids, ref names, ref fids);
            if (rule.RuleType == Enum_RuleType.eRuleProcedureExec)
            {
                // A separate document is used for the procedure spec because m_oXmlDoc holds the
                // rtts element being built.
                doc.LoadXml(rule.RuleSpec);
                paramNode = doc.DocumentElement.SelectSingleNode("specParam");
                if (paramNode != null)
                {
                    CollectRtfParams((XmlElement)paramNode, ref ids, ref names, ref fids);
                }
            }
        }

        if (!string.IsNullOrEmpty(ids))
        {
            XmlElement t = m_oXmlDoc.CreateElement("t");
            rtts.AppendChild(t);
            t.SetAttribute("id", ids);
            t.SetAttribute("name", names);
            t.SetAttribute("fid", fids);
        }

        result = rtts.OuterXml;
        return result;
    }

    /// <summary>
    /// Picks the spec variant used when the rule runs: local when data stays in the local database,
    /// and also local for new-case, delete-case and mail rules run from a command list.
    /// </summary>
    XmlElement GetRuleSpecElement(string spec, Enum_RuleType ruleType, Enum_DataIn dataIn = Enum_DataIn.eDataInLocalDB)
    {
        bool useDb = !(dataIn == Enum_DataIn.eDataInLocalDB);
        if (dataIn == Enum_DataIn.eDataInCommandList && (ruleType == Enum_RuleType.eRuleNewCase || ruleType == Enum_RuleType.eRuleDelCase || ruleType == Enum_RuleType.eRuleMail))
        {
            useDb = false;
        }
        return GetSpecElement(spec, !useDb);
    }

    /// <summary>
    /// Adds each record-field parameter whose table is known to the case. The table name is the
    /// second dot part of desc, and the field key is the parameter name without its first and last
    /// character. For example, desc "x.Orders" with table id 12 and key F7 adds 12, Orders and
    /// 12|F7. Parameters naming unknown tables are skipped.
    /// </summary>
    void CollectRtfParams(XmlElement spec, ref string ids, ref string names, ref string fids)
    {
        XmlElement paramsEle = Pubfunc.getNode(spec, "params");
        if (paramsEle == null)
        {
            return;
        }

        XmlNodeList rtfParams = paramsEle.SelectNodes(string.Format("*[@paramsymbol='{0}']", (int)Enum_ParamType.esParamRtfId));
        string paramName = "";
        string desc = "";
        string tabName = "";
        string fldKey = "";
        int tabId = 0;
        foreach (XmlElement param in rtfParams)
        {
            paramName = Pubfunc.getNodeAttr(param, "paramname", "");
            desc = Pubfunc.getNodeAttr(param, "desc", "");
            tabName = desc.Split('.')[1];
            fldKey = paramName.Substring(1, paramName.Length - 2);
            if (m_tCaseInfo.RtTables.ContainsKey(tabName))
            {
                tabId = m_tCaseInfo.RtTables.Item(tabName).Id;
                Pubfunc.f_appItemToList(tabId.ToString(), ref ids, ",", false);
                Pubfunc.f_appItemToList(tabName, ref names, ",", false);
                Pubfunc.f_appItemToList(tabId.ToString() + "|" + fldKey, ref fids, ",", false);
            }
        }
    }

    /// <summary>
    /// Evaluates a logic spec for a case and answers true when it returns a row whose first column
    /// is above 0. User id 0 keeps the current user, and wftName is stored as the task name.
    /// </summary>
    public bool AnswerIsTrue(string logicSpecXml, string rtId = "", string rcId = "", string kk = "", string wftName = "")
    {
        InitForApp(rtId, 0, rcId, kk, wftName);

        int totalRowCount = 0;
        bool isTrue = false;
        IESRecordset vDs = GetRecordset(logicSpecXml, ref totalRowCount, 0, 1, "", "", "", false, false, false, true);
        if (totalRowCount > 0)
        {
            isTrue = vDs.get_fieldsInt(0) > 0;
        }

        vDs.Dispose();
        return isTrue;
    }
    
    /// <summary>
    /// Lists a spec's input-variable parameters as "desc:basetype" pairs joined by commas, for
    /// example "qty:1,name:2", and copies them into ps when given. A repeated desc makes ps.Add
    /// throw; the error is recorded and "" returned.
    /// </summary>
    public string getInputVar(string specXml, Dictionary<string, string> ps = null)
    {
        try
        {
            System.Xml.XmlElement specElement = GetSpecElement(specXml);
            System.Xml.XmlElement paramsEle = Pubfunc.getNode(specElement, "params");
            if (paramsEle == null)
            {
                return "";
            }
            XmlNodeList paramsEles = paramsEle.SelectNodes(string.Format("*[@paramsymbol='{0}']", (int)Enum_ParamType.esParamInputVar));
            string s1 = "";
            string s2 = "";
            string bt = "";
            foreach (XmlElement vEle in paramsEles)
            {
                s1 = Pubfunc.getNodeAttr(vEle, "desc", "");//描述
                bt = Pubfunc.getNodeAttr(vEle, "basetype", "");//类型
                Pubfunc.f_appItemToList(s1 + ":" + bt, ref s2, ",", false);
                if (ps != null)
                {
                    ps.Add(s1, bt);
                }
            }
            return s2;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleAgent.getInputVar: " + ex.Message, CESEnum_ErrType.Customed);
            return "";
        }
    }

    /// <summary>
    /// Builds the table object that the fill writes to. kk is declared with its extra flag set,
    /// then come rn, cn, mark and rowid, and one F&lt;id&gt; column for each fill item. cn is left
    /// out for cross tables unless the first head mark index is 0. Formula fills get text columns,
    /// and the rest use the destination field's type, length and decimals.
    /// </summary>
    BOTable CreateDestLocalTable()
    {
        ESRtTable esRtTable= m_tCaseInfo.RtTables.ItemById(m_oRuleQry.FillManner.RttIdDest);
        if (esRtTable== null)
        {
            throw new ESProgException(string.Format("Can not find table definition of {0} in m_tCaseInfo.estables", m_oRuleQry.FillManner.RttIdDest));
        }

        BOTable dtm = new BOTable();
        dtm.SetTableName(m_oRuleQry.DestTabLocalName, "", "", "", "");
        dtm.AddField("kk", ESDataTypes.esString, "", "", 0, true);
        dtm.AddField("rn", ESDataTypes.esInteger);
        bool crossByHead= m_oRuleQry.FillManner.DestTabStyle == CESEnum_TabStyle.cross && m_oRuleQry.FillManner.GetFirstHeadMarkIndex()==0;
        if (m_oRuleQry.FillManner.DestTabStyle!=CESEnum_TabStyle.cross || crossByHead== true)
        {
            dtm.AddField("cn", ESDataTypes.esInteger);
        }
        dtm.AddField("mark", ESDataTypes.esInteger);
        dtm.AddField("rowid", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true);

        int rtfIdDest = 0;
        ESRtField eLRtField = null;
        ESDataTypes basetype = ESDataTypes.esString;
        ESRuleQry_FillSet tbFillSet = m_oRuleQry.FillManner;
        if (m_oRuleQry.RuleType == Enum_RuleType.eRuleProcedureQry && m_oRuleQry.FillManner.Count == 0)
        {
            tbFillSet = m_oProcedures.Item(m_oRuleQry.RuleId).ParamSet.GetFillItems();
        }
        foreach (ESRuleQry_FillItem iFillSet in tbFillSet)
        {
            rtfIdDest = iFillSet.RtfIdDest;
            eLRtField = esRtTable.Fields.ItemById(rtfIdDest);
            // In cross-by-head mode only fields with HeadMark 0 become columns.
            if (crossByHead== false || eLRtField.HeadMark == 0)
            {
                if (iFillSet.Op == Enum_RuleFillOp.esFillOpSetFormula)
                {
                    basetype = ESDataTypes.esString;
                }
                else
                {
                    basetype = DBHelper.BaseType2DataType(eLRtField.BaseType, eLRtField.L, eLRtField.D);
                }
                dtm.AddField("F" + rtfIdDest, basetype);
            }
        }
                    
        return dtm;
    }

    /// <summary>
    /// Clears both queues, the current query rule and the error state. The case context, user info
    /// and caches stay.
    /// </summary>
    public void Reset()
    {
        m_oRulesApplied.Clear();
        m_oRulesToApply.Clear();
        m_oRuleQry = null;
        ErrInfo.Reset();
    }

    /// <summary>
    /// Returns the fully bound SQL of a spec without running it. It prefers the live accessor's
    /// DBMS type over the connection setting. The spec's temp tables are still prepared.
    /// </summary>
    public string getFinalSql_(string spec, string rtId = "", int userId = 0, string rcId = "")
    {
        string sql = "";
        cESParams ps = new cESParams();
        InitForApp(rtId, userId, rcId);
        PrepareSql(spec, ref sql, ref ps);
        DBMSTypes t = m_oConnState.dbmsType;
        if (m_oDba != null)
        {
            t = m_oDba.DBMSType;
        }

        sql = SqlHelper.MakeSql(sql, ps, t, "", false
            , false);
        return sql;
    }

    /// <summary>
    /// Prepares the temp tables for a whole rule set in one pass, skipping new-case and delete-case
    /// rules. Not distinct from self, with fromRules set.
    /// </summary>
    internal void PrepareRulesRtTables(cRules rules, Enum_DataIn dataIn)
    {
        XmlElement rtts = m_oXmlDoc.CreateElement("rtts");
        MergeRuleRtts(ref rtts, rules, dataIn,true);

        XmlElement spec = m_oXmlDoc.CreateElement("spec");
        spec.AppendChild(rtts);

        PrepareRtTables(spec, Enum_RuleType.eRuleQry,false,null,true);
    }

    /// <summary>
    /// Merges the rtts of every rule's spec variant into rtts, by table and field id. Case, mail,
    /// new-word and procedure-exec rules always use the local variant. If any rule touching a table
    /// has UseTrans 0, the table gets useTrans="0", which PrepareRtTables passes on instead of -1.
    /// </summary>
    void MergeRuleRtts(ref XmlElement rtts, cRules rules, Enum_DataIn dataIn, bool skipCaseRules = false)
    {
        XmlElement spec = null;
        bool useDb = false;
        XmlNode ruleRtts = null;
        string tabId = "";
        string fldId = "";
        XmlElement targetTab = null;

        foreach (cRuleBase rule in rules)
        {
            if (skipCaseRules== true && (rule.RuleType == Enum_RuleType.eRuleNewCase || rule.RuleType == Enum_RuleType.eRuleDelCase))
                                continue;

            useDb = !(dataIn == Enum_DataIn.eDataInLocalDB);
            if (rule.RuleType == Enum_RuleType.eRuleNewCase || rule.RuleType == Enum_RuleType.eRuleDelCase || rule.RuleType == Enum_RuleType.eRuleMail || rule.RuleType == Enum_RuleType.eRuleNewWord || rule.RuleType == Enum_RuleType.eRuleProcedureExec)
            {
                useDb = false;
            }

            spec = GetSpecElement(rule.RuleSpec, !useDb);
            ruleRtts = spec.SelectSingleNode("rtts");
            if (ruleRtts != null)
            {
                foreach (XmlElement ele in ruleRtts.ChildNodes)
                {
                    tabId = ele.GetAttribute("id");
                    targetTab = (XmlElement)rtts.SelectSingleNode(string.Format("t[@id={0}]", tabId));
                    if (targetTab == null)
                    {
                        targetTab = (XmlElement)ele.Clone();
                        if (rule.UseTrans == 0)
                        {
                            targetTab.SetAttribute("useTrans", rule.UseTrans.ToString());
                        }
                        rtts.AppendChild(targetTab);
                    }
                    else
                    {
                        if (!targetTab.HasAttribute("useTrans") && rule.UseTrans == 0)
                        {
                            targetTab.SetAttribute("useTrans", rule.UseTrans.ToString());
                        }

                        foreach (XmlElement f in ele.ChildNodes)
                        {
                            fldId = f.GetAttribute("id");
                            if (targetTab.SelectSingleNode(string.Format("f[@id={0}]", fldId)) == null)
                            {
                                targetTab.AppendChild(f.Clone());
                            }
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Runs one non-query rule. The rule type selects the connection, the spec variant and which of
    /// the spec's SQL statements run. Query results come back in a, and resave ids in
    /// baseCaxCNFile. Errors, including the empty-spec error, are recorded, and the method returns
    /// false.
    /// </summary>
    internal bool ExecRule(cRuleBase ru, Enum_DataIn d, ref IESRecordset a, ref string baseCaxCNFile, bool forWiQry = false, bool select0_for_cax = false)
    {
        try
        {
            if (string.IsNullOrEmpty(ru.RuleSpec))
            {
                ThrowError(37205, ru.RuleName + "(" + ru.RuleId + ")");
            }

            bool useDb = false;
            useDb = !(d == Enum_DataIn.eDataInLocalDB);

            IDBAccessor execDba = null;
            execDba = m_oDba;
            // These rule types always use the local spec variant when run from a command list.
            if (d == Enum_DataIn.eDataInCommandList && (ru.RuleType == Enum_RuleType.eRuleNewCase || ru.RuleType == Enum_RuleType.eRuleDelCase || ru.RuleType == Enum_RuleType.eRuleMail || ru.RuleType == Enum_RuleType.eRuleWebApiWriter || ru.RuleType == Enum_RuleType.eRuleNewWord || ru.RuleType == Enum_RuleType.eRuleUser || ru.RuleType == Enum_RuleType.eRuleProcedureExec))
            {
                useDb = false;
            }

            // Default transaction mode is 1. Rules on an external data source use their own
            // UseTrans, and 0 becomes -1 when forWiQry is set.
            int useTrans = 1;
            if (ru.DsId > 0)
            {
                useTrans = ru.UseTrans;
                if (useTrans == 0)
                {
                    if (forWiQry)
                    {
                        useTrans = -1;
                    }
                }
            }

            string sql = "";
            cESParams ps = new cESParams();
            SpecSqls sqls = new SpecSqls();
            switch (ru.RuleType)
            {
                case Enum_RuleType.eRuleNewCase:
                case Enum_RuleType.eRuleNewWord:
                case Enum_RuleType.eRuleWebApiWriter:
                    // These types run on a fresh server connection and return their query result.
                    // New-word and web API writer rows are decrypted, and all of them get the
                    // download-URL transform.
                    execDba = DBHelper.CreateDba(m_oConnState);
                    PrepareSql(ru.RuleSpec, ref sql, ref ps, false, useDb,ru.DistinctFromSelf, execDba, ru.RuleType);
                    sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                        , false);
                    a = execDba.CommitQuery(sql, null, "", true);
                    if (a != null)
                    {
                        if (ru.RuleType == Enum_RuleType.eRuleNewWord || ru.RuleType == Enum_RuleType.eRuleWebApiWriter)
                        {
                            //保存地址新建生成案卷volso路径中可能有加密数据，此处做解密处理
                            DBHelper.DataDecryptSM4_rs(a, "");
                        }
                        DBHelper.CasePicLinkDownloadUrlEncryptSM3_rs(a, "");
                    }
                    
                    break;
                case Enum_RuleType.eRuleDelCase:
                    execDba = DBHelper.CreateDba(m_oConnState);
                    ParseSpec(ru.RuleSpec, ref sqls, ref ps, false, useDb, true, execDba);
                    sql = sqls.Sql;
                    sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                        , false);
                    a = execDba.CommitQuery(sql, ps, null, true, false, true);
                    // When the delete query returns nothing and the spec has a backup SQL, that
                    // SQL runs instead, but only if the destination record type has a workflow.
                    if (a.eof)
                    {
                        sql = sqls.BakSql;
                        if (string.IsNullOrEmpty(sql) == false)
                        {
                            cWorkflowRepo wfp = new cWorkflowRepo();
                            wfp.Connect(execDba);
                            if (wfp.HasWorkflow(ru.RtIdDest, false))
                            {
                                sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                                    , false);
                                a = execDba.CommitQuery(sql, ps, null, true);
                            }
                        }
                    }
                    break;
                case Enum_RuleType.eRuleDelDetail:
                    // Detail deletes create no temp tables. The backup, picture and link SQL run
                    // before the main delete, each only when present, all with the same parameters
                    // and transaction mode.
                    ParseSpec(ru.RuleSpec, ref sqls, ref ps, true, useDb, true);
                    sql = sqls.BakSql;
                    if (string.IsNullOrEmpty(sql) == false)
                    {
                        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                            , false);
                        execDba.ExecSql(ref sql, ps, "", true, useTrans);

                    }
                    sql = sqls.SqlForPic;
                    if (string.IsNullOrEmpty(sql) == false)
                    {
                        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                            , false);
                        execDba.ExecSql(ref sql, ps, "", true, useTrans);
                    }

                    sql = sqls.SqlForLink;
                    if (string.IsNullOrEmpty(sql) == false)
                    {
                        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                            , false);
                        execDba.ExecSql(ref sql, ps, "", true, useTrans);

                    }

                    sql = sqls.Sql;
                    sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                        , false);
                    execDba.ExecSql(ref sql, ps, "", true, useTrans);

                    // The _wi copy receives the same delete right after the main table. A false
                    // return ends the rule as failed.
                    if (UpdWiData(ru, sql, ps, useTrans, execDba) == false)
                    {
                        return false;
                    }

                    if (string.IsNullOrEmpty(sqls.SqlResave) == false)
                    {
                        GetResaveList(ru, ref baseCaxCNFile, forWiQry);
                    }

                    break;
                case Enum_RuleType.eRuleUpd:
                case Enum_RuleType.eRuleInsDetail:
                    ParseSpec(ru.RuleSpec, ref sqls, ref ps, true, useDb, true);
                    sql = sqls.Sql;
                    if (string.IsNullOrEmpty(sql) == false)
                    {
                        // The MakeSql flag is set only for detail inserts outside SQL Server 2000.
                        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", m_oConnState.dbmsType != DBMSTypes.mssql2000 && ru.RuleType == Enum_RuleType.eRuleInsDetail
                            , false);
                        //oracle代码生成中插入新case主表数据会添加ExcelServerCHG=1，此处手动屏蔽
                        if (!ru.UpdTmpCase && sql.Contains(",ExcelServerCHG=1") && ru.RuleType == Enum_RuleType.eRuleUpd)
                        {
                            // Unless the rule updates temporary cases, an update no longer sets
                            // ExcelServerCHG to 1, and an insert writes 0 instead of 1.
                            sql = sql.Replace(",ExcelServerCHG=1","");
                        }
                        if (!ru.UpdTmpCase && sql.Contains(",1 as ExcelServerCHG") && ru.RuleType == Enum_RuleType.eRuleInsDetail)
                        {
                            sql = sql.Replace(",1 as ExcelServerCHG", ",0 as ExcelServerCHG");
                        }
                        execDba.ExecSql(ref sql, ps, "", false, useTrans);
                        if (UpdWiData(ru, sql, ps, useTrans, execDba) == false)
                        {
                            return false;
                        }
                    }

                    if (string.IsNullOrEmpty(sqls.SqlForSelect) == false)
                    {
                        QueryForSelect(ru, ref a, forWiQry);
                    }

                    if (string.IsNullOrEmpty(sqls.SqlResave) == false)
                    {
                        GetResaveList(ru, ref baseCaxCNFile, forWiQry);
                    }
                    break;
                case Enum_RuleType.eRuleMail:
                case Enum_RuleType.eRuleUser:
                    execDba = DBHelper.CreateDba(m_oConnState);
                    PrepareSql(ru.RuleSpec, ref sql, ref ps, false, useDb, true, execDba);
                    sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                        , false);
                    a = execDba.CommitQuery(sql, null, "", true);
                    break;
                case Enum_RuleType.eRuleProcedureExec:
                    // False means the parameter query found no rows: the rule counts as done and
                    // nothing runs. The procedure SQL then runs on m_oDba with transaction mode 0
                    // and no parameters.
                    if (PrepareProcParams(ru.m_oRuleSpec_Pro, ru.RuleId, ru.DistinctFromSelf, useDb) == false)
                    {
                        return true;
                    }

                    PrepareSql(ru.RuleSpec, ref sql, ref ps, false, false, true);
                    sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                        , false);
                    execDba.ExecSql(ref sql, null, "", true, 0);
                    break;
                default:
                    bool distinctFromSelf = ru.RuleType == Enum_RuleType.eRuleMessage ? ru.DistinctFromSelf : true;
                    PrepareSql(ru.RuleSpec, ref sql, ref ps, false, useDb, distinctFromSelf, execDba);
                    sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
                        , false);


                    // Message SQL without a Target column is widened. For example, "insert into
                    // M(a,sourceid) select x,y as sourceid from S" gets State, Target, SendTime
                    // and FromDisp after sourceid and 0, 0, getdate() and 'system' after "as
                    // sourceid". The statement is then repeated with Target 1, so each source row
                    // is written twice. The offsets 8 and 11 are the lengths of "sourceid" and "as
                    // sourceid".
                    if (ru.RuleType == Enum_RuleType.eRuleMessage && sql.Contains("Target") == false)
                    {
                        int p1 = sql.ToLower().IndexOf("sourceid");
                        if (p1 > -1)
                        {
                            sql = sql.Insert(p1 + 8, ",State,Target,SendTime,FromDisp");
                        }
                        p1 = sql.ToLower().IndexOf("as sourceid");
                        if (p1 > -1)
                        {
                            sql = sql.Insert(p1 + 11, ",0 as State,0 as Target,getdate() as SendTime,'system' as FromDisp");
                        }
                        sql = sql + ";" + sql.Replace("0 as Target", "1 as Target");
                        // MySQL and PostgreSQL get now() in place of getdate().
                        if (m_oConnState.dbmsType == DBMSTypes.mysql || m_oConnState.dbmsType == DBMSTypes.pg)
                        {
                            sql = sql.Replace("getdate()", "now()");
                        }
                    }

                    execDba.ExecSql(ref sql, null, "", true, useTrans);
                    break;
            }

            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleAgent.Exec: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Repeats an update, detail delete or detail insert on the record type's _wi tables, limited
    /// to work items through a join with ES_WorkItem on WiId. Nothing happens when neither
    /// temp-case nor history updating is set, when the rule uses an external data source, or when
    /// the _wi table does not exist.
    /// </summary>
    bool UpdWiData(cRuleBase rule, string sql, cESParams ps, int useTrans, IDBAccessor dbaDest)
    {
        if (rule.UpdTmpCase == false && rule.UpdWfHisData == false)
        {
            return true; 
        }

        if (rule.DsId != 0)
        {
            return true;
        }

        string wiTab = rule.DtNameDest + "_wi";
        if(DBHelper.CheckTableExists(dbaDest, wiTab)==false)
        {
            return true;
        }

        string wiSql = "";
        int paraFrom;

        try
        {
            ESRtTableRepo eslt = new ESRtTableRepo();
            eslt.Connect(dbaDest);
            ESRtTables esLrts = eslt.GetAll(rule.RtIdDest);
            switch (rule.RuleType)
            {
                case Enum_RuleType.eRuleUpd:
                    wiSql = sql;
                    // Every bracketed record table name is swapped for its _wi name throughout the
                    // statement.
                    foreach (ESRtTable rtTab in esLrts)
                    {
                        wiSql = wiSql.Replace(SqlHelper.AddSquareBrackets(rtTab.Name, dbaDest.DBMSType), SqlHelper.AddSquareBrackets(rtTab.Name + "_wi", dbaDest.DBMSType));
                    }
                    paraFrom = wiSql.LastIndexOf("from");
                    // ES_WorkItem joins the list after the last "from"; the 5 skips "from ".
                    wiSql = wiSql.Insert(paraFrom + 5, "ES_WorkItem,");
                    if (wiSql.ToLower().IndexOf("where") == -1)
                    {
                        wiSql += " where 1=1";
                    }
                    wiSql = wiSql + " and ES_WorkItem.WiId = " + SqlHelper.AddSquareBrackets(wiTab, dbaDest.DBMSType) + ".ExcelServerWIID";
                    // Updating temporary cases without history restricts the join to the work-item
                    // states shown, and the same test is repeated for the other statement kinds.
                    if (rule.UpdTmpCase == true && rule.UpdWfHisData == false)
                    {
                        wiSql += " and (ES_WorkItem.state1 = 1";
                        wiSql += " or ES_WorkItem.state1 = 0 and ES_WorkItem.IsFirst = 1)";
                    }
                    break;
                case Enum_RuleType.eRuleDelDetail:
                    wiSql = sql;
                    foreach (ESRtTable rtTab in esLrts)
                    {
                        wiSql = wiSql.Replace(SqlHelper.AddSquareBrackets(rtTab.Name, dbaDest.DBMSType), SqlHelper.AddSquareBrackets(rtTab.Name + "_wi", dbaDest.DBMSType));
                    }
                    if (dbaDest.DBMSType != DBMSTypes.mssql2000)
                    {
                        paraFrom = wiSql.IndexOf("select * from");
                        string tFrom;
                        string tWhere;
                        if (paraFrom >= 0)
                        {
                            // Splits "delete from X where exists (select * from Y where Z)" into
                            // its parts, so ES_WorkItem can join Y and the work-item test can
                            // extend Z. The result deletes from the bracketed _wi table. A
                            // statement that does not match raises an error.
                            MatchCollection ms = System.Text.RegularExpressions.Regex.Matches(wiSql, @"delete from (?<s1>.*?) where exists \(select \* from (?<s2>.*?) where (?<s3>.*?)\)$");
                            if (ms.Count == 0)
                            {
                                ThrowError("error in UpdWiData: sql incomplete.");
                            }
                            tFrom = ms[0].Result("${s2}") + ",ES_WorkItem";
                            tWhere = ms[0].Result("${s3}");
                        }
                        else
                        {
                            // A plain "delete from X where Z" becomes an exists query over
                            // ES_WorkItem alone, with Z as its condition.
                            MatchCollection ms = System.Text.RegularExpressions.Regex.Matches(wiSql, @"delete from (?<s1>.*?) where (?<s2>.*?$)");
                            if (ms.Count == 0)
                            {
                                ThrowError("error in UpdWiData: sql incomplete.");
                            }
                            tFrom = "ES_WorkItem";
                            tWhere = ms[0].Result("${s2}");
                        }
                        tWhere = tWhere + " and ES_WorkItem.WiId = " + SqlHelper.AddSquareBrackets(wiTab, dbaDest.DBMSType) + ".ExcelServerWIID";
                        if (rule.UpdTmpCase == true && rule.UpdWfHisData == false)
                        {
                            tWhere += " and (ES_WorkItem.state1 = 1";
                            tWhere += " or ES_WorkItem.state1 = 0 and ES_WorkItem.IsFirst = 1)";
                        }
                        wiSql = string.Format("delete from {0} where exists (select * from {1} where {2})", SqlHelper.AddSquareBrackets(wiTab, dbaDest.DBMSType), tFrom, tWhere);
                    }
                    else
                    {
                        paraFrom = wiSql.IndexOf("from");
                        wiSql = wiSql.Insert(paraFrom + 5, "ES_WorkItem,");
                        if (wiSql.ToLower().IndexOf("where") == -1)
                        {
                            wiSql += " where 1=1";
                        }
                        wiSql = wiSql + " and ES_WorkItem.WiId = " + SqlHelper.AddSquareBrackets(wiTab, dbaDest.DBMSType) + ".ExcelServerWIID";
                        if (rule.UpdTmpCase == true && rule.UpdWfHisData == false)
                        {
                            wiSql += " and (ES_WorkItem.state1 = 1";
                            wiSql += " or ES_WorkItem.state1 = 0 and ES_WorkItem.IsFirst = 1)";
                        }
                    }
                    break;
                case Enum_RuleType.eRuleInsDetail:
                    if (dbaDest.DBMSType != DBMSTypes.mssql2000)
                    {
                        // Outside SQL Server 2000 the detail insert must be exactly three
                        // execute-immediate blocks: select, insert and drop. Their doubled quotes
                        // are undone before editing, and AddExecuteImmediate wraps them again in
                        // one begin...end block.
                        MatchCollection ms = System.Text.RegularExpressions.Regex.Matches(sql, @"execute immediate '(.*?);'");
                        if (ms.Count != 3)
                        {
                            ThrowError("error in UpdWiData: sql incomplete.");
                        }
                        string selSql = "";
                        string insSql = "";
                        string dropSql = "";
                        int idx = 0;
                        foreach (System.Text.RegularExpressions.Match m in ms)
                        {
                            if (idx == 0)
                            {
                                selSql = m.Groups[1].ToString();
                                selSql = selSql.Replace("''", "'");
                            }
                            else if (idx == 1)
                            {
                                insSql = m.Groups[1].ToString();
                                insSql = insSql.Replace("''", "'");
                            }
                            else if (idx == 2)
                            {
                                dropSql = m.Groups[1].ToString();
                                dropSql = dropSql.Replace("''", "'");
                            }
                            idx++;
                        }
                        string wiCond = "";
                        string mainTab = "";
                        foreach (ESRtTable rtTab in esLrts)
                        {
                            // The main table is the first simple-style table, or else the first
                            // table. Its _wi row supplies the ExcelServerWIID carried into the
                            // inserted rows.
                            if (string.IsNullOrEmpty(mainTab) && rtTab.Style == CESEnum_TabStyle.simple)
                            {
                                mainTab = rtTab.Name;
                            }

                            selSql = selSql.Replace(SqlHelper.AddSquareBrackets(rtTab.Name, dbaDest.DBMSType), SqlHelper.AddSquareBrackets(rtTab.Name + "_wi", dbaDest.DBMSType));
                        }

                        if (string.IsNullOrEmpty(mainTab))
                        {
                            mainTab = esLrts.Item(0).Name;
                        }

                        paraFrom = selSql.IndexOf("from ", StringComparison.OrdinalIgnoreCase);
                        if (!string.IsNullOrEmpty(mainTab))
                        {
                            // Inserts the WIID column just before the space ahead of "from ". For
                            // example, "select a,b from X" becomes "select
                            // a,b,[M_wi].ExcelServerWIID as ExcelServerWIID from X".
                            selSql = selSql.Insert(paraFrom - 1, "," + SqlHelper.AddSquareBrackets(mainTab + "_wi", dbaDest.DBMSType) + ".ExcelServerWIID as ExcelServerWIID");
                        }
                        else
                        {
                            selSql = selSql.Insert(paraFrom - 1, ",'' as ExcelServerWIID");
                        }
                        insSql = insSql.Replace(rule.DtNameDest, wiTab);
                        // The WIID is added to the end of the insert column list (before the first
                        // ")") and to the selected values from the staging table, which then joins
                        // ES_WorkItem. The work-item condition is joined with "and" when the
                        // insert already filters "as _a where", otherwise with "where".
                        paraFrom = insSql.IndexOf(")");
                        insSql = insSql.Insert(paraFrom, ",ExcelServerWIID");
                        paraFrom = insSql.IndexOf("from \"##t_ru", StringComparison.OrdinalIgnoreCase);
                        insSql = insSql.Insert(paraFrom - 1, ",_a.ExcelServerWIID");
                        paraFrom = insSql.IndexOf("from \"##t_ru", StringComparison.OrdinalIgnoreCase);
                        insSql = insSql.Insert(paraFrom + 5, "ES_WorkItem,");
                        wiCond = "ES_WorkItem.WiId = _a.ExcelServerWIID";
                        if (rule.UpdTmpCase == true && rule.UpdWfHisData == false)
                        {
                            wiCond += " and (ES_WorkItem.state1 = 1";
                            wiCond += " or ES_WorkItem.state1 = 0 and ES_WorkItem.IsFirst = 1)";
                        }
                        insSql = insSql + (insSql.ToLower().IndexOf("as _a where") > -1 ? " and " : " where ")  + wiCond;
                        wiSql = "begin ";
                        wiSql += SqlHelper.AddExecuteImmediate(selSql);
                        wiSql += SqlHelper.AddExecuteImmediate(insSql);
                        wiSql += SqlHelper.AddExecuteImmediate(dropSql);
                        wiSql += " end;";
                    }

                    else
                    {
                        string wiCond = "";
                        paraFrom = sql.IndexOf("insert into");
                        // On SQL Server 2000 the statement is split at "insert into": the part
                        // before it selects into the staging table, the part after inserts from
                        // it.
                        string selSql = sql.Substring(0, paraFrom);
                        string mainTab = "";
                        foreach (ESRtTable rtTab in esLrts)
                        {
                            if (string.IsNullOrEmpty(mainTab) && rtTab.Style == CESEnum_TabStyle.simple)
                            {
                                mainTab = rtTab.Name;
                            }

                            selSql = selSql.Replace(SqlHelper.AddSquareBrackets(rtTab.Name, dbaDest.DBMSType), SqlHelper.AddSquareBrackets(rtTab.Name + "_wi", dbaDest.DBMSType));
                        }

                        if (string.IsNullOrEmpty(mainTab))
                        {
                            mainTab = esLrts.Item(0).Name;
                        }

                        paraFrom = selSql.IndexOf("into #t_ru", StringComparison.OrdinalIgnoreCase);
                        if (!string.IsNullOrEmpty(mainTab))
                        {
                            selSql = selSql.Insert(paraFrom - 1, "," + SqlHelper.AddSquareBrackets(mainTab + "_wi", dbaDest.DBMSType) + ".ExcelServerWIID as ExcelServerWIID");
                        }
                        else
                        {
                            selSql = selSql.Insert(paraFrom - 1, ",'' as ExcelServerWIID");
                        }

                        // ROW_NUMBER partitioned by work item restarts ExcelServerRN for each work
                        // item, where the identity column would number all rows in one run.
                        selSql = selSql.Replace("identity(int,1,1) as ExcelServerRN", "ROW_NUMBER() over (partition by [" + mainTab + "_wi].ExcelServerWIID order by [" + mainTab + "_wi].ExcelServerRN) as ExcelServerRN");
                        paraFrom = sql.IndexOf("insert into");
                        wiSql = sql.Substring(paraFrom);
                        wiSql = wiSql.Replace(rule.DtNameDest, wiTab);
                        paraFrom = wiSql.IndexOf(")");
                        wiSql = wiSql.Insert(paraFrom, ",ExcelServerWIID");
                        paraFrom = wiSql.IndexOf("from #t_ru", StringComparison.OrdinalIgnoreCase);
                        wiSql = wiSql.Insert(paraFrom - 1, ",_a.ExcelServerWIID");
                        paraFrom = wiSql.IndexOf("from #t_ru", StringComparison.OrdinalIgnoreCase);
                        wiSql = wiSql.Insert(paraFrom + 5, "ES_WorkItem,");
                        wiCond = "ES_WorkItem.WiId = _a.ExcelServerWIID";
                        if (rule.UpdTmpCase == true && rule.UpdWfHisData == false)
                        {
                            wiCond += " and (ES_WorkItem.state1 = 1";
                            wiCond += " or ES_WorkItem.state1 = 0 and ES_WorkItem.IsFirst = 1)";
                        }
                        // The drop statement is set aside, the work-item condition goes in one
                        // character before the end of the trimmed insert, and the drop is put back
                        // after it.
                        paraFrom = wiSql.IndexOf("drop table");
                        string dropSql = wiSql.Substring(paraFrom);
                        wiSql = wiSql.Substring(0, paraFrom).TrimEnd();
                        wiSql = wiSql.Insert(wiSql.Length - 1, (wiSql.ToLower().IndexOf("as _a where") > -1 ? " and " : " where ") + wiCond);
                        wiSql +=  dropSql;
                        wiSql = selSql + wiSql;
                    }
                    break;
            }

            // Runs the _wi statement with the main statement's parameters and transaction mode.
            // Failures are recorded and return false.
            dbaDest.ExecSql(ref wiSql, ps, "", false, useTrans);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleAgent.UpdTmpCase: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Runs the spec's SqlForSelect on a new server connection and returns its rows in rs. Text
    /// with exactly one ";" splits in two: the first part runs as a statement and the second is
    /// queried. Any other text is queried whole.
    /// </summary>
    void QueryForSelect(cRuleBase rule, ref IESRecordset rs, bool useDb = false)
    {
        IDBAccessor srvDba = DBHelper.CreateDba(m_oConnState);
        SpecSqls sqls = new SpecSqls();
        cESParams ps = new cESParams();
        ParseSpec(rule.RuleSpec, ref sqls, ref ps, false, useDb, true, srvDba);
            
        string sql = sqls.SqlForSelect;
        if (string.IsNullOrEmpty(sql)) return;

        string[] ts;
        string s;
        ts = sql.Split(';');
        s = "";
        if (ts.Length == 2)
        {
            s = SqlHelper.MakeSql(ts[0], ps, m_oConnState.dbmsType, "", false
                    , false);
            srvDba.ExecSql(ref s, ps);
            sql = ts[1];
        }
        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
            , false);
        rs = srvDba.CommitQuery(sql, ps, "", true, false);
    }

    /// <summary>
    /// Appends the first column of each SqlResave row to resaveList as a comma list, keeping any
    /// entries already there. It uses the same one-";" split as QueryForSelect.
    /// </summary>
    void GetResaveList(cRuleBase rule, ref string resaveList, bool useDb = false)
    {
        IDBAccessor srvDba = DBHelper.CreateDba(m_oConnState);
        SpecSqls sqls = new SpecSqls();
        cESParams ps = new cESParams();
        ParseSpec(rule.RuleSpec, ref sqls, ref ps, false, useDb, true, srvDba);
        string sql = sqls.SqlResave;
        if (string.IsNullOrEmpty(sql)) return;
        
        string[] ts;
        string s;
        ts = sql.Split(';');
        s = "";
        if (ts.Length == 2)
        {
            s = SqlHelper.MakeSql(ts[0], ps, m_oConnState.dbmsType, "", false
                    , false);
            srvDba.ExecSql(ref s, ps);
            sql = ts[1];
        }

        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", m_oConnState.dbmsType != DBMSTypes.mssql2000 && rule.RuleType == Enum_RuleType.eRuleInsDetail
            , false);
        IESRecordset rs = srvDba.CommitQuery(sql, null, "", true, false);
        using (rs)
        {
            while (rs.eof == false)
            {
                Pubfunc.f_appItemToList(rs.get_fieldsText(0, ""), ref resaveList, ",", false);
                rs.MoveNext();
            }
        }
    }

    /// <summary>
    /// When the destination table has rows with the system changed flag set, encrypts its fields
    /// through the field repository and commits dba's transaction. A failed commit is rolled back
    /// and raised as an error.
    /// </summary>
    void EncryptChangedData(cRuleBase rule)
    {
        string sql = string.Format("select count(1) from {0} where {1}=1", SqlHelper.AddSquareBrackets(rule.DtNameDest, dba.DBMSType), SqlHelper.SysFldName(CESEnum_SysFld.sysChanged));
        IESRecordset rs = dba.CommitQuery(sql, null, "", true);
        int changed;
        using (rs)
        {
            changed = rs.get_fieldsInt(0);

            if (changed > 0)
            {
                ESRtTableRepo tabRepo = new ESRtTableRepo();
                tabRepo.Connect(dba);
                ESRtTable eLRt = tabRepo.GetBO_onRtIdRttName(rule.RtIdDest, rule.DtNameDest);
                if (eLRt== null)
                {
                    ThrowError(tabRepo.ErrInfo);
                }

                ESRtFieldRepo fldRepo = new ESRtFieldRepo();
                fldRepo.Connect(dba);
                fldRepo.EncryptFields(rule.DtNameDest, eLRt.Fields, Enum_DataEncrypt_TriggerType.ByUpdRule);
                if (!dba.CommitTrans())
                {
                    dba.RollbackTrans();
                    ThrowError(dba.errDescription);
                }
            }
        }
    }

    /// <summary>
    /// Same split as QueryForSelect, on the given accessor: text with exactly one ";" runs its
    /// first part, then queries the second.
    /// </summary>
    IESRecordset QueryWithPreSql(IDBAccessor dbaSrc, string sql, ref cESParams ps)
    {
        string[] ts;
        string s;
        ts = sql.Split(';');
        s = "";
        if (ts.Length == 2)
        {
            s = SqlHelper.MakeSql(ts[0], ps, m_oConnState.dbmsType, "", false
                    , false);
            dbaSrc.ExecSql(ref s, ps);
            sql = ts[1];
        }
        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
            , false);
        IESRecordset rs = dbaSrc.CommitQuery(sql, ps, "", true, false);
        return rs;
    }

    /// <summary>
    /// Runs the spec's rollbacksql with ExcelServerRc1 bound to rc1. An empty attribute does
    /// nothing. SQL that does not contain the variable raises an error before anything runs.
    /// </summary>
    internal void CreateCalFld(IDBAccessor dbaDest, string spec, string rc1, bool useDb = true)
    {
        XmlElement specEle = GetSpecElement(spec, !useDb);
        string sql = Pubfunc.getNodeAttr(specEle, "rollbacksql", "");
        if (string.IsNullOrEmpty(sql))
        {
            return;
        }

        if (sql.IndexOf(RulePubFunc.cst_SysVar_Rc1) < 0)
        {
            ThrowError("No 'ExcelServerRc1' appeared in the rollback sql: " + sql);
        }

        cESParams ps = new cESParams();
        DBHelper.SetCol(ref ps, RulePubFunc.cst_SysVar_Rc1, rc1, ESDataTypes.esString);
        sql = SqlHelper.MakeSql(sql, ps, m_oConnState.dbmsType, "", false
            , false);
        dbaDest.ExecSql(ref sql, ps, "", true);
    }

    /// <summary>
    /// Replaces &lt;...&gt; tokens in text. Tokens starting with "{" take system-variable or user
    /// values. Tokens of the form T&lt;table&gt;.F&lt;field&gt; take the case's field values. For
    /// example, "Total &lt;T3.F7&gt; for &lt;{u}&gt; of &lt;T3.F9&gt;" collects {u} and fields 7
    /// and 9 of table 3. Tokens with no value are left in place.
    /// </summary>
    internal string FillSpecText(string sSpec, string logicSpec)
    {
        try
        {
            if (string.IsNullOrEmpty(sSpec))
            {
                return "";
            }

            List<string> idents = new List<string>();
            Dictionary<int, string> rtfsToShow = new Dictionary<int, string>();
            string v1 = "";
            string v2 = "";
            int tst = 0;
            int tabIdL = 0;
            int fldIdL = 0;
            string strVarok = sSpec;
            int sp1 = 0;
            int sp2 = 0;
            string vns = "";

            sp1 = strVarok.IndexOf('<');
            // Scans a shrinking copy of the text, so each search starts after the last token.
            // Field ids per table are kept as a comma list without repeats.
            while (sp1 >= 0)
            {
                sp2 = strVarok.IndexOf('>', sp1 + 1);
                if (sp2 < 0)
                {
                    break;
                }

                vns = strVarok.Substring(sp1 + 1, sp2 - sp1 - 1);
                if (vns.Substring(0, 1) == "{")
                {
                    idents.Add(vns);
                }
                else
                {
                    fldIdL = vns.IndexOf('.');
                    if (fldIdL > -1 && System.Text.RegularExpressions.Regex.IsMatch(vns, @"^T\d+.F\d+$"))
                    {
                        v1 = vns.Substring(0, fldIdL);
                        tabIdL = int.Parse(v1.Substring(1));
                        v2 = vns.Substring(fldIdL + 1);
                        tst = int.Parse(v2.Substring(1));
                        if (rtfsToShow.ContainsKey(tabIdL) == false)
                        {
                            rtfsToShow.Add(tabIdL, tst.ToString());
                        }
                        else
                        {
                            rtfsToShow[tabIdL] = rtfsToShow[tabIdL] + (Pubfunc.f_itemExists(tst.ToString(), rtfsToShow[tabIdL], ",") ? "" : "," + tst.ToString());
                        }
                    }
                }

                strVarok = strVarok.Substring(sp2 + 1);
                sp1 = strVarok.IndexOf('<');
            }

            strVarok = sSpec;

            string vName = "";
            foreach (string s in idents)
            {
                vName = "";

                if (sysVarValues.ContainsKey(s))
                {
                    vName = sysVarValues[s].ToString();
                }
                else 
                {
                    // User info is reloaded when the name is missing, and always for the current
                    // date and date-time names, so those reflect the moment of the call.
                    if (m_dUserInfo.ContainsKey(s) == false || s == RulePubFunc.cst_SysVar_currentDate || s == RulePubFunc.cst_SysVar_currentDateTime)
                    {
                        LoadUserInfo(m_tCaseInfo.UserId, true, m_oConnState.loginInfo.sesId);
                    }

                    if (m_dUserInfo.ContainsKey(s))
                    {
                        vName = m_dUserInfo[s].ToString();
                    }
                }

                if (string.IsNullOrEmpty(vName) == false) 
                {
                    strVarok=strVarok.Replace("<" +s + ">", vName);
                }
            }

            if (rtfsToShow.Count == 0)
            {
                return strVarok;
            }

            string sql = "";
            string v14 = "";
            IESRecordset vDs = null;
            cESParams vParams = new cESParams();
            Dictionary<string, object> vLst3 = new Dictionary<string, object>();
            // With a case key and a local database, field values come from the local case tables.
            // Otherwise one select per table reads the server row whose ExcelServerRcId is the
            // case's RcId, quoted like @rcid.
            if (string.IsNullOrEmpty(m_tCaseInfo.KK) == false && string.IsNullOrEmpty(m_sLocalDbKey) == false)
            {
                EnsureLocalDba();
                ESRtTableRepo eLrtRepo = new ESRtTableRepo();
                foreach (int ti in rtfsToShow.Keys)
                {
                    eLrtRepo.GetExcelScriptData_(m_tCaseInfo.RtTables.ItemById(ti), rtfsToShow[ti], m_tCaseInfo.KK, ref vLst3, true, m_oLocalDba);
                }
            }
            else
            {
                string[] fis = null;
                ESRtTables eLRts = m_tCaseInfo.RtTables;
                ESRtTable eLRt = null;
                ESRtField eLF = null;

                foreach (int ti in rtfsToShow.Keys)
                {
                    eLRt = eLRts.ItemById(ti);
                    fis = rtfsToShow[ti].Split(',');
                    v14 = "";
                    for (int i1 = 0; i1 < fis.Length; i1++)
                    {
                        eLF = eLRt.Fields.ItemById(int.Parse(fis[i1]));
                        Pubfunc.f_appItemToList(string.Format("{0}.{1} as F{2}", eLRt.RefName, eLF.RealName, eLF.Id), ref v14, ",", false);
                    }

                    sql = string.Format("select {0} from {1} where {1}.ExcelServerRcId='{2}'", v14, eLRt.RefName, m_tCaseInfo.RcId.Replace("'", "''"));

                    vDs = m_oDba.ExecQuery(sql, vParams);
                    // A table with no server row returns the text with only the variables
                    // replaced.
                    if (vDs.eof)
                    {
                        return strVarok;
                    }

                    for (var i = 0; i < vDs.fieldCount; i++)
                    {
                        vLst3.Add(string.Format("T{0}.{1}", ti,vDs.get_fieldName(i)), (vDs.get_fields(i)).ToString());
                    }
                }
            }

                
            if (vLst3.Count > 0)
            {
                object vi = "";
                foreach (string vs in vLst3.Keys)
                {
                    vi = vLst3[vs];
                    strVarok = strVarok.Replace("<" + vs + ">", vi == null ? "" : vi.ToString());
                }
            }

            return strVarok;
        }
        catch (Exception)
        {
            // Any failure raises an error carrying the logic spec rather than the cause.
            ThrowError("Error in cESM.GetIndexSpec_: " + logicSpec);
            return "";
        }
    }

    /// <summary>
    /// Exports a cax writer rule's rows to a new local database file
    /// &lt;workDir&gt;/&lt;TargetDt&gt;.db, with one table built from the cax dictionary, and
    /// returns its path. It returns "" when there are no rows, the dictionary has no columns, or an
    /// error occurs. The recordset and the file connection are always released.
    /// </summary>
    internal string ExportCax(cRuleCadWriter rule, string caxLocalDb = "", object caller = null)
    {
        IDBAccessor dDba = null;//在此处创建独立的数据库连接
        IESRecordset record = null;
        try
        {
            int totalRowCount = 0;
            record = GetRecordset(rule.RuleSpec, ref totalRowCount, 0, 1, "", "", caxLocalDb);
            if (record == null)
            {
                return "";
            }

            if (record.eof)
            {
                return "";
            }

            string sql2 = GetCaxFieldsSql(rule.CaxDocType, rule.TargetDt);

            if (string.IsNullOrEmpty(sql2))
            {
                return "";
            }

            string sa1 = m_oConnState.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + rule.TargetDt + ".db";//在工作目录得到导出cax的sqlite文件

            // Deletes any earlier file, so the create table statement starts on an empty database.
            if (System.IO.File.Exists(sa1))
            {
                System.IO.File.Delete(sa1);
            }

            cESParams para1 = new cESParams();
            dDba = DBHelper.CreateDba2Local(sa1, sa1);
            dDba.BeginTrans();
            string sn2 = CaxFunc.getLocCaxTabName(rule.TargetDt, rule.CaxDocType);//获取导出cax的sqlite中的表名
            string sql1 = string.Format("create table {0}({1})", sn2, sql2);

            dDba.ExecSql(ref sql1, para1);
            string v1 = "";
            object v2 = null;

            while (record.eof == false)
            {
                // Parameters are rebuilt for each row with the source column types, and null
                // values are bound as NULL.
                para1.Clear();
                for (int i= 0; i < record.fieldCount; i++)
                {
                    v1 = record.get_fieldName(i);
                    v2 = record.get_fields(i);
                    DBHelper.SetColObject(ref para1, v1, v2, record.get_fieldType(i), v2 == null);
                }

                dDba.InsertTable(sn2, para1);
                record.MoveNext();
            }

            dDba.CommitTrans();

            return sa1;
        }
        catch (Exception ex)
        {
            SetErr("Error in cRuleAgent.ExecuteCaxWriter: " + ex.Message, CESEnum_ErrType.Customed, "");
            return "";
        }
        finally
        {
            if (record != null)
            {
                record.Dispose();
            }

            if (dDba != null)
            {
                dDba.CloseConn();
            }
        }

    }

    /// <summary>
    /// Builds a column list for create table from the cax dictionary: "name type" for each field of
    /// the named table, then ",CAXS_Flag numeric". Lengths default to 256, but dt values 5 and 7
    /// take theirs from strLen. A missing tabs node or table returns "", which ExportCax treats as
    /// nothing to export.
    /// </summary>
    string GetCaxFieldsSql(CESEnum_CaxDocType docType, string tabName)
    {
        string cax = CaxFunc.GetCaxDD((int)docType);
        m_oXmlDoc.LoadXml(cax);
        XmlElement root = m_oXmlDoc.DocumentElement;

        XmlElement tabs = (XmlElement)root.SelectSingleNode("/dd/tabs");
        if (tabs == null)
        {
            return "";
        }
        XmlElement tabEle = (XmlElement)tabs.SelectSingleNode(string.Format(".//tab[@name='{0}']", tabName));
        if (tabEle == null)
        {
            return "";
        }
        XmlNodeList flds = tabEle.SelectNodes("flds/fld");
        string fldsSql = "";
        int len = 0;
        int dt = 0;
            
        string fldSql = "";
        foreach (XmlElement f in flds)
        {
            len = 256;
            dt = Pubfunc.getNodeAttr(f, "dt", 0);
            if (dt == 5 || dt == 7)
            {
                len = Pubfunc.getNodeAttr(f, "strLen", 256); 
            }
            fldSql = Pubfunc.getNodeAttr(f, "name", "") +" "+ CaxFunc.GetSqlDataType_(dt, len);
            Pubfunc.f_appItemToList(fldSql, ref fldsSql, ",", false);
        }
        fldsSql += ",CAXS_Flag numeric";
        return fldsSql;
    }

    /// <summary>
    /// Case context shared by the agent. Its defaults are empty strings and empty collections, so
    /// InitForApp only needs to set what it is given.
    /// </summary>
    class CaseInfo
    {
        public int UserId;
        public bool RuleCycle;
        public string RtId = "";
        public string RcId = "";
        public string KK = "";
        public string TaskName = "";
        public ESRtTables RtTables = new ESRtTables();
        public cRules Rules = new cRules();
        public string ProcParams = "";
    }

    /// <summary>
    /// One record-field value for FillParams. DataType defaults to integer and IsNull to false
    /// until set.
    /// </summary>
    class FldValue
    {
        public bool IsNull;
        public object Value;
        public int FldId;
        public ESDataTypes DataType = ESDataTypes.esInteger;
    }

    /// <summary>
    /// The SQL statements and flags read from one spec element's attributes. Each missing attribute
    /// leaves an empty string, or DBType 0 and HasMatchOp false.
    /// </summary>
    class SpecSqls
    {
        public DBMSTypes DBType;
        public bool HasMatchOp;
        public string DsName = "";
        public string Sql = "";
        public string BakSql = "";
        public string SqlForSelect = "";
        public string SqlResave = "";
        public string SqlForPic = "";
        public string SqlForLink = "";
        public string TempTabName = "";
        public string MatchRtfIds = "";

        /// <summary>
        /// Parses with its own GetSpecElement, which uses a new XmlDocument and leaves the agent's
        /// shared document untouched.
        /// </summary>
        public void Load(string spec, bool forLocal = false)
        {
            XmlElement specEle = GetSpecElement(spec, forLocal);
            Load(specEle);
        }

        public void Load(XmlElement spec)
        {
            Sql = Pubfunc.getNodeAttr(spec, "sql", "");
            BakSql = Pubfunc.getNodeAttr(spec, "baksql", "");
            SqlForSelect = Pubfunc.getNodeAttr(spec, "sqlForSelect", "");
            SqlResave = Pubfunc.getNodeAttr(spec, "sqlResave", "");
            SqlForPic = Pubfunc.getNodeAttr(spec, "sqlForPic", "");
            SqlForLink = Pubfunc.getNodeAttr(spec, "sqlForLink", "");
            DBType = (DBMSTypes)Pubfunc.getNodeAttr(spec, "DBType", 0);
            DsName = Pubfunc.getNodeAttr(spec, "dsName", "");
            // Only the attribute value 1 turns on the match operation, which drives the Oracle
            // wrap in GetRecordset.
            HasMatchOp = Pubfunc.getNodeAttr(spec, "hasMatchOp", 0) == 1;
            TempTabName = Pubfunc.getNodeAttr(spec, "tempTabName", "");
            MatchRtfIds = Pubfunc.getNodeAttr(spec, "matchRtfIds", "");
        }

        /// <summary>
        /// Same variant choice as the agent's GetSpecElement: usedb 0 for local, 1 otherwise, root
        /// returned for a non-specs document, and parse errors as spec_error.
        /// </summary>
        XmlElement GetSpecElement(string spec, bool forLocal = true)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(spec);
                XmlElement root = doc.DocumentElement;
                if (root.Name.ToLower() == "specs")
                {
                    int sta = forLocal ? 0 : 1;
                    XmlNode node = root.SelectSingleNode(string.Format("spec[@usedb={0}]", sta));
                    return (XmlElement)node;
                }
                return root;
            }
            catch (Exception ex)
            {
                throw new ESUserInputException((int)SpecErr.spec_error, ex.Message);
            }
        }
    }

    /// <summary>
    /// Keyed rule list used for both the to-apply and applied queues.
    /// </summary>
    class RuleList : BOList<cRuleBase>
    {
    }

    /// <summary>
    /// The web form's table growth: moves the template (tpXml, its ts/t tables and frames, the
    /// sheet's row or column count and sizes, the cell styles under WebContent/cs), the lock area
    /// and the print properties for insertRowNum rows ("r") or columns ("c") inserted into table
    /// tId after insertBase - 1 (0: before the table's end). insertBase returns that line.
    /// belowLastRow: the rows go below the table's last row, which the lock area then follows.
    /// </summary>
    public bool ExpandTableForWeb(ref string tpXml, int tId, ref string lockAreaXml, ref string printProp, int insertRowNum,
        string insertAt, ref int insertBase, bool belowLastRow = false, string sD = "")
    {
        // Reads the template. The table's i attribute is compared as a number in XPath, so tId
        // needs no quotes.
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(tpXml);
        XmlElement tpRoot = doc.DocumentElement;
        XmlElement tNode = (XmlElement)tpRoot.SelectSingleNode("ts/t[@i=" + tId + "]");
        // A list joined with its detail table (s=3) grows within its first field's range.
        XmlElement rng = tNode.GetAttribute("s") == "3" ? (XmlElement)tNode.SelectSingleNode("f[@hm=0]") : tNode;
        // insertAt picks the attribute pair: "r" reads r1 and r2, "c" reads c1 and c2.
        int r1 = int.Parse(rng.GetAttribute(insertAt + "1"));
        int r2 = int.Parse(rng.GetAttribute(insertAt + "2"));
        // Without a caller base, the line is one above the table's end for inserts, or one below
        // its start when insertRowNum is negative. A base above the range is clamped to one past
        // its start. For example, with r1=5 and r2=10: base 0 gives 9, base 7 gives 6, and base 3
        // gives 6.
        int rcBase = insertBase > 0 ? insertBase - 1 : int.Parse(tNode.GetAttribute(insertAt + (insertRowNum < 0 ? "1" : "2"))) + (insertRowNum < 0 ? 1 : -1);
        if (r1 > rcBase) rcBase = r1 + 1;
        string sh = tNode.GetAttribute("sh");
        string a1 = insertAt + "1", a2 = insertAt + "2";
        // The frame on the far side (hm 2 for rows, 1 for columns) keeps its place.
        string fixedHm = insertAt == "r" ? "2" : "1";
        // The table's end and every frame's end move by the inserted count, except the frame that
        // keeps its place.
        Shift(tNode, a2, insertRowNum);
        foreach (XmlElement f in tNode.ChildNodes)
        {
            if (f.GetAttribute("hm") != fixedHm) Shift(f, a2, insertRowNum);
        }
        // Both XPath strings leave the predicate open so the comparisons below can close it. They
        // cover other tables and their frames on the same sheet. Items starting after the line
        // move whole, and items spanning it only stretch their end.
        foreach (string path in new[] { "ts/t[@i!='" + tId + "' and @sh='" + sh + "'", "ts/t/f[../@i!='" + tId + "' and @sh='" + sh + "'" })
        {
            foreach (XmlElement e in tpRoot.SelectNodes(path + " and @" + a1 + ">" + rcBase + "]"))
            {
                Shift(e, a1, insertRowNum);
                Shift(e, a2, insertRowNum);
            }
            foreach (XmlElement e in tpRoot.SelectNodes(path + " and @" + a1 + "<=" + rcBase + " and @" + a2 + ">" + rcBase + "]"))
                Shift(e, a2, insertRowNum);
        }
        if (!string.IsNullOrEmpty(lockAreaXml) && lockAreaXml != "*")
        {
            XmlDocument lockDoc = new XmlDocument();
            lockDoc.LoadXml(lockAreaXml);
            // Normally the lock area follows the base line. When rows go below the last row and
            // the caller's base equals the end, the table's end line is used instead.
            int jg = belowLastRow && insertBase == r2 ? r2 : rcBase;
            string cells = "sh/cell[../@i=" + sh + " and @";
            foreach (XmlElement e in lockDoc.DocumentElement.SelectNodes(cells + a1 + ">" + jg + "]")) Shift(e, a1, insertRowNum);
            foreach (XmlElement e in lockDoc.DocumentElement.SelectNodes(cells + a2 + ">=" + jg + "]")) Shift(e, a2, insertRowNum);
            // A lock cell starting on that line with no end gains one covering the new lines. For
            // example, r1=6 with three inserted rows gets r2=9.
            foreach (XmlElement e in lockDoc.DocumentElement.SelectNodes(cells + a1 + "=" + jg + " and not(@" + a2 + ")]"))
                e.SetAttribute(a2, (int.Parse(e.GetAttribute(a1)) + insertRowNum).ToString());
            lockAreaXml = lockDoc.DocumentElement.OuterXml;
        }
        XmlElement shNode = (XmlElement)tpRoot.SelectSingleNode("WebContent/bk/sh[@i='" + sh + "']");
        // The sheet's row or column count attribute (rn or cn) grows by the inserted count, and
        // row heights or column widths past the base move down.
        Shift(shNode, insertAt + "n", insertRowNum);
        string sizes = insertAt == "r" ? "att/rows/rowheight/row[@" : "att/cols/colwidth/col[@";
        foreach (XmlElement e in shNode.SelectNodes(sizes + a1 + ">" + rcBase + "]")) Shift(e, a1, insertRowNum);
        foreach (XmlElement e in shNode.SelectNodes(sizes + a2 + ">" + rcBase + "]")) Shift(e, a2, insertRowNum);
        XmlElement csNode = (XmlElement)tpRoot.SelectSingleNode("WebContent/cs/cssh[@i=" + sh + "]");
        if (csNode != null) ShiftForInsert(csNode, "cs", insertAt, rcBase, insertRowNum, true);
        if (!string.IsNullOrEmpty(printProp))
        {
            XmlDocument printDoc = new XmlDocument();
            printDoc.LoadXml(printProp);
            XmlElement propNode = (XmlElement)printDoc.DocumentElement.SelectSingleNode("RT/Sheet[@sh=" + sh + "]");
            if (propNode != null) ShiftForInsert(propNode, "row", insertAt, rcBase, insertRowNum, false);
            printProp = printDoc.DocumentElement.OuterXml;
        }
        tpXml = tpRoot.OuterXml;
        // The base actually used is handed back, so the caller knows where the lines went in.
        insertBase = rcBase;
        return true;
    }

    /// <summary>
    /// Adds n to an integer attribute. The attribute must exist and parse as an integer, or
    /// int.Parse throws.
    /// </summary>
    static void Shift(XmlElement e, string attr, int n)
    {
        e.SetAttribute(attr, (int.Parse(e.GetAttribute(attr)) + n).ToString());
    }

    /// <summary>
    /// Entries (cell styles, print rows) at or after the base line move by n; the cell styles of a
    /// repeated row (_Type 'r') on the base line are copied to each new line; repeated groups
    /// from the base line on move once more.
    /// </summary>
    static void ShiftForInsert(XmlElement node, string tag, string insertAt, int rcBase, int n, bool copyRepeated)
    {
        // at is the XPath attribute test and a2 the end attribute, for example @r and r2 for rows.
        string at = "@" + insertAt, a2 = insertAt + "2";
        foreach (XmlElement e in node.SelectNodes("//" + tag + "[" + at + " >= " + rcBase + "]"))
        {
            Shift(e, insertAt, n);
            if (e.HasAttribute(a2)) Shift(e, a2, n);
        }
        if (copyRepeated)
        {
            foreach (XmlElement e in node.SelectNodes("//" + tag + "[" + at + " = " + rcBase + "][" + at + "_Type = 'r']"))
            {
                // Each copy is appended to node and moved by its index, so n copies take the n
                // lines after the original.
                for (int i = 1; i <= n; i++)
                {
                    XmlElement copy = (XmlElement)e.CloneNode(true);
                    node.AppendChild(copy);
                    Shift(copy, insertAt, i);
                    if (copy.HasAttribute(a2)) Shift(copy, a2, i);
                }
            }
        }
        string type = "//" + tag + "[" + at + "_Type = ";
        foreach (XmlElement e in node.SelectNodes(type + "'r' and " + at + " >= " + rcBase + "] | " + type + "'r2' and @" + (copyRepeated ? insertAt : a2) + " = " + rcBase + "]"))
            Shift(e, insertAt, n);
    }
}
