/*
 * Builds the view model for a query screen and a JSON tree helper. The constructor stores the
 * query data and scenario, then turns each scenario page into a PageControl. Each page's ranges
 * become RangeControls holding field controls read from the query's sub-tables. Hidden fields are
 * dropped, and ranges and pages left with nothing to show are dropped too. MbTree separately nests
 * a flat list of key, value and parent-key nodes into dictionaries and serializes them.
 */
using ESBasic;
using ESCore;
using ESWeb10;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;

namespace ObmeNix.Models
{
    public class MbQryViewModel : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        ESQryData m_oData;
        MbScenario m_oScenario;
        List<PageControl> m_oPageList;

        /// <summary>
        /// Pages are built inside the constructor, so PageList is complete on return; scenario must
        /// be non-null, since its PageList is read at once.
        /// </summary>
        public MbQryViewModel(ESQryData data, MbScenario scenario)
        {
            m_oPageList = new List<PageControl>();
            m_oData = data;
            m_oScenario = scenario;
            _Init();
        }

        public MbScenario Scenario
        {
            get
            {
                return m_oScenario;
            }
        }

        public List<PageControl> PageList
        {
            get
            {
                return m_oPageList;
            }
        }

        /// <summary>
        /// Serialized again from the query data on every read.
        /// </summary>
        public string JsonStrDtData
        {
            get
            {
                return m_oData.JsonStrDtData();
            }
        }
        public ESQryData QryData
        {
            get
            {
                return m_oData;
            }
        }
        private void _Init()
        {
            MakePageList();
        }

        //生成控制页列表
        bool MakePageList()
        {
            // An empty scenario leaves PageList empty.
            if (m_oScenario.PageList.Count == 0)
            {
                return false;
            }
            for (int i = 0; i < m_oScenario.PageList.Count; i++)

            {
                PageControl pg = MakePage(m_oScenario.PageList[i]);
                if (pg != null)
                {
                    // PageOrder keeps the scenario index even when pages are dropped: with pages
                    // 0, 1 and 2 and page 1 empty, the list holds orders 0 and 2.
                    pg.PageOrder = i;//保证pg与Scenario的Page页次一致
                    this.PageList.Add(pg);
                }

            }
            return true;
        }

        /// <summary>
        /// Returns null when no range survives and there are no charts; page.Charts must be
        /// non-null, since its Count is read.
        /// </summary>
        PageControl MakePage(MbPage page)
        {
            PageControl pg = new PageControl();
            pg.PageTitle = page.PageTitle;
            pg.Charts = page.Charts;
            for (int i = 0; i < page.Ranges.Count; i++)
            {
                RangeControl rg = MakeRange(page.Ranges[i]);
                if (rg != null)
                {
                    pg.RangeList.Add(rg);
                } 
            }
            // A page that has charts but no visible ranges is still kept.
            if ((pg.RangeList.Count == 0) && (pg.Charts.Count == 0))
            {
                return null;
            }
            else
            {
                return pg;
            }
        }
        /// <summary>
        /// Returns null for a range with nothing visible or with a show type not listed below.
        /// </summary>
        RangeControl MakeRange(MbRange range)
        {
            RangeControl rg = new RangeControl();
            rg.RangeShowTitle = (range.RangeShowTitle == 1);
            rg.RangeTitle = range.RangeTitle;
            rg.ShowType = range.ShowType;
            switch (rg.ShowType)
            {
                // Set-type ranges use TabId 0 and look each field up by its item title in Qry20
                // instead of MakeRtf. Only id, name, hidden, phone and base type are filled, not
                // values or UI state.
                case Enum_RangeShowType.集合:
                case Enum_RangeShowType.集合2:
                    rg.TabId = 0;

                    for (int i = 0; i < range.Items.Count; i++)
                    {
                        RtfControl rtf = new RtfControl();
                        rtf.RtfId = range.Items[i].RtfId;
                        rtf.Name = range.Items[i].Title;
                        rtf.Hidden = m_oData.Qry20.Fld(rtf.Name).Hidden;
                        rtf.Phone = (range.Items[i].Phone == 1);
                        rtf.BaseType = m_oData.Qry20.Fld(rtf.Name).BaseType;
                        if (!rtf.Hidden)
                        {
                            rg.RtfList.Add(rtf);
                        }
                    }
                    if (rg.RtfList.Count == 0)
                    {
                        rg = null;
                    }

                    break;
                // Detail-list ranges need SubTables to hold range.TabId. The range is dropped when
                // the table has no visible field or no item yields a visible control.
                case Enum_RangeShowType.明细列表1:
                case Enum_RangeShowType.明细列表3:
                    rg.TabId = range.TabId;
                    rg.DtList = range.DetailList;
                    rg.Data = m_oData.SubTables[rg.TabId];
                    if (rg.Data.Flds().Where(x => (rg.Data.GetFldUiProp(x.FldName).Hidden == false)).Count() == 0)
                    {
                        rg = null;
                        break;
                    }
                    for (int i = 0; i < range.Items.Count; i++)
                    {
                        // MakeRtf is called with its default row 0, so values and UI state come
                        // from the first record.
                        RtfControl rtf = MakeRtf(range.Items[i]);
                        if (!rtf.Hidden)
                        {
                            rg.RtfList.Add(rtf);
                        } 
                    }
                    if (rg.RtfList.Count == 0)
                    {
                        rg = null;
                        break;
                    }
                    break;
                // Unlike the other detail types, this one is kept even when RtfList ends up empty,
                // as long as the table has a visible field.
                case Enum_RangeShowType.明细行列:
                    rg.TabId = range.TabId;
                    rg.ShowDelete = false;
                    rg.Data = m_oData.SubTables[rg.TabId];
                    rg.AutoExpend = range.AutoExpend;
                    if (rg.Data.Flds().Where(x => rg.Data.GetFldUiProp(x.FldName).Hidden == false).Count() == 0)
                    {
                        rg = null;
                        break;
                    }
                    for (int i = 0; i < range.Items.Count; i++)
                    {
                        RtfControl rtf = MakeRtf(range.Items[i]);
                        if (!rtf.Hidden)
                        {
                            rg.RtfList.Add(rtf);
                        }
                    }
                    // One control list per record, built with that record's row index: RecordNum 3
                    // gives three lists for rows 0, 1 and 2, and RecordNum 0 gives an empty array.
                    rg.ArrRtfList = new List<RtfControl>[rg.Data.RecordNum];
                    for (int i = 0; i < rg.Data.RecordNum; i++)
                    {
                        List<RtfControl> temp = new List<RtfControl>();

                        for (int j = 0; j < range.Items.Count; j++)
                        {
                            RtfControl rtf = MakeRtf(range.Items[j], i);
                            if (!rtf.Hidden)
                            {
                                temp.Add(rtf);
                            }
                        }
                        rg.ArrRtfList[i] = temp;
                    }
                    break;
                default:
                    rg = null;
                    break;
            }
            return rg;
        }

