/*
 * Stops cases, releases work items, works out deadlines and reminder times, and sends done and
 * deadline notice mails for the process-instance repository. Notices load the task's template and
 * fill its placeholders through a cRuleAgent with system variables such as template name, task,
 * case, creator and deadline. The filled subject and body then go to _CreateWiEmail. Deadline mail
 * also moves each work item's RmdTime forward through UpdateRemindTime. StopProc and
 * ReleaseWorkitem change several tables in a fixed order, and ReleaseWorkitem wraps its changes in
 * one transaction. HasImApp keeps a per-app result in mobileAppCache, and ResetNoticeBuffer clears
 * the shared noticeBuffer.
 */
using System;
using System.Web;
using System.Web.Services;
using System.Collections.Generic;
using ESBasic;
using ESBasic.ObjectManagement;
using CLDBCommon;

#region cProcInstRepo

public partial class cProcInstRepo : BOSet1
{
    private class fqwdHelper
    {
        public int TId;
        public string TableName = "";
        public string WiId = "";
        public string RcId = "";
        public string Operator = "";
        public string Tag = "";
        public fqwdHelper()
        {
        }
    }

    private class NoticeBuffer
    {
        public string Text1 = "";
        public string Text2 = "";
        public string Text3 = "";
        public string Text4 = "";
        public string Text5 = "";
        public NoticeBuffer()
        {
        }
    }


    internal class IdTextItem
    {
        public int Id;
        public string Text1 = "";
        public string Text2 = "";

        public IdTextItem()
        {
            this.Id = 0;
        }
    }


