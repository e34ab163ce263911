/*
 * Holds the system-wide parameter record: company details, fiscal-month settings, LDAP connection
 * data, UI options and feature switches. It also works from these values. CheckFileLimit turns a
 * size text such as AttLimit into bytes through ParseSizeLimit and compares a file or a byte count
 * against it. GetUsersFromLDSNew binds to LDAP with the LD* fields, collects paged results through
 * GetResp and returns them as XML. GetBIUrl picks an address from the JSON array stored in BIUrl.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using System.IO;
using System.Net;
using System.Xml;

/// <summary>
/// 对象：ESHome
/// 电脑系统参数表信息
/// </summary>
public class ESHome: BOItem 
{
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
  /// <summary>
  /// Backing field for Id; the constructor sets it to 1, and only code in the same assembly can
  /// change it afterwards.
  /// </summary>
  private int id;
  public int Id
  {
    get
    {
      return id;
    }

    internal set
    {
      id = value;
    }
  }
  //
  // Id
  // 系统表主键ID
  //


  public CESEnum_FiscalMonthInYear AcctMonthType;
  //
  // AcctMonthType
  // 财政年的月份类型 ： 当前月份，上月，年末最后一个月
  //


  public int AcctMonth;
  //
  // AcctMonth
  // 财政年的月份
  //


  public int AcctDay;
  //
  // AcctDay
  // 财政年的日部分
  //


  public int AcctTime;
  public string DBName;
  //
  // DBName
  // 数据库名
  //


  public bool DirectSql;
  //
  // DirectSql
  // 是否通过直连数据库执行SQL
  //


  public bool NFSEnable;
  public bool NFSMenuEnable;
  public bool SaveFileInNFS;
  public bool DomainUser;
  public bool AllowRoleGrp;
  public bool AllowOuter;
  //
  // AllowOuter
  // 是否允许访问外网
  //


  public bool LDEnable;
  //
  // LDEnable
  // 是否采用轻量级目录服务器（LDAP）
  //


  public string LDHost;
  //
  // LDHost
  // LDAP服务器
  //


  public int LDPort;
  //
  // LDPort
  // port
  //


  public string LDBaseDN;
  //
  // LDBaseDN
  // base dn
  //


  public string LDBindDN;
  //
  // LDBindDN
  // bind dn
  //


  public string LDPasswd;
  //
  // LDPasswd
  // bind dn's password
  //


  public string LDLoginNameProp;
  //
  // LDLoginNameProp
  // login属性名，例如cn/sAMAccountName，当验证用户登录时，使用该属性验证登录
  //


  public bool LDUidFirst;
  /// <summary>
  /// Size text made of a number followed by one unit character; CheckFileLimit uses it as the
  /// fallback limit for one kind of addType.
  /// </summary>
  public string AttLimit;
  //
  // AttLimit
  // 系统附件大小限制
  //


  public bool SmsVerify;
  //
  // SmsVerify
  // 是否短信验证
  //


  public int SmsValidPeriod;
  //
  // SmsValidPeriod
  // 短信验证码有效期,
  //


  public bool UseOtpAuth;
  public bool MultiPwd;
  public bool WfConExec;
  public bool UseFingerPrint;
  public bool RegUserEnabled;
  public bool ResetPwd;
  public bool ConsolidatedAccount;
  public bool EnableUserAutoTask;
  public bool UseBI;
  //
  // UseBI
  //
  // 使用BI分析

  public string BIUrl;
  //
  // BIUrl
  //
  // 分析URL

  public ESUiOption UiOption;
  //
  // UiOption
  // 用户界面选项
  //


  public bool HasAppTitle;
  //
  // HasAppTitle
  // application title
  //


  public string AppTitle;
  //
  // AppTitle
  // application title
  //


  public string AppWindowCaption;
  //
  // AppWindowCaption
  // 窗口标题
  //


  public string AppBackgroundImage;
  //
  // AppBackgroundImage
  // 窗口背景图片
  //


  public CESEnum_MenuStyle MenuStyle;
  //
  // MenuStyle
  // 菜单显示样式
  //


  public bool HideHead;
  public bool HideGridline;
  public bool HideEditbox;
  public bool Security;
  public string WorkSectionPromptStyle;
  private bool useSmtp;
  public bool UseSmtp
  {
    get
    {
      return useSmtp;
    }

    internal set
    {
      useSmtp = value;
    }
  }
  //
  // UseSmtp
  // 是否Smtp
  //


  public string TencentCloudId;
  public string TencentCloudKey;
  private bool useSms;
  public bool UseSms
  {
    get
    {
      return useSms;
    }

    internal set
    {
      useSms = value;
    }
  }
  //
  // UseSms
  // 是否sms
  //



  internal override void RefreshByDB_()
  {
    // Only marks the record as stored; no field is reloaded here.
    ExistsInDB = true;
  }




  /// <summary>
  /// Every string field starts as "" rather than null, so the comparisons with "" in CheckFileLimit
  /// and the string and LDAP calls below do not meet null. AcctMonth and Id both start at 1.
  /// </summary>
  public ESHome()
    : base()
  {
    hup3o4QrUvmnY2UJTO.v3t88WekKf4xKMiPM8.sUGQwyDz9hZKM();
    this.CompanyName="";
    this.Address="";
    this.Zip="";
    this.Tel="";
    this.Fax="";
    this.Email="";
    this.WebUrl="";
    this.BankName="";
    this.BankAccount="";
    this.TaxNo="";
    this.JPerson="";
    this.AcctMonth=1;
    this.DBName="";
    this.LDHost="";
    this.LDBaseDN="";
    this.LDBindDN="";
    this.LDPasswd="";
    this.LDLoginNameProp="";
    this.AttLimit="";
    this.BIUrl="";
    this.UiOption=new ESUiOption();
    this.AppTitle="";
    this.AppWindowCaption="";
    this.AppBackgroundImage="";
    this.WorkSectionPromptStyle="";
    this.TencentCloudId="";
    this.TencentCloudKey="";
    this.Id=1;
  }




  /// <summary>
  /// An empty limit means no limit, so the method returns true. A file longer than the parsed limit
  /// records error 55604 with the limit text and returns false. Any exception, such as a file that
  /// does not exist or a limit text that cannot be parsed, is passed to SetErr and also gives
  /// false.
  /// </summary>
  public bool CheckFileLimit(string fileName, string addType, string fileSizeLimit)
  {
    try
    {
      // Only for this one addType value does an empty limit fall back to AttLimit; other types
      // with no limit are not checked.
      if(addType==eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20684) && fileSizeLimit=="")
      {
        fileSizeLimit=this.AttLimit;
      }
      if(fileSizeLimit=="")
      {
        return true;
      }

      // If the text is "3" followed by the third recognised unit, this gives 3*1024*1024 = 3145728
      // bytes.
      double limitlen=ParseSizeLimit(fileSizeLimit);

      FileInfo f=new FileInfo(fileName);
      if(f.Length>limitlen)
      {
        SetErr(ResourceExternal.ErrMsg(55604,new string[] {fileSizeLimit}),CESEnum_ErrType.Customed,"");
        return false;
      }
      return true;
    }
    catch(Exception e)
    {
      SetErr(e);
      return false;
    }

  }




  private double ParseSizeLimit(string fileSizeLimit)
  {
    string unit="";
    string limitlen="";
    double limit=0;
    double lengthLimit=0;
    unit=fileSizeLimit.Substring(fileSizeLimit.Length-1);
    limitlen=fileSizeLimit.Substring(0,fileSizeLimit.Length-1);
    lengthLimit=Convert.ToDouble(limitlen);
    if(unit==eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20696))
    {
      limit=lengthLimit;
    }
    else if(unit==eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20702))
    {
      limit=lengthLimit*1024;
    }
    else if(unit==eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20708))
    {
      limit=lengthLimit*1024*1024;
    }
    else if(unit==eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20714))
    {
      limit=lengthLimit*1024*1024*1024;
    }
    else if(unit==eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20720))
    {
      limit=lengthLimit*1024*1024*1024*1024;
    }

    return limit;
  }




  /// <summary>
  /// Same rules as the file overload, but checks a size the caller already has, so it never reads
  /// the file system.
  /// </summary>
  public bool CheckFileLimit(int fileSize, string addType, string fileSizeLimit)
  {
    try
    {
      if(addType==eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20726) && fileSizeLimit=="")
      {
        fileSizeLimit=this.AttLimit;
      }
      if(fileSizeLimit=="")
      {
        return true;
      }

      double limitlen=ParseSizeLimit(fileSizeLimit);

      // The int size is widened to double before the comparison, so limits above int range still
      // compare correctly.
      if(fileSize>limitlen)
      {
        SetErr(ResourceExternal.ErrMsg(55604,new string[] {fileSizeLimit}),CESEnum_ErrType.Customed,"");
        return false;
      }
      return true;
    }
    catch(Exception e)
    {
      SetErr(e);
      return false;
    }

  }




  /// <summary>
  /// Binds with LDAP v3 and basic authentication, using LDBindDN and LDPasswd. It then searches the
  /// whole subtree under LDBaseDN with one filter, asking for 14 attributes. Errors never reach the
  /// caller. The message goes into ldapErrMessage and "" is returned, which is also the result when
  /// nothing is found.
  /// </summary>
  public string GetUsersFromLDSNew(ref string ldapErrMessage)
  {
    try
    {
      NetworkCredential credentials=new NetworkCredential(this.LDBindDN, this.LDPasswd);
      string connectionStr=String.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20738), this.LDHost, this.LDPort);
      LdapConnection connection=new LdapConnection(connectionStr);
      connection.SessionOptions.ProtocolVersion=3;
      connection.AuthType=AuthType.Basic;
      connection.Credential=credentials;
      connection.Bind();
      SearchRequest searchRequest=new SearchRequest(this.LDBaseDN, eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20756), System.DirectoryServices.Protocols.SearchScope.Subtree, new string[] {eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20842), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20854), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20880), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20888), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20898), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20930), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20938), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20962), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(20974), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21008), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21024), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21052), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21092), eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21100)});
      // GetResp returns null after a failure and has already filled ldapErrMessage, so null and an
      // empty list both end in "".
      List<SearchResponse> responseList=GetResp(connection, searchRequest, ref ldapErrMessage);

      //如果没有返回任何记录，返回空字符串
      if (responseList == null || responseList.Count == 0)
      {
        return "";
      }

      //转换成XML
      XmlDocument xd=new XmlDocument();
      XmlElement usersNode=xd.CreateElement(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21138));
      xd.AppendChild(usersNode);
      foreach (SearchResponse sresp in responseList)
      {
        // Makes one child element per directory entry, across all pages, with the distinguished
        // name stored as an attribute.
        foreach (SearchResultEntry entry in sresp.Entries)
        {
          XmlElement userNode=xd.CreateElement(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21152));
          userNode.SetAttribute(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21164), entry.DistinguishedName);
          IDictionaryEnumerator enumerator=entry.Attributes.GetEnumerator();
          while (enumerator.MoveNext())
          {
            string key=enumerator.Entry.Key.ToString();
            // Only the first value of a multi-valued attribute is kept, and the LDAP attribute
            // name becomes the XML attribute name.
            userNode.SetAttribute(key, entry.Attributes[key][0].ToString());
          }
          usersNode.AppendChild(userNode);
        }
      }

      return xd.OuterXml;
    }
    catch (LdapException e)
    {
      ldapErrMessage=String.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21172), e.ErrorCode, e.Message);
      return "";
    }
    catch (Exception e)
    {
      ldapErrMessage=e.Message;
      return "";
    }
  }




  /// <summary>
  /// Runs a paged search with 100 entries per page. The paging control is attached once and reused:
  /// each response's cookie is copied back into it so the next SendRequest fetches the following
  /// page. An empty cookie marks the last page.
  /// </summary>
  private List<SearchResponse> GetResp(LdapConnection ldapConnection, SearchRequest request, ref string ldapErrMessage)
  {
    List<SearchResponse> responseList=new List<SearchResponse>();
    SearchResponse sresp=null;
    int pageSize=100;

    try
    {
      PageResultRequestControl pageSizeControl=new PageResultRequestControl(pageSize);
      request.Controls.Add(pageSizeControl);

      while (true)
      {
        sresp=(SearchResponse)ldapConnection.SendRequest(request);
        responseList.Add(sresp);
        // The first control in the response is cast to the paging response; if that cast fails,
        // the catch below returns null.
        PageResultResponseControl pageResultControl=(PageResultResponseControl)sresp.Controls[0];
        if (pageResultControl.Cookie.Length == 0)
        {
          break;
        }
        pageSizeControl.Cookie=pageResultControl.Cookie;
      }
    }
    catch (LdapException e)
    {
      ldapErrMessage=String.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21194), e.ErrorCode, e.Message);
      // On any failure, pages already collected are dropped and null is returned instead of a
      // partial list.
      return null;
    }
    catch (Exception e)
    {
      ldapErrMessage=e.Message;
      return null;
    }

    return responseList;
  }




  /// <summary>
  /// BIUrl holds a JSON array. The URL in element 0 is the default. Each later element is checked
  /// in order, and the first whose IP property is ordinally equal to ESServerIp gives the URL. For
  /// example, with three elements where only element 2 matches, element 2's URL is returned; with
  /// no match, element 0's URL is returned. The method has no try block, so JSON or cast errors
  /// reach the caller.
  /// </summary>
  public string GetBIUrl(string ESServerIp)
  {
    string ip = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21216);
    string url = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(21242);
    string urlJson = this.BIUrl;
    JArray jsonArr = (JArray) JsonConvert.DeserializeObject(urlJson);
    string biUrl = (string) jsonArr[0][url];
    if (jsonArr.Count <= 1)
    {
      return biUrl;
    }
    for (int i = 1; i < jsonArr.Count; i++)
    {
      if (String.CompareOrdinal((string) jsonArr[i][ip], ESServerIp) == 0)
      {
        return (string) jsonArr[i][url];
      }
    }
    return biUrl;
  }
}
