/*
 * Holds one user account's profile, login settings, admin flags and password state, and manages
 * the user's recent-template lists. Setting Pwd fills two SM4-encrypted forms of the password, an
 * MD5 one in _pwd and an SM3 one in _pwdHash, and marks the password as only in memory until
 * ClearModifyState runs. The two VerifyPwd overloads read those stored forms back. RefreshByDB_
 * records the loaded Id, Name and Login as the _original values. The recent lists are strings of
 * the form "id1,id2|name1,name2" that AddRecentTmp and DeleteRecentTmp rewrite in place.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;


public class ESUser : BOItem
{
    /// <summary>
    /// Every SM4 encrypt and decrypt in this class uses this one key, so values stored under a
    /// different key will not decrypt here.
    /// </summary>
    private const string PwdSm4Key = ESUser1.PwdKey;

    /// <summary>
    /// Set to true by the Pwd setter and back to false only by ClearModifyState.
    /// </summary>
    internal bool pwdOnlyInMemory;
    internal DateTime _markTime = default(DateTime);
    private int _noriginalId = 0;
    private string _pwdPlain = "";
    /// <summary>
    /// 账户Id
    /// </summary>
    public int Id { get; set; }
    /// <summary>
    /// Backed by _noriginalId. RefreshByDB_ sets it from Id.
    /// </summary>
    internal int _originalId { get { return _noriginalId; } set { _noriginalId = value; } }

  
    /// <summary>
    /// 登录的用户类别 （通用、岗位）
    /// </summary>
    public CESEnum_UserType UType { get; set; }

    /// <summary>
    /// 内置标记
    /// </summary>
    public bool BuiltIn { get; internal set; }

    /// <summary>
    /// 姓
    /// </summary>
    public string FirstName { get; set; }
    /// <summary>
    /// 名
    /// </summary>
    public string LastName { get; set; }
    /// <summary>
    /// 姓名={姓}{名}组合后的结果
    /// </summary>
    public string Name { get; set; }

    internal string _originalName { get; set; }
    /// <summary>
    /// 显示名称 - 与DispMode设置值相关，Name，Name[姓名登录名，优先Login]，Name[工号]，Name[ADlogin, 优先Login，优先Login,在AD域中适用]
    /// </summary>
    public string DispName { get; set; }
    /// <summary>
    /// 登录名
    /// </summary>
    public string Login { get; set; }
    internal string _originalLogin { get; set; }

    /// <summary>
    /// The Pwd setter sets this to IsSM3SM4, and VerifyPwd(ESUser) uses it to choose which stored
    /// form to compare.
    /// </summary>
    internal CESEnum_PwdType PwdType { get; set; }
    internal CESEnum_PwdType _PwdType { get; set; }

    /// <summary>
    /// 登录密码 - 设置密码时，自动计算hashed并保存到pwd字段
    /// </summary>
    public string Pwd
    {
        // The setter is the only accessor, so the plain text can be read back only through
        // GetPwdForOuterLogin or _pwdString.
        set
        {
            _pwdPlain = value;
            // _pwd gets the MD5 digest of the plain text, encrypted with SM4.
            _pwd= DBHelper.EncryptSM4(Pubfunc.MD5_Str(_pwdPlain), PwdSm4Key);
            // _pwdHash gets the SM3 digest of the same text, encrypted with SM4. VerifyPwd(string)
            // passes this value to ESUser1.CheckPwd.
            _pwdHash = DBHelper.EncryptSM4(DBHelper.SM3_Str(_pwdPlain), PwdSm4Key);
            PwdType = CESEnum_PwdType.IsSM3SM4;
            
            // Flags the new password as not yet saved. ClearModifyState clears the flag.
            pwdOnlyInMemory = true;
        }
    }

    /// <summary>
    /// Starts empty, so a user whose Pwd was never set has no MD5 form to compare.
    /// </summary>
    internal string _pwd { get; set; } = "";

    /// <summary>The password an outer link logs in with: the one set on this object (a user read back has none).</summary>
    public string GetPwdForOuterLogin() { return _pwdPlain; }

    /// <summary>When the password was last changed (PwdDate).</summary>
    public DateTime PwdDate { get; set; }

    /// <summary>
    /// 用户登录密码的sm3值 - 不允许外部设置值
    /// </summary>
    internal string _pwdHash { get; set; } = "";

    /// <summary>
    /// 用户登录密码的明文值 - 不允许外部设置值
    /// </summary>
    internal string _pwdString { 
        // Returns the same plain text as GetPwdForOuterLogin. It is empty unless Pwd was set on
        // this instance.
        get
        {
            return _pwdPlain;
        }
    }
    /// <summary>
    /// 手机号码
    /// </summary>
    public string MobilePhone { get; set; }
    /// <summary>
    /// Email
    /// </summary>
    public string Email { get; set; }
    /// <summary>
    /// 微信账号
    /// </summary>
    public string WxAccount { get; set; }
    /// <summary>
    /// 钉钉账号
    /// </summary>
    public string DingAccount { get; set; }
    /// <summary>
    /// 所属部门编号ID
    /// </summary>
    public int DeptId { get; set; }
    /// <summary>
    /// 所属部门编号
    /// </summary>
    public string DeptNo { get; set; }
    /// <summary>
    /// 所属部门
    /// </summary>
    public string DeptName { get; set; }
    /// <summary>
    /// 所属部门
    /// </summary>
    public string DeptFullName { get; set; }
    /// <summary>
    /// 部门层级码
    /// </summary>
    public string DeptPath { get; set; }
    /// <summary>
    /// 所属组织编号, 兼职时指向另外一个单位的ID
    /// </summary>
    public int OrgId { get; set; }
    /// <summary>
    /// 所属组织编号,兼职时指向另外一个单位的Code
    /// </summary>
    public string OrgNo { get; set; }
    /// <summary>
    /// 所属组织,兼职时指向另外一个单位的Name
    /// </summary>
    public string OrgName { get; set; }
    /// <summary>
    /// 所属组织,兼职时指向另外一个单位的name
    /// </summary>
    public string OrgFullName { get; set; }
    public string RoleNames { get; set; }
    public ESUserRoles Roles { get; set; }
    /// <summary>
    /// 注册状态
    /// </summary>
    public CESEnum_UserRegState RegState { get; set; }
    /// <summary>
    /// 锁定标记
    /// </summary>
    public bool Locked { get; internal set; }
    /// <summary>
    /// 账户启用标记0启用，1禁用
    /// </summary>
    public int AccState { get; set; }
    /// <summary>
    /// 用户账户所属域
    /// </summary>
    public string Domain { get; set; }
    /// <summary>
    /// 用户在AD域内的唯一标识
    /// </summary>
    public string LdDn { get; set; }
    /// <summary>
    /// 用户允许的IP列表
    /// </summary>
    public string IpList { get; set; }
    /// <summary>
    /// 用户允许的Mac地址列表
    /// </summary>
    public string MacList { get; set; }
    /// <summary>
    /// 同步量标记
    /// </summary>
    public bool SynLogin { get; set; }

    /// <summary>
    /// 远端账户标记
    /// </summary>
    public bool IsOuter { get; set; }
    public CESType_UserOuterInfo OuterInfo { get; set; }



    /// <summary>
    /// 系统管理员标记
    /// </summary>
    public bool IsAdministrator { get; internal set; }
    /// <summary>
    /// 流程设计师
    /// </summary>
    public bool IsDesigner { get; internal set; }
    /// <summary>
    /// 地级权限标识
    /// </summary>
    public bool IsOwner { get; internal set; }
    /// <summary>
    /// 部门管理员
    /// </summary>
    public bool IsDeptAdmin { get; internal set; }
    /// <summary>
    /// 流程管理员
    /// </summary>
    public bool IsProcAdmin { get; internal set; }
    /// <summary>
    /// 公告管理员
    /// </summary>
    public bool IsNoticeAdmin { get; internal set; }
    /// <summary>
    /// 授权管理员
    /// </summary>
    public bool IsAuthAdmin { get; internal set; }
    /// <summary>
    /// 档案管理员（文件类型设定）
    /// </summary>
    public bool IsDocAdmin { get; internal set; }
    public bool IsDocUser { get; internal set; }
    public bool IsDBAdmin { get; internal set; }
    public bool IsLogAdmin { get; internal set; }

    /// <summary>
    /// 网盘管理员
    /// </summary>
    public bool IsNfsAdmin { get; internal set; }
    public bool IsDeptNfsAdmin { get; internal set; }
    public bool IsAIUser { get; internal set; }

    /// <summary>
    /// 用户负责的部门ID串
    /// </summary>
    public string ChargeDeptIds { get; internal set; }

    /// <summary>
    /// 同一用户在客户端新登录时，老客户端退出
    /// </summary>
    public bool ExitOnNewLogin { get; set; }
    /// <summary>
    /// 登录验证（无认证代理，不要求指纹认证）
    /// </summary>
    public bool NoAgent { get; set; }
    /// <summary>
    /// 登录验证（通用验证无失败，开始认证）
    /// </summary>
    public bool CheckGeneral { get; set; }
    /// <summary>
    /// 登录验证（启用用户指纹认证，待指纹认证结果）
    /// </summary>
    public bool CheckLoginFp { get; set; }
    /// <summary>
    /// 登录验证（启用用指纹入认证，仅需指纹认证通过）
    /// </summary>
    public bool CheckFpOnly { get; set; }
    /// <summary>
    /// 用户启用指纹登录/指纹入认证
    /// </summary>
    public bool FpEnabled { get; set; }
    /// <summary>
    /// 用户已经采集过指纹
    /// </summary>
    public bool FpGathered { get; set; }

    /// <summary>
    /// 已经通过短信验证
    /// </summary>
    public bool SmsVerify { get; set; }
    /// <summary>
    /// 短信验证码
    /// </summary>
    public string SmsVCode { get; set; }
    /// <summary>
    /// 短信验证码发送时间
    /// </summary>
    public DateTime SmsVCodeTime { get; set; }
    /// <summary>
    /// 已经通过邮箱验证
    /// </summary>
    public bool EmailVerify { get; set; }
    /// <summary>
    /// 邮箱验证码
    /// </summary>
    public string EmailVCode { get; set; }
    /// <summary>
    /// 邮箱验证码发送时间
    /// </summary>
    public DateTime EmailVCodeTime { get; set; }

    /// <summary>
    /// 要求修改密码
    /// </summary>
    public bool MustChgPwd { get; set; }

    /// <summary>
    /// 采用了智慧令牌身份认证
    /// </summary>
    public bool UseOtpAuth { get; set; }
    /// <summary>
    /// 智慧令牌身份ID
    /// </summary>
    public string OtpTokenId { get; set; }

    /// <summary>
    /// 用户最近使用的起草流程模板
    /// </summary>
    public string RecentDgnTmps { get; set; }
    /// <summary>
    /// 用户最近使用的填报性流程模板
    /// </summary>
    public string RecentFillTmps { get; set; }
    /// <summary>
    /// 用户最近使用的快捷方式
    /// </summary>
    public string ShortCuts { get; set; }

    /// <summary>
    /// 密码永不变更
    /// </summary>
    public bool PwdNoChange { get; set; }
    /// <summary>
    /// 用户的个性化界面配置
    /// </summary>
    public CESType_UserOption Options { get; set; }
    /// <summary>
    /// 用户账户管理属性
    /// </summary>
    public CESType_UserManager UserMgr { get; set; }
    /// <summary>
    /// 用户扩展属性
    /// </summary>
    public CESType_UserAddProp AddProp { get; set; }

    /// <summary>
    /// 在用户上下文（列表）中的序号
    /// </summary>
    public int OrdNum { get; set; }
    /// <summary>
    /// 最近登录时间
    /// </summary>
    public DateTime LstLoginTime { get; set; }
    /// <summary>
    /// 用户登录被锁定时间
    /// </summary>
    public DateTime LockDate { get; set; }


    /// <summary>
    /// 微信开放平台用户Id
    /// </summary>
    public string WxUserId { get; set; }


    /// <summary>
    /// 钉钉开放平台用户Id
    /// </summary>
    public string DingUserId { get; set; }

    /// <summary>
    /// 访问ESCover3系统用户时的同等用户ID
    /// </summary>
    public string FsUserId { get; set; }

    /// <summary>
    /// 用户简介
    /// </summary>
    public string UserDesc { get; set; }
    /// <summary>
    /// 超时睡眠分钟数
    /// </summary>
    public int SleepMn { get; set; }

    /// <summary>
    /// 邮箱地址
    /// </summary>
    public string MailAccount { get; set; }


    /// <summary>
    /// 邮箱密码
    /// </summary>
    public string MailAccountPwd { get; set; }

    /// <summary>
    /// 访问该用户的签章平台token
    /// </summary>
    public string AccessToken { get; set; }

    /// <summary>
    /// 签章
    /// </summary>
    public List<ESSignature> Signatures = new List<ESSignature>();

    /// <summary>
    /// 用户拥有的权利集合
    /// </summary>
    public UserAuths AuthList { get; internal set; }

    public string OpenId { get; set; }

    /// <summary>
    /// 链接id
    /// </summary>
    public int LinkId { get; set; }

    /// <summary>
    /// Sets every string to "" and creates every nested object, so later checks such as lstRec !=
    /// "" in DeleteRecentTmp never meet null. SynLogin and CheckGeneral are the only flags that
    /// start true. PwdType, PwdDate, the verification-code times, IsNfsAdmin, IsDeptNfsAdmin,
    /// IsAIUser and LinkId are not assigned here and keep their type defaults.
    /// </summary>
    public ESUser()
    {
        
        Id = 0;
        _originalId = 0;
        this.UType = CESEnum_UserType.General;
        this.BuiltIn = false;
        this.FirstName = "";
        this.LastName = "";
        this.Name = "";
        _originalName ="";
        this.DispName = "";
        this.Login = "";
        _originalLogin = "";
        this.MobilePhone = "";
        this.Email = "";
        this.WxAccount = "";
        this.DingAccount = "";
        this.DeptId = 0;
        this.DeptNo = "";
        this.DeptName = "";
        this.DeptFullName = "";
        this.DeptPath = "";
        this.OrgId = 0;
        this.OrgNo = "";
        this.OrgName = "";
        this.OrgFullName = "";
        this.RoleNames = "";
        this.Roles = new ESUserRoles();
        this.RegState = CESEnum_UserRegState.none;
        this.Locked = false;
        this.AccState = 0;
        this.Domain = "";
        this.LdDn = "";
        this.IpList = "";
        this.MacList = "";
        this.SynLogin = true;
        this.IsOuter = false;
        this.OuterInfo = new CESType_UserOuterInfo();
        this.IsAdministrator = false;
        this.IsDesigner = false;
        this.IsOwner = false;
        this.IsDeptAdmin = false;
        this.IsProcAdmin = false;
        this.IsNoticeAdmin = false;
        this.IsAuthAdmin = false;
        this.IsDocAdmin = false;
        this.IsDocUser = false;
        this.IsDBAdmin = false;
        this.IsLogAdmin = false;
        this.ChargeDeptIds = "";
        this.ExitOnNewLogin = false;
        this.NoAgent = false;
        this.CheckGeneral = true;
        this.CheckLoginFp = false;
        this.CheckFpOnly = false;
        this.FpEnabled = false;
        this.FpGathered = false;
        this.SmsVerify = false;
        this.SmsVCode = "";
        this.EmailVerify = false;
        this.EmailVCode = "";
        this.MustChgPwd = false;
        this.UseOtpAuth = false;
        this.OtpTokenId = "";
        this.RecentDgnTmps = "";
        this.RecentFillTmps = "";
        this.ShortCuts = "";
        this.PwdNoChange = false;
        this.Options = new CESType_UserOption();
        this.UserMgr = new CESType_UserManager();
        this.AddProp = new CESType_UserAddProp();
        this.OrdNum = 0;
        this.WxUserId = "";
        this.DingUserId = "";
        this.FsUserId = "";
        this.UserDesc = "";
        this.AuthList = new UserAuths();
        this.OpenId = "";
        this.MailAccount = "";
        this.MailAccountPwd = "";
        this.AccessToken = "";
    }
    /// <summary>Marks a password set in memory as saved.</summary>
    internal void ClearModifyState()
    {
        // Only the in-memory flag changes. The hashes and the plain text stay as they are.
        pwdOnlyInMemory = false;
    }

    /// <summary>
    /// Marks the object as stored and takes a snapshot of Id, Name and Login in the _original
    /// members as they stand after loading.
    /// </summary>
    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
        _originalId = Id;
        _originalName = Name;
        _originalLogin = Login;
    }


    /// <summary>
    /// Removes the same id and name from the designer list, the fill list and the shortcut list,
    /// because one template or shortcut may appear in any of them. Empty lists are skipped.
    /// </summary>
    public void DeleteRecentTmp(string rtId, string rtName)
    {
        string lstRec = "";
        //起草流程模板
        lstRec = this.RecentDgnTmps;
        if (lstRec != "")
        {
            RemoveRecentItem(ref lstRec, rtId, rtName);
            this.RecentDgnTmps = lstRec;
        }
        //填报流程模板
        lstRec = this.RecentFillTmps;
        if (lstRec != "")
        {
            RemoveRecentItem(ref lstRec, rtId, rtName);
            this.RecentFillTmps = lstRec;
        }
        //快捷操作
        lstRec = this.ShortCuts;
        if (lstRec != "")
        {
            RemoveRecentItem(ref lstRec, rtId, rtName);
            this.ShortCuts = lstRec;
        }
    }
    /// <summary>
    /// Rewrites lstRec without rtId and rtName. Each half is wrapped in commas so that ",id,"
    /// matches only whole entries. Example: "a,b,c|A,B,C" with b and B becomes ",a,c," and ",A,C,",
    /// and after the outer commas are trimmed gives "a,c|A,C".
    /// </summary>
    private void RemoveRecentItem(ref string lstRec, string rtId, string rtName)
    {
        if (lstRec == "")
        {
            return;
        }

        // The '|' splits the id half from the name half.
        int dotIndex = lstRec.IndexOf('|');
        string tmpsId = "";
        string tmpsName = "";

        if (dotIndex < 0)
        {
            tmpsId = lstRec;
        }
        else
        {
            tmpsId = "," + lstRec.Substring(0, dotIndex) + ",";
            tmpsName = "," + lstRec.Substring(dotIndex + 1) + ",";
        }

        tmpsId = tmpsId.Replace("," + rtId + ",", ",");
        tmpsName = tmpsName.Replace("," + rtName + ",", ",");

        // A half of two or more characters still has its wrapping commas to trim. Removing the
        // only entry of "a|A" leaves ",", which has length 1, so both halves become "". The result
        // is then "|", not "", so later calls no longer skip this list as empty.
        if (tmpsId.Length >= 2)
        {
            tmpsId = tmpsId.Substring(1, tmpsId.Length - 2);
            tmpsName = tmpsName.Substring(1, tmpsName.Length - 2);
        }
        else
        {
            tmpsId = ""; tmpsName = "";
        }
        lstRec = tmpsId + "|" + tmpsName;
    }

    /// <summary>
    /// 添加用户最近使用的模板记录
    /// </summary>
    /// <param name="recType"></param>
    /// <param name="rtId"></param>
    /// <param name="rtName"></param>
    public void AddRecentTmp(Enum_URecType recType, string rtId, string rtName, int recentUseNum = 10)
    {
        string lstRec = "";
        // Only eRecTmpNewCase (fill list) and eRecTmpOpen (designer list) are handled. Every other
        // type returns with nothing changed, and ShortCuts is never written here.
        switch (recType)
        {
            case Enum_URecType.eRecTmpNewCase:
                lstRec = this.RecentFillTmps;
                break;
            case Enum_URecType.eRecTmpOpen:
                lstRec = this.RecentDgnTmps;
                break;
            case Enum_URecType.eRecTmpCopyAuthFm:
                return;
            default:
                return;
        }

        string tmpsId;
        string tmpsName;
        // Splits the stored "ids|names" string. Without a '|', the whole string is taken as ids
        // and the names are empty.
        int dotIndex = lstRec.IndexOf('|');

        tmpsId = "";
        tmpsName = "";
        if (dotIndex < 0)
        {
            tmpsId = lstRec;
        }
        else
        {
            tmpsId = lstRec.Substring(0, dotIndex);
            tmpsName = lstRec.Substring(dotIndex + 1);
        }

        // Builds an id-to-name map from the ids and names at the same positions. A repeated id
        // keeps its first name, which drops duplicates.
        string[] tmpIds = tmpsId.Split(',');
        Dictionary<string,string> tmpIdMap = new Dictionary<string, string>();
        for (int i = 0; i <= tmpsId.Split(',').Length - 1; i++) 
        {
            if (!tmpIdMap.ContainsKey(tmpIds[i]))
            {
                tmpIdMap.Add(tmpIds[i], tmpsName == "" ? "" : tmpsName.Split(',')[i]);
            }
        }

        // The new entry goes first. The old entries follow from the map, with rtId itself skipped.
        // Example: "a,b|A,B" plus b and B gives "b,a|B,A".
        tmpsId = rtId;
        tmpsName = rtName;
        foreach (KeyValuePair<string, string> kv in tmpIdMap)
        {
            if (kv.Key == rtId)
            {
                continue;
            }
            tmpsId = tmpsId + "," + kv.Key;
            tmpsName = tmpsName + "," + kv.Value;

            // Stops adding once the id count reaches recentUseNum. With the default of 10, the
            // list holds at most 10 ids, the new one included.
            if (tmpsId.Split(',').Length >= recentUseNum)
            {
                break;
            }
        }

        lstRec = tmpsId + "|" + tmpsName;
        // Writes the rebuilt string back to the same list it was read from. The same case test as
        // the first switch decides which list that is.
        switch (recType)
        {
            case Enum_URecType.eRecTmpNewCase:
                this.RecentFillTmps = lstRec;
                break;
            case Enum_URecType.eRecTmpOpen:
                this.RecentDgnTmps = lstRec;
                break;
            case Enum_URecType.eRecTmpCopyAuthFm:
                return;
            default:
                return;
        }
    }

    /// <summary>
    /// 校验登录密码是否正确
    /// </summary>
    /// <param name="pwd"></param>
    /// <returns></returns>
    public bool VerifyPwd(string pwd)
    {
        // Compares against the stored SM3 form and PwdType. How the match is decided is left to
        // ESUser1.CheckPwd.
        return ESUser1.CheckPwd(pwd, _pwdHash, PwdType);
    }

    /// <summary>
    /// 校验登录密码是否正确
    /// </summary>
    /// <param name="pwd"></param>
    /// <returns></returns>
    public bool VerifyPwd(ESUser user)
    {
        // When both users are of type IsSM3SM4, the decrypted SM3 forms in _pwdHash are compared.
        // Otherwise, the MD5 forms in _pwd are compared.
        if (PwdType == user.PwdType && PwdType == CESEnum_PwdType.IsSM3SM4)
        {
            string pwd = "", origPwd = "";

            if (!string.IsNullOrEmpty(_pwdHash))
            {
                // An empty stored value is not decrypted and is treated as "".
                pwd = DBHelper.DecryptSM4(this._pwdHash, PwdSm4Key);
            }
            if (!string.IsNullOrEmpty(user._pwd))
            {
                origPwd = DBHelper.DecryptSM4(user._pwdHash, PwdSm4Key);
            }
            // Returns true when the two decrypted values are equal, including when neither side
            // has a stored value.
            return (pwd == "" && origPwd == "") || pwd == origPwd;
        }

        // This path is taken for any other pair of types, including when the two users' PwdType
        // values differ.
        string pwdStr = "", origPwdStr = "";

        if (!string.IsNullOrEmpty(this._pwd))
        {
            pwdStr = DBHelper.DecryptSM4(this._pwd, PwdSm4Key);
        }
        if (!string.IsNullOrEmpty(user._pwd))
        {
            origPwdStr = DBHelper.DecryptSM4(user._pwd, PwdSm4Key);
        }
        // Returns true when the decrypted MD5 forms match, or when both users have no _pwd.
        return (pwdStr == "" && origPwdStr == "") || pwdStr == origPwdStr;
    }
}