    /// <summary>
    /// Each comma-separated part is trimmed and parsed as an integer, and parts that fail to parse
    /// are dropped, so only integers reach the IN list. Input "3, x,7" queries "in (3,7)" and
    /// returns the ids of those users whose AccState is below 2, joined with commas. When the input
    /// is empty or holds no valid ids, the method returns "" without running a query. The recordset
    /// is disposed even when the query fails.
    /// </summary>
    private string FilterActiveUserIds(string userIds)
    {
        if (string.IsNullOrEmpty(userIds))
        {
            return "";
        }
        List<string> idList = new List<string>();
        foreach (string part in userIds.Split(','))
        {
            int id;
            if (int.TryParse(part.Trim(), out id))
            {
                idList.Add(id.ToString());
            }
        }
        if (idList.Count == 0)
        {
            return "";
        }
        string sql = "select UserId from ES_User where UserId in ({0}) and AccState < 2";
        sql = string.Format(sql, string.Join(",", idList.ToArray()));
        CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
        CLDBCommon.IESRecordset rs = null;
        string text;
        try
        {
            rs = this.m_oDba2Server.ExecQuery(sql, parameters, null);
            string linked = DBHelper.LinkFldValue(rs, 0, ",");
            text = linked;
        }
        finally
        {
            if (rs != null)
            {
                rs.Dispose();
            }
        }
        return text;
    }
    /// <summary>
    /// Finds the other active users who still hold this work item as a to-do, excluding the
    /// operator. It loads their user records and mails them the task's done notice when the task
    /// has email enabled and its notice list contains id 3. The method returns without sending when
    /// it finds no to-do rows, no users, or no user with an email address.
    /// </summary>
    private void SendDoneNotice(CESType_Operator oper, cWfTask task, cWorkItem wi, string keyId, string caseDesc)
    {
        string sql = "select a.* from ES_Witodo a,ES_User b  where a.WiId = ? and b.userId = a.userId and b.accState < 2 and a.userId <> ? order by a.wiId,a.userId";
        CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
        parameters.SetText(0, "WiId", wi.WiId);
        parameters.SetInt(1, "userId", oper.UserId);
        CLDBCommon.IESRecordset rs = this.m_oDba.ExecQuery(sql, parameters, null);
        if (rs.rowCount == 0)
        {
            return;
        }
        string todoUserIds = "";
        for (int row = 0; row < rs.rowCount; row++)
        {
            Pubfunc.f_appItemToList(rs.get_fieldsInt("userId", 0).ToString(), ref todoUserIds, ",");
            rs.MoveNext();
        }
        ESUserRepo userRepo = new ESUserRepo();
        userRepo.Connect(this.m_oDba);
        ESUsers users = userRepo.GetUserInfos(todoUserIds);
        // A null result from GetUserInfos signals failure and is raised as an error. An empty collection
        // only means there is no one to notify.
        if (users == null)
        {
            // A null result from GetUserInfos is raised as an error, so the Count check below only
            // sees a real collection.
            base.ThrowError(userRepo.ErrInfo);
        }
        if (users.Count == 0)
        {
            return;
        }
        string userNames = "";
        foreach (ESUser esUser in users)
        {
            Pubfunc.f_appItemToList(esUser.Name, ref userNames, ",");
        }

        cRuleAgent ra = new cRuleAgent();
        ra.Connect(base.m_oConnState, "", base.m_sLocalDbKey);
        ra.InitForApp(task.RtId, oper.UserId, wi.RcId, keyId, task.TName, null, null, true);
        ra.sysVarValues.Clear();
        ra.sysVarValues.Add(RulePubFunc.cst_SysVar_tmpName, task.RtName);
        ra.sysVarValues.Add(RulePubFunc.cst_SysVar_currentTask, task.TName);
        ra.sysVarValues.Add(RulePubFunc.cst_SysVar_caseDesc, caseDesc);
        ra.sysVarValues.Add(RulePubFunc.cst_SysVar_CreBy, wi.CreByName);
        // The deadline is shown only when it is later than 1900-01-01. Otherwise the text of
        // message 35543 stands in its place.
        ra.sysVarValues.Add(RulePubFunc.cst_SysVar_DlDate, (wi.DlDate > new DateTime(1900, 1, 1)) ? wi.DlDate.ToString() : base.GetErrMsg(35543, new string[0]));
        ra.sysVarValues.Add(RulePubFunc.cst_SysVar_userTodo, userNames);
        ra.sysVarValues.Add(RulePubFunc.cst_SysVar_ComBy, oper.UserName);

        string subject = "";
        string mailBody = "";


        if (task.IfSendEmail && task.Notices.ContainsId(3))
        {
            string mailTo = "";
            foreach (ESUser ut in users)
            {
                if (!string.IsNullOrEmpty(ut.Email))
                {
                    Pubfunc.f_appItemToList(ut.Email, ref mailTo, ",");
                }
            }
            if (string.IsNullOrEmpty(mailTo))
            {
                return;
            }
            // Despite their names, logInfo holds the filled body and log holds the filled subject.
            // Each FillSpecText call also receives a message built from the task name.
            task.Notices.GetNotice(CESEnum_wftNoticeType.done, ref subject, ref mailBody);
            string logInfo = ra.FillSpecText(mailBody, ResourceExternal.ErrMsg(35553, new string[] { task.TName }));
            string log = ra.FillSpecText(subject, ResourceExternal.ErrMsg(35554, new string[] { task.TName }));
            this._CreateWiEmail(wi.WiId, mailTo, log, logInfo, wi.RcId);
        }
    }

    private void ResetNoticeBuffer()
    {
        this.noticeBuffer.Text1 = "";
        this.noticeBuffer.Text2 = "";
        this.noticeBuffer.Text3 = "";
        this.noticeBuffer.Text4 = "";
        this.noticeBuffer.Text5 = "";
    }

