using System;
using CLDBCommon;

/// <summary>
/// 微应用信息
/// </summary>
public class WxApp_
{
	#region 字段
	/// <summary>
	/// _Id0 is kept apart from _Id. Only SetKeyValue sets it; assigning Id leaves it unchanged.
	/// </summary>
	private int _Id0;
	private int _Id;
	private int _AppId;
	private string _Db;
	private string _CorpId;
	private int _AgentId;
	private string _WxAppName;
	private string _Secret;
	private string _AdminSecret;
	private string _Token;
	private string _EncodingAESKey;
	private int _CustomMenu;
	private string _RedirectDomain;
	private string _Url;
	private Boolean _ScanLogin;
	private int _AppType;
	private DateTime _UpdTime;
	#endregion
	#region 属性
	public Boolean Existing
	{
		// Depends on Id, not Id0, so a record whose Id is 0 counts as not existing.
		get { return (Id != 0); }
	}

	public int Id0
	{
		get { return _Id0; }
	}
	public void SetKeyValue(int id)
	{
		_Id0 = id;
	}
	/// <summary>
	///Id
	/// </summary>
	public int Id
	{
		get { return _Id; }
		set { _Id = value; }
	}
	/// <summary>
	///微应用ID
	/// </summary>
	public int AppId
	{
		get { return _AppId; }
		set { _AppId = value; }
	}
	/// <summary>
	///数据库连接
	/// </summary>
	public string Db
	{
		get { return _Db; }
		set { _Db = value; }
	}
	/// <summary>
	///企业ID
	/// </summary>
	public string CorpId
	{
		get { return _CorpId; }
		set { _CorpId = value; }
	}
	/// <summary>
	///企业微应用ID
	/// </summary>
	public int AgentId
	{
		get { return _AgentId; }
		set { _AgentId = value; }
	}
	/// <summary>
	///企微微应用名称
	/// </summary>
	public string WxAppName
	{
		get { return _WxAppName; }
		set { _WxAppName = value; }
	}
	/// <summary>
	///Secret
	/// </summary>
	public string Secret
	{
		get { return _Secret; }
		set { _Secret = value; }
	}
	/// <summary>
	///管理Secret
	/// </summary>
	public string AdminSecret
	{
		get { return _AdminSecret; }
		set { _AdminSecret = value; }
	}
	/// <summary>
	///Token
	/// </summary>
	public string Token
	{
		get { return _Token; }
		set { _Token = value; }
	}
	/// <summary>
	///EncodingAESKey
	/// </summary>
	public string EncodingAESKey
	{
		get { return _EncodingAESKey; }
		set { _EncodingAESKey = value; }
	}
	/// <summary>
	///是否有自定义菜单;0-无;1-有
	/// </summary>
	public int CustomMenu
	{
		get { return _CustomMenu; }
		set { _CustomMenu = value; }
	}
	/// <summary>
	///重定向域名
	/// </summary>
	public string RedirectDomain
	{
		get { return _RedirectDomain; }
		set { _RedirectDomain = value; }
	}
	/// <summary>
	///URL;对于web类型的应用，需要对应页面的URL
	/// </summary>
	public string Url
	{
		get { return _Url; }
		set { _Url = value; }
	}
	/// <summary>
	///扫码登录使用
	/// </summary>
	public Boolean ScanLogin
	{
		get { return _ScanLogin; }
		set { _ScanLogin = value; }
	}
	/// <summary>
	///应用类型; 0-网页应用; 1-CS应用
	/// </summary>
	public int AppType
	{
		get { return _AppType; }
		set { _AppType = value; }
	}
	/// <summary>
	///更新时间
	/// </summary>
	public DateTime UpdTime
	{
		get { return _UpdTime; }
		set { _UpdTime = value; }
	}
	#endregion

	#region 属性  
	/// <summary>
	/// Starts as "" and changes only through SetText; Text has no setter.
	/// </summary>
	string _text = "";
	public string Text
	{
		get { return _text; }
	}
	public void SetText(string s)
	{
		_text = s;
	}
	#endregion
}
