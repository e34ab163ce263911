/*
 * Queues notification rows in ES_FWNotify, sends each pending row's work-item lists to an external
 * HTTP service through FWSend, and then moves the sent rows into ES_FWNotify_bak. Notify drives
 * the run: it reads the service code and base URL from ES_SysInfo and loops over every application
 * from ESApplicationRepo. For each one it loads rows with SendState 2 for that application's DB,
 * opens a connection to that database for user lookups, and calls SendList and then MoveBak.
 * ReadMain, WriteMain and WriteBak map the same eight fields between FW objects and the main and
 * backup tables. The filter and value state on the inherited tables is shared, so the query
 * methods reset it with ClearValuesAndFilter first.
 */
using System;
using System.Collections.Generic;

using CLDBCommon;

public class FWRepo : BOSet
{
    public FWRepo() { Init_(); }

    /// <summary>
    /// Connects to the ESSystem database, where the queue and config tables live; application
    /// databases are opened separately in Notify.
    /// </summary>
    public void Connect(CESTypeConnState st) { Connect(st, "ESSystem"); }

    /// <summary>
    /// The backup sub table repeats the main table's columns one for one, which lets WriteBak copy
    /// an FW row unchanged. ES_SysInfo holds the service code and URL read by GetFWConfig.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_FWNotify", "", "", "", "");
        AddFldInMain("NotifyId", ESDataTypes.ESInt, "", "", 0, true);
        AddFldInMain("DB", ESDataTypes.ESString, "", "", 256);
        AddFldInMain("TodoWis", ESDataTypes.ESString);
        AddFldInMain("DoneWis", ESDataTypes.ESString);
        AddFldInMain("DeleteWis", ESDataTypes.ESString);
        AddFldInMain("SendTime", ESDataTypes.ESDateTime);
        AddFldInMain("SendResult", ESDataTypes.ESString);
        AddFldInMain("SendState", ESDataTypes.ESInt);

        AddSubTable("ES_FWNotify_bak");
        AddFldInSub("ES_FWNotify_bak", "NotifyId", ESDataTypes.ESInt, "", "", 0, true);
        AddFldInSub("ES_FWNotify_bak", "DB", ESDataTypes.ESString, "", "", 256);
        AddFldInSub("ES_FWNotify_bak", "TodoWis", ESDataTypes.ESString);
        AddFldInSub("ES_FWNotify_bak", "DoneWis", ESDataTypes.ESString);
        AddFldInSub("ES_FWNotify_bak", "DeleteWis", ESDataTypes.ESString);
        AddFldInSub("ES_FWNotify_bak", "SendTime", ESDataTypes.ESDateTime);
        AddFldInSub("ES_FWNotify_bak", "SendResult", ESDataTypes.ESString);
        AddFldInSub("ES_FWNotify_bak", "SendState", ESDataTypes.ESInt);

