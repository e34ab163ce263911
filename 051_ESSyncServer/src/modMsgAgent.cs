/// <summary>The sync server's message frame: one SyncMsg, as its XML is written (SyncMsg.ToXml).</summary>
public static class modMsgAgent
{
    public const string FLG_BGN = "<Message";
    /// <summary>Ten characters, as cSocket.UnPack takes them.</summary>
    public const string FLG_END = "</Message>";
}
