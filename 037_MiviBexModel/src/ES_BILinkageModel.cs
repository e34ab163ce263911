/*
 * Links a component to a destination component, with an Auto flag and a ManualList that starts
 * null.
 */
using System.Collections.Generic;

namespace MiviBex.Model
{
    public class ES_BILinkageModel
    {
        public int CId { get; set; }
        public int DesCId { get; set; }
        public bool Auto { get; set; }
        public List<ES_BILinkAgeManualModel> ManualList { get; set; }
    }
}