    internal cWorkItem GetWorkItem(string wiId)
    {
        return this.wiRepo.getWorkItem(wiId);
    }
    /// <summary>
    /// rcIds is a comma-separated case list. "a,b" becomes "'a','b'" for the IN clauses, with any
    /// apostrophe doubled. The steps run in this order: delete queued messages for this app, copy
    /// table data into each case's to-do items, and point the case at its last to-do item. Then
    /// move to-do rows to ES_Witodo_Done, close open items (state 0 or 1) as state 2, complete
    /// virtual items (wiType 7), and set running workflow cases to state 2. The to-do ids are
    /// appended to wiIds. The method returns true whenever it reaches the end.
    /// </summary>
    public bool StopProc(string rcIds, ref string wiIds)
    {
        CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();

        string sql = "";
        string rcIdList = "'" + rcIds.Replace("'", "''").Replace(",", "','") + "'";

        sql = "delete from ESSystem..ES_ImQ";
        sql += " where exists(select 1 from ES_WorkItem where ESSystem..ES_ImQ.SourceId = ES_WorkItem.wiId";
        sql += " and rcId in (" + rcIdList + "))";
        sql = sql + " and AppId=" + this.st.loginInfo.appId;
        if (this.m_oDba.DBMSType != DBMSTypes.SqlServer)
        {
            // Only SQL Server uses the "ESSystem.." qualifier. Other databases get the single-dot
            // form.
            sql = sql.Replace("ESSystem..", "ESSystem.");
        }
        this.m_oDba.ExecSql(ref sql, parameters, null, false, null);

        string[] arr_rcId = rcIds.Split(',');
        foreach (string rcId in arr_rcId)
        {
            cRepCase cRepCase = this.caseRepo.GetOne(rcId);
            if (cRepCase != null)
            {
                string rtId = cRepCase.RtId;
                string todoWiId = this.wiRepo.GetTodoWiId(rcId);
                if (!string.IsNullOrEmpty(todoWiId))
                {
                    string[] arr_wiId = todoWiId.Split(',');
                    foreach (string wi in arr_wiId)
                    {
                        // The copy runs before the later update sets the items to state 2. As a
                        // result, the latest completed item that CopyWiTableData finds was
                        // completed earlier and is not one of the items being stopped.
                        this.CopyWiTableData(rtId, wi);
                    }
                    sql = "update ES_RepCase set lstFiller=?, lstFillerName=?, lstFillDate=?, WiId=? where rcId='{0}'";
                    sql = string.Format(sql, rcId.Replace("'", "''"));
                    parameters.Clear();
                    DBHelper.SetCol(ref parameters, "lstFiller", this.m_oConnState.loginInfo.userId, ESDataTypes.ftInt);
                    DBHelper.SetCol(ref parameters, "lstFillerName", this.m_oConnState.loginInfo.userName, ESDataTypes.ftVarChar);
                    DBHelper.SetCol(ref parameters, "lstFillDate", DateTime.Now, ESDataTypes.ftDateTime);
                    // The case's WiId becomes the last id in the to-do list, so "W1,W2" stores
                    // "W2".
                    DBHelper.SetCol(ref parameters, "WiId", arr_wiId[arr_wiId.Length - 1], ESDataTypes.ftVarChar);
                    this.m_oDba.ExecSql(ref sql, parameters);
                    Pubfunc.f_appItemToList(todoWiId, ref wiIds, ",");
                }
            }
        }
        // Rows are copied into ES_Witodo_Done before the matching delete below. Running the two in
        // the other order would lose the to-do records.
        sql = "insert into ES_Witodo_Done (WiId,UserId) select WiId,UserId  from ES_Witodo where exists(select 1 from ES_WorkItem where ES_Witodo.wiId = ES_WorkItem.wiId and rcId in (" + rcIdList + ") and state between 0 and 1)";
        this.m_oDba.ExecSql(ref sql, parameters, null, false, null);

        sql = "delete from ES_Witodo where exists(select 1 from ES_WorkItem where ES_Witodo.wiId = ES_WorkItem.wiId and rcId in (" + rcIdList + ") and state between 0 and 1)";
        this.m_oDba.ExecSql(ref sql, parameters, null, false, null);

        sql = "update ES_WorkItem set state=2, state1=0, ComBy=?, ComByName=?, ComDate=? where rcId in (" + rcIdList + ") and state between 0 and 1";
        parameters.Clear();
        DBHelper.SetCol(ref parameters, "ComBy", this.m_oConnState.loginInfo.userId, ESDataTypes.ftInt);
        // The completer name is the current user's name followed by resource name 35549 in
        // parentheses.
        DBHelper.SetCol(ref parameters, "ComByName", this.m_oConnState.loginInfo.userName + "(" + ResourceExternal.Name(35549) + ")", ESDataTypes.ftVarChar);
        DBHelper.SetCol(ref parameters, "ComDate", DateTime.Now, ESDataTypes.ftDateTime);
        this.m_oDba.ExecSql(ref sql, parameters);

        sql = "update ES_VirtualWi set state=2, SubWiComp=SubWiNum from ES_WorkItem where rcId in (" + rcIdList + ") "
                + "and ES_VirtualWi.wiId = ES_WorkItem.wiId and ES_WorkItem.wiType=7";
        this.m_oDba.ExecSql(ref sql, parameters, null, false, null);
        sql = "update ES_WfCase set State=2 where State=0 and exists(select 1 from ES_WorkItem where PiId=ES_WfCase.PiId and rcId in (" + rcIdList + "))";
        this.m_oDba.ExecSql(ref sql, parameters, null, false, null);

        return true;
    }

