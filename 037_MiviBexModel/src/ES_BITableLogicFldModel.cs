/*
 * One source-to-destination field pair within a table logic entry, holding both field ids and
 * names.
 */
namespace MiviBex.Model
{
    public class ES_BITableLogicFldModel
    {
        public int LogicId { get; set; }
        public int SrcTableFldId { get; set; }
        public string SrcTableFldName { get; set; }
        public int DesTableFldId { get; set; }
        public string DesTableFldName { get; set; }
    }
}
