/*
 * Describes a named manual linkage from component CId to DesCId and DesChildCId, with an action
 * type and id, and field pairs in FldList, which starts empty.
 */
using System.Collections.Generic;

namespace MiviBex.Model
{
    public class ES_BILinkAgeManualModel
    {
        public int ManualId { get; set; }
        public string ManualName { get; set; }
        public int ActionType { get; set; }
        public int ActionAFId { get; set; }
        public int DesCId { get; set; }
        public int DesChildCId { get; set; }
        public int CId { get; set; }
        public List<ES_BILinkAgeManualFldModel> FldList = new List<ES_BILinkAgeManualFldModel>();   
    }
}
