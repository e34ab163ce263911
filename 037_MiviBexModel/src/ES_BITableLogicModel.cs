/*
 * Describes a logic link from a source table to a destination table within a table. Its field
 * pairs are in FldList, which starts empty rather than null.
 */
using System.Collections.Generic;

namespace MiviBex.Model
{
    public class ES_BITableLogicModel
    {
        public int LogicId { get; set; }
        public int TableId { get; set; }
        public int SrcTableId { get; set; }
        public string SrcTableName { get; set; }
        public int DesTableId { get; set; }
        public string DesTableName { get; set; }
        public List<ES_BITableLogicFldModel> FldList = new List<ES_BITableLogicFldModel>();
    }
}
