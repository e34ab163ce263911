/*
 * Builds the list of completed-work items for one user from DoneRepository. DoneItem carries one
 * row's identifiers, names and permission flags, while Donelist holds a connected repository and
 * the item list. The one-argument constructor only connects; the three-argument one also loads the
 * items and, on failure, copies the repository's error and keeps the empty list.
 */
namespace ESCore
{
    using System.Collections.Generic;
    using CLDBCommon;
    /// <summary>
    /// ITEM
    /// </summary>
    public class DoneItem
    {
        public string RcId { get; set; }
        public string WiId { get; set; }
        public string PiId { get; set; }
        public int TaskId { get; set; }
        public string WiDesc { get; set; }
        public string RtId { get; set; }
        public string RtName { get; set; }
        public string TaskName { get; set; }
        public int IsFirst { get; set; }
        public bool CanUndo { get; set; }
        public bool CanDel { get; set; }
        public bool CanWatchWfProc { get; set; }
    }

    /// <summary>
    /// LIST
    /// </summary>
    public class Donelist : ESBaseObj
    {
        #region constructors
        /// <summary>
        /// Backing field for DBMSType2; it is only stored and returned here.
        /// </summary>
        private CLDBCommon.DBMSTypes dbmsType;

        public override CLDBCommon.DBMSTypes DBMSType2
        {
            get { return dbmsType; }
            set { dbmsType = value; }
        }
        /// <summary>
        /// 流程ID
        /// </summary>
        string rtId;
        public string RtId
        {
            get { return rtId; }
            set { rtId = value; }
        }
        /// <summary>
        /// 任务ID
        /// </summary>
        int taskId;
        public int TaskId
        {
            get { return taskId; }
            set { taskId = value; }
        }
        public string Title { get; set; }
        /// <summary>
        /// 所有的item
        /// </summary>
        private List<DoneItem> items = new List<DoneItem>();

        /// <summary>
        /// Returns the list itself, not a copy, so changes made by callers show up in this object.
        /// </summary>
        public List<DoneItem> Items => items;
        /// <summary>
        /// 数据
        /// </summary>
        DoneRepository doneRepository = new DoneRepository();

        /// <summary>
        /// 构造方法一个参数
        /// </summary>
        /// <param name="connTypeState"></param>
        public Donelist(CESTypeConnState connTypeState)
            : base()
        {
            // The repository is created with the object and connected here with an empty database
            // name; the three-argument constructor also runs this first.
            doneRepository.Connect(connTypeState, "");
        }

        /// <summary>
        /// 构造方法，获取已办列表
        /// </summary>
        /// <param name="connTypeState"></param>
        /// <param name="ComBy"></param>
        /// <param name="perPage"></param>
        public Donelist(CESTypeConnState connTypeState, int ComBy, int perPage)
            : this(connTypeState)
        {
            this.ErrInfo.Reset();
            // perPage is passed straight to GetAll; only a null result is treated as failure.
            var it = doneRepository.GetAll(ComBy,perPage);
            if(it == null)
            {
                this.SetErr(doneRepository.ErrInfo);
                return;
            }
            this.items = it;
        }
        #endregion
    }
}
