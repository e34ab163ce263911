/*
 * Holds one record of system-wide settings as plain members: login-screen images, titles and
 * captions; registration and password-reset switches; SMS, IM, SMTP, OTP and network file server
 * toggles; a client timeout; and IP, URL and domain strings. No member validates or derives
 * anything. Each getter returns what was last set, or the type default (false, 0 or null) if
 * nothing was set. Only Id and InternalId restrict who may write them.
 */
using System;

namespace Cn.Com.Easy.Server.Basic.Mgt
{
    /// <summary>
    /// ES系统设置(数据表对应类)
    /// </summary>
    public class cESSysSetting : BOItem
    {
        /// <summary>
        /// This field, the four below it and Version are public fields rather than properties, so
        /// Type.GetProperties does not list them. They start as null or false until assigned.
        /// </summary>
        public String TimeOutExceptionUsers;
        public bool AdminCantViewLog;

        public bool AdminCantDelLog;

        public bool HideESHelper;

        public string DBManageTool;

        /// <summary>
        /// 版本信息
        /// </summary>
        public string Version;

        /// <summary>
        /// 实体的ID
        /// </summary>
        private int _Id;
        /// <summary>
        /// Anyone can read the Id, but only code in this assembly can assign it.
        /// </summary>
        public int Id { get { return this._Id; } internal set { this._Id = value; } }

        private int _InternalId;
        /// <summary>
        /// Both accessors are internal, so code outside this assembly can neither read nor write
        /// this value.
        /// </summary>
        internal int InternalId { get { return this._InternalId; } set { this._InternalId = value; } }

        /// <summary>
        /// 启用短信服务
        /// </summary>
        private bool _UseSms;
        public bool UseSms { get { return this._UseSms; } set { this._UseSms = value; } }

        /// <summary>
        /// 企业内部即时通讯
        /// </summary>
        private bool _UseIm;
        public bool UseIm { get { return this._UseIm; } set { this._UseIm = value; } }

        /// <summary>
        /// 规格
        /// </summary>
        private string _Spec;
        public string Spec { get { return this._Spec; } set { this._Spec = value; } }

        /// <summary>
        /// 系统密码(加密算法的密钥)
        /// </summary>
        private string _SysPwd;
        public string SysPwd { get { return this._SysPwd; } set { this._SysPwd = value; } }

        /// <summary>
        /// 客户端超时限制(minute)
        /// </summary>
        private int _TimeOut;
        /// <summary>
        /// Whole minutes per its summary; 0 until set, and no range is enforced, so negative values
        /// are stored as given.
        /// </summary>
        public int TimeOut { get { return this._TimeOut; } set { this._TimeOut = value; } }

        /// <summary>
        /// 登录界面图片
        /// </summary>
        private string _LoginImage;
        public string LoginImage { get { return this._LoginImage; } set { this._LoginImage = value; } }

        /// <summary>
        /// 登录界面新闻图片链接URL
        /// </summary>
        private string _LoginNewsUrl;
        public string LoginNewsUrl { get { return this._LoginNewsUrl; } set { this._LoginNewsUrl = value; } }

        /// <summary>
        /// 登录标题
        /// </summary>
        private string _LoginTitle;
        public string LoginTitle { get { return this._LoginTitle; } set { this._LoginTitle = value; } }

        /// <summary>
        /// 控制是否在登录界面中显示登录标题(图片是否被登录标题填充, 非ES平台运行时显示)
        /// </summary>
        private bool _HasLoginTitle;
        /// <summary>
        /// The if/else stores true for true and false for false, so the setter behaves exactly like
        /// a plain assignment.
        /// </summary>
        public bool HasLoginTitle { get { return this._HasLoginTitle; } set { if (value) this._HasLoginTitle = true; else this._HasLoginTitle = false; } }

        /// <summary>
        /// 窗口标题图标的文件路径
        /// </summary>
        private string _CustomIcon;
        /// <summary>
        /// Holds a file path string here, while cTpCustomSetting.CustomIcon is a bool with the same
        /// name.
        /// </summary>
        public string CustomIcon { get { return this._CustomIcon; } set { this._CustomIcon = value; } }

        /// <summary>
        /// 是否启用OTP认证
        /// </summary>
        private bool _UseOtpAuth;
        /// <summary>
        /// Independent of OtpConfName and OtpConf: turning this on leaves them null unless they are
        /// set as well.
        /// </summary>
        public bool UseOtpAuth
        {
            get
            {
                return this._UseOtpAuth;
            }
            set
            {
                this._UseOtpAuth = value;
            }
        }

        /// <summary>
        /// OTP认证项目名称
        /// </summary>
        private string _OtpConfName;
        public string OtpConfName { get { return this._OtpConfName; } set { this._OtpConfName = value; } }

        /// <summary>
        /// OTP认证配置文件名称(*.ini)
        /// </summary>
        private string _OtpConf;
        public string OtpConf { get { return this._OtpConf; } set { this._OtpConf = value; } }

        /// <summary>
        /// 允许保存登录密码
        /// </summary>
        private bool _SavePwdAllowed;
        public bool SavePwdAllowed { get { return this._SavePwdAllowed; } set { this._SavePwdAllowed = value; } }

        /// <summary>
        /// 使用网络文件服务器
        /// </summary>
        private bool _UseNfs;
        /// <summary>
        /// This is only a switch; this class stores no server address for it.
        /// </summary>
        public bool UseNfs { get { return this._UseNfs; } set { this._UseNfs = value; } }

 
        /// <summary>
        /// 登录界面头部图片
        /// </summary>
        private string _LoginHeaderImage;
        /// <summary>
        /// Kept apart from LoginImage; setting one does not change the other.
        /// </summary>
        public string LoginHeaderImage { get { return this._LoginHeaderImage; } set { this._LoginHeaderImage = value; } }

