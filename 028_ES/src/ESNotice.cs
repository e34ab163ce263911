/// <summary>
/// Notice record with app, type, text and target ids. RefreshByDB_ marks it as stored and copies Id
/// into _id_.
/// </summary>
public class ESNotice : BOItem
{
    public string Id { get; internal set; }
    internal string _id_ = "";
    public int AppId;
    public CESEnum_NoticeType NoticeType;
    public string Title="";
    public string Content="";
    public string DB="";
    public string RcId="";
    public string RtId="";
    public int ValidDates;

    public ESNotice()
    {
        Id = "";
    }
    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
        _id_ = Id;
    }
}
