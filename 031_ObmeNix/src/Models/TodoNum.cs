using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Web;

namespace ObmeNix.Models
{
    public class ESTodoNum
    {
        TodoNum_ m_oObject;
        /// <summary>
        /// The given row replaces the fresh object at once, so a null argument makes every property
        /// throw.
        /// </summary>
        public ESTodoNum(TodoNum_ x)
        {
            m_oObject = new TodoNum_();
            m_oObject = x;
        }

        public int UserId { get { return m_oObject.UserId; } }
        public string RtId { get { return m_oObject.RtId; } }
        public string RtName { get { return m_oObject.RtName; } }
        public int TaskId { get { return m_oObject.TaskId; } }
        public string TaskName { get { return m_oObject.TaskName; } }
        public int Num { get { return m_oObject.Num; } }
    }

    public class ESTodoNums : Dictionary<int, ESTodoNum>
    {
        CESTypeConnState m_oConnState;
        TodoNumRepository m_oRepository;
        WxWorkItemsRepository m_oWiRepository;
        public CESError err { get { return m_oRepository.ErrInfo; } }
        public ESTodoNums()
        {
            m_oRepository = new TodoNumRepository();
            m_oWiRepository = new WxWorkItemsRepository();
        }
        /// <summary>
        /// The repositories first built without st are replaced by ones bound to st; the
        /// parameterless constructor leaves m_oConnState null.
        /// </summary>
        public ESTodoNums(CESTypeConnState st)
        {
            m_oRepository=new TodoNumRepository();
            m_oWiRepository= new WxWorkItemsRepository();
            m_oConnState = st;
            m_oRepository = new TodoNumRepository(st);
            m_oWiRepository = new WxWorkItemsRepository(st);
        }
        /// <summary>
        /// Earlier contents are cleared first. Add throws ArgumentException on duplicate TaskIds,
        /// or when a task with id 0 coexists with in-progress items.
        /// </summary>
        public void GetAll(int userId,string filter="")
        {
            Clear();
            List<TodoNum_> arr = m_oRepository.GetAll(userId);
            int i;
            for (i = 0; i < arr.Count; i++)
            {
                Add(arr[i].TaskId, new ESTodoNum(arr[i]));
            }

            //统计待处理任务
            List<WorkItem> todoItems=m_oWiRepository.GetDoing(userId);
            if (todoItems.Count > 0)
            {
                TodoNum_ num = new TodoNum_();
                num.Num = todoItems.Count();
                ESTodoNum oTodoNum = new ESTodoNum(num);

                Add(0, oTodoNum);
            }
        }
    }
}
