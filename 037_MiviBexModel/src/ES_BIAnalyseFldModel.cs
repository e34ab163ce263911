/*
 * Describes one field placed in an analysis, tied to a TableFldId, a DrillId and a CId, with
 * ordering, summing, axis and number-format settings. The BITableField and BIAnalyseDrill objects
 * sit beside TableFldId and DrillId and stay null until assigned.
 */
namespace MiviBex.Model
{
    public class ES_BIAnalyseFldModel
    {
        public int AFId { get; set; }
        public int DrillId { get; set; }
        public int TableFldId { get; set; }
        public int CId { get; set; }
        public int OrderType { get; set; }
        public string Rename { get; set; }
        public int DateGroupType { get; set; }
        public int SumMode { get; set; }
        public int FastCalMode { get; set; }
        public int Axis { get; set; }
        public int FormatType { get; set; }
        public int FormatNum { get; set; }
        public string FormatUnit { get; set; }
        public string FormatPrefix { get; set; }
        public string FormatSuffix { get; set; }
        /// <summary>
        /// ThousandSymbol is the one bool among the format settings; the rest are ints or strings.
        /// </summary>
        public bool ThousandSymbol { get; set; }
        public int OrderNum { get; set; }
        public int Status { get; set; }

        public ES_BITableFieldModel BITableField { get; set; }

        public ES_BIAnalyseDrillModel BIAnalyseDrill { get; set; }
    }
}
