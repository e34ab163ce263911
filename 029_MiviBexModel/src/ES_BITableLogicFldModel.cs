/*
 * Holds one field pair of a table logic link: a source and a destination field id, each with its
 * name, grouped under LogicId.
 */
using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 表逻辑主表过滤对象类
    /// </summary>
    public class ES_BITableLogicFldModel
    {
        public int LogicId { get; set; }
        public int SrcTableFldId { get; set; }
        public string SrcTableFldName { get; set; }
        public int DesTableFldId { get; set; }
        public string DesTableFldName { get; set; }
    }
}
