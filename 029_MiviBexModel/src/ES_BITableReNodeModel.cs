using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 表关联节点对象类
    /// </summary>
    public class ES_BITableReNodeModel
    {
        // The template and the relation of a node in a union group.
        public int TmpId { get; set; }
        public int RelateId { get; set; }

        /// <summary>
        /// Node of a relation group. NodeTableId names the table placed in the node, and NodeTable
        /// holds its loaded model when present.
        /// </summary>
        public int NodeId { get; set; }
        public int GroupId { get; set; }
        public int TableId { get; set; }
        public int NodeTableId { get; set; }
        public string Margin { get; set; }
        // The node's place as ES_BITableReNodeDAL stores it beside Margin.
        public int PageId { get; set; }
        public string Padding { get; set; }
        public string Style { get; set; }
        /// <summary>
        /// 报表内字段
        /// </summary>
        public ES_BITableModel NodeTable { get; set; }
    }
}
