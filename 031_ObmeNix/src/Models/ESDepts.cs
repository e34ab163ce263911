/*
 * Holds departments keyed by their Id and loads them through an ESDeptRepo. The constructor that
 * takes a connection state also connects that repository. GetAll empties the dictionary and
 * refills it from the repository's full list, and err exposes the repository's last error.
 */
using System.Collections.Generic;
using System.Web;

namespace ObmeNix.Models
{
    /// <summary>
    /// 营运单位Model
    /// </summary>
    public class ESDepts : System.Collections.Generic.Dictionary<int, ESDept>
    {
        private CESTypeConnState m_oConnState = default(CESTypeConnState);

        ESDeptRepo m_oRepository;

        /// <summary>
        /// 获取当前对象操作结果错误
        /// </summary>
        public CESError err
        {
            get { return m_oRepository.ErrInfo; }
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        public ESDepts()
        {
            m_oRepository = new ESDeptRepo();
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="st"></param>
        public ESDepts(CESTypeConnState st)
        {
            m_oRepository = new ESDeptRepo();
            m_oConnState = st;
            m_oRepository.Connect(st, "", "");
        }


        /// <summary>
        /// 加载所有记录
        /// </summary>
        public void GetAll()
        {
            // Clearing first keeps entries from an earlier load from surviving a reload.
            this.Clear();
            global::ESDepts oData = m_oRepository.GetList(-1, "");
            for (int i = 0; i < oData.Count; i++)
            {
                // Add throws on a repeated Id, so two records sharing an Id stop the load partway
                // through.
                this.Add(oData[i].Id, oData[i]);
            }
        }
    }
}
