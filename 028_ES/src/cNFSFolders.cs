using System.Web;

/// <summary>
/// cNFSFolders 的摘要说明
/// </summary>
public class cNFSFolders : BOList<cNFSFolder>
{
    /// <summary>
    /// Adds nothing to BOList; all list behaviour comes from the base type.
    /// </summary>
    public cNFSFolders()
    {
    }
}
