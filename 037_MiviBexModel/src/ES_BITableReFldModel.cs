/*
 * Pairs a left and a right table field id under one relation id.
 */
namespace MiviBex.Model
{
    public class ES_BITableReFldModel
    {
        public int ReId { get; set; }
        public int LTableFldId { get; set; }
        public int RTableFldId { get; set; }
    }
}
