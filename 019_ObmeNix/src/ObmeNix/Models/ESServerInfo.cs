/*
 * Holds the server, default database and logging settings edited on a configuration form. The
 * constructor loads every value through WebUtility.ReadSetting, the Required attributes drive form
 * validation, and RecordSettings writes the values back under the same keys. The plain password is
 * never loaded: only the encrypted form is read and stored, so DBUserPwd starts null on every
 * instance.
 */
using System.ComponentModel.DataAnnotations;

namespace ObmeNix.Models
{
  public class ESServerInfo
  {
    /// <summary>
    /// Created in the constructor and exposed only through the read-only err property.
    /// </summary>
    private CESError m_err;
    string  m_Server;
    int m_Port;
    string  m_Db;
    string  m_Host;
    string  m_DBServer;
    string  m_DBUser;
    string  m_DBUserPwd;
    string  m_DBUserPwdEncryped;
    string  m_WriteLog;

    [Required(ErrorMessage = "必须指定服务器 ip 地址或域名")]
    public string  Server 
    {
      get { return m_Server; }
      set { m_Server = value; }
    }

    [Required(ErrorMessage = "必须指定端口号")]
    public int Port
    {
      get { return m_Port; }
      set { m_Port = value; }
    }

    [Required(ErrorMessage = "必须指定默认的应用系统")]
    public string Db
    {
      get { return m_Db; }
      set { m_Db = value; }
    }

    [Required(ErrorMessage = "必须输入此网站的外网 ip 地址，这是配置微信企业号时所必须的")]
    public string Host
    {
      get { return m_Host; }
      set { m_Host = value; }
    }

    [Required(ErrorMessage = "必须指定数据库服务器")]
    public string DBServer
    {
      get { return m_DBServer; }
      set { m_DBServer = value; }
    }

    [Required(ErrorMessage = "必须指定数据库登录名")]
    public string DBUser
    {
      get { return m_DBUser; }
      set { m_DBUser = value; }
    }

    [Required(ErrorMessage = "必须指定数据库登录密码")]
    public string DBUserPwd
    {
      get { return m_DBUserPwd; }
      set { m_DBUserPwd = value; }
    }

    public string DBUserPwdEncryped
    {
      get { return m_DBUserPwdEncryped; }
      set { m_DBUserPwdEncryped = value; }
    }

    public string WriteLog
    {
      get { return m_WriteLog; }
      set { m_WriteLog = value; }
    }

    public CESError err
    {
      get { return m_err; }
    }

    public bool TestConnect()
    {
      return true;
    }

    /// <summary>
    /// The four database and logging keys are written only when DBServer is non-empty, so saving
    /// with a blank database server keeps the previously stored values for those keys.
    /// </summary>
    public void RecordSettings()
    {
      WebUtility.WriteSetting("server", Server);
      WebUtility.WriteSetting("port", Port.ToString());
      WebUtility.WriteSetting("db", Db);
      WebUtility.WriteSetting("host", Host);

      if( !string.IsNullOrEmpty(DBServer))
      {
        WebUtility.WriteSetting("DBServer", DBServer);
        WebUtility.WriteSetting("dbUser", DBUser);
        WebUtility.WriteSetting("dbUserPwdEncryped", DBUserPwdEncryped);
        WebUtility.WriteSetting("WriteLog", WriteLog);
      }
    }

    /// <summary>
    /// Loads the stored settings at construction, so every new instance starts from the saved
    /// values.
    /// </summary>
    public ESServerInfo()
    {
      m_err = new CESError();
      GetSettings();
    }

    private void GetSettings()
    {
      Server = WebUtility.ReadSetting("server", "");
      Db = WebUtility.ReadSetting("db", "");
      Host = WebUtility.ReadSetting("host", "");
      // Port is read as text and parsed below; a missing key yields 7777.
      string strPort = WebUtility.ReadSetting("port", "7777");
      DBServer = WebUtility.ReadSetting("DBServer", "");
      DBUser = WebUtility.ReadSetting("dbUser", "");
      DBUserPwdEncryped = WebUtility.ReadSetting("dbUserPwdEncryped", "");
      DBUserPwd = null;
      // Defaults to no; Log.log writes only when the WriteLog value it reads is exactly yes.
      WriteLog = WebUtility.ReadSetting("WriteLog", "no");
      int port = 7777;
      // TryParse sets port to 0 on failure, so the default is restored here; a stored value such
      // as abc ends as 7777.
      if (!int.TryParse(strPort, out port))
        port = 7777;
      Port = port;
    }
  }
}
