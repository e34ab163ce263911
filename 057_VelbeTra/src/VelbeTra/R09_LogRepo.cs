/*
 * Log query criteria and a log repository: CESType_FilterLog filters by log type, date range,
 * users, processes, description, computer and record ids, CESType_FilterLoginLog filters login
 * logs, and ESLogRepo keeps one log item.
 */
using System;
using CLDBCommon;

namespace VelbeTra
{
    public class CESType_FilterLog
    {
        /// <summary>
        /// -1：不筛选,0：自动任务,1：操作日志,2：错误日志,3：Db备份日志
        /// </summary>
        public int LogType;
        /// <summary>
        /// startDate and endDate default to DateTime.MinValue when left unset, since DateTime is a
        /// value type.
        /// </summary>
        public DateTime startDate;
        public DateTime endDate;
        public string userIds;
        public string userNames;
        public string rtIds;
        public string rtNames;
        public string Desc;

        public string computer;

        /// <summary>
        /// 流程编号查询条件字段
        /// </summary>
        public string rcIds;

        /// <summary>
        /// 是否筛选流程编号为空的记录
        /// </summary>
        public bool emptyRcId;

    }

    /// <summary>
    /// 登录日志查询条件类
    /// </summary>
    public class CESType_FilterLoginLog
    {
        public DateTime startDate;
        public DateTime endDate;
        public string likeStr;
        public string userIds;
        public string deptIds;
    }

    public class ESLogRepo : BOSet
    {
        ESLogItem log;         // 用于构建新批记录
    }
}
