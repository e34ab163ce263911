/// <summary>
/// Typed BOList of ESNotice items with no added behavior.
/// </summary>
public class ESNoticeList : BOList<ESNotice>
{
    public ESNoticeList()
    {
    }
}
