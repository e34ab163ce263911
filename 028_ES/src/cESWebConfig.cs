/// <summary>
/// Holds the web front-end settings as a plain data object derived from BOItem: default culture,
/// app and user, host and port, portal source and secret key, WebSocket type and port, the login
/// verification code, proxy server credentials, mobile web address and map keys. Properties pass
/// values straight to their backing fields without checks, and many settings are public fields. The
/// constructor starts every member at an empty string, false or zero except WCWebSocketPort, and
/// RefreshByDB_ has an empty body.
/// </summary>
public class cESWebConfig : BOItem  
{
    private string _wcDefaultCulture;
    /// <summary>
    /// 缺省信息
    /// </summary>
    public string WCDefaultCulture
    {
        get { return _wcDefaultCulture; }
        set { _wcDefaultCulture = value; }
    }

    /// <summary>
    /// Public field with no accessor; like the other plain boolean fields here, it starts false in
    /// the constructor.
    /// </summary>
    public bool WCLinkURLEncode;


    private string _wcHost;
    /// <summary>
    /// 主机
    /// </summary>
    public string WCHost
    {
        get { return _wcHost; }
        set { _wcHost = value; }
    }

    /// <summary>
    /// Stored as any int with no range check; the constructor starts it at 0.
    /// </summary>
    public int WCPort;

    private string _wcDefalutApp;
    /// <summary>
    /// 缺省系统ID
    /// </summary>
    public string WCDefalutApp
    {
        get { return _wcDefalutApp; }
        set { _wcDefalutApp = value; }
    }

    private string _wcDefaultUser;
    /// <summary>
    /// 缺省用户ID
    /// </summary>
    public string WCDefaultUser
    {
        get { return _wcDefaultUser; }
        set { _wcDefaultUser = value; }
    }

    public bool WCUseGlobalLoginUI;

    private string _wcRequestMainURL;
    /// <summary>
    /// 跳转的URL
    /// </summary>
    public string WCRequestMainURL
    {
        get { return _wcRequestMainURL; }
        set { _wcRequestMainURL = value; }
    }

    public bool WCExternalVerify;
    private string _wcPortalSource;
    /// <summary>
    /// 请求源
    /// </summary>
    public string WCPortalSource
    {
        get { return _wcPortalSource; }
        set { _wcPortalSource = value; }
    }

    private string _wcPortalSecretKey;
    /// <summary>
    /// 门户密钥
    /// </summary>
    public string WCPortalSecretKey
    {
        get { return _wcPortalSecretKey; }
        set { _wcPortalSecretKey = value; }
    }

    /// <summary>
    /// WCWebSocketType and WCWebSocketPort are plain fields; the type starts at 0 and the port at
    /// 5224, the only non-zero numeric default in this class.
    /// </summary>
    public int WCWebSocketType;
    public int WCWebSocketPort;

    public bool WCLoginStatusVerify;
    
    /// <summary>
    /// 启用登录验证码
    /// </summary>
    public bool WCVerifyCodeAtLogin;

    /// <summary>
    /// 验证码长度
    /// </summary>
    public int WCVerifyCodeCharCount;

    /// <summary>
    /// 验证码类型(0,数字+小写,1.数字，2，小写，3，大写+小写，4，大写+小写+数字)
    /// </summary>
    public int WCVerifyCodeType;

    /// <summary>
    /// 验证码区分大小写
    /// </summary>
    public bool WCVerifyCodeUpLow;

    public bool WCShowNews;

    private string _wcProxyServer;
    /// <summary>
    /// 代理服务器
    /// </summary>
    public string WCProxyServer
    {
        get { return _wcProxyServer; }
        set { _wcProxyServer = value; }
    }

    /// <summary>
    /// Proxy port, stored unchecked and starting at 0 like WCPort.
    /// </summary>
    public int WCProxyPort;

    private string _wcProxyUser;
    /// <summary>
    /// 代理服务器用户
    /// </summary>
    public string WCProxyUser
    {
        get { return _wcProxyUser; }
        set { _wcProxyUser = value; }
    }

    private string _wcProxyPwd;
    /// <summary>
    /// 代理服务器口令
    /// </summary>
    public string WCProxyPwd
    {
        get { return _wcProxyPwd; }
        set { _wcProxyPwd = value; }
    }

    private string _wcProxyDomain;
    /// <summary>
    /// 代理服务器域
    /// </summary>
    public string WCProxyDomain
    {
        get { return _wcProxyDomain; }
        set { _wcProxyDomain = value; }
    }

    private string _wcMbWebUrl;
    public string WCMbWebUrl
    {
        get { return _wcMbWebUrl; }
        set { _wcMbWebUrl = value; }
    }

    private string _wcMbIP;
    public string WCMbIP
    {
        get { return _wcMbIP; }
        set { _wcMbIP = value; }
    }

    //地图APIKEY
    private string _wcTxMapAppName;
    public string WCTxMapAppName
    {
        get { return _wcTxMapAppName; }
        set { _wcTxMapAppName = value; }
    }

    private string _wcTxMapKey;
    public string WCTxMapKey
    {
        get { return _wcTxMapKey; }
        set { _wcTxMapKey = value; }
    }
    #region construct
	/// <summary>
	/// Assigns every member of the class, so unlike a field left to the language default, no string
	/// setting here starts as null.
	/// </summary>
	public cESWebConfig()
	{

		WCDefaultCulture="";
		WCLinkURLEncode=false;
		WCHost="";
		WCPort=0;
		WCDefalutApp="";
		WCDefaultUser="";
		WCUseGlobalLoginUI=false;
		WCRequestMainURL="";
		WCExternalVerify=false;
		WCPortalSource="";
		WCPortalSecretKey="";
        WCWebSocketType = 0;
        WCWebSocketPort = 5224;
        
        WCLoginStatusVerify = false;
        
        WCVerifyCodeAtLogin = false;
        // A character count of 0 is the starting value; nothing here requires a positive length
        // before WCVerifyCodeAtLogin is turned on.
        WCVerifyCodeCharCount = 0;
        WCVerifyCodeType  =0;
        WCVerifyCodeUpLow = false;
        WCShowNews= false;

		WCProxyServer="";
		WCProxyPort=0;
		WCProxyUser="";
		WCProxyPwd="";
		WCProxyDomain="";

		WCMbWebUrl="";
		WCMbIP="";

		WCTxMapAppName="";
		WCTxMapKey="";		
	}
    #endregion

    /// <summary>
    /// Empty override of the BOItem member, so this class loads nothing by itself and keeps its
    /// values as assigned.
    /// </summary>
    internal override void RefreshByDB_()
    {
    }
}
