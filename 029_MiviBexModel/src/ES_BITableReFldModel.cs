/*
 * Holds one joined field pair of relation ReId, matching a left field id to a right field id.
 */
using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 表关联字段对象类
    /// </summary>
    public class ES_BITableReFldModel
    {
        public int ReId { get; set; }
        public int LTableFldId { get; set; }
        public int RTableFldId { get; set; }
    }
}
