/*
 * Maps MbChart objects to rows of the ES_MbChart table and back, and moves charts in and out of
 * XML. The constructor that takes a connection state connects the table and creates the child item
 * repository; the parameterless one leaves that field null, so reads, saves, deletes and JoinTrans
 * need the connected form. Reads set a filter on PageId or ChartId and turn each returned row into
 * a chart, loading its items as they go. Save and Delete put the chart row and its items in one
 * transaction through BeginTrans, CommitTrans and EndTrans. Import walks MbChart elements and
 * sends each one through Save; export uses GetOne and _chart2Xml.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CLDBCommon;

public class MbChartRepository : BOSet
{
    #region member
    /// <summary>
    /// Item repository that shares this repository's connection state; assigned only in the
    /// connected constructor and used to load, save and delete a chart's items.
    /// </summary>
    MbChartItemRepository _mbChartItemRepository;
    #endregion

    #region constructors

    /// <summary>
    /// Registers the table name and field list that every read and write below relies on. ChartId
    /// is the only field given a SysId kind; Save reads it back from row 0 after Add2DB.
    /// </summary>
    protected override void Init_()
    {
        //1 设置表名
        MainTable.SetTableName("ES_MbChart", "", "", "", "");

        //2 字段
        MainTable.AddField("ChartId", ESDataTypes.escInteger, "", "", 0, true, CESEnum_SysId.SysIdMbChartId, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("PageId", ESDataTypes.escInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("RangeId", ESDataTypes.escInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("TabId", ESDataTypes.escInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("ShowTitle", ESDataTypes.escInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Exchange", ESDataTypes.escInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Title", ESDataTypes.escString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Type", ESDataTypes.escString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Style", ESDataTypes.escString, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Ind", ESDataTypes.escInteger, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("UpdTime", ESDataTypes.escDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
    }

    public MbChartRepository()
        : base()
    {
        // Init_ runs before Connect in the chained constructor, so the fields exist before any
        // connection work.
        Init_();
    }

    public MbChartRepository(CESTypeConnState st)
        : this()
    {
        Connect(st);
        _mbChartItemRepository = new MbChartItemRepository(st);
    }

    /// <summary>
    /// Enlists both this table and the item repository in the same operator, so Save and Delete of
    /// a chart and its items can share one transaction.
    /// </summary>
    public void JoinTrans(BaseDBOperator dba)
    {
        base.JoinTrans(dba);
        _ConnectTablesToDba();
        _mbChartItemRepository.JoinTrans(dba);
    }
    #endregion

    #region private methods
    /// <summary>
    /// Reads row i of the last query and also loads all items of that chart, so each chart costs
    /// one extra query.
    /// </summary>
    MbChart _dbRow2Chart(int i = 0)
    {
        var x = new MbChart();
        x.ChartId = MainTable.GetFldValue<Int32>("ChartId", i);
        x.TabId = MainTable.GetFldValue<Int32>("TabId", i);
        x.PageId = MainTable.GetFldValue<Int32>("PageId", i);
        x.RangeId = MainTable.GetFldValue<Int32>("RangeId", i);
        x.ShowTitle = MainTable.GetFldValue<Int32>("ShowTitle", i);
        x.Exchange = MainTable.GetFldValue<Int32>("Exchange", i);
        x.Title = MainTable.GetFldValue<string>("Title", i);
        x.Ind = MainTable.GetFldValue<Int32>("Ind", i);
        x.Type = MainTable.GetFldValue<string>("Type", i);
        x.Style = MainTable.GetFldValue<string>("Style", i);
        x.Items = _mbChartItemRepository.GetAll(x.ChartId);
        return x;
    }

    void _chart2DbRow(MbChart x)
    {
        //1 设置字段值
        MainTable.SetFldValue("ChartId", x.ChartId);
        MainTable.SetFldValue("TabId", x.TabId);
        MainTable.SetFldValue("PageId", x.PageId);
        MainTable.SetFldValue("RangeId", x.RangeId);
        MainTable.SetFldValue("ShowTitle", x.ShowTitle);
        MainTable.SetFldValue("Exchange", x.Exchange);
        MainTable.SetFldValue("Title", x.Title);
        MainTable.SetFldValue("Ind", x.Ind);
        MainTable.SetFldValue("Type", x.Type);
        MainTable.SetFldValue("Style", x.Style);
    }
    #endregion

    #region methods

    /// <summary>
    /// A failed GetList returns an empty list without calling SetErr, so a page with no charts and
    /// a failed query look the same to the caller.
    /// </summary>
    public List<MbChart> GetAll(int pageId)
    {
        var result = new List<MbChart>();

        //2 初始化
        ClearValuesAndFilter();
        // ClearValuesAndFilter runs first, so a filter or value left over from an earlier call
        // cannot narrow this query.
        MainTable.SetFilter("PageId", pageId);
        //3 获取数据
        if (!MainTable.GetList())
        {
            return result;
        }
        //4 转换
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            result.Add(_dbRow2Chart(i));
        }

        return result;
    }


    /// <summary>
    /// Returns null and copies the table's ErrInfo when GetOne fails; otherwise row 0 becomes the
    /// chart, items included.
    /// </summary>
    public MbChart GetOne(int chartId)
    {
        var result = new MbChart();

        //2 初始化
        ClearValuesAndFilter();
        MainTable.SetFilter("ChartId", chartId);

        //3
        if (!MainTable.GetOne())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }

        //4 转换
        result = _dbRow2Chart(0);

        return result;
    }

    /// <summary>
    /// Inserts the chart row, reads back its ChartId, stamps that id on every item and saves them.
    /// An early return skips CommitTrans, and the finally block still hands b to EndTrans.
    /// </summary>
    public bool Save(MbChart x)
    {
        bool b = false;
        try
        {
            //1 开始事务
            BeginTrans(ref b);
            //2 初始化
            ClearValuesAndFilter();
            //3 设置值
            _chart2DbRow(x);
            //4 保存
            if (!MainTable.Add2DB())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            x.ChartId = MainTable.GetFldValue<Int32>("ChartId", 0);
            //5 保存图形分项
            if (x.Items != null)
            foreach (var i in x.Items)
            {
                i.ChartId = x.ChartId;
                if (!_mbChartItemRepository.Save(i))
                {
                    SetErr( _mbChartItemRepository.ErrInfo);
                    return false;
                }
            }
            //4 提交事务
            return CommitTrans(ref b);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbChartRepository.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    /// <summary>
    /// Only ChartId selects the row to delete; of the other members of x, only Items is used.
    /// </summary>
    public bool Delete(MbChart x)
    {
        bool b = false;
        try
        {
            //1 开始事务
            BeginTrans(ref b);
            //2 初始化
            ClearValuesAndFilter();
            MainTable.SetFilter("ChartId", x.ChartId);
            //3 删除
            if (!MainTable.Delete(true))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            // With no items listed, only the chart row is deleted and the transaction is committed.
            if (x.Items == null)
                return CommitTrans(ref b);
            //4 删除图形项
            foreach(var item in x.Items)
            {
                if (!_mbChartItemRepository.Delete(item))
                {
                    SetErr(_mbChartItemRepository.ErrInfo);
                    return false;
                }
            }
            //5 提交事务
            return CommitTrans(ref b);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbChartRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    #endregion
    #region import
    /// <summary>
    /// A null node counts as success with nothing imported. Only child elements named MbChart are
    /// handled, and the first failure stops the loop. On success, chartId holds the id of the last
    /// chart saved.
    /// </summary>
    public bool FromXml(XmlElement node, ESRtTables rtts, int pageId,ref int chartId)
    {
        if (node == null)
            return true;
        foreach (XmlElement trNode in node.ChildNodes)
        {

            if (trNode.Name != "MbChart")
                continue;

            if (!_FromXml(trNode, rtts, pageId,ref chartId))
            {
                return false;
            }

        }
        return true;


    }
    /// <summary>
    /// Builds one chart and its items from a single MbChart element, saves it, and returns the new
    /// id through chartId.
    /// </summary>
    public bool _FromXml(XmlElement node, ESRtTables rtts, int pageId, ref int chartId)
    {
        if (node == null)
            return true;

        //1 rt
        var tabId = 0;
        var rtName = node.GetAttribute("RtName");
        var dtName = node.GetAttribute("DtName");
        //1.2 rtf
        var rt = rtts.Item(dtName);
        // If rtts has no table with the DtName attribute, the import fails and nothing is saved.
        if (rt == null)
        {
            SetErr(rtName + " not found.", CESEnum_ErrType.Customed);
            return false;
        }

        tabId = rt.Id;

        //2 chart
        var pChart = new MbChart();
        pChart.ChartId = 0;
        pChart.PageId = pageId;
        // ShowTitle and Ind must be present as integers. Int32.Parse throws otherwise, and this
        // method has no catch, so the exception reaches the caller before Save runs.
        pChart.ShowTitle = Int32.Parse(node.GetAttribute("ShowTitle"));
        pChart.Title = node.GetAttribute("Title");
        pChart.TabId = tabId;
        pChart.Type = node.GetAttribute("Type");
        pChart.Style = node.GetAttribute("Style");
        pChart.Ind = Int32.Parse(node.GetAttribute("Ind"));
        // Exchange is optional; when the attribute is absent, the chart keeps the initial value
        // from new MbChart.
        if (node.HasAttribute("Exchange"))
            pChart.Exchange = Int32.Parse(node.GetAttribute("Exchange"));

        //3 items
        var itemsNode =(XmlElement)node.SelectSingleNode("MbChartItems");
        // A separate repository only parses the items; Save writes them through
        // _mbChartItemRepository.
        var itemRp = new MbChartItemRepository(st);
        var items = new List<MbChartItem>();
        if (!itemRp.FromXml(itemsNode, rtts,ref items))
        {

            SetErr(itemRp.ErrInfo);
            return false;

        }

        //4 save
        pChart.Items = items;
        // Save runs its own transaction and replaces the ChartId of 0 set above with the stored
        // id.
        if (!Save(pChart))
        {

            return false;
        }
        chartId = pChart.ChartId;

        return true;


    }
    #endregion
    #region export
    /// <summary>
    /// Returns the chart wrapped as MbCharts containing one MbChart element, for example
    /// &lt;MbCharts&gt;&lt;MbChart Title=... /&gt;&lt;/MbCharts&gt;. A node holding that MbCharts
    /// element is what FromXml walks for MbChart children.
    /// </summary>
    internal string ToXml(int chartId, ESRtTables rtts)
    {
        try
        {
            var pChart = GetOne(chartId);
            var dom = new XmlDocument();
            var infoNode = dom.CreateElement("MbChart");
            var chartsNode = dom.CreateElement("MbCharts");
            XmlElement pNode;
            // Parsing the string into dom makes pNode belong to dom, which AppendChild requires; a
            // node from another XmlDocument would need ImportNode first.
            dom.LoadXml(_chart2Xml(pChart, rtts));
            pNode = dom.DocumentElement;
            chartsNode.AppendChild(pNode);
            infoNode.AppendChild(chartsNode);


            // InnerXml drops the outer MbChart wrapper and keeps only the MbCharts element.
            return infoNode.InnerXml;
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// If TabId is not found in rtts, RtName and DtName are written as empty strings. Exchange is
    /// always written, so a later import reads it back.
    /// </summary>
    string _chart2Xml(MbChart chart, ESRtTables rtts)
    {
        var rtName = "";
        var dtName = "";
        //1 rt
        if (rtts.ContainsId(chart.TabId))
        {
            var rt = rtts.ItemById(chart.TabId);
            rtName = rt.RtName;
            dtName = rt.Name;

        }

        //2 chart
        var dom = new XmlDocument();
        var node = dom.CreateElement("MbChart");

        node.SetAttribute("ShowTitle", chart.ShowTitle.ToString());
        node.SetAttribute("Title", chart.Title);
        node.SetAttribute("Type", chart.Type);
        node.SetAttribute("Ind", chart.Ind.ToString());
        node.SetAttribute("Style", chart.Style);
        node.SetAttribute("Exchange", chart.Exchange.ToString());
        node.SetAttribute("RtName", rtName);
        node.SetAttribute("DtName", dtName);

        var rp = new MbChartItemRepository(st);
        // The item repository's XML replaces the element's content, placing the items inside the
        // MbChart element.
        node.InnerXml = rp.ToXml(chart.Items, rtts);

        return node.OuterXml;
    }

    #endregion
}
