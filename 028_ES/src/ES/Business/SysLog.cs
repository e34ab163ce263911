/*
 * Stores and reads the system operation log in table ES_SysLog of the ESSystem database. Task
 * schedule history sits in a one-to-many subtable. Init_, run by the constructor, declares both
 * tables and their fields. Add, ClearSysLog and SaveSysLog each clear earlier values, open a
 * transaction, fill row 0 through m_setLog, insert it with Add2DB and commit. GetAll pages through
 * filtered log rows, and GetTaskHis reads a task's run history. Every public call catches its own
 * exceptions, records them with SetErr and returns false or null.
 */
using System;
using CLDBCommon;

namespace ES.Business
{
    /// <summary>
    /// 过滤系统日志
    /// </summary>
    public class CESType_FilterSysLog
    {
        /// <summary>
        /// Filter used by GetAll. An empty Desc means no text filter. A StartDate or EndDate left
        /// at DateTime.MinValue means that bound is unset.
        /// </summary>
        string m_desc;
        /// <summary>
        /// 操作描述
        /// </summary>
        public string Desc { get { return m_desc; } set { m_desc = value; } }

        /// <summary>
        /// 操作时间开始日期
        /// </summary>
        public DateTime StartDate = DateTime.MinValue;
        /// <summary>
        /// 操作时间结束日期
        /// </summary>
        public DateTime EndDate = DateTime.MinValue;
    }

