/*
 * Builds and runs paged SQL queries over the rows stored for a report template: the main data
 * table joined to ES_RepCase (alias rep), optionally with work item, workflow task and sub table
 * data, per-user access rules, free-text search, structured filters and saved sort options. Init
 * turns the template description (ESRtTables) into BOTable definitions: the main table aliased dt,
 * other template tables aliased dt_<id>, and system tables aliased rep, wi and wt. The SQL
 * builders read column lists and aliases back from those definitions. Each public read method
 * first calls initTmpTables, which fills the shared pt_ and ptRt fields. It then calls
 * _GetData_initSql, which calls Init and assembles the column list, FROM text and WHERE text as
 * strings; joins, permission columns and ordering are appended before SqlHelper pages the result.
 * The XmlDocument xd and the NoSearchTables list are shared across calls on one instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Xml;

using CLDBCommon;

public class cGetData : BOSet
{
    /// <summary>
    /// Shared parse buffer used by _GetData_parseShowField, _GetDataRc_attchFilter,
    /// GetWhereForAllrcIdByUser_ and _GetGrpTreeSql; each LoadXml replaces the previous content, so
    /// none of these methods can rely on what another one left in it.
    /// </summary>
    XmlDocument xd = new XmlDocument();
    /// <summary>
    /// Template tables for the current request. initTmpTables replaces this with the caller's
    /// ESRtTables or loads a set; Init, the filter parsers and the sort-option reader all resolve
    /// table and field ids through it, so initTmpTables has to run before them.
    /// </summary>
    ESRtTables pt_ = new ESRtTables();
    /// <summary>
    /// Second template table set, filled at most once per instance by initTmpTables and only for a
    /// local template of type objRt; _GetWhereByDataFlds resolves the field ids of data-based read
    /// rules through it.
    /// </summary>
    ESRtTables ptRt;
    /// <summary>
    /// Comma list of display names of sub tables that _GetData_initSql left out of free-text search
    /// because they held 30000 or more rows; it is only appended to, and nothing in this class
    /// resets it, so it accumulates across calls on one instance.
    /// </summary>
    public string NoSearchTables = "";
	public cGetData()
	{
    }

    /// <summary>
    /// Sets up the BOTable definitions for one template table and hands back, through the ref
    /// arguments, the table's join type string, the template ORDER BY list, the hidden column names
    /// and the LEFT JOIN text of join-type attached fields. A null or empty table set and an
    /// unknown tname are reported through ThrowError before any table is touched.
    /// </summary>
    public void Init(ESRtTables ts, string tname, ref string joinType, ref string orderBy, ref string hiddenCols, ref string attchJoin, bool fromMobile = false)
    {
        if (ts == null)
        {
            ThrowError("No tables defined on th template.");
        }
        if (ts.Count == 0)
        {
            ThrowError("No tables defined on th template.");
        }
        if (!ts.ContainsKey(tname))
        {
            ThrowError(string.Format("Table {0} is not defined.", tname));
        }
        ESRtTable t = ts.Item(tname);
        // _GetData_initSql places this string between 'inner' and 'join' when it joins the main
        // view to ES_RepCase.
        joinType = t.JoinTypeStr;
        initMainTable(t, ref orderBy, ref hiddenCols, ref attchJoin, fromMobile, false);
        ClearSubTables();
        // The main table is defined before this loop because both the skip test here and the one
        // inside initSubTable compare against MainTable.TableName.
        foreach (ESRtTable o in ts)
        {
            if (o.Name == MainTable.TableName)
            {
                continue;
            }
            initSubTable(o);
        }

        // The system tables are added after the template tables, and in this order because
        // init_ES_WfTask declares a key from ES_Workitem, which must already exist. Their aliases
        // rep, wi and wt are the ones the hand-written joins in GetData and its sibling methods
        // refer to.
        init_ES_RepCase();
        init_ES_Workitem();
        init_ES_WfTask();
    }
    private void init_ES_RepCase()
    {
        // Alias rep matches the 'ES_RepCase as rep' join that _GetData_initSql writes, so these
        // fields can be listed by FldNames with the rep prefix in GetData, GetData_todo and
        // GetData_done.
        AddSubTable("ES_RepCase", "", "", "rep", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_RepCase", "LstFiller", ESDataTypes.esInt, "", "_lstFiller", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_RepCase", "LockState", ESDataTypes.esInt, "", "_lockState", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_RepCase", "LockDeleteState", ESDataTypes.esInt, "", "_lockDeleteState", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_RepCase", "NoticeState", ESDataTypes.esInt, "", "_noticeState", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        // FillDate, LstFillDate and PrintTime are also the columns the user sort option can name
        // through ids -1, -2 and -3 in _GetData_rt_getModiTimeStr.
        AddFldInSub("ES_RepCase", "FillDate", ESDataTypes.esDate, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_RepCase", "LstFillDate", ESDataTypes.esDate, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_RepCase", "PrintTime", ESDataTypes.esDate, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_RepCase", "WiId", ESDataTypes.esString, "", "_wiId", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        AddFldInSub("ES_RepCase", "RcId", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        AddFldInSub("ES_RepCase", "State", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);

        SubTable("ES_RepCase").Connect(m_oDba);
    }
    private void init_ES_Workitem()
    {
        AddSubTable("ES_Workitem", "", "", "wi", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_Workitem", "WiId", ESDataTypes.esString, "", "_wiId", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        AddFldInSub("ES_Workitem", "RcId", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        // IsFirst is computed: a null or 0 isFirst becomes 2 when wiType is null and 0 otherwise,
        // any other value is kept. Example: GetData left-joins ES_Workitem, so a record with no
        // matching work item row has a null wiType and shows IsFirst 2, while an existing row with
        // isFirst null and wiType set shows 0.
        AddFldInSub("ES_Workitem", "IsFirst", ESDataTypes.esInt, "", "_First", 0, false, CESEnum_SysId.none, false,
            string.Format("case when {0}(wi.isFirst,0) = 0 then case when wi.wiType is null then 2 else 0 end else {0}(wi.isFirst,0) end", SqlHelper.IsNullFunc(m_oDba.DBMSType)),
            true, "", false, false, false, false);
        AddFldInSub("ES_Workitem", "TId", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        AddFldInSub("ES_Workitem", "State", ESDataTypes.esInt, "", "_state", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        AddFldInSub("ES_Workitem", "State1", ESDataTypes.esInt, "", "_state1", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        AddFldInSub("ES_Workitem", "DlDate", ESDataTypes.esDate, "", "_dlDate", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        AddFldInSub("ES_Workitem", "ComDate", ESDataTypes.esDate, "", "_comDate", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);

        // Links ES_Workitem.RcId to ExcelServerRcId with Enum_DelAction.cascade as the first
        // action, mirroring the link initSubTable declares for each template sub table.
        AddFk("ES_Workitem", "ExcelServerRcId", "RcId", Enum_DelAction.cascade, Enum_DelAction.none);

        // _GetData_wfi calls this method again on its own and then reads this table directly with
        // SetFilter and GetOne, so the fields declared here are also what that lookup can fetch.
        SubTable("ES_Workitem").Connect(m_oDba);
    }
    private void init_ES_WfTask()
    {
        AddSubTable("ES_WfTask", "", "", "wt", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_WfTask", "TId", ESDataTypes.esInt, "", "", 0, false, CESEnum_SysId.none, false, "", true, "", false, true, false, false);
        // _dealPrt and _readPrt read prtEnabled and prtReadEnabled with nulls turned into 0 by the
        // DBMS-specific isnull function; the wt alias matches the 'left join ES_WfTask wt' that
        // GetData appends.
        AddFldInSub("ES_WfTask", "_dealPrt", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false,
            string.Format("{0}(wt.prtEnabled,0)", SqlHelper.IsNullFunc(m_oDba.DBMSType)), true, "", false, false, false, false);
        AddFldInSub("ES_WfTask", "_readPrt", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false,
            string.Format("{0}(wt.prtReadEnabled,0)", SqlHelper.IsNullFunc(m_oDba.DBMSType)), true, "", false, false, false, false);
        // This overload names both tables: ES_Workitem.TId relates to ES_WfTask.TId, which is why
        // init_ES_WfTask must run after init_ES_Workitem.
        AddFk("ES_Workitem", "ES_WfTask", "TId", "TId", Enum_DelAction.cascade, Enum_DelAction.none);

        SubTable("ES_WfTask").Connect(m_oDba);
    }
    /// <summary>
    /// 设置 MainTable,AddFld
    /// </summary>
    private void initMainTable(ESRtTable t, ref string orderBy, ref string hiddenCols, ref string attchJoin, bool fromMobile = false, bool withHiddenFld = false)
    {
        // The main table always gets alias dt, and every hand-written SQL fragment in this class
        // (dt.ExcelServerRcId, dt.ExcelServerWiId, 'as dt') depends on it. setTableFld takes the
        // BOTable by ref, which is why it goes through the local bot.
        MainTable.SetTableName(t.Name, t.RefName, "", "dt", "");

        BOTable bot = MainTable;
        // isSubBOT is false here, so the ORDER BY list built by setTableFld lands in the caller's
        // orderBy; withHiddenFld decides whether hidden fields that take no part in ordering are
        // still selected.
        setTableFld(t, ref bot, ref orderBy, ref hiddenCols, ref attchJoin, true, fromMobile, false, withHiddenFld);
        bot.Connect(m_oDba);
    }
    private void initSubTable(ESRtTable t)
    {
        if (t.Name == MainTable.TableName)
        {
            return;
        }
        // A table listed twice in ts is defined only once; the first entry wins.
        if (m_SubTables.ContainsKey(t.Name))
        {
            return;
        }
        string hc = "";
        // Template sub tables get alias dt_<table id>. _GetData_initSql relies on that prefix to
        // pick which sub tables free-text search covers, and _DataFilterStr2Object puts the alias
        // into filter conditions. The fifth argument is true only for simple-style tables.
        AddSubTable(t.Name, t.RefName, "", "dt_" + t.Id.ToString(), t.Style == CESEnum_TabStyle.simple, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        BOTable bot = m_SubTables[t.Name];
        string ac = "";
        // The local hc receives both the order list and the hidden column list, so neither is kept
        // for sub tables. Only the attach join text in ac is stored, in the sub table's AttchJoin
        // property, which the free-text search inserts after the sub table's view name.
        setTableFld(t, ref bot, ref hc, ref hc, ref ac, true, false, true, false);
        m_hSubTableProp[t.Name].AttchJoin = ac;

        // Ties each sub table to the main table through ExcelServerRcId on both sides, the same
        // column the EXISTS filters in _GetData_initSql and _GetDataRc_attchFilter join on.
        AddFk(t.Name, "ExcelServerRcId", "ExcelServerRcId", Enum_DelAction.cascade, Enum_DelAction.none);
        bot.Connect(m_oDba);
    }
    /// <summary>
    /// Declares the fields of template table t on bot. It also extends hiddenCols with hidden
    /// column names, appends LEFT JOIN text for join-type attached fields to attch, and rebuilds
    /// mainOrd as the ORDER BY list. Attached fields are handled only when useAlias is true, as
    /// both callers in this class pass. The AttchExprSpec of t's attached field objects is
    /// rewritten in place, so later readers of t such as GetData's mobile branch see the rewritten
    /// expressions.
    /// </summary>
    private void setTableFld(ESRtTable t, ref BOTable bot, 
        ref string mainOrd, ref string hiddenCols, ref string attch, 
        bool useAlias = false, bool fromMobile = false, bool isSubBOT = false, bool withHiddenFld = false)
    {
        bool _notFromMobile = false;
        string Alias = "";
        bool _hiddenAllProp = false;
        int maxOrd = 0;
        // Hidden field ids come from two comma lists merged into hFlds. An ordinary field counts
        // as hidden when its Hidden flag is set or its id is in hFlds; an attached field only by
        // its id.
        string hFlds = t.HiddenFlds;
        if (!string.IsNullOrEmpty(t.HiddenFldsOnWorkbench))
        {
            Pubfunc.f_mergeSet(t.HiddenFldsOnWorkbench, ref hFlds, ',');
        }
        // Fields are declared in workbench order; an id in this list that is not an ordinary field
        // of t is looked up among the attached fields instead.
        List<int> ordFld = t.OrdFieldsOnWorkbench();
        if (useAlias)
        {
            int ct = 0;
            List<ESAttchField> attchFlds = t.AttchFields;
            // Join-type attached fields sharing the same JoinCond XML share one LEFT JOIN.
            // Example: two fields on condition A and one on condition B produce aliases
            // <table>_att1 and <table>_att2, numbered in group order, and each field's expression
            // is rewritten to use its group's alias.
            foreach (var attchGrp in attchFlds.Where(_field => _field.AttchType == CESEnum_AttchFldType.JoinFld).GroupBy(_field => _field.JoinCond))
            {
                ESAttchField jcFld = attchGrp.FirstOrDefault();
                ct++;
                string dtAlias = t.Name + "_att" + ct.ToString();
                foreach (var groupItem in attchGrp)
                {
                    // The bracketed name of the joined table inside each expression of the group
                    // becomes the bracketed alias, so the select expression reads the joined copy
                    // rather than naming the table.
                    groupItem.AttchExprSpec = groupItem.AttchExprSpec.Replace(jcFld.Dt.AddSquareBrackets(this.dba.DBMSType), dtAlias.AddSquareBrackets(this.dba.DBMSType));
                }
                string onJoinSql = string.Format(" left join {0} {1} on ", jcFld.Dt, dtAlias);
                List<string> onJoinOneF1F2Temp = new List<string>();
                XmlDocument xmlpt = new XmlDocument();
                // JoinCond is XML whose child elements carry left and right attributes in
                // table.field form, and only the part after the first dot is used. Example:
                // left="Cust.Code" and right="Ord.CustNo" on the main table give '<alias>.[Code] =
                // dt.[CustNo]' (brackets per DBMS); several children are joined with 'and'.
                xmlpt.LoadXml(jcFld.JoinCond);
                foreach (XmlElement xeItem in xmlpt.DocumentElement.ChildNodes)
                {
                    onJoinOneF1F2Temp.Add(string.Format("{0}.{1} = {2}.{3} ", dtAlias, xeItem.GetAttribute("left").Split('.')[1].AddSquareBrackets(this.dba.DBMSType), bot.TableAlias, xeItem.GetAttribute("right").Split('.')[1].AddSquareBrackets(this.dba.DBMSType)));
                }
                onJoinSql += String.Join(" and ", onJoinOneF1F2Temp);

                // The joins accumulate in attch: for the main table the caller passes it on to
                // _GetData_initSql, which appends it after the ES_RepCase join; for a sub table
                // initSubTable stores it as the sub table's AttchJoin.
                attch += onJoinSql + " ";
            }
            var computeFlds = t.AttchFields.Where(_field => _field.AttchType == CESEnum_AttchFldType.ComputeFld);
            foreach (var groupItem in computeFlds)
            {
                // Compute-type attached fields name the table by its view name; replacing it with
                // dt makes the expression refer to the main query's alias.
                groupItem.AttchExprSpec = groupItem.AttchExprSpec.Replace(bot.ViewName, "dt");
                // A brace marks user placeholders. The current user's info is fetched (once per
                // such field), and each key found in the expression is replaced by its value as a
                // quoted SQL literal with single quotes doubled. Example: a value O'Neil is
                // inserted as 'O''Neil'.
                if (groupItem.AttchExprSpec.IndexOf("{") > -1)
                {
                    Dictionary<string, object> resFld = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    RulePubFunc.f_getUserInfo(ref resFld, m_oDba, st.loginInfo.userId, true, st.loginInfo.sesId);
                    foreach (var r in resFld.Keys)
                    {
                        groupItem.AttchExprSpec = groupItem.AttchExprSpec.Replace(r, "'" + resFld[r].ToString().Replace("'", "''") + "'");
                    }
                }
            }
        }

        foreach (int ord in ordFld)
        {
            // An id not found among ordinary fields is either an attached field, declared only
            // when useAlias is true, or ignored; the continue at the end keeps both cases off the
            // ordinary-field path.
            if (!t.Fields.ContainsId(ord))
            {
                if (useAlias)
                {
                    var _afld = t.AttchFields.Find(_field => _field.Id == ord);
                    if (_afld != null)
                    {
                        // A hidden attached field is always recorded in hiddenCols by name but is
                        // declared only when withHiddenFld is true, unlike ordinary fields, which
                        // stay selected when they take part in ordering.
                        _hiddenAllProp = Pubfunc.f_itemExists(_afld.Id.ToString(), hFlds);
                        if (_hiddenAllProp)
                        {
                            Pubfunc.f_appItemToList(_afld.Name, ref hiddenCols);
                            if (!withHiddenFld)
                            {
                                continue;
                            }
                        }
                        // True only for attached fields that are find fields and neither link nor
                        // picture type; it fills the same AddField argument that
                        // _GetData_parseShowField fills with isFindFld.
                        _notFromMobile = _afld.IsFindFld && _afld.BaseType != CESEnum_BaseType.esBaseTypeLink && _afld.BaseType != CESEnum_BaseType.esBaseTypePic;
                        // Attached fields are declared as strings. An asterisk-flagged field
                        // selects the literal '******' instead of its expression, and 'dt.' inside
                        // the expression is rewritten to this table's alias, which changes it only
                        // for sub tables.
                        bot.AddField(_afld.Name, ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false,
                            _afld.Asterisk ? string.Format("'{0}'", "******") : _afld.AttchExprSpec.Replace("dt.", bot.TableAlias + "."),
                            "", 0, _notFromMobile, true, "", 0, "", "", false, false, true, true, "", false, _afld.DataEncrypt, false);
                    }
                }
                continue;
            }
            ESRtField _fld = t.Fields.ItemById(ord);
            // Virtual fields have no column and are not declared.
            if (_fld.IsVirtual)
            {
                continue;
            }
            // Alias falls back to the field name; it is the name used in hiddenCols and in the
            // ORDER BY list, because the query exposes columns under their alias.
            Alias = _fld.Alias == "" ? _fld.Name : _fld.Alias;
            // maxOrd only grows when the table uses data field ordering; it becomes the length of
            // the ORDER BY slot array built below.
            if (_fld.OrdNo > maxOrd && t.UseDataFieldOrder)
            {
                maxOrd = _fld.OrdNo;
            }
            // Hidden fields go into hiddenCols but are skipped only when OrdNo is 0 and
            // withHiddenFld is false, so a hidden field that defines the sort order is still
            // selected and the ORDER BY can reference it.
            _hiddenAllProp = !_fld.Hidden ? Pubfunc.f_itemExists(_fld.Id.ToString(), hFlds) : true;
            if (_hiddenAllProp)
            {
                Pubfunc.f_appItemToList(Alias, ref hiddenCols);
                if (_fld.OrdNo == 0 && !withHiddenFld)
                {
                    continue;
                }
            }
            // Unlike the attached-field version, this also requires the field to be visible.
            _notFromMobile = !_fld.Hidden && _fld.IsFindFld && _fld.BaseType != CESEnum_BaseType.esBaseTypeLink && _fld.BaseType != CESEnum_BaseType.esBaseTypePic;
            // The data type comes from base type, length and decimals, and the column expression
            // is RealName. The two encryption arguments are DataEncrypt without DataDecrypt, and
            // DataEncrypt itself.
            bot.AddField(_fld.Name, DBHelper.BaseType2DataType(_fld.BaseType, _fld.L, _fld.D),
                "", _fld.Alias, _fld.L, false, CESEnum_SysId.none, false, _fld.RealName, "", 0, _notFromMobile,
                true, "", 0, "", "", false, false, true, true, "", _fld.DataEncrypt && !_fld.DataDecrypt, _fld.DataEncrypt, false);
        }

        // Five system columns are added after the template fields: ExcelServerRtId,
        // ExcelServerRcId as _rcId, ExcelServerWiId as _wiId, ExcelServerRn as _rn and
        // ExcelServerCn as _cn. The default sort items '_rcId desc', '_rn asc' and '_cn asc' in
        // GetData and _GetData_rc name these aliases.
        bot.AddField("ExcelServerRtId", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", true, false, true, true, "", false, false, false);
        bot.AddField("ExcelServerRcId", ESDataTypes.esString, "", "_rcId", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        bot.AddField("ExcelServerWiId", ESDataTypes.esString, "", "_wiId", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", true, false, true, true, "", false, false, false);
        bot.AddField("ExcelServerRn", ESDataTypes.esInt, "", "_rn", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        bot.AddField("ExcelServerCn", ESDataTypes.esInt, "", "_cn", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        // SysFldOrd is a comma list of position:ordType:column items, and its positions can raise
        // maxOrd above the fields' highest OrdNo. A non-numeric position makes int.Parse throw.
        if (!string.IsNullOrEmpty(t.SysFldOrd))
        {
            foreach (string ordFldItem in t.SysFldOrd.Split(','))
            {
                string[] itemIn = ordFldItem.Split(':');
                if (int.Parse(itemIn[0]) > maxOrd)
                {
                    maxOrd = int.Parse(itemIn[0]);    
                }
            }
        }
        // mainOrd is reset before the early return, so a caller's previous value never survives,
        // even when nothing is sorted.
        mainOrd = "";
        if (maxOrd == 0)
        {
            return;
        }
        // Each sort position (a field's 1-based OrdNo or a SysFldOrd position) owns slot
        // position-1. Empty slots are skipped when the list is joined, and a later write to the
        // same slot replaces the earlier one, so SysFldOrd overrides a field. Example: Amt at
        // OrdNo 1 desc, Name at OrdNo 2 asc and SysFldOrd "3:<asc value>:FillDate" give [Amt]
        // desc, [Name] asc, [FillDate] asc.
        string[] sss = new string[maxOrd];
        if (t.UseDataFieldOrder)
        {
            foreach (ESRtField field in t.Fields)
            {
                if (field.OrdNo == 0)
                {
                    continue;
                }
                // Mobile callers sort by F<field id> instead of the alias, matching the F<id>
                // column names GetData builds for mobile field lists.
                sss[field.OrdNo - 1] = (fromMobile ? "F" + field.Id.ToString() : (field.Alias == "" ? field.Name : field.Alias)).AddSquareBrackets(dba.DBMSType)
                    + (field.OrdType == CESEnum_OrdType.eOrderByAsc ? " asc" : " desc");
            }
        }
        if (!string.IsNullOrEmpty(t.SysFldOrd))
        {
            foreach (string ordFldItem in t.SysFldOrd.Split(','))
            {
                string[] itemIn = ordFldItem.Split(':');
                sss[int.Parse(itemIn[0]) - 1] = itemIn[2].AddSquareBrackets(dba.DBMSType)
                    + (int.Parse(itemIn[1]) == (int)CESEnum_OrdType.eOrderByAsc ? " asc" : " desc");
            }
        }
        
        for (int i = 0; i < maxOrd; i++)
        {
            if (!string.IsNullOrEmpty(sss[i]))
            {
                Pubfunc.f_appItemToList(sss[i], ref mainOrd);
            }
        }
    }

    #region 读

    // The web site's forms, which hand in no user options.
    public IESRecordset GetData(string rtId, ESRtTables rtts, string tname, ref int rowCount, ref string hiddenCols,
        int pageSize = 0, int pageNo = 0, int userId = 0, string grpFilter = "", string dataFilterXml = "", string showField = "",
        string likeStr = "", string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, string likeFlds = "", string rcIds = "")
    {
        // Passes a null user option, so the saved sort order read by _GetData_rt_getModiTimeStr is
        // not applied on this path.
        return GetData(rtId, rtts, tname, ref rowCount, ref hiddenCols, null, pageSize, pageNo, userId, grpFilter, dataFilterXml, showField,
            likeStr, sortName, sortType, likeFlds, rcIds);
    }

    public IESRecordset GetData_todo(string rtId, ESRtTables rtts, string tname, int wftId, ref int rowCount, ref string hiddenCols,
        int pageSize = 0, int pageNo = 0, int userId = 0, string grpFilter = "", string dataFilterXml = "", string showField = "",
        string likeStr = "", string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, string likeFlds = "")
    {
        // Delegates with a null user option; rcIds stays empty and forGetWiTodo keeps its default
        // of true.
        return GetData_todo(rtId, rtts, tname, wftId, ref rowCount, ref hiddenCols, null, pageSize, pageNo, userId, grpFilter, dataFilterXml,
            showField, likeStr, sortName, sortType, likeFlds);
    }

    public IESRecordset GetData_done(string rtId, ESRtTables rtts, string tname, int wftId, ref int rowCount, ref string hiddenCols,
        int pageSize = 0, int pageNo = 0, int userId = 0, string grpFilter = "", string dataFilterXml = "", string showField = "",
        string likeStr = "", string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, string likeFlds = "")
    {
        // Delegates with a null user option; withProcState and rcIds keep their defaults, false
        // and empty.
        return GetData_done(rtId, rtts, tname, wftId, ref rowCount, ref hiddenCols, null, pageSize, pageNo, userId, grpFilter, dataFilterXml,
            showField, likeStr, sortName, sortType, likeFlds);
    }

    /// <summary>
    /// Returns one page of records of table tname. It builds the SQL text step by step, pages it
    /// through SqlHelper and decrypts encrypted columns of the result. mbFlds switches to a mobile
    /// list of F&lt;id&gt; columns, mbTotal replaces all columns with SUM totals and drops
    /// ordering, and withProcState, withRelDocMark and withCustomOrd add joins or columns. Any
    /// exception is recorded through SetErr and returned as null.
    /// </summary>
    public IESRecordset GetData(string rtId, ESRtTables rtts, string tname, ref int rowCount, ref string hiddenCols,
        CESType_UserOption userOpt, int pageSize = 0, int pageNo = 0, int userId = 0,
        string grpFilter = "", string dataFilterXml = "", string showField = "", string likeStr = "",
        string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, string likeFlds = "", string rcIds = "", List<string> mbFlds = null,
        bool withProcState = false, bool showWithAsterisk = true, bool withRelDocMark = false, bool withCustomOrd = false, bool mbTotal = false)
    {
        string SqlCols_all = ""; string SqlTables_all = ""; string SqlWhere_all = "";
        string SqlOrderBy_user = ""; string SqlWi_unused = ""; string showTable = ""; string showCols = "";
        try
        {
            // Must come before _GetData_initSql, which reads the table set from pt_.
            initTmpTables(rtts, rtId, userId, userOpt);
            bool mbFldsIsNotNull = (mbFlds != null);
            // The two _wi outputs are not needed here, so both go into the same throwaway
            // variable; forGetWiTodo is false, so the 30000-row search limit does not apply.
            _GetData_initSql(rtId, tname, ref SqlCols_all, ref SqlTables_all, ref SqlWhere_all, ref SqlWi_unused, ref SqlWi_unused,
                ref SqlOrderBy_user, ref hiddenCols, ref showTable, ref showCols,
                showField, grpFilter, dataFilterXml, likeStr, "", "", likeFlds, false, mbFldsIsNotNull, showWithAsterisk);
            // Every row carries the work item id as _wiId taken from ES_RepCase; the mobile branch
            // below rebuilds the column list and adds it again for that case.
            SqlCols_all += ",rep.WiId as _wiId";
            string SqlCols_rep = "";
            BOTable botRC = null;
            botRC = SubTable("ES_RepCase");
            SqlCols_rep = "";
            // When the show-field XML chose ES_RepCase, its shown fields are already in
            // SqlCols_all from _GetData_initSql. The list passed to FldNames is then every field
            // minus those, so no column is listed twice; otherwise an empty list is passed, as
            // _GetData_initSql does for the full main table.
            if (showTable == "ES_RepCase")
            {
                SqlCols_rep = botRC.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, false, false, true);
                Pubfunc.f_setMinus(ref SqlCols_rep, showCols);
            }
            String SqlCols_temp = botRC.FldNames(EnumFldPrefix.tableAlias,
                        true, true, false, false, SqlCols_rep, false, false, false, false, false, true);
            Pubfunc.f_appItemToList(SqlCols_temp, ref SqlCols_all);
            botRC = SubTable("ES_Workitem");
            SqlCols_rep = "";
            if (showTable == "ES_Workitem")
            {
                SqlCols_rep = botRC.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, false, false, true);
                Pubfunc.f_setMinus(ref SqlCols_rep, showCols);
            }
            String SqlCols_temp1 = botRC.FldNames(EnumFldPrefix.tableAlias,
                        true, true, false, false, SqlCols_rep, false, false, false, false, false, true);
            Pubfunc.f_appItemToList(SqlCols_temp1, ref SqlCols_all);
            String SqlCols_wft = SubTable("ES_WfTask").FldNames(EnumFldPrefix.tableAlias,
                        true, true, false, false, "", false, false, false, false, false, true);
            Pubfunc.f_appItemToList(SqlCols_wft, ref SqlCols_all);
            // Work item and task are LEFT joins, so records without a work item still appear with
            // null wi and wt columns.
            SqlTables_all += " left join ES_Workitem wi on rep.RcId=wi.RcId and rep.WiId=wi.WiId";
            SqlTables_all += " left join ES_WfTask wt on wi.TId=wt.TId";
            SqlWhere_all += " and rep.State=1";//过滤回收站的
            // rcIds is a comma list turned into a quoted IN list with single quotes doubled first.
            // Example: a,b'c becomes 'a','b''c'.
            if (!string.IsNullOrEmpty(rcIds))
            {
                rcIds = "'" + rcIds.Replace("'", "''").Replace(",", "','") + "'";
                SqlWhere_all += string.Format(" and rep.RcId in ({0}) ", rcIds);
            }
            if (withRelDocMark)
            {
                // _reldoc counts the ES_DMDOC_RC rows whose RC_ID matches the record, through one
                // correlated subquery per row.
                SqlCols_all += ",(select count(1) from ES_DMDOC_RC where RC_ID = rep.rcid) as _reldoc ";
            }
            // The user's saved sort is consulted only for tables with UseDataFieldOrder; in mobile
            // mode its columns are named F<id> to match the mobile column list.
            string _sortFld_ordInRt = (pt_.Item(tname).UseDataFieldOrder)
                ? _GetData_rt_getModiTimeStr(userOpt, tname, mbFldsIsNotNull) : "";

            // Template order items whose column name already occurs in the user's sort string are
            // dropped, and the rest follow it. Example: user 'dt.[Amt] Desc' and template '[Amt]
            // asc,[Date] desc' give 'dt.[Amt] Desc' followed by '[Date] desc'.
            if (!string.IsNullOrEmpty(_sortFld_ordInRt))
            {
                string[] temp = SqlOrderBy_user.Split(',');
                foreach (string ss in temp)
                {
                    string[] docFldTemp = ss.Split(' ');
                    if (_sortFld_ordInRt.IndexOf(docFldTemp[0]) == -1)
                    {
                        Pubfunc.f_appItemToList(ss, ref _sortFld_ordInRt);
                    }
                }
                SqlOrderBy_user = _sortFld_ordInRt;
            }
            // Mobile list mode rebuilds the column list from mbFlds. Each requested field appears
            // once as F<id>, together with a few sysVar.* report columns and the system columns.
            if (mbFldsIsNotNull && !mbTotal)
            {
                Dictionary<string, string> sysVarCols = new Dictionary<string, string>();
                sysVarCols.Add("sysVar.SysRcDesc", "rep.RcDesc as SysRcDesc");
                sysVarCols.Add("sysVar.SysFillTime", "rep.FillDate as SysFillTime");
                sysVarCols.Add("sysVar.SysFillDay", "convert(nvarchar(10), FillDate, 120) as SysFillDay");
                sysVarCols.Add("sysVar.SysFillUser", "rep.fillUserName as SysFillUser");
                // SysFillDay is formatted with convert(..., 120) on SQL Server and with
                // to_char(..., 'yyyy-MM-dd') on other systems.
                if (m_oDba.DBMSType != DBMSTypes.SQLServer)
                {
                    sysVarCols["sysVar.SysFillDay"] = "to_char(FillDate,'yyyy-MM-dd') as SysFillDay";
                }
                List<string> mbCols = new List<string>();
                List<string> mbTables = new List<string>();
                // Columns in the ORDER BY must exist in the rebuilt list, so F<id> names found
                // there are added to mbFlds; that is the caller's list, changed in place. Example:
                // '[F123] desc' adds 123. Items that neither start with the DBMS left bracket plus
                // F nor end with the right bracket are skipped.
                if (!string.IsNullOrEmpty(SqlOrderBy_user))
                {
                    string ordFldName = "";
                    foreach (string ordItem in SqlOrderBy_user.Split(','))
                    {
                        ordFldName = ordItem.Split(' ')[0];
                        if (!ordFldName.StartsWith(SqlHelper.LeftSquareBrackets(DBMSType2).ToString() + "F")
                            && !ordFldName.EndsWith(SqlHelper.RightSquareBrackets(DBMSType2).ToString()))
                        {
                            continue;
                        }
                        ordFldName = ordFldName.Substring(2, ordFldName.Length - 3);
                        if (!mbFlds.Contains(ordFldName))
                        {
                            mbFlds.Add(ordFldName);
                        }
                    }
                }
                int fldId = 0;
                foreach (string mbFld in mbFlds)
                {
                    if (mbFld.StartsWith("sysVar."))
                    {
                        if (sysVarCols.ContainsKey(mbFld))
                        {
                            mbCols.Add(sysVarCols[mbFld]);
                        }
                    }
                    else if (int.TryParse(mbFld, out fldId))
                    {
                        // An id is looked up as an ordinary field first, then as an attached
                        // field; an id matching neither adds no column.
                        ESRtField rtFld = rtts.FindFld(fldId);
                        if (rtFld == null)
                        {
                            ESAttchField attchFld = rtts.FindAttchFld(fldId);
                            if (attchFld != null)
                            {
                                // Asterisk-flagged attached fields are masked as '******' only
                                // when showWithAsterisk is true, and the same holds below for
                                // encrypted fields that may not be decrypted; otherwise the real
                                // expression is selected.
                                if (attchFld.Asterisk && showWithAsterisk)
                                {
                                    mbCols.Add(string.Format("'{0}' as {1}", "******", SqlHelper.AddSquareBrackets("F" + attchFld.Id.ToString(), DBMSType2)));
                                    continue;
                                }
                                mbCols.Add(string.Format("{0} as {1}", attchFld.AttchExprSpec, SqlHelper.AddSquareBrackets("F" + attchFld.Id.ToString(), DBMSType2)));
                                continue;
                            }
                        }
                        if (rtFld != null)
                        {
                            // Main-table fields use alias dt; fields of another table use
                            // dt<DtId>, and that table is remembered so a join can be added after
                            // the loop.
                            string dtNo = rtFld.DtName != tname ? rtFld.DtId.ToString() : string.Empty;
                            if (rtFld.DataEncrypt && !rtFld.DataDecrypt && showWithAsterisk)
                            {
                                mbCols.Add(string.Format("'{0}' as {1}", "******", SqlHelper.AddSquareBrackets("F" + rtFld.Id.ToString(), DBMSType2)));
                            }
                            else
                            {
                                mbCols.Add(string.Format("dt{0}.{1} as {2}", dtNo, SqlHelper.AddSquareBrackets(rtFld.Name, DBMSType2), SqlHelper.AddSquareBrackets("F" + rtFld.Id.ToString(), DBMSType2)));
                            }
                            if (rtFld.DtName != tname && !mbTables.Contains(rtFld.DtName))
                            {
                                mbTables.Add(rtFld.DtName);
                            }
                        }
                    }
                }
                // These columns are always present, so the record id, work item id and system
                // table columns reach the client even when the mobile list names none of them.
                mbCols.Add(string.Format("dt.{0} as {1}", SqlHelper.AddSquareBrackets("ExcelServerRcId", DBMSType2), SqlHelper.AddSquareBrackets("_rcId", DBMSType2)));
                mbCols.Add("rep.WiId as _wiId");
                if (!string.IsNullOrEmpty(SqlCols_temp))
                {
                    mbCols.Add(SqlCols_temp);
                }
                if (!string.IsNullOrEmpty(SqlCols_temp1))
                {
                    mbCols.Add(SqlCols_temp1);
                }
                if (!string.IsNullOrEmpty(SqlCols_wft))
                {
                    mbCols.Add(SqlCols_wft);
                }
                SqlCols_all = string.Join(",", mbCols);
                // Each sub table used by a mobile field is joined once as dt<DtId> on the system
                // record id, with the system row number equal to 1. Only one row per record is
                // therefore joined, so the row count of the main query does not grow.
                foreach (string mbTable in mbTables)
                {
                    ESRtTable subRt = rtts.Item(mbTable);
                    SqlTables_all += string.Format(" left join {0} as dt{1} on dt{1}.{2} = rep.rcId and dt{1}.{3}=1",
                        subRt.RefName, subRt.DtId, DBPub.GetSysFldName(CESEnum_SysFld.sysRcId), DBPub.GetSysFldName(CESEnum_SysFld.sysRn));
                }
            }
            // _procState is the workflow case state, or 0 when no ES_WfCase row matches the work
            // item's piId.
            if (withProcState)
            {
                SqlCols_all += string.Format(",{0}(wfc.state, 0) as _procState ", SqlHelper.IsNullFunc(m_oDba.DBMSType));
                SqlTables_all += " left join ES_WfCase wfc on wfc.piId = wi.piId ";
            }
            // Custom order left-joins the user's ES_CustomOrd rows for this template, with quotes
            // in rtId doubled, and puts '_ord desc' ahead of any sort built so far.
            if (withCustomOrd)
            {
                SqlCols_all += string.Format(",co.ord as {0} ", SqlHelper.AddSquareBrackets("_ord", DBMSType2));
                SqlTables_all = SqlTables_all + " left join ES_CustomOrd co on co.UserId=" + userId + " and co.RtId = '" + (rtId ?? "").Replace("'", "''") + "' and co.RcId = rep.RcId";
                SqlOrderBy_user = "_ord desc" + (!string.IsNullOrEmpty(SqlOrderBy_user) ? "," + SqlOrderBy_user : "");
            }
            string SqlCols_totalLine = "";
            // Totals mode builds one SUM(...) column per numeric id in mbFlds; sysVar entries do
            // not parse as numbers and are skipped. Sub tables are joined the same way as in the
            // mobile branch, and mbFlds must not be null here.
            if (mbTotal)
            {
                List<string> totalCols = new List<string>();
                List<string> totalTables = new List<string>();
                int totalFldId = 0;
                foreach (string totalFld in mbFlds)
                {
                    if (!int.TryParse(totalFld, out totalFldId))
                    {
                        continue;
                    }
                    ESRtField totalRtFld = rtts.FindFld(totalFldId);
                    if (totalRtFld == null)
                    {
                        ESAttchField totalAttchFld = rtts.FindAttchFld(totalFldId);
                        if (totalAttchFld != null)
                        {
                            totalCols.Add(string.Format("SUM({0}) as {1}", totalAttchFld.AttchExprSpec, SqlHelper.AddSquareBrackets("F" + totalAttchFld.Id.ToString(), DBMSType2)));
                            continue;
                        }
                    }
                    if (totalRtFld != null)
                    {
                        string totalDtNo = totalRtFld.DtName != tname ? totalRtFld.DtId.ToString() : string.Empty;
                        totalCols.Add(string.Format("SUM(dt{0}.{1}) as {2}", totalDtNo, SqlHelper.AddSquareBrackets(totalRtFld.Name, DBMSType2), SqlHelper.AddSquareBrackets("F" + totalRtFld.Id.ToString(), DBMSType2)));
                        if (totalRtFld.DtName != tname && !totalTables.Contains(totalRtFld.DtName))
                        {
                            totalTables.Add(totalRtFld.DtName);
                        }
                    }
                }
                SqlCols_totalLine = string.Join(",", totalCols);
                foreach (string totalTable in totalTables)
                {
                    ESRtTable totalSubRt = rtts.Item(totalTable);
                    SqlTables_all += string.Format(" left join {0} as dt{1} on dt{1}.{2} = rep.rcId and dt{1}.{3}=1",
                        totalSubRt.RefName, totalSubRt.DtId, DBPub.GetSysFldName(CESEnum_SysFld.sysRcId), DBPub.GetSysFldName(CESEnum_SysFld.sysRn));
                }
                // The column list and ordering are set again after the default sort items below,
                // because the steps in between append permission columns and sort items.
                SqlCols_all = SqlCols_totalLine;
                SqlOrderBy_user = "";
            }
            string SqlCols_largeRc = "";
            string SqlTables_largeRc = "";
            string SqlWhere_largeRc = "";
            // logWxMp logins see only records whose OpenId equals the login's open id and get
            // fixed permission flags. Other callers with a userId get their flags from the access
            // rule query, and userId 0 gets all flags 0.
            if (st.loginInfo.loginType == CESEnum_LoginType.logWxMp)
            {
                SqlCols_all += ", 1 as _upd, 1 as _del, 1 as _exp, 0 as _prt, 0 as _lock, 0 as _unlock,1 as _canWatchWfProc";
                SqlWhere_all += string.Format(" and rep.OpenId='{0}' ", (st.loginInfo.openId ?? "").Replace("'", "''"));
            }
            else if (userId != 0)
            {
                string whereDataPart = "";
                // For simple-style tables the large-record form of the access query is requested;
                // it contains a <<sql>> placeholder and the #onepagedt1 alias.
                string aclSql = GetWhereForAllrcIdByUser_(pt_, tname, userId, ref whereDataPart, pt_.Item(tname).Style == CESEnum_TabStyle.simple);
                if (!string.IsNullOrEmpty(aclSql))
                {
                    string aclAlias = SqlHelper.AddSquareBrackets("#t", DBMSType2);
                    string aclCols = string.Format(",{0}.u as _upd,{0}.d as _del,{0}.e as _exp,{0}.p as _prt,{0}.lock as _lock,{0}.unlock as _unlock,{0}.wfProc as _canWatchWfProc", aclAlias);
                    // Non-simple tables join the access query as derived table #t, matched on
                    // rep.RcId. Its flags u, d, e, p, lock, unlock and wfProc become _upd, _del,
                    // _exp, _prt, _lock, _unlock and _canWatchWfProc.
                    if (pt_.Item(tname).Style != CESEnum_TabStyle.simple)
                    {
                        SqlTables_all += string.Format(",(" + aclSql + ") as {0}", aclAlias);
                        Pubfunc.f_appItemToList(string.Format("rep.RcId={0}.RcId", aclAlias), ref SqlWhere_all, " and ");
                        SqlCols_all += aclCols;
                    }
                    else
                    {
                        // Simple tables keep two versions. The *_largeRc strings carry the access
                        // query and its permission columns and become sql4count for
                        // GetOnePageForLargeRc; SqlWhere_all only narrows the set of records.
                        SqlCols_largeRc = SqlCols_all + aclCols;
                        SqlTables_largeRc = SqlTables_all + ",(" + aclSql + ") as " + aclAlias;
                        SqlWhere_largeRc = SqlWhere_all;
                        Pubfunc.f_appItemToList(string.Format("rep.RcId={0}.RcId", aclAlias), ref SqlWhere_largeRc, " and ");
                        // A single access condition (no ' or ') goes straight into WHERE with
                        // ES_RepCase references rewritten to rep. Example: ' fillUser = 7' stays
                        // as it is, and a data rule ending '=ES_RepCase.RcId)' ends '=rep.RcId)'.
                        if (!string.IsNullOrEmpty(whereDataPart) && !whereDataPart.Contains(" or "))
                        {
                            whereDataPart = whereDataPart.Replace("=ES_RepCase.", "=rep.");
                            SqlWhere_all = SqlWhere_all + " and (" + whereDataPart + ")";
                        }
                        else
                        {
                            // Otherwise the access query itself limits the records. The
                            // placeholder join and its RcId match are cut out, and a grouped (max)
                            // query is reduced to 'select a.RcId from (...)', so derived table
                            // #t_SubQryRcId supplies record ids only.
                            string subQry = aclSql;
                            subQry = subQry.Replace(string.Format(", (<<sql>>) as {0}", SqlHelper.AddSquareBrackets("#onepagedt1", DBMSType2)), "");
                            subQry = subQry.Replace(string.Format("and ES_RepCase.RcId={0}._rcId", SqlHelper.AddSquareBrackets("#onepagedt1", DBMSType2)), "");
                            if (subQry.Contains(",max(a.u)"))
                            {
                                int fromPos = subQry.IndexOf(" from (");
                                if (fromPos > 0)
                                {
                                    subQry = "select a.RcId " + subQry.Substring(fromPos);
                                }
                            }
                            SqlTables_all = SqlTables_all + ",(" + subQry + ") as " + SqlHelper.AddSquareBrackets("#t_SubQryRcId", DBMSType2);
                            Pubfunc.f_appItemToList(string.Format("rep.RcId={0}.RcId", SqlHelper.AddSquareBrackets("#t_SubQryRcId", DBMSType2)), ref SqlWhere_all, " and ");
                        }
                    }
                }
            }
            else
            {
                // Without a user every permission flag is 0.
                SqlCols_all += ", 0 as _upd, 0 as _del, 0 as _exp, 0 as _prt, 0 as _lock, 0 as _unlock,0 as _canWatchWfProc";
            }
            // An explicit sort column replaces the whole ORDER BY built so far, including the
            // saved sort and the custom-order item.
            sortName = sortName.AddSquareBrackets(this.m_oDba.DBMSType);
            if (!string.IsNullOrEmpty(sortName))
            {
                SqlOrderBy_user = sortName + ((sortType == CESEnum_OrdType.eOrderByAsc) ? " asc" : " desc");
            }
            // '_rcId desc' is always appended as a tie-break. Non-simple tables add '_rn asc', and
            // cross tables also '_cn asc', unless mobile fields were given.
            Pubfunc.f_appItemToList("_rcId desc", ref SqlOrderBy_user);
            ESRtTable rt = pt_.Item(tname);
            if ((rt.Style != CESEnum_TabStyle.simple) && !mbFldsIsNotNull)
            {
                Pubfunc.f_appItemToList("_rn asc", ref SqlOrderBy_user);
                if (rt.Style == CESEnum_TabStyle.cross)
                {
                    SqlOrderBy_user += ",_cn asc";
                }
            }
            // Repeated after the default sort items, so a totals query ends with only SUM columns
            // and no ORDER BY, also in the large-record count query.
            if (mbTotal)
            {
                if (!string.IsNullOrEmpty(SqlCols_largeRc))
                {
                    SqlCols_largeRc = SqlCols_totalLine;
                }
                SqlCols_all = SqlCols_totalLine;
                SqlOrderBy_user = "";
            }
            int selFlds = 0;
            IESRecordset rs;
            cESParams queryParms = new cESParams();
            // Simple tables with an access query use the large-record pager, which also receives
            // sql4count built from the *_largeRc strings; all other cases use GetOnePage.
            // queryParms is empty because every value has been written into the text.
            if (!string.IsNullOrEmpty(SqlCols_largeRc) && pt_.Item(tname).Style == CESEnum_TabStyle.simple)
            {
                string sql4count = "select " + SqlCols_largeRc + " from " + SqlTables_largeRc;
                if (SqlWhere_largeRc != "")
                {
                    sql4count = sql4count + " where " + SqlWhere_largeRc;
                }
                if (!string.IsNullOrEmpty(SqlOrderBy_user))
                {
                    sql4count = sql4count + " order by " + SqlOrderBy_user;
                }
                rs = SqlHelper.GetOnePageForLargeRc(m_oDba, pageSize, ref pageNo, ref selFlds, ref rowCount, SqlCols_all, SqlTables_all, SqlWhere_all, SqlOrderBy_user, queryParms, false, st.dbMajorVersion, sql4count);
            }
            else
            {
                rs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref selFlds, ref rowCount, SqlCols_all, SqlTables_all, SqlWhere_all, SqlOrderBy_user, queryParms, st.dbMajorVersion, mbFldsIsNotNull, false);
            }
            // Encrypted field columns are decrypted after paging when the table has any encrypted
            // field.
            if (rs != null) { DBHelper.DataDecryptSM4_rs(rs, rt.hasDataEncryptFld); }
            return rs;
        }
        catch (Exception ee)
        {
            SetErr("Error in GetData: " + ee.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    private string _GetData_rt_getModiTimeStr(CESType_UserOption userOpt, string tName, bool mbFlds_1 = false)
    {
        if (userOpt == null || string.IsNullOrEmpty(userOpt.DataOption))
        {
            return "";
        }
        if (pt_ == null || !pt_.ContainsKey(tName))
        {
            return "";
        }
        ESRtTable rt = pt_.Item(tName);
        XmlDocument xd4SortFld = new XmlDocument();
        xd4SortFld.LoadXml(userOpt.DataOption);
        XmlNode rtNode = xd4SortFld.SelectSingleNode("root");
        if (rtNode == null)
        {
            return "";
        }
        XmlNode rttNode = rtNode.SelectSingleNode(string.Format("rtt[@id='{0}']", rt.Id));
        if (rttNode == null)
        {
            return "";
        }
        XmlNodeList rtfNodes = rttNode.ChildNodes;
        XmlElement rtfEle;
        int i;
        int j;
        string _tempFld = "";
        string _attchSortStr = "";
        string _res = "";
        for (i = 0; i < rtfNodes.Count; i++)
        {
            rtfEle = (XmlElement)rtfNodes[i];
            for (j = 0; j < rt.Fields.Count; j++)
            {
                ESRtField _fld = rt.Fields[j];
                int id = Pubfunc.getNodeAttr(rtfEle, "id", 0);
                if (id < 0)
                {
                    switch (id)
                    {
                        case -1:
                            _attchSortStr = "fillDate";
                            break;
                        case -2:
                            _attchSortStr = "lstFillDate";
                            break;
                        case -3:
                            _attchSortStr = "printTime";
                            break;
                        default:
                            _attchSortStr = "";
                            break;
                    }
                    if (!string.IsNullOrEmpty(_attchSortStr))
                    {
                        // For system columns an ordType of 2 means Desc; for fields the attribute
                        // is compared with the numeric value of eOrderByDesc. Anything else sorts
                        // ascending.
                        _attchSortStr += Pubfunc.getNodeAttr(rtfEle, "ordType", 0)
                            == 2 ? " Desc" : " Asc";
                        Pubfunc.f_appItemToList(_attchSortStr, ref _res);
                    }
                }
                else if (id == _fld.Id)
                {
                    _tempFld = _fld.Name;
                    if (mbFlds_1)
                    {
                        _tempFld = string.Format("F{0}", id);
                    }
                    _tempFld = _tempFld.AddSquareBrackets(dba.DBMSType);
                    _attchSortStr = string.Format("{0}{1}", mbFlds_1 ? "" : "dt.", _tempFld);
                    _attchSortStr += rtfEle.GetAttribute("ordType") == ((int)CESEnum_OrdType.eOrderByDesc).ToString() ? " Desc" : " Asc";
                    Pubfunc.f_appItemToList(_attchSortStr, ref _res);
                }
            }
        }
        return _res;
    }
    /// <summary>
    /// Pages through the backup table of a plain ESDBTable, selecting its fields, the system
    /// columns and a creation-time column, newest first. Errors are recorded through SetErr and
    /// returned as null.
    /// </summary>
    public IESRecordset GetDataBak(ESDBTable dt, ref int rowCount, int pageSize = 0, int pageNo = 0, string sortName = "",
        CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone)
    {
        try
        {
            MainTable.SetTableName(dt.Name, dt.RefName(true), "", "dt", "");

            foreach (ESDBField ot in dt.Fields)
            {
                MainTable.AddField(ot.Name, DBHelper.BaseType2DataType(ot.BaseType, 0, 0), "", "", ot.L, false, CESEnum_SysId.none, false,
                    ot.RealName, "", 0, false, true, "", 0, "", "", false, false, true, true, "", ot.DataEncrypt && !ot.DataDecrypt, ot.DataEncrypt, false);
            }
            MainTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRtId), ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", true, false, true, true, "", false, false, false);
            MainTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRcId), ESDataTypes.esString, "", "_rcId", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), ESDataTypes.esString, "", "_wiId", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRn), ESDataTypes.esInt, "", "_rn", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysCn), ESDataTypes.esInt, "", "_cn", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime), ESDataTypes.esDate, "", "_ct", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            // The creation-time column is named with a localized caption. Underscores are prefixed
            // until the name clashes with no field of dt; example: if a field already uses caption
            // X, the column becomes _X, or __X if _X is taken too. Its expression reads dt.<system
            // creation time column>.
            string cTr = ResourceExternal.LoadResString(63007, "创建时间");
            List<string> fldNames = dt.Fields.Select(fld => fld.Name).ToList();
            while (fldNames.Contains(cTr))
            {
                cTr = "_" + cTr;
            }
            MainTable.AddField(cTr, ESDataTypes.esDate, "", cTr, 0, false, CESEnum_SysId.none, false, "dt." + SqlHelper.SysFldName(CESEnum_SysFld.sysCreTime), "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            string Sql_selFlds = MainTable.FldNames(EnumFldPrefix.tableAlias, true, true, false, false, "", false, false, false, true, false, true);
            // Rows come from the table named after the main table with a _bak suffix, under the
            // main table's alias dt.
            string mainTableName = SqlHelper.AddSquareBrackets(MainTable.TableName + "_bak", m_oDba.DBMSType);
            string Sql_fltb_1 = mainTableName + " as " + MainTable.TableAlias;
            string SQL_Where = "";
            cESParams cesParam;
            cesParam = new cESParams();
            string SQL_OrderBy;
            if (!string.IsNullOrEmpty(sortName))
            {
                sortName = sortName.AddSquareBrackets(this.m_oDba.DBMSType);
                SQL_OrderBy = sortName + ((sortType == CESEnum_OrdType.eOrderByAsc) ? " asc" : " desc");
            }
            else
            {
                SQL_OrderBy = "";
            }
            // '_ct desc' is always appended, so newest rows come first after any explicit sort.
            Pubfunc.f_appItemToList("_ct desc", ref SQL_OrderBy);
            int sf = 0;
            IESRecordset rs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref sf, ref rowCount,
                Sql_selFlds, Sql_fltb_1, SQL_Where, SQL_OrderBy, cesParam, st.dbMajorVersion, false, false);
            return rs;
        }
        catch (Exception ee)
        {
            SetErr("Error in GetDataBak: " + ee.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    #endregion

    #region 数据汇总
    /// <summary>
    /// Reads the rows of one template table, either for listed records or for one work item. An
    /// empty wiId goes to _GetData_rc with rcIds, otherwise _GetData_wfi reads the rows tied to
    /// that work item. The result is decrypted, and errors are recorded through SetErr and returned
    /// as null.
    /// </summary>
    public IESRecordset GetData(ESRtTable dt, ref int rowCount, ref string hiddenCols, string rcIds, string wiId = "",
        int pageSize = 0, int pageNo = 0, string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone,
        string dataFilterXml = "", string likeStr = "", string likeFlds = "",
        ESRtTables rtts = null, CESType_UserOption userOpt = null, int userId = 0, bool withHiddenFld = false)
    {
        try
        {
            initTmpTables(rtts, dt.RtId, userId, userOpt);
            IESRecordset rs;
            if (string.IsNullOrEmpty(wiId))
            {
                rs = _GetData_rc(dt, ref rowCount, ref hiddenCols, rcIds, userOpt, pageSize, pageNo,
                    sortName, sortType, dataFilterXml, likeStr, likeFlds, withHiddenFld);
            }
            else
            {
                rs = _GetData_wfi(dt, ref rowCount, ref hiddenCols, rcIds, wiId, userOpt, pageSize, pageNo, sortName,
                    sortType, dataFilterXml, likeStr, likeFlds);
            }
            if (rs != null) { DBHelper.DataDecryptSM4_rs(rs, dt.hasDataEncryptFld); }
            return rs;
        }
        catch (Exception ee)
        {
            SetErr(ee.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// Selects the main-table fields of rt for the records listed in rcIds, with optional data
    /// filter, free-text search and sorting, one page at a time. Errors are recorded through SetErr
    /// and returned as null, and params1 is disposed on every path.
    /// </summary>
    private IESRecordset _GetData_rc(ESRtTable rt, ref int rowCount, ref string hiddenCols, string rcIds, CESType_UserOption userOpt, int pageSize = 0, int pageNo = 0, string sortName = "",
        CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, string dataFilterXml = "", string likeStr = "", string likeFlds = "", bool withHiddenFld = false)
    {
        cESParams params1 = new cESParams();
        try
        {
            string SqlOrderBy_custom = "", SqlTables_custom = "";
            initMainTable(rt, ref SqlOrderBy_custom, ref hiddenCols, ref SqlTables_custom, false, withHiddenFld);
            string SqlCols_all = "";
            SqlCols_all = MainTable.FldNames(EnumFldPrefix.tableAlias,
                   true, true, false, false, "", false, false, false, true, false, true);
            // Only the template table, ES_RepCase and the attach joins from setTableFld are
            // joined.
            string subTabJoinSql = string.Format(" {0} as dt ", MainTable.ViewName);
            subTabJoinSql += "inner join ES_RepCase on dt.ExcelServerRcId = ES_RepCase.RcId ";
            subTabJoinSql += SqlTables_custom;
            string[] arrRcId = rcIds.Split(',');
            string SqlWhere_rcId = "";
            string Sql_pre = "";
            string _insertSql = "";
            // A single id uses a bound parameter, and an empty rcIds splits into one empty id and
            // takes that path. Several ids are written into a temporary table first and matched
            // with EXISTS. On SQL Server #temp is created and then filled; elsewhere a session
            // table ##GetDataRcs is created if missing, emptied and filled within one begin...end
            // block. Quotes in each id are doubled.
            bool flag3 = arrRcId.Length == 1;
            if (flag3)
            {
                SqlWhere_rcId = "dt.ExcelServerRcId = ?";
                DBHelper.SetCol(ref params1, "rcId", rcIds, ESDataTypes.esString);
            }
            else
            {
                string Sql_temp = "";
                if (m_oDba.DBMSType != DBMSTypes.SQLServer)
                {
                    string Sql_exec = "";
                    Sql_temp = SqlHelper.AddExecuteImmediate("create temporary table if not exists \"##GetDataRcs\"(Rcid nvarchar(50) null) on commit preserve rows");
                    Sql_temp += SqlHelper.AddExecuteImmediate("delete from \"##GetDataRcs\"");
                    for (int j = 0; j < arrRcId.Length; j++)
                    {
                        _insertSql = string.Format("Insert into \"##GetDataRcs\" values ('{0}') ", arrRcId[j].Replace("'", "''"));
                        Pubfunc.f_appItemToList(SqlHelper.AddExecuteImmediate(_insertSql), ref Sql_pre, "", false);
                    }
                    Sql_exec = "begin " + Sql_temp + Sql_pre + " end;";
                    this.m_oDba.ExecSql(ref Sql_exec, params1, null, false, null);
                    SqlWhere_rcId = "exists (select Rcid from \"##GetDataRcs\" where dt.ExcelServerRcId = Rcid ) ";
                }
                else
                {
                    Sql_temp = "CREATE TABLE #temp(Rcid nvarchar(30))";
                    this.m_oDba.ExecSql(ref Sql_temp, params1, null, false, null);
                    for (int j2 = 0; j2 < arrRcId.Length; j2++)
                    {
                        _insertSql = string.Format("Insert into #temp values ('{0}') ", arrRcId[j2].Replace("'", "''"));
                        Pubfunc.f_appItemToList(_insertSql, ref Sql_pre, ";");
                    }
                    this.m_oDba.ExecSql(ref Sql_pre, params1, null, false, null);
                    SqlWhere_rcId = "exists (select Rcid from #temp where dt.ExcelServerRcId = Rcid ) ";
                }
            }
            string dataFilterWhereAcl = "";
            string Sql_gridSqlWhere = "";
            if (!string.IsNullOrEmpty(dataFilterXml))
            {
                // Only the value written to the ref argument is used; without sub table conditions
                // it equals the returned main-table filter.
                this._GetDataRc_attchFilter(dataFilterXml, rt.Name, ref dataFilterWhereAcl);
                if (!string.IsNullOrEmpty(dataFilterWhereAcl))
                {
                    Pubfunc.f_appItemToList(dataFilterWhereAcl, ref Sql_gridSqlWhere, " and ");
                }
            }
            if (!string.IsNullOrEmpty(Sql_gridSqlWhere))
            {
                Pubfunc.f_appItemToList(Sql_gridSqlWhere, ref SqlWhere_rcId, " and ");
            }
            Pubfunc.f_appItemToList(this._mutil(this.MainTable, likeStr, likeFlds), ref SqlWhere_rcId, " and ");
            // MakeSql receives params1, which on the single-id path holds the record id parameter
            // for the ? in the WHERE text.
            SqlWhere_rcId = SqlHelper.MakeSql(SqlWhere_rcId, params1, this.m_oDba.DBMSType, "", false, false);
            // The saved sort is merged with the template order the same way as in GetData:
            // template items whose column already appears are dropped.
            string dataFilterWhereGrd = rt.UseDataFieldOrder ? this._GetData_rt_getModiTimeStr(userOpt, rt.Name, false) : "";
            if (!string.IsNullOrEmpty(dataFilterWhereGrd))
            {
                string[] array3 = SqlOrderBy_custom.Split(',');
                foreach (string string1 in array3)
                {
                    string[] array4 = string1.Split(' ');
                    if (dataFilterWhereGrd.IndexOf(array4[0]) == -1)
                    {
                        Pubfunc.f_appItemToList(string1, ref dataFilterWhereGrd, ",", false);
                    }
                }
                SqlOrderBy_custom = dataFilterWhereGrd;
            }
            if (!string.IsNullOrEmpty(sortName))
            {
                sortName = sortName.AddSquareBrackets(this.dba.DBMSType);
                SqlOrderBy_custom = sortName + ((sortType == CESEnum_OrdType.eOrderByAsc) ? " asc" : " desc");
            }
            // '_rcId desc' is added only when rcIds is non-empty; non-simple tables then order by
            // _rn, and cross tables also by _cn.
            if (!string.IsNullOrEmpty(rcIds))
            {
                Pubfunc.f_appItemToList("_rcId desc", ref SqlOrderBy_custom, ",", false);
            }
            if (rt.Style != CESEnum_TabStyle.simple)
            {
                Pubfunc.f_appItemToList("_rn asc", ref SqlOrderBy_custom, ",", false);
                if (rt.Style == CESEnum_TabStyle.cross)
                {
                    SqlOrderBy_custom += ",_cn asc";
                }
            }
            int selFlds = 0;
            IESRecordset rs = SqlHelper.GetOnePage(this.m_oDba, pageSize, ref pageNo, ref selFlds, ref rowCount,
                SqlCols_all, subTabJoinSql, SqlWhere_rcId, SqlOrderBy_custom, params1, st.dbMajorVersion, false, false);
            // The parameters are cleared once the page is read; the finally block disposes params1
            // on the success and the error path.
            params1.Clear();
            return rs;
        }
        catch (Exception ee)
        {
            SetErr("Error in _GetData_rc: " + ee.Message, CESEnum_ErrType.Customed);
            IESRecordset result = null;
            return result;
        }
        finally
        {
            using (params1) { }
        }
    }
    /// <summary>
    /// Reads the main-table rows tied to one work item. It looks up the item's State, State1 and
    /// IsFirst, and from them decides whether to read the live view or the '&lt;table&gt;_wi' table
    /// restricted to that work item's own rows. Errors are recorded through SetErr and returned as
    /// null.
    /// </summary>
    private IESRecordset _GetData_wfi(ESRtTable rt, ref int rowCount, ref string hiddenCols, string rcIds, string wiId, CESType_UserOption userOpt, int pageSize = 0, int pageNo = 0,
        string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone, string dataFilterXml = "", string likeStr = "", string likeFlds = "")
    {
        try
        {
            string SqlOrderBy_custom = "", SqlTables_custom = "";
            initMainTable(rt, ref SqlOrderBy_custom, ref hiddenCols, ref SqlTables_custom, false, false);
            init_ES_Workitem();

            BOTable wiTable = SubTable("ES_Workitem");
            wiTable.ClearValuesAndFilter();
            wiTable.SetFilter("WiId", wiId, "=");
            // A failed lookup goes to ThrowError. A lookup that finds no row keeps the defaults
            // Wait, Normal and 0, which lead to the live view.
            if (!wiTable.GetOne("State,State1,IsFirst"))
            {
                ThrowError(wiTable.ErrInfo);
            }
            CESEnum_wiState _state = CESEnum_wiState.wiState_Wait;
            CESEnum_wiState1 _state1 = CESEnum_wiState1.wiState_Normal;
            int _isFirst = 0;
            if (wiTable.RecordNum > 0)
            {
                _state = (CESEnum_wiState)wiTable.GetFldValue<Int32>("State");
                _state1 = (CESEnum_wiState1)wiTable.GetFldValue<Int32>("State1");
                _isFirst = wiTable.GetFldValue<Int32>("IsFirst");
            }
            string subTabJoinSql = "{0} dt inner join ES_RepCase on dt.ExcelServerRcId = ES_RepCase.RcId inner join ES_Workitem wi on dt.ExcelServerRcId=wi.rcId";
            string Sql_cndForGetRcId = "";
            string dtViewName = this.MainTable.ViewName;
            // && binds tighter than ||, so the last part reads State1 == Back and IsFirst != 0. A
            // completed, saved, first-with-State1-0 or returned-and-not-first item switches to the
            // _wi table and adds dt.ExcelServerWiId=wi.WiId. Otherwise all live rows of the item's
            // record match.
            if (_state == CESEnum_wiState.wiState_Com || _state1 == CESEnum_wiState1.wiState_Save ||
                (_isFirst == 1 && _state1 == 0)
                || _state1 == CESEnum_wiState1.wiState_Back && _isFirst != 0)
            {
                dtViewName = (this.MainTable.TableName + "_wi").AddSquareBrackets(m_oDba.DBMSType);
                subTabJoinSql += " and dt.ExcelServerWiId=wi.WiId";
            }

            // {0} takes the chosen table name. The join condition was appended before formatting,
            // so the template has to stay free of other braces.
            subTabJoinSql = string.Format(subTabJoinSql, dtViewName);

            subTabJoinSql += SqlTables_custom;
            // The work item id is the only bound parameter; filters and search terms are written
            // into the text.
            Sql_cndForGetRcId = "wi.wiId=?";
            cESParams params1 = new cESParams();
            DBHelper.SetCol(ref params1, "wiId", wiId, ESDataTypes.esString);

            string dataFilterWhereAcl = "";
            string Sql_gridSqlWhere = "";
            if (!string.IsNullOrEmpty(dataFilterXml))
            {
                this._GetDataRc_attchFilter(dataFilterXml, rt.Name, ref dataFilterWhereAcl);
                if (!string.IsNullOrEmpty(dataFilterWhereAcl))
                {
                    Pubfunc.f_appItemToList(dataFilterWhereAcl, ref Sql_gridSqlWhere, " and ");
                }
            }
            if (!string.IsNullOrEmpty(Sql_gridSqlWhere))
            {
                Pubfunc.f_appItemToList(Sql_gridSqlWhere, ref Sql_cndForGetRcId, " and ");
            }
            Pubfunc.f_appItemToList(this._mutil(this.MainTable, likeStr, likeFlds), ref Sql_cndForGetRcId, " and ");

            string dataFilterWhereGrd = rt.UseDataFieldOrder ? this._GetData_rt_getModiTimeStr(userOpt, rt.Name, false) : "";
            if (!string.IsNullOrEmpty(dataFilterWhereGrd))
            {
                string[] array3 = SqlOrderBy_custom.Split(',');
                foreach (string string1 in array3)
                {
                    string[] array4 = string1.Split(' ');
                    if (dataFilterWhereGrd.IndexOf(array4[0]) == -1)
                    {
                        Pubfunc.f_appItemToList(string1, ref dataFilterWhereGrd, ",", false);
                    }
                }
                SqlOrderBy_custom = dataFilterWhereGrd;
            }
            if (!string.IsNullOrEmpty(sortName))
            {
                sortName = sortName.AddSquareBrackets(this.dba.DBMSType);
                SqlOrderBy_custom = sortName + ((sortType == CESEnum_OrdType.eOrderByAsc) ? " asc" : " desc");
            }
            // Unlike _GetData_rc, no _rcId item is added: every row belongs to the record of the
            // one work item, so only _rn and _cn order them.
            if (rt.Style != CESEnum_TabStyle.simple)
            {
                Pubfunc.f_appItemToList("_rn asc", ref SqlOrderBy_custom, ",", false);
                if (rt.Style == CESEnum_TabStyle.cross)
                {
                    SqlOrderBy_custom += ",_cn asc";
                }
            }
            int selFlds = 0;
            IESRecordset ds = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref selFlds, ref rowCount,
                MainTable.FldNames(EnumFldPrefix.tableAlias, true, true, false, false, "", false, false, false, true, false, true), subTabJoinSql, Sql_cndForGetRcId, SqlOrderBy_custom, params1, st.dbMajorVersion, false, false);
            return ds;
        }
        catch (Exception ee)
        {
            SetErr("Error in _GetDataDet_wi: " + ee.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Lists records with a pending work item for userId as one paged result. Two SELECTs over the
    /// same columns are combined with UNION ALL into derived table dt: one over the
    /// '&lt;table&gt;_wi' rows for items with State1 1 (visible per the task's OtherVisible
    /// setting), State1 2 and not first, or State1 0 and first; one over the live view for items
    /// with State1 other than 1 that are not first. Both need State 0, WiType at most 2 and an
    /// ES_WiTodo row for the user.
    /// </summary>
    public IESRecordset GetData_todo(string rtId, ESRtTables rtts, string tname, int wftId, ref int rowCount, ref string hiddenCols
        , CESType_UserOption userOpt, int pageSize = 0, int pageNo = 0, int userId = 0, string grpFilter = "", string dataFilterXml = "",
        string showField = "", string likeStr = "", string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone,
        string likeFlds = "", string rcIds = "", bool forGetWiTodo = true)
    {
        string SqlCols_all = "";
        string SqlTables_done = "";
        string SqlWhere_done = "";
        string SqlTables_todo = "";
        string SqlWhere_todo = "";
        string SqlOrderBy_user = "";
        string hiddenCols_todo = "";
        string showTable = "";
        string showCols = "";
        try
        {
            initTmpTables(rtts, rtId, userId, userOpt);
            // The live-view FROM/WHERE go into the *_done strings and the _wi ones into the *_todo
            // strings. forGetWiTodo turns on the 30000-row search limit, mobile mode is off and
            // masking is on.
            _GetData_initSql(rtId, tname, ref SqlCols_all, ref SqlTables_done, ref SqlWhere_done, ref SqlTables_todo, ref SqlWhere_todo,
                ref SqlOrderBy_user, ref hiddenCols_todo, ref showTable, ref showCols,
                showField, grpFilter, dataFilterXml, likeStr, "", "", likeFlds, forGetWiTodo, false, true);
            // Work item columns isfirst, wiid, dldate and state1 and all ES_RepCase columns are
            // added to the shared list, so both union branches select the same columns in the same
            // order.
            Pubfunc.f_appItemToList(SubTable("ES_Workitem").FldNames(EnumFldPrefix.tableAlias,
                true, false, false, false, "isfirst,wiid,dldate,state1", false, false, false, false, false, true), ref SqlCols_all);
            Pubfunc.f_appItemToList(SubTable("ES_RepCase").FldNames(EnumFldPrefix.tableAlias,
                true, false, false, false, "", false, false, false, false, false, true), ref SqlCols_all);
            cESParams _params = new cESParams();
            DBHelper.SetCol(ref _params, "<rtId>", rtId, ESDataTypes.esString);
            DBHelper.SetCol(ref _params, "<userId>", userId, ESDataTypes.esInt);
            SqlCols_all += ",_acl._del,_acl._canWatchWfProc,_todo.HaveRead as _read,wi.TId as _tId,wft.canReturn as _canReturn,wft.saveRetData as _saveRetData,wft.TodoUserCanDel as _todoUserCanDel";
            // _acl is a one-row derived table with the user's highest d and CanWatchWfProc flags
            // for this template, 0 when there are none. It is inserted at the start of both FROM
            // strings with a trailing comma, giving '(...) as _acl,<table> as dt ...'. NOLOCK
            // hints are added only on SQL Server.
            string _temp = SqlHelper.MakeSql(string.Format("(select {0}(max(d),0) as _del ,{0}(max(CanWatchWfProc),0) as _canWatchWfProc "
                                                          + " from ES_v_TmpAclUser " + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "") + " where rtId=<rtId> and userId=<userId>) as _acl,",
                SqlHelper.IsNullFunc(m_oDba.DBMSType)), _params, m_oConnState.dbmsType, "", false, false);
            SqlTables_done = SqlTables_done.Insert(0, _temp);
            SqlTables_todo = SqlTables_todo.Insert(0, _temp);
            if (wftId != 0)
            {
                SqlWhere_done += string.Format(" and wi.TId={0}", wftId);
            }
            SqlWhere_done += " and wi.State=0 and wi.WiType<=2";
            SqlWhere_done += " and wi.State1<>1";
            SqlWhere_done += " and wi.IsFirst<>1";
            SqlWhere_done += " and _todo.UserId=" + userId;
            if (wftId != 0)
            {
                SqlWhere_todo += string.Format(" and wi.TId={0}", wftId);
            }
            SqlWhere_todo += " and wi.State=0 and wi.WiType<=2";
            // At dbMajorVersion 852 or higher OtherVisible is read through subqueries on
            // ES_WfTask, below that through the joined wft alias. In both forms a State1 1 item
            // qualifies when OtherVisible is 1, or when it is 0 and the user is ComBy.
            if (st.dbMajorVersion >= 852)
            {
                SqlWhere_todo += " and ((wi.State1=1 and ((wi.ComBy = _todo.UserId and wi.tId in (select tId from ES_WfTask where OtherVisible = 0)) or wi.tId in (select tId from ES_WfTask where OtherVisible = 1)))"
                + " or (wi.State1=2 and wi.IsFirst!=0)"
                + " or (wi.State1=0 and wi.IsFirst=1))";
            }
            else
            {
                SqlWhere_todo += " and ((wi.State1=1 and ((wi.ComBy = _todo.UserId and wft.OtherVisible=0) or wft.OtherVisible=1))"
                + " or (wi.State1=2 and wi.IsFirst!=0)"
                + " or (wi.State1=0 and wi.IsFirst=1))";
            }
            SqlWhere_todo += " and wi.wiId=dt.ExcelServerWiId";
            SqlWhere_todo += " and _todo.UserId=" + userId;

            // Both branches get the same quoted IN list, built as in GetData.
            if (!string.IsNullOrEmpty(rcIds))
            {
                rcIds = "'" + rcIds.Replace("'", "''").Replace(",", "','") + "'";
                SqlWhere_done += string.Format(" and rep.RcId in ({0}) ", rcIds);
                SqlWhere_todo += string.Format(" and rep.RcId in ({0}) ", rcIds);
            }
            SqlTables_done += " inner join ES_Workitem wi " + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "") + " on rep.RcId=wi.RcId";
            SqlTables_done += " inner join ES_WiTodo _todo " + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "") + " on wi.WiId=_todo.WiId";
            SqlTables_done += " inner join ES_WfTask wft " + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "") + " on wft.tId=wi.tId";
            SqlTables_todo += " inner join ES_Workitem wi " + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "") + " on rep.RcId=wi.RcId";
            SqlTables_todo += " inner join ES_WiTodo _todo " + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "") + " on wi.WiId=_todo.WiId";
            SqlTables_todo += " inner join ES_WfTask wft " + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "") + " on wft.tId=wi.tId";
            if (!string.IsNullOrEmpty(sortName))
            {
                sortName = sortName.AddSquareBrackets(this.m_oDba.DBMSType);
                SqlOrderBy_user = sortName + ((sortType == CESEnum_OrdType.eOrderByAsc) ? " asc" : " desc");
            }
            // '_wiId desc' is the fallback order; ORDER BY names the union's column aliases
            // because paging selects * from dt.
            Pubfunc.f_appItemToList("_wiId desc", ref SqlOrderBy_user);
            string SqlTables_pages = "({0} union all {1}) as dt";
            // Each branch is rendered by MakeSql with the SQL Server type passed explicitly and
            // wrapped as '(<_wi branch> union all <live branch>) as dt'. The outer query has no
            // WHERE and an empty parameter set.
            SqlTables_pages = String.Format(SqlTables_pages,
                SqlHelper.MakeSql(SqlCols_all, SqlTables_todo, SqlWhere_todo, "", false, false, 0, 0, DBMSTypes.SQLServer),
                SqlHelper.MakeSql(SqlCols_all, SqlTables_done, SqlWhere_done, "", false, false, 0, 0, DBMSTypes.SQLServer));
            int sf = 0;
            cESParams queryParms = new cESParams();
            IESRecordset rs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref sf, ref rowCount
                , "*", SqlTables_pages, "", SqlOrderBy_user, queryParms, st.dbMajorVersion, false, false);
            if (rs != null) { DBHelper.DataDecryptSM4_rs(rs, pt_.Item(tname).hasDataEncryptFld); }
            return rs;
        }
        catch (Exception ee)
        {
            // Rethrown, unlike GetData, so callers see the exception instead of a null result.
            throw ee;
        }
    }

    /// <summary>
    /// Marks as read (HaveRead = 1) the ES_WiTodo rows of userId that GetData_todo would list with
    /// the same filters. When lastWi is given, only items created no later than that work item are
    /// marked. Both update statements run in one ExecSql call inside a transaction; on failure it
    /// is rolled back if it was begun and the exception is rethrown.
    /// </summary>
    public void SetRead_todo(string rtId, ESRtTables rtts, string tname, int wftId, CESType_UserOption userOpt,
        int userId = 0, string grpFilter = "", string dataFilterXml = "",
        string showField = "", string likeStr = "", string likeFlds = "", string lastWi = "")
    {
        string 
            SqlCols_all = "", SqlTables_done = "", SqlWhere_done = "",
            SqlTables_todo = "", SqlWhere_todo = "",
            SqlOrderBy_user = "", hiddenCols = "", showTable = "", showCols = "";
        bool transBegun = false;
        try
        {
            initTmpTables(rtts, rtId, userId, null);
            m_oDba.BeginTrans();
            transBegun = true;
            _GetData_initSql(rtId, tname, ref SqlCols_all, ref SqlTables_done, ref SqlWhere_done, ref SqlTables_todo, ref SqlWhere_todo,
                ref SqlOrderBy_user, ref hiddenCols, ref showTable, ref showCols, showField,
                grpFilter, dataFilterXml, likeStr, "", "", likeFlds, true, false, true);
            cESParams _params = new cESParams();
            if (wftId != 0)
            {
                SqlWhere_done += string.Format(" and wi.TId={0}", wftId);
            }
            SqlWhere_done += " and wi.State=0 and wi.WiType<=2";
            SqlWhere_done += " and wi.State1<>1";
            SqlWhere_done += " and wi.IsFirst<>1";
            // ES_WiTodo is named directly instead of through _todo, because it is the update
            // target and is not part of the FROM text.
            SqlWhere_done += " and ES_WiTodo.UserId=" + userId;
            if (wftId != 0)
            {
                SqlWhere_todo += string.Format(" and wi.TId={0}", wftId);
            }
            SqlWhere_todo += " and wi.State=0 and wi.WiType<=2";
            if (st.dbMajorVersion >= 852)
            {            
                SqlWhere_todo += " and ((wi.State1=1 and ((wi.ComBy = ES_WiTodo.UserId and wi.tId in (select tId from ES_WfTask where OtherVisible = 0)) or wi.tId in (select tId from ES_WfTask where OtherVisible = 1)))"
                            + " or (wi.State1=2 and wi.IsFirst!=0)"
                            + " or (wi.State1=0 and wi.IsFirst=1))";
            }
            else
            {
                SqlWhere_todo += " and ((wi.State1=1 and ((wi.ComBy = ES_WiTodo.UserId and wft.OtherVisible=0) or wft.OtherVisible=1))"
                            + " or (wi.State1=2 and wi.IsFirst!=0)"
                            + " or (wi.State1=0 and wi.IsFirst=1))";
            }
            SqlWhere_todo += " and wi.wiId=dt.ExcelServerWiId";
            SqlWhere_todo += " and ES_WiTodo.UserId=" + userId;

            // The statement is a format string with {0} for a FROM list and {1} for a WHERE
            // condition. It is formatted twice, once with the _wi branch and once with the live
            // branch, and the results are joined with ';'. The UPDATE ... FROM form ties ES_WiTodo
            // to the joined tables through wi.WiId=ES_WiTodo.WiId.
            string _SqlWhere_userUpdate = "update ES_WiTodo set HaveRead =1";
            _SqlWhere_userUpdate += " from {0} ";
            _SqlWhere_userUpdate += " inner join ES_Workitem wi on rep.RcId=wi.RcId ";
            _SqlWhere_userUpdate += " inner join ES_WfTask wft on wft.tId=wi.tId ";
            _SqlWhere_userUpdate += " where HaveRead = 0 and wi.WiId=ES_WiTodo.WiId ";
            _SqlWhere_userUpdate += " and {1}";
            // Limits the update to rows whose CreDate is not later than that of work item lastWi;
            // the id is passed as a parameter and written into the text by MakeSql.
            if (!string.IsNullOrEmpty(lastWi))
            {
                DBHelper.SetCol(ref _params, "<lastWi>", lastWi, ESDataTypes.esString);
                _SqlWhere_userUpdate += SqlHelper.MakeSql(" and CreDate <= (select CreDate from ES_WorkItem where WiId = <lastWi>)",
                    _params, m_oConnState.dbmsType, "", false, false);
            }
            _SqlWhere_userUpdate = string.Format(_SqlWhere_userUpdate, SqlTables_todo, SqlWhere_todo) + ";"
                + string.Format(_SqlWhere_userUpdate, SqlTables_done, SqlWhere_done) + ";";
            // Both updates are sent together, so either both take effect at commit or the rollback
            // undoes both.
            m_oDba.ExecSql(ref _SqlWhere_userUpdate, null, null, false, null);
            m_oDba.CommitTrans();
        }
        catch (Exception ee)
        {
            if (transBegun)
            {
                m_oDba.RollbackTrans();
            }
            throw ee;
        }
    }

    /// <summary>
    /// Lists records whose work item this user completed (State 2, ComBy = userId), read from the
    /// '&lt;table&gt;_wi' rows of that work item, newest completion first. _del and _canWatchWfProc
    /// come from scalar subqueries on ES_v_TmpAclUser and are 0 when no row matches.
    /// </summary>
    public IESRecordset GetData_done(string rtId, ESRtTables rtts, string tname,
        int wftId, ref int rowCount, ref string hiddenCols
        , CESType_UserOption userOpt, int pageSize = 0, int pageNo = 0, int userId = 0,
        string grpFilter = "", string dataFilterXml = "", string showField = "",
        string likeStr = "", string sortName = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone,
        string likeFlds = "", bool withProcState = false, string rcIds = "")
    {
        string SqlCols_all = "", SqlTables_done = "", SqlWhere_done = "", SqlOrderBy_user = "",
            hiddenCols_done = "", showTable = "", showCols = "", SqlMain_unused = "";
        try
        {
            initTmpTables(rtts, rtId, userId, userOpt);

            // Only the _wi FROM/WHERE outputs are kept; the live-view ones go to a throwaway
            // variable.
            _GetData_initSql(rtId, tname, ref SqlCols_all, ref SqlMain_unused, ref SqlMain_unused, ref SqlTables_done, ref SqlWhere_done,
                ref SqlOrderBy_user, ref hiddenCols_done, ref showTable, ref showCols, showField, grpFilter,
                dataFilterXml, likeStr, "", "", likeFlds, false, false, true);
            Pubfunc.f_appItemToList(SubTable("ES_Workitem").FldNames(EnumFldPrefix.tableAlias,
                true, false, false, false, "isfirst,wiid,dldate,state1,comdate", false, false, false, false, false, true), ref SqlCols_all);
            Pubfunc.f_appItemToList(SubTable("ES_RepCase").FldNames(EnumFldPrefix.tableAlias,
                true, false, false, false, "", false, false, false, false, false, true), ref SqlCols_all);
            cESParams _params = new cESParams();
            DBHelper.SetCol(ref _params, "<rtId>", rtId, ESDataTypes.esString);
            DBHelper.SetCol(ref _params, "<userId>", userId, ESDataTypes.esInt);
            SqlCols_all += SqlHelper.MakeSql(string.Format(",{0}((select max(d) from ES_v_TmpAclUser where rtId=<rtId> and userId=<userId>),0) as _del",
                SqlHelper.IsNullFunc(m_oConnState.dbmsType)), _params, m_oConnState.dbmsType, "", false, false);
            SqlCols_all += SqlHelper.MakeSql(string.Format(",{0}((select max(CanWatchWfProc) from ES_v_TmpAclUser where rtId=<rtId> and userId=<userId>),0) as _canWatchWfProc",
                SqlHelper.IsNullFunc(m_oConnState.dbmsType)), _params, m_oConnState.dbmsType, "", false, false);
            if (wftId != 0)
            {
                SqlWhere_done += string.Format(" and wi.TId={0}", wftId);
            }
            SqlWhere_done += " and wi.State=2 and wi.WiType<=2";
            // wi.wiId=dt.ExcelServerWiId restricts each record to the rows saved for the completed
            // work item.
            SqlWhere_done += " and wi.ComBy=" + userId + " and wi.wiId=dt.ExcelServerWiId";
            if (!string.IsNullOrEmpty(rcIds))
            {
                rcIds = "'" + rcIds.Replace("'", "''").Replace(",", "','") + "'";
                SqlWhere_done += string.Format(" and rep.RcId in ({0}) ", rcIds);
            }
            SqlTables_done += " inner join ES_Workitem wi on rep.RcId=wi.RcId";
            if (withProcState)
            {
                SqlCols_all += string.Format(",{0}(wfc.state,0) as _procState ",
                    SqlHelper.IsNullFunc(m_oConnState.dbmsType));
                SqlTables_done += " left join ES_WfCase wfc on wfc.piId = wi.piId ";
            }
            if (!string.IsNullOrEmpty(sortName))
            {
                sortName = sortName.AddSquareBrackets(this.m_oDba.DBMSType);
                SqlOrderBy_user = sortName + ((sortType == CESEnum_OrdType.eOrderByAsc)
                    ? " asc" : " desc");
            }
            // '_comDate desc' follows any explicit sort.
            Pubfunc.f_appItemToList("_comDate desc", ref SqlOrderBy_user);
            int selFld = 0;
            cESParams queryParms = new cESParams();
            IESRecordset rs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref selFld, ref rowCount
                , SqlCols_all, SqlTables_done, SqlWhere_done, SqlOrderBy_user, queryParms, st.dbMajorVersion, false, false);
            if (rs != null) { DBHelper.DataDecryptSM4_rs(rs, pt_.Item(tname).hasDataEncryptFld); }
            return rs;
        }
        catch (Exception ee)
        {
            throw ee;
        }
    }
    #endregion

    #region 读取 

    /// <summary>
    /// pt_ is replaced with rtts on every call, and when rtts is null the table set is loaded
    /// through cESM.GetBenchTmpTable. A failing load goes to ThrowError with the loader's error
    /// text.
    /// </summary>
    private void initTmpTables(ESRtTables rtts, string rtId, int userId, CESType_UserOption userOpt)
    {
        pt_ = rtts;
        if (pt_ == null)
        {
            cESM esm = new cESM();
            esm.Connect(m_oConnState, "", m_sLocalDbKey);
            cUserTmpAcl tmpAcl = new cUserTmpAcl();
            if (!esm.GetBenchTmpTable(ref pt_, ref tmpAcl, rtId, userId, userOpt, 0, true, true))
            {
                ThrowError(esm.ErrInfo);
            }
        }
        // ptRt is loaded only while it is null, and only when the local template record exists and
        // is of type objRt. It therefore keeps the set from the first successful call on this
        // instance, even if a later call passes another rtId.
        if (ptRt == null)
        {
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.ConnectLocal(m_sLocalDbKey, "");
            cTmp tmp = tmpRepo.GetOne_Local(rtId, m_sLocalDbKey);
            if (tmp != null && tmp.ObjType == CESEnum_objType.objRt)
            {
                cESM esmRt = new cESM();
                esmRt.Connect(m_oConnState, "", m_sLocalDbKey);
                cUserTmpAcl tmpAclRt = new cUserTmpAcl();
                if (!esmRt.GetBenchTmpTable(ref ptRt, ref tmpAclRt, rtId, userId, userOpt, 0, false, false))
                {
                    ThrowError(esmRt.ErrInfo);
                }
            }
        }
    }

    /// <summary>
    /// Calls Init for tname and builds the shared query parts: the column list, the FROM text for
    /// the live view (sqlTables) and for the '&lt;table&gt;_wi' table (sqlTablesWi), and matching
    /// WHERE texts. The WHERE texts combine the template id, group filter, data filter and
    /// free-text search. It also returns the template ORDER BY, the hidden columns, and the chosen
    /// show table and columns.
    /// </summary>
    private void _GetData_initSql(string rtId, string tname, ref string sqlCols, ref string sqlTables, ref string sqlWhere,
        ref string sqlTablesWi, ref string sqlWhereWi, ref string orderBy, ref string hiddenCols, ref string showTable, ref string showCols,
        string showField = "", string grpFilter = "", string dataFilterXml = "", string likeStr = "", string reserved1 = "", string reserved2 = "",
        string likeFlds = "", bool forGetWiTodo = false, bool fromMobile = false, bool showWithAsterisk = true)
    {
        string joinType = "";
        string mainOrd = "";
        string attchJoin = "";
        pt_.Item(tname);
        Init(pt_, tname, ref joinType, ref mainOrd, ref hiddenCols, ref attchJoin, fromMobile);
        orderBy = mainOrd;
        string showFlds = "";
        string showFldsDt = "";
        _GetData_parseShowField(showField, ref showTable, ref showFlds, ref showFldsDt);
        showCols = showFlds;
        Pubfunc.f_appItemToList(showFldsDt, ref showCols);

        // {0} takes the table and {1} the join type. The attach joins appended next pass through
        // string.Format as well, so braces in them would be read as format items. Example on SQL
        // Server: '<view> as dt WITH(NOLOCK) inner <joinType> join ES_RepCase as rep WITH(NOLOCK)
        // on dt.ExcelServerRcId=rep.RcId'.
        string tablesFmt = "{0} as dt "
            + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "")
            + " inner {1} join ES_RepCase as rep "
            + (m_oDba.DBMSType == DBMSTypes.SQLServer ? "WITH(NOLOCK)" : "")
            + " on dt.ExcelServerRcId=rep.RcId";
        tablesFmt += attchJoin;
        sqlTables = string.Format(tablesFmt, MainTable.ViewName, joinType);
        sqlTablesWi = string.Format(tablesFmt, SqlHelper.AddSquareBrackets(MainTable.TableName + "_wi", m_oDba.DBMSType), joinType);

        // Column order: show-table columns first, main-table columns next, and columns after a
        // 'datatable' node last.
        string cols = "";
        if (showFlds != "")
        {
            cols = SubTable(showTable).FldNames(EnumFldPrefix.tableAlias, true, true, false, false, showFlds, false, false, false, false, false, true);
        }
        // showWithAsterisk reaches only the main table's FldNames; show-table columns always pass
        // true.
        Pubfunc.f_appItemToList(MainTable.FldNames(EnumFldPrefix.tableAlias, true, true, false, false, "", false, false, false, true, false, showWithAsterisk), ref cols);
        if (showFldsDt != "")
        {
            Pubfunc.f_appItemToList(SubTable(showTable).FldNames(EnumFldPrefix.tableAlias, true, true, false, false, showFldsDt, false, false, false, false, false, true), ref cols);
        }
        sqlCols = cols;

        cESParams whereParams = new cESParams();
        // Every query is limited to this template's records with HidState 0, and the _wi WHERE
        // starts from the same text.
        string where = "rep.RtId=<rtId> and rep.HidState=0";
        DBHelper.SetCol(ref whereParams, "<rtId>", rtId, ESDataTypes.esString);
        where = SqlHelper.MakeSql(where, whereParams, m_oConnState.dbmsType, "", false, false);
        string whereWi = where;
        string filterWhere = "";
        string filterWhereWi = "";
        // The group filter applies identically to the live and the _wi WHERE.
        if (!string.IsNullOrEmpty(grpFilter))
        {
            CESType_DataFilterCond grpCond = _GrpFilterStr2Object(grpFilter);
            filterWhere = RulePubFunc.Filter2WhereClause(m_oDba, grpCond);
            if (!string.IsNullOrEmpty(filterWhere))
            {
                Pubfunc.f_appItemToList(filterWhere, ref where, " and ");
            }
            if (!string.IsNullOrEmpty(filterWhere))
            {
                Pubfunc.f_appItemToList(filterWhere, ref whereWi, " and ");
            }
        }
        if (!string.IsNullOrEmpty(dataFilterXml))
        {
            // The return value filters the live view and the ref output filters the _wi tables;
            // they differ only when a condition touches a sub table.
            filterWhere = _GetDataRc_attchFilter(dataFilterXml, tname, ref filterWhereWi);
            if (!string.IsNullOrEmpty(filterWhere))
            {
                Pubfunc.f_appItemToList(filterWhere, ref where, " and ");
            }
            if (!string.IsNullOrEmpty(filterWhereWi))
            {
                Pubfunc.f_appItemToList(filterWhereWi, ref whereWi, " and ");
            }
        }
        // Free-text search ORs together matches on the main table, on the show table and, through
        // temporary tables of matching record ids, on each template sub table. The whole OR is
        // then ANDed into both WHERE texts.
        if (!string.IsNullOrEmpty(likeStr))
        {
            string likeWhere = _mutil(MainTable, likeStr, likeFlds);
            if (showTable != "")
            {
                BOTable showBot = SubTable(showTable);
                filterWhere = _mutil(showBot, likeStr, "");
                if (!string.IsNullOrEmpty(filterWhere))
                {
                    Pubfunc.f_appItemToList(filterWhere, ref likeWhere, " or ");
                }
            }
            string tmpSql = "";
            string subWhere = "";
            bool canSearch = true;
            string tmpSqls = "";
            IESRecordset countRs = null;
            foreach (BOTable subBot in m_SubTables.Values)
            {
                // Only template sub tables (aliases dt_<id>) are searched; rep, wi and wt are
                // skipped.
                if (!subBot.TableAlias.StartsWith("dt_"))
                {
                    continue;
                }
                subWhere = _mutil(subBot, likeStr, likeFlds);
                if (string.IsNullOrEmpty(subWhere))
                {
                    continue;
                }
                canSearch = true;
                if (forGetWiTodo && !m_hSubTableProp[subBot.TableName].GetIt)
                {
                    tmpSql = "select count(1) from " + subBot.TableName;
                    countRs = m_oDba.ExecQuery(tmpSql, (cESParams)null, (string)null);
                    if (countRs.get_fieldsInt(0, 0) >= 30000)
                    {
                        canSearch = false;
                        Pubfunc.f_appItemToList(subBot.TableNameDisp, ref NoSearchTables);
                    }
                }
                if (!canSearch)
                {
                    continue;
                }
                // Outside SQL Server each searched sub table gets a session table "##<alias>" that
                // is created if missing, emptied and filled with matching record ids, all within
                // one begin...end block. On SQL Server 'select ... into #<alias>' creates and
                // fills it, and the statements are joined with ';'. Either way the sub table adds
                // 'exists (select 1 from <temp> where ...=dt.ExcelServerRCID)'.
                if (m_oDba.DBMSType != DBMSTypes.SQLServer)
                {
                    tmpSql = string.Format("create temporary table if not exists \"##{0}\"(ExcelServerRCID nvarchar(50) null) on commit preserve rows", subBot.TableAlias);
                    Pubfunc.f_appItemToList(SqlHelper.AddExecuteImmediate(tmpSql), ref tmpSqls, "", false);
                    tmpSql = string.Format("delete from \"##{0}\"", subBot.TableAlias);
                    Pubfunc.f_appItemToList(SqlHelper.AddExecuteImmediate(tmpSql), ref tmpSqls, "", false);
                    tmpSql = string.Format("insert into \"##{0}\" (ExcelServerRCID) select {0}.ExcelServerRCID from {1} as {0} {3} where {2}",
                        subBot.TableAlias, subBot.ViewName, subWhere, m_hSubTableProp[subBot.TableName].AttchJoin);
                    Pubfunc.f_appItemToList(SqlHelper.AddExecuteImmediate(tmpSql), ref tmpSqls, "", false);
                    filterWhere = string.Format("(exists (select 1 from \"##{0}\" as {0} where {0}.ExcelServerRCID={1}.ExcelServerRCID))", subBot.TableAlias, MainTable.TableAlias);
                }
                else
                {
                    tmpSql = string.Format("select {0}.ExcelServerRCID into #{0} from {1} as {0} {3} where {2}",
                        subBot.TableAlias, subBot.ViewName, subWhere, m_hSubTableProp[subBot.TableName].AttchJoin);
                    Pubfunc.f_appItemToList(tmpSql, ref tmpSqls, ";", false);
                    filterWhere = string.Format("(exists (select 1 from #{0} as {0} where {0}.ExcelServerRCID={1}.ExcelServerRCID))", subBot.TableAlias, MainTable.TableAlias);
                }
                Pubfunc.f_appItemToList(filterWhere, ref likeWhere, " or ");
            }
            // All temp tables are filled before the main query runs, because the main query reads
            // them only through the EXISTS conditions.
            if (!string.IsNullOrEmpty(tmpSqls))
            {
                if (m_oDba.DBMSType != DBMSTypes.SQLServer)
                {
                    tmpSqls = "begin " + tmpSqls + " end;";
                }
                m_oDba.ExecSql(ref tmpSqls, null, null, false, null);
            }
            if (likeWhere != "")
            {
                Pubfunc.f_appItemToList("(" + likeWhere + ")", ref where, " and ");
                Pubfunc.f_appItemToList("(" + likeWhere + ")", ref whereWi, " and ");
            }
        }
        sqlWhere = where;
        sqlWhereWi = whereWi;
    }

    /// <summary>
    /// Turns show-field XML into computed fields on ES_RepCase (root name 'report') or ES_Workitem
    /// (any other root name). Their names come back in showFlds or showFldsDt, and the table in
    /// showTable. Nodes named d are ignored, and a node whose text is 'datatable' sends every later
    /// field to showFldsDt. Each other node's text is a column name or a keyword with its own
    /// expression.
    /// </summary>
    private void _GetData_parseShowField(string showField, ref string showTable, ref string showFlds, ref string showFldsDt)
    {
        if (string.IsNullOrEmpty(showField))
        {
            return;
        }
        xd.LoadXml(showField);
        XmlElement root = xd.DocumentElement;
        string fldName = "";
        string expr = "";
        string innerText = "";
        string showType = root.GetAttribute("name");
        BOTable bot = null;
        if (showType == "report")
        {
            bot = SubTable("ES_RepCase");
        }
        else
        {
            bot = SubTable("ES_Workitem");
        }
        string alias = bot.TableAlias;
        string mainFlds = "";
        foreach (BOFld mainFld in MainTable.Flds.Values)
        {
            // mainFlds holds the main-table aliases in lowercase. A show field whose name matches
            // one gets the ExcelServer_ prefix, so no column name is repeated; example: Amount
            // next to main alias amount becomes ExcelServer_Amount.
            Pubfunc.f_appItemToList(mainFld.FldAlias.ToLower(), ref mainFlds);
        }
        bool hasFld = false;
        ESDataTypes dataType = ESDataTypes.esString;
        bool isFindFld = false;
        bool toShowFlds = true;
        bool toShowFldsDt = false;
        foreach (XmlElement node in root.ChildNodes)
        {
            if (node.Name == "d")
            {
                continue;
            }
            fldName = node.GetAttribute("fldName");
            if (Pubfunc.f_itemExists(fldName.ToLower(), mainFlds))
            {
                fldName = "ExcelServer_" + fldName;
            }
            innerText = node.InnerText;
            if (innerText.ToLower() == "datatable")
            {
                toShowFlds = false;
                toShowFldsDt = true;
                continue;
            }
            hasFld = true;
            isFindFld = false;
            dataType = ESDataTypes.esString;
            // The default is alias.column as a string and not a find field; the switch overrides
            // these for keywords.
            expr = alias + "." + innerText;
            switch (innerText.ToLower())
            {
                case "lockstate":
                    // lockstate maps lockState and lockdeletestate to one of three localized
                    // texts, or '' when both are 0 or no case applies. The N prefix is removed
                    // outside SQL Server.
                    expr = "(case when {0}.lockState = 0 and {0}.lockdeletestate = 0 then N'' when {0}.lockState = 1 or {0}.lockState = 2 then N'{1}' when {0}.lockdeletestate = 1 or {0}.lockdeletestate = 2 then N'{2}' when {0}.lockState = 3 or {0}.lockState = 4 or {0}.lockdeletestate = 3 or {0}.lockdeletestate = 4 then N'{3}' else N'' end)";
                    if (DBMSType2 != DBMSTypes.SQLServer)
                    {
                        expr = expr.Replace("N'", "'");
                    }
                    expr = string.Format(expr, alias, GetErrMsg(23804), GetErrMsg(23810), GetErrMsg(23805));
                    dataType = ESDataTypes.esInt;
                    break;
                case "printtime":
                case "lstfilldate":
                    dataType = ESDataTypes.esDate;
                    break;
                case "crebyname":
                    // crebyname and credate show the return person and return time when RtnBy is
                    // not 0, otherwise the creator and creation date.
                    expr = string.Format("(case when {0}.RtnBy<>0 then {0}.RtnByName else {0}.creByName end)", alias);
                    break;
                case "credate":
                    expr = string.Format("(case when {0}.RtnBy<>0 then {0}.RtnTime else {0}.CreDate end)", alias);
                    break;
                // widesc puts a localized text chosen by state1 (2 or 1, else nothing) in front of
                // wiDesc, using + on SQL Server and CONCAT elsewhere; it is declared as a find
                // field.
                case "widesc":
                    if (DBMSType2 == DBMSTypes.SQLServer)
                    {
                        expr = "(case {0}.state1 when 2 then N'{1}' when 1 then N'{2}' else N'' end) +{0}.wiDesc";
                    }
                    else
                    {
                        expr = "CONCAT((case {0}.state1 when 2 then '{1}' when 1 then '{2}' else '' end),{0}.wiDesc)";
                    }
                    expr = string.Format(expr, alias, GetErrMsg(23806), GetErrMsg(23807));
                    isFindFld = true;
                    break;
                case "rcdesc":
                    isFindFld = true;
                    break;
                case "dldate":
                case "comdate":
                    dataType = ESDataTypes.esDate;
                    break;
                case "printfrequency":
                    // printfrequency counts ES_CasePrtLog rows for rep.RcId, so it depends on the
                    // rep alias of the main query.
                    expr = "(select count(*) from ES_CasePrtLog where ES_CasePrtLog.RcId = rep.RcId)";
                    break;
                // openstate shows a localized label with openByName in parentheses, or '' when
                // openByName is empty.
                case "openstate":
                    if (DBMSType2 == DBMSTypes.SQLServer)
                    {
                        expr = "(case when {0}.openByName = '' then '' else N'{1}('+{0}.openByName+')' end)";
                    }
                    else
                    {
                        expr = "(case when {0}.openByName = '' then '' else CONCAT('{1}(',{0}.openByName,')') end)";
                    }
                    expr = string.Format(expr, alias, ResourceExternal.LoadResString("35506", "被打开"));
                    break;
            }
            bot.AddField(fldName, dataType, "", "", 0, false, CESEnum_SysId.none, false, expr, "", 0, isFindFld, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            if (toShowFlds)
            {
                Pubfunc.f_appItemToList(fldName, ref showFlds);
            }
            if (toShowFldsDt)
            {
                Pubfunc.f_appItemToList(fldName, ref showFldsDt);
            }
        }
        // showTable stays empty when no node produced a field; callers then treat no system table
        // as shown.
        if (hasFld)
        {
            showTable = bot.TableName;
        }
    }

    /// <summary>
    /// Converts data-filter XML into a WHERE fragment for the live view (returned) and one for the
    /// _wi tables (ref whereWi). Conditions on sub tables become one EXISTS subquery that joins
    /// every involved sub table to dt by ExcelServerRcId. Both results come back in parentheses,
    /// and whereWi is written only when non-empty.
    /// </summary>
    private string _GetDataRc_attchFilter(string dataFilterXml, string tname, ref string whereWi)
    {
        if (string.IsNullOrEmpty(dataFilterXml))
        {
            return "";
        }
        xd.LoadXml(dataFilterXml);
        string subTables = "";
        CESType_DataFilterCond cond = _DataFilterStr2Object(dataFilterXml, tname, ref subTables);
        string where = "";
        string whereWiTmp = "";
        // Conditions only on the main or system tables are used as they are and are identical for
        // live and _wi queries.
        if (string.IsNullOrEmpty(subTables))
        {
            where = RulePubFunc.Filter2WhereClause(m_oDba, cond);
            whereWiTmp = where;
        }
        else
        {
            string dtAlias = "";
            string fromDt = "";
            string fromDtWi = "";
            string joinDt = "";
            // Example: sub tables T1 and T2 with aliases dt_3 and dt_4 give 'exists (select 1 from
            // [T1] as dt_3,[T2] as dt_4 where dt.ExcelServerRcId=dt_3.ExcelServerRcId and
            // dt.ExcelServerRcId=dt_4.ExcelServerRcId and <conditions>)', and the _wi version
            // reads [T1_wi] and [T2_wi].
            string[] tables = subTables.Split(',');
            for (int idx = 0; idx < tables.Length; idx++)
            {
                string tableName = tables[idx];
                dtAlias = cond.CondList.Find(item => item.TRealName == tableName).TName;
                Pubfunc.f_appItemToList(string.Format("{0} as {1}", SqlHelper.AddSquareBrackets(tableName, m_oDba.DBMSType), dtAlias), ref fromDt);
                Pubfunc.f_appItemToList(string.Format("{0} as {1}", SqlHelper.AddSquareBrackets(tableName + "_wi", m_oDba.DBMSType), dtAlias), ref fromDtWi);
                Pubfunc.f_appItemToList(string.Format("dt.ExcelServerRcId={0}.ExcelServerRcId", dtAlias), ref joinDt, " and ", false);
            }
            string existsFmt = "exists (select 1 from {0} where {1} and {2} {3})";
            string having = "";
            where = RulePubFunc.Filter2WhereClause(m_oDba, cond, ref having);
            // An empty condition becomes 1=1 so the EXISTS text stays valid; aggregate conditions
            // returned in having become a HAVING clause of the subquery.
            if (where == "")
            {
                where = "1=1";
            }
            if (having != "")
            {
                having = string.Format(" having ({0})", having);
            }
            whereWiTmp = string.Format(existsFmt, fromDtWi, joinDt, where, having);
            where = string.Format(existsFmt, fromDt, joinDt, where, having);
        }
        if (where != "")
        {
            where = "(" + where + ")";
        }
        if (whereWiTmp != "")
        {
            whereWi = "(" + whereWiTmp + ")";
        }
        return where;
    }

    /// <summary>
    /// Parses group-tree filter XML. Each child with an f attribute becomes an 'and' condition;
    /// children without it are skipped, and an empty filter gives an empty condition set.
    /// </summary>
    public CESType_DataFilterCond _GrpFilterStr2Object(string filter)
    {
        CESType_DataFilterCond cond = new CESType_DataFilterCond();
        if (string.IsNullOrEmpty(filter))
        {
            return cond;
        }
        XmlDocument filterDoc = new XmlDocument();
        filterDoc.LoadXml(filter);
        XmlElement root = filterDoc.DocumentElement;
        CESType_DataFilterCondItem item = null;
        string fldKey = "";
        int fldId = 0;
        ESRtField rtFld = null;
        foreach (XmlElement node in root.ChildNodes)
        {
            fldKey = Pubfunc.getNodeAttr(node, "f", "");
            if (string.IsNullOrEmpty(fldKey))
            {
                continue;
            }
            item = new CESType_DataFilterCondItem();
            // rep.filldate and wi.comdate name system date columns; only the second test ignores
            // case.
            if (fldKey.IndexOf("rep.filldate") > -1)
            {
                item.TName = "rep";
                item.FName = "filldate";
                item.BaseType = CESEnum_BaseType.esBaseTypeDate;
            }
            else if (fldKey.ToLower().Contains("wi.comdate"))
            {
                item.TName = "wi";
                item.FName = "comDate";
                item.BaseType = CESEnum_BaseType.esBaseTypeDate;
            }
            else
            {
                // Other keys are F<field id>: the first character is dropped, the rest is parsed
                // (F12 gives 12), resolved through pt_ and applied to the main table alias. A
                // non-numeric rest makes int.Parse throw.
                fldId = int.Parse(fldKey.Substring(1));
                rtFld = pt_.FindFld(fldId);
                item.TName = MainTable.TableAlias;
                item.FName = rtFld.RealName;
                item.BaseType = rtFld.BaseType;
            }
            item.op = Pubfunc.getNodeAttr(node, "op", "=");
            // A non-empty v is wrapped in double quotes before it goes into the condition; an
            // empty v stays empty.
            if (string.IsNullOrEmpty(Pubfunc.getNodeAttr(node, "v", "")))
            {
                item.v = "";
            }
            else
            {
                item.v = string.Format("\"{0}\"", Pubfunc.getNodeAttr(node, "v", ""));
            }
            item.Logic = "and";
            cond.CondList.Add(item);
        }
        return cond;
    }

    /// <summary>
    /// Parses data-filter XML into condition items and collects in subTables the real names of
    /// template tables other than tname that conditions use. Each child carries rttId, rtfId and
    /// type. Types 1 and 2 take rtfId as a column name on ES_RepCase or ES_Workitem; type 0
    /// resolves table and field ids through pt_.
    /// </summary>
    private CESType_DataFilterCond _DataFilterStr2Object(string filter, string tname, ref string subTables)
    {
        CESType_DataFilterCond cond = new CESType_DataFilterCond();
        if (string.IsNullOrEmpty(filter))
        {
            return cond;
        }
        XmlDocument filterDoc = new XmlDocument();
        filterDoc.LoadXml(filter);
        XmlElement root = filterDoc.DocumentElement;
        string logicOp = root.GetAttribute("op");
        CESType_DataFilterCondItem item = null;
        string rtfId = "";
        string tRealName = "";
        string tAlias = "";
        string fName = "";
        int condType = 0;
        bool isSubTable = false;
        int rttId = 0;
        bool encrypted = false;
        foreach (XmlElement node in root.ChildNodes)
        {
            encrypted = false;
            // rttId is parsed for every node, including system-column ones, so a missing or
            // non-numeric rttId makes int.Parse throw.
            rttId = int.Parse(Pubfunc.getNodeAttr(node, "rttId", ""));
            rtfId = Pubfunc.getNodeAttr(node, "rtfId", "");
            condType = Pubfunc.getNodeAttr(node, "type", 0);
            if (condType > 0)
            {
                switch (condType)
                {
                    case 1:
                        tRealName = "ES_RepCase";
                        fName = rtfId;
                        break;
                    case 2:
                        tRealName = "ES_Workitem";
                        fName = rtfId;
                        break;
                }
            }
            else
            {
                tRealName = pt_.ItemById(rttId).RealName;
                fName = pt_.ItemById(rttId).Fields.ItemById(int.Parse(rtfId)).Name;
                encrypted = pt_.ItemById(rttId).Fields.ItemById(int.Parse(rtfId)).DataEncrypt;
            }
            // Only template-table conditions outside the main table count as sub table conditions;
            // ES_RepCase and ES_Workitem conditions stay in the direct WHERE.
            isSubTable = condType == 0 && tRealName != tname;
            if (tRealName == tname)
            {
                tAlias = MainTable.TableAlias;
            }
            else
            {
                // A condition on a table that is not a defined sub table is dropped.
                if (!m_SubTables.ContainsKey(tRealName))
                {
                    continue;
                }
                tAlias = SubTable(tRealName).TableAlias;
            }
            if (isSubTable)
            {
                Pubfunc.f_appItemToList(tRealName, ref subTables);
            }
            item = new CESType_DataFilterCondItem();
            item.BaseType = (CESEnum_BaseType)Pubfunc.getNodeAttr(node, "dataType", 0);
            item.op = Pubfunc.getNodeAttr(node, "op1", "=");
            item.TName = tAlias;
            item.FName = fName;
            // For encrypted fields, = and like compare against the encrypted form of v1 as a whole
            // value; other operators use v1 as given, and v2 supplies the second value.
            item.v = (item.op == "=" || item.op == "like") && encrypted
                ? DBHelper.DataEncryptSM4(Pubfunc.getNodeAttr(node, "v1", ""))
                : Pubfunc.getNodeAttr(node, "v1", "");
            item.v1 = Pubfunc.getNodeAttr(node, "v2", "");
            item.DateValueType = (CesEnum_FilterDateType)Pubfunc.getNodeAttr(node, "itemData", 0);
            item.TRealName = tRealName;
            item.LeftBracket = Pubfunc.getNodeAttr(node, "leftBracket", "");
            item.RightBracket = Pubfunc.getNodeAttr(node, "rightBracket", "");
            // Each item's logic defaults to the root's op attribute, or to 'and' when the root has
            // none.
            item.Logic = Pubfunc.getNodeAttr(node, "logic", logicOp == "" ? "and" : logicOp);
            cond.CondList.Add(item);
        }
        return cond;
    }

    /// <summary>
    /// Turns the search text into a WHERE fragment over bot's fields. A leading = asks for exact
    /// matches; otherwise it is a like search, with surrounding % signs stripped and [, % and _
    /// bracket-escaped. Quoted text is one term, otherwise space-separated words are terms, ANDed
    /// for like and ORed for exact search. Example: 'red box' gives (match %red% and match %box%),
    /// and '=A1 B2' gives (match =A1 or match =B2).
    /// </summary>
    private string _mutil(BOTable bot, string likeStr, string likeFlds = "")
    {
        if (string.IsNullOrEmpty(likeStr))
        {
            return "";
        }
        string where = "";
        string str = likeStr;
        bool isLike = true;
        if (str.StartsWith("="))
        {
            isLike = false;
            str = str.Substring(1);
        }
        if (isLike)
        {
            if (str.StartsWith("%") && str.EndsWith("%") && str != "%")
            {
                str = str.Substring(1, str.Length - 2);
            }
            // Example: 50% becomes 50[%], and the search term later becomes %50[%]%.
            str = str.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]");
        }
        bool quoted = false;
        if (str.StartsWith("\"") && str.EndsWith("\""))
        {
            quoted = true;
            // Quotes are taken off both ends and spaces trimmed; text that is empty afterwards
            // gives no condition.
            str = str.Trim('"');
        }
        str = str.Trim();
        if (string.IsNullOrEmpty(str))
        {
            return "";
        }
        string[] words = str.Split(' ');
        // In exact mode the = marker is put back, so _mutilOne can tell the two modes apart.
        if (quoted || words.Length == 1)
        {
            if (isLike)
            {
                str = "%" + str + "%";
            }
            else
            {
                str = "=" + str;
            }
            where = _mutilOne(bot, str, likeFlds);
        }
        else
        {
            for (int k = 0; k < words.Length; k++)
            {
                string word = words[k].Trim();
                if (string.IsNullOrEmpty(word))
                {
                    continue;
                }
                if (isLike)
                {
                    word = "%" + word + "%";
                }
                else
                {
                    word = "=" + word;
                }
                if (isLike)
                {
                    Pubfunc.f_appItemToList(_mutilOne(bot, word, likeFlds), ref where, " and ");
                }
                else
                {
                    Pubfunc.f_appItemToList(_mutilOne(bot, word, likeFlds), ref where, " or ");
                }
            }
            if (!string.IsNullOrEmpty(where))
            {
                where = "(" + where + ")";
            }
        }
        return where;
    }

    /// <summary>
    /// Builds an OR of comparisons of one search value against every eligible field of bot. A
    /// leading = means exact match, otherwise a like pattern. Fields whose type cannot hold the
    /// value are skipped, and an empty result means no field qualified.
    /// </summary>
    private string _mutilOne(BOTable bot, string value, string likeFlds = "")
    {
        if (string.IsNullOrEmpty(value))
        {
            return "";
        }
        bool isLike = true;
        if (value.StartsWith("="))
        {
            isLike = false;
            value = value.Substring(1);
        }
        // After the exact marker is removed, a leading backslash before = or \ is dropped.
        // Example: the exact search =\=5 compares fields with the literal =5.
        if (value.StartsWith("\\=") || value.StartsWith("\\\\"))
        {
            value = value.Substring(1);
        }
        // Each candidate name is lowercased and stripped of DBMS brackets before it is looked up
        // in bot.Flds; names not found there are skipped.
        string flds = bot.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, true, false, true, false, true);
        if (string.IsNullOrEmpty(flds))
        {
            return "";
        }
        cESParams condParams = new cESParams();
        string fldExpr = "";
        BOFld fld = null;
        string where = "";
        string paramName = "";
        int paramNo = 0;
        string pureName = "";
        string fldKey;
        string pureValue = value;
        if (isLike)
        {
            pureValue = pureValue.Trim('%');
        }
        bool isDate = Pubfunc.IsDate(pureValue);
        bool isNumeric = Pubfunc.IsNumeric(pureValue);
        bool isInt = Pubfunc.IsInt(pureValue);
        foreach (string name in flds.ToLower().Split(','))
        {
            pureName = DBHelper._pureFldName(name, dba.DBMSType);
            if (!bot.Flds.ContainsKey(pureName))
            {
                continue;
            }
            // likeFlds limits the search to listed 'TableName.aliasOrName' keys, checked as a
            // substring of the list, e.g. 'Orders.Amount'.
            if (!string.IsNullOrEmpty(likeFlds))
            {
                fldKey = string.IsNullOrEmpty(bot.Flds[pureName].FldAlias) ? bot.Flds[pureName].FldName : bot.Flds[pureName].FldAlias;
                if (!likeFlds.Contains(bot.TableName + "." + fldKey))
                {
                    continue;
                }
            }
            fld = bot.Flds[pureName];
            // Example: the value %2024% (2024 once the % signs are removed) fits an int field of
            // length 4 but not one of length 3. A string field of length 3 is skipped too, while
            // string length 0 means no limit; date fields need a parseable date.
            if (fld.DataType == ESDataTypes.esInt && !(isInt && pureValue.Length <= fld.Len))
            {
                continue;
            }
            if (fld.DataType == ESDataTypes.esNumber && !(isNumeric && pureValue.Length <= fld.Len))
            {
                continue;
            }
            if (fld.DataType == ESDataTypes.esString && pureValue.Length > fld.Len && fld.Len > 0)
            {
                continue;
            }
            if (fld.DataType == ESDataTypes.esDate && !isDate)
            {
                continue;
            }
            // Parameters are numbered <@COND_1>, <@COND_2> and so on across the fields of this
            // call.
            paramNo++;
            paramName = string.Format("<@COND_{0}>", paramNo);
            // A field whose expression is just its own name is written as alias.[name]; a computed
            // field is written as its whole expression.
            fldExpr = DBHelper._pureFldName(fld.FldExpr, dba.DBMSType) == fld.FldName
                ? bot.TableAlias + "." + SqlHelper.AddSquareBrackets(fld.FldName, DBMSType2)
                : fld.FldExpr;
            if (!string.IsNullOrEmpty(where))
            {
                where += " or ";
            }
            if (fld.DataType == ESDataTypes.esDate && isDate)
            {
                where += string.Format("{0} = {1}", fldExpr, paramName);
                DBHelper.SetCol(ref condParams, paramName, pureValue, ESDataTypes.esDate);
            }
            else if (fld.DataType == ESDataTypes.esInt && isInt && pureValue.Length <= fld.Len)
            {
                where += string.Format("{0} = {1}", fldExpr, paramName);
                DBHelper.SetCol(ref condParams, paramName, pureValue, ESDataTypes.esInt);
            }
            else if (fld.DataType == ESDataTypes.esNumber && isNumeric && pureValue.Length <= fld.Len)
            {
                where += string.Format("{0} = {1}", fldExpr, paramName);
                DBHelper.SetCol(ref condParams, paramName, pureValue, ESDataTypes.esNumber);
            }
            else if (fld.Encrypted)
            {
                where += string.Format("{0} {1} {2}", fldExpr, "=", paramName);
                // Encrypted fields are compared by equality with the encrypted search value, so a
                // like search finds only whole-value matches on them.
                DBHelper.SetCol(ref condParams, paramName, DBHelper.DataEncryptSM4(pureValue), ESDataTypes.esString);
            }
            else
            {
                where += string.Format("{0} {1} {2} {3}", fldExpr, isLike ? "like" : "=", paramName, isLike ? "ESCAPE ''''" : "");
                // The like parameter is value, which keeps its % signs and bracket escapes; the
                // typed comparisons above use pureValue, which has the % signs removed.
                DBHelper.SetCol(ref condParams, paramName, value, ESDataTypes.esString);
            }
        }
        // MakeSql is given the collected <@COND_n> parameters, and the ORed comparisons are
        // wrapped in one pair of parentheses.
        if (!string.IsNullOrEmpty(where))
        {
            where = "(" + SqlHelper.MakeSql(where, condParams, m_oConnState.dbmsType, "", false, false) + ")";
        }
        return where;
    }

    /// <summary>
    /// Builds a SELECT of record ids with permission flags u, d, e, p, lock, unlock and wfProc from
    /// the access rules of table tname for userId. Each rule in the table's AuthData XML adds one
    /// or more UNION ALL branches limited by its read scope. whereDataPart receives the scope
    /// conditions ORed together, which callers can use directly when there is only one.
    /// </summary>
    public string GetWhereForAllrcIdByUser_(ESRtTables rtts, string tname, int userId, ref string whereDataPart, bool forLargeRc = false)
    {
        if (!rtts.ContainsKey(tname))
        {
            ThrowError("Error in GetWhereForAllrcIdByUser_: " + tname + " is not defined.");
        }
        ESRtTable rt = rtts.Item(tname);
        // An empty AuthData goes to ThrowError with the user id and table name; otherwise it is
        // XML whose child elements are the read rules.
        if (rt.AuthData == "")
        {
            ThrowError(string.Format("User {0} has no authorities to read data from {1}", userId, tname));
        }
        string cond = "";
        string unionSql = "";
        string rowSql = "";
        cRuleAgent ruleAgent = null;
        string baseSql = "";
        if (forLargeRc)
        {
            // The large-record form joins a '(<<sql>>) as [#onepagedt1]' placeholder and matches
            // its _rcId, so the pager can narrow the rules to one page of records.
            baseSql = "select ES_RepCase.rcId,case {0} when 0 then 0 else (case {1} when 0 then 1 else (case fillUser when {2} then 1 else 0 end) end) end as u,case {3} when 0 then 0 else (case {1} when 0 then 1 else (case fillUser when {2} then 1 else 0 end) end) end as d,{4} as e,{5} as p,{6} as lock,{7} as unlock,{8} as wfProc from ES_RepCase, (<<sql>>) as #onepagedt1 where rtId=N'{9}' and state=1 and ES_RepCase.RcId=#onepagedt1._rcId";
            baseSql = baseSql.Replace("#onepagedt1", SqlHelper.AddSquareBrackets("#onepagedt1", DBMSType2));
        }
        else
        {
            baseSql = "select ES_RepCase.rcId,case {0} when 0 then 0 else (case {1} when 0 then 1 else (case fillUser when {2} then 1 else 0 end) end) end as u,case {3} when 0 then 0 else (case {1} when 0 then 1 else (case fillUser when {2} then 1 else 0 end) end) end as d,{4} as e,{5} as p,{6} as lock,{7} as unlock,{8} as wfProc from ES_RepCase where rtId=N'{9}' and state=1";
        }
        // Outside SQL Server the N prefix on the template id literal is removed.
        if (DBMSType2 != DBMSTypes.SQLServer)
        {
            baseSql = baseSql.Replace("N'", "'");
        }
        xd.LoadXml(rt.AuthData);
        XmlElement root = xd.DocumentElement;
        int canUpd = 0;
        int canDel = 0;
        int canPrt = 0;
        int canExport = 0;
        int selfUpd = 0;
        CESEnum_TmpReadScope readScope = CESEnum_TmpReadScope.All;
        int unionCount = 0;
        string selfSql;
        ESUserRepo userRepo;
        BOTable mgrTable;
        string userIds;
        foreach (XmlElement node in root.ChildNodes)
        {
            canUpd = Pubfunc.getNodeAttr(node, "u", 0);
            canDel = Pubfunc.getNodeAttr(node, "d", 0);
            canPrt = Pubfunc.getNodeAttr(node, "prt", 0);
            canExport = Pubfunc.getNodeAttr(node, "export", 0);
            selfUpd = Pubfunc.getNodeAttr(node, "selfupd", 0);
            readScope = (CESEnum_TmpReadScope)Pubfunc.getNodeAttr(node, "readscope", 0);
            // Example for u with canUpd 1, selfUpd 1 and userId 7: 'case 1 when 0 then 0 else
            // (case 1 when 0 then 1 else (case fillUser when 7 then 1 else 0 end) end) end' is 1
            // only for records filled by user 7. With selfUpd 0 every record gets 1, and with
            // canUpd 0 every record gets 0; d works the same with canDel.
            rowSql = string.Format(baseSql, canUpd, selfUpd, userId, canDel, canExport, canPrt,
                Pubfunc.getNodeAttr(node, "lock", 0), Pubfunc.getNodeAttr(node, "unlock", 0), rtts.bWfProc ? 1 : 0, rt.RtId);
            // Data-scoped rules need the rule agent, created once on first use, and ptRt from
            // initTmpTables.
            if (readScope == CESEnum_TmpReadScope.byData)
            {
                if (ruleAgent == null)
                {
                    ruleAgent = new cRuleAgent();
                    ruleAgent.Connect(m_oConnState, "", m_sLocalDbKey);
                    ruleAgent.InitForApp(rt.RtId, userId, "", "", "", null, null, true);
                }
                // The helper appends its own union branches and counts them, so the continue skips
                // the generic append at the loop end; cond receives the helper's ORed data
                // conditions.
                _GetWhereByDataFlds(rowSql, Pubfunc.getNodeAttr(node, "byFlds", ""), userId, ruleAgent, Pubfunc.getNodeAttr(node, "expSpec", ""), ref unionSql, ref unionCount, ref cond);
                Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                continue;
            }
            // Each scope adds its condition to this rule's branch and to whereDataPart; All adds '
            // 1=1' there and leaves the branch unrestricted.
            switch (readScope)
            {
                case CESEnum_TmpReadScope.All:
                    cond = " 1=1";
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    break;
                // Department and organisation scopes compare the record's fillDept with the user's
                // department, organisation or served departments through ES_v_User,
                // ES_v_DeptOrg_1, ES_v_UserRole_0 and ES_Dept.
                case CESEnum_TmpReadScope.sameDept:
                    cond = string.Format(" exists(select 1 from ES_v_User where deptId=fillDept and userId={0})", userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    break;
                case CESEnum_TmpReadScope.sameOrg:
                    cond = string.Format(" exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId and b.orgid = c.orgid and c.deptId = fillDept and a.userId = {0})", userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    break;
                case CESEnum_TmpReadScope.ownOrgAndSubDept:
                    // The path test is written per DBMS: charindex with + on SQL Server, fCONCAT
                    // on DM, CONCAT elsewhere. PostgreSQL then renames charindex to position and
                    // Kingbase to fcharindex; the user id is formatted in afterwards.
                    if (m_oDba.DBMSType == DBMSTypes.SQLServer)
                    {
                        cond = " exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId and (b.orgid = c.orgid or charindex(N'.' + CAST(b.orgid as varchar) + N'.', (select Path from ES_Dept where DeptId = c.deptId)) > 0) and c.deptId = fillDept and a.userId = {0})";
                    }
                    else if (m_oDba.DBMSType == DBMSTypes.DM)
                    {
                        cond = " exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId and (b.orgid = c.orgid or charindex(fCONCAT('.', CAST(b.orgid as varchar), '.'), (select Path from ES_Dept where DeptId = c.deptId)) > 0) and c.deptId = fillDept and a.userId = {0})";
                    }
                    else
                    {
                        cond = " exists (select 1 from ES_v_User a,ES_v_DeptOrg_1 b,ES_v_DeptOrg_1 c where a.deptId = b.deptId and (b.orgid = c.orgid or charindex(CONCAT('.', CAST(b.orgid as varchar), '.'), (select Path from ES_Dept where DeptId = c.deptId)) > 0) and c.deptId = fillDept and a.userId = {0})";
                    }
                    if (m_oDba.DBMSType == DBMSTypes.PostgreSQL)
                    {
                        cond = cond.Replace("charindex", "position");
                    }
                    else if (m_oDba.DBMSType == DBMSTypes.Kingbase)
                    {
                        cond = cond.Replace("charindex", "fcharindex");
                    }
                    cond = string.Format(cond, userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    break;
                case CESEnum_TmpReadScope.servingDeptAndSubDept:
                    cond = " exists (select 1 from ES_v_UserRole_0 b where b.UserId = {0} and b.deptId = fillDept union all select 1 from ES_Dept c where c.DeptId = fillDept and exists(select 1 from ES_v_UserRole_0 b  where b.UserId = {0} and c.Path like b.Path + N'%'))";
                    if (m_oDba.DBMSType != DBMSTypes.SQLServer)
                    {
                        cond = " exists (select 1 from ES_v_UserRole_0 b where b.UserId = {0} and b.deptId = fillDept union all select 1 from ES_Dept c where c.DeptId = fillDept and exists(select 1 from ES_v_UserRole_0 b  where b.UserId = {0} and c.Path like CONCAT(b.Path, '%')))";
                    }
                    cond = string.Format(cond, userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    break;
                case CESEnum_TmpReadScope.servingDept:
                    cond = string.Format(" exists (select 1 from ES_v_UserRole_0 b where b.UserId = {0} and b.deptId = fillDept)", userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    break;
                case CESEnum_TmpReadScope.servingOrg:
                    cond = string.Format(" exists (select 1 from ES_v_UserRole_0 b, ES_v_DeptOrg_1 d, ES_v_DeptOrg_1 e where b.UserId = {0} and b.deptId = d.DeptId and d.orgId = e.orgId and e.deptId = fillDept)", userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    break;
                // Self keeps the unrestricted branch in selfSql, so the optional partInProc and
                // fillBySub branches can be added as separate UNION ALL branches on top of the
                // fillUser branch.
                case CESEnum_TmpReadScope.Self:
                    selfSql = rowSql;
                    cond = string.Format(" fillUser = {0}", userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    // partInProc also grants records where the user completed a work item with
                    // wiType at most 2.
                    if (Pubfunc.getNodeAttr(node, "partInProc", 0) == 1)
                    {
                        cond = string.Format(" exists (select 1 from ES_workItem a where a.rcId =ES_RepCase.rcId and a.ComBy = {0} and a.wiType <= 2)", userId);
                        Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                        Pubfunc.f_appItemToList(selfSql + " and " + cond, ref rowSql, " union all ");
                        unionCount++;
                    }
                    // fillBySub also grants records filled by users whose manager is userId.
                    if (Pubfunc.getNodeAttr(node, "fillBySub", 0) == 1)
                    {
                        userRepo = new ESUserRepo();
                        userRepo.Connect(m_oDba);
                        mgrTable = userRepo.SubTable("ES_v_UserMgr");
                        mgrTable.ClearFilter();
                        mgrTable.SetFilter("mgrId", userId, "=");
                        // When the lookup succeeds, the subordinate ids are written as a list, or
                        // 'in (0)' when there are none; when the lookup fails, the rule falls back
                        // to an EXISTS on ES_v_UserMgr.
                        if (mgrTable.GetList(true, "", "", false, 0, false))
                        {
                            if (mgrTable.RecordNum > 0)
                            {
                                userIds = mgrTable.LinkFldValue("UserId", "", ",");
                                cond = "fillUser in (" + userIds + ")";
                            }
                            else
                            {
                                cond = "fillUser in (0)";
                            }
                        }
                        else
                        {
                            cond = string.Format(" exists (select 1 from ES_v_UserMgr where mgrId = {0} and userId = fillUser)", userId);
                        }
                        Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                        Pubfunc.f_appItemToList(selfSql + " and " + cond, ref rowSql, " union all ");
                        unionCount++;
                    }
                    break;
                case CESEnum_TmpReadScope.sameRole:
                    cond = string.Format(" exists (select 1 from ES_UserRole ur, ES_UserRole ur1 where ur1.UserId = fillUser and ur.RoleId = ur1.RoleId and ur.UserId = {0}) ", userId);
                    Pubfunc.f_appItemToList(cond, ref whereDataPart, " or ");
                    rowSql = rowSql + " and " + cond;
                    break;
            }
            // The rule's branch, possibly already holding extra branches, is added to the overall
            // UNION ALL.
            Pubfunc.f_appItemToList(rowSql, ref unionSql, " union all ");
            unionCount++;
        }
        // With several branches a record can appear more than once, so rows are grouped by RcId
        // and each flag takes its maximum. Example: one branch gives u 0 and another u 1 for the
        // same record, and the result has u 1. A single branch gets distinct inserted after its
        // first six characters: 'select ES_RepCase.rcId' becomes 'select distinct
        // ES_RepCase.rcId'.
        if (unionCount > 1)
        {
            unionSql = "select a.RcId,max(a.u) as u,max(a.d) as d,max(a.e) as e,max(a.p) as p,max(a.lock) as lock, max(a.unlock) as unlock,max(a.wfProc) as wfProc from (" + unionSql + ") a group by a.RcId";
        }
        else
        {
            unionSql = unionSql.Insert(6, " distinct ");
        }
        return unionSql;
    }

    /// <summary>
    /// Adds one UNION ALL branch per byFlds item to unionSql and counts it in unionCount. Each
    /// branch is baseSql plus an EXISTS condition tied to ES_RepCase.RcId, and whereDataPart is
    /// replaced by the OR of those conditions.
    /// </summary>
    private void _GetWhereByDataFlds(string baseSql, string byFlds, int userId, cRuleAgent ruleAgent, string expSpec, ref string unionSql, ref int unionCount, ref string whereDataPart)
    {
        string rowSql = baseSql;
        ESRtField rtFld = null;
        string ruleSql = "";
        cESParams ruleParams = new cESParams();
        string[] items = byFlds.Split(',');
        int sepPos = 0;
        int fldId = 0;
        int byType = 0;
        string cond = "";
        string conds = "";
        for (int w = 0; w < items.Length; w++)
        {
            rowSql = baseSql;
            // Items read fldId:byType. Example: '15:0,16:4' is field 15 compared with the user
            // name, and the rule expression (the field id is not used for type 4). An item without
            // a colon or with a non-numeric part makes Substring or int.Parse throw.
            sepPos = items[w].IndexOf(':');
            fldId = int.Parse(items[w].Substring(0, sepPos));
            byType = int.Parse(items[w].Substring(sepPos + 1));
            // Every type except 4 needs the field in ptRt; a missing field goes to ThrowError.
            if (byType != 4)
            {
                rtFld = ptRt.FindFld(fldId);
                if (rtFld == null)
                {
                    ThrowError(36200);
                }
            }
            switch (byType)
            {
                // Types 0 to 3 test the field's value in its table against the user's name (0),
                // department full name (1), organisation full name (2), or the name of a user this
                // user manages (3).
                case 0:
                    rowSql += " and exists (select 1 from {0} dt,ES_v_User u where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.UserName and u.UserId={2})";
                    rowSql = string.Format(rowSql, rtFld.DtName, rtFld.RealName, userId);
                    cond = string.Format("exists (select 1 from {0} dt,ES_v_User u where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.UserName and u.UserId={2})", rtFld.DtName, rtFld.RealName, userId);
                    Pubfunc.f_appItemToList(cond, ref conds, " or ");
                    break;
                case 1:
                    rowSql += " and exists (select 1 from {0} dt,ES_v_User u where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.DeptFullName and u.UserId={2})";
                    rowSql = string.Format(rowSql, rtFld.DtName, rtFld.RealName, userId);
                    cond = string.Format("exists (select 1 from {0} dt,ES_v_User u where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.DeptFullName and u.UserId={2})", rtFld.DtName, rtFld.RealName, userId);
                    Pubfunc.f_appItemToList(cond, ref conds, " or ");
                    break;
                case 2:
                    rowSql += " and exists (select 1 from {0} dt,ES_v_User u,ES_v_DeptOrg_1 d where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=d.OrgFullName and d.DeptId=u.DeptId and u.UserId={2})";
                    rowSql = string.Format(rowSql, rtFld.DtName, rtFld.RealName, userId);
                    cond = string.Format("exists (select 1 from {0} dt,ES_v_User u,ES_v_DeptOrg_1 d where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=d.OrgFullName and d.DeptId=u.DeptId and u.UserId={2})", rtFld.DtName, rtFld.RealName, userId);
                    Pubfunc.f_appItemToList(cond, ref conds, " or ");
                    break;
                case 3:
                    rowSql += " and exists (select 1 from {0} dt,ES_v_User u,ES_v_UserMgr m where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.UserName and u.UserId=m.UserId and m.MgrId={2})";
                    rowSql = string.Format(rowSql, rtFld.DtName, rtFld.RealName, userId);
                    cond = string.Format("exists (select 1 from {0} dt,ES_v_User u,ES_v_UserMgr m where dt.ExcelServerRcId=ES_RepCase.RcId and dt.{1}=u.UserName and u.UserId=m.UserId and m.MgrId={2})", rtFld.DtName, rtFld.RealName, userId);
                    Pubfunc.f_appItemToList(cond, ref conds, " or ");
                    break;
                // Type 4 turns the rule expression into a query through the rule agent and keeps
                // records whose ExcelServerRcId appears in it; an empty expSpec adds no branch and
                // no count.
                case 4:
                    if (expSpec == "")
                    {
                        continue;
                    }
                    ruleSql = "";
                    ruleParams.Clear();
                    ruleAgent.PrepareSql(expSpec, ref ruleSql, ref ruleParams, false, false, true, null, Enum_RuleType.eRuleQry);
                    rowSql += " and exists (select 1 from ({0}) a where a.ExcelServerRcId=ES_RepCase.RcId)";
                    rowSql = string.Format(rowSql, ruleSql);
                    rowSql = SqlHelper.MakeSql(rowSql, ruleParams, m_oConnState.dbmsType, "", false, false);
                    cond = string.Format("exists (select 1 from ({0}) a where a.ExcelServerRcId=ES_RepCase.RcId)", ruleSql);
                    cond = SqlHelper.MakeSql(cond, ruleParams, m_oConnState.dbmsType, "", false, false);
                    Pubfunc.f_appItemToList(cond, ref conds, " or ");
                    break;
            }
            // The count rises once per branch so GetWhereForAllrcIdByUser_ can decide between
            // grouping and distinct.
            Pubfunc.f_appItemToList(rowSql, ref unionSql, " union all ");
            unionCount = unionCount + 1;
        }
        // Only the last rule's data conditions survive here, because the caller passes its cond
        // variable and appends it to the full whereDataPart right after.
        whereDataPart = conds;
    }

    /// <summary>
    /// Builds the SELECT that lists the distinct group values of rt's group fields for the group
    /// tree. withFlow -1 reads all records, 0 applies the user's access rules, 1 reads the user's
    /// pending work items and 2 the completed ones; any other value returns an empty string. Hidden
    /// group fields are skipped, and an empty string is returned when no field remains.
    /// </summary>
    private string _GetGrpTreeSql(ESRtTable rt, int userId, string hiddenCols, int withFlow, int tId, string filter = "", ESRtTables rtts = null)
    {
        string selFlds = "";
        string ordFlds = "";
        // Each group field is selected as F<id> from the record table alias tt; without sort
        // settings it is ordered by that column.
        foreach (ESRtField grpFld in rt.GrpFields)
        {
            if (Pubfunc.f_itemExists(grpFld.Id.ToString(), hiddenCols))
            {
                continue;
            }
            Pubfunc.f_appItemToList(string.Format("tt.{0} as F{1}", grpFld.RealName, grpFld.Id), ref selFlds);
            if (string.IsNullOrEmpty(grpFld.GrpSortFlds))
            {
                Pubfunc.f_appItemToList(string.Format("F{0}", grpFld.Id), ref ordFlds);
            }
            else
            {
                xd.LoadXml(grpFld.GrpSortFlds);
                // GrpSortFlds XML lists sort nodes with fld in table.field form and desc '1' for
                // descending. Each matching field is selected as F<id> and used in the order.
                // Example: fld 'T.Amount' with desc '1' adds 'tt.<real name> as F<id>' and 'F<id>
                // desc'.
                foreach (XmlElement sortNode in xd.DocumentElement.SelectNodes("//sort"))
                {
                    string sortFld = sortNode.GetAttribute("fld");
                    string sortFldName = sortFld.Split('.')[1];
                    ESRtField sortRtFld = rt.Fields.FindByNameOrAlias(sortFldName);
                    if (sortRtFld != null)
                    {
                        Pubfunc.f_appItemToList(string.Format("F{0}{1}", sortRtFld.Id, sortNode.GetAttribute("desc") == "1" ? " desc" : ""), ref ordFlds);
                        Pubfunc.f_appItemToList(string.Format("tt.{0} as F{1}", sortRtFld.RealName, sortRtFld.Id), ref selFlds);
                    }
                }
            }
        }
        if (string.IsNullOrEmpty(selFlds))
        {
            return "";
        }
        string sqlFrom = string.Format("{0} tt,ES_RepCase _rc", rt.RefName);
        // The template id is written into the text as a literal.
        string sqlWhere = string.Format("tt.ExcelServerRcId=_rc.RcId and _rc.RtId='{0}'", rt.RtId);
        string sql = "";
        switch (withFlow)
        {
            case -1:
                sql = string.Format("select distinct {0} from {1} where {2}", selFlds, sqlFrom, sqlWhere);
                if (!string.IsNullOrEmpty(ordFlds))
                {
                    sql = sql + " order by " + ordFlds;
                }
                break;
            // Access is applied as in GetData: a single condition is inlined with ES_RepCase
            // rewritten to _rc, otherwise the access query becomes derived table #t_subQryRcId.
            case 0:
                {
                    CESType_UserOption userOpt = null;
                    initTmpTables(rtts, rt.RtId, userId, userOpt);
                    string aclSql = "";
                    string whereDataPart = "";
                    aclSql = GetWhereForAllrcIdByUser_(pt_, rt.Name, userId, ref whereDataPart, false);
                    if (!string.IsNullOrEmpty(whereDataPart) && !whereDataPart.Contains(" or "))
                    {
                        whereDataPart = whereDataPart.Replace("=ES_RepCase.", "=_rc.");
                        sqlWhere = sqlWhere + " and (" + whereDataPart + ")";
                    }
                    else
                    {
                        sqlFrom += string.Format(",({0}) as {1}", aclSql, SqlHelper.AddSquareBrackets("#t_subQryRcId", DBMSType2));
                        Pubfunc.f_appItemToList(string.Format("_rc.RcId={0}.RcId", SqlHelper.AddSquareBrackets("#t_subQryRcId", DBMSType2)), ref sqlWhere, " and ");
                    }
                    sql = string.Format("select distinct {0} from {1} where {2}", selFlds, sqlFrom, sqlWhere);
                    if (!string.IsNullOrEmpty(ordFlds))
                    {
                        sql = sql + " order by " + ordFlds;
                    }
                }
                break;
            case 1:
                {
                    string fromWi = string.Format("{0} as tt, ES_WorkItem wi, ES_RepCase _rc", SqlHelper.AddSquareBrackets(rt.Name + "_wi", dba.DBMSType));
                    string whereWi = sqlWhere + " and wi.rcId=_rc.rcId and wi.tId={0} and ((wi.state={1} and wi.state1={2} and wi.comBy={3}) or (wi.state={1} and wi.state1={4} and wi.isFirst=1 and exists (select 1 from ES_Witodo a where a.wiId=wi.wiId and a.userId={3}))) and tt.ExcelServerWiId=wi.wiId";
                    whereWi = string.Format(whereWi, tId, 0, 1, userId, 0);
                    string fromTodo = string.Format("{0} as tt, ES_WorkItem wi, ES_RepCase _rc", rt.RefName);
                    string whereTodo = sqlWhere + " and wi.rcId=_rc.rcId and wi.tId={0} and wi.state={1} and wi.state1<>{2} and tt.ExcelServerRcId=wi.rcId and exists (select 1 from ES_Witodo a where a.wiId=wi.wiId and a.userId={3})";
                    whereTodo = string.Format(whereTodo, tId, 0, 1, userId);
                    sql = string.Format("select {0} from {1} where {2} union all select {0} from {3} where {4}", selFlds, fromWi, whereWi, fromTodo, whereTodo);
                    if (!string.IsNullOrEmpty(ordFlds))
                    {
                        sql = sql + " order by " + ordFlds;
                    }
                }
                break;
            // Completed items read the _wi rows of items with state 2 completed by the user.
            case 2:
                sqlFrom = string.Format("{0} as tt, ES_WorkItem wi, ES_RepCase _rc", SqlHelper.AddSquareBrackets(rt.Name + "_wi", dba.DBMSType));
                sqlWhere += " and wi.rcId=_rc.rcId and wi.tId={0} and wi.state={1} and tt.ExcelServerWiId=wi.wiId and wi.comBy={2}";
                sqlWhere = string.Format(sqlWhere, tId, 2, userId);
                if (!string.IsNullOrEmpty(filter))
                {
                    // filter is 'from,to' for comDate; either part may be empty, and quotes are
                    // doubled. Example: ',X' sets only the upper bound.
                    string[] dateRange = filter.Split(',');
                    if (dateRange.Length > 0 && dateRange[0] != "")
                    {
                        sqlWhere += string.Format(" and wi.comDate>='{0}'", dateRange[0].Replace("'", "''"));
                    }
                    if (dateRange.Length > 1 && dateRange[1] != "")
                    {
                        sqlWhere += string.Format(" and wi.comDate<='{0}'", dateRange[1].Replace("'", "''"));
                    }
                }
                sql = string.Format("select distinct {0} from {1} where {2}", selFlds, sqlFrom, sqlWhere);
                if (!string.IsNullOrEmpty(ordFlds))
                {
                    sql = sql + " order by " + ordFlds;
                }
                break;
        }
        return sql;
    }

    /// <summary>
    /// Returns the group tree rows of table t, or null when t has no grouping, no SQL could be
    /// built, or an error occurred (recorded through SetErr). hiddenCols here is t.HiddenFlds, a
    /// list of field ids, which _GetGrpTreeSql compares with group field ids.
    /// </summary>
    public IESRecordset GetGrpTree(ESRtTable t, int userId, int withFlow = 0, int tId = 0, string filter = "", ESRtTables rtts = null)
    {
        try
        {
            if (!t.HasGrp)
            {
                return null;
            }
            string hiddenCols = t.HiddenFlds;
            string SqlQry = _GetGrpTreeSql(t, userId, hiddenCols, withFlow, tId, filter, rtts);
            if (string.IsNullOrEmpty(SqlQry))
            {
                return null;
            }
            cESParams _params = new cESParams();
            IESRecordset rs = m_oDba.CommitQuery(SqlQry, _params);
            return rs;
        }
        catch (Exception ee)
        {
            SetErr("Error in cGetData.GetGrpTree: " + ee.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    #region clientSQL

    /// <summary>
    /// 获取报告数据
    /// </summary>
    /// <param name="rcId"></param>
    /// <returns></returns>
    public IESRecordset GetRcData(string rcId)
    {
        // Returns every ES_RepCase column of one record; rcId is passed as a text parameter.
        string Sql_rcData = "select * from ES_RepCase where rcId=?";
        cESParams params1 = new cESParams();
        params1.SetText(0, "rcId", rcId, false, false, null);
        IESRecordset rc_rs = m_oDba.ExecQuery(Sql_rcData, params1);
        return rc_rs;
    }

    /// <summary>
    /// 获取工作项数据
    /// </summary>
    /// <param name="rcId"></param>
    /// <returns></returns>
    public IESRecordset GetWorkItemData(string rcId)
    {
        // Returns every ES_WorkItem row of one record, with rcId passed as a text parameter.
        string Sql_rcData = "select * from ES_WorkItem where rcId=?";
        cESParams params1 = new cESParams();
        params1.SetText(0, "rcId", rcId, false, false, null);
        IESRecordset ds = m_oDba.ExecQuery(Sql_rcData, params1);
        return ds;
    }
    #endregion
    #endregion
}
