/*
 * Holds one folder record as plain properties: its identifiers, paths, state, the host server's
 * name and address, a Windows account, and an access-control object. The constructor starts every
 * value at zero, false or an empty string. WinUserPwdDecrypted turns the stored password into
 * plain text through cNFSServer each time it is read.
 */
using System.Data.SqlClient;
using System.Web;
 
/// <summary>
/// cNFSFolder 的摘要说明
/// </summary>
public class cNFSFolder : BOItem
{
    private int _FolderId;
    private int _SvrFolderId;
    private bool _IsHostDir;
    private int _ServerId;
    private int _SvrServerId;
    private string _FolderName;
    private string _Path;
    private string _SvrPath;

    private int _State;
    private int _AppId;
    private int _UseFor;
    private bool _DftAttSpace;


    private string _ServerName;
    private string _Desc;
    private string _Ip;
    private int _Port;

    private int _HostDirId;
    private string _WinUser;
    private string _WinUserPwd;

    /// <summary>
    /// Created when the field is initialised, so each folder gets its own ACL object; the
    /// constructor does not replace it.
    /// </summary>
    public cNFSFolderAcl Acl = new cNFSFolderAcl();
    public cNFSFolder()
    {
        // Strings start as "" rather than null, so they read as empty until a caller assigns
        // otherwise. SvrServerId is not set here but still starts at the int default of 0.
        this.FolderId = 0;
        this.SvrFolderId = 0;
        this.ServerId = 0;
        this.IsHostDir = false;
        this.HostDirId = 0;
        this.FolderName = "";
        this.Path = "";
        this.SvrPath = "";
        this.WinUser = "";
        this.WinUserPwd = "";

        this.State = 0;
        this.AppId = 0;
        this.UseFor = 0;
        this.DftAttSpace = false;
        this.ServerName = "";
        this.Desc = "";
        this.Ip = "";
        this.Port = 0;
    }
    public int FolderId { get { return _FolderId; } set { _FolderId = value; } }
    /// <summary>
    /// The Svr-prefixed members are internal, so only code in the same assembly can read or set
    /// them, alongside their public counterparts.
    /// </summary>
    internal int SvrFolderId { get { return _SvrFolderId; } set { _SvrFolderId = value; } }
    public bool IsHostDir { get { return _IsHostDir; } set { _IsHostDir = value; } }
    public int ServerId { get { return _ServerId; } set { _ServerId = value; } }   
    internal int SvrServerId { get { return _SvrServerId; } set { _SvrServerId = value; } }
    public string FolderName { get { return _FolderName; } set { _FolderName = value; } }
    public string Path { get { return _Path; } set { _Path = value; } }
    internal string SvrPath { get { return _SvrPath; } set { _SvrPath = value; } }
    public int State { get { return _State; } set { _State = value; } }
    public int AppId { get { return _AppId; } set { _AppId = value; } }
    public int UseFor { get { return _UseFor; } set { _UseFor = value; } }
    public bool DftAttSpace { get { return _DftAttSpace; } set { _DftAttSpace = value; } }


    public string ServerName { get { return _ServerName; } set { _ServerName = value; } }
    public string Desc { get { return _Desc; } set { _Desc = value; } }
    public string Ip { get { return _Ip; } set { _Ip = value; } }
    public int Port { get { return _Port; } set { _Port = value; } }

    public int HostDirId { get { return _HostDirId; } set { _HostDirId = value; } }
    public string WinUser { get { return _WinUser; } set { _WinUser = value; } }
    public string WinUserPwd { get { return _WinUserPwd; } set { _WinUserPwd = value; } }

    public string WinUserPwdDecrypted//该目录服务器的windows用户的密码(解密后)
    {
        get {
            // A new cNFSServer is built on every read and nothing is cached, so the result always
            // follows the current WinUserPwd value.
            cNFSServer tSvr = new cNFSServer();
            return tSvr.DecrpytWinUserPwd(WinUserPwd);
        }
    }
}
