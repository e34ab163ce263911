/*
 * Describes a selectable tree for sending. DataTreeToMb holds the selection options and a list of
 * nodes. ToJson writes the options, then each node converted through its own ToJson. Nested
 * DataNodeOfTree carries four strings per node.
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    public class DataTreeToMb : IClassSendToMb
    {
        public int retType = 0;
        public string splitChar;
        /// <summary>
        /// 可能缺失的多少选标记
        /// </summary>
        public bool mia;
        public ArrayList nodes;
        /// <summary>
        /// 是否多选筛选树 
        /// </summary>
        public bool multiSel = false;
        public bool distinct;          // 是否去重
        public int separateFill = 0;	//区分填充(0:对筛选树的所有节点路径进行回填（默认）、1:只对我选择的中间节点路径不回填；2:只对叶子节点值拼接回填。)
        public bool leafOnly = false; // 只许选择叶子节点
        public bool sortByNode; // 是否分支有别

        /// <summary>
        /// nodes starts empty. The other options keep their field defaults, such as retType 0 and
        /// separateFill 0, until a caller sets them.
        /// </summary>
        public DataTreeToMb()
        {
            nodes = new ArrayList();
        }

        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            hs.Add("mia", this.mia);
            hs.Add("multiSel", this.multiSel);
            hs.Add("separateFill", this.separateFill);
            hs.Add("leafOnly", this.leafOnly);
            hs.Add("retType", this.retType);
            hs.Add("splitChar", this.splitChar);
            hs.Add("distinct", distinct);
            // The "nodes" key is written only when there is at least one node. An empty tree
            // therefore reaches the receiver without that key, rather than with an empty list.
            if (nodes.Count > 0)
            {
                ArrayList nodes1 = new ArrayList();
                foreach (IClassSendToMb np in nodes)
                {
                    nodes1.Add(np.ToJson());
                }
                hs.Add("nodes", nodes1);
            }

            return hs;
        }


        //DataItemOfList.v --> ArrayList --> Strings
        public class DataNodeOfTree:IClassSendToMb
        {
            public string k;
            public string v;
            public string fk;
            public string d;
            /// <summary>
            /// All four keys are always written, null values included.
            /// </summary>
            public Hashtable ToJson()
            {
                Hashtable hs = new Hashtable();
                hs.Add("k", this.k);
                hs.Add("v", this.v);
                hs.Add("fk", this.fk);
                hs.Add("d", this.d);
                return hs;
            }
        }
    }
}
