/*
 * A node in a relation group, naming the table it places and holding that table's model and
 * margin.
 */
namespace MiviBex.Model
{
    public class ES_BITableReNodeModel
    {
        public int NodeId { get; set; }
        public int GroupId { get; set; }
        public int TableId { get; set; }
        public int NodeTableId { get; set; }
        public string Margin { get; set; }
        public ES_BITableModel NodeTable { get; set; }
    }
}
