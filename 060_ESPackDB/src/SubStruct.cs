/*
 * Plain data holders for data filtering and column description. A filter condition owns one list
 * of condition items, and two read-only views split that list by whether an item's op is the
 * string "count".
 */
using System.Collections.Generic;


public class CESType_DataFilterCond
{
	//--- 存储筛选条件列表
	private CESType_DataFilterCondItemList m_oList = new CESType_DataFilterCondItemList();
	public CESType_DataFilterCondItemList CondList
	{
		get
		{
			return m_oList;
		}
	}

	/// <summary>
	/// 列表中条件项的筛选条件，除完count函数以外的所有条件项
	/// </summary>
	public List<CESType_DataFilterCondItem> CondList_NotWithCount
	{
		get
		{
			// The != test is an ordinal, case-sensitive string comparison, so an op of "COUNT" or
			// "Count" falls into this view and not into CondList_OnlyCount.
			return m_oList.FindAll(o => o.op != "count");
		}
	}

	/// <summary>
	/// 列表中条件项的条件, 只有count函数的所有条件项
	/// </summary>
	public List<CESType_DataFilterCondItem> CondList_OnlyCount
	{
		get
		{
			return m_oList.FindAll(o => o.op == "count");
		}
	}
}



public class CESType_DataFilterCondItemList : BOList<CESType_DataFilterCondItem>
{
	public CESType_DataFilterCondItemList()
		: base()
	{ }
}



public class CESType_DataFilterCondItem
{
	public CESType_DataFilterCondItem()
	{ }


	public string TName = "";//--- 字段所属表名
	public string FName = "";//--- 字段名
	/// <summary>
	/// BaseType defaults to esBaseTypeNum and op to "=", so a new item with only its names and v
	/// set describes an equality test on a numeric value.
	/// </summary>
	public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeNum;//--- 筛选值的类型
	public string op = "=";//--- 运算符
	public string v = "";//--- 筛选值
	public string v1 = "";//--- 如果是"between"和"not between", 则第二个筛选值
	public string TRealName = "";//--- 表名： 前端传 table; 后端赋值 TableName
	public string LeftBracket = "";//-- 左含
	public string RightBracket = "";//--- 右含
	public string Logic = "";

	//--- 日期类型时有效
	public CesEnum_FilterDateType DateValueType;

	public int type;//--- 字段类型
}





public class CESType_DDColumn
{
	public string columnName = "";
	public string typeName = "";
	public int typeNumber;
	public int Length;
	public int scale;
	public bool nullable;
	public string mapType = "";
	public CESEnum_BaseType baseType = CESEnum_BaseType.esBaseTypeNum;


}
