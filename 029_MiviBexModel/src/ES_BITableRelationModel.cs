/*
 * Holds one relation in table TableId between a left group and node and a right group and node, of
 * kind ReType.
 */
using System.Collections.Generic;

using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 关联模型对象类
    /// </summary>
    public class ES_BITableRelationModel
    {
        public int ReId { get; set; }
        public int TableId { get; set; }
        public int LGroupId { get; set; }
        public int LNodeId { get; set; }
        public int ReType { get; set; }
        public int RGroupId { get; set; }
        public int RNodeId { get; set; }
        /// <summary>
        /// ReFldList starts empty and holds the field pairs that join the two sides under the same
        /// ReId.
        /// </summary>
        public List<ES_BITableReFldModel> ReFldList = new List<ES_BITableReFldModel>();
    }
}
