using System;

/// <summary>
/// 登录界面选项
/// </summary>
public class LoginUiOpt
{
    /// <summary>
    /// Server identifier shown with the login options. The class only stores values and does no
    /// checks, so any of these strings may be null.
    /// </summary>
    private String _Server;
    /// <summary>
    /// 服务器标示名
    /// </summary>
    public String Server { get { return this._Server; } set { this._Server = value; } }

    /// <summary>
    /// The three flags below default to false until something sets them.
    /// </summary>
    private bool _RegUserEnabled;
    /// <summary>
    /// 是否启用用户注册
    /// </summary>
    public bool RegUserEnabled { get { return this._RegUserEnabled; } set { this._RegUserEnabled = value; } }

    private bool _ResetPwdEnabled;
    /// <summary>
    /// 是否启用重置密码
    /// </summary>
    public bool ResetPwdEnabled { get { return this._ResetPwdEnabled; } set { this._ResetPwdEnabled = value; } }

    /// <summary>
    /// 是否在登录窗口显示[保存密码]复选框
    /// </summary>
    private bool _ShowSavePwd;
    /// <summary>
    /// 是否在登录窗口显示[保存密码]复选框
    /// </summary>
    public bool ShowSavePwd { get { return this._ShowSavePwd; } set { this._ShowSavePwd = value; } }

    /// <summary>
    /// 是否在登录窗口显示"记住登录状态,免登录"复选框
    /// </summary>
    private bool _ShowAutoLogin;
    /// <summary>
    /// 是否在登录窗口显示"记住登录状态,免登录"复选框
    /// </summary>
    public bool ShowAutoLogin { get { return this._ShowAutoLogin; } set { this._ShowAutoLogin = value; } }
}
