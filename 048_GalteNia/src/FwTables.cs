/// <summary>
/// The to-do forwarding tables of the IM agent's database: FW holds the work items waiting to be
/// pushed, FWBAK those pushed.
/// </summary>
public static class FwTables
{
    public const string W_TABLE = "FW";
    /// <summary>The rows pushed are deleted from the table they were read from.</summary>
    public const string NW_TABLE = W_TABLE;
    public const string C_NOTIFY_ID = "FNOTIFYID";
    public const string C_DB = "FDB";
    public const string C_TODO_WIS = "FTODOWIS";
    public const string C_DONE_WIS = "FDONEWIS";
    public const string C_DELETE_WIS = "FDELETEWIS";
}