    /// <summary>
    /// Finds the most recently completed (state 2, latest ComDate) work item of the same case as
    /// wiId. If there is none, it returns. For each created table, it copies that item's rows in
    /// the table's "_wi" copy, relabelled with wiId. A table that already has rows for wiId is
    /// skipped, so repeated calls add no duplicates.
    /// </summary>
    private void CopyWiTableData(string rtId, string wiId)
    {
        ESRtTables eSRtTables = this.GetTaskRtTables(rtId);
        CLDBCommon.cESParams parameters = new CLDBCommon.cESParams();
        string sql = "";
        sql = "select {2} a.wiId from ES_WorkItem a, ES_WorkItem b";
        sql += " where a.RcId = b.RcId and b.WiId = '{0}' and a.state = {1}";
        sql += " order by a.ComDate desc {3}";
        // The placeholders are filled as follows: {0} is the escaped wiId and {1} is state 2. {2}
        // is "top 1" and {3} is empty on every database except MySQL, which gets an empty {2} and
        // "limit 1" in {3}.
        sql = string.Format(sql, wiId.Replace("'", "''"), 2, (this.m_oDba.DBMSType != DBMSTypes.MYSQL) ? "top 1" : "", (this.m_oDba.DBMSType == DBMSTypes.MYSQL) ? "limit 1" : "");
        string text;
        using (CLDBCommon.IESRecordset iESRecordset = this.m_oDba.ExecQuery(sql, parameters, null))
        {
            if (iESRecordset.eof)
            {
                return;
            }
            text = iESRecordset.get_fieldsText("wiId", null);
        }
        foreach (ESRtTable current in eSRtTables)
        {
            if (current.Created)
            {
                string text2 = current.GetSqlInsertFldNames(true);
                string text3 = SqlHelper.AddSquareBrackets(current.RealName + "_wi", this.m_oDba.DBMSType);
                sql = string.Format("select 1 from {0} where ExcelServerWiId='{1}'", text3, wiId.Replace("'", "''"));
                using (CLDBCommon.IESRecordset iESRecordset = this.m_oDba.ExecQuery(sql, parameters, null))
                {
                    if (iESRecordset.eof)
                    {
                        sql = string.Format("insert into {0}({1},ExcelServerRtId,ExcelServerRcId,ExcelServerWiId,ExcelServerRn,ExcelServerCn) select {1},ExcelServerRtId,ExcelServerRcId,'{2}',ExcelServerRn,ExcelServerCn from {0} where ExcelServerWiId='{3}'", new object[]
                        {
							text3,
							text2,
							wiId.Replace("'", "''"),
							(text ?? "").Replace("'", "''")
						});
                        this.m_oDba.ExecSql(ref sql, parameters, null, false, null);
                    }
                }
            }
        }
    }
    /// <summary>
    /// Checks whether any instant-messaging app is configured for the current application. The
    /// answer is cached per appId in mobileAppCache and is not refreshed here. A feature level below 3 returns
    /// false without caching.
    /// </summary>
    private bool HasImApp()
    {
        if (this.st.loginInfo.feature < 3)//系统不支持微信办公
        {
            return false;
        }

        int appId = this.st.loginInfo.appId;
        if (this.mobileAppCache.ContainsKey(appId))
        {
            return this.mobileAppCache[appId];
        }

        //一次性查询减少sql查询
        List<WxApp_> lst_wx = null;
        List<DingApp_> lst_ding = null;
        List<FsApp_> lst_fs = null;
        lst_wx = this.wxAppRepo.GetAll(appId);
        if (lst_wx.Count == 0)
        {
            lst_ding = this.dingAppRepo.GetAll(appId);
            if (lst_ding.Count == 0)
            {
                lst_fs = this.fsAppRepo.GetAll(appId);
            }
        }

        this.mobileAppCache.Add(appId, lst_wx != null && lst_wx.Count > 0 || (lst_ding != null && lst_ding.Count > 0) || (lst_fs != null && lst_fs.Count > 0));
        return this.mobileAppCache[appId];

    }
    /// <summary>
    /// Sets dlDate from the task's deadline mode, and sets rmdTime when reminders are on. In
    /// noDeadline mode both stay unchanged. A field deadline reads field "F"+DlRtfId of the record
    /// keyId, and returns before any reminder work when that value is missing or null. A timePoint
    /// deadline takes DlTime as it is.
    /// </summary>
    private void CalcDeadline(cWfTask task, ref DateTime dlDate, ref DateTime rmdTime, string keyId = "")
    {
        if (task.DLType.IfDeadLine == CESEnum_wfdlType.noDeadline)
        {
            return;
        }

        if (task.DLType.IfDeadLine == CESEnum_wfdlType.fldtime)
        {
            Dictionary<string, object> dictRv = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            ESRtTableRepo repo = new ESRtTableRepo();
            repo.GetExcelScriptData_(task.RtId, task.DLType.DlRtfId.ToString(), keyId, ref dictRv, false, m_oDba2Local);
            string key = "F" + task.DLType.DlRtfId.ToString();
            if (!dictRv.ContainsKey(key) || dictRv[key] == null)
            {
                return;
            }

            if (dictRv.ContainsKey(key))
            {
                dlDate = Convert.ToDateTime(dictRv[key]);
            }
        }
        else if (task.DLType.IfDeadLine == CESEnum_wfdlType.timePoint)
        {
            dlDate = task.DLType.DlTime;//时间点，直接获取
        }
        else
        {
            DateTime servertime = new DateTime();
            DateTime dt = DateTime.Now;
            DBHelper.GetSysDate(m_oDba, ref servertime, ref dt);
            // The Interval mode starts from the second value that GetSysDate fills, and every
            // other mode starts from the first. An unknown TdUnit leaves temp at that second
            // value.
            DateTime now = (task.DLType.IfDeadLine == CESEnum_wfdlType.Interval) ? dt : servertime;
            DateTime temp = dt;
            switch (task.DLType.TdUnit)
            {
                case CESEnum_wftimeUnit.tuMinute:
                    temp = now.AddMinutes((double)task.DLType.TdNum);
                    break;
                case CESEnum_wftimeUnit.tuHour:
                    temp = now.AddHours((double)task.DLType.TdNum);
                    break;
                case CESEnum_wftimeUnit.tuDay:
                    temp = now.AddDays((double)task.DLType.TdNum);
                    break;
                case CESEnum_wftimeUnit.tuWeek:
                    temp = now.AddDays((double)(task.DLType.TdNum * 7));
                    break;
                case CESEnum_wftimeUnit.tuMonth:
                    temp = now.AddMonths(task.DLType.TdNum);
                    break;
            }
            if (task.DLType.IfDeadLine == CESEnum_wfdlType.Interval)
            {
                dlDate = temp;
            }
            else
            {
                // Non-interval modes keep the date and replace the time of day with DlTime. For
                // example, a start of Monday 15:20 with 2 days and DlTime 18:00 gives Wednesday
                // 18:00.
                dlDate = new DateTime(temp.Year, temp.Month, temp.Day, task.DLType.DlTime.Hour, task.DLType.DlTime.Minute, task.DLType.DlTime.Second);

            }
        }

        // The reminder falls RmdNum units before the deadline, for example Wednesday 18:00 minus 2
        // hours gives 16:00. An unknown RmdUnit leaves rmdTime as it was passed in. A result in
        // the past is moved to the local current time.
        if (task.DLType.IfRemind != CESEnum_wfrmdManner.noRemind)
        {
            switch (task.DLType.RmdUnit)
            {
                case CESEnum_wftimeUnit.tuMinute:
                    rmdTime = dlDate.AddMinutes((double)(-1 * task.DLType.RmdNum));
                    break;
                case CESEnum_wftimeUnit.tuHour:
                    rmdTime = dlDate.AddHours((double)(-1 * task.DLType.RmdNum));
                    break;
                case CESEnum_wftimeUnit.tuDay:
                    rmdTime = dlDate.AddDays((double)(-1 * task.DLType.RmdNum));
                    break;
                case CESEnum_wftimeUnit.tuWeek:
                    rmdTime = dlDate.AddDays((double)(-1 * task.DLType.RmdNum * 7));
                    break;
                case CESEnum_wftimeUnit.tuMonth:
                    rmdTime = dlDate.AddMonths(-1 * task.DLType.RmdNum);
                    break;

            }

            if (rmdTime < DateTime.Now)
            {
                rmdTime = DateTime.Now;
            }

            //过滤提示时间段
            if (task.DLType.IfRmdTime)
            {
                DateTime rmdStart = new DateTime(rmdTime.Year, rmdTime.Month, rmdTime.Day, task.DLType.RmdStartTime.Hour, task.DLType.RmdStartTime.Minute, task.DLType.RmdStartTime.Second);
                DateTime rmdEnd = new DateTime(rmdTime.Year, rmdTime.Month, rmdTime.Day, task.DLType.RmdEndTime.Hour, task.DLType.RmdEndTime.Minute, task.DLType.RmdEndTime.Second);
                // With a 09:00–17:00 window, 07:30 moves to 09:00 the same day, and 18:30 moves to
                // 09:00 the next day.
                if (rmdTime.CompareTo(rmdStart) < 0)
                {
                    rmdTime = rmdStart;
                }
                else if (rmdTime.CompareTo(rmdEnd) > 0)
                {
                    rmdTime = rmdStart.AddDays(1);
                }
            }
        }
    }

