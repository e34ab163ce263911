/// <summary>
/// Holds one log entry as a plain set of properties with no logic beyond get and set. The
/// convenience constructor fills only the function name, description, application number, log type
/// and SQL text, and converts the two enum arguments to their integer values; every other field
/// keeps its default. ESLogRepo.SetBO_ reads LogType, FuncName, OpDesc, RtId, RcId, WiId and
/// SqlStmt from an item. It takes the session, user, machine and time values from the connection
/// instead.
/// </summary>
public class ESLogItem
{

    /// <summary>
    /// ESLogRepo.Add does not send this value; it generates a fresh id itself and writes it
    /// straight into the LogId column.
    /// </summary>
    private string logId;
    private int logType;
    /// <summary>
    /// ESLogRepo stamps the OpTime column with the current time when saving, so a value set here
    /// does not reach the stored row.
    /// </summary>
    private System.DateTime opTime;
    
    /// <summary>
    /// ESLogRepo fills the session, user, computer, IP, agent and application number columns from
    /// the connection's login and client info, not from these fields.
    /// </summary>
    private string sesId;
    
    private string userId;
    private string userLogin;
    private string userName;
    
    private string computer;
    private string ip;
    
    private string funcName;
    /// <summary>
    /// Must not be null when the item is saved, because ESLogRepo reads its Length. Text beyond
    /// 2000 characters is cut off there, and the shortened text is written back into this property.
    /// </summary>
    private string opDesc;
    
    private string rtId;
    private string rtName;
    
    private string rcId;
    private string wiId;
    
    private int appNo;
    private string appName;
    
    private string agentId;
    private string agentLogin;
    private string agentName;
    
    private int yy;
    private int mm;
    private int dd;
    
    /// <summary>
    /// ESLogRepo stores null or empty text as a database null; any other text is stored as given.
    /// </summary>
    private string sqlStmt;
    private string loginTypeDesc;
    
    public string LogId
    {
        get
        {
            return logId;
        }
        set
        {
            logId = value;
        }
    }
    
    public int LogType
    {
        get
        {
            return logType;
        }
        set
        {
            logType = value;
        }
    }
    
    public System.DateTime OpTime
    {
        get
        {
            return opTime;
        }
        set
        {
            opTime = value;
        }
    }
    
    public string SesId
    {
        get
        {
            return sesId;
        }
        set
        {
            sesId = value;
        }
    }
    
    public string UserId
    {
        get
        {
            return userId;
        }
        set
        {
            userId = value;
        }
    }
    
    public string UserLogin
    {
        get
        {
            return userLogin;
        }
        set
        {
            userLogin = value;
        }
    }
    
    public string UserName
    {
        get
        {
            return userName;
        }
        set
        {
            userName = value;
        }
    }
    
    public string Computer
    {
        get
        {
            return computer;
        }
        set
        {
            computer = value;
        }
    }
    
    public string Ip
    {
        get
        {
            return ip;
        }
        set
        {
            ip = value;
        }
    }
    
    public string FuncName
    {
        get
        {
            return funcName;
        }
        set
        {
            funcName = value;
        }
    }
    
    public string OpDesc
    {
        get
        {
            return opDesc;
        }
        set
        {
            opDesc = value;
        }
    }
    
    public string RtId
    {
        get
        {
            return rtId;
        }
        set
        {
            rtId = value;
        }
    }
    
    public string RtName
    {
        get
        {
            return rtName;
        }
        set
        {
            rtName = value;
        }
    }
    
    public string RcId
    {
        get
        {
            return rcId;
        }
        set
        {
            rcId = value;
        }
    }
    
    public string WiId
    {
        get
        {
            return wiId;
        }
        set
        {
            wiId = value;
        }
    }
    
    public int AppNo
    {
        get
        {
            return appNo;
        }
        set
        {
            appNo = value;
        }
    }
    
    public string AppName
    {
        get
        {
            return appName;
        }
        set
        {
            appName = value;
        }
    }
    
    public string AgentId
    {
        get
        {
            return agentId;
        }
        set
        {
            agentId = value;
        }
    }
    
    public string AgentLogin
    {
        get
        {
            return agentLogin;
        }
        set
        {
            agentLogin = value;
        }
    }
    
    public string AgentName
    {
        get
        {
            return agentName;
        }
        set
        {
            agentName = value;
        }
    }
    
    public int YY
    {
        get
        {
            return yy;
        }
        set
        {
            yy = value;
        }
    }
    
    public int MM
    {
        get
        {
            return mm;
        }
        set
        {
            mm = value;
        }
    }
    
    public int DD
    {
        get
        {
            return dd;
        }
        set
        {
            dd = value;
        }
    }
    
    public string SqlStmt
    {
        get
        {
            return sqlStmt;
        }
        set
        {
            sqlStmt = value;
        }
    }
    
    public string LoginTypeDesc
    {
        get
        {
            return loginTypeDesc;
        }
        set
        {
            loginTypeDesc = value;
        }
    }
    
    /// <summary>
    /// Enum arguments are stored as their integer values. With only the two strings given, the item
    /// is an ExcelClient user-operation entry with empty SQL text, which ESLogRepo saves as null.
    /// </summary>
    public ESLogItem(string funcName_, string opDesc_,      // 操作功能,操作描述
                     CESEnum_AppNo appNo_ = CESEnum_AppNo.ExcelClient, 
                     CESEnum_LogType logType_ = CESEnum_LogType.UserOperation, 
                     string sqlStmt_ = "")
    {
        FuncName = funcName_;
        OpDesc = opDesc_;
        AppNo = (int)appNo_;
        LogType = (int)logType_;
        SqlStmt = sqlStmt_;
    }
    
    /// <summary>
    /// Leaves every string null, so OpDesc must be set before the item goes to ESLogRepo.Add.
    /// </summary>
    public ESLogItem()
    {
    }
}
