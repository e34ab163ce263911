/*
 * Holds custom login-screen settings as get/set members: flags for a custom icon, header image and
 * news image, plus title, caption and version text, registration, password-reset, auto-login and
 * account options, and a list of login types. HasLoginTitle is the only derived member. Its getter
 * combines the stored flag with CustomHeaderImg and Title instead of returning what was set.
 */
using System.Collections.Generic;

namespace Cn.Com.Easy.Server.Basic.Mgt
{
    /// <summary>
    /// 自定义界面设置(数据表对应类)
    /// </summary>
    public class cTpCustomSetting : BOItem
    {
        /// <summary>
        /// These are public fields, not properties, and each starts false. They use the same names
        /// as the three fields in cESSysSetting.
        /// </summary>
        public bool AdminCantViewLog;

        public bool AdminCantDelLog;

        public bool HideESHelper;

    /// <summary>
    /// 是否在登录窗口显示[保存密码]复选框(this.ESSm3Db中没有则取全局值)
    /// </summary>
        private bool _ShowSavePwd;
        public bool ShowSavePwd { get { return this._ShowSavePwd; } set { this._ShowSavePwd = value; } }

        /// <summary>
        /// 是否使用自定义标题图标
        /// </summary>
        private bool _CustomIcon;
        /// <summary>
        /// A bool here, whereas cESSysSetting.CustomIcon holds a path string.
        /// </summary>
        public bool CustomIcon { get { return this._CustomIcon; } set { this._CustomIcon = value; } }

        /// <summary>
        /// 是否使用自定义标题头部图片
        /// </summary>
        private bool _CustomHeaderImg;
        public bool CustomHeaderImg { get { return this._CustomHeaderImg; } set { this._CustomHeaderImg = value; } }

        /// <summary>
        /// 是否使用自定义新闻图片
        /// </summary>
        private bool _CustomNewsImg;
        public bool CustomNewsImg { get { return this._CustomNewsImg; } set { this._CustomNewsImg = value; } }

        /// <summary>
        /// 新闻图片链接URL
        /// </summary>
        private string _NewsUrl;
        public string NewsUrl { get { return this._NewsUrl; } set { this._NewsUrl = value; } }

        /// <summary>
        /// 自定义窗口标题(非ES平台运行时显示)
        /// </summary>
        private string _WindowCaption;
        public string WindowCaption { get { return this._WindowCaption; } set { this._WindowCaption = value; } }

        /// <summary>
        ///  :如果使用自定义图片则使用自定义标题(this.ESSm3Db中没有则取Global的值)
        /// </summary>
        private bool _HasLoginTitle;
        public bool HasLoginTitle
        {
            get
            {
                // With the stored flag set, the result is true only if CustomHeaderImg is true and
                // Title has non-blank text. With the flag cleared, a non-blank Title alone
                // decides. Example: flag true, CustomHeaderImg false and Title "Welcome" gives
                // false, while flag false with the same values gives true. A null or whitespace
                // Title gives false either way.
                if (this._HasLoginTitle)
                    return (this.CustomHeaderImg && !string.IsNullOrWhiteSpace(this.Title)) ? true : false;
                else
                    return (!string.IsNullOrWhiteSpace(this.Title)) ? true : false;
            }
            // This stores only the flag, so reading back after setting true can still give false,
            // for example when Title is empty.
            set { this._HasLoginTitle = value; }
        }

        /// <summary>
        /// 自定义标题
        /// </summary>
        private string _Title;
        public string Title { get { return this._Title; } set { this._Title = value; } }


        /// <summary>
        /// 是否启用用户注册
        /// </summary>
        private bool _RegUseEnabled;
        /// <summary>
        /// Spelled RegUseEnabled here, unlike RegUserEnabled in cESSysSetting.
        /// </summary>
        public bool RegUseEnabled { get { return this._RegUseEnabled; } set { this._RegUseEnabled = value; } }

        /// <summary>
        /// 自定义版本信息
        /// </summary>
        private string _Version;
        public string Version { get { return this._Version; } set { this._Version = value; } }

        /// <summary>
        /// 是否启用重置密码
        /// </summary>
        private bool _ResetPwd;
        public bool ResetPwd { get { return this._ResetPwd; } set { this._ResetPwd = value; } }

        /// <summary>
        /// 是否在登录窗口显示[记住登录状态，免登录]复选框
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
        /// 登录界面图片广告
        /// </summary>
        private string _Ads;
        public string Ads { get { return this._Ads; } set { this._Ads = value; } }

        /// <summary>
        /// 注册电子邮件为必填项
        /// </summary>
        private bool _RegEmailRequired;
        public bool RegEmailRequired { get { return this._RegEmailRequired; } set { this._RegEmailRequired = value; } }

        /// <summary>
        /// 登录类型集
        /// </summary>
        private List<LoginType> _LoginTypes;
        /// <summary>
        /// No list is created in this class, so LoginTypes stays null until assigned; iterating it
        /// before then throws.
        /// </summary>
        public List<LoginType> LoginTypes { get { return this._LoginTypes; } set { this._LoginTypes = value; } }

    }
}
