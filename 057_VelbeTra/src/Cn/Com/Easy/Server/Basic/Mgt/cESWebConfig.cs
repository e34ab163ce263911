namespace Cn.Com.Easy.Server.Basic.Mgt
{
    /// <summary>
    /// WEB作用域设置(数据表对应类)
    /// </summary>
    public class cESWebConfig : BOItem
    {
        /// <summary>
        /// WEB默认URL编码方式:
        ///     false: E8协同中心使用wecSmRequest返回结果时使用UTF8编码方式(默认)
        ///     true:  直接连SERVER时使用UTF8编码方式
        /// </summary>
        public bool WCLinkURLEncode;

        /// <summary>
        /// WEB默认端口号
        /// </summary>
        public int WCPort;

        /// <summary>
        /// 是否使用全局登录界面
        /// </summary>
        public bool WCUseGlobalLoginUI;

        /// <summary>
        /// 是否使用外部验证
        /// </summary>
        public bool WCExternalVerify;

        /// <summary>
        /// WebSorcket 通讯类型
        ///     0: php api(默认)
        ///     1: swoole php 
        ///         2: xprcp
        /// </summary>
        public int WCWebSocketType;

        /// <summary>
        /// WebSorcket 端口
        /// </summary>
        public int WCWebSocketPort;

        /// <summary>
        /// 登录状态验证: 每次API请求都判断是否登录
        /// </summary>
        public bool WCLoginStatusVerify;




        /// <summary>
        /// 登录时需要输入验证码
        /// </summary>
        public bool WCVerifyCodeAtLogin;

        /// <summary>
        /// 验证码个数
        /// </summary>
        public int WCVerifyCodeCharCount;

        /// <summary>
        /// 验证码类型
        /// </summary>
        public int WCVerifyCodeType;


        /// <summary>
        /// 验证码区分大小写
        /// </summary>
        public bool WCVerifyCodeUpLow;

        /// <summary>
        /// 显示新闻
        /// </summary>
        public bool WCShowNews;

        /// <summary>
        /// 代理端口
        /// </summary>
        public int WCProxyPort;


        /// <summary>
        /// WEB默认区域格式(如: cn-ZH)
        /// </summary>
        private string _WCDefaultCulture;
        /// <summary>
        /// Culture name as text, for example cn-ZH as in the comment above; no format check is made
        /// here.
        /// </summary>
        public string WCDefaultCulture { get { return this._WCDefaultCulture; } set { this._WCDefaultCulture = value; } }

        /// <summary>
        /// WEB访问SERVER的网址
        /// </summary>
        private string _WCHost;
        public string WCHost { get { return this._WCHost; } set { this._WCHost = value; } }

        /// <summary>
        /// WEB默认应用模块
        /// </summary>
        private string _WCDefalutApp;
        public string WCDefalutApp { get { return this._WCDefalutApp; } set { this._WCDefalutApp = value; } }

        /// <summary>
        /// WEB默认用户
        /// </summary>
        private string _WCDefaultUser;
        public string WCDefaultUser { get { return this._WCDefaultUser; } set { this._WCDefaultUser = value; } }

        /// <summary>
        /// WEB默认请求主URL
        /// </summary>
        private string _WCRequestMainURL;
        /// <summary>
        /// Main request URL; no validation or trailing-slash handling is done here.
        /// </summary>
        public string WCRequestMainURL { get { return this._WCRequestMainURL; } set { this._WCRequestMainURL = value; } }

        /// <summary>
        /// WEB连接器用于校验是否合法的请求: 这里是调用方系统的名称
        /// </summary>
        private string _WCPortalSource;
        /// <summary>
        /// Paired with WCPortalSecretKey; both are needed to check that a request comes from the
        /// named caller.
        /// </summary>
        public string WCPortalSource { get { return this._WCPortalSource; } set { this._WCPortalSource = value; } }

        /// <summary>
        /// WEB连接器用于校验是否合法的请求, 调用方系统与ES9之间交换的加密密钥
        /// </summary>
        private string _WCPortalSecretKey;
        /// <summary>
        /// Shared secret between the calling system and the server, kept here as plain text in a
        /// public property.
        /// </summary>
        public string WCPortalSecretKey { get { return this._WCPortalSecretKey; } set { this._WCPortalSecretKey = value; } }

        /// <summary>
        /// 代理服务器
        /// </summary>
        private string _WCProxyServer;
        public string WCProxyServer { get { return this._WCProxyServer; } set { this._WCProxyServer = value; } }

        /// <summary>
        /// 代理服务器帐号
        /// </summary>
        private string _WCProxyUser;
        public string WCProxyUser { get { return this._WCProxyUser; } set { this._WCProxyUser = value; } }

        /// <summary>
        /// 代理服务器密码
        /// </summary>
        private string _WCProxyPwd;
        /// <summary>
        /// Proxy password stored as plain text, as given.
        /// </summary>
        public string WCProxyPwd { get { return this._WCProxyPwd; } set { this._WCProxyPwd = value; } }

        /// <summary>
        /// 代理服务器域
        /// </summary>
        private string _WCProxyDomain;
        public string WCProxyDomain { get { return this._WCProxyDomain; } set { this._WCProxyDomain = value; } }

        /// <summary>
        /// 手机站网址
        /// </summary>
        private string _WCMbWebUrl;
        public string WCMbWebUrl { get { return this._WCMbWebUrl; } set { this._WCMbWebUrl = value; } }

        /// <summary>
        /// 手机站IP
        /// </summary>
        private string _WCMbIP;
        public string WCMbIP { get { return this._WCMbIP; } set { this._WCMbIP = value; } }

        /// <summary>
        /// 腾讯地图应用名称
        /// </summary>
        private string _WCTxMapAppName;
        public string WCTxMapAppName { get { return this._WCTxMapAppName; } set { this._WCTxMapAppName = value; } }

        /// <summary>
        /// 腾讯地图密钥
        /// </summary>
        private string _WCTxMapKey;
        public string WCTxMapKey { get { return this._WCTxMapKey; } set { this._WCTxMapKey = value; } }

    }
}
