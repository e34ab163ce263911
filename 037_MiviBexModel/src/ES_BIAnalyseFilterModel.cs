/*
 * Holds a filter for one CId: a Title plus FilterCond and RuleSpec strings that this class stores
 * without reading.
 */
namespace MiviBex.Model
{
    public class ES_BIAnalyseFilterModel
    {
        public int CId { get; set; }
        public string Title { get; set; }
        public string FilterCond { get; set; }
        public string RuleSpec { get; set; }


    }
}
