namespace EsWeb.Models
{
    /// <summary>The kind of an SM command (ES_SmCmd.CmdType): a statistics query (as ESSmCmdQryRepo writes it) or a
    /// template's fill command (ES_SmFill).</summary>
    public enum CESEnum_SmCmdType
    {
        SctQry = 0,
        SctCmp = 1
    }
}
