using System.Collections.Generic;
using CLDBCommon;
using System.Net.Sockets;

public class ESSmCmd_Fill : BOItem
{
    internal int IdOld;
    private int cmdId;
    /// <summary>
    /// The setter is internal, so code outside this assembly can read CmdId but not assign it.
    /// </summary>
    public int CmdId
    {
        get { return cmdId; }
        internal set { cmdId = value; }
    }
    public int AppId;
    public int CmdType;

    /// <summary>
    /// On load, copies CmdId and CmdName into IdOld and CmdName_0, so those keep the stored values
    /// after the public fields are edited.
    /// </summary>
    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
        IdOld = CmdId;
        CmdName_0 = CmdName;
    }

    public string CmdName = "";
    public string CmdName_0 = "";
    internal string sCmdId = "";
    public string CmdDesc = "";
    public string RtId = "";
    public string Db = "";
    public string Spec = "";
    public string SepaSigT = "";
    public string SepaSigR = "";
    public string SepaSigF = "";
    internal string SepaMacro = "";

    internal Dictionary<string, string> dicRtName = new Dictionary<string, string>();
    internal Dictionary<string, string> dicRtfName = new Dictionary<string, string>();
    internal Dictionary<string, string> dicRtfBaseType = new Dictionary<string, string>();

}
