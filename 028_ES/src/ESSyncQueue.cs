/*
 * Holds one entry of a sync queue along with its list type. Every property simply reads and writes
 * its own backing field with no checks or conversion, so any range or consistency rule must be
 * kept by the code that fills and stores the entry.
 */
using CLDBCommon;
using System;

public class ESSyncQueue : BOItem
{
    int queueId;
    int subServerId;
    CESEnum_SyncQueueType type;
    CESEnum_SyncQueueOp op;
    string db;
    string rtId;
    string rcId;
    string wiId;
    int wftId;
    string backData;
    string nextWfts;
    bool undoNext;
    string createBySubServerNo;

    public ESSyncQueue()
    {
    }

    public int QueueId
    {
        get { return queueId; }
        set { queueId = value; }
    }

    public int SubServerId
    {
        get { return subServerId; }
        set { subServerId = value; }
    }

    public CESEnum_SyncQueueType Type
    {
        get { return type; }
        set { type = value; }
    }

    public CESEnum_SyncQueueOp Op
    {
        get { return op; }
        set { op = value; }
    }

    public string DB
    {
        get { return db; }
        set { db = value; }
    }

    public string RtId
    {
        get { return rtId; }
        set { rtId = value; }
    }

    public string RcId
    {
        get { return rcId; }
        set { rcId = value; }
    }

    public string WiId
    {
        get { return wiId; }
        set { wiId = value; }
    }

    public int WftId
    {
        get { return wftId; }
        set { wftId = value; }
    }

    public string BackData
    {
        get { return backData; }
        set { backData = value; }
    }

    public string NextWfts
    {
        get { return nextWfts; }
        set { nextWfts = value; }
    }

    public bool UndoNext
    {
        get { return undoNext; }
        set { undoNext = value; }
    }

    /// <summary>
    /// 创建该条目时的本机编码
    /// cesGlobalSettings.SynData.SubServerNo
    /// </summary>
    public string CreateBySubServerNo
    {
        get { return createBySubServerNo; }
        set { createBySubServerNo = value; }
    }

    /// <summary>
    /// Only marks the item as present in the database. No field is reloaded or changed.
    /// </summary>
    internal override void RefreshByDB_()
    {
        this.ExistsInDB = true;
    }
}

/// <summary>
/// A typed list of queue entries that adds nothing beyond BOList.
/// </summary>
public class ESSyncQueues : BOList<ESSyncQueue>
{
    public ESSyncQueues()
    {
    }
}
