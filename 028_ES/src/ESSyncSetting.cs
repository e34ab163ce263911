/*
 * Holds one server's data-synchronization settings: its role, ports, schedule, distribution
 * servers and per-subscriber scopes. CheckDirection combines the role with the scope stored for a
 * sub server and a record type. From these it decides whether data may flow in this server's
 * direction, and when it may, it hands back that scope's filter.
 */
using System.Collections.Generic;
using CLDBCommon;

public class ESSyncSetting : BOItem
{

    public ESSchedule Schedule = new ESSchedule();

    public ESDistServer DistServer = new ESDistServer();

    public ESSyncSubServers SubServers = new ESSyncSubServers();

    public ESDistServers DistServers;

    private int syncId;

    private bool useSync;

    private string db;

    private CESEnum_SyncRole syncRole;

    private int listenPort;

    private int distServerId;

    private string mainServerIp;

    private int mainServerPort;

    private string subServerName;

    private string subServerNo;

    /// <summary>
    /// Maps a sub-server id to its subscribe scopes; a key with a null value allows every record
    /// type, while a missing key allows none.
    /// </summary>
    public System.Collections.Generic.Dictionary<int, ESSubscribeScopes> Scopes = new System.Collections.Generic.Dictionary<int, ESSubscribeScopes>();

    public ESSyncSetting()
    {
        this.SyncId = 0;
        this.UseSync = false;
        this.DB = "";
        this.SyncRole = CESEnum_SyncRole.Publisher;
        this.ListenPort = 0;
        this.DistServerId = 0;
        this.MainServerIp = "";
        this.MainServerPort = 0;
        this.SubServerName = "";
        this.SubServerNo = "";

    }

    public int SyncId
    {
        get { return this.syncId; }
        set { this.syncId = value; }
    }

    public bool UseSync
    {
        get { return this.useSync; }
        set { this.useSync = value; }
    }

    public string DB
    {
        get { return this.db; }
        set { this.db = value; }
    }

    public CESEnum_SyncRole SyncRole
    {
        get { return this.syncRole; }
        set { this.syncRole = value; }
    }

    public int ListenPort
    {
        get { return this.listenPort; }
        set { this.listenPort = value; }
    }

    public int DistServerId
    {
        get { return this.distServerId; }
        set { this.distServerId = value; }
    }

    public string MainServerIp
    {
        get { return this.mainServerIp; }
        set { this.mainServerIp = value; }
    }

    public int MainServerPort
    {
        get { return this.mainServerPort; }
        set { this.mainServerPort = value; }
    }

    public string SubServerName
    {
        get { return this.subServerName; }
        set { this.subServerName = value; }
    }

    public string SubServerNo
    {
        get { return this.subServerNo; }
        set { this.subServerNo = value; }
    }

    /// <summary>
    /// Only marks the setting as stored; no fields are reread.
    /// </summary>
    internal override void RefreshByDB_()
    {
        this.ExistsInDB = true;
    }

    /// <summary>
    /// Returns true when record type rtId may sync with the given sub server. A publisher with no
    /// sub servers, an unknown sub-server id, or an rtId missing from its scopes gives false.
    /// filterSpec changes only when a scope entry matches; a null scope returns true and leaves it
    /// as passed.
    /// </summary>
    public bool CheckDirection(string rtId, int subServerId, ref string filterSpec)
    {
        if (this.SyncRole == CESEnum_SyncRole.Publisher)
        {
            if (this.SubServers.Count == 0)
            {
                return false;
            }
            if (!this.Scopes.ContainsKey(subServerId))
            {
                return false;
            }
            if (this.Scopes[subServerId] == null)
            {
                return true;
            }
        }
        else if (!this.Scopes.ContainsKey(subServerId))
        {
            return false;
        }
        else if (this.Scopes[subServerId] == null)
        {
            return true;
        }
        ESSubscribeScopes scopes = this.Scopes[subServerId];
        if (!scopes.ContainsKey(rtId))
        {
            return false;
        }
        // Both always passes; Main2Sub passes only for a publisher and Sub2Main only for a
        // subscriber. Example: a subscriber checking a Main2Sub entry gets false.
        if ((scopes.Item(rtId).Direction == CESEnum_SyncDirection.Both) || ((this.SyncRole == CESEnum_SyncRole.Publisher) && (scopes.Item(rtId).Direction == CESEnum_SyncDirection.Main2Sub)) || ((this.SyncRole == CESEnum_SyncRole.Subscriber) && (scopes.Item(rtId).Direction == CESEnum_SyncDirection.Sub2Main)))
        {
            filterSpec = scopes.Item(rtId).FilterSpec;
            return true;
        }
        return false;
    }
}

public class ESSyncSettings : BOList<ESSyncSetting>
{
}
