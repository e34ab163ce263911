/*
 * Loads and saves the layout of list items for a function whose data comes either from runtime
 * tables or from a query list. The connection-state constructor binds the repositories and reads
 * the function name. GetOne then picks the data source from LinkType and ApplyTo, loads the stored
 * MbList by list id and keeps it as JSON under an "Items" key. SaveLayoutInfo parses incoming JSON
 * into MbListItem objects, deletes the items stored before and writes the new list;
 * PreviewLayoutInfo parses without saving. The tables GetOne loads into MainTableList are what the
 * custom-content token rewriting works from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.UI;
using Newtonsoft.Json.Linq;
using Formatting = Newtonsoft.Json.Formatting;
using Newtonsoft.Json;
using ESBasic;
using ESCore;

namespace ObmeNix.Models
{
    public class ESListDesigner : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        private int m_iFuncId;
        private string m_sFuncName;
        private string m_sLinkId;
        private Enum_MbLinkType m_iLinkType;
        private Enum_ListApplyTo m_iListApplyTo;
        private int m_iMbListId;
        private string m_sLayoutString;
        private int m_iTabId;

        /// <summary>
        /// Layout loaded by GetLayout; it is reset to null before each load, so it stays null when
        /// no list matches m_iMbListId.
        /// </summary>
        private MbList m_oList;
        private MbListRepository m_oMbListRep;
        /// <summary>
        /// Runtime tables used to translate table and field names in custom content; GetMainTable
        /// replaces this list, GetDetailTable appends to it.
        /// </summary>
        private List<RtTable> m_listRtTable;
        private ESRtTableRepo m_oRtTableRep;
        private cESQry m_oQryList;
        private cESQrySubTab m_oQrySubTab;
        private ESQryRepo m_oQryRep;
        /// <summary>
        /// Kept so GetStdListTable can connect a fresh repository on each call; the parameterless
        /// constructor leaves it null.
        /// </summary>
        private CESTypeConnState m_oSt;
        
        public int FuncId
        {
            get { return m_iFuncId; }
        }

        public string FuncName
        {
            get { return m_sFuncName; }
        }

        public string LinkId
        {
            get { return m_sLinkId; }
        }

        public Enum_MbLinkType LinkType
        {
            get { return m_iLinkType; }
        }

        public Enum_ListApplyTo ApplyTo
        {
            get { return m_iListApplyTo; }
        }

        public int ListId
        {
            get { return m_iMbListId; }
        }

        public string LayoutJsonStr
        {
            get { return m_sLayoutString; }
        }

        public int TabId
        {
            get { return m_iTabId; }
        }

        public List<RtTable> MainTableList
        {
            get { return m_listRtTable; }
        }

        public cESQry QryList
        {
            get { return m_oQryList; }
        }

        public cESQrySubTab QrySubTab
        {
            get { return m_oQrySubTab; }
        }

        /// <summary>
        /// Set by GetStdListTable even when the repository reports an error.
        /// </summary>
        public ESStdList StdList
        {
            get;
            private set;
        }
        /// <summary>
        /// Set only by the connection-state constructor and read only by GetStdListTable.
        /// </summary>
        private int StdId
        {
            get;
            set;
        }

        /// <summary>
        /// Creates the repositories without connecting them and leaves every id at zero; only the
        /// other constructor binds them to a connection.
        /// </summary>
        public ESListDesigner()
        {
            m_sFuncName = "";
            m_sLinkId = "";
            m_sLayoutString = "";
            m_oList = new MbList();
            m_oMbListRep = new MbListRepository();
            m_listRtTable = new List<RtTable>();
            m_oRtTableRep = new ESRtTableRepo();
            m_oQryRep = new ESQryRepo();
        }

        public ESListDesigner(CESTypeConnState st, int funcId, string linkId, Enum_MbLinkType linkType, 
            int ListId = 0, Enum_ListApplyTo applyTo = 0, int tabId = 0, int stdId = 0)
        {
            m_sFuncName = "";
            m_sLinkId = "";
            m_sLayoutString = "";
            m_oList = new MbList();
            m_oMbListRep = new MbListRepository();
            m_listRtTable = new List<RtTable>();
            m_oRtTableRep = new ESRtTableRepo();
            m_oQryRep = new ESQryRepo();

            m_iFuncId = funcId;
            m_sLinkId = linkId;
            m_iLinkType = linkType;
            m_iListApplyTo = applyTo;
            m_iMbListId = ListId;
            m_iTabId = tabId;
            StdId = stdId;

            m_oSt = st;
            // Replaces the unconnected repository built a few lines above with one bound to st;
            // the table and query repositories are likewise rebuilt and then connected.
            m_oMbListRep = new MbListRepository(st);
            m_oRtTableRep = new ESRtTableRepo();
            m_oRtTableRep.Connect(st, "", "");

            m_oQryRep = new ESQryRepo();
            m_oQryRep.Connect(st, "", "");


            MbFuncInfoRepository rep = new MbFuncInfoRepository(st);
            MbFuncInfo info =  rep.GetOne(funcId);
            m_sFuncName = info.FuncName;
        }

        /// <summary>
        /// Fills the source fields for the current link, then the layout; any exception, including
        /// the resource-string ones thrown when a source is not found, is recorded through SetErr
        /// and turned into false. The main-table branch ignores GetMainTable's result. A link type
        /// other than Table or QryList skips straight to the layout. With QryList, every ApplyTo
        /// other than MainTable is treated as a sub table.
        /// </summary>
        public bool GetOne()
        {
            try
            {
                if (LinkType == Enum_MbLinkType.Table)
                {
                    if (ApplyTo == Enum_ListApplyTo.MainTable)
                    {
                        GetMainTable();
                    }
                    else if (ApplyTo == Enum_ListApplyTo.DetailTable)
                    {
                        if (!GetDetailTable())
                            throw new Exception(ObmeNix.Library.CommonLib.GetResourceString(13170));
                    }
                    else if (ApplyTo == Enum_ListApplyTo.StdList)
                    {
                        if (!GetStdListTable())
                            throw new Exception(ObmeNix.Library.CommonLib.GetResourceString(13214));
                    }
                }
                else if (LinkType == Enum_MbLinkType.QryList)
                {
                    if (ApplyTo == Enum_ListApplyTo.MainTable)
                    {
                        if (!GetQryMainTable())
                            throw new Exception(ObmeNix.Library.CommonLib.GetResourceString(13260));
                    }
                    else
                    {
                        if (!GetQrySubTable())
                            throw new Exception(ObmeNix.Library.CommonLib.GetResourceString(13306));
                    }
                }
                // A missing layout does not fail GetOne: m_sLayoutString keeps its earlier value,
                // which is empty on a new instance.
                if (GetLayout())
                {
                    m_sLayoutString = JsonStrListLayout();
                }
            }
            catch (Exception ex)
            {
                SetErr(ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Loads all runtime tables whose RtId equals the link id, replacing any earlier list; an
        /// empty link id leaves the list as it was.
        /// </summary>
        bool GetMainTable()
        {
            if (string.IsNullOrEmpty(m_sLinkId))
                return false;

            m_listRtTable = m_oRtTableRep.GetAll(new CESType_FilterRtTable 
                { RtId = m_sLinkId }, true).ToRtTableList();

            return m_listRtTable.Count() > 0;
        }

        /// <summary>
        /// Appends the single table with id m_iTabId, so the list holds whatever was already loaded
        /// plus this table.
        /// </summary>
        bool GetDetailTable()
        {
            if (m_iTabId == 0)
                return false;

            // Add(Detail Table)
            RtTable tabd = m_oRtTableRep.GetOne(m_iTabId).ToRtTable();
            m_listRtTable.Add(tabd);

            return m_listRtTable.Count() > 0;
        }

        /// <summary>
        /// Success is judged by the repository's ErrNumber, not by the returned object.
        /// </summary>
        public bool GetStdListTable()
        {
            ESStdListRepo rep = new ESStdListRepo();
            rep.Connect(m_oSt, "", "");

            ESStdList list = rep.GetOne(StdId);
            StdList = list;
            if (rep.ErrNumber != 0)
                return false;

            return true;
        }

        /// <summary>
        /// int.Parse throws on a non-numeric link id; GetOne catches that and records it as the
        /// error.
        /// </summary>
        bool GetQryMainTable()
        {
            if (m_sLinkId == "")
                return false;

            m_oQryList = m_oQryRep.GetOne(int.Parse(m_sLinkId), true, 0);
            return m_oQryList != null;
        }

        bool GetQrySubTable()
        {
            if (m_iTabId == 0 || String.IsNullOrEmpty(m_sLinkId))
                return false;

            m_oQryList = m_oQryRep.GetOne(int.Parse(m_sLinkId), true, 0);
            if (m_oQryList == null)
                return false;

            // Takes the first sub tab of the query whose DtId matches m_iTabId.
            m_oQrySubTab = m_oQryList.SubTabs.Where(m => m.DtId == m_iTabId).FirstOrDefault();
            return m_oQrySubTab != null;
        }

        bool GetLayout()
        {
            m_oList = null;
            MbList list = m_oMbListRep.GetOne(m_iMbListId);
            if (list == null)
                return false;

            m_oList = list;
            return true;
        }

        /// <summary>
        /// Produces {"Items": &lt;serialized MbList&gt;}, so the whole list object, with its own
        /// item collection, sits under the "Items" key.
        /// </summary>
        string JsonStrListLayout()
        {
            Dictionary<string, object> itemsV = new Dictionary<string, object>();
            itemsV.Clear();
            itemsV.Add("Items", m_oList);

            string sitemV = JsonConvert.SerializeObject(itemsV);

            return sitemV;
        }

        /// <summary>
        /// The JSON is first parsed into a throwaway MbList, so malformed input fails before
        /// anything stored is deleted. GetOne then reloads the sources and the stored layout. If
        /// both succeed, the old items are deleted; otherwise a new MbList is started with this
        /// designer's ApplyTo. The second parse runs after GetOne has loaded MainTableList, so
        /// table tokens in custom content are translated against the current tables.
        /// </summary>
        public bool SaveLayoutInfo(string sJson)
        {
            MbList oCheck = new MbList();
            if (!GetMbListFromJson(ref oCheck, sJson.Replace("Items:", "")))
            {
                SetErr("列表布局格式错误", CESEnum_ErrType.Custom);
                return false;
            }
            if (GetOne() && m_oList != null)
            {
                if (m_oList.Items.Count() > 0)
                {
                    m_oMbListRep.DeleteListLayoutItems(m_oList.Items);
                }
            }
            else
            {
                m_oList = new MbList();
                m_oList.ApplyTo = this.m_iListApplyTo;
            }

            // Removes every literal "Items:" in the text, not only a leading one.
            sJson = sJson.Replace("Items:", "");
            
            GetMbListFromJson(ref m_oList, sJson);

            if (!m_oMbListRep.SaveFormList(m_oList, m_iFuncId))
            {
                SetErr(m_oMbListRep.ErrInfo.ErrDescription, CESEnum_ErrType.Custom);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Rewrites "[TableName:FieldName]" to "[RttId:RtfId]" for each field of each table in
        /// MainTableList. Example: a table named Order with RttId 5 and a field Qty with RtfId 12
        /// turns "[Order:Qty]" into "[5:12]". Names with no matching table or field are left as
        /// written.
        /// </summary>
        string GetCustomContentInnerSpec(string content)
        {
            string strReplace;
            string replaceWith;

            foreach (RtTable tab in MainTableList)
            {
                var tabName = tab.Name;
                var tabId = tab.RttId;

                var q = from RtFld fld in tab.Flds() select fld;
                foreach (var row in q)
                {
                    strReplace = "[" + tabName + ":" + row.FldName + "]";
                    replaceWith = "[" + tabId + ":" + row.RtfId + "]";

                    content = content.Replace(strReplace, replaceWith);
                }
            }
            
            string[] strReplaceItems =
                "[Env:UserCode];[Env:UserName];[Env:CurDate];[Env:CurTime];[Env:CurDateTime];[Env:CompanyName]".Split(new char[] { ';' });
            string[] replaceWithItems =
                "{using ESUtil;return r.User().Code;};{using ESUtil;return r.User().Name;};{using ESUtil;return DateTime.Now.ToDateString();};{using ESUtil;return DateTime.Now.ToString(\"HH:mm:ss\");};{using ESUtil;return DateTime.Now.ToString(\"yyyy-MM-dd HH:mm:ss\");};{using ESUtil;return r.SqlServerName();}" .Split(new char[] { ';' });

            // Replaces each entry of strReplaceItems with the element at the same index of
            // replaceWithItems.
            for (var i = 0; i < strReplaceItems.Length; i++)
            {
                content = content.Replace(strReplaceItems[i], replaceWithItems[i]);
            }
            
            return content;
        }

        /// <summary>
        /// Fills list from JSON that holds a numeric ListItemMaxHeight and an Items collection.
        /// Each entry of Items is read through its first child, so the item fields sit one level
        /// below the entry, as in an Items object whose property values hold the fields. A missing
        /// key or an unconvertible value throws, and the method returns false. ListItemMaxHeight
        /// may already be set by then, but list.Items is replaced only after every entry has
        /// parsed.
        /// </summary>
        bool GetMbListFromJson(ref MbList list, string json)
        {
            try
            { 
                JObject dataObj = JObject.Parse(json);

                MbListItem item = null;
                var listItems = new List<MbListItem>();

                list.ListItemMaxHeight = dataObj["ListItemMaxHeight"].Value<Int32>();

                foreach (var jt in dataObj["Items"])
                {
                    item = new MbListItem();
                    // Copies the owning list's id, so items parsed into a new MbList carry that
                    // list's default id.
                    item.ListId = list.ListId;
                    item.FldIndex = jt.First().Value<Int32>("FldIndex");
                    item.Mode = (Enum_MbListItemMode)jt.First().Value<Int32>("Mode");
                    item.TabId = jt.First().Value<Int32>("TabId");
                    item.FldId = jt.First().Value<Int32>("FldId");
                    item.SysVar = jt.First().Value<string>("SysVar");
                    item.ConstContent = jt.First().Value<string>("ConstContent");
                    item.Color = jt.First().Value<string>("Color");
                    item.Title = jt.First().Value<string>("Title");
                    // Only the value 1 means true; any other number means false, and AutoHeight
                    // below follows the same rule.
                    item.ShowTitle = jt.First().Value<Int32>("ShowTitle") == 1;
                    item.FontSize = jt.First().Value<Int32>("FontSize");
                    item.ShowType = (Enum_ListItemType)jt.First().Value<Int32>("ShowType"); 
                    item.X = jt.First().Value<Int32>("X");
                    item.Y = jt.First().Value<Int32>("Y");
                    item.W = jt.First().Value<Int32>("W");
                    item.H = jt.First().Value<Int32>("H");
                    item.PreviewContent = jt.First().Value<string>("PreviewContent");
                    item.CustomContent = jt.First().Value<string>("CustomContent");
                    item.CustomContentInnerSpec = "";

                    item.AutoHeight = jt.First().Value<Int32>("AutoHeight") == 1;

                    if (!string.IsNullOrEmpty(item.CustomContent))
                    {
                        item.CustomContentInnerSpec = GetCustomContentInnerSpec(item.CustomContent);
                    }
                    
                    listItems.Add(item);
                }
                
                list.Items = listItems;
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds an unsaved MbList for display; the parse result is not checked. MaxY and MaxH are
        /// separate maxima that need not come from the same item. For items (Y=0, H=30) and (Y=40,
        /// H=20), MaxY is 40 and MaxH is 30. Both start at 0, so negative values leave them at 0.
        /// </summary>
        public MbList PreviewLayoutInfo(string sJson)
        {
            MbList list = new MbList();
            list.ApplyTo = this.m_iListApplyTo;

            GetMbListFromJson(ref list, sJson);

            int maxY = 0;
            int maxH = 0;
            foreach (MbListItem item in list.Items)
            {
                if (item.Y > maxY)
                {
                    maxY = item.Y;
                }
                if (item.H > maxH)
                {
                    maxH = item.H;
                }
            }

            list.MaxH = maxH;
            list.MaxY = maxY;

            return list;
        }
    }
}