    /// <summary>
    /// 获取自动提交的工单
    /// </summary>
    /// <returns></returns>
    internal BOTable GetAutoCommitTable(bool byLifetime)
    {
        BOTable oTabUnCommit = base.SubTable("ES_v_WiAutoCommit");
        oTabUnCommit.ClearValuesAndFilter();
        if (byLifetime)
        {//寿命控制自动提交
            oTabUnCommit.SetFilter("AutoCommitType", 0, "=", null);
            if (!oTabUnCommit.GetList(false, "", "RtId, WiId, OrdNum", false, 0))
            {
                base.ThrowError(oTabUnCommit.ErrInfo);
            }
        }
        else
        {//内容变化自动提交
            oTabUnCommit.SetFilter("AutoCommitType", 0, "<>", null);
            if (!oTabUnCommit.GetList(false, "", "RtId, WiId"))
            {
                base.ThrowError(oTabUnCommit.ErrInfo);
            }

            string sqlReset = "update ES_RepCase set CommitByDataWriter = 0 where CommitByDataWriter = 1";
            this.m_oDba.ExecSql(ref sqlReset, null, null, false, null);
            this.m_oDba.CommitTrans();

            sqlReset = "update ES_RepCase set CommitByDataWriter = 0 where CommitByDataWriter = 2";
            this.m_oDba.ExecSql(ref sqlReset, null, null, false, null);
            this.m_oDba.CommitTrans();
        }
        return oTabUnCommit;
    }


