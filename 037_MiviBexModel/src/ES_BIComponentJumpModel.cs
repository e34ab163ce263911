/*
 * Holds a CId and FilterCId together with DesCId, DesBoardId and the DesBoardName string; nothing
 * here checks them against each other.
 */
namespace MiviBex.Model
{
    public class ES_BIComponentJumpModel
    {
        public int CId { get; set; }
        public int FilterCId { get; set; }
        public int DesCId { get; set; }
        public int DesBoardId { get; set; }
        public string DesBoardName { get; set; }

    }
}
