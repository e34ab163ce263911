/*
 * A plain holder of filter values with no logic or checks; callers set the fields they need.
 */
using System;

public class cCESType_FilterSmQ
{
	/// <summary>
	/// 专为短信中心查询设计
	/// </summary>
	public cCESType_FilterSmQ()
	{
	}

	public CESEnum_SmState State;
	public string Ids;
	public string SenderNumber;
	public string ReceiverNumber;
	/// <summary>
	/// If left unset, both times stay DateTime.MinValue, and nothing here checks their order.
	/// </summary>
	public DateTime StartTime;
	public DateTime EndTime;
	public string Content;
	public int AppId;

}
