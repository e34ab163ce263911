/// <summary>
/// Holds nine boolean flags and four strings as a BOItem, each exposed through a plain get/set
/// property over a private field, with no checks or logic in the accessors. The constructor sets
/// every flag to false except ResetPwd, which starts true, and every string to an empty string, so
/// a new instance has no null text. CheckSaveAdd overrides the BOItem hook with an empty body, so
/// this type adds no checks of its own at that point. Callers read and change the values only
/// through the properties.
/// </summary>
public class cTpCustomSetting : BOItem
{
    bool _show_save_pwd;
    bool _custom_icon;
    bool _custom_header_img;
    bool _custom_news_img;
    string _news_url;
    string _windowCaption;
    bool _has_login_title;
    string _title;
    bool _reg_use_enabled;
    string _version;
    bool _reset_pwd;
    bool _show_auto_login;
    bool _consolidated_account;

    public bool ShowSavePwd
    {
        set { _show_save_pwd = value; }
        get { return _show_save_pwd; }
    }

    public bool CustomIcon
    {
        set { _custom_icon = value; }
        get { return _custom_icon; }
    }
    public bool CustomHeaderImg
    {
        set { _custom_header_img = value; }
        get { return _custom_header_img; }
    }
    public bool CustomNewsImg
    {
        set { _custom_news_img = value; }
        get { return _custom_news_img; }
    }
    public string NewsUrl
    {
        set { _news_url = value; }
        get { return _news_url; }
    }

    public string WindowCaption
    {
        set { _windowCaption = value; }
        get { return _windowCaption; }
    }
    public bool HasLoginTitle
    {
        set { _has_login_title = value; }
        get { return _has_login_title; }
    }
    public string Title
    {
        set { _title = value; }
        get { return _title; }
    }

    public bool RegUseEnabled
    {
        set { _reg_use_enabled = value; }
        get { return _reg_use_enabled; }
    }
    public string Version
    {
        set { _version = value; }
        get { return _version; }
    }
    public bool ResetPwd
    {
        set { _reset_pwd = value; }
        get { return _reset_pwd; }
    }
    public bool ShowAutoLogin
    {
        set { _show_auto_login = value; }
        get { return _show_auto_login; }
    }
    public bool ConsolidatedAccount
    {
        set { _consolidated_account = value; }
        get { return _consolidated_account; }
    }

    public cTpCustomSetting()
    {
        ShowSavePwd = false;
        CustomIcon = false;
        CustomHeaderImg = false;
        CustomNewsImg = false;
        NewsUrl = "";
        WindowCaption = "";
        HasLoginTitle = false;
        Title = "";
        RegUseEnabled = false;
        Version = "";
        ResetPwd = true;
        ShowAutoLogin = false;
        ConsolidatedAccount = false;
    }

    override internal void CheckSaveAdd()
    {

    }


}
