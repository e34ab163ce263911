/*
 * Holds a mobile inventory list's layout settings and its field rows, turns them into an XML
 * fragment, and stores the rows in two database tables. MbInventoryList carries the display
 * options plus two row collections, Items and ItemAdvs. An MbList converts into it implicitly,
 * filling only ListId and Items. Its ToXml overloads resolve each field id to a name, through
 * runtime tables or through a std list's fields, and return the root element's OuterXml. The two
 * repositories bind MainTable to a table and a view, read one ListId's rows in OrdNum order, and
 * insert, delete, reset and clear rows, wrapping each write in BeginTrans, CommitTrans and
 * EndTrans. ResetOrdNum zeroes every OrdNum of a list and Clear deletes only zero-OrdNum rows, so
 * calling them in that order removes the rows not renumbered in between.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace n
{
    /// <summary>
    /// Layout settings for one inventory list. The XML writers read ShowType, the three field ids,
    /// FldTitlePos, ColNumEachRow, MultiFldArrange, ContainTitle and the row lists; SysVar and
    /// ListId_0 are never written out.
    /// </summary>
    public class MbInventoryList: BOItem
    {
        public int ListId { get; set; }
        /// <summary>
        /// Copy of ListId taken when RefreshByDB_ runs, so it keeps the id as loaded even if ListId
        /// is changed afterwards.
        /// </summary>
        public int ListId_0 { get; set; }
        public Enum_MbInventoryShowType ShowType { get; set; }
        /// <summary>
        /// Field ids here are turned into names only inside ToXml. With the std-list overload only
        /// TitleFldId is looked up, and the icon and location names are written empty.
        /// </summary>
        public int TitleFldId { get; set; }
        public int IconFldId { get; set; }
        public int LocFldId{ get; set; }
        public Enum_RangeFldTitlePos FldTitlePos{ get; set; }
        public int ColNumEachRow{ get; set; }
        /// <summary>
        /// Both row lists start empty rather than null, so ToXml can loop over them without a null
        /// check. An empty list still yields its empty container element.
        /// </summary>
        public List<MbInventoryItem> Items = new List<MbInventoryItem>();
        public string SysVar{ get; set; }
        /// <summary>
        /// Only the runtime-table ToXml writes these rows. The implicit MbList conversion and the
        /// std-list ToXml leave them out.
        /// </summary>
        public List<MbInventoryItemAdv> ItemAdvs = new List<MbInventoryItemAdv>();
        public Enum_MbInventoryMultiFldArrange MultiFldArrange{ get; set; }
        public bool ContainTitle{ get; set; }

        /// <summary>A range item's std list as the mobile layout designer posts it (ESFormDesigner's MbList): its id and its fields.</summary>
        public static implicit operator MbInventoryList(MbList list)
        {
            // A null source maps to null. Only ListId and Items are copied. Each MbListItem
            // becomes one MbInventoryItem keeping its id, list, field, tab and SysVar, in source
            // order. OrdNum and UseType stay at their defaults, as does every display setting of
            // the list.
            if (list == null) return null;
            MbInventoryList x = new MbInventoryList { ListId = list.ListId };
            foreach (MbListItem i in list.Items)
                x.Items.Add(new MbInventoryItem { ItemId = i.ListItemId, ListId = i.ListId, FldId = i.FldId, TabId = i.TabId, SysVar = i.SysVar });
            return x;
        }
        
        internal override void RefreshByDB_()
        {
            // Runs after a load: ListId_0 records the key as it was read, and ExistsInDB marks the
            // object as already stored.
            ListId_0 = ListId;
            ExistsInDB = true;
        }

        /// <summary>
        /// Builds a detached MbInventoryList element. The XmlDocument serves only to create
        /// elements and nothing is appended to it, since only the root element's OuterXml is
        /// returned. Enums are written as their integer values and ContainTitle as "1" or "0". For
        /// example, ShowType with value 2 and ContainTitle true give ShowType="2" and
        /// ContainTitle="1".
        /// </summary>
        internal string ToXml(ESRtTables rtTabls)
        {
            try
            {
                //正文
                //将数据集转换为XML格式
                XmlDocument xmlDoc = new XmlDocument();
                XmlElement list_root = xmlDoc.CreateElement("MbInventoryList");
                list_root.SetAttribute("ShowType", ((int)ShowType).ToString());
                // Each field id becomes the full name that rtTabls reports for it, so the XML
                // carries names rather than ids.
                list_root.SetAttribute("TitleFldFullName", rtTabls.FindFldFullName(TitleFldId));
                list_root.SetAttribute("IconFldFullName", rtTabls.FindFldFullName(IconFldId));
                list_root.SetAttribute("LocFldFullName", rtTabls.FindFldFullName(LocFldId));
                list_root.SetAttribute("FldTitlePos", ((int)FldTitlePos).ToString());
                list_root.SetAttribute("ColNumEachRow", ColNumEachRow.ToString());
                list_root.SetAttribute("MultiFldArrange", ((int)MultiFldArrange).ToString());
                list_root.SetAttribute("ContainTitle", ContainTitle?"1":"0");

                XmlElement items_root = xmlDoc.CreateElement("MbInventoryItems");
                // Rows are written in the order Items holds them. OrdNum is only emitted as an
                // attribute and does not sort anything, so the output keeps whatever order the
                // caller loaded, such as the OrdNum order from GetAll.
                foreach (var item in Items)
                {
                    XmlElement item_x = xmlDoc.CreateElement("MbInventoryItem");
                    item_x.SetAttribute("FullName", rtTabls.FindFldFullName(item.FldId));
                    item_x.SetAttribute("OrdNum", item.OrdNum.ToString());
                    item_x.SetAttribute("SysVar", item.SysVar);
                    item_x.SetAttribute("UseType", ((int)(item.UseType)).ToString());

                    items_root.AppendChild(item_x);
                }
                list_root.AppendChild(items_root);

                XmlElement itemAdvs_root = xmlDoc.CreateElement("MbInventoryItemAdvs");
                // Advanced rows add presentation attributes. HideLabel is an int and is written as
                // its number (1 becomes "1"), whereas ContainTitle maps a bool to "1" or "0".
                foreach (var item in ItemAdvs)
                {
                    XmlElement item_x = xmlDoc.CreateElement("MbInventoryItemAdv");
                    item_x.SetAttribute("FullName", rtTabls.FindFldFullName(item.FldId));
                    item_x.SetAttribute("OrdNum", item.OrdNum.ToString());
                    item_x.SetAttribute("ShowType", ((int)(item.ShowType)).ToString());
                    item_x.SetAttribute("Title", item.Title);
                    item_x.SetAttribute("FontSize", item.FontSize.ToString());
                    item_x.SetAttribute("ColSpan", item.ColSpan.ToString());
                    item_x.SetAttribute("HideLabel", item.HideLabel.ToString());
                    item_x.SetAttribute("Align", item.Align);
                    item_x.SetAttribute("SysVar", item.SysVar);
                    item_x.SetAttribute("Style", item.Style);

                    itemAdvs_root.AppendChild(item_x);
                }
                list_root.AppendChild(itemAdvs_root);

                //正文
                string item_xml = list_root.OuterXml;

                return item_xml;
            }
            catch (Exception e)
            {
                // Any failure during lookup or building propagates to the caller, so no partial
                // XML string is ever returned.
                throw e;
            }
        }

        /// <summary>
        /// Variant for a standard list. Names come from stdList.Flds instead of runtime tables. The
        /// output has the same list attributes and item rows, but no MbInventoryItemAdvs element.
        /// </summary>
        internal string ToXml(ESStdList stdList)
        {
            // Returns FldName of the first Flds entry whose FldId matches, or an empty string when
            // none does. For example, TitleFldId 5 with no entry of id 5 yields
            // TitleFldFullName="".
            string getFullFldName(int fldId)
            {
                var fldInfo = stdList.Flds.Find(v => v.FldId == fldId);
                if (fldInfo == null)
                    return string.Empty;

                return fldInfo.FldName;
            }
            
            try
            {
                //正文
                //将数据集转换为XML格式
                XmlDocument xmlDoc = new XmlDocument();
                XmlElement list_root = xmlDoc.CreateElement("MbInventoryList");
                list_root.SetAttribute("ShowType", ((int)ShowType).ToString());
                list_root.SetAttribute("TitleFldFullName", getFullFldName(TitleFldId));
                // Icon and location fields are not resolved here. Both attributes are written
                // empty, so the element keeps the same attribute set as the other overload.
                list_root.SetAttribute("IconFldFullName", "");
                list_root.SetAttribute("LocFldFullName", "");
                list_root.SetAttribute("FldTitlePos", ((int)FldTitlePos).ToString());
                list_root.SetAttribute("ColNumEachRow", ColNumEachRow.ToString());
                list_root.SetAttribute("MultiFldArrange", ((int)MultiFldArrange).ToString());
                list_root.SetAttribute("ContainTitle", ContainTitle ? "1" : "0");

                XmlElement items_root = xmlDoc.CreateElement("MbInventoryItems");
                foreach (var item in Items)
                {
                    XmlElement item_x = xmlDoc.CreateElement("MbInventoryItem");
                    item_x.SetAttribute("FullName", getFullFldName(item.FldId));
                    item_x.SetAttribute("OrdNum", item.OrdNum.ToString());
                    item_x.SetAttribute("SysVar", item.SysVar);
                    item_x.SetAttribute("UseType", ((int)(item.UseType)).ToString());

                    items_root.AppendChild(item_x);
                }
                list_root.AppendChild(items_root);


                //正文
                string item_xml = list_root.OuterXml;

                return item_xml;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
    }

    /// <summary>
    /// One field row of a list, as kept in ES_MbInventoryItem. The repository fills FldName and
    /// TabId when reading, but its SetBOItem does not write them.
    /// </summary>
    public class MbInventoryItem
    {
        public int ItemId { get; set; }
        public int ListId { get; set; }
        public int FldId { get; set; }
        public int OrdNum { get; set; }
        public string FldName { get; set; }
        public int TabId { get; set; }
        public string SysVar { get; set; }
        public Enum_MbFldUseType UseType { get; set; }

    }

    /// <summary>
    /// Adds per-field presentation settings. It inherits UseType, but the advanced repository
    /// neither reads nor writes that value, and its own ShowType uses a separate enum from the
    /// list's ShowType.
    /// </summary>
    public class MbInventoryItemAdv: MbInventoryItem
    {
        public string Title { get; set; }
        public int FontSize { get; set; }
        //跨列数
        public int ColSpan { get; set; }
        public int HideLabel { get; set; }
        public string Align { get; set; }
        public Enum_MbInventoryItemAdvShowType ShowType { get; set; }
        public string Style { get; set; }
    }

    /// <summary>
    /// Maps MbInventoryItem rows to ES_MbInventoryItem through BOSet's MainTable. The constructor
    /// flag chooses which of two views is bound alongside the table.
    /// </summary>
    public class MbInventoryItemRepository : BOSet
    {
        /// <summary>
        /// Set once in the constructor. It must be assigned before Init_ runs, because Init_ reads
        /// it to pick the view name.
        /// </summary>
        private bool isQuery = false;

        protected override void Init_()
        {
            // The second name depends on isQuery: ES_v_MbInventoryItemForQry when it is true,
            // otherwise ES_v_MbInventoryItem.
            MainTable.SetTableName("ES_MbInventoryItem", isQuery?"ES_v_MbInventoryItemForQry":"ES_v_MbInventoryItem", "", "", "");
            // Only ItemId is tied to a CESEnum_SysId value (SysIdMbInventoryItemId). Every other
            // column passes CESEnum_SysId.none.
            MainTable.AddField("ItemId", (CLDBCommon.ESDataTypes)2, "", "", 0, true, CESEnum_SysId.SysIdMbInventoryItemId, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("ListId", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("FldId", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("OrdNum", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            // FldName and TabId differ from the other columns in one flag. GetBOItem reads them,
            // but SetBOItem never sets them.
            MainTable.AddField("FldName", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("TabId", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            
            MainTable.AddField("SysVar", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("UseType", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            
        }
        /// <summary>
        /// Builds the field layout without connecting. Init_ is called only after isQuery is
        /// stored, so the binding follows the flag.
        /// </summary>
        public MbInventoryItemRepository(bool query_table = false)
        {
            this.isQuery = query_table;
            Init_();
        }

        /// <summary>
        /// Chains to the flag constructor first, so Init_ has bound the table before Connect is
        /// called with the given state.
        /// </summary>
        public MbInventoryItemRepository(CESTypeConnState state, bool query_table = false) : this(query_table)
        {
            Connect(state);
        }

        /// <summary>
        /// Copies record recordIndex of MainTable's current result into a new entity. UseType is
        /// stored as an int and cast back without a range check, so an unknown number becomes an
        /// unnamed enum value.
        /// </summary>
        private MbInventoryItem GetBOItem(int recordIndex = 0)
        {
            //将m_oTableSet.DataBulk表中指定纪录转为BizObjectItem
            MbInventoryItem entity = new MbInventoryItem();
            entity.ItemId = MainTable.GetFldValue<int>("ItemId", recordIndex);
            entity.ListId = MainTable.GetFldValue<int>("ListId", recordIndex);
            entity.FldId = MainTable.GetFldValue<int>("FldId", recordIndex);
            entity.OrdNum = MainTable.GetFldValue<int>("OrdNum", recordIndex);
            entity.FldName = MainTable.GetFldValue<string>("FldName", recordIndex);
            entity.TabId = MainTable.GetFldValue<int>("TabId", recordIndex);
            entity.SysVar = MainTable.GetFldValue<string>("SysVar", recordIndex);
            entity.UseType = (Enum_MbFldUseType)(MainTable.GetFldValue<int>("UseType", recordIndex));
            return entity;
        }

        /// <summary>
        /// Writes x into record recordIndex of MainTable, leaving out FldName and TabId. Save calls
        /// this with index 0 right after ClearValuesAndFilter, so that record is built from x
        /// alone.
        /// </summary>
        private void SetBOItem(MbInventoryItem x, int recordIndex = 0)
        {
            //将x的值赋值给m_oTableSet.DataBulk表中的指定纪录
            MainTable.SetFldValue("ItemId", x.ItemId, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("ListId", x.ListId, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("FldId", x.FldId, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("OrdNum", x.OrdNum, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("SysVar", x.SysVar, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("UseType", (int)(x.UseType), (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            
        }

        /// <summary>
        /// 获取
        /// </summary>
        public List<MbInventoryItem> GetAll(int listId)
        {
            List<MbInventoryItem> entitys = new List<MbInventoryItem>();
            // Clearing first drops the values and filters left by an earlier call on this
            // repository, so only the ListId filter applies.
            ClearValuesAndFilter();
            MainTable.SetFilter("ListId", listId);
            // Rows come back sorted by OrdNum. On failure the table's error is recorded and null
            // is returned. A list with no rows yields an empty list instead, so callers can tell a
            // failure from an empty list.
            if (!MainTable.GetList(orderBy: "OrdNum"))
            {
                SetErr(MainTable.ErrInfo);
                return null;
            }

            // 将m_oTableSet.DataBulk表中的纪录读到集合中
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                // Each index from 0 to RecordNum-1 becomes one entity, which keeps the OrdNum
                // order.
                MbInventoryItem item = GetBOItem(i);
                entitys.Add(item);
            }

            return entitys;
        }

        /// <summary>
        /// 保存
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public bool Save(MbInventoryItem x)
        {
            // bTrans is passed by ref to BeginTrans and CommitTrans. The finally block hands its
            // final value to EndTrans on every exit, including the early false return and the
            // catch.
            bool bTrans = false;
            try
            {
                BeginTrans(ref bTrans);
                ClearValuesAndFilter();
                SetBOItem(x, 0);

                
                // If the insert fails, Save returns false with MainTable's error. CommitTrans is
                // skipped, but EndTrans in finally still runs.
                if (!MainTable.Add2DB(-1, "", false, -1, false))
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                // Exceptions from the try block become a Customed error carrying the message, and
                // Save returns false instead of throwing.
                SetErr("Error in MbInventoryItemRepository.Save: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 删除
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public bool Delete(MbInventoryItem item)
        {
            bool bTrans = false;
            try
            {
                // 开始事务
                BeginTrans(ref bTrans);

                ClearValuesAndFilter();
                // Only the passed item's ItemId is used to pick the row; its other properties are
                // ignored.
                MainTable.SetFilter("ItemId", item.ItemId); // 根据删除条件进行记录过滤

                // 将需要删除的记录从缓存和数据库中删除
                if (!MainTable.Delete())
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in MbInventoryItemRepository.Delete: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 重置顺序号
        /// </summary>
        /// <returns></returns>
        public bool ResetOrdNum(int listId)
        {
            bool bTrans = false;
            try
            {
                BeginTrans(ref bTrans);
                CLDBCommon.cESParams prms = new CLDBCommon.cESParams();
                // Index 0 binds listId to the single positional ? placeholder in the statement
                // below.
                prms.SetInt(0, "ListId", listId);
                // Sets OrdNum to 0 on every row of the list in one statement. The result is
                // CommitTrans's unless an exception occurs. For example, list 7 has rows at OrdNum
                // 1, 2 and 3; after this call all three have 0. If two are given OrdNum 1 and 2
                // again, Clear(7) deletes only the one left at 0.
                m_oDba.ExecQuery(@"update ES_MbInventoryItem set OrdNum=0 where ListId=?", prms);
                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                // SetErr(e) receives the exception itself, whereas Save and Delete build a
                // Customed message.
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 清空列表内容
        /// </summary>
        /// <param name="listId"></param>
        /// <returns></returns>
        public bool Clear(int listId)
        {
            bool bTrans = false;
            try
            {
                BeginTrans(ref bTrans);
                CLDBCommon.cESParams prms = new CLDBCommon.cESParams();
                prms.SetInt(0, "ListId", listId);
                // Deletes only the list's rows whose OrdNum is 0, not the whole list. Rows that
                // carry a nonzero OrdNum are kept.
                m_oDba.ExecQuery(@"delete from ES_MbInventoryItem where ListId=? and OrdNum=0", prms);
                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }
    }


    /// <summary>
    /// Same pattern as MbInventoryItemRepository, applied to ES_MbInventoryItemAdv with the extra
    /// presentation columns. There is no UseType column here.
    /// </summary>
    public class MbInventoryItemAdvRepository : BOSet
    {
        /// <summary>
        /// Must be set before Init_ runs, since Init_ reads it to choose the view.
        /// </summary>
        private bool isQuery = false;

        protected override void Init_()
        {
            // Uses ES_v_MbInventoryItemAdvForQry when isQuery is true, otherwise
            // ES_v_MbInventoryItemAdv.
            MainTable.SetTableName("ES_MbInventoryItemAdv", isQuery ? "ES_v_MbInventoryItemAdvForQry" : "ES_v_MbInventoryItemAdv", "", "", "");
            MainTable.AddField("ItemId", (CLDBCommon.ESDataTypes)2, "", "", 0, true, CESEnum_SysId.SysIdMbInventoryItemAdvId, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("ListId", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("FldId", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("OrdNum", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("FldName", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("TabId", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("Title", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("FontSize", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("ColSpan", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("HideLabel", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("Align", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("ShowType", (CLDBCommon.ESDataTypes)2, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("SysVar", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
            MainTable.AddField("Style", (CLDBCommon.ESDataTypes)1, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        }
        public MbInventoryItemAdvRepository(bool query_table = false)
        {
            this.isQuery = query_table;
            Init_();
        }

        /// <summary>
        /// Runs the flag constructor first, so the table is bound before Connect(state).
        /// </summary>
        public MbInventoryItemAdvRepository(CESTypeConnState state, bool query_table = false) : this(query_table)
        {
            Connect(state);
        }

        /// <summary>
        /// ShowType comes back as an int cast to Enum_MbInventoryItemAdvShowType, and HideLabel
        /// stays an int. The inherited UseType is left at its default.
        /// </summary>
        private MbInventoryItemAdv GetBOItem(int recordIndex = 0)
        {
            //将m_oTableSet.DataBulk表中指定纪录转为BizObjectItem
            MbInventoryItemAdv entity = new MbInventoryItemAdv();
            entity.ItemId = MainTable.GetFldValue<int>("ItemId", recordIndex);
            entity.ListId = MainTable.GetFldValue<int>("ListId", recordIndex);
            entity.FldId = MainTable.GetFldValue<int>("FldId", recordIndex);
            entity.OrdNum = MainTable.GetFldValue<int>("OrdNum", recordIndex);
            entity.FldName = MainTable.GetFldValue<string>("FldName", recordIndex);
            entity.TabId = MainTable.GetFldValue<int>("TabId", recordIndex);
            entity.Title = MainTable.GetFldValue<string>("Title", recordIndex);
            entity.FontSize = MainTable.GetFldValue<int>("FontSize", recordIndex);
            entity.ColSpan = MainTable.GetFldValue<int>("ColSpan", recordIndex);
            entity.HideLabel = MainTable.GetFldValue<int>("HideLabel", recordIndex);
            entity.Align = MainTable.GetFldValue<string>("Align", recordIndex);
            entity.ShowType = (Enum_MbInventoryItemAdvShowType)(MainTable.GetFldValue<int>("ShowType", recordIndex));
            entity.SysVar = MainTable.GetFldValue<string>("SysVar", recordIndex);
            entity.Style = MainTable.GetFldValue<string>("Style", recordIndex);
            return entity;
        }

        /// <summary>
        /// Writes every presentation column of x except FldName and TabId, plus the shared id,
        /// list, field, order and SysVar columns.
        /// </summary>
        private void SetBOItem(MbInventoryItemAdv x, int recordIndex = 0)
        {
            //将x的值赋值给m_oTableSet.DataBulk表中的指定纪录
            MainTable.SetFldValue("ItemId", x.ItemId, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("ListId", x.ListId, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("FldId", x.FldId, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("OrdNum", x.OrdNum, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("Title", x.Title, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("FontSize", x.FontSize, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("ColSpan", x.ColSpan, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("HideLabel", x.HideLabel, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("Align", x.Align, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("ShowType", (int)(x.ShowType), (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("SysVar", x.SysVar, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("Style", x.Style, (int)recordIndex, false, null, Enum_FldValueState.normal, true, false);
        }

        /// <summary>
        /// 获取
        /// </summary>
        public List<MbInventoryItemAdv> GetAll(int listId)
        {
            List<MbInventoryItemAdv> entitys = new List<MbInventoryItemAdv>();
            ClearValuesAndFilter();
            MainTable.SetFilter("ListId", listId);
            // Returns null when GetList fails, and an empty list when the list has no rows. Rows
            // are in OrdNum order.
            if (!MainTable.GetList(orderBy: "OrdNum"))
                return null;

            // 将m_oTableSet.DataBulk表中的纪录读到集合中
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                MbInventoryItemAdv item = GetBOItem(i);
                entitys.Add(item);
            }

            return entitys;
        }

        /// <summary>
        /// 保存
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public bool Save(MbInventoryItemAdv x)
        {
            bool bTrans = false;
            try
            {
                // bTrans flows through BeginTrans and CommitTrans to EndTrans in finally, which
                // runs on every exit path.
                BeginTrans(ref bTrans);
                ClearValuesAndFilter();
                // Record 0 is filled from x after the clear, so Add2DB inserts only this entity.
                SetBOItem(x, 0);

                if (!MainTable.Add2DB(-1, "", false, -1, false))
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }


                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                // Exceptions are reported as a Customed error and turned into a false result.
                SetErr("Error in MbInventoryItemAdvRepository.Save: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 删除
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public bool Delete(MbInventoryItemAdv item)
        {
            bool bTrans = false;
            try
            {
                // 开始事务
                BeginTrans(ref bTrans);

                ClearValuesAndFilter();
                // Only ItemId selects the row to delete.
                MainTable.SetFilter("ItemId", item.ItemId); // 根据删除条件进行记录过滤

                // 将需要删除的记录从缓存和数据库中删除
                if (!MainTable.Delete())
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                SetErr("Error in MbInventoryItemAdvRepository.Delete: " + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 重置顺序号
        /// </summary>
        /// <returns></returns>
        public bool ResetOrdNum(int listId)
        {
            bool bTrans = false;
            try
            {
                BeginTrans(ref bTrans);
                CLDBCommon.cESParams prms = new CLDBCommon.cESParams();
                prms.SetInt(0, "ListId", listId);
                // Same zeroing as for plain items, but on ES_MbInventoryItemAdv. The two tables
                // are reset independently, so each repository must be called for its own table.
                m_oDba.ExecQuery(@"update ES_MbInventoryItemAdv set OrdNum=0 where ListId=?", prms);
                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 清空列表内容
        /// </summary>
        /// <param name="listId"></param>
        /// <returns></returns>
        public bool Clear(int listId)
        {
            bool bTrans = false;
            try
            {
                BeginTrans(ref bTrans);
                CLDBCommon.cESParams prms = new CLDBCommon.cESParams();
                prms.SetInt(0, "ListId", listId);
                // Removes only zero-OrdNum rows in the advanced table. Plain item rows with the
                // same ListId are untouched.
                m_oDba.ExecQuery(@"delete from ES_MbInventoryItemAdv where ListId=? and OrdNum=0", prms);
                return CommitTrans(ref bTrans);
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }
    }
}
