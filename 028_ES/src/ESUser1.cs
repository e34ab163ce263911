/*
 * ESUser1 holds one user account record: identity, names, login, contact details, login
 * restrictions and verification settings. It also holds the password in
 * digested-then-SM4-encrypted form. Assigning Pwd computes an MD5 digest and an SM3 digest of the
 * plain text and encrypts each with PwdKey. It then records the type as IsSM3SM4 and raises
 * PwdChanged. VerifyPwd hands a candidate, the stored SM3 form and the recorded type to CheckPwd,
 * which decrypts or reads the stored value and compares it with the candidate's digest.
 * RefreshByDB_ marks the item as existing in the database and snapshots Id, Name and Login into
 * their Orig counterparts.
 */
using System;
using System.Windows.Forms;
using System.Security.Cryptography;
using CLDBCommon;
using Newtonsoft.Json;

public class ESUser1 : BOItem {

    // The key of the stored password hashes: every reader (CheckPwd, ESUser.VerifyPwd, the hashed-password logins of
    // ESUserConnSvr1Repo.ValidateUser) and writer (Pwd here and in ESUser) names it.
    internal const string PwdKey = "-+00 % 8Lo#09";

    /// <summary>
    /// Only the Pwd setter sets this to true; no shown member resets it.
    /// </summary>
    internal bool PwdChanged = false;

    #region 属性
    private int id;
    public int Id { get { return id; } set { id = value; } }
    /// <summary>
    /// The Orig fields hold the values copied by the last RefreshByDB_, so they stay fixed while
    /// Id, Name or Login are edited.
    /// </summary>
    private int origId;
    internal int OrigId { get { return origId; } set { origId = value; } }
    private CESEnum_UserType userType;
    public CESEnum_UserType UType { get { return userType; } set { userType = value; } }
    private bool builtIn;
    public bool BuiltIn { get { return builtIn; } internal set { builtIn = value; } }
    private string firstName;
    public string FirstName { get { return firstName; } set { firstName = value; } }
    private string lastName;
    public string LastName { get { return lastName; } set { lastName = value; } }
    private string name;
    public string Name { get { return name; } set { name = value; } }
    private string origName;
    internal string OrigName { get { return origName; } set { origName = value; } }
    private string dispName;
    public string DispName { get { return dispName; } set { dispName = value; } }
    private string login;
    public string Login { get { return login; } set { login = value; } }
    private string origLogin;
    internal string OrigLogin { get { return origLogin; } set { origLogin = value; } }
    private CESEnum_PwdType pwdType;
    internal CESEnum_PwdType PwdType { get { return pwdType; } set { pwdType = value; } }
    /// <summary>
    /// Keeps the plain text last given to Pwd; it stays empty when the stored forms are loaded
    /// directly through PwdMd5SM4 or PwdSM3SM4.
    /// </summary>
    string pwd = "";
    /// <summary>
    /// Write-only: each assignment recomputes both stored forms from the same plain text, so they
    /// always describe the same password.
    /// </summary>
    public string Pwd {
        set {
            this.pwd = value;
            pwdMd5SM4 = DBHelper.EncryptSM4(Pubfunc.MD5_Str(this.pwd), PwdKey);
            this.pwdSM3SM4 = DBHelper.EncryptSM4(DBHelper.SM3_Str(this.pwd), PwdKey);
            // The type follows the SM3 form, because that is the value VerifyPwd passes to
            // CheckPwd.
            this.PwdType = CESEnum_PwdType.IsSM3SM4;
            PwdChanged = true;
        }
    }
    internal DateTime StampTime;
    public DateTime PwdDate { get; set; }
    string pwdMd5SM4 = "";
    public string PwdMd5SM4 { get { return this.pwdMd5SM4; } set { this.pwdMd5SM4 = value; } }
    /// <summary>
    /// Starts empty, so a new user with no password set has an empty stored form.
    /// </summary>
    string pwdSM3SM4 = "";
    internal string PwdSM3SM4 { get { return this.pwdSM3SM4; } set { this.pwdSM3SM4 = value; } }
    internal string PlainPwd { get { return this.pwd; } }
    private string mobilePhone;
    public string MobilePhone { get { return mobilePhone; } set { mobilePhone = value; } }
    private int accState;
    public int AccState { get { return accState; } set { accState = value; } }
    private int regState;
    public int RegState { get { return regState; } set { regState = value; } }
    private string domain;
    public string Domain { get { return domain; } set { domain = value; } }
    private string ldDn;
    public string LdDn { get { return ldDn; } set { ldDn = value; } }
    private bool exitOnNewLogin;
    public bool ExitOnNewLogin { get { return exitOnNewLogin; } set { exitOnNewLogin = value; } }
    private string ipList;
    public string IpList { get { return ipList; } set { ipList = value; } }
    private string macList;
    public string MacList { get { return macList; } set { macList = value; } }
    private bool synLogin;
    public bool SynLogin { get { return synLogin; } set { synLogin = value; } }
    private bool smsVerify;
    public bool SmsVerify { get { return smsVerify; } set { smsVerify = value; } }
    private string email;
    public string Email { get { return email; } set { email = value; } }
    private bool emailVerify;
    public bool EmailVerify { get { return emailVerify; } set { emailVerify = value; } }
    private bool useOtpAuth;
    public bool UseOtpAuth { get { return useOtpAuth; } set { useOtpAuth = value; } }
    private string otpTokenId;
    public string OtpTokenId { get { return otpTokenId; } set { otpTokenId = value; } }
    private int sleepMn;
    public int SleepMn { get { return sleepMn; } set { sleepMn = value; } }
    private int linkId;
    public int LinkId { get { return linkId; } set { linkId = value; } }
    #endregion

