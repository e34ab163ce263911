using System.Diagnostics.Eventing;
using System.Security.Authentication;
using System.Xml.Serialization;
using Newtonsoft.Json;


using System.Linq.Expressions;
using System.Net.NetworkInformation;
using System.Security.Policy;
using System.Security;
using System.Web;
using System.DirectoryServices.Protocols;
using System.DirectoryServices;
using System.Runtime.Versioning;
using System.Security.Cryptography;
using CLDBCommon;
using System.Web.Services.Description;
using System.Web.UI;

#if DUPLICATE_COPY // 028_ES/src/ESUiOption.cs is the fuller copy
/// <summary>
/// User interface options for the to-do list, paging, home panels, mobile start page and login
/// behaviour.
/// </summary>
public class ESUiOption
{
    public int TodoOrderBy;

    public int TodoOrd;

    public bool MultiPage;

    /// <summary>
    /// Rows per page, used when MultiPage is set.
    /// </summary>
    public int PageSize;

    public CESEnum_ShowDoneWi ShowDoneWi;

    public CESEnum_TimeUnit WiDateUnit;

    /// <summary>
    /// Combined with WiDateUnit to give the time span of items shown. For example, 3 with a month
    /// unit means three months.
    /// </summary>
    public int WiDateNum;

    public bool AdminDisplayAssistant;

    public string PrimaryTitle;

    public CESEnum_UserContentType PrimaryContentType;

    /// <summary>
    /// Its meaning depends on PrimaryContentType. AssistantContent and AssistantContentType follow
    /// the same rule.
    /// </summary>
    public int PrimaryContent;

    public string AssistantTitle;

    public CESEnum_UserContentType AssistantContentType;

    public int AssistantContent;

    public bool ShowRecentUse;

    public int RecentUseNum;

    public bool ShowTodo;

    public bool ShowDoing;

    public int ShowOffLineFillIn;

    public CESEnum_MbFirstPage MbFirstPage;

    public bool UseDateObj;

    public bool UseTreeObj;

    public bool UsePicObj;

    public string GridStyle;

    public string DirLogoPath;

    public bool CloseBookAutoRefresh;

    /// <summary>
    /// An auto-property; the m_bSynLogin field below is separate and is not read through it.
    /// </summary>
    public bool SynLogin
    {
        get;
        set;
    }

    public bool ExitOnNewLogin
    {
        get;
        set;
    }

    public int DftBanner;

    public string DftRtId;

    private bool m_bSynLogin;

    private bool m_bHasDirLogo;

    /// <summary>
    /// Read-only. It reflects m_bHasDirLogo, which is set elsewhere in this class.
    /// </summary>
    public bool HasDirLogo
    {
        get
        {
            return this.m_bHasDirLogo;
        }
    }
}
#endif

/// <summary>
/// Company-wide settings record: contact data, fiscal year start, LDAP, SMS and e-mail
/// verification, and UI options.
/// </summary>
public class ESHome : BOItem
{
    /// <summary>
    /// Only this assembly can assign the id.
    /// </summary>
    public int Id
    {
        get;
        internal set;
    }

    public string CompanyName;

    public string Address;

    public string Zip;

    public string Tel;

    public string Fax;

    public string Email;

    public string WebUrl;

    public string BankName;

    public string BankAccount;

    public string TaxNo;

    public string JPerson;

    public CESEnum_FiscalMonthInYear AcctMonthType;

    /// <summary>
    /// AcctMonth, AcctDay and AcctTime give the start point of the fiscal year, interpreted through
    /// AcctMonthType.
    /// </summary>
    public int AcctMonth;

    public int AcctDay;

    public int AcctTime;

    public string DBName;

    public bool DirectSql;

    public bool NFSEnable;

    public bool NFSMenuEnable;

    /// <summary>The free space the file server keeps on its disks.</summary>
    public long NFSFixedLeastFreeSpace;

    public bool SaveFileInNFS;

    public bool DomainUser;

    public bool AllowRoleGrp;

    public bool AllowOuter;

    /// <summary>
    /// The LD fields configure LDAP login: host, port, base and bind DN, bind password, login
    /// attribute and search filter.
    /// </summary>
    public bool LDEnable;

    public string LDHost;

    public int LDPort;

    public string LDBaseDN;

    public string LDBindDN;

    /// <summary>
    /// Holds a bind credential, so keep it out of logs and serialized output.
    /// </summary>
    public string LDPasswd;

    public string LDLoginNameProp;

    public bool LDUidFirst;

    public string LDFilter;

    public string AttLimit;

    /// <summary>
    /// Set only inside this assembly; other code can read it but not change it.
    /// </summary>
    public bool UseSmtp
    {
        get;
        internal set;
    }

    public bool UseSms
    {
        get;
        internal set;
    }

    public bool SmsLogin
    {
        get;
        set;
    }

    public bool SmsVerify;

    /// <summary>
    /// How long an SMS code stays valid. EmailValidPeriod plays the same role for e-mail codes.
    /// </summary>
    public int SmsValidPeriod;

    public bool EmailVerify;

    public int EmailValidPeriod;

    public bool UseOtpAuth;

    public bool MultiPwd;

    public bool WfConExec;

    public bool UseFingerPrint;

    public bool RegUserEnabled;

    public bool ResetPwd;

    public bool ConsolidatedAccount;

    public bool MaintainUser;

    public bool EnableUserAutoTask;

    public bool TmpFirst;

    public bool TodoShowTmpClass;

    public bool UseBI;

    public string BIUrl;

    public string WebSetting;

    public bool UseNotice;

    public bool WaterMarkingUseforWeb;

