/*
 * Holds one user's per-task counts from the done list, keyed by task id, with each repository row
 * wrapped in an ESDoneNum. GetAll clears the dictionary and refills it from DoneNumRepository. err
 * exposes that repository's error info.
 */
using System.Collections.Generic;
using System.Web;
using CLDBCommon;

namespace EsWeb.Models
{
    public class ESDoneNums : Dictionary<int, ESDoneNum>
    {
        private CESTypeConnState m_oConnState;
        #region 属性

        public CESError err
        {
            get
            {
                return m_oRepository.ErrInfo;
            }
        }
        #endregion

        /// <summary>
        /// Replaced in the state constructor by a repository bound to the connection.
        /// </summary>
        private DoneNumRepository m_oRepository = new DoneNumRepository();
        public ESDoneNums()
        {

        }
        public ESDoneNums(CESTypeConnState st)
        {
            m_oConnState = st;
            m_oRepository = new DoneNumRepository(st);
        }

        /// <summary>
        /// 获取指定用户的所有已办的各任务未读数
        /// </summary>
        /// <param name="userId">用户Id</param>
        /// <param name="filter">过滤，目前不支持;当前已改为反查，新消息不会递增</param>
        public void GetAll(int userId, string filter = "")
        {
            this.Clear();
            List<DoneNum_> lst = m_oRepository.GetAll(userId);
            for (int i = 0; i < lst.Count; i++)
            {
                // Add throws if two rows share a TaskId.
                this.Add(lst[i].TaskId, new ESDoneNum(lst[i]));
            }
        }
    }
}
