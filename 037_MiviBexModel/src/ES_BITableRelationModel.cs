/*
 * Joins a left group and node to a right group and node within a table. It carries a relation type
 * and field pairs in ReFldList, which starts empty.
 */
using System.Collections.Generic;

namespace MiviBex.Model
{
    public class ES_BITableRelationModel
    {
        public int ReId { get; set; }
        public int TableId { get; set; }
        public int LGroupId { get; set; }
        public int LNodeId { get; set; }
        public int ReType { get; set; }
        public int RGroupId { get; set; }
        public int RNodeId { get; set; }
        public List<ES_BITableReFldModel> ReFldList = new List<ES_BITableReFldModel>();
    }
}