    /// <summary>
    /// 释放工单
    /// </summary>
    /// <returns>操作是否成功</returns>
    internal bool ReleaseWorkitem(string wiId)
    {
        bool beginTrans = false;

        try
        {

            cWorkItem wi = this.GetWorkItem(wiId);
            ESRtTables rtTables = this.GetTaskRtTables(wi.RtId);
            BeginTrans(ref beginTrans);
            foreach (ESRtTable current in rtTables)
            {
                if (current.Created)
                {
                    this.FillWiTables(current, wi.RcId, wi.WiId);
                }
            }
            BOTable owiTab = SubTable("ES_WorkItem");
            owiTab.ClearValuesAndFilter();
            owiTab.SetFilter("WiId", wi.WiId, "=", null);
            owiTab.SetFldValue("State1", 0, 0, false, null, Enum_FldValueState.normal);
            owiTab.SetFldValue("ComBy", 0, 0, false, null, Enum_FldValueState.normal);
            owiTab.SetFldValue("ComByName", "", 0, false, null, Enum_FldValueState.normal);
            owiTab.SetFldValue("ComBy_A", 0, 0, false, null, Enum_FldValueState.normal);
            owiTab.SetFldValue("ComByName_A", "", 0, false, null, Enum_FldValueState.normal);
            if (!owiTab.UpdateByFilter("State1,ComBy,ComByName,ComBy_A,ComByName_A", -1))
            {
                base.ThrowError(owiTab.ErrInfo);
            }
            this.FillLastRc(wi.RcId, wi.WiId);

            DBHelper.LogAction(m_oDba, m_oConnState, GetErrMsg(35535), GetErrMsg(35536, new string[] { wiId }), "", "", wiId, CESEnum_LogType.UserOperation);

            return CommitTrans(ref beginTrans);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in cProcInstRepo.ReleaseWorkitem: " + ex.Message, CESEnum_ErrType.Customed);
            RollbackTrans(ref beginTrans);
            return false;
        }
        finally
        {
            EndTrans(beginTrans);
        }
    }

