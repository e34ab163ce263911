using CLDBCommon;

/// <summary>
/// 设置用户必需得信息
/// </summary>
public class ESUiOption
{
    /// <summary>
    /// 待办排序方式
    /// </summary>
    public int TodoOrderBy;

    private bool _SynLogin  = false;
    private bool _ExitOnNewLogin = false;

    public ESUiOption()
    {
    }

    /// <summary>
    /// True only when DirLogoPath is neither null nor empty.
    /// </summary>
    public bool HasDirLogo
    {
        get
        {
            return !string.IsNullOrEmpty(DirLogoPath);
        }
    }

   /// <summary>
    /// 登录后是否需要同步到CoOA
    /// </summary>
    public bool SynLogin
    {
        get
        {
            return _SynLogin;
        }
        set
        {
            _SynLogin = value;
        }
    }

    /// <summary>
    /// 收到异地登录则退出
    /// </summary>
    public bool ExitOnNewLogin
    {
        get
        {
            return _ExitOnNewLogin;
        }
        set
        {
            _ExitOnNewLogin = value;
        }
    }

    /// <summary>
    /// 待办事项排序瘼式
    /// </summary>
    public int TodoOrd = 1;

    /// <summary>
    /// Has no initializer, so it starts as the enum's zero value.
    /// </summary>
    public CESEnum_ShowDoneWi ShowDoneWi;

    /// <summary>
    /// 使用多页显示
    /// </summary>
    public bool MultiPage = true;

    /// <summary>
    /// 多页显示时，每页的记录显示点数
    /// </summary>
    public int PageSize = 50;

    /// <summary>
    /// 显示全部时间单位
    /// </summary>
    public CESEnum_TimeUnit WiDateUnit = CESEnum_TimeUnit.tuDay;

    /// <summary>
    /// 显示全部时间单位的个数
    /// </summary>
    public int WiDateNum = 1;

    /// <summary>
    /// 管理员显示助理的记录
    /// </summary>
    public bool AdminDisplayAssistant = true;

    /// <summary>
    /// The content type is paired with its content value and its title. The title defaults to empty
    /// rather than null.
    /// </summary>
    public CESEnum_UserContentType PrimaryContentType;
    public int PrimaryContent;
    public string PrimaryTitle = "";
    /// <summary>
    /// The assistant content uses the same layout as the primary content.
    /// </summary>
    public CESEnum_UserContentType AssistantContentType;
    public int AssistantContent;
    public string AssistantTitle = "";

    /// <summary>
    /// 显示最近办理菜单
    /// </summary>
    public bool ShowRecentUse = true;

    /// <summary>
    /// 最近办理菜单显示的个数
    /// </summary>
    public int RecentUseNum = 10;

    /// <summary>
    /// 显示待办窗口
    /// </summary>
    public bool ShowTodo = true;

    /// <summary>
    /// 显示底稿窗口
    /// </summary>
    public bool ShowDoing = true;

    /// <summary>
    /// 使用日期对象
    /// </summary>
    public bool UseDateObj = true;

    /// <summary>
    /// 使用树对象
    /// </summary>
    public bool UseTreeObj = true;

    /// <summary>
    /// 使用图表对象
    /// </summary>
    public bool UsePicObj = true;

    public string GridStyle = "";

    /// <summary>
    /// Left at the default of 0 unless set elsewhere.
    /// </summary>
    public int ShowOffLineFillIn;
    public string DirLogoPath = "";

    public bool CloseBookAutoRefresh = true;
    public CESEnum_MbFirstPage MbFirstPage;

    /// <summary>
    /// DftBanner defaults to 0 and DftRtId to an empty string, never null.
    /// </summary>
    public int DftBanner;
    public string DftRtId = "";
}
