/*
 * Holds the criteria for a document search: user, document id, folder, names, a time range and
 * check-in details.
 */
using System;

public class DmFindCond
{
	public int UserId;
	public int DMId;
	public string Folder;
	public string DocName;
	public string FileName;
	public DateTime BeginTime;
	public DateTime EndTime;
	public string CheckInName;
	public string CheckInMes;
}
