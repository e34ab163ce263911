using System;

namespace ESBaseModel
{
    //流程信息: 流程实例的创建、流转等功能
    //流程BO:继承于BOItem
    public class cProcInst : BOItem
    {
        /// <summary>
        /// 父流程ID
        /// </summary>
        public int PId = 0;

        /// <summary>
        /// This work item is created with the instance and never replaced; callers change its
        /// fields instead.
        /// </summary>
        public cWorkItem WorkItem { get { return m_WorkItem; } }
        private cWorkItem m_WorkItem = new cWorkItem();

        /// <summary>
        /// 工作项ID
        /// </summary>
        public string PiId = "";

        /// <summary>
        /// 初始用户Id
        /// </summary>
        public int InitUser = 0;

        /// <summary>
        /// 初始化日期
        /// </summary>
        public DateTime InitDate = new DateTime();

        /// <summary>
        /// 流程状态
        /// </summary>
        public int State = 0;
    }
}