        /// <summary>
        /// 窗口标题内容
        /// </summary>
        private string _LoginWindowCaption;
        public string LoginWindowCaption { get { return this._LoginWindowCaption; } set { this._LoginWindowCaption = value; } }

        /// <summary>
        /// 用户是否能自助注册登录ID
        /// </summary>
        private bool _RegUserEnabled;
        /// <summary>
        /// Independent of RegEmailRequired and RegEmailNotify, which can be true while registration
        /// itself is off.
        /// </summary>
        public bool RegUserEnabled { get { return this._RegUserEnabled; } set { this._RegUserEnabled = value; } }

        /// <summary>
        /// 注册电子邮件为必填项
        /// </summary>
        private bool _RegEmailRequired;
        public bool RegEmailRequired { get { return this._RegEmailRequired; } set { this._RegEmailRequired = value; } }

        /// <summary>
        /// 注册电邮通知管理员
        /// </summary>
        private bool _RegEmailNotify;
        public bool RegEmailNotify { get { return this._RegEmailNotify; } set { this._RegEmailNotify = value; } }

        /// <summary>
        /// 用户可以重置自己的密码
        /// </summary>
        private bool _ResetPwd;
        public bool ResetPwd { get { return this._ResetPwd; } set { this._ResetPwd = value; } }

        /// <summary>
        /// 使用SMTP邮件服务
        /// </summary>
        private bool _UseSmtp;
        public bool UseSmtp
        {
            get
            {
                return this._UseSmtp;
            }
            set
            {
                this._UseSmtp = value;
            }
        }

        /// <summary>
        /// 登录窗口显示[记住登录状态，免登录]复选框
        /// </summary>
        private bool _ShowAutoLogin;
        public bool ShowAutoLogin { get { return this._ShowAutoLogin; } set { this._ShowAutoLogin = value; } }

        /// <summary>
        /// 登录窗口[账套]控制
        /// </summary>
        private bool _ConsolidatedAccount;
        public bool ConsolidatedAccount
        {
            get
            {
                return _ConsolidatedAccount;
            }
            set
            {
                _ConsolidatedAccount = value;
            }
        }

        /// <summary>
        /// 域名
        /// </summary>
        private string _DomainName;
        public string DomainName { get { return this._DomainName; } set { this._DomainName = value; } }

        /// <summary>
        /// 指定有权限访问方式和其类型
        /// </summary>
        private string _AllowUrlRequest;
        /// <summary>
        /// Kept as one raw string; this class does not parse the access modes or types it
        /// describes.
        /// </summary>
        public string AllowUrlRequest { get { return this._AllowUrlRequest; } set { this._AllowUrlRequest = value; } }
         
        /// <summary>
        /// 短信确认操作类型:0User 1Ip 2Rand 3Rand+Ip
        /// </summary>
        private int _SmsVerifyType;
        /// <summary>
        /// A plain int, so values outside the 0 to 3 listed in its summary are accepted. The
        /// default 0 corresponds to the first listed option, User.
        /// </summary>
        public int SmsVerifyType { get { return this._SmsVerifyType; } set { this._SmsVerifyType = value; } }

        /// <summary>
        /// 短信验证码长度
        /// </summary>
        private int _SmsVerifyLength;
        /// <summary>
        /// There is no minimum or maximum, and the value stays 0 until set.
        /// </summary>
        public int SmsVerifyLength { get { return this._SmsVerifyLength; } set { this._SmsVerifyLength = value; } }

        /// <summary>
        /// 短信验证码忽略大小写
        /// </summary>
        private bool _SmsVerifyIgnoreCase;
        public bool SmsVerifyIgnoreCase { get { return this._SmsVerifyIgnoreCase; } set { this._SmsVerifyIgnoreCase = value; } }

        /// <summary>
        /// 使用指纹登录
        /// </summary>
        private bool _LoginFp;
        public bool LoginFp { get { return this._LoginFp; } set { this._LoginFp = value; } }

        /// <summary>
        /// 访问代码
        /// </summary>
        private string _FWSyscode;
        public string FWSyscode { get { return this._FWSyscode; } set { this._FWSyscode = value; } }

        /// <summary>
        /// 访问网址
        /// </summary>
        private string _FWUrl;
        public string FWUrl { get { return this._FWUrl; } set { this._FWUrl = value; } }

        /// <summary>
        /// IP列表
        /// </summary>
        private string _IpList;
        /// <summary>
        /// Held as a single string; this class neither splits nor checks the entries.
        /// </summary>
        public string IpList { get { return this._IpList; } set { this._IpList = value; } }

        /// <summary>
        /// 系统维护锁
        /// </summary>
        private bool _MaintainUser;
        public bool MaintainUser { get { return this._MaintainUser; } set { this._MaintainUser = value; } }

        /// <summary>
        /// 登录界面图片广告
        /// </summary>
        private string _Ads;
        public string Ads { get { return this._Ads; } set { this._Ads = value; } }

        /// <summary>
        /// 空任务预警天数
        /// </summary>
        private string _TaskErrRemind;
        /// <summary>
        /// Stored as a string although its summary describes a day count, so readers must parse it
        /// and handle null or non-numeric text.
        /// </summary>
        public string TaskErrRemind { get { return this._TaskErrRemind; } set { this._TaskErrRemind = value; } }

        /// <summary>
        /// 短信登录
        /// </summary>
        private bool _SmsLogin;
        /// <summary>
        /// Separate from UseSms; neither flag changes the other.
        /// </summary>
        public bool SmsLogin { get { return this._SmsLogin; } set { this._SmsLogin = value; } }
    }
}
