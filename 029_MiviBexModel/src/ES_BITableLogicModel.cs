/*
 * Holds a logic link from a source table to a destination table within table TableId, with names
 * carried beside the ids.
 */
using System.Collections.Generic;

using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 表逻辑关联对象类
    /// </summary>
    public class ES_BITableLogicModel
    {
        public int LogicId { get; set; }
        public int TableId { get; set; }
        public int SrcTableId { get; set; }
        public string SrcTableName { get; set; }
        public int DesTableId { get; set; }
        public string DesTableName { get; set; }
        /// <summary>
        /// FldList starts empty and holds ES_BITableLogicFldModel pairs that share this LogicId.
        /// </summary>
        public List<ES_BITableLogicFldModel> FldList = new List<ES_BITableLogicFldModel>();
    }
}
