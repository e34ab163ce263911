using System.Xml.Serialization;

namespace MiviBex.Model
{
    /// <summary>
    /// 表关联子组对象类
    /// </summary>
    public class ES_BITableReGroupModel
    {
        /// <summary>
        /// Sub group of a table relation model. Its FilterCond and RuleSpec apply to the group
        /// identified by GroupId within the table given by TableId.
        /// </summary>
        public int GroupId { get; set; }
        public int TableId { get; set; }
        public string FilterCond { get; set; }
        public string RuleSpec { get; set; }
        public string Margin { get; set; }
        // The group's index as ES_BITableReGroupDAL stores it.
        public int GroupIndex { get; set; }
    }
}
