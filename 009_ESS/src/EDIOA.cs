/*
 * Records, lists, backs up and clears system log entries through a BOSet repository, and defines
 * the filter type that GetAll reads. Init_ registers the v_sys_log main table and a one-to-many
 * task-period sub-table. Every public operation starts with ClearValuesAndFilter, so values or
 * filters left by an earlier call are not carried over. Writes run between BeginTrans and
 * CommitTrans, with EndTrans in finally, and each new row gets its id from DBHelper.GetSysId_s
 * before setFldValue fills row 0. Table failures are passed to ThrowError with ErrInfo, and caught
 * exceptions are recorded with SetErr and reported as false or null.
 */
using System;

/// <summary>
/// Criteria for GetAll. DateTime.MinValue in either date means that bound is unset, and an empty
/// Desc means no message filter; the constructor starts every member in that unset state.
/// </summary>
public class CESType_FilterSysLog
{
    public System.DateTime StartDate;
    public System.DateTime EndDate;
    private string _desc;

    public string Desc
    {
        set { _desc = value; }
        get { return _desc; }
    }

    public CESType_FilterSysLog()
    {
        _desc = "";
        StartDate = System.DateTime.MinValue;
        EndDate = System.DateTime.MinValue;
    }
}


public class ESSysLogRepo : BOSet
{
    public ESSysLogRepo()
    {
        // Table and field definitions are registered here, so they exist before Connect or any
        // query runs.
        Init_();
    }

    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, BOSet.enum_Table.v_sys_log.ToString(), "");
    }

    protected override void Init_()
    {
        // The main table reads v_sys_log and maps to BO_SysLog. Of the four main fields, only
        // sys_id passes true in the flag after its length.
        SetMainTable(BOSet.enum_Table.v_sys_log.ToString(), "", "", "", "", BOSet.enum_Table.BO_SysLog.ToString());

        AddFldInMain("sys_id", CLDBCommon.ESDataTypes.String, GetDisplayName(
             Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", "");
        AddFldInMain("sys_id_name", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.
            ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
        AddFldInMain("log_id", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.
            ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "");
        AddFldInMain("log_msg", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.
            ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "");

        // The sub-table is joined on pId=Id as one-to-many, with save action none. GetTaskHis is
        // the only method here that queries it.
        AddSubTable(BOSet.enum_Table.BO_SysTaskPeriod.ToString(), "pId=Id", "", "", false,
            BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, BOSet.enum_Table.BO_SysTaskHistory.ToString(), "");
        AddFldInSub("Id", "Id", CLDBCommon.ESDataTypes.Int, GetDisplayName(
            Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false);
        AddFldInSub("pId", "pId", CLDBCommon.ESDataTypes.Int, GetDisplayName(
            Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
        AddFldInSub("pTime", "pTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(
            Enum_DispName.ES_v_TaskSche_pTime), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
        AddFldInSub("eTime", "eTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(
            Enum_DispName.ES_v_TaskSche_eTime), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
        AddFldInSub("result", "result", CLDBCommon.ESDataTypes.Int, GetDisplayName(
            Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false);
        AddFldInSub("msg", "msg", CLDBCommon.ESDataTypes.String, GetDisplayName(
            Enum_DispName.ES_v_TaskSche_msg), "", 1000, false, CESEnum_SysId.none, false, "", true, "", false, false);



        return;
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }



    /// <summary>
    /// Fills one MainTable row (row 0 by default) from log: its id, the current time as
    /// add_date_time, the function name and the description. Callers assign log.LogId before
    /// calling this.
    /// </summary>
    void setFldValue(ESLogItem log, int ndxRow = 0)
    {
        MainTable.SetFldValue("log_id", log.LogId, log.LogId, ndxRow);
        MainTable.SetFldValueCurrentTime("add_date_time", ndxRow);
        MainTable.SetFldValue("func_name", log.FuncName, ndxRow, false, null);
        MainTable.SetFldValue("op_desc", log.OpDesc, ndxRow, false, null);
    }

    /// <summary>
    /// Allocates a new log id and writes it back into the caller's log object, then inserts the row
    /// and commits. Any failure returns false with the message set through SetErr, and the finally
    /// block ends the transaction whether or not the commit ran.
    /// </summary>
    public bool Add(ESLogItem log)
    {
        bool blnTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref blnTrans);
            string pk = DBHelper.GetSysId_s(m_oConnState, CESEnum_SysId.SysIdLogId, 1, "");
            log.LogId = pk;
            setFldValue(log);
            bool bln = MainTable.Add2DB(-1, "", true);
            if (!bln) ThrowError(MainTable.ErrInfo);
            return CommitTrans(ref blnTrans);
        }
        catch (Exception ex)
        {
            SetErr("ESSysLogRepo.Add() exception:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(blnTrans);
        }
    }

    /// <summary>
    /// Returns one page of log rows ordered by add_date_time descending, filtered by date range and
    /// message text. rowCount is passed by ref to GetRsOnePage, and pageSize and pageNo default to
    /// 0.
    /// </summary>
    public CLDBCommon.IESRecordset GetAll(CESType_FilterSysLog filter, ref int rowCount, int pageSize = 0, int pageNo = 0)
    {
        CLDBCommon.IESRecordset rs;
        int rowCountThisPage;
        try
        {
            ClearValuesAndFilter();
            // A reversed range drops the end date, and this changes the caller's filter object.
            // For example, with StartDate on day D+1 and EndDate on day D, EndDate becomes
            // MinValue and only the StartDate branch below applies.
            if (filter.StartDate > filter.EndDate)
            {
                filter.EndDate = System.DateTime.MinValue;
            }
            if (filter.StartDate != System.DateTime.MinValue && filter.EndDate != System.DateTime.MinValue)
            {
                if (filter.StartDate <= filter.EndDate)
                {
                    // With both dates set, the range is widened to whole days. StartDate is cut to
                    // midnight, and the second value is the last second of EndDate's day, so an
                    // end of day D at 09:30 becomes D 23:59:59.
                    MainTable.SetFilter("add_date_time", filter.StartDate.Date, ">=", filter.EndDate.Date.AddDays(1).AddSeconds(-1));
                }
            }
            else if (filter.StartDate != System.DateTime.MinValue)
            {
                // With only a start, the full timestamp is used, time of day included, without
                // cutting it to midnight.
                MainTable.SetFilter("add_date_time", filter.StartDate, ">=");
            }
            else if (filter.EndDate != System.DateTime.MinValue)
            {
                // With only an end, rows must be before EndDate plus one day. An end of day D at
                // 00:00 keeps everything up to the end of D; any later time of day shifts that
                // cutoff by the same amount.
                MainTable.SetFilter("add_date_time", filter.EndDate.AddDays(1), "<");
            }

            if (!string.IsNullOrEmpty(filter.Desc))
            {
                MainTable.SetFilter("log_msg", filter.Desc, "like");
            }
            rowCountThisPage = 0;
            rs = MainTable.GetRsOnePage(pageSize, ref pageNo, ref rowCountThisPage, ref rowCount,
                "add_date_time  DESC", "add_date_time,log_id,sys_id_name,log_msg,op_desc,log_type,log_type_name,app_no,user_no,data_user_room_id,ip,mac", false);
            if (rs == null) ThrowError(MainTable.ErrInfo);
            return rs;
        }
        catch (Exception ex)
        {
            SetErr("ESSysLogRepo.GetAll() exception:" + ex.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    /// <summary>
    /// Deletes on MainTable and then adds an entry recording the clear, both in one transaction, so
    /// the clear itself leaves a record. When saveBackUp is set, the rows are first written to
    /// bkFilePath by SaveSysLog.
    /// </summary>
    public bool ClearSysLog(bool saveBackUp = false, string bkFilePath = "")
    {
        bool blnTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref blnTrans);
            if (saveBackUp)
            {
                // SaveSysLog opens its own BeginTrans/EndTrans while this transaction is active.
                // A failed backup stops the clear before any row is deleted.
                if (!SaveSysLog(bkFilePath)) return false;
            }
            bool bln = MainTable.Delete(true);
            if (!bln) ThrowError(MainTable.ErrInfo);
            // Both message arguments use the same resource text naming the clear operation.
            ESLogItem log = new ESLogItem(ResourceExternal.Name(ESEnum_ExcTxtname.StrClearSysLog), ResourceExternal.Name(ESEnum_ExcTxtname.StrClearSysLog), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            log.LogId = DBHelper.GetSysId_s(st, CESEnum_SysId.SysIdLogId, 1, "");
            setFldValue(log);
            bln = MainTable.Add2DB(-1, "", true);
            if (!bln) ThrowError(MainTable.ErrInfo);
            return CommitTrans(ref blnTrans);
        }
        catch (Exception ex)
        {
            SetErr("ESSysLogRepo.ClearSysLog() exception:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(blnTrans);
        }
    }

    /// <summary>
    /// Loads the log rows with GetList, writes them to bkFilePath as text, then adds an entry
    /// recording the backup and commits. FileMode.Create replaces any existing file, and
    /// FileShare.None blocks other opens until the streams are closed.
    /// </summary>
    public bool SaveSysLog(string bkFilePath)
    {
        System.IO.FileStream fs = null;
        System.IO.StreamWriter sw = null;
        bool blnTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref blnTrans);
            bool bln = MainTable.GetList(false, "val1", "", false);
            if (!bln) ThrowError(MainTable.ErrInfo);
            fs = System.IO.File.Open(bkFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None);
            sw = new System.IO.StreamWriter(fs);
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                // Each line is the timestamp as DateTime.ToString() formats it under the current
                // culture, followed by sys_id_name and log_msg, each preceded by a comma and a
                // tab.
                sw.WriteLine(MainTable.GetFldValue<System.DateTime>("add_date_time", i, false).ToString() +
                     ",\t" + MainTable.GetFldValue<string>("sys_id_name", i, false) +
                     ",\t" + MainTable.GetFldValue<string>("log_msg", i, false));
            }

            // Writer and file are closed before the new entry is added. ClearValuesAndFilter runs
            // again before row 0 is filled, so the values loaded by GetList are not reused for the
            // backup record.
            sw.Close();
            fs.Close();
            ClearValuesAndFilter();

            ESLogItem log = new ESLogItem(ResourceExternal.Name(ESEnum_ExcTxtname.StrSaveSysLog), ResourceExternal.Name(ESEnum_ExcTxtname.StrSaveSysLog), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            log.LogId = DBHelper.GetSysId_s(m_oConnState, CESEnum_SysId.SysIdLogId, 1, "");
            setFldValue(log);
            bln = MainTable.Add2DB(-1, "", true);
            if (!bln) ThrowError(MainTable.ErrInfo);
            return CommitTrans(ref blnTrans);
        }
        catch (Exception ex)
        {
            // Closes whichever streams were opened before the failure; the file can be left partly
            // written.
            if (sw != null)
                sw.Close();
            if (fs != null)
                fs.Close();
            SetErr("ESSystLogRepo.SaveSysLog():" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(blnTrans);
        }

    }

    /// <summary>
    /// Reads from the BO_SysTaskPeriod sub-table instead of MainTable, filtering its Id column by
    /// taskId and passing eTime to GetRs. On failure it sets the error and returns null.
    /// </summary>
    public CLDBCommon.IESRecordset GetTaskHis(int taskId)
    {
        try
        {
            ClearValuesAndFilter();
            BOTable tbSub = SubTable(BOSet.enum_Table.BO_SysTaskPeriod.ToString());
            tbSub.SetFilter("Id", taskId);
            CLDBCommon.IESRecordset rs = tbSub.GetRs(false, "eTime", "", 0, true);
            if (rs == null)
                ThrowError(tbSub.ErrInfo);
            return rs;
        }
        catch (Exception ex)
        {
            SetErr("ESSysLogRepo.GetTaskHis() exception:" + ex.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

}
