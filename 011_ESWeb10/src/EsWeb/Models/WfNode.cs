namespace EsWeb.Models
{
    /// <summary>
    /// 工作项数据结构
    /// </summary>
    public class WfNode
    {
        /// <summary>
        /// 前一工作项
        /// </summary>
        public string PrevWi { get; set; }

        /// <summary>
        /// 待办人
        /// </summary>
        public string ToDoUser { get; set; }

        /// <summary>
        /// 任务名称
        /// </summary>
        public string TaskName { get; set; }

        /// <summary>
        /// 工作项描述
        /// </summary>
        public string WiDesc { get; set; }

        /// <summary>
        /// 预定完成日期
        /// </summary>
        public string ComDate { get; set; }

        /// <summary>
        /// 完成人
        /// </summary>
        public string ComByName { get; set; }

        /// <summary>
        /// 工作项状态
        /// </summary>
        public int State { get; set; }

        /// <summary>
        /// 工作项ID
        /// </summary>
        public string WiId { get; set; }

        /// <summary>
        /// 完成人id
        /// </summary>
        public int ComBy { get; set; }

        /// <summary>
        /// 工作项状态描述
        /// </summary>
        public string StateDesc { get; set; }

        /// <summary>
        /// 工作项类型
        /// </summary>
        public int WiType { get; set; }

        /// <summary>
        /// 案卷ID
        /// </summary>
        public string RcId { get; set; }
    }
}
