/*
 * Holds one standard classification record. IdOld, Name_0 and SuperId_0 keep a snapshot of earlier
 * values.
 */
using System.Data.Odbc;

public class ESStdClassItem
{
	#region 属性
	internal int IdOld;
	private int id;
	/// <summary>
	/// 标准分类记录ID
	/// </summary>
	public int Id
	{
		get { return id; }
		set { id = value; }
	}
	public int SuperId;
	
	internal string Name_0="";
	/// <summary>
	/// 分类名称
	/// </summary>
	public string Name="";
	internal int SuperId_0;
	
	/// <summary>
	/// 标准类型
	/// </summary>
	public CESEnum_StdType StdType;
	public string Path="";
	public string FullName="";
	public string SuperFullName="";
	/// <summary>
	/// 显示顺序
	/// </summary>
	public int OrdNum;
	#endregion
	/// <summary>
	/// Copies the current Id, Name and SuperId into the snapshot; until then the snapshot holds 0,
	/// "" and 0.
	/// </summary>
	internal void RefreshIdOld()
	{
		IdOld = this.Id;
		Name_0 = this.Name;
		SuperId_0 = this.SuperId;
	}

}