        AddSubTable("ES_SysInfo");
        AddFldInSub("ES_SysInfo", "Id", ESDataTypes.ESInt, "", "", 0, true);
        AddFldInSub("ES_SysInfo", "FWSyscode", ESDataTypes.ESString, "", "", 50);
        AddFldInSub("ES_SysInfo", "FWUrl", ESDataTypes.ESString, "", "", 500);
    }

    /// <summary>
    /// Base-class mapping is not used; rows are mapped by the private ReadMain, WriteMain and
    /// WriteBak instead.
    /// </summary>
    protected override void GetBO_() { throw new NotSupportedException(); }

    private FW ReadMain(int rix)
    {
        FW x = new FW();
        x.NotifyId = MainTable.GetFldValue<int>("NotifyId", rix);
        x.DB = MainTable.GetFldValue<string>("DB", rix);
        x.TodoWis = MainTable.GetFldValue<string>("TodoWis", rix);
        x.DoneWis = MainTable.GetFldValue<string>("DoneWis", rix);
        x.DeleteWis = MainTable.GetFldValue<string>("DeleteWis", rix);
        x.SendTime = MainTable.GetFldValue<DateTime>("SendTime", rix);
        x.SendResult = MainTable.GetFldValue<string>("SendResult", rix);
        // SendState is stored as an int column and cast to CESEnum_FWSendState here, and back to
        // int in WriteMain and WriteBak.
        x.SendState = (CESEnum_FWSendState)MainTable.GetFldValue<int>("SendState", rix);
        return x;
    }

    protected override void SetBO_() { throw new NotSupportedException(); }

    private void WriteMain(FW x, int rix = 0)
    {
        MainTable.SetFldValue("NotifyId", x.NotifyId, rix);
        MainTable.SetFldValue("DB", x.DB, rix);
        MainTable.SetFldValue("TodoWis", x.TodoWis, rix);
        MainTable.SetFldValue("DoneWis", x.DoneWis, rix);
        MainTable.SetFldValue("DeleteWis", x.DeleteWis, rix);
        MainTable.SetFldValue("SendTime", x.SendTime, rix);
        MainTable.SetFldValue("SendResult", x.SendResult, rix);
        MainTable.SetFldValue("SendState", (int)x.SendState, rix);
    }

    /// <summary>
    /// Writes to row rix of the backup sub table; MoveBak passes the list index, so list item i
    /// lands in row i.
    /// </summary>
    private void WriteBak(FW x, int rix = 0)
    {
        var tbl = SubTable("ES_FWNotify_bak");
        tbl.SetFldValue("NotifyId", x.NotifyId, rix);
        tbl.SetFldValue("DB", x.DB, rix);
        tbl.SetFldValue("TodoWis", x.TodoWis, rix);
        tbl.SetFldValue("DoneWis", x.DoneWis, rix);
        tbl.SetFldValue("DeleteWis", x.DeleteWis, rix);
        tbl.SetFldValue("SendTime", x.SendTime, rix);
        tbl.SetFldValue("SendResult", x.SendResult, rix);
        tbl.SetFldValue("SendState", (int)x.SendState, rix);
    }

    /// <summary>
    /// Returns the rows for one application DB whose SendState equals 2, in table order. On any
    /// failure it returns null with the message in ErrInfo, and Notify then stops the whole run.
    /// </summary>
    private FWs GetPendingList(string db)
    {
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("DB", db);
            MainTable.SetFilter("SendState", 2);
            if (!GetList(true, false, "")) { ThrowError(MainTable.ErrInfo); }

            FWs list = new FWs();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                FW x = ReadMain(i);
                list.Add(x);
            }
            return list;
        }
        catch (Exception ex) { SetErr("Error in FWRepo.GetList:" + ex); return null; }
    }

    /// <summary>
    /// Reads the single config row with Id 1 into the two ref strings; they are left unchanged when
    /// the row can't be read, and false is returned.
    /// </summary>
    private bool GetFWConfig(ref string FWSyscode, ref string FWUrl)
    {
        ClearErr();

        BOTable tbl = SubTable("ES_SysInfo");
        tbl.SetFilter("Id", 1);
        if (!tbl.GetOne()) { SetErr(tbl.ErrInfo); return false; }

        FWSyscode = tbl.GetFldValue<string>("FWSyscode", 0);
        FWUrl = tbl.GetFldValue<string>("FWUrl", 0);
        return true;
    }

    /// <summary>
    /// add a new row.
    /// </summary>
    public bool Add(ref FW x)
    {
        // bTransBegin is passed by ref so BeginTrans and CommitTrans can update it, and finally
        // hands it to EndTrans on every exit path, including exceptions.
        bool bTransBegin = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref bTransBegin);

            // Any NotifyId already in x is replaced by a new system id; because x is passed by
            // ref, the caller sees the assigned id.
            x.NotifyId = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdFWNotify);
            WriteMain(x);
            Add(true);
            return CommitTrans(ref bTransBegin);
        }
        catch (Exception ex) { SetErr("Error in FWRepo.Add:" + ex); return false; }
        finally { EndTrans(bTransBegin); }
    }

    /// <summary>
    /// Inserts every listed row into the backup table and deletes the same NotifyIds from the main
    /// table inside one transaction, so the insert and the delete commit together.
    /// </summary>
    public bool MoveBak(FWs list)
    {
        bool bTransBegin = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref bTransBegin);

            BOTable tbl = SubTable("ES_FWNotify_bak");
            for (int i = 0; i < list.Count; i++)
            {
                WriteBak(list.Item(i), i);
                // The first id sets the filter and the later ones widen it. For ids 5 and 8 the
                // delete targets NotifyId 5 or 8 and nothing else.
                if (i == 0) { MainTable.SetFilter("NotifyId", list.Item(i).NotifyId); }
                else { MainTable.AddValue2Filter("NotifyId", list.Item(i).NotifyId); }
            }
            bool bo = tbl.Add2DB();
            if (!bo) { ThrowError(tbl.ErrInfo); }

            bo = MainTable.Delete();
            if (!bo) { ThrowError(MainTable.ErrInfo); }

            return CommitTrans(ref bTransBegin);
        }
        catch (Exception ex) { SetErr("Error in FWRepo.MoveBak:" + ex.Message); return false; }
        finally { EndTrans(bTransBegin); }
    }

    /// <returns>if no data return true/若无可通知的数据，也返回true，只有当通知过程中遇到严重异常时才返回false</returns>
    public bool Notify()
    {
        ClearErr();

        string FWSyscode = "", FWUrl = "";
        if (!GetFWConfig(ref FWSyscode, ref FWUrl)) { return false; }

        // An empty service code or URL ends the run with true and nothing sent.
        if (string.IsNullOrEmpty(FWSyscode) || string.IsNullOrEmpty(FWUrl)) { return true; }

        var appRepo = new ESApplicationRepo();
        appRepo.Connect(st);
        cESApplications apps = appRepo.GetAll();
        if (apps == null) { SetErr(appRepo.ErrInfo); return false; }

        FWs fws = new FWs();
        var st1 = st;
        foreach (cESApplication app in apps)
        {
            fws = GetPendingList(app.Db);
            if (fws == null) { return false; }

            if (fws.Count == 0) { continue; }

            // Points the state at this application's DB and app id so that CreateDba opens that
            // application's database.
            st1.db = app.Db;
            st1.loginInfo.appId = app.AppId;
            IDBAccessor dba = DBHelper.CreateDba(st1, "");
            try
            {
                var userRepo = new ESUserRepo();
                userRepo.Connect(dba);
                // Maps user id to login name; FWSend uses it to skip unknown receivers and to fill
                // the login fields.
                var users = userRepo.GetUid2LoginHashTable();
                SendList(app.Db, dba, users, ref fws, FWSyscode, FWUrl);
                // SendList has already removed the items that failed, so only the sent rows are
                // moved. Failed rows stay in ES_FWNotify with their state unchanged, and
                // GetPendingList finds them again on the next run.
                if (fws.Count > 0) { MoveBak(fws); }
            }
            catch (Exception ex) { SetErr("Error in FWRepo.Notify:" + ex.Message); continue; }
            finally { if (dba != null) { dba.CloseConn(); } }
        }
        return ErrInfo.ErrNumber == 0;
    }

    private bool SendList(string db, IDBAccessor dba, Dictionary<int, string> users, ref FWs list, string FWSyscode, string FWUrl)
    {
        string msg = "";
        try
        {
            // Walks backwards so that RemoveAt(i) only shifts items that have already been
            // handled.
            for (int i = list.Count - 1; i >= 0; i--)
            {
                var x = list.Item(i);
                try
                {
                    msg = "";
                    // Sends the delete, to-do and done requests in that order, each only when its
                    // id list is non-empty, and gathers their logs in msg with a "|" separator.
                    if (!string.IsNullOrEmpty(x.DeleteWis)) { msg = FWSend.DeleteWis(FWSyscode, FWUrl, x.DeleteWis); }
                    if (!string.IsNullOrEmpty(x.TodoWis)) { Pubfunc.f_appItemToList(FWSend.TodoWis(db, dba, users, FWSyscode, FWUrl, x.TodoWis), ref msg, "|", false); }
                    if (!string.IsNullOrEmpty(x.DoneWis)) { Pubfunc.f_appItemToList(FWSend.DoneWis(db, dba, users, FWSyscode, FWUrl, x.DoneWis), ref msg, "|", false); }
                    // These changes are made only on the in-memory item; they reach the database
                    // when MoveBak writes the item into the backup table.
                    x.SendTime = DateTime.Now;
                    x.SendResult = msg;
                    x.SendState = CESEnum_FWSendState.Succ;
                }
                catch (Exception ex) { list.RemoveAt(i); SetErr(ex); continue; }
            }
            return ErrInfo.ErrNumber == 0;
        }
        catch (Exception ex) { SetErr(ex); return false; }
    }
}
