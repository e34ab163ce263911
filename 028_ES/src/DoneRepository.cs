/*
 * Maps the ES_v_Done source onto this BOSet's MainTable and reads its rows back as DoneItem
 * objects. Init_ registers the fields, the constructors run it first and can then connect. GetAll
 * filters by task and completing user, loads rows newest ComDate first and converts each record
 * through buildDoneItem. Load errors are copied onto this object and reported as a null result.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;

public class DoneRepository : BOSet
{
    /// <summary>
    /// Registers the table name and every column with identical settings. The same string names are
    /// used later by SetFilter, the sort clause and GetFldValue, so renaming a field here means
    /// renaming it there too.
    /// </summary>
    protected override void Init_()
    {
        MainTable.SetTableName("ES_v_Done", "", "", "", "");
       
        MainTable.AddField("RcId", ESDataTypes.ES_DT_STRING, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("WiId", ESDataTypes.ES_DT_STRING, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("PiId", ESDataTypes.ES_DT_STRING, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("TaskId", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("WiDesc", ESDataTypes.ES_DT_STRING, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("State1", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        // ComDate and ComBy are not copied into DoneItem but are still needed: GetAll filters on
        // ComBy and sorts by ComDate.
        MainTable.AddField("ComDate", ESDataTypes.ES_DT_DATETIME, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("ComBy", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("RtId", ESDataTypes.ES_DT_STRING, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
        
        MainTable.AddField("RtName", ESDataTypes.ES_DT_STRING, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("TaskName", ESDataTypes.ES_DT_STRING, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("IfReadOnly", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("IsFirst", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);
       
        MainTable.AddField("LstFiller", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("Undo", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("_del", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

        MainTable.AddField("CanWatchWfProc", ESDataTypes.ES_DT_Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false);

    }

    /// <summary>
    /// Runs Init_ so the field list exists before any query.
    /// </summary>
    public DoneRepository()
    {
        this.Init_();
    }

    /// <summary>
    /// Chains to the parameterless constructor so fields are registered before Connect gets the
    /// connection state.
    /// </summary>
    public DoneRepository(CESTypeConnState c)
        : this()
    {
        this.Connect(c, "", "");
    }

    #region helper
    /// <summary>
    /// Reads one record of the last loaded result; the default index 0 is the first record. Integer
    /// flag columns become booleans only when equal to 1, so Undo = 1 gives CanUndo true while 0 or
    /// any other value gives false. IsFirst stays an int.
    /// </summary>
    private DoneItem buildDoneItem(int index = 0)
    {
        DoneItem r = new DoneItem();
        r.RcId = MainTable.GetFldValue<string>("RcId", index);
        r.WiId = MainTable.GetFldValue<string>("WiId", index);
        r.PiId = MainTable.GetFldValue<string>("PiId", index);
        r.TaskId = MainTable.GetFldValue<Int32>("TaskId", index);
        r.WiDesc = MainTable.GetFldValue<string>("WiDesc", index);
        r.RtId = MainTable.GetFldValue<string>("RtId", index);
        r.RtName = MainTable.GetFldValue<string>("RtName", index);
        r.TaskName = MainTable.GetFldValue<string>("TaskName", index);
        r.IsFirst = MainTable.GetFldValue<int>("IsFirst", index);
        r.CanUndo = MainTable.GetFldValue<int>("Undo", index) == 1;
        r.CanDel = MainTable.GetFldValue<int>("_del", index) == 1;
        r.CanWatchWfProc = MainTable.GetFldValue<int>("CanWatchWfProc", index) == 1;
        return r;
    }
    #endregion

    /// <summary>
    /// Returns the done items for one task completed by one user, newest first. It returns null
    /// when loading fails and an empty list when nothing matches.
    /// </summary>
    public List<DoneItem> GetAll(int taskId, int userId)
    {
        ErrInfo.Reset();
        List<DoneItem> rL = new List<DoneItem>();

        // Clears earlier values and filters so conditions from a previous call do not narrow this
        // query.
        this.ClearValuesAndFilter();
        MainTable.SetFilter("TaskId", taskId);
        MainTable.SetFilter("ComBy", userId);
        bool bRet = MainTable.GetList(false, "", "ComDate desc");
        if (!bRet)
        {
            // Copies the table's error onto this repository so callers can read it after getting
            // null.
            this.SetErr(MainTable.ErrInfo);
            return null;
        }

        rL = new List<DoneItem>();
        // With RecordNum = 3, indexes 0, 1 and 2 each become one DoneItem, kept in the sorted
        // order.
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            rL.Add(buildDoneItem(i));
        }
        return rL;
    }
}
