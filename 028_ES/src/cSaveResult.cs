/// <summary>
/// Two plain data holders: cSaveResult keeps seven string fields describing a save, and cOpenResult
/// keeps values describing an open, such as file, workflow and lock state.
/// </summary>
public class cSaveResult
{
    public string fldsHasAutoId = "";
    public string sPrompt = "";
    public string OpenIds = "";
    public string newNormalWiIds = "";
    public string OpenWordFiles = "";
    public string ReSaveRcIds = "";
    public string BigTableHasAutoId = "";
    /// <summary>
    /// Resets every field to empty rather than null, the same as the initializers, so one instance
    /// can be reused.
    /// </summary>
    public void clear()
    {
        this.fldsHasAutoId = "";
        this.sPrompt = "";
        this.OpenIds = "";
        this.newNormalWiIds = "";
        this.OpenWordFiles = "";
        this.ReSaveRcIds = "";
        this.BigTableHasAutoId = "";
    }

}
/// <summary>
/// Strings start empty, while the bool and int fields start as false and 0, and openTime starts as
/// DateTime.MinValue.
/// </summary>
public class cOpenResult
{
    public bool withFile;
    public string fileName = "";
    public string rtId = "";
    public string desc = "";
    public string kk = "";
    public int wftId;
    public string wftName = "";
    public string piId = "";
    public bool wiIsTempSaved;
    public int isFirst;
    public bool logoutAfterCommit;
    public bool saveRetData;
    public string lockFlds = "";
    public string hideFlds = "";
    public bool taskReadOnly;
    public bool nfsErr;
    public bool locked;
    public System.DateTime openTime;
    public string changedFlds = "";

}
