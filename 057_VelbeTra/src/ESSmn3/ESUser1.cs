/*
 * A user business object, derived from BOItem, that holds identity, login, password, contact,
 * security-policy and session data. Most members are stored values, but several are worked out on
 * demand. NamePy and LoginMd5 are computed from Name and Login on first read and then cached, and
 * DispName falls back to Name. When no password value is stored, PwdMd5SM4 falls back to a
 * transform of Login. The password transform depends on PwdType, so PwdType must be set before
 * Pwd.
 */
using System;
using System.Data.Common;
using ESBasic;
using ESBasic.Security;

namespace ESSmn3
{
    /// <summary>
    /// 业务对象
    /// </summary>
    public class ESUser1 : BOItem
    {
        private string sessionId;
        private string sessionKey;
        /// <summary>
        /// online and lastActive are internal fields, so only code in this assembly reads or
        /// changes them.
        /// </summary>
        internal bool online;
        internal DateTime lastActive;
        private int idESSUser;

        public int Id
        {
            get { return idESSUser; }
            set { idESSUser = value; }
        }
        private int idESSCid;

        /// <summary>
        /// SecmId is internal and backed by idESSCid, which is a field separate from Id.
        /// </summary>
        internal int SecmId
        {
            get { return idESSCid; }
            set { idESSCid = value; }
        }
        private CESEnum_UserType utype;

        public CESEnum_UserType UType
        {
            get { return utype; }
            set { utype = value; }
        }
        private bool builtIn;
        /// <summary>
        /// 内置的用户
        /// </summary>
        public bool BuiltIn
        {
            // The setter is internal, so code outside this assembly can read BuiltIn but cannot
            // change it.
            get { return builtIn; }
            internal set { builtIn = value; }
        }

        private string firstName;
        /// <summary>
        /// 名字
        /// </summary>
        public string FirstName
        {
            get { return firstName; }
            set { firstName = value; }
        }
        private string lastName;
        /// <summary>
        /// 姓氏
        /// </summary>
        public string LastName
        {
            get { return lastName; }
            set { lastName = value; }
        }

        private string name;
        /// <summary>
        /// 名称
        /// </summary>
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        private string namePy;
        /// <summary>
        /// Computed from name through StrHelper.CovertToPinyin on the first read, then cached. A
        /// later change to Name does not refresh it unless NamePy is also reset to null or empty.
        /// If the conversion returns an empty string, the call repeats on every read.
        /// </summary>
        internal string NamePy
        {
            get
            {
                if (string.IsNullOrEmpty(this.namePy))
                {
                    this.namePy = ESBasic.Helpers.StrHelper.CovertToPinyin(this.name);
                }
                return namePy;
            }
            set { namePy = value; }
        }
        private string dispName;
        /// <summary>
        /// When dispName is null or empty, the getter returns name without storing it, so DispName
        /// follows later changes to Name. Once a display name is assigned, that value is returned
        /// instead, and assigning an empty string brings the fallback back.
        /// </summary>
        public string DispName
        {
            get
            {
                if (string.IsNullOrEmpty(this.dispName))
                {
                    return this.name;
                }
                return dispName;
            }
            set { dispName = value; }
        }

        private string login;
        /// <summary>
        /// 登录名
        /// </summary>
        public string Login
        {
            get { return login; }
            set { login = value; }
        }
        private string loginMd5;
        /// <summary>
        /// Hashes login with MD5Helper.MD5String on the first read and caches the result. Changing
        /// Login later leaves the old hash in place unless LoginMd5 is cleared too.
        /// </summary>
        internal string LoginMd5
        {
            get
            {
                if (string.IsNullOrEmpty(loginMd5)) 
                {
                    loginMd5 = ESBasic.Security.MD5Helper.MD5String(this.login);
                }
                return loginMd5;
            }
            set { loginMd5 = value; }
        }
        private CESEnum_PwdType pwdType;

        internal CESEnum_PwdType PwdType
        {
            get { return pwdType; }
            set { pwdType = value; }
        }
        /// <summary>
        /// KEY is appended to the text before MD5 hashing in both Pwd and PwdMd5SM4. Changing KEY
        /// makes new hashes differ from any stored earlier.
        /// </summary>
        internal const string KEY = "YOUR_PASSWORD_SALT";
        /// <summary>
        /// Write-only: it stores a transform of the value in pwdMd5, never the value itself. With
        /// PwdType DefaultMd5 it stores MD5Helper.MD5String(value + KEY), and with any other
        /// PwdType it stores SM4Helper.SM4StringInHex(value) without KEY. PwdType is read at the
        /// moment of assignment, so setting PwdType after Pwd leaves a value built with the earlier
        /// type.
        /// </summary>
        public string Pwd
        {
            set 
            {
                if (this.pwdType == CESEnum_PwdType.DefaultMd5)
                {
                    this.pwdMd5 = MD5Helper.MD5String(value+KEY);
                }
                else
                {
                    this.pwdMd5 = SM4Helper.SM4StringInHex(value);
                }                
            }
        }
        private string pwdMd5;