    public bool AdminCantViewLog;

    public bool AdminCantDelLog;

    public string ESWebUrl;

    public ESUiOption UiOption;

    public bool HasAppTitle;

    public bool ShowAppTitle;

    public string AppTitle;

    public string AppWindowCaption;

    public string AppBackgroundImage;

    public CESEnum_MenuStyle MenuStyle;

    public bool HideHead;

    public bool HideGridline;

    public bool HideEditbox;

    public bool Security;

    public string WorkSectionPromptStyle;

    public bool FillCaseOpenPrompt;

    public bool ExecRulePrompt;

    public string TencentCloudId;

    /// <summary>
    /// Holds a service credential and needs the same care as LDPasswd.
    /// </summary>
    public string TencentCloudKey;

    public bool UseSync;

    public CESEnum_SyncRole SyncRole;

    /// <summary>
    /// These backing fields are separate from the auto-properties above and are not read by them.
    /// </summary>
    private int m_iId;

    private bool m_bUseSmtp;

    private bool m_bUseSms;

    private bool m_bSmsLogin;

    /// <summary>
    /// Whether a file of fileSize bytes may be added: against fileSizeLimit, or for a link field ("Link") without
    /// one against AttLimit. A limit is a number of bytes, or of kilobytes or megabytes with a K or M after it;
    /// none means no limit.
    /// </summary>
    public bool CheckFileLimit(int fileSize, string addType, string fileSizeLimit)
    {
        if (addType == "Link" && string.IsNullOrEmpty(fileSizeLimit)) fileSizeLimit = AttLimit;
        if (string.IsNullOrEmpty(fileSizeLimit)) return true;
        string s = fileSizeLimit.Trim().ToUpper().TrimEnd('B');
        double unit = s.EndsWith("K") ? 1024 : s.EndsWith("M") ? 1024 * 1024 : 1;
        double limit = double.Parse(s.TrimEnd('K', 'M')) * unit;
        if (fileSize <= limit) return true;
        SetErr(ResourceExternal.ErrMsg(55604, new string[] { fileSizeLimit }), CESEnum_ErrType.Customed, "");
        return false;
    }

    /// <summary>The BI site's address: BIUrl holds a JSON list of entries with a BIUrl, the first of which is used.</summary>
    public string GetBIUrl(string server)
    {
        if (string.IsNullOrEmpty(BIUrl)) return "";
        Newtonsoft.Json.Linq.JArray a = Newtonsoft.Json.Linq.JArray.Parse(BIUrl);
        return a.Count == 0 ? "" : (string)a[0]["BIUrl"];
    }
    /// <summary>
    /// The directory's entries (LDHost:LDPort under LDBaseDN, bound as LDBindDN) that match filter, else LDFilter, else
    /// every person, as XML: under the root an element per entry with its DN and its attributes (the first value each,
    /// names in lower case); "" with ldapErrMessage set on an error.
    /// </summary>
    public string GetUsersFromLDSNew(ref string ldapErrMessage, string filter = null)
    {
        return SearchLdap(ref ldapErrMessage, filter, false);
    }

    /// <summary>As GetUsersFromLDSNew, bound anonymously (for a directory that lets anyone read it); ldapErrMessage is "1" when no directory is set.</summary>
    public string GetUsersFromLDSNew2(ref string ldapErrMessage, string filter = null)
    {
        if (string.IsNullOrEmpty(LDHost))
        {
            ldapErrMessage = "1";
            return "";
        }
        return SearchLdap(ref ldapErrMessage, filter, true);
    }

    private string SearchLdap(ref string ldapErrMessage, string filter, bool anonymous)
    {
        ldapErrMessage = "";
        Novell.Directory.Ldap.LdapConnection conn = new Novell.Directory.Ldap.LdapConnection();
        try
        {
            conn.Connect(LDHost, LDPort == 0 ? 389 : LDPort);
            conn.Bind(Novell.Directory.Ldap.LdapConnection.Ldap_V3, anonymous ? "" : LDBindDN, anonymous ? "" : LDPasswd);
            if (string.IsNullOrEmpty(filter)) filter = string.IsNullOrEmpty(LDFilter) ? "(objectClass=person)" : LDFilter;
            Novell.Directory.Ldap.LdapSearchResults results = conn.Search(LDBaseDN, Novell.Directory.Ldap.LdapConnection.SCOPE_SUB, filter, null, false);
            System.Xml.XmlDocument xd = new System.Xml.XmlDocument();
            System.Xml.XmlElement root = (System.Xml.XmlElement)xd.AppendChild(xd.CreateElement("users"));
            while (results.hasMore())
            {
                Novell.Directory.Ldap.LdapEntry entry = results.next();
                System.Xml.XmlElement user = (System.Xml.XmlElement)root.AppendChild(xd.CreateElement("user"));
                user.SetAttribute("DN", entry.DN);
                foreach (Novell.Directory.Ldap.LdapAttribute a in entry.getAttributeSet())
                {
                    user.SetAttribute(a.Name.ToLowerInvariant(), a.StringValue);
                }
            }
            return root.HasChildNodes ? xd.OuterXml : "";
        }
        catch (Novell.Directory.Ldap.LdapException e)
        {
            ldapErrMessage = e.ResultCode + ": " + e.Message;
            return "";
        }
        catch (Exception e)
        {
            ldapErrMessage = e.Message;
            return "";
        }
        finally
        {
            try
            {
                if (conn.Connected) conn.Disconnect();
            }
            catch (NullReferenceException)
            {
                // The library's Disconnect races its reader thread, which ends as the server closes on the unbind.
            }
        }
    }
}
