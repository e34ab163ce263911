/*
 * Mutable filter record: a state, id list text, sender and receiver numbers, a time range, content
 * and app id.
 */
using System;

namespace VelbeTra
{
	public class cCESType_FilterSmQ
	{
		public CESEnum_SmState State;
		public string Ids;                      // 1,2,3,4
		public string SenderNumber;
		public string ReceiverNumber;
		/// <summary>
		/// Unset DateTime fields stay at DateTime.MinValue.
		/// </summary>
		public DateTime StartTime;
		public DateTime EndTime;
		public string Content;
		public int AppId;
	}
}
