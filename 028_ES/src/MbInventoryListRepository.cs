/*
 * Builds MbInventoryList objects from XML list-layout elements. The first FromXml resolves each
 * "table.field" full name through the runtime tables into a field ID. It fills the list's display
 * settings and its MbInventoryItem and MbInventoryItemAdv children, then saves the whole graph
 * through Save and reports the saved ID. The second FromXml resolves names against a standard
 * list's fields instead. It reads only the title field, the layout settings and the items, and
 * returns the object unsaved.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using System.Xml;

using CLDBCommon;
using System.Data.OleDb;
using Newtonsoft.Json.Linq;

/// <summary>
/// Repository of MbInventoryList
/// </summary>
public partial class MbInventoryListRepository : BOSet
{
    /// <summary>
    /// Child repository for item rows; only the connection constructor assigns it, so any path that
    /// reaches items needs that constructor.
    /// </summary>
    MbInventoryItemRepository fpi;// MbInventoryItem
    /// <summary>
    /// Child repository for advanced item rows, assigned alongside the item repository.
    /// </summary>
    MbInventoryItemAdvRepository fpj;// MbInventoryItemAdv

    /// <summary>
    /// 从XML节点中加载信息
    /// 钩子函数PStr_Repository_FromXml_方法中调用的函数,不可删除
    /// </summary>
    /// <param name="node"></param>
    /// <param name="rtts"></param>
    /// <returns></returns>
    public bool FromXml(XmlElement node, ESRtTables rtts, ref int listId)
    {
        // A missing element counts as success: nothing is saved and listId keeps its incoming
        // value.
        if (node == null) return true;
        int rtId, fldId;
        string fn;
        //当前记录
        MbInventoryList bo = new MbInventoryList();
        // Zero here; Save chooses insert or update from ExistsInDB, and an inserted list gets its
        // ID from the system ID generator.
        bo.ListId = 0;
        // ShowType is required: a missing attribute yields an empty string, which int.Parse
        // rejects with an exception.
        bo.ShowType = (Enum_MbInventoryShowType)int.Parse(node.GetAttribute("ShowType"));
        fn = node.GetAttribute("TitleFldFullName");
        // Both IDs are reset before each lookup, so an empty or unresolved name leaves the field
        // ID at 0 rather than the previous lookup's value.
        rtId = 0; fldId = 0;
        if (!String.IsNullOrEmpty(fn))
        {
            // A full name such as "Orders.Amount" is split into table "Orders" and field "Amount",
            // and the lookup writes both IDs by reference; a name without a dot throws on the
            // second index.
            rtts.FindRtfsByFullName(fn.Split('.')[0], fn.Split('.')[1], ref rtId, ref fldId);
        }
        bo.TitleFldId = fldId;
        fn = node.GetAttribute("IconFldFullName");
        rtId = 0; fldId = 0;
        if (!String.IsNullOrEmpty(fn))
        {
            rtts.FindRtfsByFullName(fn.Split('.')[0], fn.Split('.')[1], ref rtId, ref fldId);
        }
        bo.IconFldId = fldId;
        fn = node.GetAttribute("LocFldFullName");
        rtId = 0; fldId = 0;
        if (!String.IsNullOrEmpty(fn))
        {
            rtts.FindRtfsByFullName(fn.Split('.')[0], fn.Split('.')[1], ref rtId, ref fldId);
        }
        bo.LocFldId = fldId;
        // Optional layout attributes are parsed only when present, so absent ones keep the
        // object's defaults.
        if (node.HasAttribute("FldTitlePos"))
        {
            bo.FldTitlePos = (Enum_RangeFldTitlePos)int.Parse(node.GetAttribute("FldTitlePos"));
        }
        if (node.HasAttribute("ColNumEachRow"))
        {
            bo.ColNumEachRow = int.Parse(node.GetAttribute("ColNumEachRow"));
        }
        if (node.HasAttribute("MultiFldArrange"))
        {
            bo.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)int.Parse(node.GetAttribute("MultiFldArrange"));
        }
        if (node.HasAttribute("ContainTitle"))
        {
            // Only the value 1 gives true; 0, 2 or any other number gives false.
            bo.ContainTitle = int.Parse(node.GetAttribute("ContainTitle")) == 1;
        }
        //从表   
        List<MbInventoryItem> items = new List<MbInventoryItem>();
        bo.Items = items;
        XmlElement node_item;
        node_item = (XmlElement)node.SelectSingleNode("MbInventoryItems");
        if (node_item != null)
        {
            foreach (XmlElement node_item2 in node_item.ChildNodes)
            {
                if (node_item2.Name != "MbInventoryItem") continue;
                var item = new MbInventoryItem();
                // The item is appended before its name is resolved, so an unresolved name still
                // leaves an item with unset values in the list.
                items.Add(item);
                fn = node_item2.GetAttribute("FullName");
                rtId = 0; fldId = 0;
                if (!String.IsNullOrEmpty(fn))
                {
                    rtts.FindRtfsByFullName(fn.Split('.')[0], fn.Split('.')[1], ref rtId, ref fldId);
                }
                // Both the table ID and the field ID must be non-zero before the item's values are
                // filled in.
                if (rtId != 0 && fldId != 0)
                {
                    item.ItemId = 0;
                    item.ListId = 0;
                    item.FldId = fldId;
                    // Save overwrites this value, renumbering items 1, 2, 3 in list order.
                    item.OrdNum = int.Parse(node_item2.GetAttribute("OrdNum"));
                    item.SysVar = node_item2.GetAttribute("SysVar");
                    // An absent or empty UseType maps to enum value 0.
                    item.UseType = (Enum_MbFldUseType)(!String.IsNullOrEmpty(node_item2.GetAttribute("UseType"))
                        ? int.Parse(node_item2.GetAttribute("UseType")) : 0);
                }
            }
        }
        //从表 
        List<MbInventoryItemAdv> itemAdvs = new List<MbInventoryItemAdv>();
        bo.ItemAdvs = itemAdvs;
        XmlElement node_itemAdv;
        node_itemAdv = (XmlElement)node.SelectSingleNode("MbInventoryItemAdvs");
        if (node_itemAdv != null)
        {
            foreach (XmlElement node_itemAdv2 in node_itemAdv.ChildNodes)
            {
                if (node_itemAdv2.Name != "MbInventoryItemAdv") continue;
                MbInventoryItemAdv itemAdv = new MbInventoryItemAdv();
                itemAdvs.Add(itemAdv);
                fn = node_itemAdv2.GetAttribute("FullName");
                rtId = 0; fldId = 0;
                if (!String.IsNullOrEmpty(fn))
                {
                    rtts.FindRtfsByFullName(fn.Split('.')[0], fn.Split('.')[1], ref rtId, ref fldId);
                }
                if (rtId != 0 && fldId != 0)
                {
                    itemAdv.ItemId = 0;
                    itemAdv.ListId = 0;
                    itemAdv.FldId = fldId;
                    // Unlike UseType on items, every numeric attribute here is required and parsed
                    // with int.Parse.
                    itemAdv.OrdNum = int.Parse(node_itemAdv2.GetAttribute("OrdNum"));
                    itemAdv.ShowType = (Enum_MbInventoryItemAdvShowType)int.Parse(node_itemAdv2.GetAttribute("ShowType"));
                    itemAdv.Title = node_itemAdv2.GetAttribute("Title");
                    itemAdv.FontSize = int.Parse(node_itemAdv2.GetAttribute("FontSize"));
                    itemAdv.ColSpan = int.Parse(node_itemAdv2.GetAttribute("ColSpan"));
                    itemAdv.HideLabel = int.Parse(node_itemAdv2.GetAttribute("HideLabel"));
                    itemAdv.Align = node_itemAdv2.GetAttribute("Align");
                    itemAdv.SysVar = node_itemAdv2.GetAttribute("SysVar");
                    itemAdv.Style = node_itemAdv2.GetAttribute("Style");
                }
            }
        }
        // Save writes the list and both child sets in one transaction; listId changes only on
        // success and, after an insert, holds the generated ID.
        bool ret = Save(bo);
        if (ret) listId = bo.ListId;
        return ret;
    }

    /// <summary>
    /// 从XML节点中加载信息
    /// </summary>
    /// <param name="node"></param>
    /// <param name="stdList">标准列表对象模板信息</param>
    /// <returns></returns>
    public MbInventoryList FromXml(XmlElement node, ESStdList stdList)
    {
        //当前记录
        MbInventoryList bo = new MbInventoryList();
        // Pubfunc.GetAttrInt reads the integer attributes, with an explicit default of 0 for the
        // optional layout settings.
        bo.ShowType = (Enum_MbInventoryShowType)Pubfunc.GetAttrInt(node, "ShowType");
        string fn = node.GetAttribute("TitleFldFullName");
        if (!String.IsNullOrEmpty(fn))
        {
            // Matching compares the whole full name with FldName, without splitting on a dot.
            var fld = stdList.Flds.Find(x => x.FldName == fn);
            if (fld != null)
            {
                bo.TitleFldId = fld.FldId;
            }
        }
        bo.FldTitlePos = (Enum_RangeFldTitlePos)Pubfunc.GetAttrInt(node, "FldTitlePos", 0);
        bo.ColNumEachRow = Pubfunc.GetAttrInt(node, "ColNumEachRow", 0);
        bo.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)Pubfunc.GetAttrInt(node, "MultiFldArrange", 0);
        bo.ContainTitle = Pubfunc.GetAttrInt(node, "ContainTitle", 0) == 1;

        //从表   
        XmlElement node_item;
        node_item = (XmlElement)node.SelectSingleNode("MbInventoryItems");
        if (node_item != null)
        {
            foreach (XmlElement node_item2 in node_item.ChildNodes)
            {
                if (node_item2.Name != "MbInventoryItem") continue;
                MbInventoryItem item = new MbInventoryItem();
                // Added before matching, so an unmatched name leaves an item with unset values.
                bo.Items.Add(item);
                fn = node_item2.GetAttribute("FullName");
                var fld = stdList.Flds.Find(x => x.FldName == fn);
                if (fld != null)
                {
                    item.FldId = fld.FldId;
                    item.OrdNum = int.Parse(node_item2.GetAttribute("OrdNum"));
                    item.SysVar = node_item2.GetAttribute("SysVar");
                    item.UseType = (Enum_MbFldUseType)Pubfunc.GetAttrInt(node_item2, "UseType", 0);
                }
            }
        }
        // Nothing is saved here; this overload reads neither the icon and background field IDs nor
        // advanced items.
        return bo;
    }
}