    /// <summary>
    /// Loads all the tasks in one call from the work items' task ids, then loads all templates.
    /// Only work items with a MailTo get a mail built from their task's deadline notice and have
    /// their RmdTime moved on. Every change is committed once, at the end.
    /// </summary>
    internal bool SendDeadlineNotices(cWorkItems workItems)
    {
        string text = "";
        foreach (cWorkItem cWorkItem in workItems)
        {
            Pubfunc.f_appItemToList(cWorkItem.TId.ToString(), ref text, ",");
        }
        cWorkflowRepo cWorkflowRepo = new cWorkflowRepo();
        cWorkflowRepo.Connect(this.st);
        cWfTasks tasksByTids = cWorkflowRepo.GetTasksByTids(text);
        cTmpRepo cTmpRepo = new cTmpRepo();
        cTmpRepo.Connect(this.st);
        cTmps all = cTmpRepo.GetAll("", 0, "", true);
        ESRtTableRepo eSRtTableRepo = new ESRtTableRepo();
        eSRtTableRepo.Connect(this.st);
        cRuleAgent cRuleAgent = new cRuleAgent();
        cRuleAgent.Connect(this.m_oConnState);
        foreach (cWorkItem cWorkItem in workItems)
        {
            if (!string.IsNullOrEmpty(cWorkItem.MailTo))
            {
                cWfTask cWfTask = tasksByTids.ItemById(cWorkItem.TId);
                ESRtTables eSRtTables = eSRtTableRepo.GetRtTablesOnRt(cWfTask.RtId, false);
                cRuleAgent.InitForApp(cWfTask.RtId, cWorkItem.CreBy, cWorkItem.RcId, "", cWfTask.TName, eSRtTables, null, false);
                cRuleAgent.sysVarValues.Clear();
                cRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_tmpName, all.Item(cWfTask.RtId).RtName);
                cRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_currentTask, cWfTask.TName);
                cRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_caseDesc, cWorkItem.Desc);
                cRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_CreBy, cWorkItem.CreByName);
                cRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_DlDate, (cWorkItem.DlDate > new DateTime(1900, 1, 1)) ? cWorkItem.DlDate.ToString() : base.GetErrMsg(35543, new string[0]));
                // The to-do variable takes the work item's toId as it is, instead of looked-up
                // user names.
                cRuleAgent.sysVarValues.Add(RulePubFunc.cst_SysVar_userTodo, cWorkItem.toId);
                string text2 = "";
                string text3 = "";
                cWfTask.Notices.GetNotice(CESEnum_wftNoticeType.deadLine, ref text2, ref text3);
                string mailBody = cRuleAgent.FillSpecText(text3, ResourceExternal.ErrMsg(35556, new string[] { cWfTask.TName }));
                string log = cRuleAgent.FillSpecText(text2, ResourceExternal.ErrMsg(35557, new string[] { cWfTask.TName }));
                this._CreateWiEmail(cWorkItem.WiId, cWorkItem.MailTo, log, mailBody, cWorkItem.RcId);
                this.UpdateRemindTime(cWorkItem, cWfTask);
            }
        }
        this.m_oDba.CommitTrans();
        return true;

    }

    /// <summary>
    /// A once reminder sets RmdTime to null. A repeated reminder adds ReNum units to the current
    /// RmdTime, and an unknown ReUnit raises an error. For example, 16:00 plus 1 day with a
    /// 09:00–12:00 window gives the next day's 16:00, which is after the window. It then moves to
    /// 09:00 on the day after that.
    /// </summary>
    private void UpdateRemindTime(cWorkItem wi, cWfTask task)
    {
        BOTable bOTable = base.SubTable("ES_WorkItem");
        bOTable.ClearValuesAndFilter();
        bOTable.SetFilter("WiId", wi.WiId, "=", null);
        if (task.DLType.IfRemind == CESEnum_wfrmdManner.once)
        {
            //只提示一次
            bOTable.SetFldValue("RmdTime", null, 0, false, null, Enum_FldValueState.isNull);
        }
        else if (task.DLType.IfRemind == CESEnum_wfrmdManner.repeatedly)
        {
            DateTime rmdTime = wi.RmdTime;
            DateTime val = DateTime.Now;

            switch (task.DLType.ReUnit)
            {
                case CESEnum_wftimeUnit.tuMinute:
                    val = rmdTime.AddMinutes((double)task.DLType.ReNum);
                    break;
                case CESEnum_wftimeUnit.tuHour:
                    val = rmdTime.AddHours((double)task.DLType.ReNum);
                    break;
                case CESEnum_wftimeUnit.tuDay:
                    val = rmdTime.AddDays((double)task.DLType.ReNum);
                    break;
                case CESEnum_wftimeUnit.tuWeek:
                    val = rmdTime.AddDays((double)(task.DLType.ReNum * 7));
                    break;
                case CESEnum_wftimeUnit.tuMonth:
                    val = rmdTime.AddMonths(task.DLType.ReNum);
                    break;
                default:
                    base.ThrowError("unknown ReUnit " + ((int)task.DLType.ReUnit).ToString());
                    break;
            }

            //过滤提示时间段
            if (task.DLType.IfRmdTime)
            {
                DateTime rmdStart = new DateTime(val.Year, val.Month, val.Day, task.DLType.RmdStartTime.Hour, task.DLType.RmdStartTime.Minute, task.DLType.RmdStartTime.Second);
                DateTime rmdEnd = new DateTime(val.Year, val.Month, val.Day, task.DLType.RmdEndTime.Hour, task.DLType.RmdEndTime.Minute, task.DLType.RmdEndTime.Second);
                if (val.CompareTo(rmdStart) < 0)
                {
                    val = rmdStart;
                }
                else if (val.CompareTo(rmdEnd) > 0)
                {
                    val = rmdStart.AddDays(1);
                }
            }

            bOTable.SetFldValue("RmdTime", val, 0, false, null, Enum_FldValueState.normal);
        }
        if (!bOTable.UpdateByFilter("RmdTime", -1))
        {
            base.ThrowError(bOTable.ErrInfo);
        }
    }

    /// <summary>
    /// Reads CreByName from ES_v_WfStarterByRc for the case. It returns "" when the lookup fails,
    /// finds no record or throws an exception.
    /// </summary>
    internal string GetStarterName(string rcId)
    {
        try
        {
            this.ClearValuesAndFilter();
            BOTable bOTable = SubTable("ES_v_WfStarterByRc");
            bOTable.SetFilter("RcId", rcId);
            if (!bOTable.GetOne("", false))
            {
                return "";
            }
            if (bOTable.RecordNum == 0)
            {
                return "";
            }
            return bOTable.GetFldValue<string>("CreByName", 0);
        }
        catch
        {
            return "";
        }
    }
}


#endregion
