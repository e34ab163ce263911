/// <summary>
/// Response read from the service's JSON, where Errcode 0 means success; the single-string
/// constructor fills in error code 999.
/// </summary>
public class ESOnlineDocResp
{
    public int Errcode;
    public string Errmsg;
    public string OnlineReadUrl;


    public ESOnlineDocResp() { }

    public ESOnlineDocResp(string err)
    {
        this.Errcode = 999;
        this.Errmsg = err;
    }

    public ESOnlineDocResp(int errCode, string err)
    {
        this.Errcode = errCode;
        this.Errmsg = err;
    }

    public ESOnlineDocResp(int errCode, string err, string readUrl)
    {
        this.Errcode = errCode;
        this.Errmsg = err;
        this.OnlineReadUrl = readUrl;
    }
}
