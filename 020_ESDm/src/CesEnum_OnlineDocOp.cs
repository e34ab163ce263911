/// <summary>What an online-document request asks of the online document service (ESDmOnlineRepo.CallOnlineDoc):
/// reading a document; the web's document browser asks it as WEBOP_DM_BROWSE.</summary>
public enum CesEnum_OnlineDocOp
{
    Read = 1,
    WEBOP_DM_BROWSE = Read,
}
