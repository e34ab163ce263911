/*
 * Maps rows of the ES_MbKpiItem table to MbKpiItem objects and back through the MainTable
 * inherited from BOSet, and turns a KPI's items into an XML fragment; MbList, MbListItem and
 * MbListItemGrid are plain data holders for list layouts. The constructor runs Init_ to register
 * the table and field schema before any query. Each query or write first calls
 * ClearValuesAndFilter, then sets a filter or field values, then calls MainTable. Writes run
 * between BeginTrans and EndTrans, sharing a local flag. Failures are recorded with SetErr and
 * reported as null or false, except in GetKpItemsState, which lets exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;

public class MbKpiItemRepository : BOSet
{
    #region --Ctor

    /// <summary>
    /// Registers the two table names and eleven fields in order. The string field names here must
    /// match the literals used in Convert2Model, SetFldValue_ and the filters, because every access
    /// is by name.
    /// </summary>
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbKpiItem", "ES_v_MbKpiItem");
        // ItemId is the only field with true in the sixth argument and a system id other than
        // none.
        MainTable.AddField("ItemId", ESDataTypes.Int,          "",  "", 0, true,  CESEnum_SysId.SysIdMbChartItemId);
        MainTable.AddField("KPId",   ESDataTypes.Int,          "",  "", 0, false, CESEnum_SysId.none);
        MainTable.AddField("FldId",   ESDataTypes.Int,         "",  "", 0, false, CESEnum_SysId.none);
        MainTable.AddField("ItemType",   ESDataTypes.Int,      "",  "", 0, false, CESEnum_SysId.none);
        MainTable.AddField("StaticType",   ESDataTypes.Int,    "",  "", 0, false, CESEnum_SysId.none);
        MainTable.AddField("GrpType",   ESDataTypes.Int,       "",  "", 0, false, CESEnum_SysId.none);
        MainTable.AddField("OrdNum",  ESDataTypes.Int,        "",  "", 0, false, CESEnum_SysId.none);
        // FullName, BaseType and DtId are the only fields given the extra trailing true. They are
        // also the three fields that Convert2Model reads but SetFldValue_ never writes.
        MainTable.AddField("FullName", ESDataTypes.String,     "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("OrdType", ESDataTypes.Int,        "",  "", 0, false, CESEnum_SysId.none);
        MainTable.AddField("BaseType", ESDataTypes.Int,        "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddField("DtId", ESDataTypes.Int,        "", "", 0, false, CESEnum_SysId.none, true);
    }

    public MbKpiItemRepository()
    {
        // Init_ runs here so the schema exists before Connect or any query uses MainTable.
        Init_();
    }

    public MbKpiItemRepository(CESTypeConnState eConnState)
        : this()
    {
        // The chained this() call makes Init_ run before Connect.
        this.Connect(eConnState);
    }

    #endregion

    #region privates

    /// <summary>
    /// Reads the row at the given index from the last result loaded into MainTable. GetAll passes
    /// each index from 0 to RecordNum-1, while GetOne relies on the default 0 for its single row.
    /// </summary>
    private MbKpiItem Convert2Model(int index = 0)
    {
        MbKpiItem obj = new MbKpiItem();
        obj.ItemId = MainTable.GetFldValue<int>("ItemId", index);
        obj.KPId = MainTable.GetFldValue<int>("KPId", index);
        obj.FldId = MainTable.GetFldValue<int>("FldId", index);
        obj.ItemType = MainTable.GetFldValue<int>("ItemType", index);
        obj.StaticType = MainTable.GetFldValue<int>("StaticType", index);
        obj.GrpType = MainTable.GetFldValue<int>("GrpType", index);
        obj.OrdNum = MainTable.GetFldValue<int>("OrdNum", index);
        obj.FullName = MainTable.GetFldValue<string>("FullName", index);
        // A C# cast to an enum does not check the value, so any stored integer is passed through,
        // even one that no CESEnum_OrdType member defines.
        obj.OrdType = (CESEnum_OrdType)MainTable.GetFldValue<int>("OrdType", index);
        obj.BaseType = MainTable.GetFldValue<int>("BaseType", index);
        obj.DtId = MainTable.GetFldValue<int>("DtId", index);
        return obj;
    }

    /// <summary>
    /// Writes eight of the eleven fields into MainTable's current values. Callers clear values
    /// first, so fields not written here are not carried over from an earlier record.
    /// </summary>
    private void SetFldValue_(MbKpiItem x)
    {
        MainTable.SetFldValue("ItemId", x.ItemId);
        MainTable.SetFldValue("KPId", x.KPId);
        MainTable.SetFldValue("FldId", x.FldId);
        MainTable.SetFldValue("ItemType", x.ItemType);
        MainTable.SetFldValue("StaticType", x.StaticType);
        MainTable.SetFldValue("GrpType", x.GrpType);
        MainTable.SetFldValue("OrdNum", x.OrdNum);
        MainTable.SetFldValue("OrdType", x.OrdType);
    }

    #endregion


    /// <summary>
    /// Returns null when the query fails, with the error kept by SetErr. Returns an empty list when
    /// the query succeeds but no row has this KPId, so callers must tell null apart from empty.
    /// </summary>
    public List<MbKpiItem> GetAll(int kPId)
    {
        List<MbKpiItem> arr = new List<MbKpiItem>();
        // Every query and write in this class calls this first, before setting a filter or values.
        ClearValuesAndFilter();

        MainTable.SetFilter("KPId", kPId);
        if (MainTable.GetList() == false)
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            arr.Add(this.Convert2Model(i));
        }
        return arr;
    }

    /// <summary>
    /// Returns null when MainTable.GetOne fails. The MbKpiItem created first is always replaced by
    /// the converted row.
    /// </summary>
    public MbKpiItem GetOne(int itemId)
    {
        MbKpiItem obj = new MbKpiItem();
        ClearValuesAndFilter();

        MainTable.SetFilter("ItemId", itemId);
        if (MainTable.GetOne() == false)
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }
        obj = this.Convert2Model();
        return obj;
    }

    /// <summary>
    /// Adds x through Add2DB inside a transaction. The finally block passes the local flag to
    /// EndTrans on every path, including the early return false and a caught exception.
    /// </summary>
    public bool Save(MbKpiItem x)
    {
        bool local = false;
        try
        {
            this.BeginTrans(ref local);     // To cover multiple items saving.

            this.ClearValuesAndFilter();
            this.SetFldValue_(x);

            if (!MainTable.Add2DB())
            {
                SetErr(MainTable.ErrInfo);
                // This return leaves without CommitTrans, but the finally block still calls
                // EndTrans(local).
                return false;
            }

            return CommitTrans(ref local);
        }
        catch (Exception ex)
        {
            // Prefixes the exception message with the class and method name and tags it as
            // CESEnum_ErrType.Customed.
            SetErr("Error in MbKpiItemRepository.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(local);
        }
    }

    /// <summary>
    /// Only x.ItemId is used, so the other properties of x have no effect on which row is deleted.
    /// </summary>
    public bool Delete(MbKpiItem x)
    {
        bool local = false;
        try
        {
            this.BeginTrans(ref local);     // To cover multiple items saving.

            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("ItemId", x.ItemId);
            if (!MainTable.Delete(true, 0, -1))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref local);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbKpiItemRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(local);
        }

    }

    /// <summary>
    /// Sets OrdNum to 0 for every row of the given KPId with one parameterized statement. The
    /// single ? is bound by position 0 to kPId.
    /// </summary>
    public bool ResetOrdNum(int kPId)
    {
        bool local = false;
        try
        {
            this.BeginTrans(ref local);     // To cover multiple items saving.

            // Clear OrdInfo in DB
            cESParams paras = new cESParams();
            paras.SetInt(0, "KPId", kPId);
            // The SQL names the table ES_MbKpiItem directly, not the second name registered in
            // Init_.
            m_oDba.ExecQuery("update ES_MbKpiItem set OrdNum=0 where KPId=?", paras);

            return this.CommitTrans(ref local);
        }
        catch (Exception ex)
        {
            // Uses the SetErr(Exception) overload, unlike Save and Delete, which build their own
            // message.
            this.SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(local);
        }
    }

    /// <summary>
    /// Deletes only the rows of this KPId whose OrdNum is 0. Calling ResetOrdNum and then Clear for
    /// KPId 5 therefore removes every item of KPI 5, unless some items get a nonzero OrdNum in
    /// between.
    /// </summary>
    public bool Clear(int kPId)
    {
        bool local = false;
        try
        {
            this.BeginTrans(ref local);     // To cover multiple items saving.

            // Clear OrdInfo in DB
            cESParams paras = new cESParams();
            paras.SetInt(0, "KPId", kPId);
            m_oDba.ExecQuery("delete from ES_MbKpiItem where KPId=? and OrdNum=0", paras);

            return this.CommitTrans(ref local);
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(local);
        }
    }

    // Other functions.
    #region implementation-only
    protected override void GetBO_()
    {
    }

    /// <summary>
    /// Both overrides are empty; reading and writing go through Convert2Model and SetFldValue_.
    /// </summary>
    protected override void SetBO_()
    {
    }
    #endregion


    /// <summary>
    /// Returns "" when x has no items. Otherwise it returns the inner XML of a wrapper MbKpiItem
    /// element. With two items, the result is one MbKpiItems element holding two MbKpiItem elements
    /// with attributes. The wrapper element itself is not included.
    /// </summary>
    internal string GetKpItemsState(MbKpi x)
    {
        try
        {
            if (x.Items.Count == 0)
                return "";

            XmlDocument doc = new XmlDocument();
            XmlElement xl = null;
            XmlElement xk_root = doc.CreateElement("MbKpiItem");
            XmlElement xk_rootItems = doc.CreateElement("MbKpiItems"); xk_root.AppendChild(xk_rootItems);

            foreach (MbKpiItem item in x.Items)
            {
                // Each item string is parsed back into the same doc that created the wrapper, so
                // its root element belongs to that document and can be appended. AppendChild moves
                // that element out of doc, and the next LoadXml replaces what is left.
                doc.LoadXml(GetKpItemState(item));
                xl = doc.DocumentElement;
                xk_rootItems.AppendChild(xl);
            }

            return xk_root.InnerXml;
        }
        catch (Exception ex)
        {
            // The exception reaches the caller instead of being turned into false like in the
            // repository methods.
            throw ex;
        }
    }
    /// <summary>
    /// Writes six attributes: FullName, ItemType, StaticType, GrpType, OrdNum and OrdType as its
    /// integer value. ItemId, KPId, FldId, BaseType and DtId are left out of the XML.
    /// </summary>
    private string GetKpItemState(MbKpiItem x)
    {
        XmlDocument doc = new XmlDocument();
        XmlElement xk_root = doc.CreateElement("MbKpiItem");

        xk_root.SetAttribute("FullName", x.FullName);
        xk_root.SetAttribute("ItemType", x.ItemType.ToString());
        xk_root.SetAttribute("StaticType", x.StaticType.ToString());
        xk_root.SetAttribute("GrpType", x.GrpType.ToString());
        xk_root.SetAttribute("OrdNum", x.OrdNum.ToString());
        xk_root.SetAttribute("OrdType", ((int)x.OrdType).ToString());

        return xk_root.OuterXml;
    }
}

/// <summary>
/// Plain holder for a list layout and its items. No logic runs on set.
/// </summary>
public class MbList
{
    private int m_iListId;
    public int ListId
    {
        get { return m_iListId; }
        set { m_iListId = value; }
    }

    private Enum_ListApplyTo m_eApplyTo;
    public Enum_ListApplyTo ApplyTo
    {
        get { return m_eApplyTo; }
        set { m_eApplyTo = value; }
    }

    private int m_iListItemMaxHeight;
    public int ListItemMaxHeight
    {
        get { return m_iListItemMaxHeight; }
        set { m_iListItemMaxHeight = value; }
    }

    private int m_iMaxY;
    public int MaxY
    {
        get { return m_iMaxY; }
        set { m_iMaxY = value; }
    }

    private int m_iMaxH;
    public int MaxH
    {
        get { return m_iMaxH; }
        set { m_iMaxH = value; }
    }

    /// <summary>
    /// List item list.
    /// </summary>
    private List<MbListItem> m_eItemList = new List<MbListItem>();
    /// <summary>
    /// Items starts as an empty list, but the setter accepts any value, including null.
    /// </summary>
    public List<MbListItem> Items
    {
        get { return m_eItemList; }
        set { m_eItemList = value; }
    }

    /// <summary>
    /// Here ShowType is an int with a default of 0, while MbListItem.ShowType is an
    /// Enum_ListItemType.
    /// </summary>
    int m_iShowType = 0;
    public int ShowType
    {
        get { return m_iShowType; }
        set { m_iShowType = value; }
    }

    int m_iState = 0;
    public int State
    {
        get { return m_iState; }
        set { m_iState = value; }
    }

}

/// <summary>
/// Plain holder for one placed list element: its source (TabId, FldId, SysVar, content strings),
/// its box (X, Y, W, H), text styling, grid styling, and the grid columns in GridCols.
/// </summary>
public class MbListItem
{
    private int m_iListItemId;
    public int ListItemId
    {
        get { return m_iListItemId; }
        set { m_iListItemId = value; }
    }

    int m_iListId;
    public int ListId
    {
        get { return m_iListId; }
        set { m_iListId = value; }
    }

    private int m_iFldIndex;
    /// <summary>
    /// 实例化时的索引
    /// </summary>
    public int FldIndex
    {
        get { return m_iFldIndex; }
        set { m_iFldIndex = value; }
    }

    private Enum_MbListItemMode m_eMode;
    public Enum_MbListItemMode Mode
    {
        get { return m_eMode; }
        set { m_eMode = value; }
    }

    private int m_iTabId;
    public int TabId
    {
        get { return m_iTabId; }
        set { m_iTabId = value; }
    }

    int m_iFldId;
    public int FldId
    {
        get { return m_iFldId; }
        set { m_iFldId = value; }
    }

    string m_sSysVar;
    public string SysVar
    {
        get { return m_sSysVar; }
        set { m_sSysVar = value; }
    }

    string m_sPreviewValue;
    /// <summary>
    /// PreviewContent and ConstContent are backed by fields named m_sPreviewValue and
    /// m_sConstValue.
    /// </summary>
    public string PreviewContent
    {
        get { return m_sPreviewValue; }
        set { m_sPreviewValue = value; }
    }

    string m_sConstValue;
    public string ConstContent
    {
        get { return m_sConstValue; }
        set { m_sConstValue = value; }
    }

    string m_sCustomContent;
    public string CustomContent
    {
        get { return m_sCustomContent; }
        set { m_sCustomContent = value; }
    }

    string m_sCustomContentInnerSpec;
    /// <summary>
    /// 其他特性配置
    /// </summary>
    public string CustomContentInnerSpec
    {
        get { return m_sCustomContentInnerSpec; }
        set { m_sCustomContentInnerSpec = value; }
    }

    int m_iX;
    public int X
    {
        get { return m_iX; }
        set { m_iX = value; }
    }

    int m_iY;
    public int Y
    {
        get { return m_iY; }
        set { m_iY = value; }
    }

    int m_iW;
    public int W
    {
        get { return m_iW; }
        set { m_iW = value; }
    }

    int m_iH;
    public int H
    {
        get { return m_iH; }
        set { m_iH = value; }
    }

    int m_iFontSize;
    public int FontSize
    {
        get { return m_iFontSize; }
        set { m_iFontSize = value; }
    }

    string m_sColor;
    public string Color
    {
        get { return m_sColor; }
        set { m_sColor = value; }
    }

    bool m_bShowTitle;
    public bool ShowTitle
    {
        get { return m_bShowTitle; }
        set { m_bShowTitle = value; }
    }

    string m_sTitle;
    public string Title
    {
        get { return m_sTitle; }
        set { m_sTitle = value; }
    }

    Enum_ListItemType m_eShowType;
    public Enum_ListItemType ShowType
    {
        get { return m_eShowType; }
        set { m_eShowType = value; }
    }

    bool m_bGridTitleBold;
    public bool GridTitleBold
    {
        get { return m_bGridTitleBold; }
        set { m_bGridTitleBold = value; }
    }

    string m_sGridTitleColor;
    public string GridTitleColor
    {
        get { return m_sGridTitleColor; }
        set { m_sGridTitleColor = value; }
    }

    string m_sGridTitleBgColor;
    public string GridTitleBgColor
    {
        get { return m_sGridTitleBgColor; }
        set { m_sGridTitleBgColor = value; }
    }

    string m_sGridContentColor;
    public string GridContentColor
    {
        get { return m_sGridContentColor; }
        set { m_sGridContentColor = value; }
    }

    string m_sGridContentBgColor;
    public string GridContentBgColor
    {
        get { return m_sGridContentBgColor; }
        set { m_sGridContentBgColor = value; }
    }

    string m_sGridColsW;
    public string GridColsW
    {
        get { return m_sGridColsW; }
        set { m_sGridColsW = value; }
    }

    /// <summary>
    /// Grid cell list belonging to this MbListItem.
    /// </summary>
    public List<MbListItemGrid> GridCols
    {
        get { return m_eGridItems; }
        set { m_eGridItems = value; }
    }
    /// <summary>
    /// Declared after the property that uses it, and initialized to an empty list so GridCols is
    /// not null unless a caller assigns null.
    /// </summary>
    private List<MbListItemGrid> m_eGridItems = new List<MbListItemGrid>();


    bool m_bAutoHeight;
    /// <summary>
    /// 是否自动调整高度
    /// </summary>
    public bool AutoHeight
    {
        get { return m_bAutoHeight; }
        set { m_bAutoHeight = value; }
    }

    string m_img; 
    /// <summary>
    /// 图片
    /// </summary>
    public string Img
    {
        get { return m_img; }
        set { m_img = value; }
    }


    #region implementation-only

    public MbListItem()
    {
    }

    #endregion
}

/// <summary>
/// Plain holder for one grid column of an MbListItem. It holds the owning ListItemId, the field ids
/// and index, and the column's field name.
/// </summary>
public class MbListItemGrid
{
    private int m_iListItemId;
    public int ListItemId
    {
        get { return m_iListItemId; }
        set { m_iListItemId = value; }
    }

    private int m_iTabId;
    public int TabId
    {
        get { return m_iTabId; }
        set { m_iTabId = value; }
    }

    private int m_iFldId;
    public int FldId
    {
        get { return m_iFldId; }
        set { m_iFldId = value; }
    }

    private int m_iFldIndex;
    public int FldIndex
    {
        get { return m_iFldIndex; }
        set { m_iFldIndex = value; }
    }

    string m_sFldName;
    public string FldName
    {
        get { return m_sFldName; }
        set { m_sFldName = value; }
    }

    #region implementation-only

    public MbListItemGrid()
    {
    }

    #endregion
}
