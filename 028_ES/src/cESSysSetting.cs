/*
 * Holds the settings of one system as a plain data object derived from BOItem: login screen text
 * and images, sign-in options such as SMS codes, one-time passwords, fingerprint and saved
 * passwords, self-registration and password reset, address and IP limits, and log permissions for
 * administrators. Every property passes its value straight to a backing field with no checks, and
 * several settings are public fields instead. The constructor puts starting values in place, and
 * the RefreshByDB_ override has an empty body, so this class loads nothing by itself.
 */
using System;

public class cESSysSetting : BOItem
{
    private int _id;
    /// <summary>
    /// Id can be read from anywhere but assigned only inside the same assembly, because its setter
    /// is internal; the constructor starts it at 0.
    /// </summary>
    public int Id
    {
        get { return _id; }
        internal set { _id = value; }
    }

    private int _hnk;
    /// <summary>
    /// Both accessors are internal, so code outside the assembly can neither read nor assign hnk;
    /// the constructor sets it to 0.
    /// </summary>
    internal int hnk
    {
        get { return _hnk; }
        set { _hnk = value; }
    }

    private bool _useSms;
    public bool UseSms
    {
        get { return _useSms; }
        set { _useSms = value; }
    }

    private bool _useIm;
    public bool UseIm
    {
        get { return _useIm; }
        set { _useIm = value; }
    }

    private string _spec;
    public string Spec
    {
        get { return _spec; }
        set { _spec = value; }
    }

    private string _sysPwd;
    public string SysPwd
    {
        get { return _sysPwd; }
        set { _sysPwd = value; }
    }

    private int _timeOut;
    /// <summary>
    /// TimeOut is stored exactly as given; nothing in this class checks its sign or range, and the
    /// constructor starts it at 0.
    /// </summary>
    public int TimeOut
    {
        get { return _timeOut; }
        set { _timeOut = value; }
    }

    /// <summary>
    /// A public field rather than a property, so reads and writes go straight to storage with no
    /// accessor in between; the constructor sets it to an empty string.
    /// </summary>
    public string TimeOutExceptionUsers;

    private string _loginImage;
    public string LoginImage
    {
        get { return _loginImage; }
        set { _loginImage = value; }
    }

    private string _loginNewsUrl;
    public string LoginNewsUrl
    {
        get { return _loginNewsUrl; }
        set { _loginNewsUrl = value; }
    }

    private string _loginTitle;
    public string LoginTitle
    {
        get { return _loginTitle; }
        set { _loginTitle = value; }
    }

    private bool _hasLoginTitle;
    public bool HasLoginTitle
    {
        get { return _hasLoginTitle; }
        set { _hasLoginTitle = value; }
    }

    private string _customIcon;
    public string CustomIcon
    {
        get { return _customIcon; }
        set { _customIcon = value; }
    }

    private bool _useOtpAuth;
    /// <summary>
    /// 是否启用动态密码认证
    /// </summary>
    public bool UseOtpAuth
    {
        get { return _useOtpAuth; }
        set { _useOtpAuth = value; }
    }

    private string _otpConfName;
    /// <summary>
    /// 动态验证令牌名称
    /// </summary>
    public string OtpConfName
    {
        get { return _otpConfName; }
        set { _otpConfName = value; }
    }

    private string _otpConf;
    /// <summary>
    /// 动态验证配置数据
    /// </summary>
    public string OtpConf
    {
        get { return _otpConf; }
        set { _otpConf = value; }
    }

    private bool _savePwdAllowed;
    public bool SavePwdAllowed
    {
        get { return _savePwdAllowed; }
        set { _savePwdAllowed = value; }
    }


    private bool _useNfs;
    public bool UseNfs
    {
        get { return _useNfs; }
        set { _useNfs = value; }
    }

    private string _loginHeaderImage;
    public string LoginHeaderImage
    {
        get { return _loginHeaderImage; }
        set { _loginHeaderImage = value; }
    }

    private string _loginWindowCaption;
    public string LoginWindowCaption
    {
        get { return _loginWindowCaption; }
        set { _loginWindowCaption = value; }
    }


    private bool _regUserEnabled;
    /// <summary>
    /// 注册用户允许启用
    /// </summary>
    public bool RegUserEnabled
    {
        get { return _regUserEnabled; }
        set { _regUserEnabled = value; }
    }

    private bool _regEmailRequired;
    public bool RegEmailRequired
    {
        get { return _regEmailRequired; }
        set { _regEmailRequired = value; }
    }

    private bool _regEmailNotify;
    public bool RegEmailNotify
    {
        get { return _regEmailNotify; }
        set { _regEmailNotify = value; }
    }

    private bool _resetPwd;
    /// <summary>
    /// 允许重置密码
    /// </summary>
    public bool ResetPwd
    {
        get { return _resetPwd; }
        set { _resetPwd = value; }
    }

    private bool _useSmtp;
    public bool UseSmtp
    {
        get { return _useSmtp; }
        set { _useSmtp = value; }
    }


    private bool _showAutoLogin;
    /// <summary>
    /// 允许自动登录
    /// </summary>
    public bool ShowAutoLogin
    {
        get { return _showAutoLogin; }
        set { _showAutoLogin = value; }
    }

    private bool _consolidatedAccount;
    public bool ConsolidatedAccount
    {
        get { return _consolidatedAccount; }
        set { _consolidatedAccount = value; }
    }
    private string _domainName;
    public string DomainName
    {
        get { return _domainName; }
        set { _domainName = value; }
    }