    /// <summary>
    /// 系统日志仓库
    /// </summary>
    public class ESSysLogRepo : BOSet
    {
        /// <summary>
        /// 构造函数
        /// </summary>
        public ESSysLogRepo()
        {
            // Init_ runs here, so the table and field layout exists before any other call.
            Init_();
        }
        /// <summary>
        /// 连接数据库
        /// </summary>
        /// <param name="st"></param>
        /// <param name="otherDB"></param>
        /// <param name="localDbKey"></param>
        public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            // The otherDB and localDbKey arguments are ignored, so the connection always goes to
            // ESSystem.
            base.Connect(st, "ESSystem");
        }
        /// <summary>
        /// 初始化
        /// </summary>
        protected override void Init_()
        {
            SetMainTable("ES_SysLog", "", "", "", "", "ESSystem");

            // Main-table columns: LogId is a string of up to 20 characters, and OpDesc holds up to
            // 500. OpTime has length 0, like every DateTime and Int column here.
            AddFldInMain("LogId", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            AddFldInMain("OpTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("FuncName", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false);
            AddFldInMain("OpDesc", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false);

            //任务调度日志
            AddSubTable("ES_TaskSche", "ES_v_TaskSche", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "ESSystem");
            AddFldInSub("ES_TaskSche", "SchNo", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true,
                    CESEnum_SysId.none, false, "", true);

            AddFldInSub("ES_TaskSche", "TaskId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
                    CESEnum_SysId.none, false, "", true);

            AddFldInSub("ES_TaskSche", "PTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_v_TaskSche_pTime), "", 0, false,
                    CESEnum_SysId.none, false, "", true);

            AddFldInSub("ES_TaskSche", "ETime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_v_TaskSche_eTime), "", 0, false,
                    CESEnum_SysId.none, false, "", true);

            AddFldInSub("ES_TaskSche", "State", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false,
                    CESEnum_SysId.none, false, "", true);

            AddFldInSub("ES_TaskSche", "Msg", ESDataTypes.String, GetDisplayName(Enum_DispName.ES_v_TaskSche_msg), "", 1000, false,
                    CESEnum_SysId.none, false, "", true);


            // Db has no display name. GetTaskHis filters on it so that only the current database's
            // runs are returned.
            AddFldInSub("ES_TaskSche", "Db", ESDataTypes.String, "", "", 256, false,
                    CESEnum_SysId.none, false, "", true);
        }
        /// <summary>
        /// 把日志设置到表类中
        /// </summary>
        /// <param name="log"></param>
        /// <param name="rowN"></param>
        void m_setLog(ESLogItem log, int rowN = 0)
        {
            // OpTime comes from SetFldValueCurrentTime, not from the log item. rowN defaults to 0,
            // so each caller here fills a single row.
            MainTable.SetFldValue("LogId", log.LogId, log.LogId, rowN);
            MainTable.SetFldValueCurrentTime("OpTime", rowN);
            MainTable.SetFldValue("FuncName", log.FuncName, rowN);
            MainTable.SetFldValue("OpDesc", log.OpDesc, rowN);
        }
        /// <summary>
        /// 添加系统操作日志
        /// </summary>
        /// <param name="log"></param>
        /// <returns></returns>
        public bool Add(ESLogItem log)
        {
            bool bTran = false;
            try
            {
                // Clears the previous call's values and filters, so only this log row is inserted.
                ClearValuesAndFilter();
                BeginTrans(ref bTran);

                // Fetches one new id from the SysIdLogId sequence inside the transaction. The id
                // is written back into log, so the caller can read it.
                string idNow = DBHelper.GetSysId_s(m_oConnState, CESEnum_SysId.SysIdLogId, 1);
                log.LogId = idNow;
                m_setLog(log);

                bool bFlag = MainTable.Add2DB();
                if (!bFlag)
                {
                    // A failed insert becomes an exception. The commit is then skipped, and the
                    // catch below records the message.
                    ThrowError(MainTable.ErrInfo);
                }

                return CommitTrans(ref bTran);
            }
            catch (Exception exp)
            {
                SetErr("Error in ESSysLogRepo.Add :" + exp.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                // EndTrans runs after either outcome and gets bTran, so it can settle the
                // transaction that BeginTrans opened.
                EndTrans(bTran);
            }
        }

        /// <summary>
        /// 获取所有日志
        /// </summary>
        /// <param name="pageSize"></param>
        /// <param name="rowCount"></param>
        /// <param name="pageNo"></param>
        /// <param name="filter"></param>
        /// <param name="orderBy"></param>
        /// <returns></returns>
        public CLDBCommon.IESRecordset GetAll(CESType_FilterSysLog filter, ref int rowCount, int pageSize = 0, int pageNo = 0, string orderBy = "OpTime desc")
        {
            try
            {
                ClearValuesAndFilter();
                //处理查询条件
                if (filter.StartDate > filter.EndDate)
                {
                    filter.EndDate = DateTime.MinValue;
                }

                if (filter.StartDate != DateTime.MinValue && filter.EndDate != DateTime.MinValue)
                {
                    if (filter.StartDate <= filter.EndDate)
                    {
                        // Both bounds are widened to whole days. A start on day 3 at 14:00 and an
                        // end on day 5 give day 3 00:00:00 to day 5 23:59:59.
                        MainTable.SetFilter("OpTime", filter.StartDate.Date, "between", filter.EndDate.Date.AddDays(1).AddSeconds(-1));
                    }
                }
                else if (filter.StartDate != DateTime.MinValue)
                {
                    // With only a start, the exact time is used and not cut to midnight, unlike
                    // the both-bounds case.
                    MainTable.SetFilter("OpTime", filter.StartDate, ">=");
                }
                else if (filter.EndDate != DateTime.MinValue)
                {
                    // With only an end, rows must be earlier than the end plus one day. An end at
                    // midnight of day 5 admits everything before midnight of day 6.
                    MainTable.SetFilter("OpTime", filter.EndDate.AddDays(1), "<");
                }

                if (!string.IsNullOrEmpty(filter.Desc))
                {
                    MainTable.SetFilter("OpDesc", filter.Desc, "like");
                }

                int optMode = 0;
                // pageNo and rowCount are passed by ref, so the paging helper can write back the
                // page it used and the row count. Only the time, function and description columns
                // are returned, and the default order is newest first.
                var rs = MainTable.GetRsOnePage(pageSize, ref pageNo, ref optMode, ref rowCount,
                                "OpTime,FuncName,OpDesc", orderBy);

                if (rs == null)
                {
                    // A null recordset is turned into an exception. The caller then gets null,
                    // with the error recorded by SetErr.
                    ThrowError(MainTable.ErrInfo);
                }

                return rs;
            }
            catch (Exception exp)
            {
                SetErr("Error in ESSysLogRepo.GetAll:" + exp.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }
        /// <summary>
        /// 清空日志
        /// </summary>
        /// <returns></returns>
        public bool ClearSysLog(bool saveBackUp = false, string bkFilePath = "")
        {
            bool bTran = false;
            try
            {
                ClearValuesAndFilter();
                BeginTrans(ref bTran);
                if (saveBackUp)
                {
                    // The backup is written inside this same transaction, before the delete, so
                    // the file holds the rows that are about to be removed; a failed backup stops
                    // the clear.
                    if (!SaveSysLog(bkFilePath))
                    {
                        return false;
                    }
                }
                // Runs with the filter cleared at the start of this method, and inside the same
                // transaction as the optional backup.
                bool bFlag = MainTable.Delete(true);
                if (!bFlag)
                {
                    ThrowError(MainTable.ErrInfo);
                }

                // After the delete, a log entry for the clear is inserted in the same transaction.
                // A committed clear therefore leaves this one record behind.
                ESLogItem log = new ESLogItem(ResourceExternal.Name(26703), 
                    ResourceExternal.Name(26703), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                log.LogId = DBHelper.GetSysId_s(st, CESEnum_SysId.SysIdLogId, 1);
                m_setLog(log);

                bFlag = MainTable.Add2DB();
                if (!bFlag)
                {
                    ThrowError(MainTable.ErrInfo);
                }

                return CommitTrans(ref bTran);
            }
            catch (Exception exp)
            {
                SetErr("Error In ESSysLogRepo.ClearSysLog:" + exp.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(bTran);
            }
        }
        /// <summary>
        /// 保存日志
        /// </summary>
        /// <returns></returns>
        public bool SaveSysLog(string bkFilePath)
        {
            System.IO.FileStream fs = null;
            System.IO.StreamWriter stRe = null;

            bool bTran = false;
            try
            {
                ClearValuesAndFilter();
                BeginTrans(ref bTran);
                // Loads every row's time, function and description with no filter, so the backup
                // covers the whole table.
                bool bFlag = MainTable.GetList(false, "OpTime,FuncName,OpDesc", "");
                if (!bFlag)
                {
                    ThrowError(MainTable.ErrInfo);
                }

                // FileMode.Create overwrites an existing file. FileShare.None keeps other readers
                // and writers out while the backup is written.
                fs = System.IO.File.Open(bkFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write,
                    System.IO.FileShare.None);

                stRe = new System.IO.StreamWriter(fs);

                for (int rowI = 0; rowI < MainTable.RecordNum; rowI++)
                {

                    // Each row becomes one tab-separated line: time, function name, description.
                    // The time is formatted by DateTime's default ToString in the current culture.
                    stRe.WriteLine(MainTable.GetFldValue<DateTime>("OpTime", rowI) + "\t" +
                        MainTable.GetFldValue<string>("FuncName", rowI) + "\t" +
                        MainTable.GetFldValue<string>("OpDesc", rowI));
                }
                stRe.Close();
                fs.Close();
                //插入操作记录
                ClearValuesAndFilter();
                ESLogItem log = new ESLogItem(ResourceExternal.Name(26701), 
                    ResourceExternal.Name(26701), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                log.LogId = DBHelper.GetSysId_s(m_oConnState, CESEnum_SysId.SysIdLogId, 1);
                m_setLog(log);

                bFlag = MainTable.Add2DB();
                if (!bFlag)
                {
                    ThrowError(MainTable.ErrInfo);
                }
                return CommitTrans(ref bTran);
            }
            catch (Exception exp)
            {
                // The success path closes both streams before commit. This branch closes whichever
                // streams were opened before the failure, so the file is not left locked.
                if (null != stRe)
                    stRe.Close();
                if (null != fs)
                    fs.Close();
                SetErr("Error in ESSysLogRepo.SaveSysLog:" + exp.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                EndTrans(bTran);
            }
        }

        public CLDBCommon.IESRecordset GetTaskHis(int taskId, bool asAlias = true)
        {
            try
            {
                ClearValuesAndFilter();

                // History comes from the ES_TaskSche subtable, not the main log table.
                BOTable subTab = SubTable("ES_TaskSche");
                subTab.SetFilter("TaskId", taskId);
                // st.db limits the rows to the database of the current connection.
                subTab.SetFilter("Db", st.db);
                // Returns start, end, state and message for each run, newest first. asAlias is
                // passed straight to GetRs.
                var rs = subTab.GetRs(false, "PTime,ETime,State,Msg", " PTime desc ", 0, asAlias);

                if (rs == null)
                {
                    ThrowError(subTab.ErrInfo);
                }

                return rs;
            }
            catch (Exception exp)
            {
                SetErr("Error in ESSysLogRepo.GetTaskHis:" + exp.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }
    }
}
