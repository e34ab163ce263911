/*
 * Maps a reply rule and its named fill expressions to and from the ES_WxReplyRule table and its
 * ES_WxReplyRuleFill sub-table through a BOSet. cells_2_item_ and item_2_cells_ copy one row
 * between a WxMpReply and the main table, keeping the loaded Id, WxMpId, Name and RuleKey as
 * backup values that are written alongside the current ones. Save stamps audit fields, rebuilds
 * the Spec query text from the fills with MakeSpec_, checks the alternate keys and then adds or
 * updates inside a transaction. Execute runs Spec through a rule agent and fills each result row
 * into the ReplyContent placeholders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Runtime;
using System.DirectoryServices;

using CLDBCommon;
using ClESRule;

/// <summary>
/// Holds one reply rule; the repository fills it from a table row and writes it back.
/// </summary>
public class WxMpReply
{
    private int id_;
    public int Id
    {
        get { return id_; }
        set { id_ = value; }
    }

    /// <summary>
    /// Set by cells_2_item_ to the Id as loaded; item_2_cells_ passes it next to Id when writing.
    /// The other _bk members do the same for WxMpId, Name and RuleKey.
    /// </summary>
    private int id_bk_;
    internal int id_bk
    {
        get { return id_bk_; }
        set { id_bk_ = value; }
    }

    private int wxMpId_;
    public int WxMpId
    {
        get { return wxMpId_; }
        set { wxMpId_ = value; }
    }

    private int wxMpId_bk_;
    internal int wxMpId_bk
    {
        get { return wxMpId_bk_; }
        set { wxMpId_bk_ = value; }
    }

    private string name_;
    public string Name
    {
        get { return name_; }
        set { name_ = value; }
    }

    private string name_bk_;
    internal string name_bk
    {
        get { return name_bk_; }
        set { name_bk_ = value; }
    }

    private int replyType_;
    public int ReplyType
    {
        get { return replyType_; }
        set { replyType_ = value; }
    }

    private string useDesc_;
    public string UseDesc
    {
        get { return useDesc_; }
        set { useDesc_ = value; }
    }

    private bool needInputKey_;
    public bool NeedInputKey
    {
        get { return needInputKey_; }
        set { needInputKey_ = value; }
    }

    private string ruleKey_;
    public string RuleKey
    {
        get { return ruleKey_; }
        set { ruleKey_ = value; }
    }

    private string ruleKey_bk_;
    internal string ruleKey_bk
    {
        get { return ruleKey_bk_; }
        set { ruleKey_bk_ = value; }
    }

    /// <summary>
    /// Space-separated parameter names, paired by position with the words of the user input in
    /// MakeInputVals.
    /// </summary>
    private string inputParams_;
    public string InputParams
    {
        get { return inputParams_; }
        set { inputParams_ = value; }
    }

    /// <summary>
    /// Passed as the data source of the generated query in MakeSpec_, together with Filter as its
    /// condition.
    /// </summary>
    private string dts_;
    public string Dts
    {
        get { return dts_; }
        set { dts_ = value; }
    }

    private string filter_;
    public string Filter
    {
        get { return filter_; }
        set { filter_ = value; }
    }

    private int creUId_;
    public int CreUId
    {
        get { return creUId_; }
        set { creUId_ = value; }
    }

    private string creUName_;
    public string CreUName
    {
        get { return creUName_; }
        set { creUName_ = value; }
    }

    private DateTime creTime_;
    public DateTime CreTime
    {
        get { return creTime_; }
        set { creTime_ = value; }
    }

    private int updUId_;
    public int UpdUId
    {
        get { return updUId_; }
        set { updUId_ = value; }
    }

    private string updUName_;
    public string UpdUName
    {
        get { return updUName_; }
        set { updUName_ = value; }
    }

    private DateTime updTime_;
    public DateTime UpdTime
    {
        get { return updTime_; }
        set { updTime_ = value; }
    }

    private bool otherCanUpd_;
    public bool OtherCanUpd
    {
        get { return otherCanUpd_; }
        set { otherCanUpd_ = value; }
    }

    private bool useIsNull_;
    public bool UseIsNull
    {
        get { return useIsNull_; }
        set { useIsNull_ = value; }
    }

    /// <summary>
    /// Template text; Execute replaces each {Name} of a fill with that field of a result row,
    /// giving one line per row.
    /// </summary>
    private string replyContent_;
    public string ReplyContent
    {
        get { return replyContent_; }
        set { replyContent_ = value; }
    }

    private bool usePersonalRegInfo_;
    public bool UsePersonalRegInfo
    {
        get { return usePersonalRegInfo_; }
        set { usePersonalRegInfo_ = value; }
    }

    /// <summary>
    /// Query text built by MakeSpec_ from the fills; when it is empty Execute returns ReplyContent
    /// unchanged.
    /// </summary>
    private string spec_;
    public string Spec
    {
        get { return spec_; }
        set { spec_ = value; }
    }

    /// <summary>
    /// Row limit for the generated query; MakeSpec_ uses 5 when this is zero or negative.
    /// </summary>
    private int topN_;
    public int TopN
    {
        get { return topN_; }
        set { topN_ = value; }
    }

    private List<WxMpReplyFill> fills_;
    public List<WxMpReplyFill> Fills
    {
        get { return fills_; }
        set { fills_ = value; }
    }

    /// <summary>
    /// Three flags default to true and Fills starts empty rather than null, since MakeSpec_ and
    /// Execute iterate it directly.
    /// </summary>
    public WxMpReply()
    {
        OtherCanUpd = true;
        UseIsNull = true;
        NeedInputKey = true;
        Fills = new List<WxMpReplyFill>();
    }

    /// <summary>
    /// Pairs each InputParams name with the word at the same position in val as name:value, joined
    /// by commas; missing words become empty and extra words are dropped. Example: InputParams
    /// "code qty" with val "A1" gives "code:A1,qty:". Empty InputParams gives an empty string, and
    /// a null val is treated as empty.
    /// </summary>
    public string MakeInputVals(string val)
    {
        if (string.IsNullOrEmpty(InputParams))
            return string.Empty;
        if (val == null)
            val = "";
        // Removing empty entries makes runs of spaces count as a single separator.
        var vals = val.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
        return string.Join(",", InputParams.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select((it, ix) => string.Format("{0}:{1}", it, (vals.Length > ix ? vals[ix] : ""))));
    }

}

/// <summary>
/// One named expression: Expr becomes a column of the generated query and Execute reads the result
/// field by Name to replace the {Name} placeholder.
/// </summary>
public class WxMpReplyFill
{
    private string name_;
    public string Name
    {
        get { return name_; }
        set { name_ = value; }
    }

    private string expr_;
    public string Expr
    {
        get { return expr_; }
        set { expr_ = value; }
    }
};


/// <summary>
/// Each lookup clears earlier values and filters first, so state left in the tables by a previous
/// call does not carry into the next.
/// </summary>
public class WxMpReplyRepository : BOSet
{
    public WxMpReplyRepository()
        : base()
    {
        Init_();
    }

    /// <summary>
    /// Connects right after Init_ has declared the schema.
    /// </summary>
    public WxMpReplyRepository(CESTypeConnState st)
        : this()
    {
        Connect(st);
    }

    public void Connect(CESTypeConnState st)
    {
        Connect(st, "", "");
    }


    /// <summary>
    /// Id fields draw new values from system-id sequences, WxMpId with Name and WxMpId with RuleKey
    /// are alternate keys used by the uniqueness checks, and the fill sub-table links RuleId to Id
    /// with a cascade delete action.
    /// </summary>
    protected override void Init_()
    {
        this.MainTable.SetTableName("ES_WxReplyRule", "", "", "", "");
        this.MainTable.AddField("Id", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, true, CESEnum_SysId.SysIdWxReplyRule);
        this.MainTable.AddField("WxMpId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("Name", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 50);
        this.MainTable.AddField("ReplyType", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("UseDesc", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 200);
        // Flags are stored as integers 1 or 0; cells_2_item_ reads only 1 as true.
        this.MainTable.AddField("NeedInputKey", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("RuleKey", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 20);
        this.MainTable.AddField("InputParams", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 100);
        this.MainTable.AddField("Dts", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 50);
        this.MainTable.AddField("Filter", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 500);
        this.MainTable.AddField("CreUId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("CreUName", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 50);
        this.MainTable.AddField("CreTime", CLDBCommon.ESDataTypes.esdtDate, "", "", 0);
        this.MainTable.AddField("UpdUId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("UpdUName", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 50);
        this.MainTable.AddField("UpdTime", CLDBCommon.ESDataTypes.esdtDate, "", "", 0);
        this.MainTable.AddField("OtherCanUpd", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("UseIsNull", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("ReplyContent", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 1000);
        this.MainTable.AddField("UsePersonalRegInfo", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.MainTable.AddField("Spec", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 0);
        this.MainTable.AddField("TopN", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);

        this.MainTable.AddAk("WxMpId,Name");
        this.MainTable.AddAk("WxMpId,RuleKey");

        this.AddSubTable("ES_WxReplyRuleFill", "", "", "", true);
        this.AddFldInSub("ES_WxReplyRuleFill", "Id", CLDBCommon.ESDataTypes.esdtInt, "", "", 0, true, CESEnum_SysId.SysIdWxReplyRuleFill);
        this.AddFldInSub("ES_WxReplyRuleFill", "RuleId", CLDBCommon.ESDataTypes.esdtInt, "", "", 0);
        this.AddFldInSub("ES_WxReplyRuleFill", "Name", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 50);
        this.AddFldInSub("ES_WxReplyRuleFill", "Expr", CLDBCommon.ESDataTypes.esdtVarChar, "", "", 4000);
        this.AddFldInSub("ES_WxReplyRuleFill", "UpdTime", CLDBCommon.ESDataTypes.esdtDate, "", "", 0);

        this.AddFk("ES_WxReplyRuleFill", "Id", "RuleId", Enum_DelAction.cascade, Enum_DelAction.none);
    }

    /// <summary>
    /// Builds an object from row nRow of the main table, records the loaded key values in the _bk
    /// members, then gathers the fills belonging to that Id.
    /// </summary>
    private WxMpReply cells_2_item_(int nRow = 0)
    {
        WxMpReply it = new WxMpReply();
        it.Id = MainTable.GetFldValue<int>("Id", nRow);
        it.WxMpId = MainTable.GetFldValue<int>("WxMpId", nRow);
        it.Name = MainTable.GetFldValue<string>("Name", nRow);
        it.ReplyType = MainTable.GetFldValue<int>("ReplyType", nRow);
        it.UseDesc = MainTable.GetFldValue<string>("UseDesc", nRow);
        it.NeedInputKey = MainTable.GetFldValue<int>("NeedInputKey", nRow) == 1;
        it.RuleKey = MainTable.GetFldValue<string>("RuleKey", nRow);
        it.InputParams = MainTable.GetFldValue<string>("InputParams", nRow);
        it.Dts = MainTable.GetFldValue<string>("Dts", nRow);
        it.Filter = MainTable.GetFldValue<string>("Filter", nRow);
        it.CreUId = MainTable.GetFldValue<int>("CreUId", nRow);
        it.CreUName = MainTable.GetFldValue<string>("CreUName", nRow);
        it.CreTime = MainTable.GetFldValue<DateTime>("CreTime", nRow);
        it.UpdUId = MainTable.GetFldValue<int>("UpdUId", nRow);
        it.UpdUName = MainTable.GetFldValue<string>("UpdUName", nRow);
        it.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", nRow);
        it.OtherCanUpd = MainTable.GetFldValue<int>("OtherCanUpd", nRow) == 1;
        it.UseIsNull = MainTable.GetFldValue<int>("UseIsNull", nRow) == 1;
        it.ReplyContent = MainTable.GetFldValue<string>("ReplyContent", nRow);
        it.UsePersonalRegInfo = MainTable.GetFldValue<int>("UsePersonalRegInfo", nRow) == 1;
        it.Spec = MainTable.GetFldValue<string>("Spec", nRow);
        it.TopN = MainTable.GetFldValue<int>("TopN", nRow);

        // Snapshot of the keys as loaded, written next to the current values by item_2_cells_.
        it.id_bk = it.Id;
        it.name_bk = it.Name;
        it.ruleKey_bk = it.RuleKey;
        it.wxMpId_bk = it.WxMpId;
        cells_2_subs_(it);

        return it;
    }

    /// <summary>
    /// Scans every loaded sub-table row and keeps only those whose RuleId equals the item's Id, so
    /// a sub-table loaded for several rules still gives each rule just its own fills.
    /// </summary>
    private void cells_2_subs_(WxMpReply it)
    {
        it.Fills = new List<WxMpReplyFill>();
        BOTable tb = null;
        tb = SubTable("ES_WxReplyRuleFill");
        for (int ii = 0; ii < tb.RecordNum; ii++)
        {
            if (tb.GetFldValue<int>("RuleId", ii) != it.Id)
                continue;
            it.Fills.Add(new WxMpReplyFill
            {
                Name = tb.GetFldValue<string>("Name", ii),
                Expr = tb.GetFldValue<string>("Expr", ii),
            });
        }
    }

    /// <summary>
    /// Writes fill ii into sub-table row ii and sets RuleId to the item's Id; item_2_cells_ assigns
    /// Id before calling this, so a new rule's fills carry its new Id.
    /// </summary>
    private void item_2_subs_(WxMpReply it)
    {
        BOTable tb = null;
        tb = SubTable("ES_WxReplyRuleFill");
        for (int ii = 0; ii < it.Fills.Count; ii++)
        {
            tb.SetFldValue("Name", it.Fills[ii].Name, ii);
            tb.SetFldValue("Expr", it.Fills[ii].Expr, ii);
            tb.SetFldValue("RuleId", it.Id, ii);
        }
    }

    /// <summary>
    /// Writes the object into row nRow. A zero Id is first replaced with a new system id from the
    /// rule sequence, which also changes the object passed in.
    /// </summary>
    private void item_2_cells_(WxMpReply it, int nRow = 0)
    {
        if (it.Id == 0)
            it.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdWxReplyRule, 1);
        // Key columns receive the backup value together with the current one; on a never-loaded
        // object the backups are still default values.
        MainTable.SetFldValue("Id", it.Id, it.id_bk, nRow);
        MainTable.SetFldValue("WxMpId", it.WxMpId, it.wxMpId_bk, nRow);
        MainTable.SetFldValue("Name", it.Name, it.name_bk, nRow);
        MainTable.SetFldValue("ReplyType", it.ReplyType, nRow);
        MainTable.SetFldValue("UseDesc", it.UseDesc, nRow);
        MainTable.SetFldValue("NeedInputKey", it.NeedInputKey ? 1 : 0, nRow);
        MainTable.SetFldValue("RuleKey", it.RuleKey, it.ruleKey_bk, nRow);
        MainTable.SetFldValue("InputParams", it.InputParams, nRow);
        MainTable.SetFldValue("Dts", it.Dts, nRow);
        MainTable.SetFldValue("Filter", it.Filter, nRow);
        MainTable.SetFldValue("CreUId", it.CreUId, nRow);
        MainTable.SetFldValue("CreUName", it.CreUName, nRow);
        MainTable.SetFldValue("CreTime", it.CreTime, nRow);
        MainTable.SetFldValue("UpdUId", it.UpdUId, nRow);
        MainTable.SetFldValue("UpdUName", it.UpdUName, nRow);
        MainTable.SetFldValue("OtherCanUpd", it.OtherCanUpd ? 1 : 0, nRow);
        MainTable.SetFldValue("UseIsNull", it.UseIsNull ? 1 : 0, nRow);
        MainTable.SetFldValue("ReplyContent", it.ReplyContent, nRow);
        MainTable.SetFldValue("UsePersonalRegInfo", it.UsePersonalRegInfo ? 1 : 0, nRow);
        MainTable.SetFldValue("Spec", it.Spec, nRow);
        MainTable.SetFldValue("TopN", it.TopN, nRow);

        // Sub rows are written only when fills exist; an empty or null list leaves the sub-table
        // as it is.
        if (it.Fills != null && it.Fills.Count > 0)
            item_2_subs_(it);
    }

    /// <summary>
    /// Returns every rule with the given WxMpId, or an empty list when the query fails.
    /// </summary>
    public List<WxMpReply> GetAll(int mpId)
    {
        List<WxMpReply> rows = new List<WxMpReply>();
        ClearValuesAndFilter();
        MainTable.SetFilter("WxMpId", mpId, "=", null);
        if (!GetList(true, false, "", false, "", "", false, false))
            return rows;
        for (int ii = 0; ii < this.MainTable.RecordNum; ii++)
            rows.Add(cells_2_item_(ii));
        return rows;
    }

    /// <summary>
    /// Returns null when no row matches or the lookup fails.
    /// </summary>
    public WxMpReply GetOne(int id)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("Id", id, "=", null);
        if (!GetOne(false, "", "", true, false))
            return null;
        return cells_2_item_();
    }

    /// <summary>
    /// Looks up by WxMpId and RuleKey, the pair covered by the second alternate key.
    /// </summary>
    public WxMpReply GetOne(int mpId, string key)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("WxMpId", mpId, "=", null);
        MainTable.SetFilter("RuleKey", key, "=", null);
        if (!GetOne(false, "", "", true, false))
            return null;
        return cells_2_item_();
    }

    /// <summary>
    /// EndTrans runs in finally on every exit, including the early false return and exceptions,
    /// with the flag that BeginTrans and CommitTrans update. Fill rows are tied to the rule by the
    /// cascade key declared in Init_.
    /// </summary>
    public bool Delete(int id)
    {
        bool boolTrans = false;
        try
        {
            this.BeginTrans(ref boolTrans);
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", id, "=", null);

            if (!this.Delete(true, true, true))
                return false;
            return this.CommitTrans(ref boolTrans);
        }
        catch (Exception ex)
        {
            // Exceptions are turned into a repository error and a false result.
            SetErr("Error in WxMpReplyRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(boolTrans);
        }
    }

    /// <summary>
    /// Puts WxMpId, Name and RuleKey into row 0 of a cleared table and asks the main table whether
    /// both alternate keys are free; on a conflict msg receives the table's error description.
    /// </summary>
    public bool CheckUnique(WxMpReply x, ref string msg)
    {
        ClearValues();
        MainTable.SetFldValue("WxMpId", x.WxMpId, 0);
        MainTable.SetFldValue("Name", x.Name, 0);
        MainTable.SetFldValue("RuleKey", x.RuleKey, 0);
        bool retY = MainTable.CheckUnique(0);
        if (!retY)
            msg = MainTable.ErrDescription;
        return retY;
    }

    public bool Save(WxMpReply x)
    {
        // Update stamps are set on every save; creation stamps only when Id is zero.
        x.UpdUId = st.loginInfo.userId;
        x.UpdUName = st.loginInfo.userName;
        x.UpdTime = DateTime.Now;

        // Spec is rebuilt before any write, so a query-building error stops the save before the
        // tables are touched.
        if (!MakeSpec_(x))
            return false;

        if (x.Id == 0)
        {
            x.CreUId = st.loginInfo.userId;
            x.CreUName = st.loginInfo.userName;
            x.CreTime = DateTime.Now;
        }
        // Captured before item_2_cells_, which assigns an Id to new objects and would make the
        // zero test false afterwards.
        bool newer = x.Id == 0;

        // cells
        ClearValuesAndFilter();
        item_2_cells_(x);
        // Uniqueness is checked on the filled row before a transaction is opened.
        if (!MainTable.CheckUnique())
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }

        bool boolTrans = false;
        try
        {
            this.BeginTrans(ref boolTrans);
            if (newer)
            {
                if (!Add(true, "", true))
                    return false;
            }
            else
            {
                // Fill rows are filtered to this rule and deleted before Update writes the rows
                // set by item_2_subs_, replacing the old list.
                BOTable tb = SubTable("ES_WxReplyRuleFill");
                tb.SetFilter("RuleId", x.Id, "=", null);
                tb.Delete(true, 0, -1);
                if (!Update(true, "", false, ""))
                    return false;
            }
            return this.CommitTrans(ref boolTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in WxMpReplyRepository.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(boolTrans);
        }
    }

    /// <summary>
    /// Builds query text from the rule's Dts, Filter, TopN and fills through cRuleQry and stores it
    /// in Spec. With no fills it returns true and leaves Spec as it was. Fills with an empty Expr
    /// are skipped, and the rest get a running index from 1, so skipped fills leave no gaps.
    /// </summary>
    public bool MakeSpec_(WxMpReply it)
    {
        string sRet = "";
        try
        {
            if (it.Fills.Count == 0)
                return true;

            cRuleQry qry = new cRuleQry();
            // The rule's Name is used both as the query id and as its name.
            qry.RuleId = it.Name;
            qry.RuleName = it.Name;
            qry.RuleType = Enum_RuleType.eRuleQrySimple;
            qry.FilterCond = it.Filter;
            qry.Dts = it.Dts;
            qry.IsDistinct = false;
            qry.TopN = it.TopN > 0 ? it.TopN : 5;

            // FillManner
            ESRuleQry_FillSet fill = qry.FillManner;
            fill.Clear();
            int idx = 0;
            foreach (var y in it.Fills)
            {
                if (string.IsNullOrEmpty(y.Expr))
                    continue;
                idx++;
                fill.Add(idx, y.Name, y.Expr, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, (short)idx, false, CESEnum_BaseType.esBaseTypeString, 0);
            }

            sRet = qry.GetSpec_(st);
            // Errors reported by the query object become this repository's error and stop the
            // save.
            if (qry.ErrNumber != 0)
            {
                SetErr(qry.ErrNumber, qry.ErrDescription);
                return false;
            }
            it.Spec = sRet;
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in WxMpReplyRepository.MakeSpec_: " + ex.Message, CESEnum_ErrType.Customed, "");
        }
        // Reached only after an exception, which has already been recorded with SetErr.
        return false;

    }

    /// <summary>
    /// Returns ReplyContent as is when Spec is empty. Otherwise each result row adds a copy of
    /// ReplyContent with every {Name} replaced by that row's field, followed by a newline. Example:
    /// ReplyContent "Price {p}" over rows with p 3 and p 4 gives "Price 3\nPrice 4\n".
    /// </summary>
    public string Execute(WxMpReply it, string input)
    {
        cRuleAgent agent = new cRuleAgent();
        agent.Connect(this.st);
        // Input words are passed as name:value pairs only when the rule declares InputParams.
        if (!string.IsNullOrEmpty(it.InputParams))
            agent.InputVar = it.MakeInputVals(input);
        StringBuilder sb = new StringBuilder();
        if (string.IsNullOrEmpty(it.Spec))
            return it.ReplyContent;
        var rs = agent.ApplySimple(it.Spec, 0, 1);
        while (!rs.eof)
        {
            string line = it.ReplyContent;
            foreach (var fill in it.Fills)
                line = line.Replace("{" + fill.Name + "}", rs.get_fields(fill.Name).ToString());
            sb.Append(line + "\n");
            rs.MoveNext();
        }
        return sb.ToString();
    }

    /// <summary>
    /// Objects are mapped through cells_2_item_ and item_2_cells_ rather than these overrides,
    /// which throw.
    /// </summary>
    protected override void GetBO_()
    {
        throw new NotSupportedException();
    }

    protected override void SetBO_()
    {
        throw new NotSupportedException();
    }
}
