/// <summary>
/// WxMpMenu holds one menu entry with no logic of its own. WxMpMenuRepository maps it to the
/// ES_WxMenu columns. WxMpId ties the entry to an account, and WxMpMenuRepository.GetAll filters on
/// it. SuperId is a parent entry's Id, and the repository's Delete uses it to remove the children
/// of a deleted entry. The internal Id_ is set to Id when a row is read, and it is sent alongside
/// Id when values are written back.
/// </summary>
public class WxMpMenu
{
    int _Id = 0;
    public int Id
    {
        get { return this._Id; }
        set { this._Id = value; }
    }

    int _Id_ = 0;
    internal int Id_
    {
        get { return this._Id_; }
        set { this._Id_ = value; }
    }

    int _WxMpId = 0;
    public int WxMpId
    {
        get { return this._WxMpId; }
        set { this._WxMpId = value; }
    }

    string _Name;
    public string Name
    {
        get { return this._Name; }
        set { this._Name = value; }
    }

    int _SuperId = 0;
    public int SuperId
    {
        get { return this._SuperId; }
        set { this._SuperId = value; }
    }

    CESEnum_MpMenuType _MenuType;
    public CESEnum_MpMenuType MenuType
    {
        get { return this._MenuType; }
        set { this._MenuType = value; }
    }

    int _LinkObjId = 0;
    public int LinkObjId
    {
        get { return this._LinkObjId; }
        set { this._LinkObjId = value; }
    }

    string _LinkObjName;
    public string LinkObjName
    {
        get { return this._LinkObjName; }
        set { this._LinkObjName = value; }
    }

    string _LinkUrl;
    public string LinkUrl
    {
        get { return this._LinkUrl; }
        set { this._LinkUrl = value; }
    }

    int _OrderNo = 0;
    public int OrderNo
    {
        get { return this._OrderNo; }
        set { this._OrderNo = value; }
    }

    int _Level = 0;
    public int Level
    {
        get { return this._Level; }
        set { this._Level = value; }
    }
}
