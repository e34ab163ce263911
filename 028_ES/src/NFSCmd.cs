using ClESNfs;

/// <summary>
/// The file-server client (ClESNfs.NFS_Cmd) that the core shares in one process. GetNFSCmd logs it
/// in for a connection; a failure is left in g_oNFSCmd.ErrNumber and ErrDesc.
/// </summary>
public static class NFSCmd
{
    public static NFS_Cmd g_oNFSCmd;

    public static void GetNFSCmd(CESTypeConnState st)
    {
        if (g_oNFSCmd == null)
            g_oNFSCmd = new NFS_Cmd();
        g_oNFSCmd.LogIn(st.server, st.port, st.getProxyInfo(), st.loginInfo.sesId, st.loginInfo.userName, "");
    }
}