        /// <summary>
        /// Returns the stored pwdMd5 when it is not empty. Otherwise it computes, without caching,
        /// the transform that the Pwd setter would apply, but to Login instead of a password,
        /// picking MD5 with KEY or SM4 by PwdType. Assigning to this property stores the given
        /// string as is, with no transform.
        /// </summary>
        public string PwdMd5SM4
        {
            get 
            {
                if (string.IsNullOrEmpty(this.pwdMd5))
                {
                    if (this.pwdType == CESEnum_PwdType.DefaultMd5)
                    {
                        return MD5Helper.MD5String(this.Login + KEY);
                    }
                    else
                    {
                        return SM4Helper.SM4StringInHex(this.Login);
                    }  
                }
                return pwdMd5; 
            }
            set { pwdMd5 = value; }
        }

        internal string SessionId
        {
            get { return sessionId; }
            set { sessionId = value; }
        }

        internal string SessionKey
        {
            get { return sessionKey; }
        }

        private string phone;
        /// <summary>
        /// 手机
        /// </summary>
        public string MobilePhone
        {
            get { return phone; }
            set { phone = value; }
        }
        private int acc;
        /// <summary>
        /// 账号状态，0表示启用，1表示停用
        /// </summary>
        public int AccState
        {
            get { return acc; }
            set { acc = value; }
        }
        private int regSta;
        /// <summary>
        /// 注册状态，0表示允许登录，1表示禁止登录 
        /// </summary>
        public int RegState
        {
            get { return regSta; }
            set { regSta = value; }
        }

        private string domain;
        public string Domain
        {
            get { return domain; }
            set { domain = value; }
        }

        private string ldDN;
        public string LdDn
        {
            get { return ldDN; }
            set { ldDN = value; }
        }

        /// <summary>
        /// ExitOnNewLogin and SynLogin are independent flags, and this class does not keep them
        /// consistent with each other.
        /// </summary>
        private bool exitOnNewLogin;
        public bool ExitOnNewLogin
        {
            get { return exitOnNewLogin; }
            set { exitOnNewLogin = value; }
        }
        /// <summary>
        /// IpList and MacList are each a single string, and neither is parsed or checked here.
        /// </summary>
        private string ipList;
        /// <summary>
        /// 白名单
        /// </summary>
        public string IpList
        {
            get { return ipList; }
            set { ipList = value; }
        }
        private string macList;
        /// <summary>
        /// 白名单
        /// </summary>
        public string MacList
        {
            get { return macList; }
            set { macList = value; }
        }
        /// <summary>
        /// 同时只允许一处登录
        /// </summary>
        private bool synLogin;

        public bool SynLogin
        {
            get { return synLogin; }
            set { synLogin = value; }
        }

        private bool smsVerify;
        /// <summary>
        /// 短信验证
        /// </summary>
        public bool SmsVerify
        {
            get { return smsVerify; }
            set { smsVerify = value; }
        }
        private string email;
        /// <summary>
        /// 邮件
        /// </summary>
        public string Email
        {
            get { return email; }
            set { email = value; }
        }
        private bool emailVerify;
        /// <summary>
        /// 邮件验证
        /// </summary>
        public bool EmailVerify
        {
            get { return emailVerify; }
            set { emailVerify = value; }
        }
        /// <summary>
        /// Defaults to false. OtpTokenId is kept separately and is not cleared when this flag is
        /// turned off.
        /// </summary>
        private bool useOtpAuth = false;
        public bool UseOtpAuth
        {
            get { return useOtpAuth; }
            set { useOtpAuth = value; }
        }
        private string otpTokenId;

        public string OtpTokenId
        {
            get { return otpTokenId; }
            set { otpTokenId = value; }
        }



        /// <summary>
        /// Defaults to 10 minutes. No bound is enforced, so 0 or a negative number is stored as
        /// given.
        /// </summary>
        private int sleepMn = 10;
        /// <summary>
        /// 自动休眠等待时间，分钟数
        /// </summary>
        public int SleepMn
        {
            get { return sleepMn; }
            set { sleepMn = value; }
        }
        private int linkId;
        /// <summary>
        /// 映射的CC客服系统的ID
        /// </summary>
        public int LinkId
        {
            get { return linkId; }
            set { linkId = value; }
        }

    }
}
