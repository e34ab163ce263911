/// <summary>
/// Holds per-user display settings for to-do ordering and paging, done work items, the primary and
/// assistant panels, the shown home sections and the date, tree and picture objects. The
/// constructor sets only the non-zero defaults, so every field it skips starts at zero, false, null
/// or its enum's zero member.
/// </summary>
public class ESUiOption {
    public int TodoOrderBy;
    public int TodoOrd;
    public bool MultiPage;
    public int PageSize;
    public CESEnum_ShowDoneWi ShowDoneWi;
    public CESEnum_TimeUnit WiDateUnit;
    public int WiDateNum;
    public bool AdminDisplayAssistant;
    public string PrimaryTitle;
    public CESEnum_UserContentType PrimaryContentType;
    public int PrimaryContent;
    public string AssistantTitle;
    public CESEnum_UserContentType AssistantContentType;
    public int AssistantContent;
    public bool ShowRecentUse;
    public bool ShowTodo;
    public bool ShowDoing;
    public ESUiOption() {
        TodoOrd = 1;
        MultiPage = true;
        PageSize = 50;
        // With WiDateNum set to 1 below, the default work-item date span is one tuDay.
        WiDateUnit = CESEnum_TimeUnit.tuDay;
        WiDateNum = 1;
        AdminDisplayAssistant = true;
        PrimaryTitle = "";
        AssistantTitle = "";
        ShowRecentUse = true;
        ShowTodo = true;
        ShowDoing = true;
        UseDateObj = true;
        UseTreeObj = true;
        UsePicObj = true;
    }
    public int ShowOffLineFillIn;
    public CESEnum_MbFirstPage MbFirstPage;
    public bool UseDateObj;
    public bool UseTreeObj;
    public bool UsePicObj;
}
