/// <summary>
/// 模板数据定义2.0
/// </summary>
public class ESMbField20
{
	/// <summary>
	/// Field code. It is also the key used to drop duplicate fields within one grouping.
	/// </summary>
	private int rtfId;
	/// <summary>
	/// 编码
	/// </summary>
	public int RtfId { get { return rtfId; } set { rtfId = value; } }

	private string name;
	/// <summary>
	/// 名称
	/// </summary>
	public string Name { get { return name; } set { name = value; } }

	private string title;
	/// <summary>
	/// 显示标题
	/// </summary>
	public string Title { get { return title; } set { title = value; } }

	/// <summary>
	/// Set for fields that only rules or data ranges reference. These are added to the list but are
	/// not shown.
	/// </summary>
	private bool hidden;
	/// <summary>
	/// 是否隐藏
	/// </summary>
	public bool Hidden { get { return hidden; } set { hidden = value; } }
}