    /// <summary>
    /// PwdType and the stored forms are left at their defaults. Because pwdSM3SM4 is "", VerifyPwd
    /// on a fresh instance returns true only for an empty candidate.
    /// </summary>
    public ESUser1() {
        Id = 0;
        OrigId = 0;
        UType = CESEnum_UserType.General;
        BuiltIn = false;
        FirstName = "";
        LastName = "";
        Name = "";
        OrigName = "";
        DispName = "";
        Login = "";
        OrigLogin = "";
        MobilePhone = "";
        AccState = 0;
        Domain = "";
        LdDn = "";
        IpList = "";
        MacList = "";
        SynLogin = true;
        ExitOnNewLogin = false;
        SmsVerify = false;

        UseOtpAuth = false;
        OtpTokenId = "";
    }

    /// <summary>
    /// Marks the record as existing in the database and copies the current Id, Name and Login into
    /// their Orig counterparts.
    /// </summary>
    internal override void RefreshByDB_() {
        ExistsInDB = true;
        this.OrigId = Id;
        this.OrigName = Name;
        this.OrigLogin = Login;
    }

    /// <summary>
    /// 验证密码
    /// </summary>
    public bool VerifyPwd(String pwd) {

        return CheckPwd(pwd, this.pwdSM3SM4, this.PwdType);
    }

    /// <summary>
    /// Compares a candidate password with a stored value of the given type; any type other than the
    /// three handled returns false.
    /// </summary>
    internal static bool CheckPwd(String pwd, String stored, CESEnum_PwdType type) {
        bool result = false;
        // An empty stored value means no password. It is checked before the type, so only an empty
        // candidate matches, whatever the type.
        if (stored == "") { return pwd == ""; }
        if (type == CESEnum_PwdType.IsMd5) {
            if (Pubfunc.MD5_Str(pwd) == stored) {
                result = true;
            }
        } else if (type == CESEnum_PwdType.IsMd5SM4) {
            // The stored value is decrypted with PwdKey first; for example, with IsSM3SM4 and
            // candidate "abc", SM3_Str("abc") must equal DecryptSM4(stored, PwdKey).
            if (Pubfunc.MD5_Str(pwd) == DBHelper.DecryptSM4(stored, PwdKey)) {
                result = true;
            }
        } else if (type == CESEnum_PwdType.IsSM3SM4) {
            if (DBHelper.SM3_Str(pwd) == DBHelper.DecryptSM4(stored, PwdKey)) {
                result = true;
            }
        }
        return result;
    }

}
