/// <summary>
/// Holds one menu entry as a business object. The id and name are stored in the base cBO's ObjId
/// and Name through MenuId and MenuName, and the other properties are plain getters and setters
/// over private fields with no checks. RefreshByDB_ copies the current MenuId into _menuId and sets
/// ExistsInDB, so the present values become the database baseline.
/// </summary>
public class MbMenu : cBO
{
    /// <summary>
    /// This is the only internal field. It keeps the id from the last RefreshByDB_, while MenuId
    /// always reads the live ObjId.
    /// </summary>
    internal int _menuId;
    private string _icon;
    private bool _valid;
    private int _ordNum;
    private int _builtIn;
    private MbMenuType _menuType;
    private string _url;
    private int _resId;
    private string _idName;
    private int _badge;
    private bool _hasAuth;
    private bool _visitor;

    /// <summary>
    /// id
    /// </summary>
    public int MenuId
    {
        get { return ObjId; }
        set { ObjId = value; }
    }
    
    /// <summary>
    /// 目录名称
    /// </summary>
    public string MenuName
    {
        get { return Name; }
        set { Name = value; }
    }
    
    /// <summary>
    /// 图标
    /// </summary>
	public string Icon
	{
		get { return _icon; }
		set { _icon = value; }
	}

    /// <summary>
    /// 有效
    /// </summary>
    public bool Valid
    {
        get { return _valid; }
        set { _valid = value; }
    }

    /// <summary>
    /// 排序号
    /// </summary>
    public int OrdNum
    {
        get { return _ordNum; }
        set { _ordNum = value; }
    }

    /// <summary>
    /// 系统内置
    /// </summary>
    public int BuiltIn
    {
        get { return _builtIn; }
        set { _builtIn = value; }
    }
    
    public MbMenuType MenuType
	{
		get { return _menuType; }
		set { _menuType = value; }
	}

    public string Url
	{
		get { return _url; }
		set { _url = value; }
	}

    /// <summary>
    /// 关联的资源id
    /// </summary>
    public int ResId
	{
        get { return _resId; }
        set { _resId = value; }
	}

    public string IdName
	{
        get { return _idName; }
        set { _idName = value; }
	}

    public int Badge
    {
        get { return _badge; }
        set { _badge = value; }
    }

    /// <summary>
    /// 该权限列表是在用户授权后生成的，而不是管理员创建的模板。
    /// 例如一个部门门户中，常用操作是从权限列表自动生成的。
    /// 在检查权限时如果对该权限授权不为 true ，则查看用户或部门或角色上是否有授权
    /// </summary>
	public bool UseAuth
	{
        // UseAuth reads and writes _hasAuth; the property and the field have different names but
        // hold the same flag.
        get { return _hasAuth; }
        set { _hasAuth = value; }
	}
    

    /// <summary>
    /// true 表示访客模式下可见，不需要登录
    /// </summary>
    public bool Visitor
    {
        get { return _visitor; }
        set { _visitor = value; }
    }

    /// <summary>
    /// 复制上次数据库读取值作为新的初始值
    /// （新建对象实例时已经有初始值是当时记录的database值，在对象存续期间值通常会发生改变，
    /// 这个方法用于复制新的初始值）
    /// </summary>
    internal override void RefreshByDB_()
    {
        _menuId = MenuId;

        ExistsInDB = true;
    }
}
