/*
 * Maps the ES_Session table, registered under ES_HomeInfo, and six one-to-many sub tables onto a
 * BOSet, then lists, checks, reassigns, terminates and opens sessions through that mapping.
 * Connect must run first: it stores the database list in m_dbList, connects, and only then calls
 * Init_, so each AddSubTable call receives that list before _ConnectTablesToDba binds the tables.
 * GetList and CheckSesIdExists filter MainTable, and GetCurSession turns the loaded rows into
 * CESType_Session objects. Terminate copies, resets and deletes rows across several history sub
 * tables, writes one log entry per session id and deletes the sessions, all inside one
 * transaction. BeginOne gets a new session id from a database function instead of inserting
 * through MainTable.
 */
using System;
using CLDBCommon;
using System.Xml.Serialization;
using System.DirectoryServices;

public class ESSessionRepo : BOSet
{
    private const int SessionRecordMax = 55500;
    private CESType_Session gClsSession = new CESType_Session();
    string m_dbList = "";

    #region Init_()

    /// <summary>
    /// Declares the main table and its fields, then each sub table followed by its own fields. The
    /// AddFldInSub calls name no table, so each block must stay directly after the AddSubTable it
    /// belongs to.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_HomeInfo", "ES_Session", "", "", "", "");
        AddFldInMain("Id", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        AddFldInMain("LoginLogId", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("Computer", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("Ip", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        AddFldInMain("BeginTime", ESDataTypes.ESDataTypeDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("User_Login", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("User_ID", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("User_Name", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("Agent_ID", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("Agent_Name", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("LastActTime", ESDataTypes.ESDataTypeDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInMain("ModuName", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInMain("LoginType", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        // AppName and Db are read back by GetCurSession. Unlike the fields above, these three pass
        // no display name and a width of 0 through the longer overload.
        AddFldInMain("AppName", ESDataTypes.ESDataTypeChar, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true);
        AddFldInMain("LastActName", ESDataTypes.ESDataTypeChar, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true);
        AddFldInMain("Db", ESDataTypes.ESDataTypeChar, "", "", 0, false, CESEnum_SysId.none, true, "", "", 0, false, true);
        // m_dbList is only set by Connect, just before it calls Init_. If Init_ ran before that,
        // every sub table would receive the initial empty string instead of the connection's
        // database list.
        AddSubTable("TaskActions", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, m_dbList);
        AddFldInSub("Id", "TaskActionId", ESDataTypes.ESDataTypeInt, "", "", 0, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("SessionId", "TaskSessionId", ESDataTypes.ESDataTypeChar, "", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Name", "TaskActionName", ESDataTypes.ESDataTypeChar, "", "", 0, false, CESEnum_SysId.none, false, "", true);

        //任务-Task
        AddSubTable("Tasks", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, m_dbList);

        AddFldInSub("Name", "TaskName", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Action", "TaskAction", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("IPaddress", "TaskIPaddress", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("PCname", "TaskPCname", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("PCuser", "TaskPCuser", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Type", "TaskType", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ReportPath", "TaskReportPath", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ResultMemo", "TaskResultMemo", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("BeginTime", "TaskBeginTime", ESDataTypes.ESDataTypeDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Result", "TaskResult", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("State", "TaskState", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("TimeUsed", "TaskTimeUsed", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

        //ExcelInfo
        AddSubTable("ExcelInfos", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, m_dbList);

        AddFldInSub("Id", "ExcelId", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Name", "ExcelName", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ReportPath", "ExcelReportPath", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ResultMemo", "ExcelResultMemo", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("BeginTime", "ExcelBeginTime", ESDataTypes.ESDataTypeDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Result", "ExcelResult", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("State", "ExcelState", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("TimeUsed", "ExcelTimeUsed", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("IPaddress", "ExcelIPaddress", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);

        //PPT
        AddSubTable("PPTInfos", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, m_dbList);

        AddFldInSub("Name", "PPTName", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Result", "PPTResult", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("IPaddress", "PPTIPaddress", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("State", "PPTState", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("TimeUsed", "PPTTimeUsed", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("PCname", "PPTPCname", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true);

        //Report
        AddSubTable("Reports", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, m_dbList);

        AddFldInSub("Name", "ReportName", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Result", "ReportResult", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("IPaddress", "ReportIPaddress", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("TimeUsed", "ReportTimeUsed", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("PCname", "ReportPCname", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true);

        //InitOfApps
        AddSubTable("InitOfApps", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, m_dbList);

        AddFldInSub("Name", "InitOfAppName", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("Result", "InitOfAppResult", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("TimeUsed", "InitOfAppTimeUsed", ESDataTypes.ESDataTypeInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("PCuser", "InitOfAppPCuser", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("IPaddress", "InitOfAppIPaddress", ESDataTypes.ESDataTypeChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
    }
    #endregion

    #region GetCurSession()

    /// <summary>
    /// Builds a session from row rec of whatever MainTable last loaded, so it only makes sense
    /// after a GetList or GetOne and with rec below RecordNum. ExistsInDB is set to true because
    /// the values come from stored rows. LoginLogId is copied into AppId, and the stored int is
    /// cast directly to CESEnum_LoginType, so an unknown number stays as that numeric enum value.
    /// </summary>
    private CESType_Session GetCurSession(int rec = 0)
    {
        CESType_Session ses = new CESType_Session();
        ses.ExistsInDB = true;
        ses.Id = MainTable.GetFldValue<string>("Id", rec);
        ses.AppId = MainTable.GetFldValue<int>("LoginLogId", rec);
        ses.Computer = MainTable.GetFldValue<string>("Computer", rec);
        ses.Ip = MainTable.GetFldValue<string>("Ip", rec);
        ses.BeginTime = MainTable.GetFldValue<DateTime>("BeginTime", rec);
        ses.UserLogin = MainTable.GetFldValue<string>("User_Login", rec);
        ses.UserId = MainTable.GetFldValue<int>("User_ID", rec);
        ses.UserName = MainTable.GetFldValue<string>("User_Name", rec);
        ses.AgentId = MainTable.GetFldValue<int>("Agent_ID", rec);
        ses.AgentName = MainTable.GetFldValue<string>("Agent_Name", rec);
        ses.LastActTime = MainTable.GetFldValue<DateTime>("LastActTime", rec);
        ses.ModuName = MainTable.GetFldValue<string>("ModuName", rec);
        ses.LoginType = (CESEnum_LoginType)MainTable.GetFldValue<int>("LoginType", rec);
        ses.AppName = MainTable.GetFldValue<string>("AppName", rec);
        ses.Db = MainTable.GetFldValue<string>("Db", rec);
        return ses;
    }
    #endregion

    public void Connect(CESTypeConnState st)
    {
        m_dbList = st.db;
        Connect(st, "", "");
        Init_();
        // Runs after Init_ so it binds the tables Init_ has just declared. Terminate calls it
        // again with m_dbList.
        _ConnectTablesToDba();
    }

    #region GetList()

    /// <summary>
    /// Lists sessions, keeping only rows whose LoginLogId equals appId; appId 0 applies no filter.
    /// ClearFilter runs first so filters left by CheckSesIdExists or TerminateByUser_ do not narrow
    /// the list. On success each row becomes a session keyed by its Id, so three rows give three
    /// entries.
    /// </summary>
    public ESSessions GetList(int appId = 0)
    {
        ESSessions sessions = new ESSessions();
        MainTable.ClearFilter();
        if (appId != 0)
        {
            MainTable.SetFilter("LoginLogId", appId);
        }
        bool flg = GetList(true);
        if (flg == false)
        {
            // A failed load returns null rather than an empty collection, so callers must check
            // for null.
            return null;
        }
        else
        {
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                CESType_Session clsSession = GetCurSession(i);
                sessions.Add(clsSession.Id, clsSession);
            }
        }
        return sessions;
    }
    #endregion

    #region 根据会话ID判断记录是否存在
    /// <summary>
    /// Adds an Id filter to MainTable and loads one record. The result is true only when the load
    /// succeeds and exactly one row matches.
    /// </summary>
    public bool CheckSesIdExists(string sesId)
    {
        MainTable.SetFilter("Id", sesId);
        return (GetOne(true) && MainTable.RecordNum == 1);
    }
    #endregion

    #region OnBehalf()
    /// <summary>
    /// Looks up the client by TaskUserId in the ClientTask sub table and returns false with that
    /// table's error when no row is found. It then rewrites session sesId in a transaction: the
    /// user login and name become the plain text "admin", User_ID becomes clientId, and the
    /// client's TaskLogin and TaskUserName values go into Agent_Name and Agent_ID.
    /// </summary>
    public bool OnBehalf(string sesId, int clientId)
    {
        BOTable clientTab = SubTable("ClientTask");
        clientTab.ClearFilter();
        clientTab.SetFilter("TaskUserId", clientId);
        if (!clientTab.GetOne(""))
        {
            SetErr(clientTab.ErrInfo);
            return false;
        }
        string userLogin = clientTab.GetFldText("TaskLogin", 0);
        string userName = clientTab.GetFldText("TaskUserName", 0);
        // OutTrans is passed by ref to BeginTrans and CommitTrans. The finally block hands it to
        // EndTrans on every exit, including the early return when Update2DB fails.
        bool OutTrans = false;
        try
        {
            // ClearValues empties earlier field values first, so only the fields set below are
            // written by Update2DB.
            MainTable.ClearValues();
            MainTable.SetFldValue("Id", sesId, sesId);
            MainTable.SetFldValue("User_Login", "admin", 0, false, null, Enum_FldValueState.plainText);
            MainTable.SetFldValue("User_Name", "admin", 0, false, null, Enum_FldValueState.plainText);
            MainTable.SetFldValue("User_ID", clientId);
            MainTable.SetFldValue("Agent_Name", userLogin);
            MainTable.SetFldValue("Agent_ID", userName);
            BeginTrans(ref OutTrans);
            if (!MainTable.Update2DB(-1, "", "创建新会话"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref OutTrans);
        }
        finally
        {
            EndTrans(OutTrans);
        }
    }
    #endregion

    #region TerminateByUser_()
    /// <summary>
    /// Finds the sessions of userId with LoginLogId AppId, loading only the Id and Computer
    /// columns, and passes them to Terminate as comma-joined lists. For example, rows (a, PC1) and
    /// (b, PC2) give delSessions "a,b" and userPCs "PC1,PC2". Both lists are built from the same
    /// rows, so Terminate can pair them by index.
    /// </summary>
    public bool TerminateByUser_(int userId, int AppId, ref string delSessions)
    {
        MainTable.ClearFilter();
        MainTable.SetFilter("User_ID", userId);
        MainTable.SetFilter("LoginLogId", AppId);
        MainTable.GetList(false, "Id,Computer", "", false);

        delSessions = MainTable.LinkFldValue("Id", "", ",");
        string userPCs = MainTable.LinkFldValue("Computer", "", ",");
        // With no matching session, delSessions is empty and the method reports success without
        // opening a transaction. The caller still receives the empty string through the ref
        // parameter.
        if (string.IsNullOrEmpty(delSessions))
        {
            return true;
        }
        return Terminate(delSessions, userPCs);

    }
    #endregion

    #region Terminate()
    /// <summary>
    /// tgt表存储的是不活跃session的session信息
    /// </summary>
    /// <param name="sesIds"></param>
    /// <param name="userPCs"></param>
    /// <returns></returns>
    public bool Terminate(string sesIds, string userPCs = "")
    {
        // Every step runs in one transaction. A failing step throws through ThrowError; the catch
        // then records error 55502 with the exception message, rolls back and returns false, and
        // finally always calls EndTrans. sesIds is a comma-separated id list. When userPCs is
        // given, it must list computers in the same order and with at least as many entries,
        // because the log loop reads userPC[i] for each id and an index past its end throws.
        bool OutTrans = false;
        try
        {
            BeginTrans(ref OutTrans);

            //将所有会话转移至不活跃会话表中

            ClearValuesAndFilter();
            // Rows of ES_TerminateSessionHistroy whose Id is in sesIds and whose LoginLogId is 1
            // are first copied into ES_TerminatedSession and then deleted from the source table.
            BOTable sessionTgt = SubTable("ES_TerminateSessionHistroy");
            sessionTgt.SetFilterIn("Id", sesIds);
            sessionTgt.SetFilter("LoginLogId", 1);

            if (!sessionTgt.GetList())
            {
                ThrowError(sessionTgt.ErrInfo);
            }
            BOTable tgt = null;
            if (sessionTgt.RecordNum > 0)
            {
                tgt = SubTable("ES_TerminatedSession");
                // Source row i fills row i of tgt with eight columns, so all copied rows are in
                // place before the single Add2DB call writes them. The Delete afterwards removes
                // the loaded source rows only after that write succeeded.
                for (int i = 0; i < sessionTgt.RecordNum; i++)
                {
                    tgt.SetFldValue("Id", sessionTgt.GetFldValue<string>("Id", i), i, false);
                    tgt.SetFldValue("LoginLogId", sessionTgt.GetFldValue<int>("LoginLogId", i), i, false);
                    tgt.SetFldValue("Computer", sessionTgt.GetFldValue<string>("Computer", i), i, false);
                    tgt.SetFldValue("Ip", sessionTgt.GetFldValue<string>("Ip", i), i, false);
                    tgt.SetFldValue("BeginTime", sessionTgt.GetFldValue<DateTime>("BeginTime", i), i, false);
                    tgt.SetFldValue("LastActTime", sessionTgt.GetFldValue<DateTime>("LastActTime", i), i, false);
                    tgt.SetFldValue("User_ID", sessionTgt.GetFldValue<int>("User_ID", i), i, false);
                    tgt.SetFldValue("Agent_ID", sessionTgt.GetFldValue<int>("Agent_ID", i), i, false);
                }
                if (!tgt.Add2DB(-1, "", true, -1))
                {
                    ThrowError(tgt.ErrInfo);
                }
                if (!sessionTgt.Delete(true, 0, -1))
                {
                    ThrowError(sessionTgt.ErrInfo);
                }
            }

            sessionTgt.ClearValuesAndFilter();
            sessionTgt.SetFilterIn("Id", sesIds);
            sessionTgt.SetFilter("LoginLogId", 3);
            sessionTgt.SetFldValue("IsActive", 2);
            tgt = SubTable("ES_TerminatedSession");
            tgt.SetFilter("Id", -1);
            tgt.SetFilterIn("Id", sesIds);
            if (!tgt.Delete(true, 0, -1))
            {
                ThrowError(tgt.ErrInfo);
            }

            // After clearing the delete filter, ES_TerminatedSession rows with these ids are
            // reset: IsActive and Logging become 0, and the logging type and module become empty,
            // all written in one UpdateByFilter call.
            tgt.ClearFilter();
            tgt.SetFilterIn("Id", sesIds);
            tgt.SetFldValue("IsActive", 0);
            tgt.SetFldValue("Logging", 0);
            tgt.SetFldValue("LoggingType", "");
            tgt.SetFldValue("LoggingModu", "");
            if (!tgt.UpdateByFilter())
            {
                ThrowError(tgt.ErrInfo);
            }

            //ES_Session表数据转移 SubSesion表数据转移
            tgt = SubTable("ES_SubSessionHistroy");
            // ES_SubSessionHistroy is matched by SessionId rather than Id. The later update is
            // further limited to rows whose IsActive is 1.
            tgt.SetFilter("Id", -1);
            tgt.SetFilterIn("SessionId", sesIds);
            if (!tgt.Delete(true, 0, -1))
            {
                ThrowError(tgt.ErrInfo);
            }
            tgt.ClearFilter();
            tgt.SetFilter("IsActive", 1);
            tgt.SetFilterIn("SessionId", sesIds);
            tgt.SetFldValue("IsActive", 0);
            tgt.SetFldValue("Logging", 0);
            tgt.SetFldValue("LoggingType", "");
            tgt.SetFldValue("LoggingModu", "");
            if (!tgt.UpdateByFilter())
            {
                ThrowError(tgt.ErrInfo);
            }

            // ES_Session_Detail_History is also limited to IsActive 1. Here Logging and
            // LoggingType are written as null through Enum_FldValueState.isNull, whereas the other
            // tables receive 0 and an empty string.
            tgt = SubTable("ES_Session_Detail_History");
            tgt.SetFilter("IsActive", 1);
            tgt.SetFilterIn("Id", sesIds);
            tgt.SetFldValue("IsActive", 0);
            tgt.SetFldValue("Logging", null, 0, false, null, Enum_FldValueState.isNull);
            tgt.SetFldValue("LoggingType", "", 0, false, null, Enum_FldValueState.isNull);
            tgt.SetFldValue("LoggingModu", "");
            if (!tgt.UpdateByFilter())
            {
                ThrowError(tgt.ErrInfo);
            }



            _ConnectTablesToDba(m_dbList);
            int mId = 55504;
            string logMsg = "";
            // ids and userPC come from the same comma-joined order, so index i refers to the same
            // session in both arrays.
            string[] ids = sesIds.Split(',');
            string[] userPC = null;
            if (userPCs != "")
            {
                userPC = userPCs.Split(',');
            }
            // Writes one log entry per id. For any session other than the caller's own
            // (loginInfo.sesId), message 55504 is used; text naming dtcHost and userPC[i] is built
            // only when userPCs was given, otherwise logMsg stays empty. For the caller's own
            // session, mId follows the app number: AdminConsole 55504, ExcelClient 55509, Web
            // 55511. Any other app keeps the mId the variable already held.
            for (int i = 0; i < ids.Length; i++)
            {
                logMsg = "";
                if (ids[i] != m_oConnState.loginInfo.sesId)
                {
                    mId = 55504;
                    if (userPC != null)
                    {
                        logMsg = GetErrMsg(mId)
                            + "，终止主机:["
                            + m_oConnState.dtcHost
                            + "]中用户:"
                            + userPC[i]
                            + "登录的会话。";
                    }
                }
                else
                {
                    // For example, with ids "a,b" where b is the caller's session under Web, a
                    // logs 55504 and b logs 55511, with text built from GetErrMsg(1706), the user
                    // name and GetErrMsg(55511).
                    switch ((CESEnum_AppNo)m_oConnState.loginInfo.appNo)
                    {
                        case CESEnum_AppNo.AdminConsole:
                            mId = 55504;
                            break;
                        case CESEnum_AppNo.ExcelClient:
                            mId = 55509;
                            break;
                        case CESEnum_AppNo.Web:
                            mId = 55511;
                            break;
                    }
                    logMsg = GetErrMsg(1706) + "，用户:" + m_oConnState.loginInfo.userName + "执行:" + GetErrMsg(mId) + "。";
                }
                // Each entry is logged as a UserOperation under CESEnum_AppNo.ExcelClient,
                // whichever app made the call, and is sent to m_dbList.
                LogAction(mId, logMsg, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "", "", "", false, m_dbList);
            }

            // The main session rows are deleted last. A throw in any earlier step therefore
            // reaches the rollback before these rows are removed.
            MainTable.SetFilterIn("Id", sesIds);
            if (!MainTable.Delete(true, 0, -1))
            {
                ThrowError(MainTable.ErrInfo);
            }


            // The commit result is returned as is, so a failed commit returns false without going
            // through the catch.
            bool flg = CommitTrans(ref OutTrans);
            return flg;
        }
        catch (Exception e)
        {
            SetErr(55502, e.Message);
            RollbackTrans(ref OutTrans);
            return false;
        }
        finally
        {
            EndTrans(OutTrans);
        }
    }

    #endregion

    /// <summary>
    /// 新会话开启
    /// </summary>
    /// <param name="ses"></param>
    /// <returns></returns>
    public string BeginOne(CESType_Session ses)
    {
        
        // Gets a new session value from one scalar query that passes eight positional parameters
        // to GetSesIDGUID. The indexes 0 to 7 must match the order of the ? placeholders, so
        // reordering the Set calls would shift the arguments. The first column of the first row is
        // returned as text. If anything throws, error 55501 is set and an empty string is
        // returned, so callers should treat "" as failure.
        try
        {
            cESParams prms = new cESParams();
            // The column alias UserId labels the function's result. The value is read by column
            // index 0, not by that name.
            string sql = "select GetSesIDGUID(?,?,?,?,?,?,?,?) as UserId from system.dual";
            prms.SetText(0, "Computer", ses.Computer);
            prms.SetText(1, "Ip", ses.Ip);
            prms.SetText(2, "Db", ses.Db);
            prms.SetInt(3, "UserId", ses.UserId);
            prms.SetInt(4, "LoginType", (int)ses.LoginType);
            prms.SetText(5, "OpenId", ses.OpenId);
            prms.SetText(6, "AuthToken", ses.AuthToken);
            prms.SetDate(7,"AuthTokenExpire",ses.AuthTokenExpire);
            IESRecordset rsTmp = dba.ExecQuery(sql, prms);
            return rsTmp.get_fieldsText(0, "");
        }
        catch (Exception e)
        {
            SetErr(55501, e.Message);
            return "";
        }
    }
}
