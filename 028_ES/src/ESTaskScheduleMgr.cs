/*
 * Holds the data objects for automatic tasks and their run schedules, and works out when a
 * schedule runs next. ESSchedule stores a cycle (day, week, month, quarter or custom) plus a daily
 * pattern of start time, end time, interval and count. Description renders these as resource text.
 * GetNextTime picks the calendar day for the cycle and passes it to GetDayNextTime, which lists
 * that day's run times and picks the first one after the given moment. ESAutoTask owns one
 * ESSchedule, shows it through CronDesc, and RefreshByDB_ snapshots the loaded id and name into
 * Id_0 and Name_0.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;

/// <summary>
/// Filter values for task schedules: the dates default to DateTime.MinValue and State to -1 until
/// they are assigned.
/// </summary>
[ES3Object]
public class CESType_FilterTaskSche
{
	public CESEnum_AutoTaskType TaskType;
	public DateTime StartDate = DateTime.MinValue;
	public DateTime EndDate = DateTime.MinValue;
	public int State = -1;
}

/// <summary>
/// Property bag of ids, names, task type, two timestamps, a state and a message, with no logic of
/// its own.
/// </summary>
public class ESTaskSche
{
	private int mTaskId;
	private int mSchNo;
	private string mAppName;
	private string mTaskName;
	private CESEnum_AutoTaskType mTaskType;
	private DateTime mPTime;
	private DateTime mETime;
	private int mState;
	private string mMsg;

	public int TaskId
	{
		get
		{
			return mTaskId;
		}

		set
		{
			mTaskId = value;
		}
	}

	public int SchNo
	{
		get
		{
			return mSchNo;
		}

		set
		{
			mSchNo = value;
		}
	}

	public string AppName
	{
		get
		{
			return mAppName;
		}

		set
		{
			mAppName = value;
		}
	}

	public string TaskName
	{
		get
		{
			return mTaskName;
		}

		set
		{
			mTaskName = value;
		}
	}

	public CESEnum_AutoTaskType TaskType
	{
		get
		{
			return mTaskType;
		}

		set
		{
			mTaskType = value;
		}
	}

	public DateTime PTime
	{
		get
		{
			return mPTime;
		}

		set
		{
			mPTime = value;
		}
	}

	public DateTime ETime
	{
		get
		{
			return mETime;
		}

		set
		{
			mETime = value;
		}
	}

	public int State
	{
		get
		{
			return mState;
		}

		set
		{
			mState = value;
		}
	}

	public string Msg
	{
		get
		{
			return mMsg;
		}

		set
		{
			mMsg = value;
		}
	}
}

public class ESSchedule : BOItem
{
	private CESEnum_TimeUnit mCycle;
	private int mCycleNum;
	/// <summary>
	/// Seven '0'/'1' flags, index 0 for Monday through 6 for Sunday as GetNextTime maps them; both
	/// Description and GetNextTime read all seven characters, so the length must stay 7.
	/// </summary>
	private string mWks;
	/// <summary>
	/// Day of month to run on; 0 means the last day, and a day past the month's end is clamped to
	/// the last day.
	/// </summary>
	private int mMonthDay;
	/// <summary>
	/// When nonzero, GetDayNextTime keeps only the first slot of the day; Description tests for
	/// exactly 1.
	/// </summary>
	private int mTimesOneDay;
	private DateTime mStartTime;
	private DateTime mEndTime;
	/// <summary>
	/// Step between runs: hours when ValUnit is 0, minutes otherwise, matching how GetDayNextTime
	/// advances its loop.
	/// </summary>
	private int mInterval;
	private int mValUnit;
	/// <summary>
	/// Digits 1 to 3 naming which months of each quarter run; they are matched with string
	/// Contains.
	/// </summary>
	private string mMonths;
	private DateTime mBaseTime;
	/// <summary>
	/// CustomInterval 0 means the custom schedule runs once only; CustomUnit is cast to
	/// CESEnum_TimeUnit, and only day and month are handled.
	/// </summary>
	private int mCustomInterval;
	private int mCustomUnit;
	/// <summary>
	/// Runs per day; 0 means keep stepping until EndTime instead of stopping after a count.
	/// </summary>
	private int mTimes;

	public CESEnum_TimeUnit Cycle
	{
		get
		{
			return mCycle;
		}

		set
		{
			mCycle = value;
		}
	}

	public int CycleNum
	{
		get
		{
			return mCycleNum;
		}

		set
		{
			mCycleNum = value;
		}
	}

	public string Wks
	{
		get
		{
			return mWks;
		}

		set
		{
			mWks = value;
		}
	}

	public int MonthDay
	{
		get
		{
			return mMonthDay;
		}

		set
		{
			mMonthDay = value;
		}
	}

	public int TimesOneDay
	{
		get
		{
			return mTimesOneDay;
		}

		set
		{
			mTimesOneDay = value;
		}
	}

	public DateTime StartTime
	{
		get
		{
			return mStartTime;
		}

		set
		{
			mStartTime = value;
		}
	}

	public DateTime EndTime
	{
		get
		{
			return mEndTime;
		}

		set
		{
			mEndTime = value;
		}
	}

	public int Interval
	{
		get
		{
			return mInterval;
		}

		set
		{
			mInterval = value;
		}
	}

	public int ValUnit
	{
		get
		{
			return mValUnit;
		}

		set
		{
			mValUnit = value;
		}
	}

	public string Months
	{
		get
		{
			return mMonths;
		}

		set
		{
			mMonths = value;
		}
	}

	public DateTime BaseTime
	{
		get
		{
			return mBaseTime;
		}

		set
		{
			mBaseTime = value;
		}
	}

	public int CustomInterval
	{
		get
		{
			return mCustomInterval;
		}

		set
		{
			mCustomInterval = value;
		}
	}

	public int CustomUnit
	{
		get
		{
			return mCustomUnit;
		}

		set
		{
			mCustomUnit = value;
		}
	}

	public int Times
	{
		get
		{
			return mTimes;
		}

		set
		{
			mTimes = value;
		}
	}

	/// <summary>
	/// Starts with no weekday selected, no quarter months and a cycle count of 1, so AddDays or
	/// AddMonths by CycleNum moves forward by one unit.
	/// </summary>
	public ESSchedule()
	{
		Wks = "0000000";
		Months = string.Empty;
		CycleNum = 1;
	}

	/// <summary>
	/// 注意：函数内不可访问DB中的类。ReadToList 可能集体执行本函数。
	/// </summary>
	internal override void RefreshByDB_()
	{ }

	/// <summary>
	/// Builds two lines of text: the cycle part chosen by Cycle, then the daily execution part
	/// chosen by TimesOneDay and Times. A tuNone cycle yields an empty string.
	/// </summary>
	public string Description()
	{
		if (Cycle == CESEnum_TimeUnit.tuNone)
		{
			return "";
		}

		string strWks = "", strTimes = "", strExec = "";

		switch (Cycle)
		{
			case CESEnum_TimeUnit.tuDay:
				strTimes = GetErrMsg(3201, CycleNum.ToString());
				break;
			case CESEnum_TimeUnit.tuWeek:
				for (int i = 1; i <= 7; i++)
				{
					if (Wks[i - 1] == '1')
					{
						// Resource numbers 3207 to 3213 hold the day names for flags 1 to 7; the
						// selected names are collected into strWks.
						Pubfunc.f_appItemToList(ResourceExternal.Name(3206 + i), ref strWks, ",", false);
					}
				}
				strTimes = GetErrMsg(3202, CycleNum.ToString(), strWks);
				break;
			case CESEnum_TimeUnit.tuMonth:
				if (MonthDay == 0)
				{
					strTimes = GetErrMsg(3204, CycleNum.ToString());
				}
				else
				{
					strTimes = GetErrMsg(3203, CycleNum.ToString(), MonthDay.ToString());
				}
				break;
			case CESEnum_TimeUnit.tuQuarter:
				if (MonthDay == 0)
				{
					strTimes = GetErrMsg(3220, CycleNum.ToString(), Months);
				}
				else
				{
					strTimes = GetErrMsg(3219, CycleNum.ToString(), Months, MonthDay.ToString());
				}
				break;
			case CESEnum_TimeUnit.tuCustom:
				// For a custom cycle, the anchor date comes first; units other than day and month
				// add nothing after the comma.
				strTimes = GetErrMsg(3221, BaseTime.ToString("yyyy/MM/dd")) + ",";

				if (CustomInterval == 0)
				{
					strTimes += ResourceExternal.LoadResString("R3222", "仅一次");
				}
				else
				{
					switch ((CESEnum_TimeUnit)CustomUnit)
					{
						case CESEnum_TimeUnit.tuDay:

							strTimes += GetErrMsg(3201, CustomInterval.ToString());
							break;

						case CESEnum_TimeUnit.tuMonth:

							if (MonthDay == 0)
							{
								strTimes += GetErrMsg(3204, CustomInterval.ToString());
							}
							else
							{
								strTimes += GetErrMsg(3203, CustomInterval.ToString(), MonthDay.ToString());
							}
							break;
					}
				}
				break;

		}

		// 执行次数
		if (TimesOneDay == 1)
		{
			// A single daily run shows only the start time; otherwise 3217 + ValUnit selects the
			// unit word for the interval.
			strExec = GetErrMsg(3205, StartTime.ToString("HH:mm:ss"));
		}
		else if (Times == 0)
		{
			strExec = GetErrMsg(3206, StartTime.ToString("HH:mm:ss"), EndTime.ToString("HH:mm:ss"), Interval.ToString() + " " + GetErrMsg(3217 + ValUnit));
		}
		else
		{
			// Count-limited form: start time, number of runs and interval fill the three @ slots.
			strExec = ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R3223", "从 @ 开始，执行 @ 次，每隔 @ 一次"),
				StartTime.ToString("HH:mm:ss"), Times.ToString(), Interval.ToString() + " " + GetErrMsg(3217 + ValUnit));
		}

		return strTimes + Environment.NewLine + strExec;
	}

	/// <summary>
	/// Lists the run times on baseTime's date and returns the first one later than nowTime. If none
	/// is later, it returns the day's first slot, and callers detect this with nextTime &lt;=
	/// nowTime and push it forward. Example: start 08:00:30, Interval 30, ValUnit 1, EndTime
	/// 10:00:00 and Times 0 give 08:00:30, 08:30:30, 09:00:30 and 09:30:30; at 09:10 it returns
	/// 09:30:30.
	/// </summary>
	private DateTime GetDayNextTime(DateTime nowTime, DateTime baseTime)
	{
		List<DateTime> nextTimes = new List<DateTime>();
		DateTime nextTime = DateTime.MinValue;
		DateTime tempTime;

		// 计算当天的执行时间点
		for (int s = StartTime.Hour * 60 + StartTime.Minute; s < 60 * 24 && (Times == 0 || nextTimes.Count < Times); s += ValUnit == 0 ? Interval * 60 : Interval)
		{
			// Slots are built from minutes after midnight; StartTime's seconds are added to every
			// slot, and the EndTime check compares down to the second.
			tempTime = baseTime.AddMinutes(s).AddSeconds(StartTime.Second);

			if (Times == 0 && TimesOneDay == 0 && (tempTime.Hour * 3600 + tempTime.Minute * 60 + tempTime.Second > EndTime.Hour * 3600 + EndTime.Minute * 60 + EndTime.Second))
			{
				break;
			}

			nextTimes.Add(tempTime);

			// With TimesOneDay set, the loop keeps only the first slot.
			if (TimesOneDay != 0)
			{
				break;
			}
		}

		// 计算下一执行时间
		for (int s = 0; s < nextTimes.Count; s++)
		{
			if (nextTimes[s] > nowTime)
			{
				nextTime = nextTimes[s];
				break;
			}
		}

		if (nextTime == DateTime.MinValue)
		{
			nextTime = nextTimes[0];
		}

		return nextTime;
	}
	/// <summary>
	/// Returns the next run for each cycle, or DateTime.MinValue for a cycle it does not handle.
	/// Each branch fixes a base date, asks GetDayNextTime for a slot on it, and moves forward by
	/// the cycle when that slot is already past.
	/// </summary>
	public DateTime GetNextTime(DateTime nowTime)
	{
		DateTime baseTime = DateTime.MinValue, nextTime = DateTime.MinValue;
		int s, iLastDay;

		switch (Cycle)
		{
			case CESEnum_TimeUnit.tuDay:
				// Today at midnight; if every slot today has passed, the first slot moves CycleNum
				// days ahead, e.g. 08:00 seen at 09:00 becomes 08:00 tomorrow.
				baseTime = new DateTime(nowTime.Year, nowTime.Month, nowTime.Day);
				nextTime = GetDayNextTime(nowTime, baseTime);
				if (nextTime <= nowTime)
				{
					nextTime = nextTime.AddDays(CycleNum);
				}
				break;
			case CESEnum_TimeUnit.tuWeek:

				// WksTmp 为 Wks 前移一天
				string WksTmp = Wks[6] + Wks.Substring(0, 6);

				// The rotation cancels out: flag s tested here equals Wks[s - 1], so s runs from 1
				// (Monday) to 7 (Sunday).
				bool bFind = false;
				List<DateTime> weekList = new List<DateTime>();
				for (s = 1; s <= 7; s++)
				{
					bFind = s < 7 ? WksTmp[s] == '1' : WksTmp[0] == '1';

					if (bFind)
					{
						// Offset from today to day s of the current Monday-to-Sunday week, with
						// Sunday counted as 7; weekList therefore stays in date order.
						baseTime = nowTime.Date.AddDays(s - ((int)nowTime.DayOfWeek == 0 ? 7 : (int)nowTime.DayOfWeek));
						weekList.Add(baseTime);
					}
				}

				// Uses the first selected day from today onward, or this week's first selected day
				// if all of them are earlier.
				baseTime = weekList[0];
				foreach (var item in weekList)
				{
					if (item >= nowTime.Date)
					{
						baseTime = item;
						break;
					}
				}

				nextTime = GetDayNextTime(nowTime, baseTime);

				if (nextTime <= nowTime)
				{
					// 本周内还有日期可执行
					bool bNeedNextWks = false;
					foreach (var item in weekList)
					{
						if (item > nowTime.Date)
						{
							nextTime = new DateTime(item.Year, item.Month, item.Day, nextTime.Hour, nextTime.Minute, nextTime.Second);
							bNeedNextWks = true;		// 在本周内找到下一个执行时间
							break;
						}
					}

					// 本周内无执行日期
					if (!bNeedNextWks)
					{
						// No later selected day this week: jump to the week's first selected day
						// plus CycleNum weeks, keeping the slot's clock time.
						nextTime = new DateTime(weekList[0].Year, weekList[0].Month, weekList[0].Day, nextTime.Hour, nextTime.Minute, nextTime.Second);
						nextTime = nextTime.AddDays(7 * CycleNum);
					}
				}

				break;

			case CESEnum_TimeUnit.tuMonth:

				baseTime = nowTime.AddMonths(1);
				// The last day of the current month; for example, in February 2024 MonthDay 31 or
				// 0 gives the 29th.
				int LastDay = new DateTime(baseTime.Year, baseTime.Month, 1).AddDays(-1).Day;
				if (MonthDay > LastDay || MonthDay == 0)
				{
					baseTime = new DateTime(nowTime.Year, nowTime.Month, LastDay);
				}
				else
				{
					baseTime = new DateTime(nowTime.Year, nowTime.Month, MonthDay);
				}

				nextTime = GetDayNextTime(nowTime, baseTime);
				if (nextTime <= nowTime)
				{
					nextTime = nextTime.AddMonths(CycleNum);

					// AddMonths clamps but never moves to month end, so a last-day or clamped
					// schedule is reset to its day, or the end of the new month: 30 Apr plus one
					// month gives 30 May, corrected to 31.
					if (MonthDay == 0 || MonthDay > nextTime.Day)
					{
						baseTime = nextTime.AddMonths(1);
						nextTime = new DateTime(nextTime.Year, nextTime.Month, Math.Min(MonthDay == 0 ? 32 : MonthDay, new DateTime(baseTime.Year, baseTime.Month, 1).AddDays(-1).Day), nextTime.Hour, nextTime.Minute, nextTime.Second);
					}
				}
				break;

			case CESEnum_TimeUnit.tuQuarter:

				// Holds the first of each selected month in the current quarter, then the first of
				// them shifted CycleNum quarters ahead, so a later date is always queued.
				Queue<DateTime> schQueue = new Queue<DateTime>();

				// 构建队列
				for (int s1 = 1; s1 <= 3; s1++)
				{
					if (Months.Contains(s1.ToString()))
					{
						// Quarter start month is ((Month - 1) / 3) * 3 + 1, so for May the
						// positions map to April, May and June.
						schQueue.Enqueue(new DateTime(nowTime.Year, ((nowTime.Month - 1) / 3) * 3 + s1, 1));
					}
				}

				var last = schQueue.Peek();
				schQueue.Enqueue(last.AddMonths(CycleNum * 3));

				while (schQueue.Count > 0)
				{
					baseTime = schQueue.Dequeue();
					// 32 stands for "last day": Min with the month's real last day clamps both it
					// and oversized MonthDay values.
					baseTime = new DateTime(baseTime.Year, baseTime.Month, Math.Min(MonthDay == 0 ? 32 : MonthDay, baseTime.AddMonths(1).AddDays(-1).Day));

					// Skips a date whose whole day is already over. Example: Months "2", MonthDay
					// 15 and now 20 May skip 15 May and yield a slot on 15 Aug.
					if ((baseTime.AddDays(1) < nowTime))
					{
						continue;
					}

					nextTime = GetDayNextTime(nowTime, baseTime);

					if (nextTime <= nowTime)
					{
						// That day's slots are past, so the next queued date is used at the same
						// clock time.
						baseTime = schQueue.Dequeue();
						nextTime = new DateTime(baseTime.Year, baseTime.Month, Math.Min(MonthDay == 0 ? 32 : MonthDay, baseTime.AddMonths(1).AddDays(-1).Day), nextTime.Hour, nextTime.Minute, nextTime.Second);
					}
					break;
				}
				break;

			case CESEnum_TimeUnit.tuCustom:

				// This branch reads the wall clock, not nowTime, for the one-off case.
				DateTime sysNow = DateTime.Now;

				if (CustomInterval == 0)
				{
					nextTime = new DateTime(BaseTime.Year, BaseTime.Month, BaseTime.Day, StartTime.Hour, StartTime.Minute, StartTime.Second);
					// A one-off run whose time has passed is due immediately.
					if (nextTime < sysNow)
					{
						nextTime = sysNow;
					}
				}
				else if (CustomUnit == (int)CESEnum_TimeUnit.tuDay)
				{
					baseTime = new DateTime(BaseTime.Year, BaseTime.Month, BaseTime.Day);

					// 计算最后一次间隔日对应时间
					while (baseTime < nowTime.Date)
					{
						// Steps from BaseTime by whole intervals until reaching today, e.g. base 1
						// Mar, interval 3 and today 6 Mar give 7 Mar.
						baseTime = baseTime.AddDays(CustomInterval);
					}

					nextTime = GetDayNextTime(nowTime, baseTime);
					if (nextTime <= nowTime)
					{
						nextTime = nextTime.AddDays(CustomInterval);
					}
				}
				else if (CustomUnit == (int)CESEnum_TimeUnit.tuMonth)
				{
					baseTime = BaseTime;
					baseTime = baseTime.AddMonths(1);

					// AddMonths(1) then back to day 1 minus one day gives the last day of
					// BaseTime's own month.
					iLastDay = new DateTime(baseTime.Year, baseTime.Month, 1).AddDays(-1).Day;

					if (MonthDay > iLastDay || MonthDay == 0)
					{
						baseTime = new DateTime(BaseTime.Year, BaseTime.Month, iLastDay);
					}
					else
					{
						baseTime = new DateTime(BaseTime.Year, BaseTime.Month, MonthDay);
					}

					// 计算最后一次间隔月对应时间
					while (baseTime < nowTime.Date)
					{
						baseTime = baseTime.AddMonths(CustomInterval);

						iLastDay = new DateTime(baseTime.Year, baseTime.Month, 1).AddMonths(1).AddDays(-1).Day;
						// Re-clamping at each step keeps MonthDay from sticking to a shorter
						// month's end, so 31 goes 28 Feb then 31 Mar.
						baseTime = new DateTime(baseTime.Year, baseTime.Month, MonthDay == 0 || MonthDay > iLastDay ? iLastDay : MonthDay);
					}

					nextTime = GetDayNextTime(nowTime, baseTime);
					if (nextTime <= nowTime)
					{
						nextTime = nextTime.AddMonths(CustomInterval);

						iLastDay = new DateTime(nextTime.Year, nextTime.Month, 1).AddMonths(1).AddDays(-1).Day;
						// Same clamp after the final interval jump, keeping the slot's clock time.
						nextTime = new DateTime(nextTime.Year, nextTime.Month, MonthDay == 0 || MonthDay > iLastDay ? iLastDay : MonthDay, nextTime.Hour, nextTime.Minute, nextTime.Second);
					}
				}

				break;
		}

		return nextTime;
	}
}

public class ESAutoTask : BOItem
{
	/// <summary>
	/// Hides the base Name; code that reaches the object through BOItem sees the base member
	/// instead.
	/// </summary>
	public new string Name = "";
	public string Name_0 = "";				// 改名前的名称
	public CESEnum_AutoTaskType TaskType;
	public string Description = "";
	public ESSchedule Schedule = new ESSchedule();
	public bool Enable = true;				// 是否启用
	public bool HasSche = false;			// 是否有定义计划时间
	/// <summary>The schedule as text (empty when it has no cycle).</summary>
	public string CronDesc { get { return Schedule.Cycle <= 0 ? "" : Schedule.Description(); } }
	private int mID = 0;					// 服务端读取的任务ID
	private int mID_0 = 0;					// 保存任务时，服务端通过参数返回ID
	public int Id									// IDataID服务端数据处理时使用
	{
		get
		{
			return mID;
		}

		internal set
		{
			mID = value;
		}
	}
	public int Id_0
	{
		get
		{
			return mID_0;
		}

		internal set
		{
			mID_0 = value;
		}
	}

	/// <summary>
	/// 注意：函数内不可访问DB中的类。ReadToList 可能集体执行本函数。
	/// </summary>
	internal override void RefreshByDB_()
	{
		// Snapshots the loaded id and name, so a later rename or save can still refer to the
		// values read from the server.
		Id_0 = Id;
		Name_0 = Name;  // 缓存改名前的名称
		ExistsInDB = true;
	}

	/// <summary>
	/// Maps a task type to its resource display name; any type not listed returns "unknown".
	/// </summary>
	public static string GetTaskTypeName(CESEnum_AutoTaskType taskType)
	{
		string strTaskName = "";

		switch (taskType)
		{
			case CESEnum_AutoTaskType.AutoFill:
				strTaskName = ResourceExternal.Name(53155);
				break;
			case CESEnum_AutoTaskType.BackupDB:
				strTaskName = ResourceExternal.Name(53156);
				break;
			case CESEnum_AutoTaskType.DelData:
				strTaskName = ResourceExternal.Name(53157);
				break;
			case CESEnum_AutoTaskType.Qry:
				strTaskName = ResourceExternal.Name(53158);
				break;
			case CESEnum_AutoTaskType.Ldap:
			// Both LDAP variants share one display name.
			case CESEnum_AutoTaskType.LdapNotUpdateDept:
				strTaskName = ResourceExternal.Name(53159);
				break;
			case CESEnum_AutoTaskType.AppSync:
				strTaskName = ResourceExternal.Name(53160);
				break;
			case CESEnum_AutoTaskType.WfDeadline:
				strTaskName = ResourceExternal.Name(53151);
				break;
			case CESEnum_AutoTaskType.TmpRmd:
				strTaskName = ResourceExternal.Name(63018);
				break;
			case CESEnum_AutoTaskType.Resave:
				strTaskName = ResourceExternal.Name(53175);
				break;
			case CESEnum_AutoTaskType.InitData:
				strTaskName = ResourceExternal.Name(53176);
				break;
			case CESEnum_AutoTaskType.RepairData:
				strTaskName = ResourceExternal.Name(53181);
				break;
			case CESEnum_AutoTaskType.BackupLog:
				strTaskName = ResourceExternal.Name(53182);
				break;
			default:
				strTaskName = "unknown";
				break;
		}

		return strTaskName;
	}

}

public class ESAutoTasks : BOList<ESAutoTask>
{
	public ESAutoTasks()
	{ }
}
