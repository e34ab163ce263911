namespace ESCore
{
    using CLDBCommon;

    /// <summary>
    /// 按每个发起单位做的统计
    /// </summary>
    public class DoneNum_
    {
        #region 字段属性
        /// <summary>
        /// The user the counts belong to. DoneNumRepository.GetAll filters on this.
        /// </summary>
        private int comBy;
	    public int ComBy { get { return comBy; } set { comBy = value; } }
        /// <summary>
        /// 流水号
        /// </summary>
        private string rtId;
        /// <summary>
        /// 流水号
        /// </summary>
	    public string RtId { get { return rtId; } set { rtId = value; } }
        /// <summary>
        /// 任务名称
        /// </summary>
        private string rtName;
        /// <summary>
        /// 任务名称
        /// </summary>
	    public string RtName { get { return rtName; } set { rtName = value; } }
        /// <summary>
        /// 任务ID
        /// </summary>
        private int taskId;
        /// <summary>
        /// 任务ID
        /// </summary>
	    public int TaskId { get { return taskId; } set { taskId = value; } }
        /// <summary>
        /// 任务名称
        /// </summary>
        private string taskName;
        /// <summary>
        /// 任务名称
        /// </summary>
	    public string TaskName { get { return taskName; } set { taskName = value; } }
        /// <summary>
        /// Count read from the view for this user, process and task. It is not computed here.
        /// </summary>
        private int num;
	    public int Num { get { return num; } set { num = value; } }
        public string Text { get { return text; } }
        private string text = "";
        public void SetText(string s)
        {
            this.text = s;
        }
        /// <summary>
        /// Public field filled from the view's IconProp column. It stays empty until loaded.
        /// </summary>
        public string IconProp="";
        #endregion
    }
}
