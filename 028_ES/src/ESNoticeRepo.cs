/*
 * Maps ES_Notice rows, read through the ES_v_Notice view, to ESNotice objects and keeps each
 * notice in step with the ES_RepCase sub-table that shares its RcId. Reads set filters on the main
 * table and copy rows out with getNotice_. Writes load one object into row 0 with setNotice_ and
 * save it inside a transaction that is committed or rolled back and always ended in finally.
 * SetNoticeState moves a rep case to its next notice state and, depending on that state, inserts a
 * notice built from the rep case or deletes the current app's notices for it.
 */
using System;
using CLDBCommon;

public class ESNoticeRepo : BOSet
{
    protected override void Init_()
    {
        // Id is the only field flagged true in the sixth argument. setNotice_ never writes Db, so
        // its value comes only from the database.
        SetMainTable("ES_Notice", "ES_v_Notice", "", "", "", "ESSystem");
        AddFldInMain("Id", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        AddFldInMain("AppId", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("RcId", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain("RtId", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain("Title", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInMain("Content", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
        AddFldInMain("NoticeType", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("ValidDays", ESDataTypes.esInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("CreTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInMain("Db", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);

        // ES_RepCase is attached one-to-many with save action none. Saving a notice does not write
        // it: Delete and SetNoticeState change its NoticeState and SetNStateInServer columns
        // directly through UpdateByFilter.
        AddSubTable("ES_RepCase", "", "", "", false,
            Enum_SaveAction.none, Enum_RelaType.One2Many);
        AddFldInSub("ES_RepCase", "RcId", ESDataTypes.esString);
        AddFldInSub("ES_RepCase", "NoticeState", ESDataTypes.esInt);
        AddFldInSub("ES_RepCase", "SetNStateInServer", ESDataTypes.esInt);
    }

    /// <summary>
    /// Copies row recordIndex of the loaded main table into a new ESNotice marked as existing;
    /// GetOne reads row 0 and GetAll reads rows 0 to RecordNum-1. _id_ keeps the loaded Id, and
    /// setNotice_ later passes it alongside the current Id.
    /// </summary>
    private ESNotice getNotice_(int recordIndex = 0)
    {
        ESNotice Notice = new ESNotice();
        Notice.ExistsInDB = true;
        Notice.Id = MainTable.GetFldValue<string>("Id", recordIndex, false);
        Notice._id_ = Notice.Id;

        Notice.AppId = MainTable.GetFldValue<int>("AppId", recordIndex, false);
        Notice.RcId = MainTable.GetFldValue<string>("rcId", recordIndex, false);
        Notice.RtId = MainTable.GetFldValue<string>("RtId", recordIndex, false);
        Notice.Title = MainTable.GetFldValue<string>("Title", recordIndex, false);
        Notice.Content = MainTable.GetFldValue<string>("Content", recordIndex, false);
        Notice.NoticeType = (CESEnum_NoticeType)MainTable.GetFldValue<int>("noticeType", recordIndex, false);
        Notice.ValidDates = MainTable.GetFldValue<int>("validDays", recordIndex, false);
        Notice.CreTime = MainTable.GetFldValue<DateTime>("CreTime", recordIndex, false);
        Notice.DB = MainTable.GetFldValue<string>("Db", recordIndex, false);


        return Notice;
    }

    /// <summary>
    /// Clears earlier values and loads the notice into row 0, so callers must set Id and AppId
    /// before calling. A notice already in the database keeps its CreTime, while a new one gets the
    /// current time instead.
    /// </summary>
    private void setNotice_(ESNotice Notice)
    {
        ClearValues();
        int recordIndex = 0;
        MainTable.SetFldValue("Id", Notice.Id, Notice._id_, recordIndex, null, Enum_FldValueState.normal, true);
        MainTable.SetFldValue("AppId", Notice.AppId, recordIndex, false);
        MainTable.SetFldValue("rcId", Notice.RcId, recordIndex, false);
        MainTable.SetFldValue("RtId", Notice.RtId, recordIndex, false);
        MainTable.SetFldValue("Title", Notice.Title, recordIndex, false);
        MainTable.SetFldValue("Content", Notice.Content, recordIndex, false);
        MainTable.SetFldValue("noticeType", (int)Notice.NoticeType, recordIndex, false);
        MainTable.SetFldValue("validDays", Notice.ValidDates, recordIndex, false);
        if (Notice.ExistsInDB)
        {
            MainTable.SetFldValue("CreTime", Notice.CreTime, recordIndex, false);
        }
        else
        {
            MainTable.SetFldValueCurrentTime("CreTime", recordIndex);
        }

    }

    public ESNoticeRepo()
    {
        Init_();
    }

    /// <summary>
    /// Any Id the caller set is replaced by a new system Id, and AppId is taken from the login,
    /// before the object is copied into the row. The insert and its log entry share one
    /// transaction. Only after a successful commit is x refreshed as existing. An exception records
    /// error 41602 and rolls back.
    /// </summary>
    public bool Add(ref ESNotice x)
    {
        x.Id = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdNotice, 1);
        x.AppId = m_oConnState.loginInfo.appId;
        setNotice_(x);
        Boolean trans = false;
        try
        {
            BeginTrans(ref trans);
            if (!Add(false, "", true))
            {
                return false;
            }
            LogAction(41600, GetErrMsg(41601, x.Title), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            if (CommitTrans(ref trans))
            {
                x.RefreshByDB_();
                return true;
            }
            else
            {
                return false;

            }
        }
        catch (Exception ex)
        {

            SetErr(41602, ex.Message);
            RollbackTrans(ref trans);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// Follows the same flow as Add but keeps the caller's Id. AppId is still overwritten, so the
    /// notice is saved under the current login's app.
    /// </summary>
    public bool Update(ref ESNotice x)
    {
        x.AppId = m_oConnState.loginInfo.appId;
        setNotice_(x);
        Boolean trans = false;
        try
        {
            BeginTrans(ref trans);
            if (!Update(false, "", false, ""))
            {
                return false;
            }
            LogAction(41603, GetErrMsg(41604, x.Title), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            if (CommitTrans(ref trans))
            {
                x.RefreshByDB_();
                return true;
            }
            else
            {
                return false;

            }
        }
        catch (Exception ex)
        {

            SetErr(41605, ex.Message);
            RollbackTrans(ref trans);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// With noticeType 0 or below, ids is matched against Id; above 0, against RcId. For example,
    /// Delete(ids, 1) removes the notices of those rep cases and then sets the rep cases to
    /// NoticeState 4, which SetNoticeState later maps to 2 and uses to reinsert the notice.
    /// </summary>
    public bool Delete(string ids = "", int noticeType = 0)
    {

        ClearValuesAndFilter();
        if (!string.IsNullOrEmpty(ids))
        {
            if (noticeType <= 0)
            {
                MainTable.SetFilterIn("Id", ids);
            }
            else
            {
                MainTable.SetFilterIn("RcId", ids);
            }
        }
        Boolean trans = false;
        try
        {
            BeginTrans(ref trans);
            if (!MainTable.Delete(true))
            {
                ThrowError(MainTable.ErrInfo);
            }
            if (noticeType !=0 && !string.IsNullOrEmpty(ids))
            {
                BOTable rcTable = SubTable("ES_RepCase");
                rcTable.SetFilterIn("RcId", ids);
                rcTable.SetFldValue("NoticeState", 4);
                rcTable.SetFldValue("SetNStateInServer", 0);
                if (!rcTable.UpdateByFilter("NoticeState,SetNStateInServer"))
                {
                    ThrowError(rcTable.ErrInfo);
                }
            }
            LogAction(41606, GetErrMsg(41607, ids), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, "");
            return CommitTrans(ref trans);
        }
        catch (Exception ex)
        {

            SetErr(41608, ex.Message);
            RollbackTrans(ref trans);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }
    }

    /// <summary>
    /// Returns null both when the query fails and when no row has this Id, so callers only need to
    /// test for null.
    /// </summary>
    public ESNotice GetOne(string id)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("Id", id);
        if (!MainTable.GetOne())
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }

        if (MainTable.RecordNum == 0)
        {
            SetErr(string.Format("Notice with id of [{0} does not exist.", id), CESEnum_ErrType.Customed, "");
            return null;
        }
        ESNotice Notice = getNotice_();
        return Notice;

    }

    /// <summary>
    /// Sets ValidDays to -1, the value that GetAll selects when y is negative. Empty ids return
    /// true without touching the database.
    /// </summary>
    public bool MarkExpire(string ids)
    {
        if (string.IsNullOrEmpty(ids)) { return true; }
        ClearValuesAndFilter();

        Boolean trans = false;

        try
        {
            BeginTrans(ref trans);

            MainTable.SetFilterIn("Id", ids);
            MainTable.SetFldValue("ValidDays", -1);
            if (!MainTable.UpdateByFilter("ValidDays"))
            {
                ThrowError(MainTable.ErrInfo);
            }

            bool b = CommitTrans(ref trans);

            return b;
        }
        catch (Exception ex)
        {
            SetErr(41612, ex.Message);
            RollbackTrans(ref trans);
            return false;
        }
        finally
        {
            EndTrans(trans);
        }

    }

    /// <summary>
    /// When noticeState is -1, the stored NoticeState is read first, outside the transaction. The
    /// value is then mapped 0 to 2, 1 to 3, 2 to 4, 3 to 1 and 4 to 2; any other value maps to 0.
    /// The mapped state is written with SetNStateInServer set to 0.
    /// </summary>
    public bool SetNoticeState(string rcId, int noticeState = -1, int days=0)
    {
        BOTable table = SubTable("ES_RepCase");

        table.ClearValuesAndFilter();
        if (noticeState == -1)
        {
            table.SetFilter("RcId", rcId);
            if (!table.GetOne())
            {
                SetErr(table.ErrInfo);
                return false;
            }

            if (table.RecordNum == 0)
            {
                SetErr(24300, rcId);
                return false;
            }
            noticeState = table.GetFldValue<int>("NoticeState", 0, false);
        }
       
        
        int repCaseState = 0;
        switch (noticeState)
        {
            case 0:
                repCaseState = 2;
                break;
            case 1:
                repCaseState = 3;
                break;
            case 2:
                repCaseState = 4;
                break;
            case 3:
                repCaseState = 1;
                break;
            case 4:
                repCaseState = 2;
                break;

        }
        Boolean trans = false;
        try
        {
            BeginTrans(ref trans);
            
            
            // The RcId filter is set again here because the sub-table's filter was cleared above
            // whenever noticeState was passed in.
            table.SetFilter("RcId", rcId);
            table.SetFldValue("NoticeState", repCaseState);
            table.SetFldValue("SetNStateInServer", 0);
            if (!table.UpdateByFilter("NoticeState,SetNStateInServer"))
            {
                SetErr(table.ErrInfo);
                return false;
            }

            // States 1 and 2 make sure a notice exists. The insert uses rcId as both Id and RcId,
            // copies rcDesc into Title and Content, and sets noticeType and validDays to 1.
            // Columns match by position, so the CreateTime alias fills CreTime. The not exists
            // clause skips rows this app already has, so repeated calls add no duplicate. For
            // example, a stored state of 3 maps to 1 and inserts the notice.
            if (repCaseState == 1 || repCaseState == 2)
            {
                string sql = "";
                sql = "";
                sql += "insert into {0}(";
                sql += " Id,Title,Content,noticeType,RcId,RtId,validDays,CreTime,AppId)";
                sql += " select rcId as Id,rcDesc as Title, rcDesc as Content,{1} as noticeType,";
                sql += " rcId as RcId,rep.rtId as RtId,{1} as validDays,";
                sql += " {2} as CreateTime, {3} as AppId ";
                sql += " from ES_RepCase as rep";
                sql += " where rep.rcId=?";
                sql += " and not exists(select 1 from {0} n where n.RcId=rep.RcId and n.appId = {3}) ";
                sql = string.Format(sql, MainTable.TableSpec, 1, SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime,
                    m_oConnState.dbmsType), m_oConnState.loginInfo.appId);

                cESParams paras = new cESParams();
                DBHelper.SetCol(ref paras, "rcId", rcId, ESDataTypes.esString);
                m_oDba.ExecSql(ref sql, paras);
            }
            else if (repCaseState == 3 || repCaseState == 4)
            {

                MainTable.ClearValuesAndFilter();
                MainTable.SetFilter("RcId", rcId);
                MainTable.SetFilter("AppId", m_oConnState.loginInfo.appId);
                if (!MainTable.Delete(true))
                {
                    ThrowError(MainTable.ErrInfo);
                }

            }
            return CommitTrans(ref trans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESNotice.setNoticeState: " + ex.Message, CESEnum_ErrType.Customed, "");
            RollbackTrans(ref trans);
            return false;
        }
        finally { EndTrans(trans); }
    }

    /// <summary>
    /// Filters by the login's app, or by the connection's database when the app id is 0. noticeType
    /// 0 matches only type 0; any other value matches types at or above it, so the default -1 keeps
    /// every type of -1 or more. y of 0 ignores validDays, a positive y keeps rows above -1, and a
    /// negative y keeps only rows at -1.
    /// </summary>
    public ESNoticeList GetAll(int y = 0, int noticeType = -1, string rtId = "")
    {
        ClearValuesAndFilter();

        if (m_oConnState.loginInfo.appId != 0)
        {
            MainTable.SetFilter("AppId", m_oConnState.loginInfo.appId);
        }
        else
        {
            MainTable.SetFilter("Db", m_oConnState.db);
        }
        MainTable.SetFilter("noticeType", noticeType, noticeType==0?"=":">=");
        if (y != 0)
        {
            MainTable.SetFilter("validDays", -1, y > 0 ? ">" : "=");
        }

        if (!string.IsNullOrEmpty(rtId))
        {
            MainTable.SetFilter("RtId", rtId);
        }

        if (!MainTable.GetList(false, "", "", false))
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }

        ESNoticeList Notices = new ESNoticeList();
        ESNotice s = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            s = getNotice_(i);
            Notices.Add(s);
        }
        return Notices;
    }


}
