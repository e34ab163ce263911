using System.Collections.Generic;

/// <summary>
/// 模板数据定义2.0
/// </summary>
public class ESMbTable20
{
	private string rtId;
	/// <summary>
	/// 档案编码
	/// </summary>
	public string RtId { get { return rtId; } set { rtId = value; } }

	private int rttId;
	/// <summary>
	/// 档案分组编码
	/// </summary>
	public int RttId { get { return rttId; } set { rttId = value; } }

	private string title;
	/// <summary>
	/// 档案分组标题
	/// </summary>
	public string Title { get { return title; } set { title = value; } }

	/// <summary>
	/// Read from the Style column of the first row seen for the group.
	/// </summary>
	private int style;
	/// <summary>
	/// 分组类型：1为字段相同，0为字段不同的方式
	/// </summary>
	public int Style { get { return style; } set { style = value; } }

	/// <summary>
	/// Null until filled. Groups built by ESMbTables20 always get a list, even if it is empty.
	/// </summary>
	private List<ESMbField20> fields;
	/// <summary>
	/// 档案字段列表
	/// </summary>
	public List<ESMbField20> Fields { get { return fields; } set { fields = value; } }

}
