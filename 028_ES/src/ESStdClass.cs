/*
 * Keeps standard class items, each under the key "K" plus its Id.
 */
using System.Data.Odbc;

public class ESStdClass : BOList<ESStdClassItem>
{
	#region 公共方法
	public void Add(ESStdClassItem x)
	{
		this.Add("K" + x.Id, x, x.Id);
	}
	#endregion

}
