/*
 * Holds customization options: log-access restrictions for administrators, helper visibility,
 * custom icon and image switches, news URL, window and login titles, switches for registration,
 * password reset, saving the password and auto login, advertising text, and a list of LoginType
 * entries. The constructor sets every value explicitly, and the properties are plain getters and
 * setters with no checks. It derives from BOItem, but its RefreshByDB_ override is empty, so calls
 * through that override leave the current values as they are.
 */
using System;
using System.Collections.Generic;

// 自定义参数
public class cTpCustomSetting : BOItem
{
	/// <summary>
	/// These are public fields rather than properties, and the constructor assigns them again with
	/// the same false values they already hold.
	/// </summary>
	public bool AdminCantViewLog = false;
	public bool AdminCantDelLog = false;
	public bool HideESHelper = false;

    /// <summary>
    /// These are the backing fields for the properties below, and the constructor sets each one
    /// through its property.
    /// </summary>
    private bool _showSavePwd;
    private bool _customIcon;
    private bool _customHeaderImg;
    private bool _customNewsImg;
    private string _newsUrl;
    private string _windowCaption;
    private bool _hasLoginTitle;
    private string _title;
    private bool _regUseEnabled;
    private string _version;
    private bool _resetPwd;
    private bool _showAutoLogin;
    private bool _consolidatedAccount;
    private string _ads;
    private bool _regEmailRequired;
    private List<LoginType> _loginTypes;

    /// <summary>
    /// Strings start empty rather than null and LoginTypes starts as an empty list, so a fresh
    /// instance can have string and list members called on it. ResetPwd is the only flag that
    /// starts true.
    /// </summary>
    public cTpCustomSetting()
	{
		this.ShowSavePwd = false;
		this.CustomIcon = false;
		this.CustomHeaderImg = false;
		this.CustomNewsImg = false;
		this.NewsUrl = "";
		this.WindowCaption = "";
		this.HasLoginTitle = false;
		this.Title = "";
		this.RegUseEnabled = false;
		this.Version = "";
		this.ResetPwd = true;
		this.ShowAutoLogin = false;
        this.ConsolidatedAccount = false;
        this.Ads = "";
        this.RegEmailRequired = false;
        this.LoginTypes = new List<LoginType>();
		this.AdminCantViewLog = false;
		this.AdminCantDelLog = false;
		this.HideESHelper = false;
	}

    /// <summary>
    /// The body is empty, so calling it changes nothing and the values stay whatever the
    /// constructor or callers assigned.
    /// </summary>
    internal override void RefreshByDB_()
	{
	}
    public bool ShowSavePwd
    {
        get
        {
            return _showSavePwd;
        }

        set
        {
            _showSavePwd = value;
        }
    }
    public bool CustomIcon
    {
        get
        {
            return _customIcon;
        }

        set
        {
            _customIcon = value;
        }
    }
    public bool CustomHeaderImg
    {
        get
        {
            return _customHeaderImg;
        }

        set
        {
            _customHeaderImg = value;
        }
    }
    public bool CustomNewsImg
    {
        get
        {
            return _customNewsImg;
        }

        set
        {
            _customNewsImg = value;
        }
    }
    public string NewsUrl
    {
        get
        {
            return _newsUrl;
        }

        set
        {
            _newsUrl = value;
        }
    }

    public string WindowCaption
    {
        get
        {
            return _windowCaption;
        }

        set
        {
            _windowCaption = value;
        }
    }

    public bool HasLoginTitle
    {
        get
        {
            return _hasLoginTitle;
        }

        set
        {
            _hasLoginTitle = value;
        }
    }

    public string Title
    {
        get
        {
            return _title;
        }

        set
        {
            _title = value;
        }
    }

    public bool RegUseEnabled
    {
        get
        {
            return _regUseEnabled;
        }

        set
        {
            _regUseEnabled = value;
        }
    }

    public string Version
    {
        get
        {
            return _version;
        }

        set
        {
            _version = value;
        }
    }

    public bool ResetPwd
    {
        get
        {
            return _resetPwd;
        }

        set
        {
            _resetPwd = value;
        }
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
    public bool ConsolidatedAccount
    {
        get
        {
            return _consolidatedAccount;
        }

        set
        {
            _consolidatedAccount = value;
        }
    }

    public string Ads
    {
        get
        {
            return _ads;
        }

        set
        {
            _ads = value;
        }
    }

    public bool RegEmailRequired
    {
        get
        {
            return _regEmailRequired;
        }

        set
        {
            _regEmailRequired = value;
        }
    }

    /// <summary>
    /// The setter stores the given list reference as it is. Assigning null replaces the
    /// constructor's empty list, and later changes made to the caller's list show through here.
    /// </summary>
    public List<LoginType> LoginTypes
    {
        get
        {
            return _loginTypes;
        }

        set
        {
            _loginTypes = value;
        }
    }
}
