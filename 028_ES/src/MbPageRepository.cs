/*
 * Stores dashboard-style pages of a scenario as rows of table ES_MbPage and maps them to MbPage
 * objects. MainTable is given its fields in Init_ by both constructors. Every operation first
 * clears the shared values and filter, then loads, inserts or deletes through that table. Save and
 * Clear each run in their own transaction. XML import saves each page first and then uses its new
 * PageId to import the page's ranges and charts through their own repositories; export writes only
 * title, order and ranges. The file also holds two plain data classes, FldIdNames and MbRange.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;

public class MbPageRepository:BOSet
{
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbPage", "", "", "", "");//表名、中文名、视图名、Oracle序列名、查询排序字符串

        //不需要创建任何视图，保存时，自动使用表

        //字段列表
        MainTable.AddField("PageId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMbPageId,//系统字段
            false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        // The remaining fields use PageId's settings except the key flag and the system-id kind,
        // so PageId alone is the generated key that Save reads back after insert.
        MainTable.AddField("ScenarioId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none,
            false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("PageTitle", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none,
            false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("PageOrder", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none,
            false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        // UpdTime is defined on the table, but neither model helper reads or writes it, so MbPage
        // objects here never carry it.
        MainTable.AddField("UpdTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none,
            false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
     }

    public MbPageRepository()
        :base()
     {
        // Fields must be defined before any query or insert, so the parameterless constructor does
        // this first.
        Init_();
     }

    public MbPageRepository(CESTypeConnState Setlink)
        :this()
    {
        // Chaining to this() defines the fields before the connection is set up.
        Connect(Setlink, "", "");
     }

    /// <summary>
    /// Builds an MbPage from row index of the last result set in MainTable; GetAll passes each
    /// index from 0 to RecordNum-1.
    /// </summary>
    private MbPage _GetModelAtCurRec(int index=0)
   {
       MbPage obj = new MbPage();
       obj.PageId = MainTable.GetFldValue<int>("PageId", index);
       obj.ScenarioId = MainTable.GetFldValue<int>("ScenarioId", index);
       obj.PageTitle = MainTable.GetFldValue<string>("PageTitle", index);
       obj.PageOrder = MainTable.GetFldValue<int>("PageOrder", index);
       return obj;
   }

    //调用之前，先调用ClearValueAndFilter();
    private void _SetModelValues(MbPage b)
    {
        // All four values go to row 0, the single row that Add2DB inserts in Save; PageId is
        // written as given, which is 0 for pages created by _FromXml.
        MainTable.SetFldValue("PageId", b.PageId, 0, false, null, Enum_FldValueState.normal, true, false, true);
        MainTable.SetFldValue("ScenarioId", b.ScenarioId, 0, false, null, Enum_FldValueState.normal, true, false, true);
        MainTable.SetFldValue("PageTitle", b.PageTitle, 0, false, null, Enum_FldValueState.normal, true, false, true);
        MainTable.SetFldValue("PageOrder", b.PageOrder, 0, false, null, Enum_FldValueState.normal, true, false, true);
     }

    /// <summary>
    /// Returns an empty list both when the query fails and when the scenario has no pages, so
    /// callers cannot tell these apart from the result alone.
    /// </summary>
    public List<MbPage> GetAll(int scenarioId)
    {
        List<MbPage> ss = new List<MbPage>();        

        // Without this, a filter or values left over from an earlier call could narrow or change
        // the query.
        ClearValuesAndFilter();
        MainTable.SetFilter("ScenarioId", scenarioId);
        bool r = MainTable.GetList(false, "", "", false, 0, false);
        if (!r)
        {
            return ss;
        }

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            ss.Add(_GetModelAtCurRec(i));
        }

        return ss;
    }

    /// <summary>
    /// Inserts x as a new row and, on success, writes the generated PageId back into x so callers
    /// can link child records to it.
    /// </summary>
    public bool Save(MbPage x)
    {
        bool beginTranOK = false;        
        try
        {
            // BeginTrans sets beginTranOK, and the finally block passes it to EndTrans, so each
            // early return still ends the transaction.
            this.BeginTrans(ref beginTranOK);

            ClearValuesAndFilter();
            this._SetModelValues(x);

            // On failure the method returns before commit, and EndTrans in finally runs with the
            // flag still unchanged.
            if (!MainTable.Add2DB(-1, "", true, -1, false, true))//不返回存储过程的输出变量
                return false;

            // Read right after the insert, before any other call reuses MainTable and overwrites
            // row 0.
            x.PageId = MainTable.GetFldValue<int>("PageId");

            return CommitTrans(ref beginTranOK);
        }
        catch (Exception ex)
        {
            // Exceptions become an error state and a false return, so callers must check the
            // result and ErrInfo rather than catch.
            SetErr("Error in MbPageRepository.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(beginTranOK);
        }
    }

    /// <summary>
    /// Deletes every ES_MbPage row whose ScenarioId matches, inside its own transaction; only this
    /// table is targeted here.
    /// </summary>
    public bool Clear(int scenarioId)
    {
        bool beginTranOK = false;
        try
        {
            this.BeginTrans(ref beginTranOK);

            ClearValuesAndFilter();
            MainTable.SetFilter("ScenarioId", scenarioId);

            if (!MainTable.Delete(true, 0, -1))
                return false;

            return CommitTrans(ref beginTranOK);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbPageRepository.Clear: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(beginTranOK);
        }
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    #region XML
    /// <summary>
    /// A null node counts as success with nothing imported. Children not named MbPage are skipped,
    /// but every child must be an element because the loop casts each one. Each page commits in its
    /// own Save, so on a failure the pages imported before it stay saved.
    /// </summary>
    public bool FromXml(XmlElement node, int scenarioId,ESRtTables rtts)
    {
        if (node == null)
            return true;

        foreach (XmlElement child in node.ChildNodes)
        {
            if (child.Name != "MbPage")
                continue;

            if (!this._FromXml(child,scenarioId, rtts))
                return false;
        }

        return true;
    }

    /// <summary>
    /// Creates one page from node: first saves it to get a PageId, then imports its MbRanges and
    /// MbCharts children under that id. A missing PageTitle gives an empty title, while a missing
    /// or non-numeric PageOrder makes int.Parse throw out of this method.
    /// </summary>
    public bool _FromXml(XmlElement node,int scenarioId, ESRtTables rtts)
    {
        if (node == null)
            return true;

        MbPage po = new MbPage();
        po.PageId = 0;
        po.ScenarioId = scenarioId;
        po.PageTitle = node.GetAttribute("PageTitle");
        po.PageOrder = int.Parse(node.GetAttribute("PageOrder"));
        if (!this.Save(po))
            return false;

        XmlElement xe = (XmlElement)node.SelectSingleNode("MbRanges");
        // Passing this.st gives the child repository the same connection state as this one.
        MbRangeRepository mrr = new MbRangeRepository(this.st);
        if (!mrr.FromXml(xe, po.PageId,rtts, scenarioId))
        {
            // Copies the child's error so the caller of FromXml can read it from this repository.
            this.SetErr(mrr.ErrInfo);
            return false;
        }

        // Passed by ref, so the chart import numbers lists one after another across the page and
        // starts again at 0 for the next page.
        int orderNum = 0;//一个页面的list统一编号

        XmlElement xe2 = (XmlElement)node.SelectSingleNode("MbCharts");
        MbChartRepository mcr = new MbChartRepository(this.st);
        if (!mcr.FromXml(xe2, rtts,po.PageId, ref orderNum))
        {
            this.SetErr(mcr.ErrInfo);
            return false;
        }    
        return true;
    }

    /// <summary>
    /// Returns "" when the scenario has no pages; otherwise the result is a single MbPages element
    /// holding one MbPage element per page, because rootP only wraps it and InnerXml drops that
    /// wrapper.
    /// </summary>
    internal string ToXml(MbScenario ms, ESRtTables rtts)
    {
        try
        {
            if (ms.PageList.Count == 0)
                return "";

            XmlDocument xmlDoc = new XmlDocument();
            XmlElement temp=null;
            XmlElement rootP = xmlDoc.CreateElement("MbPage");
            XmlElement rootP2 = xmlDoc.CreateElement("MbPages");
            rootP.AppendChild(rootP2);

            foreach (MbPage p in ms.PageList)
            {
                // Each page is parsed into the same xmlDoc that created rootP, so its element can
                // be appended without ImportNode; AppendChild moves it out of the document before
                // the next LoadXml.
                xmlDoc.LoadXml(this._ToXml(p,rtts,ms.LinkType));
                temp=xmlDoc.DocumentElement;
                rootP2.AppendChild(temp);
            }

            return rootP.InnerXml;
        }
        catch(Exception ex)
        {
            throw ex;
        }   
    }

    /// <summary>
    /// Writes title and order as attributes and the page's ranges as inner XML; PageId is not
    /// written, so an import always assigns new ids.
    /// </summary>
    private string _ToXml(MbPage p, ESRtTables rtts, int scenarioLinkType)
    {
        XmlDocument xmlDoc = new XmlDocument();
        XmlElement temp = xmlDoc.CreateElement("MbPage");
        temp.SetAttribute("PageTitle", p.PageTitle);
        temp.SetAttribute("PageOrder", p.PageOrder.ToString());
        MbRangeRepository mbrr = new MbRangeRepository(this.st);
        // Setting InnerXml parses the range XML into child nodes, so the string must be
        // well-formed XML content.
        temp.InnerXml = mbrr.ToXml(p.PageId, rtts, scenarioLinkType);

        return temp.OuterXml;
    }
    #endregion
}

public class FldIdNames
{
    public string FldIds;
    public string FldNames;
    public string Totals;
    public string Widths;
}


/// <summary>
/// Plain data for one range on a page, with no logic of its own; PageId holds the id that Save
/// assigns to the owning MbPage.
/// </summary>
public class MbRange
{
    private int _RangeId;
    public int RangeId { get { return _RangeId; } set { _RangeId = value; } }

    private int _PageId;
    public int PageId { get { return _PageId; } set { _PageId = value; } }


    private int _RangeShowTitle;
    public int RangeShowTitle { get { return _RangeShowTitle; } set { _RangeShowTitle = value; } }

    private string _RangeTitle;
    public string RangeTitle { get { return _RangeTitle; } set { _RangeTitle = value; } }

    
    private int _TabId;
    public int TabId { get { return _TabId; } set { _TabId = value; } }

    private Enum_RangeShowType _ShowType;
    public Enum_RangeShowType ShowType { get { return _ShowType; } set { _ShowType = value; } }

    private int _RangeOrder;
    public int RangeOrder { get { return _RangeOrder; } set { _RangeOrder = value; } }

    private int _ListId;
    public int ListId { get { return _ListId; } set { _ListId = value; } }

    /// <summary>
    /// Not created by the constructor, so Items stays null until a caller assigns a list.
    /// </summary>
    private List<MbRangeItem> _Items;
    public List<MbRangeItem> Items { get { return _Items; } set { _Items = value; } }

    private MbList _DetailList;
    public MbList DetailList { get { return _DetailList; } set { _DetailList = value; } }

    private int _AutoExpend;
    public int AutoExpend { get { return _AutoExpend; } set { _AutoExpend = value; } }

    private string _TitleStyle;
    public string TitleStyle { get { return _TitleStyle; } set { _TitleStyle = value; } }

    int _ScenarioId;
    public int ScenarioId { get { return _ScenarioId; } set { _ScenarioId = value; } }

    #region GridRange
    private int _RecLayout;
    public int RecLayout { get { return _RecLayout; } set { _RecLayout = value; } }

    private int _HideLabel;
    public int HideLabel { get { return _HideLabel; } set { _HideLabel = value; } }

    private int _ColNumEachNum;
    public int ColNumEachNum { get { return _ColNumEachNum; } set { _ColNumEachNum = value; } }

    private Enum_RangeFldTitlePos _FldTitlePos;
    public Enum_RangeFldTitlePos FldTitlePos { get { return _FldTitlePos; } set { _FldTitlePos = value; } }

    private int _FstRowLabel;
    public int FstRowLabel { get { return _FstRowLabel; } set { _FstRowLabel = value; } }
    #endregion

    public int DftState {
        get;
        set;
        }

    public int LeftFixColNum {
        get;
        set;
        }

    public int ListTitleFldId { get; set; }

    #region ListRange
    public string FldsInList { get; set; }
    #endregion

    #region table common
    public string FldsInGrid { get; set; }
    #endregion

    public int FontSize { get; set; }

    #region ScenarioItem
    public int CrossMark { get; set; }
    #endregion


    #region FunctionInput
    public string Style { get; set; }
    #endregion

    #region Inventory
    public Enum_MbInventoryMultiFldArrange MultiFldArrange { get; set; }
    #endregion

    private bool _ContainTitle;
    public bool ContainTitle { get { return _ContainTitle; } set { _ContainTitle = value; } }

    /// <summary>Not 0 for a range the form leaves out.</summary>
    public int Hide { get; set; }

    /// <summary>
    /// Leaves every member at its default: numbers and enums 0, ContainTitle false, strings, Items
    /// and DetailList null.
    /// </summary>
    public MbRange()
    { }
}
