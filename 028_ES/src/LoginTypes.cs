/// <summary>
/// Plain property holders for login-screen data with no validation or derived values. LoginType
/// groups a server and port with an application name and a Types string. LoginUiOpt records, for a
/// server, which login-form options are enabled: registration, password reset, saving the password
/// and auto login.
/// </summary>
public class LoginType
{
    private string _server;
    private int _port;
    private string _appName;
    private string _types;
    public string Server
    {
        get { return _server; }
        set { _server = value; }
    }

    public int Port
    {
        get { return _port; }
        set { _port = value; }
    }

    public string AppName
    {
        get { return _appName; }
        set { _appName = value; }
    }

    public string Types
    {
        get { return _types; }
        set { _types = value; }
    }
}
/// <summary>
/// Nothing is set at construction, so Server starts null and every flag starts false until a caller
/// assigns it.
/// </summary>
public class LoginUiOpt
{
    private string _server;
    private bool _regUserEnabled;
    private bool _resetPwdEnabled;
    private bool _showSavePwd;
    private bool _showAutoLogin;

    public string Server
    {
        get { return _server; }
        set { _server = value; }
    }

    public bool RegUserEnabled
    {
        get { return _regUserEnabled; }
        set { _regUserEnabled = value; }
    }

    public bool ResetPwdEnabled
    {
        get { return _resetPwdEnabled; }
        set { _resetPwdEnabled = value; }
    }

    public bool ShowSavePwd
    {
        get { return _showSavePwd; }
        set { _showSavePwd = value; }
    }

    public bool ShowAutoLogin
    {
        get
        {
            return _showAutoLogin;
        }

        set
        {
            _showAutoLogin = value;
        }
    }
}
