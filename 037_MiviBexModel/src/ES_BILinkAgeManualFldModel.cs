/*
 * Maps one table field id to a destination field id under a manual id.
 */
namespace MiviBex.Model
{
    public class ES_BILinkAgeManualFldModel
    {
        public int ManualId { get; set; }
        public int TableFldId { get; set; }
        public int DesTableFldId { get; set; }
    }
}
