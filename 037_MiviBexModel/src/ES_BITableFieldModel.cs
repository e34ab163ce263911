/*
 * Describes one field of a BI table: its ids, rename, calculated formula, summary mode, order,
 * geographic type, source references and the linked data field.
 */
namespace MiviBex.Model
{
    public class ES_BITableFieldModel
    {
        public int TableFldId{ get; set; }
        public int TableId { get; set; }
        public int FldId { get; set; }
        /// <summary>
        /// Rename and CalFormula start as empty strings, and SumMode and GeoType start at zero.
        /// Their setters store any value unchanged, null included.
        /// </summary>
        private string _Rename = "";
        public string Rename { get { return _Rename; } set { _Rename = value; } }
        private string _CalFormula = "";
        public string CalFormula { get { return _CalFormula; } set { _CalFormula = value; } }
        private int _SumMode = 0;
        public int SumMode { get { return _SumMode; } set { _SumMode = value; } }
        public int OrderNum { get; set; }
        private int _GeoType = 0;
        public int GeoType { get { return _GeoType; } set { _GeoType = value; } }
        public int SrcTableFldId { get; set; }
        public int SrcReNodeId { get; set; }

        public ES_DataFieldModel DataField { get; set; }
    }
}
