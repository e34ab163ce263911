/*
 * Holds one relation group within a table, with its own filter condition, rule text and margin.
 */
namespace MiviBex.Model
{
    public class ES_BITableReGroupModel
    {
        public int GroupId { get; set; }
        public int TableId { get; set; }
        public string FilterCond { get; set; }
        public string RuleSpec { get; set; }
        public string Margin { get; set; }
    }
}