        /// <summary>
        /// Builds one field control for row i (default 0). It finds the sub-table by the item's
        /// RttId, which may differ from the range's TabId, then the field by RtfId. First throws
        /// when either match is missing.
        /// </summary>
        RtfControl MakeRtf(MbRangeItem item, int i = 0)
        {
            IESFormTable data = (from x in m_oData.SubTables.Values where (item.RttId == x.RttId) select x).First();
            RtFld preFld = (from x in data.Flds() where (item.RtfId == x.RtfId) select x).First();

            RtfControl rtfCtrl = new RtfControl();
            rtfCtrl.RtfId = preFld.RtfId;
            rtfCtrl.Name = item.Title;
            rtfCtrl.BaseType = preFld.BaseType;
            // Single- and multi-choice fields come out Locked.
            rtfCtrl.Locked = (preFld.BaseType == CESEnum_BaseType.单选 || preFld.BaseType == CESEnum_BaseType.多选);
            rtfCtrl.InputDsType = data.GetFldUiProp(preFld.FldName, i).InputDsType;
            rtfCtrl.Value = data.FldValue(preFld.FldName, i);
            rtfCtrl.Source = data.FldSource(preFld.FldName, i);
            rtfCtrl.Readonly = data.GetFldUiProp(preFld.FldName, i).Readonly;
            rtfCtrl.Length = preFld.StrLen;
            rtfCtrl.Hidden = data.GetFldUiProp(preFld.FldName, i).Hidden;;
            rtfCtrl.Phone = (item.Phone == 1);
            rtfCtrl.IsQry = true;
            return rtfCtrl;
        }
    }
    /// <summary>
    /// Nests a flat list of tree nodes into dictionaries keyed by node key, serialized as JSON
    /// under "ns".
    /// </summary>
    public class MbTree
    {
        class TreeNode
        {
            string k_;
            string v_;
            List<TreeNode> ss_;
            
            public string k { get => k_; set => k_ = value; }
            public string v { get => v_; set => v_ = value; }
            public List<TreeNode> ss { get => ss_; set => ss_ = value; }
        }

        /// <summary>
        /// ss maps child key to child and stays null until the first child is added, so leaves
        /// serialize with ss null.
        /// </summary>
        class TreeItem
        {
            string v_;
            Dictionary<string, TreeItem> ss_;

            public string v { get => v_; set => v_ = value; }
            public Dictionary<string, TreeItem> ss { get => ss_; set => ss_ = value; }
        }

        class TreeNodeTemp
        {
            string k_;
            string v_;
            string fk_;

            string pathStr_;
            List<string> path_;

            public string k { get => k_; set => k_ = value; }
            public string v { get => v_; set => v_ = value; }
            public string fk { get => fk_; set => fk_ = value; }
            public string pathStr { get => pathStr_; set => pathStr_ = value; }
            public List<string> path { get => path_; set => path_ = value; }
        }

        /// <summary>
        /// Walks the tree depth-first from the root key "". For every placed node, maps keeps the
        /// key path from the root, and popping a key walks ns and then ss along that path to find
        /// the parent item. For nodes A (parent ""), B (parent A) and C (parent B): A goes into ns
        /// with path [A], B into A.ss with path [A,B], and C into ns[A].ss[B].ss with path [A,B,C].
        /// </summary>
        private string GetTreeData_1(DataTreeToMb data)
        {
            Dictionary<string, object> jsonMap = new Dictionary<string, object>();
            jsonMap.Add("success", 0);
            jsonMap.Add("mia", (data.mia ? 1 : 0));//模糊搜索
            jsonMap.Add("multiSel", (data.multiSel ? 1 : 0));//多选
            jsonMap.Add("leafOnly", (data.leafOnly ? 1 : 0));//是否只保留叶子节点
            jsonMap.Add("retType", data.retType);//0，返回val；1，回显val；3，返回 短码；
            jsonMap.Add("splitChar", data.splitChar);

            try
            {
                Dictionary<string, TreeItem> ns = new Dictionary<string, TreeItem>();
                Dictionary<string, List<string>> maps = new Dictionary<string, List<string>>();
                Stack<string> stk = new Stack<string>();
                stk.Push("");
                string fk = "";
                string curK = "";
                TreeItem item = null;
                List<string> tempFatherKs = null;
                List<DataTreeToMb.DataNodeOfTree> temps = new List<DataTreeToMb.DataNodeOfTree>();
                while (stk.Count > 0)
                {
                    fk = stk.Pop();
                    if (fk == "")
                    {
                        item = null;
                    }
                    else
                    {
                        
                        // A popped key always has an entry in maps, because a key is pushed only
                        // after its path is added.
                        for (int i = 0; i < maps[fk].Count; i++)
                        {
                            if (i == 0)
                            {
                                item = ns[maps[fk][i]];
                            }
                            else
                            {
                                item = item.ss[maps[fk][i]];
                            }
                        }
                    }
                    temps = new List<DataTreeToMb.DataNodeOfTree>();
                    var tempList = from DataTreeToMb.DataNodeOfTree x in data.nodes where (x.fk == fk) select x;
                    foreach (DataTreeToMb.DataNodeOfTree node in tempList)
                    {
                        // A key already placed is skipped, so a repeated key keeps its first
                        // position and the walk cannot loop. Nodes whose parent key never appears
                        // are never reached and are left out.
                        if (!maps.ContainsKey(node.k))
                        {
                            TreeItem temp = new TreeItem();
                            curK = node.k;
                            temp.v = node.v;
                            temp.ss = null;
                            if (item == null)
                            {
                                ns.Add(curK, temp);
                                // Roots start a fresh path, and children copy the parent's path,
                                // so no two nodes share a list.
                                tempFatherKs = new List<string>();
                            } else
                            {
                                if (item.ss == null)
                                {
                                    item.ss = new Dictionary<string, TreeItem>();
                                }
                                item.ss.Add(curK, temp);
                                tempFatherKs = new List<string>(maps[fk].ToArray());
                            }
                            tempFatherKs.Add(curK);
                            maps.Add(curK, tempFatherKs);
                            stk.Push(node.k);
                            temps.Add(node);
                        }
                    }
                    foreach (var temp in temps)
                    {
                        // Placed nodes are removed from data.nodes, which shrinks later scans but
                        // also changes the caller's list.
                        data.nodes.Remove(temp);
                    }
                }
                jsonMap.Add("ns", ns);
            }
            catch (Exception e)
            {
                // The flag keys added before the try stay in the error output.
                jsonMap["success"] = -1;
                jsonMap.Add("msg", "查询树节点发生错误：" + e.Message);
            }
            return Newtonsoft.Json.JsonConvert.SerializeObject(jsonMap);
        }

        public string GetTreeData(DataTreeToMb data)
        {
            return GetTreeData_1(data);
        }

    }
}
