/*
 * Describes how component CId drives component DesCId: either the Auto flag, or a list of manual
 * settings. Each manual setting names an action type, an action field, target ids, and field pairs
 * that map a source TableFldId to a DesTableFldId under the same ManualId.
 */
using System.Collections.Generic;

namespace MiviBex.Model
{
    /// <summary>
    /// 组件联动模型对象类
    /// </summary>
    public class ES_BILinkageModel
    {
        public int CId { get; set; }
        public int DesCId { get; set; }
        public bool Auto { get; set; }
        /// <summary>
        /// ManualList has no initializer and stays null until assigned, so check it before
        /// iterating.
        /// </summary>
        public List<ES_BILinkAgeManualModel> ManualList { get; set; }
    }

    /// <summary>
    /// 组件手工联动配置对象类
    /// </summary>
    public class ES_BILinkAgeManualModel
    {
        public int ManualId { get; set; }
        public string ManualName { get; set; }
        /// <summary>
        /// 动作类型0不变,1静态过滤,2动态过滤
        /// </summary>
        public int ActionType { get; set; }
        public int ActionAFId { get; set; }
        public int DesCId { get; set; }
        public int DesChildCId { get; set; }
        /// <summary>
        /// FldList starts as an empty list, so a new manual setting can take field pairs without a
        /// null check.
        /// </summary>
        public List<ES_BILinkAgeManualFldModel> FldList = new List<ES_BILinkAgeManualFldModel>();
        public int CId { get; set; }
    }

    /// <summary>
    /// 组件手工联动字段对象类
    /// </summary>
    public class ES_BILinkAgeManualFldModel
    {
        public int ManualId { get; set; }

        public int TableFldId { get; set; }

        public int DesTableFldId { get; set; }
    }
}
