/*
 * Defines WxMp, a plain data holder for one account row with public properties over private fields
 * and no logic apart from the constructor default. WxMpRepository fills it from query results and
 * writes its values back. Id_0 keeps the Id as it was loaded so that writes can carry the prior
 * key along with the current Id. The Db value is read from storage but is never written back by
 * the repository.
 */
using CLDBCommon;

public class WxMp
{
    int _Id = 0;
    public int Id
    {
        get { return this._Id; }
        set { this._Id = value; }
    }

    /// <summary>
    /// Holds the Id as last loaded or saved. WxMpRepository sets it after reading a row or
    /// inserting one, and passes it to SetFldValue next to Id.
    /// </summary>
    int _Id_0 = 0;
    public int Id_0
    {
        get { return this._Id_0; }
        set { this._Id_0 = value; }
    }

    string _Name;
    public string Name
    {
        get { return this._Name; }
        set { this._Name = value; }
    }

    int _EsAppId = 0;
    public int EsAppId
    {
        get { return this._EsAppId; }
        set { this._EsAppId = value; }
    }

    int _MpType = 0;
    public int MpType
    {
        get { return this._MpType; }
        set { this._MpType = value; }
    }

    string _WxAccount;
    public string WxAccount
    {
        get { return this._WxAccount; }
        set { this._WxAccount = value; }
    }

    string _WxAppId;
    public string WxAppId
    {
        get { return this._WxAppId; }
        set { this._WxAppId = value; }
    }

    string _WxAppSecret;
    public string WxAppSecret
    {
        get { return this._WxAppSecret; }
        set { this._WxAppSecret = value; }
    }

    string _Token;
    public string Token
    {
        get { return this._Token; }
        set { this._Token = value; }
    }

    string _EncodingAESKey;
    public string EncodingAESKey
    {
        get { return this._EncodingAESKey; }
        set { this._EncodingAESKey = value; }
    }

    string _Url;
    public string Url
    {
        get { return this._Url; }
        set { this._Url = value; }
    }

    string _DefaultReply;
    public string DefaultReply
    {
        get { return this._DefaultReply; }
        set { this._DefaultReply = value; }
    }

    string _Db;
    public string Db
    {
        get { return this._Db; }
        set { this._Db = value; }
    }

    /// <summary>
    /// 公众号类型
    /// </summary>
    public WxMp()
    {
        // New instances start with MpType 1 instead of the int default 0. GetOne_ overwrites this
        // with the stored value.
        MpType = 1;
    }
  

}
