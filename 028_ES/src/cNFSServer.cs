/*
 * Holds one NFS server row as a plain object carrying the values the repository reads and writes.
 * It also keeps original copies of ServerId and ServerName, which are internal, so only code in
 * the same assembly, such as the repository's mapping, sets them. A nonzero OriginalServerId marks
 * a server as stored when it is saved. The two password helpers encrypt with SM4 and decrypt
 * through DBHelper, using one fixed private key.
 */
using CLDBCommon;

public class cNFSServer : BOItem
{
    /// <summary>
    /// Zero ids and empty strings make a new object count as unsaved.
    /// </summary>
    public cNFSServer()
    { 
        ServerId = 0;
        OriginalServerId = 0;
        ServerName = "";
        OriginalServerName = "";
        Ip = "";
        Port = 0;
        ServerDesc = "";
        WinUser = "";
        WinUserPwd = "";
    }

    public int ServerId
    {
        get { return _serverId; }
        set { _serverId = value; }
    }
    internal int OriginalServerId
    {
        get { return _originalServerId; }
        set { _originalServerId = value; }
    }

    public string ServerName
    {
        get { return _serverName; }
        set { _serverName = value; }
    }
    internal string OriginalServerName
    {
        get { return _originalServerName; }
        set { _originalServerName = value; }
    }

    public string Ip
    {
        get { return _ip; }
        set { _ip = value; }
    }

    public int Port
    {
        get { return _port; }
        set { _port = value; }
    }

    public string ServerDesc
    {
        get { return _serverDesc; }
        set { _serverDesc = value; }
    }

    public string WinUser
    {
        get { return _winUser; }
        set { _winUser = value; }
    }

    public string WinUserPwd
    {
        get { return _winUserPwd; }
        set { _winUserPwd = value; }
    }

    internal override void RefreshByDB_()
    {

    }

    /// <summary>
    /// Neither helper reads or changes WinUserPwd; callers pass the text in and store the result
    /// themselves.
    /// </summary>
    public string EncrpytWinUserPwd(string pwd)
    {
        return DBHelper.EncryptSM4(pwd, WinUserPwdKey);
    }

    public string DecrpytWinUserPwd(string pwd)
    {
        return DBHelper.DecryptWithCipher(pwd, WinUserPwdKey);
    }

    private const string WinUserPwdKey = "YOUR_SM4_KEY";

    private int _serverId;
    private int _originalServerId;
    private string _serverName;
    private string _originalServerName;
    private string _ip;
    private int _port;
    private string _serverDesc;
    private string _winUser;
    private string _winUserPwd;
}
