using CLDBCommon;

/// <summary>
/// cNFSServers 的摘要说明
/// </summary>
public class cNFSServers : BOList<cNFSServer>
{
    /// <summary>
    /// Typed list of cNFSServer, filled by NFSServerRepo.GetAll and GetAllAppsServers.
    /// </summary>
    public cNFSServers()
	{
	}
}
