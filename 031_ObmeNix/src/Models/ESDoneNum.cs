/*
 * Read-only view over a DoneNum_ that exposes its ComBy, RtId, RtName, TaskId, TaskName and Num
 * values through getters.
 */
using ESBasic;

namespace ObmeNix.Models
{
    public class ESDoneNum
    {
        private DoneNum_ m_oObject;

        public ESDoneNum(DoneNum_ x)
        {
            this.m_oObject = new DoneNum_();
            // The instance created on the line above is replaced by x, so every getter reads the
            // object passed in.
            m_oObject = x;
        }

        public int ComBy
        {
            get { return this.m_oObject.ComBy; }

        }

        public string RtId
        {
            get { return this.m_oObject.RtId; }

        }

        public string RtName
        {
            get { return this.m_oObject.RtName; }

        }

        public int TaskId
        {
            get { return this.m_oObject.TaskId; }

        }

        public string TaskName
        {
            get { return this.m_oObject.TaskName; }

        }

        public int Num
        {
            get { return this.m_oObject.Num; }

        }


    }
}