    private string _allowUrlRequest;
    /// <summary>
    /// 此地址以外地址不允许登录
    /// </summary>
    public string AllowUrlRequest
    {
        get
        {
            return _allowUrlRequest;
        }
        set
        {
            _allowUrlRequest = value;
        }
    }

    /// <summary>
    /// 短信登录验证码方式{0:算数验证,1:阿拉伯字母, 2: 汉字,3: 数字, 4: 大写字母, 5: 小写字母, 6: 全部字母（大小写）, 7: 字母、数字混合}
    /// </summary>
    private int _smsVerifyType;
    /// <summary>
    /// Any int is accepted here; the setter does not check that the value lies in the 0 to 7 range
    /// documented on the backing field.
    /// </summary>
    public int SmsVerifyType
    {
        get { return _smsVerifyType; }
        set { _smsVerifyType = value; }
    }

    /// <summary>
    /// 短信验证码的长度
    /// </summary>
    private int _smsVerifyLength;
    /// <summary>
    /// Stored unchecked, so a zero or negative length is kept as given; the constructor does not
    /// assign it, which leaves it at 0.
    /// </summary>
    public int SmsVerifyLength
    {
        get { return _smsVerifyLength; }
        set { _smsVerifyLength = value; }
    }

    /// <summary>
    /// 短信验证码忽略大小写
    /// </summary>
    private bool _smsVerifyIgnoreCase;
    public bool SmsVerifyIgnoreCase
    {
        get { return _smsVerifyIgnoreCase; }
        set { _smsVerifyIgnoreCase = value; }
    }

    /// <summary>
    /// 该系统启用指纹登录
    /// </summary>
    private bool _loginFp;
    public bool LoginFp
    {
        get { return _loginFp; }
        set { _loginFp = value; }
    }

    private string _fwSyscode;
    /// <summary>
    /// 该系统对应的平台的系统编码
    /// </summary>
    public string FWSyscode
    {
        get { return _fwSyscode; }
        set { _fwSyscode = value; }
    }

    private string _fwUrl;
    /// <summary>
    /// 该系统对应的平台的URL
    /// </summary>
    public string FWUrl
    {
        get { return _fwUrl; }
        set { _fwUrl = value; }
    }

    //IP白名单
    private string _ipList;
    public string IpList
    {
        get { return _ipList; }
        set { _ipList = value; }
    }

    //启用仅维护人员登录
    private bool _maintainUser;
    public bool MaintainUser
    {
        get { return _maintainUser; }
        set { _maintainUser = value; }
    }

    private string _ads;
    public string Ads
    {
        get { return _ads; }
        set { _ads = value; }
    }


    /// <summary>
    /// DBManageTool and Version get empty-string initializers here; the constructor assigns
    /// DBManageTool again, and Version keeps only this initial value.
    /// </summary>
    public string DBManageTool = "";
    public string Version = "";
    /// <summary>
    /// 任务报错信息提醒
    /// 1）启用任务执行错误提醒
    ///  1）或0)启用任务执行次数错误提醒
    /// （次数1,2,3...)错误次数触发
    /// </summary>
    private string _taskErrRemind;
    /// <summary>
    /// Holds the whole error-reminder rule as one string exactly as given; this class does not
    /// parse the flags or the error count described above it.
    /// </summary>
    public string TaskErrRemind
    {
        get { return _taskErrRemind; }
        set { _taskErrRemind = value; }
    }

    /// <summary>
    /// Public fields, not properties, so there is no accessor to hook; both start false, which the
    /// constructor also sets explicitly.
    /// </summary>
    public bool AdminCantViewLog;
    public bool AdminCantDelLog;

    private bool _smsLogin;
    public bool SmsLogin
    {
        get{ return _smsLogin;}
        set{ _smsLogin=value;}
    }  
    public bool HideESHelper;
    #region 构造函数
	/// <summary>
	/// Assigns through the property setters wherever a property exists. Members it does not list
	/// keep the language defaults: DomainName, AllowUrlRequest, FWSyscode, FWUrl and Ads start as
	/// null rather than empty. RegEmailRequired, RegEmailNotify, ShowAutoLogin,
	/// SmsVerifyIgnoreCase, LoginFp, MaintainUser and SmsLogin start false, and SmsVerifyType and
	/// SmsVerifyLength start at 0.
	/// </summary>
	public cESSysSetting()
	{
		Id=0;
		hnk=0;
		UseSms=false;
		UseIm=false;
		Spec="";
		SysPwd="";
		TimeOut=0;
		TimeOutExceptionUsers="";
		LoginImage="";
		LoginNewsUrl="";
		LoginTitle="";
		HasLoginTitle=false;
		CustomIcon="";
		UseOtpAuth=false;
		OtpConfName="";
		OtpConf="";
		SavePwdAllowed=false;
		UseNfs=false;
		LoginHeaderImage="";
		LoginWindowCaption="";
		RegUserEnabled=false;
		// ResetPwd is the only setting that starts true, so password reset is on for a newly built
		// object unless a caller clears it.
		ResetPwd=true;		
		UseSmtp=false;
        ConsolidatedAccount = false;
        IpList = "";
        TaskErrRemind = "";
        AdminCantViewLog = false;
        AdminCantDelLog = false;
        DBManageTool = "";
        HideESHelper = false;
	}
    #endregion
    /// <summary>
    /// Empty override of the BOItem member, so calling it on this class reads nothing and leaves
    /// every value as it was.
    /// </summary>
    internal override void RefreshByDB_()
    {
    }
}
