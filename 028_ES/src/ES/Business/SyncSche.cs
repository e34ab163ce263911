/*
 * Records one run of a sync schedule: sync id, schedule number, start and end time, state and
 * message. ESSyncSches is the list type for these records. A new record starts unexecuted with an
 * empty message. RefreshByDB_ only marks it as loaded.
 */
using System;

namespace ES.Business
{
    /// <summary>
    /// 同步调度
    /// </summary>
    public class ESSyncSche : BOItem
    {
        int m_syncId;
        /// <summary>
        /// 同步调度id
        /// </summary>
        public int SyncId { get { return m_syncId; } set { m_syncId = value; } }

        int m_schNo;
        /// <summary>
        /// 调度序号
        /// </summary>
        public int SchNo { get { return m_schNo; } set { m_schNo = value; } }

        DateTime m_pTime;
        /// <summary>
        /// 开始时间
        /// </summary>
        public DateTime Ptime { get { return m_pTime; } set { m_pTime = value; } }

        DateTime m_eTime;
        /// <summary>
        /// 结束时间
        /// </summary>
        public DateTime ETime { get { return m_eTime; } set { m_eTime = value; } }

        CESEnum_SyncScheState m_state;
        /// <summary>
        /// 状态
        /// </summary>
        public CESEnum_SyncScheState State { get { return m_state; } set { m_state = value; } }

        string m_msg;
        /// <summary>
        /// 信息
        /// </summary>
        public string Msg { get { return m_msg; } set { m_msg = value; } }

        public ESSyncSche()
        {
            SyncId = 0;
            SchNo = 0;
            // Both times start at the local clock when the object is made, so a new record shows a
            // zero-length run until real times are assigned.
            Ptime = DateTime.Now;
            ETime = DateTime.Now;
            State = CESEnum_SyncScheState.Unexec;
            Msg = "";
        }

        internal override void RefreshByDB_()
        {
            ExistsInDB = true;
        }
    }

    public class ESSyncSches : BOList<ESSyncSche>
    {
    }
}
