/*
 * Maps rows of the ES_MbRange table to MbRange objects and back, and moves ranges to and from an
 * XML exchange form. Reads set a filter on MainTable, run the query, and turn each record into an
 * MbRange through _GetOne; _GetOne can also pull the linked detail list and the range items from
 * the two child repositories. Save, Delete, Update and Clear each call BeginTrans, so they run in
 * a transaction that the call either opens or joins. FromXml turns table and field names into ids
 * through an ESRtTables set and saves each range as a new record. RangeToXml does the reverse and
 * turns stored ids back into full names. The child repositories are created only by the
 * constructor that takes a connection state, so any member that touches them needs an instance
 * built that way.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Xml;
using System.Linq;
using Newtonsoft.Json;


public class MbRangeRepository : BOSet
{
    /// <summary>
    /// Child repository for the range items; it is set only by the state constructor and stays null
    /// after the parameterless one.
    /// </summary>
    MbRangeItemRepository _rangeItemRepo;
    /// <summary>
    /// Child repository for the detail list that a range points to through ListId; it is set only
    /// by the state constructor.
    /// </summary>
    MbListRepository _detailListRepo;
    /// <summary>
    /// Registers the table name and its 27 fields. Every string passed to GetFldValue and
    /// SetFldValue below must match one of these names. RangeId is the only field registered with a
    /// true sixth argument and with CESEnum_SysId.SysIdMbRangeId. UpdTime is registered, but
    /// neither _GetOne nor _SetBo reads or writes it.
    /// </summary>
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbRange", "", "", "", "");

        MainTable.AddField("RangeId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMbRangeId, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("PageId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("RangeShowTitle", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("RangeTitle", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("TabId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("ShowType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("ListId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("RangeOrder", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("AutoExpend", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("TitleStyle", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("UpdTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("ScenarioId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("RecLayout", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("HideLabel", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("ColNumEachNum", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("FldTitlePos", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("FstRowLabel", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("DftState", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("LeftFixColNum", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("ListTitleFldId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("FldsInList", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("FldsInGrid", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("FontSize", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("CrossMark", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("Style", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("MultiFldArrange", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
        MainTable.AddField("ContainTitle", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
    }
    /// <summary>
    /// Only registers the fields. It makes no connection and creates no child repositories.
    /// </summary>
    public MbRangeRepository()
    {
        Init_();
    }
    /// <summary>
    /// Chains to the parameterless constructor first, so the fields exist before Connect runs. Both
    /// child repositories are then built on the same connection state.
    /// </summary>
    public MbRangeRepository(CESTypeConnState state)
        : this()
    {
        Connect(state, "", "");
        _rangeItemRepo = new MbRangeItemRepository(state);
        _detailListRepo = new MbListRepository(state);
    }
    /// <summary>
    /// Because this method is declared with new, it runs only when called through a
    /// MbRangeRepository reference. A call through a BOSet reference reaches the base method alone,
    /// and the child repositories never join.
    /// </summary>
    public new void JoinTrans(BaseDBOperator dba)
    {
        base.JoinTrans(dba);
        _ConnectTablesToDba();
        // The child repositories join the same operator, so their writes become part of the
        // range's transaction.
        _rangeItemRepo.JoinTrans(dba);
        _detailListRepo.JoinTrans(dba);
    }
    /// <summary>
    /// Builds one MbRange from record recordIndex of the last query on MainTable, so a query must
    /// run before this is called. LinkType is passed only to the detail list lookup. With
    /// getInventoryItem set to false, Items is left for the caller to fill.
    /// </summary>
    private MbRange _GetOne(int recordIndex = 0, int LinkType = 0, bool getInventoryItem = true)
    {
        MbRange result = new MbRange();
        result.RangeId = MainTable.GetFldValue<int>("RangeId", recordIndex);
        result.PageId = MainTable.GetFldValue<int>("PageId", recordIndex);
        result.RangeShowTitle = MainTable.GetFldValue<int>("RangeShowTitle", recordIndex);
        result.RangeTitle = MainTable.GetFldValue<string>("RangeTitle", recordIndex);
        result.TabId = MainTable.GetFldValue<int>("TabId", recordIndex);
        result.ShowType = (Enum_RangeShowType)MainTable.GetFldValue<int>("ShowType", recordIndex);
        result.ListId = MainTable.GetFldValue<int>("ListId", recordIndex);
        result.RangeOrder = MainTable.GetFldValue<int>("RangeOrder", recordIndex);
        result.AutoExpend = MainTable.GetFldValue<int>("AutoExpend", recordIndex);
        result.TitleStyle = MainTable.GetFldValue<string>(("TitleStyle"), recordIndex);
        result.ScenarioId = MainTable.GetFldValue<int>("ScenarioId", recordIndex);
        result.RecLayout = MainTable.GetFldValue<int>("RecLayout", recordIndex);
        result.HideLabel = MainTable.GetFldValue<int>("HideLabel", recordIndex);
        result.ColNumEachNum = MainTable.GetFldValue<int>("ColNumEachNum", recordIndex);
        result.FldTitlePos = (Enum_RangeFldTitlePos)MainTable.GetFldValue<int>("FldTitlePos", recordIndex);
        result.FstRowLabel = MainTable.GetFldValue<int>("FstRowLabel", recordIndex);
        result.DftState = MainTable.GetFldValue<int>("DftState", recordIndex);
        result.LeftFixColNum = MainTable.GetFldValue<int>("LeftFixColNum", recordIndex);
        result.ListTitleFldId = MainTable.GetFldValue<int>("ListTitleFldId", recordIndex);
        result.FldsInList = MainTable.GetFldValue<string>(("FldsInList"), recordIndex);
        result.FldsInGrid = MainTable.GetFldValue<string>(("FldsInGrid"), recordIndex);
        result.FontSize = MainTable.GetFldValue<int>("FontSize", recordIndex);
        result.CrossMark = MainTable.GetFldValue<int>("CrossMark", recordIndex);
        result.Style = MainTable.GetFldValue<string>(("Style"), recordIndex);
        result.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)MainTable.GetFldValue<int>("MultiFldArrange", recordIndex);
        // Only a stored value of exactly 1 counts as true. For example, 2 reads as false. _SetBo
        // writes 1 or 0 to match.
        result.ContainTitle = MainTable.GetFldValue<int>("ContainTitle", recordIndex) == 1;
        if (result.ListId != 0)
        {
            // The detail list is loaded only when a list id is stored. A ListId of 0 means the
            // range has no list, and DetailList keeps its default.
            result.DetailList = _detailListRepo.GetOne(result.ListId, LinkType);
        }
        if (getInventoryItem)
        {
            // Runs one item query for each range. The scenario overloads of GetAll pass false and
            // split a single batched query across the ranges instead.
            result.Items = _rangeItemRepo.GetAll(result.RangeId);
        }
        return result;
    }
    /// <summary>
    /// Copies every mapped property into the current MainTable values. It writes only the table
    /// buffer; Add2DB or Update2DB must follow to reach the database. FldTitlePos and
    /// MultiFldArrange are cast to int, the same integers _GetOne casts back.
    /// </summary>
    private void _SetBo(MbRange bo)
    {
        MainTable.SetFldValue("RangeId", bo.RangeId, (object)bo.RangeId);
        MainTable.SetFldValue("PageId", bo.PageId);
        MainTable.SetFldValue("RangeShowTitle", bo.RangeShowTitle);
        MainTable.SetFldValue("RangeTitle", bo.RangeTitle);
        MainTable.SetFldValue("TabId", bo.TabId);
        MainTable.SetFldValue("ShowType", bo.ShowType);
        MainTable.SetFldValue("ListId", bo.ListId);
        MainTable.SetFldValue("RangeOrder", bo.RangeOrder);
        MainTable.SetFldValue("AutoExpend", bo.AutoExpend);
        MainTable.SetFldValue("TitleStyle", bo.TitleStyle);
        MainTable.SetFldValue("ScenarioId", bo.ScenarioId);
        MainTable.SetFldValue("RecLayout", bo.RecLayout);
        MainTable.SetFldValue("HideLabel", bo.HideLabel);
        MainTable.SetFldValue("ColNumEachNum", bo.ColNumEachNum);
        MainTable.SetFldValue("FldTitlePos", (int)bo.FldTitlePos);
        MainTable.SetFldValue("FstRowLabel", bo.FstRowLabel);
        MainTable.SetFldValue("DftState", bo.DftState);
        MainTable.SetFldValue("LeftFixColNum", bo.LeftFixColNum);
        MainTable.SetFldValue("ListTitleFldId", bo.ListTitleFldId);
        MainTable.SetFldValue("FldsInList", bo.FldsInList);
        MainTable.SetFldValue("FldsInGrid", bo.FldsInGrid);
        MainTable.SetFldValue("FontSize", bo.FontSize);
        MainTable.SetFldValue("CrossMark", bo.CrossMark);
        MainTable.SetFldValue("Style", bo.Style);
        MainTable.SetFldValue("MultiFldArrange", (int)bo.MultiFldArrange);
        MainTable.SetFldValue("ContainTitle", bo.ContainTitle ? 1 : 0);
    }

    /// <summary>
    /// A call with only one int argument binds to GetAll(int scenarioId), because C# prefers the
    /// overload that needs no default value. This overload is reached only when LinkType is passed
    /// explicitly. If the query fails, the error is recorded and an empty list comes back, so the
    /// result alone looks the same as a page with no ranges.
    /// </summary>
    public List<MbRange> GetAll(int pageId, int LinkType = 0)
    {
        List<MbRange> list = new List<MbRange>();
        ClearValuesAndFilter();
        MainTable.SetFilter("PageId", pageId);
        if (!MainTable.GetList(false, "", "", false))
        {
            SetErr(MainTable.ErrInfo);
            return list;
        }
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            list.Add(_GetOne(i, LinkType));
        }
        return list;
    }

    /// <summary>
    /// Loads every range of one scenario. All their items come from a single query, which avoids
    /// one item query per range.
    /// </summary>
    public List<MbRange> GetAll(int scenarioId)
    {
        List<MbRange> list = new List<MbRange>();
        ClearValuesAndFilter();
        MainTable.SetFilter("ScenarioId", scenarioId);
        if (!MainTable.GetList(false, "", "", false))
        {
            SetErr(MainTable.ErrInfo);
            return list;
        }
        //获得详细记录。
        List<int> rangeIds = new List<int>();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            rangeIds.Add(MainTable.GetFldValue<int>("RangeId", i));
        }
        // The ids are joined with commas. For example, ranges 5 and 9 produce "5,9", and the item
        // repository is asked for the items of both at once.
        List<MbRangeItem> items = _rangeItemRepo.GetAll(string.Join(",", rangeIds));
        // When the item query returns null, no range is added and the list comes back empty.
        if (items != null)
        {
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                MbRange range = _GetOne(i, 0, false);
                // Each range keeps only the items carrying its own RangeId. With ranges 5 and 9,
                // an item with RangeId 9 goes only to the second range.
                range.Items = items.Where(item => item.RangeId == range.RangeId).ToList();
                list.Add(range);
            }
        }
        return list;
    }

    /// <summary>
    /// scenarioIds is a comma-separated list of ids for an IN filter. Unlike the int overloads,
    /// this one returns null on failure rather than an empty list. It returns an empty list when no
    /// range matches.
    /// </summary>
    public List<MbRange> GetAll(string scenarioIds)
    {
        List<MbRange> list = new List<MbRange>();
        ClearValuesAndFilter();
        MainTable.SetFilterIn("ScenarioId", scenarioIds);

        if (!MainTable.GetList(false, "", "", false))
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        //获得详细记录。
        List<int> rangeIds = new List<int>();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            rangeIds.Add(MainTable.GetFldValue<int>("RangeId", i));
        }
        // With no ranges, the item query is skipped entirely and the empty list is returned.
        if (rangeIds.Count > 0)
        {
            List<MbRangeItem> items = _rangeItemRepo.GetAll(string.Join(",", rangeIds));
            if (items == null)
            {
                SetErr(_rangeItemRepo.ErrInfo);
                return null;
            }
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                MbRange range = _GetOne(i, 0, false);
                range.Items = items.Where(item => item.RangeId == range.RangeId).ToList();
                list.Add(range);
            }
        }
        return list;
    }

    /// <summary>
    /// Returns null when no record is found or the query fails; the error is kept in ErrInfo. On
    /// success, the range comes back with its items and its detail list loaded with LinkType 0.
    /// </summary>
    public MbRange GetOne(int rangeId)
    {
        MbRange result = new MbRange();
        ClearValuesAndFilter();
        MainTable.SetFilter("RangeId", rangeId);
        if (!MainTable.GetOne())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        result = _GetOne();
        return result;
    }

    /// <summary>
    /// Saves the detail list when one applies, then the range row, then all its items, in one
    /// transaction. blnOpenedTrans tells EndTrans in the finally block whether this call opened the
    /// transaction. Any early false return skips CommitTrans. x.Items must not be null, because its
    /// Count is read unconditionally.
    /// </summary>
    public bool Save(MbRange x)
    {
        bool blnOpenedTrans = false;
        try
        {
            BeginTrans(ref blnOpenedTrans);
            ClearValuesAndFilter();
            // A detail list is saved only for the two DetailTab show types and only when one is
            // attached. It is saved first so that its id can go into the range row.
            if (x.ShowType == Enum_RangeShowType.DetailTabShowFlds || x.ShowType == Enum_RangeShowType.DetailTabShowList)
            {
                MbList list = x.DetailList;
                if (list != null)
                {
                    //先保存list
                    if (!_SaveDetailList(ref list))
                    {
                        return false;
                    }
                    // The list is passed by ref, so the saved list, with its id assigned, is what
                    // supplies ListId here.
                    x.ListId = list.ListId;
                }
            }
            _SetBo(x);
            // The last argument is true only for a range not yet stored, meaning one whose RangeId
            // is 0.
            if (!MainTable.Add2DB(-1, "", true, -1, false, x.RangeId == 0))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            // The id is read back from the table buffer, so an id assigned during the add reaches
            // both x and the items below.
            x.RangeId = MainTable.GetFldValue<int>("RangeId", 0);

            //inven Item
            int newItemId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdMbRangeItemId, x.Items.Count);
            foreach (var item in x.Items)
            {
                item.RangeId = x.RangeId;
                item.ItemId = newItemId;
                if (!_rangeItemRepo.Save(item))
                {
                    SetErr(_rangeItemRepo.ErrInfo);
                    return false;
                }
                newItemId++;
            }
            return CommitTrans(ref blnOpenedTrans);
        }
        catch (Exception ex)
        {
            // Any exception is turned into a recorded error and false. The finally block still
            // runs EndTrans.
            SetErr("Error in MbRangeRepository.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(blnOpenedTrans);
        }
    }

    /// <summary>
    /// Saves through the list repository. On failure, that repository's error is copied into this
    /// one so that Save's caller sees it.
    /// </summary>
    private bool _SaveDetailList(ref MbList list)
    {
        if (!_detailListRepo.SaveDetailList(ref list))
        {
            SetErr(_detailListRepo.ErrInfo);
            return false;
        }
        return true;
    }

    /// <summary>
    /// Deletes the range row by RangeId, then each item in x.Items, then the detail list when
    /// ListId is nonzero, all in one transaction. Only the items listed in x are deleted, so x
    /// should come from a read that loaded Items.
    /// </summary>
    public bool Delete(MbRange x)
    {
        bool blnOpenedTrans = false;
        try
        {
            BeginTrans(ref blnOpenedTrans);
            ClearValuesAndFilter();
            MainTable.SetFilter("RangeId", x.RangeId);
            if (!MainTable.Delete())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            if (x.Items != null)
            {
                foreach (var item in x.Items)
                {
                    if (!_rangeItemRepo.Delete(item))
                    {
                        SetErr(_rangeItemRepo.ErrInfo);
                        return false;
                    }
                }
            }
            if (x.ListId != 0)
            {
                _detailListRepo.Delete(x.ListId);
            }
            return CommitTrans(ref blnOpenedTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbChartItemRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(blnOpenedTrans);
        }

    }
    /// <summary>
    /// Left empty. Conversion in this class goes through _GetOne and _SetBo instead.
    /// </summary>
    protected override void GetBO_()
    {
    }
    protected override void SetBO_()
    {
    }
    //clear All
    public bool Clear(int scenarioId)
    {
        bool blnOpenedTrans = false;
        try
        {
            BeginTrans(ref blnOpenedTrans);

            cESParams oPms = new cESParams();
            // Each statement below has one placeholder, so the same single parameter is reused for
            // all six.
            oPms.SetInt(0, "ScenarioId", scenarioId);

            //delete chartitem
            string sSql = @"delete from ES_MbChartItem where ChartId In (select ChartId from ES_MbRangeItem where RangeId In (select RangeId from ES_MbRange where ScenarioId=?) and ChartId > 0)";
            // Chart items and inventory items go first, while ES_MbRangeItem still holds the
            // ChartId and ListId values that the subqueries select. Only ids greater than 0 are
            // followed.
            m_oDba.ExecSql(ref sSql, oPms);
            //delete chart
            sSql = @"delete from ES_MbChart where ChartId In (select ChartId from ES_MbRangeItem where RangeId In (select RangeId from ES_MbRange where ScenarioId=?) and ChartId > 0)";
            m_oDba.ExecSql(ref sSql, oPms);

            //delete iventorys
            sSql = @"delete from ES_MbInventoryItem where ListId In (select ListId from ES_MbRangeItem where RangeId In (select RangeId from ES_MbRange where ScenarioId=?) and ListId > 0)";
            m_oDba.ExecSql(ref sSql, oPms);
            //delete iventory
            sSql = @"delete from ES_MbInventoryList where ListId In (select ListId from ES_MbRangeItem where RangeId In (select RangeId from ES_MbRange where ScenarioId=?) and ListId > 0)";
            m_oDba.ExecSql(ref sSql, oPms);
            //delete itmes
            sSql = @"delete from ES_MbRangeItem where RangeId In (select RangeId from ES_MbRange where ScenarioId=?)";
            // Range items are deleted only after the four statements that look up ids through
            // them. The ranges themselves go last, because every subquery selects RangeId from
            // ES_MbRange.
            m_oDba.ExecSql(ref sSql, oPms);
            //delete range
            sSql = @"delete from ES_MbRange where ScenarioId=?";
            m_oDba.ExecSql(ref sSql, oPms);
            return CommitTrans(ref blnOpenedTrans);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(blnOpenedTrans);
        }
    }

    /// <summary>
    /// Rewrites only the range row from x. Items and the detail list are not touched, so changes to
    /// them need Save or their own repositories.
    /// </summary>
    public bool Update(MbRange x)
    {
        bool blnOpenedTrans = false;
        try
        {
            BeginTrans(ref blnOpenedTrans);
            ClearValuesAndFilter();
            _SetBo(x);
            if (!MainTable.Update2DB(-1, "", ""))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            return CommitTrans(ref blnOpenedTrans);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(blnOpenedTrans);
        }
    }

    /// <summary>
    /// A null node counts as nothing to import and returns true. Child elements not named MbRange
    /// are skipped. Each child is cast to XmlElement by the foreach loop, so a text or comment
    /// child throws InvalidCastException. The loop stops at the first failing range, and ranges
    /// saved before it are not undone here.
    /// </summary>
    public bool FromXml(XmlElement node, int pageId, ESRtTables rtts, int scenarioId)
    {
        if (node == null)
        {
            return true;
        }
        foreach (XmlElement item in node.ChildNodes)
        {
            if (item.Name != "MbRange")
            {
                continue;
            }
            if (!_FromXml(item, pageId, rtts, scenarioId))
            {
                return false;
            }
        }
        return true;
    }
    /// <summary>
    /// Builds one new MbRange from an exported element and saves it, with its items and optional
    /// detail list, under the given page and scenario. Required numeric attributes go through
    /// int.Parse. A missing attribute gives an empty string, which throws FormatException, and
    /// nothing in this method catches it.
    /// </summary>
    public bool _FromXml(XmlElement node, int pageId, ESRtTables rtts, int scenarioId)
    {
        if (node == null)
        {
            return true;
        }

        int iTableId;
        string sRTableName = node.GetAttribute("RtName");
        string sTableName = node.GetAttribute("DtName");
        // The table is looked up by its DtName attribute. The error message shows RtName instead.
        ESRtTable rtable = rtts.Item(sTableName);
        if (rtable == null)
        {
            this.SetErr(sRTableName + " not found.", CESEnum_ErrType.Customed, "");
            return false;
        }
        iTableId = rtable.Id;

        MbRange range = new MbRange();

        range.ScenarioId = scenarioId;
        // RangeId 0 makes Save insert a new row and take a fresh id. ListId starts at 0 and is set
        // only when an MbList child is imported.
        range.RangeId = 0;
        range.PageId = pageId;
        range.RangeShowTitle = int.Parse(node.GetAttribute("RangeShowTitle"));
        range.RangeTitle = node.GetAttribute("RangeTitle");
        range.TabId = iTableId;
        range.ShowType = (Enum_RangeShowType)int.Parse(node.GetAttribute("ShowType"));
        range.ListId = 0;
        range.RangeOrder = int.Parse(node.GetAttribute("RangeOrder"));
        if (node.HasAttribute("AutoExpend"))
        {
            range.AutoExpend = int.Parse(node.GetAttribute("AutoExpend"));
        }
        else
        {
            // An element without AutoExpend imports as 1.
            range.AutoExpend = 1;
        }
        range.TitleStyle = node.GetAttribute("TitleStyle");

        if (node.SelectSingleNode("MbList") != null)
        {
            XmlElement xmlMbList = (XmlElement)node.SelectSingleNode("MbList");
            int listId = 0;
            // The list is imported through a separate repository on the same connection state.
            // listId receives the id of the new list.
            MbListRepository rep = new MbListRepository(this.st);
            if (!rep.FromXml(xmlMbList, rtts, ref listId))
            {
                this.SetErr(rep.ErrInfo);
                return false;
            }
            range.ListId = listId;

        }
        // Every layout attribute is read only when RecLayout is present, and then all the
        // int.Parse calls below need their attributes. RangeToXml always writes RecLayout.
        if (node.HasAttribute("RecLayout"))
        {
            // These attributes hold JSON for FldIdNames, whose FldNames are full names in
            // Table.Field form. They are rebuilt below so that FldIds holds tableId.fldId pairs
            // and FldNames holds bare field names.
            string sFldsInList = node.GetAttribute("FldsInList");
            string sFldsInGrid = node.GetAttribute("FldsInGrid");
            string sFldNamesTotalsInGrid = node.GetAttribute("FldNamesTotalsInGrid");
            int fldId = 0;
            if (!string.IsNullOrEmpty(sFldsInList))
            {
                FldIdNames fldIdsSer = JsonConvert.DeserializeObject<FldIdNames>(sFldsInList);
                // Each name needs a dot, or the [1] index below throws. For example,
                // "Orders.Amount" resolving to table 12 and field 340 appends "12.340" to FldIds
                // and "Amount" to FldNames.
                string[] fldsName = fldIdsSer.FldNames.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                fldIdsSer.FldNames = "";
                fldIdsSer.FldIds = "";
                foreach (string fldName in fldsName)
                {
                    fldId = 0;
                    // Both ids are reset for every name. If the lookup leaves them untouched, the
                    // pair becomes "0.0". Reusing iTableId is harmless because TabId was already
                    // copied from it above.
                    iTableId = 0;
                    if (!string.IsNullOrEmpty(fldName))
                    {
                        rtts.FindRtfsByFullName(fldName.Split('.')[0], fldName.Split('.')[1], ref iTableId, ref fldId);
                    }
                    Pubfunc.f_appItemToList(iTableId + "." + fldId, ref fldIdsSer.FldIds, ",", false);
                    Pubfunc.f_appItemToList(fldName.Split('.')[1], ref fldIdsSer.FldNames, ",", false);
                }
                range.FldsInList = JsonConvert.SerializeObject(fldIdsSer);
            }

            if (!string.IsNullOrEmpty(sFldsInGrid))
            {
                FldIdNames fldIdsSer = JsonConvert.DeserializeObject<FldIdNames>(sFldsInGrid);
                string[] fldsName = fldIdsSer.FldNames.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                fldIdsSer.FldNames = "";
                fldIdsSer.FldIds = "";
                // Totals is cleared too, so only the totals named in FldNamesTotalsInGrid survive
                // the import.
                fldIdsSer.Totals = "";
                foreach (string fldName in fldsName)
                {
                    fldId = 0;
                    iTableId = 0;
                    if (!string.IsNullOrEmpty(fldName))
                    {
                        rtts.FindRtfsByFullName(fldName.Split('.')[0], fldName.Split('.')[1], ref iTableId, ref fldId);
                    }
                    Pubfunc.f_appItemToList(iTableId + "." + fldId, ref fldIdsSer.FldIds, ",", false);
                    Pubfunc.f_appItemToList(fldName.Split('.')[1], ref fldIdsSer.FldNames, ",", false);
                }
                if (!string.IsNullOrEmpty(sFldNamesTotalsInGrid))
                {
                    // This split keeps empty entries. An empty entry skips the lookup, and "0.0"
                    // is appended for it.
                    fldsName = sFldNamesTotalsInGrid.Split(',');
                    foreach (string fldName in fldsName)
                    {
                        fldId = 0;
                        iTableId = 0;
                        if (!string.IsNullOrEmpty(fldName))
                        {
                            rtts.FindRtfsByFullName(fldName.Split('.')[0], fldName.Split('.')[1], ref iTableId, ref fldId);
                        }
                        // Totals hold tableId.fldId pairs, the same form as FldIds.
                        Pubfunc.f_appItemToList(iTableId + "." + fldId, ref fldIdsSer.Totals, ",", false);
                    }
                }

                range.FldsInGrid = JsonConvert.SerializeObject(fldIdsSer);
            }

            range.RecLayout = int.Parse(node.GetAttribute("RecLayout"));
            range.HideLabel = int.Parse(node.GetAttribute("HideLabel"));
            range.ColNumEachNum = int.Parse(node.GetAttribute("ColNumEachNum"));
            range.FldTitlePos = (Enum_RangeFldTitlePos)(int.Parse(node.GetAttribute("FldTitlePos")));
            range.FstRowLabel = int.Parse(node.GetAttribute("FstRowLabel"));
            range.DftState = int.Parse(node.GetAttribute("DftState"));
            range.LeftFixColNum = int.Parse(node.GetAttribute("LeftFixColNum"));
            string sListTitleFldName = node.GetAttribute("ListTitleFldName");
            if (!string.IsNullOrEmpty(sListTitleFldName))
            {
                fldId = 0;
                iTableId = 0;
                if (!string.IsNullOrEmpty(sListTitleFldName))
                {
                    rtts.FindRtfsByFullName(sListTitleFldName.Split('.')[0], sListTitleFldName.Split('.')[1], ref iTableId, ref fldId);
                }
                // Only the field id is stored. The table id that the lookup found is dropped.
                range.ListTitleFldId = fldId;
            }
            range.FontSize = int.Parse(node.GetAttribute("FontSize"));
            range.CrossMark = int.Parse(node.GetAttribute("CrossMark"));
            range.Style = node.GetAttribute("Style");
        }
        // MultiFldArrange and ContainTitle are optional. When absent, they keep whatever new
        // MbRange() sets.
        if (node.HasAttribute("MultiFldArrange"))
        {
            range.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)int.Parse(node.GetAttribute("MultiFldArrange"));
        }
        if (node.HasAttribute("ContainTitle"))
        {
            range.ContainTitle = int.Parse(node.GetAttribute("ContainTitle")) == 1;
        }
        {
            var ItemRep = new MbRangeItemRepository(this.st);

            // ndRangeItems is null when the element has no MbRangeItems child. How that case is
            // handled is left to the item repository's FromXml.
            XmlElement ndRangeItems = (XmlElement)node.SelectSingleNode("MbRangeItems");

            List<MbRangeItem> oRangeItems = new List<MbRangeItem>();

            // oRangeItems starts empty and is filled by ref, so Items is never null when Save
            // reads its Count.
            if (!ItemRep.FromXml(ndRangeItems, rtts, ref oRangeItems))
            {
                this.SetErr(ItemRep.ErrInfo);
                return false;
            }
            range.Items = oRangeItems;

            // Save reports its own errors, so nothing is copied here.
            if (!this.Save(range))
            {
                return false;
            }
        }
        return true;
    }
    /// <summary>
    /// Returns the InnerXml of a temporary MbRange element. The result is an MbRanges element
    /// holding one MbRange child per range, and the outer MbRange tag is not included. With no
    /// ranges, the result is an empty MbRanges element, unlike _ToXml.
    /// </summary>
    internal string ToXml(int iScenarioId, ESRtTables rtts, int LinkType)
    {
        List<MbRange> oRange;
        oRange = this.GetAll(iScenarioId, LinkType);
        XmlDocument doc;
        XmlElement ndSerObj, ndSerObjs, ndItemSerObj;
        string rst;
        try
        {
            doc = new XmlDocument();
            ndSerObj = doc.CreateElement("MbRange");
            ndSerObjs = doc.CreateElement("MbRanges");
            foreach (MbRange item in oRange)
            {
                // LoadXml replaces the content of doc each time. Because ndSerObjs was created by
                // the same doc, the loaded root can be appended to it, and that detaches it from
                // the document before the next load.
                doc.LoadXml(RangeToXml(item, rtts));
                ndItemSerObj = doc.DocumentElement;
                ndSerObjs.AppendChild(ndItemSerObj);
            }
            ndSerObj.AppendChild(ndSerObjs);
            rst = ndSerObj.InnerXml;
        }
        catch (Exception ex)
        {
            throw ex;
        }
        return rst;
    }
    /// <summary>
    /// Same assembly as ToXml, but this one returns an empty string when no range is found.
    /// </summary>
    internal string _ToXml(int pageId, ESRtTables rtts)
    {
        try
        {
            List<MbRange> oRange;
            oRange = this.GetAll(pageId);
            if (oRange.Count == 0)
            {
                return "";
            }
            XmlDocument doc = new XmlDocument();
            XmlElement ndItemSerObj;
            XmlElement ndSerObj = doc.CreateElement("MbRange");
            XmlElement ndSerObjs = doc.CreateElement("MbRanges");
            foreach (MbRange item in oRange)
            {
                doc.LoadXml(RangeToXml(item, rtts));
                ndItemSerObj = doc.DocumentElement;
                ndSerObjs.AppendChild(ndItemSerObj);
            }
            ndSerObj.AppendChild(ndSerObjs);
            return ndSerObj.InnerXml;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }
    /// <summary>
    /// Turns one range into an MbRange element string. Stored ids become the names that _FromXml
    /// resolves back. RtName and DtName stay empty when TabId is not found in rtts.
    /// </summary>
    private string RangeToXml(MbRange range, ESRtTables rtts)
    {
        string rtName = "";
        string dtName = "";
        ESRtTable rt;
        if (rtts.ContainsId(range.TabId))
        {
            rt = rtts.ItemById(range.TabId);
            rtName = rt.RtName;
            dtName = rt.Name;
        }
        XmlDocument doc = new XmlDocument();
        XmlElement ndSerObj = doc.CreateElement("MbRange");
        string sRtName;
        string sFldsInList = "";
        string sFldsInGrid = "";
        string sFldNamesTotalsInGrid = "";
        int fldId;
        if (!string.IsNullOrEmpty(range.FldsInList))
        {
            FldIdNames fldIdsSer = JsonConvert.DeserializeObject<FldIdNames>(range.FldsInList);
            // Only the part after the dot in each tableId.fldId pair is used. For example,
            // "12.340" looks up field 340 by id alone, and its full name goes into FldNames.
            string[] fldsId = fldIdsSer.FldIds.Split(new string[] { ",", }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string fldIdStr in fldsId)
            {
                fldId = int.Parse(fldIdStr.Split('.')[1]);
                sRtName = rtts.FindFldFullName(fldId);
                Pubfunc.f_appItemToList(sRtName, ref sFldsInList, ",", false);
            }
            fldIdsSer.FldNames = sFldsInList;
            // This reassigns FldsInList on the range object passed in. The stored row is not
            // changed.
            range.FldsInList = JsonConvert.SerializeObject(fldIdsSer);
        }
        if (!string.IsNullOrEmpty(range.FldsInGrid))
        {
            FldIdNames fldIdsSer = JsonConvert.DeserializeObject<FldIdNames>(range.FldsInGrid);
            string[] fldsId = fldIdsSer.FldIds.Split(new string[] { ",", }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string fldIdStr in fldsId)
            {
                fldId = int.Parse(fldIdStr.Split('.')[1]);
                sRtName = rtts.FindFldFullName(fldId);
                Pubfunc.f_appItemToList(sRtName, ref sFldsInGrid, ",", false);
            }

            fldIdsSer.FldNames = sFldsInGrid;
            range.FldsInGrid = JsonConvert.SerializeObject(fldIdsSer);

            // The totals' full names are written to a separate attribute. The Totals id pairs stay
            // inside the FldsInGrid JSON, and _FromXml clears and rebuilds them from that
            // attribute.
            if (!string.IsNullOrEmpty(fldIdsSer.Totals))
            {
                fldsId = fldIdsSer.Totals.Split(',');
                foreach (string fldIdStr in fldsId)
                {
                    fldId = int.Parse(fldIdStr.Split('.')[1]);
                    sRtName = rtts.FindFldFullName(fldId);
                    Pubfunc.f_appItemToList(sRtName, ref sFldNamesTotalsInGrid, ",", false);
                }
            }
        }

        string sListTitleFldName = "";
        // Only positive ids are exported. Otherwise the attribute is empty, and the import skips
        // it.
        if (range.ListTitleFldId > 0)
        {
            sListTitleFldName = rtts.FindFldFullName(range.ListTitleFldId);
        }

        ndSerObj.SetAttribute("RangeShowTitle", range.RangeShowTitle + "");
        ndSerObj.SetAttribute("RangeTitle", range.RangeTitle);
        ndSerObj.SetAttribute("ShowType", ((int)range.ShowType) + "");
        ndSerObj.SetAttribute("RangeOrder", range.RangeOrder + "");
        ndSerObj.SetAttribute("RtName", rtName);
        ndSerObj.SetAttribute("DtName", dtName);
        ndSerObj.SetAttribute("AutoExpend", range.AutoExpend + "");
        ndSerObj.SetAttribute("TitleStyle", range.TitleStyle);
        // _FromXml ignores this attribute and takes the scenario from its own parameter.
        ndSerObj.SetAttribute("ScenarioId", range.ScenarioId + "");
        ndSerObj.SetAttribute("RecLayout", range.RecLayout + "");
        ndSerObj.SetAttribute("HideLabel", range.HideLabel + "");
        ndSerObj.SetAttribute("ColNumEachNum", range.ColNumEachNum + "");
        ndSerObj.SetAttribute("FldTitlePos", ((int)range.FldTitlePos) + "");
        ndSerObj.SetAttribute("FstRowLabel", range.FstRowLabel + "");
        ndSerObj.SetAttribute("DftState", range.DftState + "");
        ndSerObj.SetAttribute("LeftFixColNum", range.LeftFixColNum + "");
        ndSerObj.SetAttribute("ListTitleFldName", sListTitleFldName);
        ndSerObj.SetAttribute("FldsInList", range.FldsInList);
        ndSerObj.SetAttribute("FldsInGrid", range.FldsInGrid);
        ndSerObj.SetAttribute("FldNamesTotalsInGrid", sFldNamesTotalsInGrid);
        ndSerObj.SetAttribute("FontSize", range.FontSize + "");
        ndSerObj.SetAttribute("CrossMark", range.CrossMark + "");
        ndSerObj.SetAttribute("Style", range.Style);
        ndSerObj.SetAttribute("MultiFldArrange", ((int)range.MultiFldArrange).ToString());
        ndSerObj.SetAttribute("ContainTitle", range.ContainTitle ? "1" : "0");

        string sDetailList = "";
        if (range.ListId != 0)
        {
            MbInventoryListRepository rep;
            MbInventoryList oNode;

            // The detail list is exported through the inventory list repository and its ToXml, and
            // is placed after the items.
            rep = new MbInventoryListRepository(st, false);
            oNode = rep.GetOne(range.ListId, rtts);
            sDetailList = oNode.ToXml(rtts);
        }
        MbRangeItemRepository ItemRep = new MbRangeItemRepository(this.st);
        // Assigning InnerXml parses the concatenated text, so both the item XML and the list XML
        // must be well-formed fragments.
        ndSerObj.InnerXml = ItemRep.ToXml(range.Items, rtts) + sDetailList;
        return ndSerObj.OuterXml;
    }
}
