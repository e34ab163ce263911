/*
 * Holds the settings of one log backup task: its schedule, target path, which kinds of log to
 * include and whether to delete older data. ESLogBKPlans is a list of these items. LogScope is a
 * bit mask that the five Enable properties test one bit each.
 */
using CE3Rule;
using System;
using System.IO;

namespace CE3Rule
{
    public class ESLogBKPlan :  BOItem
    {
        public int TaskId;
        internal int RecTaskId;
        /// <summary>
        /// 是否删除N天前的数据
        /// </summary>
        public bool DelOld;
        /// <summary>
        /// 删除的天数
        /// </summary>
        public int DelNum;
        public  int DelUnit;
        public string TaskName = "";
        public string Path = "";
        public ESSchedule Schedule = new ESSchedule();
        public bool ClearLog;
        /// <summary>
        /// Flags can be combined, for example 5 = 1 | 4 turns on OptLogEnable and ImLogEnable only.
        /// </summary>
        public int LogScope;//1日志，2登录日志，4即时通讯，8邮件日志,16短信记录
        public string AppIds = "";
        public string DbNames = "";

        public DateTime LastTime = new DateTime(1900,01,01);

        public bool OptLogEnable { get { return (LogScope & 1) == 1; } }
        public bool LoginLogEnable { get { return (LogScope & 2) == 2; } }
        public bool ImLogEnable { get { return (LogScope & 4) == 4; } }
        public bool MailLogEnable { get { return (LogScope & 8) == 8; } }
        public bool SmsLogEnable { get { return (LogScope & 0x10) == 0x10; } }
        public bool Enable = true;
        public ESLogBKPlan() { }

        /// <summary>
        /// Stores the loaded TaskId in RecTaskId and marks the item as already stored in the
        /// database.
        /// </summary>
        internal override void RefreshByDB_()
        {
            RecTaskId = TaskId;
            ExistsInDB = true;
        }
    }
    public class ESLogBKPlans : BOList<ESLogBKPlan>
    {
        public ESLogBKPlans() { }
    }
}
