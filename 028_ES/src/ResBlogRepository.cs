/*
 * Defines BlogType and ResBlog, a BOItem holding one resource entry: id, kind, titles, image,
 * order number, type, url and body. _ResId_0 keeps the id as last synced with the database, and
 * RefreshByDB_ sets it together with ExistsInDB.
 */
using CLDBCommon;

/// <summary>
/// Web and Outerlink share the value 1, so code comparing or parsing these values cannot tell them
/// apart. Function continues at 2, Template at 3 and NewsPaper at 4.
/// </summary>
public enum BlogType { InnerLink = 0, Web = 1, Outerlink = 1, Function, Template, NewsPaper }
public class ResBlog : BOItem
{
    /// <summary>
    /// Internal so code in the same assembly can read the id as last synced with the database.
    /// </summary>
    internal int _ResId_0;
    private int _ResId;
    private string _Kind;
    private string _Title;
    private string _SubTitle;
    private string _Img;
    private int _OrdNum;
    private BlogType _ResType;
    private string _Url;
    private string _Body;
    public int ResId
    {
        get
        {
            return this._ResId;
        }
        set
        {
            this._ResId = value;
        }
    }
    public string Kind
    {
        get
        {
            return this._Kind;
        }
        set
        {
            this._Kind = value;
        }
    }
    public string Title
    {
        get
        {
            return this._Title;
        }
        set
        {
            this._Title = value;
        }
    }
    public string SubTitle
    {
        get
        {
            return this._SubTitle;
        }
        set
        {
            this._SubTitle = value;
        }
    }
    public string Img
    {
        get
        {
            return this._Img;
        }
        set
        {
            this._Img = value;
        }
    }
    public int OrdNum
    {
        get
        {
            return this._OrdNum;
        }
        set
        {
            this._OrdNum = value;
        }
    }
    public BlogType ResType
    {
        get
        {
            return this._ResType;
        }
        set
        {
            this._ResType = value;
        }
    }
    public string Url
    {
        get
        {
            return this._Url;
        }
        set
        {
            this._Url = value;
        }
    }
    public string Body
    {
        get
        {
            return this._Body;
        }
        set
        {
            this._Body = value;
        }
    }

    /// <summary>
    /// Records the current id as the synced one and marks the item as stored.
    /// </summary>
    internal override void RefreshByDB_()
    {
        this._ResId_0 = this.ResId;
        this.ExistsInDB = true;
    }
}
