/*
 * Turns a flat list of tree nodes, each naming its parent key, into a nested dictionary tree. It
 * wraps that tree with the tree's selection and fill options, with booleans stored as 1/0.
 * GetTreeData passes straight to GetTreeData_1, which copies the options and calls mkTree. mkTree
 * groups rows by parent key and picks the roots. It then walks down from the roots with an
 * explicit stack, attaching each row's children under their keys.
 */
using ESWeb10;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace EsWeb.Models
{
    public class MbTree
    {
        private class TreeNodeTemp
        {
            public string k { get; set; }
            public string v { get; set; }
            public string fk { get; set; }
            public string d { get; set; } //description
            public String pathStr { get; set; }
            public List<string> path { get; set; }
        }
        private class TreeNode
        {
            public string k { get; set; }
            public string v { get; set; }
            public List<TreeNode> ss { get; set; }
        }

        /// <summary>
        /// k is left out of the JSON because every TreeItem is stored in a dictionary under that
        /// same key.
        /// </summary>
        public class TreeItem
        {
            [JsonIgnore]
            public string k { get; set; }
            public string v { get; set; }
            public string d { get; set; } //description
            public Dictionary<string, TreeItem> ss { get; set; }
        }

        /// <summary>
        /// Roots are the rows with an empty parent key, plus one synthetic item for each parent key
        /// that no row owns; that item's key, value and description all equal the parent key.
        /// Example: rows A (fk ""), B (fk A) and C (fk X) give roots A and X, with B under A and C
        /// under X. Rows whose ancestors form a closed loop, such as A under B and B under A, are
        /// reached from no root and left out. Returns null when there are no roots.
        /// </summary>
        private Dictionary<string, TreeItem> mkTree( List<ESWeb10.DataTreeToMb.DataNodeOfTree> list )
        {
            Dictionary<string, TreeItem> map = new Dictionary<string, TreeItem>();

            Dictionary<string, List<ESWeb10.DataTreeToMb.DataNodeOfTree>> nodeMap = new Dictionary<string, List<ESWeb10.DataTreeToMb.DataNodeOfTree>>();
            HashSet<String> keys = new HashSet<string>();
            foreach( ESWeb10.DataTreeToMb.DataNodeOfTree row in list )
            {
                // A row that names itself as parent is treated as a root. The row object itself is
                // changed, so the caller's list also sees the cleared fk.
                if (row.k == row.fk) // 如果key与fk一样，则将fk置为空
                    row.fk = "";
                if (!nodeMap.ContainsKey(row.fk))
                    nodeMap.Add(row.fk, new List<ESWeb10.DataTreeToMb.DataNodeOfTree>() );
                nodeMap[row.fk].Add( row );

                if (!keys.Contains(row.k))
                    keys.Add(row.k);
            }

            Stack<TreeItem> s = new Stack<TreeItem>();

            List<String> keyList = new List<string>();
            if (nodeMap.ContainsKey(""))
                keyList.Add("");
            foreach (var key in nodeMap.Keys.Where(eir => !keys.Contains(eir) && eir != ""))
                keyList.Add(key);


            foreach ( String key in keyList )
            {
                //以首个Key为First
                if (String.IsNullOrEmpty(key))
                {
                    foreach (var node in nodeMap[key])
                    {
                        TreeItem item = new TreeItem() { d = node.d, k = node.k, v = node.v, ss = null };

                        s.Push(item);
                        // Two root rows with the same key make map.Add throw.
                        map.Add(node.k, item);
                    }
                    continue;
                }



                TreeItem ol = new TreeItem() { d = key, k = key, v = key, ss = null };

                //Push当前的root节点
                s.Push(ol);
                map.Add( key, ol );

            }

            while (s.Count > 0)
            {
                TreeItem current = s.Pop();

                if (nodeMap.ContainsKey(current.k))
                {
                    foreach (var node in nodeMap[current.k])
                    {
                        TreeItem node_tmp = new TreeItem() { d = node.d, k = node.k, v = node.v, ss = null };

                        if (current.ss == null)
                            current.ss = new Dictionary<string, TreeItem>();


                        // A key already present under the same parent is skipped, so duplicate
                        // child rows appear only once.
                        if (!current.ss.ContainsKey(node.k))
                        {
                            current.ss.Add( node.k, node_tmp);
                            s.Push(node_tmp);
                        }
                    }
                    // Removing the entry means each key's children are attached only once. If two
                    // items share a key, only the first one popped gets them, and a cycle cannot
                    // loop forever.
                    nodeMap.Remove(current.k);

                }
            }

            if (map.Count != 0)
                return map;

            return null;
        }

        private Dictionary<String, object> GetTreeData_1(ESWeb10.DataTreeToMb data)
        {
            Dictionary<String, object> kv = new Dictionary<string, object>();
            kv.Add("mia", data.mia ? 1 : 0);
            kv.Add("multi", data.multiSel ? 1 : 0);
            kv.Add("leaf", data.leafOnly ? 1 : 0);
            kv.Add("retType", data.retType );
            kv.Add("splitChar", data.splitChar);
            kv.Add("separate", data.separateFill );
            kv.Add("distinct", data.distinct ? 1 : 0);

            kv.Add("sortByNode", data.sortByNode ? 1 : 0);

            // Each element is cast, so every entry in nodes must be a DataNodeOfTree. "nodes" is
            // null when mkTree found no roots.
            kv.Add("nodes", mkTree(data.nodes.Cast<ESWeb10.DataTreeToMb.DataNodeOfTree>().ToList()));

            return kv;
        }


        public Dictionary<String, object> GetTreeData(ESWeb10.DataTreeToMb data)
        {
            return GetTreeData_1(data);
        }

    }
}
