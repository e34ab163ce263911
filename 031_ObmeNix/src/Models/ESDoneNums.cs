/*
 * Holds the done counts of one user in a dictionary keyed by TaskId. GetAll fills it from
 * DoneNumRepository, and err passes on the repository's error information.
 */
using System.Collections.Generic; 
using ESBasic;

namespace ObmeNix.Models
{
    public class ESDoneNums : Dictionary<int, ESDoneNum>
    {
        #region //变量

        private CESTypeConnState m_oConnState; //连接状态

        private DoneNumRepository m_oRepository;

        #endregion

        #region //属性

        /// <summary>
        /// Forwards the repository's ErrInfo, so it reflects the latest repository call.
        /// </summary>
        public CESError err
        {
            get { return this.m_oRepository.ErrInfo; }
        }

        #endregion

        #region //构造函数

        /// <summary>
        /// 默认构造函数。
        /// </summary>
        public ESDoneNums()
        {
            this.m_oRepository = new DoneNumRepository(); 
        }

        /// <summary>
        /// 以连接状态初始化。
        /// </summary>
        /// <param name="st">连接状态。</param>
        public ESDoneNums(CESTypeConnState st)
        {
            this.m_oRepository = new DoneNumRepository();
            this.m_oConnState = st;
            // This repository, built with the connection state, replaces the one created two lines
            // earlier and is the one GetAll uses.
            this.m_oRepository = new DoneNumRepository(st);
        }

        #endregion

        #region //方法_查询
        /// <summary>
        /// 远端获取所有任务。
        /// </summary>
        public void GetAll(int userId, string filter="")//filter进展类型英文分号隔开组合
        {
            // Clears first, so the dictionary holds only the list returned for this userId.
            base.Clear();
            List<DoneNum_> list = this.m_oRepository.GetAll(userId);
            for (int i=0;i< list.Count;i++)
            {
                // Keyed by TaskId; two rows with the same TaskId make Add throw ArgumentException.
                this.Add(list[i].TaskId, new ESDoneNum(list[i]));
            }

        }
     
        #endregion

    }
}
