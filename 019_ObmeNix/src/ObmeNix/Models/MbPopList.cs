/*
 * Turns list and tree data into JSON strings for a paged popup. GetListData maps each row's raw
 * value array to column-keyed strings and adds the paging totals, optional images and field ids.
 * When tree nodes are present, it also embeds the output of MbTree.GetTreeData. That method nests
 * flat nodes, which point at their parent through fk, into dictionaries of children. It walks the
 * parents depth-first and consumes the caller's node list as it goes. Both methods report "re" 0
 * on success, or -1 with "retDesc" when an exception is caught.
 */
using System;

using System.Web;
using System.Collections;
using System.Linq;
using Newtonsoft.Json;
using System.Collections.Generic;
using CLDBCommon;

using ESWeb10;

namespace ObmeNix.Models
{
    public class MbPopList : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        private BOTable m_oDt;
        private Int32 m_iTotalCount;
        private Int32 m_iPageCount;
        private Int32 m_iPageSize;
        private Int32 m_iPageNo;

        public MbTree tree;
        public Int32 Mia { get; set; }

        public MbPopList()
        {
            m_oDt = new BOTable();
            // Page size defaults to 20 rows.
            m_iPageSize = 20;
        }

        /// <summary>
        /// For each item and each fillInfo entry, the key is the "c" column index, followed by "@"
        /// and the "g" value when one is present. The value is item.v at position "t". For example,
        /// c=3, t=5, g="x" gives key "3@x" holding item.v[5].ToString().
        /// </summary>
        public string GetListData(DataListToMb data, Dictionary<string,string> imgs=null)
        {
            Dictionary<string, object> jwRet = new Dictionary<string, object>();
            jwRet.Add("re", 0);
            try
            {
                jwRet.Add("total", data.totalPage);
                jwRet.Add("page", data.page);
                jwRet.Add("records", data.rowCount);
                ArrayList jwi = new ArrayList();
                Dictionary<string, object> jwil;
                Dictionary<string, object> jwv;
                Int32 columnIndex = 0,finalIndex=0;
                string key = "";
                foreach (DataListToMb.DataItemOfList item in data.items)
                {
                    jwil = new Dictionary<string, object>();
                    jwil.Add("i", item.index);
                    jwv = new Dictionary<string, object>();
                    foreach (Hashtable fi in data.fillInfo)
                    {
                        columnIndex = (Int32)fi["c"];
                        finalIndex= (Int32)fi["t"];
                        key = columnIndex.ToString();
                        if (fi.ContainsKey("g"))
                        {
                            key = key + "@" + fi["g"];
                        }
                        // A duplicate key, an out-of-range "t" or a null value throws here, and
                        // the catch block turns that into re -1. Keys already added before the
                        // failure stay in the result.
                        jwv.Add(key, item.v[finalIndex].ToString());
                    }
                    jwil.Add("v", jwv);
                    // "ov" carries the unformatted value array next to the keyed "v" map.
                    jwil.Add("ov", item.v);
                    jwi.Add(jwil);
                }
                jwRet.Add("rows", jwi);
                if (imgs != null)
                {
                    jwRet.Add("imgs", imgs);
                }
                jwRet.Add("fids", data.fIds);
                
                // treeNodes must not be null, or the exception makes re -1. The tree arrives as a
                // JSON string, so it is nested as a string value rather than as an object.
                if (data.treeNodes.nodes.Count > 0)
                {
                    MbTree mbTree = new MbTree();
                    jwRet.Add("trees", mbTree.GetTreeData(data.treeNodes));
                }
            }
            catch (Exception e)
            {
                // The indexer is needed because "re" was already added; Add would throw inside the
                // catch.
                jwRet["re"] = -1;
                jwRet.Add("retDesc", e.Message);
            }
            return JsonConvert.SerializeObject(jwRet);
        }

    }
    public  class MbTree
    {
        private class TreeNodeTemp
        {
            public string k { get; set; }
            public string v { get; set; }
            public string fk { get; set; }
            public string pathStr { get; set; }
            public List<string> path { get; set; }
        }
        private class TreeNode
        {
            public string k { get; set; }
            public string v { get; set; }
            public List<TreeNode> ss { get; set; }
        }
        /// <summary>
        /// Output shape of one node: v is the display text and ss holds the children keyed by node
        /// key. ss stays null for leaves.
        /// </summary>
        private class TreeItem
        {
            public string v { get; set; }
            public Dictionary<string, TreeItem> ss { get; set; }
        }
        /// <summary>
        /// Each popped key is a parent whose direct children are attached under it. Each attached
        /// child is pushed, so its own children follow before its siblings' children.
        /// </summary>
        public string GetTreeData(DataTreeToMb data)
        {
            Dictionary<string, object> jwRet = new Dictionary<string, object>();
            jwRet.Add("re", 0);
            jwRet.Add("mia", data.mia ? 1 : 0);
            jwRet.Add("multiSel", data.multiSel ? 1 : 0);
            jwRet.Add("leafOnly", data.leafOnly ? 1 : 0);
            jwRet.Add("retType", data.retType);
            jwRet.Add("splitChar", data.splitChar);
            try
            {
                Dictionary<string, TreeItem> jwrs = new Dictionary<string, TreeItem>();
                Dictionary<string, List<string>> paths = new Dictionary<string, List<string>>();
                Stack<string> keyStack = new Stack<string>();
                // The empty key stands for the root, so nodes with fk "" become top-level entries.
                keyStack.Push("");

                string key = "",pFk="";
                TreeItem temp = new TreeItem(), parent = null;
                List<string> path = null;
                List<DataTreeToMb.DataNodeOfTree> nodes = new List<DataTreeToMb.DataNodeOfTree>();
                Int32 ii = 0;
                while (keyStack.Count > 0)
                {
                    pFk = keyStack.Pop() as string;
                    if (pFk == "")
                    {
                        parent = null;
                    }
                    else
                    {
                        // Finds the parent by following its stored path from the root. For
                        // example, path ["a","b"] resolves to jwrs["a"].ss["b"].
                        for (ii = 0; ii < paths[pFk].Count; ii++)
                        {
                            if (ii == 0)
                            {
                                parent = jwrs[paths[pFk][ii]];
                            }
                            else
                            {
                                parent = parent.ss[paths[pFk][ii]];
                            }
                        }
                    }

                    //从所有节点中提取帅选后的节点
                    nodes = new List<DataTreeToMb.DataNodeOfTree>();
                    // The query is lazy and reads data.nodes. Removal is therefore deferred to the
                    // loop below, because changing the list while it is enumerated would throw.
                    var tempNodes = from node in data.nodes.Cast<DataTreeToMb.DataNodeOfTree>()
                                    where node.fk == pFk 
                                    select node;
                    foreach (DataTreeToMb.DataNodeOfTree node in tempNodes)
                    {
                        // A key already placed is skipped, so a later duplicate is neither
                        // attached nor removed.
                        if (!paths.ContainsKey(node.k)) 
                        {
                            temp = new TreeItem();
                            key = node.k;
                            temp.v = node.v;
                            temp.ss = null;
                            if (parent == null)
                            {
                                jwrs.Add(key, temp);
                                path = new List<string>();
                                path.Add(key);
                            }
                            else
                            {
                                if (parent.ss == null)
                                {
                                    parent.ss = new Dictionary<string, TreeItem>();
                                }
                                parent.ss.Add(key, temp);

                                List<string> parentPath = paths[pFk];
                                // The parent's path is copied so that appending this key does not
                                // alter the parent's list.
                                path = new List<string>((string[])parentPath.ToArray());
                                path.Add(key);
                            }
                            paths.Add(key, path);
                            keyStack.Push(node.k);
                            nodes.Add(node);
                        }
                    }
                    //删除已处理过的N节点
                    foreach (DataTreeToMb.DataNodeOfTree node in nodes)
                    {
                        // Removing placed nodes shortens later scans and mutates the caller's
                        // list. Nodes whose fk never matches a placed key are never reached and
                        // remain in it.
                        data.nodes.Remove(node);
                    }

                }
                // Only the root dictionary is returned; descendants are reached through ss.
                jwRet.Add("rows", jwrs);
            }
            catch (Exception e)
            {
                jwRet["re"] = -1;
                jwRet.Add("retDesc", "出错：" + e.Message);
            }
            return JsonConvert.SerializeObject(jwRet);
        }
    }
}
