/*
 * Maps rows of the ES_MbRangeItem table, read through the ES_v_MbRangeItem view, to MbRangeItem
 * objects and back, and moves items to and from XML. GetObj_ and SetObj_ copy columns between
 * MainTable and an item, and the public read, save and delete methods wrap them in filters and
 * transactions. An item's standard list is loaded, saved and deleted through the
 * MbInventoryListRepository held in list_repo. On XML import and export, field ids are turned into
 * "Table.Field" full names and back through ESRtTables, both for the item and for the field ids
 * kept in its DynamicLayout JSON. Chart and inventory-list child nodes are handed to their own
 * repositories.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.Xml;
using Newtonsoft.Json;

public class MbRangeItemRepository : BOSet
{
    /// <summary>
    /// Created only by the connecting constructor. GetObj_, Save and Delete all call it, so a
    /// repository built with the parameterless constructor must not reach those paths.
    /// </summary>
    MbInventoryListRepository list_repo = null;
    /// <summary>
    /// Declares the columns that GetObj_ and SetObj_ read and write by name. The key, ItemId, gets
    /// its value from the SysIdMbRangeItemId sequence. Several columns carry a trailing true flag:
    /// RttId, BaseType, HeadMark, NotNull, StdId, StdType, FldName and DataType.
    /// </summary>
    protected override void Init_()
    {
        this.MainTable.SetTableName("ES_MbRangeItem", "ES_v_MbRangeItem", "", "", "");
        this.MainTable.AddField("ItemId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMbRangeItemId);
        this.MainTable.AddField("RangeId", ESDataTypes.Int);
        this.MainTable.AddField("RtfId", ESDataTypes.Int);
        this.MainTable.AddField("Title", ESDataTypes.String);
        this.MainTable.AddField("Expand", ESDataTypes.Int);
        this.MainTable.AddField("FldOrder", ESDataTypes.Int);
        // RttId, BaseType, FldName and DataType are read by GetObj_ but never written by SetObj_.
        // HeadMark, NotNull, StdId and StdType are both read and written.
        this.MainTable.AddField("RttId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("ListId", ESDataTypes.Int);
        this.MainTable.AddField("Style", ESDataTypes.String);
        this.MainTable.AddField("TitleStyle", ESDataTypes.String);
        this.MainTable.AddField("Attrs", ESDataTypes.String);
        this.MainTable.AddField("UpdTime", ESDataTypes.DateTime);
        this.MainTable.AddField("OnlyCamera", ESDataTypes.Int);
        this.MainTable.AddField("BaseType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("Hidden", ESDataTypes.Int);
        this.MainTable.AddField("ColSpan", ESDataTypes.Int);
        this.MainTable.AddField("InputStyle", ESDataTypes.String);
        this.MainTable.AddField("DynamicLayout", ESDataTypes.String);
        this.MainTable.AddField("HideLabel", ESDataTypes.Int);
        this.MainTable.AddField("FontSize", ESDataTypes.Int);
        this.MainTable.AddField("HeadMark", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("NotNull", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);

        this.MainTable.AddField("StdId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("StdType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("FldName", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);

        this.MainTable.AddField("ShowType", ESDataTypes.Int);
        this.MainTable.AddField("DataType", ESDataTypes.String, "", "", 0, false, CESEnum_SysId.none, true);
        this.MainTable.AddField("ChartId",  ESDataTypes.Int);
        this.MainTable.AddField("SwitchOpt", ESDataTypes.String);
        this.MainTable.AddField("TAOpt", ESDataTypes.String);
        this.MainTable.AddField("StyleFactor", ESDataTypes.String);
    }

    public MbRangeItemRepository() {
        Init_();
    }   
    /// <summary>
    /// Chains to the parameterless constructor so the columns exist before Connect is called.
    /// </summary>
    public MbRangeItemRepository(CESTypeConnState conn) : this() {
        Connect(conn);
        this.list_repo = new MbInventoryListRepository(conn, false);
    }
    /// <summary>
    /// Builds one item from record idx of the last query, so a GetList or GetOne call must come
    /// first. When ListId is non-zero it also loads the linked standard list, which costs one extra
    /// query per item.
    /// </summary>
    MbRangeItem GetObj_(int idx = 0) {
        var item = new MbRangeItem();
        
        item.ItemId = MainTable.GetFldValue<int>("ItemId", idx, false);
        item.RangeId = MainTable.GetFldValue<int>("RangeId", idx, false);
        item.RtfId = MainTable.GetFldValue<int>("RtfId", idx, false);
        item.Title = MainTable.GetFldValue<string>("Title", idx, false);
        item.FldOrder = MainTable.GetFldValue<int>("FldOrder", idx, false);
        item.RttId = MainTable.GetFldValue<int>("RttId", idx, false);

        item.OnlyCamera = MainTable.GetFldValue<int>("OnlyCamera", idx, false);
        item.BaseType = MainTable.GetFldValue<int>("BaseType", idx, false);

        item.ListId = MainTable.GetFldValue<int>("ListId", idx, false);
        if (item.ListId != 0)
        {
            item.StdList = list_repo.GetOne(item.ListId);
        }
        item.Style = MainTable.GetFldValue<string>("Style", idx, false);
        item.Attrs = MainTable.GetFldValue<string>("Attrs", idx, false);
        item.Hidden = MainTable.GetFldValue<int>("Hidden", idx, false);
        item.ColSpan = MainTable.GetFldValue<int>("ColSpan", idx, false);
        item.InputStyle = MainTable.GetFldValue<string>("InputStyle", idx, false);
        item.DynamicLayout = MainTable.GetFldValue<string>("DynamicLayout", idx, false);
        item.HideLabel = MainTable.GetFldValue<int>("HideLabel", idx, false);
        item.HeadMark = MainTable.GetFldValue<int>("HeadMark", idx, false);

        // The column is an int. Only 1 maps to true, and SetObj_ writes it back as 1 or 0.
        item.NotNull = MainTable.GetFldValue<int>("NotNull", idx, false) == 1;

        item.StdId = MainTable.GetFldValue<int>("StdId", idx, false);
        // Raw ints are cast straight to enums, so values outside the enum are kept as they are and
        // no error is raised.
        item.StdType = (CESEnum_StdType)MainTable.GetFldValue<int>("StdType", idx, false);
        item.fldAliasOrName = MainTable.GetFldValue<string>("FldName", idx, false);

        item.ShowType = (Enum_MbInventoryItemAdvShowType)MainTable.GetFldValue<int>("ShowType", idx, false);
        item.DataType = MainTable.GetFldValue<string>("DataType", idx, false);

        item.ChartId = MainTable.GetFldValue<int>("ChartId", idx, false);
        item.SwitchOpt = MainTable.GetFldValue<string>("SwitchOpt", idx, false);
        item.TAOpt = MainTable.GetFldValue<string>("TAOpt", idx, false);
        item.StyleFactor = MainTable.GetFldValue<string>("StyleFactor", idx, false);
      
        return item;
    }
    /// <summary>
    /// Copies the writable item fields into the current MainTable record; ItemId is copied as well.
    /// StdList is not written here; Save stores it first and copies the new ListId into x.
    /// </summary>
    void SetObj_(MbRangeItem x)
    {
        MainTable.SetFldValue("ItemId", x.ItemId);
        MainTable.SetFldValue("RangeId", x.RangeId);
        MainTable.SetFldValue("RtfId", x.RtfId);
        MainTable.SetFldValue("Title", x.Title);
        MainTable.SetFldValue("FldOrder", x.FldOrder);

        MainTable.SetFldValue("OnlyCamera", x.OnlyCamera);
        MainTable.SetFldValue("ListId", x.ListId);
        MainTable.SetFldValue("Style", x.Style);
        MainTable.SetFldValue("Attrs", x.Attrs);
        MainTable.SetFldValue("Hidden", x.Hidden);
        MainTable.SetFldValue("ColSpan", x.ColSpan);
        MainTable.SetFldValue("InputStyle", x.InputStyle);
        MainTable.SetFldValue("DynamicLayout", x.DynamicLayout);
        MainTable.SetFldValue("HideLabel", x.HideLabel);
        MainTable.SetFldValue("HeadMark", x.HeadMark);
        MainTable.SetFldValue("NotNull", x.NotNull ? 1 : 0);

        MainTable.SetFldValue("StdId", x.StdId);
        MainTable.SetFldValue("StdType", x.StdType);

        MainTable.SetFldValue("ShowType", x.ShowType);
        MainTable.SetFldValue("ChartId", x.ChartId);
        MainTable.SetFldValue("SwitchOpt", x.SwitchOpt);
        MainTable.SetFldValue("TAOpt", x.TAOpt);
        MainTable.SetFldValue("StyleFactor", x.StyleFactor);
    }

    

    /// <summary>
    /// 根据功能id查数据
    /// 不存在ESS_MbInvetories 和 rt表返回,存在相应的表信息也会存在并用 _错误标识 标示
    /// </summary>
    /// <param name="rangeId"></param>
    /// <returns></returns>
    public List<MbRangeItem> GetAll(int rangeId) 
    {
        var ret = new List<MbRangeItem>();
        // Clears earlier values and filters so that a filter left over from another call cannot
        // narrow this query.
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("RangeId", rangeId);
        // On a query failure the error is copied to this repository and null is returned. An empty
        // result gives an empty list.
        if (!MainTable.GetList())
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }
        // No sort order is given here, unlike the string overload, so items come back in whatever
        // order the query returns them.
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            ret.Add(GetObj_(i));
        }
        return ret;
    }


    /// <summary>
    /// 根据rangeId获取所有sort排序的子结构
    /// </summary>
    /// <param name="rangeId"></param>
    /// <returns></returns>
    public List<MbRangeItem> GetAll(string rangeIds)
    {
        var ret = new List<MbRangeItem>();
        this.ClearValuesAndFilter();
        // rangeIds is a comma-separated id list, for example "4,9". This loads the items of many
        // ranges in one query, sorted by FldOrder.
        this.MainTable.SetFilterIn("RangeId", rangeIds);
        if (!MainTable.GetList(false, "", "FldOrder"))
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            ret.Add(GetObj_(i));
        }
        return ret;
    }

    

    /// <summary>
    /// 获取一条范围项子结构
    /// </summary>
    /// <param name="itemId"></param>
    /// <returns></returns>
    public MbRangeItem GetOne(int itemId)
    {
        var ret = new MbRangeItem();
        this.ClearValuesAndFilter();
        this.MainTable.SetFilter("ItemId",itemId);
        // A missing item and a query error both return null, with the error kept in ErrInfo.
        if (!MainTable.GetOne())
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }

        ret = GetObj_(0);
  
        return ret;
    }

    public bool Save(MbRangeItem x) 
    {
        bool isLocalTrans = false;
        try
        {
            // isLocalTrans tells whether this call opened the transaction. CommitTrans and
            // EndTrans use it, so the work can join a transaction that an outer caller already
            // opened.
            BeginTrans(ref isLocalTrans);
            this.ClearValuesAndFilter();
            // The list is saved before the item so that the list's id, new or existing, can be
            // written into the item's ListId column.
            if (x.StdList != null) {
                var list1 = x.StdList;
                if (!list_repo.Save(list1)) {
                    this.SetErr(list_repo.ErrInfo);
                    // Returning false here ends in EndTrans without a commit, so the list save is
                    // not committed.
                    return false;
                }
                x.ListId = list1.ListId;
            }

            this.SetObj_(x);

            // The last argument is true when ItemId is 0, which separates new items from existing
            // ones.
            if (!MainTable.Add2DB(-1, "", false, -1, false, x.ItemId == 0))
            {
                this.SetErr(MainTable.ErrInfo);
                return false;
            }
                       
            return CommitTrans(ref isLocalTrans);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbRangeItemRepository.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            // Runs on every path, including early returns and exceptions, so a transaction opened
            // here is always ended.
            EndTrans(isLocalTrans);
        }
    }
   
    public bool Delete(MbRangeItem x) 
    {
        bool isLocal = false;

        try
        {
            this.BeginTrans(ref isLocal);

            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("ItemId", x.ItemId);
            // The item row is deleted first. Then its standard list is deleted, but only when
            // ListId is non-zero; a failure in either step returns before the commit.
            if (!MainTable.Delete())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            if (x.ListId != 0 && !list_repo.Delete(x.ListId))
            {
                SetErr(list_repo.ErrInfo);
                return false;
            }

            return this.CommitTrans(ref isLocal);

        }
        catch (Exception ex)
        {
            this.SetErr("Error in MbRangeItemRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            this.EndTrans(isLocal);
        }
    }

    /** not used*/
    protected override void GetBO_()
    {
    }

    /** not used*/
    protected override void SetBO_()
    {
    }

    /// <summary>
    /// Appends one item to items for each MbRangeItem child element. A null node counts as success.
    /// Children with other names are skipped, and the first child that fails to import stops the
    /// loop with false. Items already added stay in the list.
    /// </summary>
    public bool FromXml(XmlElement node, ESRtTables rtts, ref List<MbRangeItem> items) {
        if (node == null) {
            return true;
        }
        foreach (XmlElement node1 in node.ChildNodes) {
            if (node1.Name == "MbRangeItem") {
                var item1 = _FromXml(node1, rtts);
                if (item1 == null) return false;
                items.Add(item1);
            }
        }
        return true;
    }
    public MbRangeItem _FromXml(XmlElement node, ESRtTables rtts) {
        // ItemId and RangeId are set to 0 below, so every imported item is a new record, and the
        // caller is left to set its range.
        int rttId = 0, rtfId = 0;
        var fullName = node.GetAttribute("FullName");
        // FullName has the form "Table.Field". Both parts are resolved to ids, but only the field
        // id is kept in RtfId; if nothing is found it stays 0.
        if (!string.IsNullOrEmpty(fullName)) {
            rtts.FindRtfsByFullName(fullName.Split('.')[0], fullName.Split('.')[1], ref rttId, ref rtfId);
        }
        var item = new MbRangeItem();
        item.ItemId = 0;
        item.RangeId = 0;
        item.RtfId = rtfId;
        item.Title = node.GetAttribute("Title");
        item.FldOrder = int.Parse(node.GetAttribute("FldOrder"));
        item.Style = node.GetAttribute("Style");
        item.Attrs = node.GetAttribute("Attrs");
        // The attributes from OnlyCamera through ChartId are read only when a ChartId attribute is
        // present. Each int attribute read here then must exist and parse, because GetAttribute
        // returns an empty string for a missing attribute and int.Parse rejects it.
        if (node.HasAttribute("ChartId")) {
            item.OnlyCamera = int.Parse(node.GetAttribute("OnlyCamera"));
            item.Hidden = int.Parse(node.GetAttribute("Hidden"));
            item.ColSpan = int.Parse(node.GetAttribute("ColSpan"));
            item.InputStyle = node.GetAttribute("InputStyle");
            // Both of these input styles are stored as "picker". MbRangeItemToXml applies the same
            // mapping on export.
            if (item.InputStyle == "autoComplete" || item.InputStyle == "selectFilter") {
                item.InputStyle = "picker";
            }
            item.DynamicLayout = node.GetAttribute("DynamicLayout");
            if (!string.IsNullOrEmpty(item.DynamicLayout)) {
                var dynamicFids = "";
                var layout = JsonConvert.DeserializeObject<List<DynamicLayout>>(item.DynamicLayout);
                foreach (var d in layout) {
                    // The ids are reset for each layout entry and for each hidden field, so a name
                    // that cannot be resolved yields "0.0" rather than the previous entry's ids.
                    rtfId = 0;
                    rttId = 0;
                    dynamicFids = "";
                    if (!string.IsNullOrEmpty(d.FidName)) {
                        rtts.FindRtfsByFullName(d.FidName.Split('.')[0], d.FidName.Split('.')[1], ref rttId, ref rtfId);
                    }
                    // Fid becomes "rttId.rtfId". For example, a FidName "Order.Amount" that
                    // resolves to table 3, field 7 gives "3.7".
                    d.Fid = rttId + "." + rtfId;
                    // HiddenFldNames is comma separated. Each name is resolved and appended to
                    // dynamicFids, so "A.B,A.C" resolving to 3.7 and 3.8 produces the list "3.7"
                    // and "3.8". An empty HiddenFldNames still passes one "0.0" entry.
                    foreach (var f in d.HiddenFldNames.Split(',')) {
                        rtfId = 0;
                        rttId = 0;
                        if (!string.IsNullOrEmpty(f)) {
                            rtts.FindRtfsByFullName(f.Split('.')[0], f.Split('.')[1], ref rttId, ref rtfId);
                        }
                        Pubfunc.f_appItemToList(rttId + "." + rtfId, ref dynamicFids, ",");
                    }
                    d.HiddenFlds = dynamicFids;
                    // After the ids are built, the commas in the stored names are replaced by two
                    // spaces.
                    d.HiddenFldNames = d.HiddenFldNames.Replace(",", "  ");
                }
                // The rewritten layout, now carrying ids for this database, replaces the imported
                // JSON.
                item.DynamicLayout = JsonConvert.SerializeObject(layout);
            }
            item.HideLabel = int.Parse(node.GetAttribute("HideLabel"));
            item.ShowType = (Enum_MbInventoryItemAdvShowType)int.Parse(node.GetAttribute("ShowType"));
            item.ChartId = int.Parse(node.GetAttribute("ChartId"));
            // A non-zero ChartId only marks that an MbCharts child exists. The chart is imported
            // as a new record, and its new id replaces the id taken from the XML.
            if (item.ChartId != 0) {
                var charts1 = (XmlElement)node.SelectSingleNode("MbCharts");
                var charts_repo = new MbChartRepository(this.st);
                int chartId1 = 0;
                if (!charts_repo.FromXml(charts1, rtts, 0, ref chartId1)) {
                    this.SetErr(charts_repo.ErrInfo);
                    // A chart import failure returns null, which FromXml turns into false.
                    return null;
                }
                item.ChartId = chartId1;
            }
        }
        item.SwitchOpt = node.GetAttribute("SwitchOpt");
        item.TAOpt = node.GetAttribute("TAOpt");

        // The list is imported only when a standard list named by StdName exists here. If it does
        // not, StdList stays null and the item imports without a list.
        if (node.SelectSingleNode("MbInventoryList") != null) {
            string stdName = node.GetAttribute("StdName");
            ESStdListRepo stds = new ESStdListRepo();
            stds.Connect(this.st);
            ESStdList std = stds.GetOne(stdName);
            if (std != null) {
                var _list = (XmlElement)node.SelectSingleNode("MbInventoryList");
                // This local repository shadows the field of the same name and is used only to
                // parse the list node. The list is stored later, when Save receives the item.
                var list_repo = new MbInventoryListRepository(this.st, false);
                item.StdList = list_repo.FromXml(_list, std);
            }
        }
        return item;
    }
    internal string ToXml(List<MbRangeItem> items, ESRtTables rtts) {
        try {
            // An empty item list gives an empty string rather than an empty MbRangeItems element.
            if (items.Count == 0) return "";
            var xml = new XmlDocument();
            var root = xml.CreateElement("MbRangeItem");
            XmlElement _item;
            var mbRangeItems = xml.CreateElement("MbRangeItems");
            foreach (var item in items) {
                // Each item's XML is loaded into the same document and its root is then moved
                // under MbRangeItems. Reloading replaces only the document's own content, not the
                // nodes already moved.
                xml.LoadXml(MbRangeItemToXml(item, rtts));
                _item = xml.DocumentElement;
                mbRangeItems.AppendChild(_item);
            }
            root.AppendChild(mbRangeItems);
            // Returns the inner XML of the temporary wrapper, which is the
            // "<MbRangeItems>...</MbRangeItems>" markup itself.
            return root.InnerXml;
        }
        catch (Exception ex) {
            throw ex;
        }
    }
    /// <summary>
    /// Export counterpart of _FromXml: ids are turned back into full names. The passed item is
    /// changed in place, since its DynamicLayout and InputStyle are rewritten.
    /// </summary>
    string MbRangeItemToXml(MbRangeItem item, ESRtTables rtts) {
        var fullName = rtts.FindFldFullName(item.RtfId);

        if (!string.IsNullOrEmpty(item.DynamicLayout)) {
            var layout = JsonConvert.DeserializeObject<List<DynamicLayout>>(item.DynamicLayout);
            int fid;
            string fids = "";
            foreach (var l in layout) {
                fids = "";
                // Only the part after the dot is used. For example, a Fid of "3.7" looks up field
                // 7; the table id is not needed to find a full name.
                fid = int.Parse(l.Fid.Split('.')[1]);
                l.FidName = rtts.FindFldFullName(fid);
                // Each "table.field" entry in HiddenFlds is turned into a full name, giving a
                // comma-separated name list in HiddenFldNames, which is what _FromXml expects.
                foreach (var fid1 in l.HiddenFlds.Split(',')) {
                    fid = int.Parse(fid1.Split('.')[1]);
                    Pubfunc.f_appItemToList(rtts.FindFldFullName(fid), ref fids, ",");
                }
                l.HiddenFldNames = fids;
            }
            item.DynamicLayout = JsonConvert.SerializeObject(layout);
        }

        var xmlDoc = new XmlDocument();
        var node = xmlDoc.CreateElement("MbRangeItem");
        if (item.InputStyle == "autoComplete" || item.InputStyle == "selectFilter") {
            item.InputStyle = "picker";
        }
        node.SetAttribute("FullName", fullName);
        node.SetAttribute("Title", item.Title);
        node.SetAttribute("FldOrder", item.FldOrder.ToString());
        node.SetAttribute("Style", item.Style);
        node.SetAttribute("Attrs", item.Attrs);
        node.SetAttribute("OnlyCamera", item.OnlyCamera.ToString());
        node.SetAttribute("Hidden", item.Hidden.ToString());
        node.SetAttribute("ColSpan", item.ColSpan.ToString());
        node.SetAttribute("InputStyle", item.InputStyle);
        node.SetAttribute("DynamicLayout", item.DynamicLayout);
        node.SetAttribute("HideLabel", item.HideLabel.ToString());
        node.SetAttribute("ShowType", ((int)item.ShowType).ToString());
        node.SetAttribute("ChartId", item.ChartId.ToString());
        node.SetAttribute("SwitchOpt", item.SwitchOpt);
        node.SetAttribute("TAOpt", item.TAOpt);
        // StdName and the list XML are written only when the item's field is a stdList field and
        // the list can be loaded. Otherwise nothing is appended, and on import the item gets no
        // list.
        if (item.ListId != 0) {
            var inner_xml1 = "";
            var fld = rtts.FindFld(item.RtfId);
            if (fld != null && fld.StdType == CESEnum_StdType.stdList) {
                var stdName = fld.StdName;
                node.SetAttribute("StdName", stdName);
                var list_repo1 = new MbInventoryListRepository(this.st, true);
                var list1 = list_repo1.GetOne(item.ListId);
                if (list1 != null) {
                    var stds1 = new ESStdListRepo();
                    stds1.Connect(this.st);
                    var std1 = stds1.GetOne(stdName);
                    inner_xml1 = list1.ToXml(std1);
                }
            }
            // Child XML is appended as markup text, so the list and chart nodes become children of
            // the MbRangeItem element; _FromXml reads them back from there.
            node.InnerXml += inner_xml1;
        }

        // The chart is written as a child node for _FromXml to re-import; the ChartId attribute
        // above only signals that the node exists.
        if (item.ChartId != 0) {
            var chart_repo = new MbChartRepository(this.st);
            node.InnerXml += chart_repo.ToXml(item.ChartId, rtts);
        }

        return node.OuterXml;
    }
}
