using System;
using System.Collections.Generic;

namespace ESBO {
    /// <summary>
    /// Plain data holder with no behaviour; the Ding, Wx and Fs user ids are carried alongside the
    /// login and display name of the assignee.
    /// </summary>
    public class TodoItem {
        public string RcId { get; set; }
        public string WiId { get; set; }
        public string PiId { get; set; }
        public int TaskId { get; set; }
        public int WiType { get; set; }
        public string WiDesc { get; set; }
        public int State { get; set; }
        public DateTime DlDate { get; set; }
        public string RtId { get; set; }
        public string RtName { get; set; }
        public string TaskName { get; set; }
        public string AssignedToLogin { get; set; }
        public string AssignedToName { get; set; }
        public string AssignedToWxUserId { get; set; }
        public string AssignedToDingUserId { get; set; }
        public string AssignedToFsUserId { get; set; }
        public string PrevWiId { get; set; } // 当是退回操作或跳回处理时，退过来的那个工作项的Id;
        public bool ReadOnlyTask { get; set; } // 是否允许更新任务处理操作;
    }
    
    public class Todolist : ESBaseObj {
        CLDBCommon.DBMSTypes _dbmsType;
        /// <summary>
        /// Stored in a plain backing field with no validation; the constructors never set it.
        /// </summary>
        public override CLDBCommon.DBMSTypes DBMSType2 { get { return _dbmsType; } set { _dbmsType = value; } }
        List<TodoItem> _items = new List<TodoItem>();
        TodoRepository _todoRep = new TodoRepository();
        cTmpRepo _tmpRep = new cTmpRepo(); 

        public Todolist(CESTypeConnState a) {
            _todoRep.Connect(a);
            _tmpRep.Connect(a);
        }
        /// <summary>
        /// Chains to the connecting constructor, so both repositories are connected before the
        /// query runs.
        /// </summary>
        public Todolist(CESTypeConnState a, int userId, int state) : this(a) {
            // Clears any earlier error so ErrInfo reflects only this load.
            ErrInfo.Reset();
            List<TodoItem> all = _todoRep.GetAll(userId, state);
            if (all == null) {
                SetErr(_todoRep.ErrInfo); return;
            }
            _items = all;
        }
        public List<TodoItem> Items { get { return _items; } }

        public string RtId { get; set; }
        public int TaskId { get; set; }
        public string Title { get; set; }
        
    }
    
}
