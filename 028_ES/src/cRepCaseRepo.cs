using System;
using System.Collections.Generic;
using CLDBCommon;

/// <summary>
/// ES_RepCase 表对应仓库类: one row per case (record) of a template, with its filler, lock,
/// open and work item state.
/// </summary>
public class cRepCaseRepo : BOSet
{
    private cRepCase _BO = new cRepCase();

    public cRepCaseRepo()
    {
        Init_();
    }

    protected override void GetBO_()
    {
        _BO = getRc(0);
    }

    protected override void Init_()
    {
        this.SetMainTable("ES_RepCase", "", "", "", "", "");

        this.AddFldInMain("RcId", ESDataTypes.ESVarChar, "", "", 20, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("RtId", ESDataTypes.ESVarChar, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("RcDesc", ESDataTypes.ESVarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("WiId", ESDataTypes.ESVarChar, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("State", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("NoticeState", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("LockState", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("LockDeleteState", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("OpenState", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("OpenBy", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("OpenByName", ESDataTypes.ESVarChar, "", "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("OpenBySesId", ESDataTypes.ESVarChar, "", "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("FillDate", ESDataTypes.ESDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("fillUser", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("fillUserName", ESDataTypes.ESVarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("fillDept", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("fillDeptName", ESDataTypes.ESVarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("LstFillDate", ESDataTypes.ESDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("LstFiller", ESDataTypes.ESInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
        this.AddFldInMain("LstFillerName", ESDataTypes.ESVarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
    }

    private void SetProperty(cRepCase rc, int row = 0)
    {
        MainTable.SetFldValue("RcId", rc.Id, row);
        MainTable.SetFldValue("RtId", rc.RtId, row);
        MainTable.SetFldValue("RcDesc", rc.Desc, row);
        MainTable.SetFldValue("WiId", rc.WiId, row);
        MainTable.SetFldValue("State", rc.State, row);
        MainTable.SetFldValue("LockState", rc.Locked ? 1 : 0, row);
        MainTable.SetFldValue("LockDeleteState", rc.LockedDelete ? 1 : 0, row);
        MainTable.SetFldValue("fillUser", rc.Filler.UserId, row);
        MainTable.SetFldValue("fillUserName", rc.Filler.UserName, row);
        MainTable.SetFldValue("fillDept", rc.Filler.DeptId, row);
        MainTable.SetFldValue("fillDeptName", rc.Filler.DeptName, row);
        MainTable.SetFldValue("LstFiller", rc.LstFiller.UserId, row);
        MainTable.SetFldValue("LstFillerName", rc.LstFiller.UserName, row);
        MainTable.SetFldValue("LstFillDate", DateTime.Now, row);
    }

    private cRepCase getRc(int row = 0)
    {
        cRepCase r = new cRepCase();
        r.Id = MainTable.GetFldValue<string>("RcId", row);
        r.RtId = MainTable.GetFldValue<string>("RtId", row);
        r.Desc = MainTable.GetFldValue<string>("RcDesc", row);
        r.WiId = MainTable.GetFldValue<string>("WiId", row);
        r.State = MainTable.GetFldValue<int>("State", row);
        r.Locked = MainTable.GetFldValue<int>("LockState", row) == 1;
        r.LockedDelete = MainTable.GetFldValue<int>("LockDeleteState", row) == 1;
        r.Opened = MainTable.GetFldValue<int>("OpenState", row) == 1;
        r.OpenById = MainTable.GetFldValue<int>("OpenBy", row);
        r.OpenByName = MainTable.GetFldValue<string>("OpenByName", row);
        r.FillDate = MainTable.GetFldValue<DateTime>("FillDate", row);
        r.LstFillDate = MainTable.GetFldValue<DateTime>("LstFillDate", row);
        r.Filler.UserId = MainTable.GetFldValue<int>("fillUser", row);
        r.Filler.UserName = MainTable.GetFldValue<string>("fillUserName", row);
        r.Filler.DeptId = MainTable.GetFldValue<int>("fillDept", row);
        r.Filler.DeptName = MainTable.GetFldValue<string>("fillDeptName", row);
        r.FillUser = r.Filler.UserName;
        r.LstFiller.UserId = MainTable.GetFldValue<int>("LstFiller", row);
        r.LstFiller.UserName = MainTable.GetFldValue<string>("LstFillerName", row);
        r.RefreshByDB_();
        return r;
    }

    /// <summary>The case, or null with the error set when there is none.</summary>
    public cRepCase GetOne(string rcId)
    {
        ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        if (!MainTable.GetOne("", false))
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        if (MainTable.RecordNum == 0)
        {
            SetErr(53111, rcId);
            return null;
        }
        return getRc(0);
    }

    /// <summary>The case's state; a case that is not there throws.</summary>
    public bool CheckState(string rcId, ref cRepCase rc)
    {
        rc = GetOne(rcId);
        if (rc == null) ThrowError(ErrInfo);
        return true;
    }

    /// <summary>
    /// The case's template, work item, whether another user has it open (and who), its
    /// description, whether it exists, whether it is locked and locked against deletion, and its state.
    /// </summary>
    public void CheckState(string rcId, ref string rtId, ref string wiId, ref bool openedByOther, ref string openByName, ref string desc,
        ref bool exists, ref bool locked, ref bool lockedDelete, ref int state)
    {
        cRepCase rc = GetOne(rcId);
        exists = rc != null;
        if (rc == null) return;
        rtId = rc.RtId;
        wiId = rc.WiId;
        openedByOther = rc.Opened && rc.OpenById != this.st.loginInfo.userId;
        openByName = rc.OpenByName;
        desc = rc.Desc;
        locked = rc.Locked;
        lockedDelete = rc.LockedDelete;
        state = rc.State;
    }

    public bool CheckState(string rcId, ref string rtId, ref string wiId, ref bool openedByOther, ref string openByName, ref string desc,
        ref bool exists, ref bool locked, ref int state)
    {
        bool lockedDelete = false;
        ClearErr();
        CheckState(rcId, ref rtId, ref wiId, ref openedByOther, ref openByName, ref desc, ref exists, ref locked, ref lockedDelete, ref state);
        return ErrNumber == 0;
    }

    /// <summary>The web site's forms: whether the case exists (the error is set when it can't be read).</summary>
    public bool CheckState(string rcId)
    {
        string rtId = "", wiId = "", openByName = "", desc = "";
        bool openedByOther = false, exists = false, locked = false;
        return CheckState(rcId, ref rtId, ref wiId, ref openedByOther, ref openByName, ref desc, ref exists, ref locked) && exists;
    }

    public bool CheckState(string rcId, ref string rtId, ref string wiId, ref bool openedByOther, ref string openByName, ref string desc,
        ref bool exists, ref bool locked)
    {
        int state = 0;
        ClearErr();
        CheckState(rcId, ref rtId, ref wiId, ref openedByOther, ref openByName, ref desc, ref exists, ref locked, ref state);
        return ErrNumber == 0;
    }

    /// <summary>
    /// Locks or unlocks a case (ES_RepCase.LockState, LockDeleteState): a value of -1 turns the current state
    /// over (locked to unlocked and back), any other value is set as given.
    /// </summary>
    public bool OpenLock(string rcId, int lockState, int lockDeleteState)
    {
        string sql = "update ES_RepCase set LockState = case when ? = -1 then 1 - coalesce(LockState, 0) else ? end, "
            + "LockDeleteState = case when ? = -1 then 1 - coalesce(LockDeleteState, 0) else ? end where RcId = ?";
        cESParams ps = new cESParams();
        ps.SetInt(0, "LockState", lockState);
        ps.SetInt(1, "LockState2", lockState);
        ps.SetInt(2, "LockDeleteState", lockDeleteState);
        ps.SetInt(3, "LockDeleteState2", lockDeleteState);
        ps.SetText(4, "RcId", rcId);
        if (m_oDba.ExecSql(ref sql, ps)) return true;
        SetErr(m_oDba.errDescription);
        return false;
    }

    /// <summary>Records now as the time the case was printed.</summary>
    public bool setPrintTime(string rcId)
    {
        string sql = "update ES_RepCase set PrintTime = ? where RcId = ?";
        cESParams ps = new cESParams();
        ps.SetDate(0, "PrintTime", DateTime.Now);
        ps.SetText(1, "RcId", rcId);
        if (m_oDba.ExecSql(ref sql, ps)) return true;
        SetErr(m_oDba.errDescription);
        return false;
    }

    /// <summary>Records now as the time the case was printed, and the print at step tId (work item wiId) in ES_PrintLog.</summary>
    public bool setPrintTime(string rcId, int tId, string wiId)
    {
        if (!setPrintTime(rcId)) return false;
        string sql = "insert into ES_PrintLog (RcId, TId, WiId, PrnTime) values (?, ?, ?, ?)";
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        ps.SetInt(1, "TId", tId);
        ps.SetText(2, "WiId", wiId ?? "");
        ps.SetDate(3, "PrnTime", DateTime.Now);
        if (m_oDba.ExecSql(ref sql, ps)) return true;
        SetErr(m_oDba.errDescription);
        return false;
    }

    /// <summary>The prints of case rcId (ES_PrintLog), the latest first, each named after its workflow step; null, with the error set, on failure.</summary>
    public List<cPrintLog> GetPrintLog(string rcId)
    {
        ClearErr();
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        using (IESRecordset rs = m_oDba.ExecQuery("select l.PrtId, l.PrnTime, t.TName from ES_PrintLog l left join ES_WfTask t on t.TId = l.TId where l.RcId = ? order by l.PrnTime desc", ps))
        {
            if (rs == null) { SetErr(m_oDba.errDescription); return null; }
            var logs = new List<cPrintLog>();
            for (; !rs.eof; rs.MoveNext())
                logs.Add(new cPrintLog { PrtId = rs.get_fieldsInt("PrtId"), PrtName = rs.get_fieldsText("TName", ""), PrnTime = Convert.ToDateTime(rs.fields("PrnTime")) });
            return logs;
        }
    }

    /// <summary>Deletes the prints prtIds (a comma list of ES_PrintLog.PrtId).</summary>
    public bool DelPrintLog(string prtIds)
    {
        ClearErr();
        foreach (string id in (prtIds ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
            string sql = "delete from ES_PrintLog where PrtId = ?";
            cESParams ps = new cESParams();
            ps.SetInt(0, "PrtId", int.Parse(id));
            if (!m_oDba.ExecSql(ref sql, ps)) { SetErr(m_oDba.errDescription); return false; }
        }
        return true;
    }

    /// <summary>Whether the case may be printed again at step wftId: fewer prints there than its template's PrintTimes (0: no limit).</summary>
    public bool CheckPrintTimes(string rtId, string rcId, int wftId)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "RtId", rtId);
        int limit = 0;
        using (IESRecordset rs = m_oDba.ExecQuery("select PrintTimes from ES_TmpProp where RtId = ?", ps))
        {
            if (rs == null) { SetErr(m_oDba.errDescription); return false; }
            if (!rs.eof) limit = rs.get_fieldsInt("PrintTimes");
        }
        if (limit <= 0) return true;
        ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        ps.SetInt(1, "TId", wftId);
        using (IESRecordset rs = m_oDba.ExecQuery("select count(1) as n from ES_PrintLog where RcId = ? and TId = ?", ps))
        {
            if (rs == null) { SetErr(m_oDba.errDescription); return false; }
            return rs.get_fieldsInt("n") < limit;
        }
    }

    /// <summary>Adds a new case, filled now by the given user (by its Filler when none is given).</summary>
    public bool AddCase(ref cRepCase rc, bool immediate = false, int userId = 0, string userName = "")
    {
        if (userId != 0)
        {
            rc.Filler.UserId = userId;
            rc.Filler.UserName = userName;
        }
        rc.LstFiller.UserId = rc.Filler.UserId;
        rc.LstFiller.UserName = rc.Filler.UserName;
        rc.FillDate = DateTime.Now;
        List<cRepCase> rcs = new List<cRepCase>();
        rcs.Add(rc);
        return AddCases(rcs, immediate, rc.Filler.UserId, rc.Filler.UserName);
    }

    /// <summary>Adds the cases in one transaction.</summary>
    public bool AddCases(List<cRepCase> rcs, bool immediate, int userId, string userName)
    {
        bool bTrans = false;
        ClearErr();
        try
        {
            BeginTrans(ref bTrans);
            foreach (cRepCase rc in rcs)
            {
                ClearValuesAndFilter();
                SetProperty(rc);
                MainTable.SetFldValue("FillDate", DateTime.Now);
                MainTable.SetFldValue("OpenState", 0);
                MainTable.SetFldValue("NoticeState", 0);
                if (!Add(false, "", true)) return false;
            }
            return CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>Writes the case's description, state, work item and last filler.</summary>
    public bool UpdateDescAndState(cRepCase rc, bool withWi)
    {
        ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFldValue("RcId", rc.Id, rc.Id);
        MainTable.SetFldValue("RcDesc", rc.Desc);
        MainTable.SetFldValue("State", rc.State);
        if (withWi) MainTable.SetFldValue("WiId", rc.WiId);
        MainTable.SetFldValue("LstFiller", rc.LstFiller.UserId);
        MainTable.SetFldValue("LstFillerName", rc.LstFiller.UserName);
        MainTable.SetFldValue("LstFillDate", DateTime.Now);
        return Update(true, "", false, "RcDesc,State," + (withWi ? "WiId," : "") + "LstFiller,LstFillerName,LstFillDate");
    }

    /// <summary>Deletes the case row.</summary>
    public void setDel(string rcId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        if (!MainTable.Delete(true)) ThrowError(MainTable.ErrInfo);
    }

    /// <summary>Marks the case as read (its notice is passed) once it is opened.</summary>
    public void setNotReadPass(string kk, string rcId)
    {
        string sql = "update ES_RepCase set NoticeState=0 where RcId=@RcId";
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>Checks the cases in: clears their open mark (only this session's unless ignoreSesId).</summary>
    public void CheckIn(string rcIds, bool ignoreSesId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilterIn("RcId", rcIds);
        if (!ignoreSesId) MainTable.SetFilter("OpenBySesId", this.st.loginInfo.sesId);
        MainTable.SetFldValue("OpenState", 0);
        MainTable.SetFldValue("OpenBy", 0);
        MainTable.SetFldValue("OpenByName", "");
        MainTable.SetFldValue("OpenBySesId", "");
        if (!MainTable.UpdateByFilter("OpenState,OpenBy,OpenByName,OpenBySesId")) ThrowError(MainTable.ErrInfo);
    }

    /// <summary>The task's cleared fields leave the case unfilled again: its last filler is cleared.</summary>
    public void TouchLstFillDate(string rcId, string clearFieldIds)
    {
        if (string.IsNullOrEmpty(clearFieldIds)) return;
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        MainTable.SetFldValue("LstFillDate", DateTime.Now);
        if (!MainTable.UpdateByFilter("LstFillDate")) ThrowError(MainTable.ErrInfo);
    }

    /// <summary>Before a case is submitted again (its work item undone) it is set back to state 0.</summary>
    public void ResetState(string rcId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        MainTable.SetFldValue("State", 0);
        if (!MainTable.UpdateByFilter("State")) ThrowError(MainTable.ErrInfo);
    }

    /// <summary>After a template's data is deleted its cases are no longer open.</summary>
    public void CloseTmpCases(string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", rtId);
        MainTable.SetFldValue("OpenState", 0);
        MainTable.SetFldValue("OpenBy", 0);
        MainTable.SetFldValue("OpenByName", "");
        MainTable.SetFldValue("OpenBySesId", "");
        if (!MainTable.UpdateByFilter("OpenState,OpenBy,OpenByName,OpenBySesId")) ThrowError(MainTable.ErrInfo);
    }

    /// <summary>
    /// Saves the cell formats of the case's special fields (local case_format under kk) as those
    /// of case rcId (ES_CaseFormat); an existing case's are replaced unless ifAdd.
    /// </summary>
    public void SaveCaseFormats(string kk, string rcId, bool ifAdd)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "rcId", rcId);
        string sql = "delete from ES_CaseFormat where rcId=?";
        if (!ifAdd && !m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
        IDBAccessor local = DBHelper.CreateDba2Local(m_sLocalDbKey, "");
        cESParams lp = new cESParams();
        lp.SetText(0, "kk", kk);
        using (IESRecordset rs = local.ExecQuery("select rtfId,r,c,sh,data from case_format where kk=?", lp))
        {
            if (rs == null) ThrowError(local.errDescription);
            while (!rs.eof)
            {
                cESParams v = new cESParams();
                v.SetText(0, "rcId", rcId);
                v.SetInt(1, "rtfId", rs.get_fieldsInt("rtfId"));
                v.SetInt(2, "r", rs.get_fieldsInt("r"));
                v.SetInt(3, "c", rs.get_fieldsInt("c"));
                v.SetInt(4, "sh", rs.get_fieldsInt("sh"));
                v.SetText(5, "data", rs.get_fieldsText("data"));
                v.SetDate(6, "UpdTime", DateTime.Now);
                sql = "insert into ES_CaseFormat (rcId,rtfId,r,c,sh,data,UpdTime) values (?,?,?,?,?,?,?)";
                if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
                rs.MoveNext();
            }
        }
    }

    /// <summary>Whether case rcId is checked out (open) by the session sesId.</summary>
    public void IsCheckedOutBy(string rcId, string sesId, ref bool checkedBySession)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        MainTable.SetFilter("OpenState", 1);
        MainTable.SetFilter("OpenBySesId", sesId);
        if (!MainTable.GetOne("RcId")) ThrowError(MainTable.ErrInfo);
        checkedBySession = MainTable.RecordNum > 0;
    }

    /// <summary>After a template's workflow is removed its cases are bound to no work item.</summary>
    public void UnbindWorkItems(string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", rtId);
        MainTable.SetFldValue("WiId", "");
        if (!MainTable.UpdateByFilter("WiId")) ThrowError(MainTable.ErrInfo);
    }

    /// <summary>Whether a case of template rtId is checked out (open); userNames lists who has them, comma separated.</summary>
    public bool HasCheckoutRC(string rtId, ref string userNames)
    {
        ClearErr();
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", rtId);
        MainTable.SetFilter("OpenState", 1);
        if (!MainTable.GetList(false, "OpenByName"))
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        List<string> names = new List<string>();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            string name = MainTable.GetFldText("OpenByName", i);
            if (!names.Contains(name)) names.Add(name);
        }
        userNames = string.Join(",", names);
        return MainTable.RecordNum > 0;
    }

    /// <summary>The template's case ids as a comma list.</summary>
    public string GetRcIds(string rtId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", rtId);
        if (!MainTable.GetList(false, "RcId")) ThrowError(MainTable.ErrInfo);
        List<string> ids = new List<string>();
        for (int i = 0; i < MainTable.RecordNum; i++) ids.Add(MainTable.GetFldText("RcId", i));
        return string.Join(",", ids);
    }

    /// <summary>Description of each listed case, by case id.</summary>
    public Dictionary<string, string> GetRcDesc(string rcIds)
    {
        Dictionary<string, string> r = new Dictionary<string, string>();
        ClearValuesAndFilter();
        MainTable.SetFilterIn("RcId", rcIds);
        if (!MainTable.GetList(false, "RcId,RcDesc")) ThrowError(MainTable.ErrInfo);
        for (int i = 0; i < MainTable.RecordNum; i++) r[MainTable.GetFldText("RcId", i)] = MainTable.GetFldText("RcDesc", i);
        return r;
    }

    /// <summary>Case id (Nos, and LinkNo as the web lists read it) and description (CaseName, and display) of each case a comma list of case links names.</summary>
    public IESRecordset GetCaseLinkByLinkNos(string linkNos)
    {
        cESParams pars = new cESParams();
        List<string> marks = new List<string>();
        foreach (string no in (linkNos ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
        {
            pars.SetText(marks.Count, "p" + marks.Count, no);
            marks.Add("?");
        }
        if (marks.Count == 0) marks.Add("null");
        return m_oDba.ExecQuery("select RcId as Nos, RcDesc as CaseName, RcId as LinkNo, RcDesc as display from ES_RepCase where RcId in (" + string.Join(",", marks) + ")", pars);
    }
}
