using System.Web;

namespace EsWeb.Models
{
    public class ESDoneNum
	{
		//构造函数
		public ESDoneNum(DoneNum_ x)
        {
            m_oObject = x;
        }
        //成员变量--------
        private DoneNum_ m_oObject = new DoneNum_();
        //属性------------

        /// <summary>
        /// 字段: ComBy
        /// </summary>
        public int ComBy
        {
            get
            {
                return m_oObject.ComBy;
            }
        }
        /// <summary>
        /// 字段: RtId
        /// </summary>
        public string RtId
        {
            get
            {
                return m_oObject.RtId;
            }
        }
        /// <summary>
        /// 字段: RtName
        /// </summary>
        public string RtName
        {
            get
            {
                return m_oObject.RtName;
            }
        }
        /// <summary>
        /// 字段: TaskId
        /// </summary>
        public int TaskId
        {
            get
            {
                return m_oObject.TaskId;
            }
        }
        /// <summary>
        /// 字段: TaskName
        /// </summary>
        public string TaskName
        {
            get
            {
                return m_oObject.TaskName;
            }
        }
        /// <summary>
        /// 字段: Num
        /// </summary>
        public int Num
        {
            get
            {
                return m_oObject.Num;
            }
        }
        /// <summary>
        /// 字段: IconProp
        /// </summary>
        public string IconProp
        {
            get
            {
                return m_oObject.IconProp;
            }
        }
    }
	
}
