/*
 * Describes one page of a list for sending. ToJson writes mia and the paging numbers, converts
 * each item through its own ToJson, adds fillInfo when present and nests the filter tree. Nested
 * DataItemOfList holds one row as an index plus a list of values, and ListLayout holds field
 * positions.
 */
using System.Collections;
using System.Collections.Generic;
using System.Web;
using ESWeb10;

namespace ESWeb10
{
    public class DataListToMb : IClassSendToMb
    {
        public bool mia = false;
        public bool multi = false;
        public int limitNum = -1;
        public ArrayList items;
        public ArrayList fillInfo;
        public int page;
        public int totalPage;
        public int rowCount;
        public DataTreeToMb treeNodes;//筛选树
        public List<int> fIds;
        public string name;
        public DataListToMb.ListLayout layout;
        public object fmts;//字段格式
        public object flds;//显示字段
        public Dictionary<string, string> links;
        public bool mergeFill;
        public string separatorChar;

        /// <summary>
        /// Creates items, treeNodes and fIds so that ToJson can use them without null checks.
        /// fillInfo stays null until it is set, which keeps its key out of the output.
        /// </summary>
        public DataListToMb()
        {
            items = new ArrayList();
            treeNodes = new DataTreeToMb();
            fIds = new List<int>();
        }
        public System.Collections.Hashtable ToJson()
        {
            System.Collections.Hashtable hs = new System.Collections.Hashtable();
            hs.Add("mia", this.mia);
            hs.Add("page", page);
            hs.Add("totalPage", totalPage);
            hs.Add("rowCount", rowCount);

            System.Collections.ArrayList items1 = new System.Collections.ArrayList();
            // The count check only skips a loop that would do nothing. "items" is written in every
            // case, as an empty list when there are no items.
            if (items.Count > 0)
            {
                foreach (IClassSendToMb i in items)
                {
                    items1.Add(i.ToJson());
                }
            }
            hs.Add("items", items1);
            if (fillInfo != null)
                hs.Add("fillInfo", fillInfo);
            hs.Add("treeNodes", this.treeNodes.ToJson());

            return hs;
        }


        //DataItemOfList.v --> ArrayList --> Strings
        public class DataItemOfList : IClassSendToMb
        {
            public string index;
            public ArrayList v;
            public DataItemOfList()
            {
                v = new ArrayList();
            }
            /// <summary>
            /// Writes index and the v list as they are, so a null index is sent as a null value.
            /// </summary>
            public Hashtable ToJson()
            {
                Hashtable hs = new Hashtable();
                hs.Add("index", index);
                hs.Add("v", v);
                return hs;
            }
        }

        public class ListLayout
        {
            public int TitleFld;
            public int[] DescFlds;
            public int IconFld;
        }
    }
}
