/*
 * Holds workflow step definitions as WfTask objects and loads them through a BOSet-based
 * repository. Init_ registers the step fields, and GetItemFromRs turns record flags into booleans.
 * Each query clears filters, then adds DelFlag = 0, so steps flagged as deleted never appear.
 * GetOne records no error, GetAll returns an empty list on both failure and no match, and
 * GetFirstStep returns null with an error only when the query fails.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

public class WfTask
{
    private int _taskId;
    private string _taskName;
    private string _rtId;
    private string _rtName;
    private int _tType;
    private bool _canReturn;
    private bool _saveRetData;
    private bool _batchDealWi;

    public int TaskId { get => _taskId; set => _taskId = value; }
    public string TaskName { get => _taskName; set => _taskName = value; }
    public string RtId { get => _rtId; set => _rtId = value; }
    public string RtName { get => _rtName; set => _rtName = value; }
    public int TType { get => _tType; set => _tType = value; }
    public bool CanReturn { get => _canReturn; set => _canReturn = value; }
    public bool SaveRetData { get => _saveRetData; set => _saveRetData = value; }
    public bool CanBatchDealWi { get => _batchDealWi; set => _batchDealWi = value; }
    /// <summary>Whether a mobile scenario is defined for the step (ES_MbScenarioLink).</summary>
    public bool IsDefSen { get; set; }
}

public class WfTaskRepository : BOSet
{
    protected override void Init_()
    {
        // Both table names are passed to MainTable. The lower-case field names rtId, rtName, tId
        // and tName registered below are the exact keys that the filters and GetItemFromRs use.
        MainTable.SetTableName("ES_WfTask", "ES_v_WxWfTask", "", "", "");

        MainTable.AddField("rtId", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("rtName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("tId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("tName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("TType", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("DelFlag", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("CanReturn", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("SaveRetData", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("CanBatchDealWi", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
        MainTable.AddField("IsDefSen", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "");
    }

    public WfTaskRepository() : base()
    {
        Init_();
    }

    public WfTaskRepository(CESTypeConnState pCESTypeConnState) : this()
    {
        Connect(pCESTypeConnState);
    }

    /// <summary>
    /// Copies the record at index into a WfTask, mapping tId and tName to TaskId and TaskName.
    /// </summary>
    private WfTask GetItemFromRs(int index = 0)
    {
        WfTask item = new WfTask();
        item.RtId = MainTable.GetFldValue<string>("rtId", index);
        item.RtName = MainTable.GetFldValue<string>("rtName", index);
        item.TaskId = MainTable.GetFldValue<int>("tId", index);
        item.TaskName = MainTable.GetFldValue<string>("tName", index);
        item.TType = MainTable.GetFldValue<int>("TType", index);
        // CanReturn is true for any nonzero value. The other three flags are true only when the
        // value is exactly 1.
        item.CanReturn = MainTable.GetFldValue<int>("CanReturn", index) != 0;
        item.SaveRetData = MainTable.GetFldValue<int>("SaveRetData", index) == 1;
        item.CanBatchDealWi = MainTable.GetFldValue<int>("CanBatchDealWi", index) == 1;
        item.IsDefSen = MainTable.GetFldValue<int>("IsDefSen", index) == 1;
        return item;
    }

    public WfTask GetOne(int tId)
    {
        WfTask item = null;

        ClearValuesAndFilter();
        MainTable.SetFilter("tId", tId);
        MainTable.SetFilter("DelFlag", 0);
        // A failed query and an empty result both return null, and no error is set in either case,
        // so callers cannot tell them apart here.
        if (MainTable.GetOne("", false) && MainTable.RecordNum > 0)
        {
            item = GetItemFromRs();
        }
        return item;
    }

    public List<WfTask> GetAll(string rtId)
    {
        // Returns every non-deleted step of the process rtId in the order the query returns them.
        // A failed query still yields an empty list, with MainTable's error copied in.
        ClearErr();
        List<WfTask> tasks = new List<WfTask>();

        ClearValuesAndFilter();

        MainTable.SetFilter("rtId", rtId);
        MainTable.SetFilter("DelFlag", 0);
        if (MainTable.GetList(false, "", "", false))
        {
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                tasks.Add(GetItemFromRs(i));
            }
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }
        return tasks;
    }

    /// <summary>
    /// 获取流程的第一步
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    public WfTask GetFirstStep(string rtId)
    {
        WfTask task = null;

        ClearValuesAndFilter();
        MainTable.SetFilter("rtId", rtId);
        // TType 1 selects the first step, and GetItemFromRs reads the record at index 0.
        MainTable.SetFilter("TType", 1);
        MainTable.SetFilter("DelFlag", 0);
        if (MainTable.GetOne("", false))
        {
            if (MainTable.RecordNum > 0)
                task = GetItemFromRs();
        }
        else
        {
            SetErr(MainTable.ErrInfo);
        }

        return task;
    }

	/// <summary>
	/// Both overrides throw NotSupportedException, so steps are loaded only through the query
	/// methods above.
	/// </summary>
	protected override void GetBO_()
	{
		throw new NotSupportedException();
	}

	protected override void SetBO_()
	{
		throw new NotSupportedException();
	}
}
