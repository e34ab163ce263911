/*
 * Measures elapsed time and writes timestamped trace lines through System.Diagnostics.Trace, which
 * reaches a log file once SetLogFile has registered a file-backed listener. All state is static
 * and shared: a start time point, a previous time point, a chain of nested function names and a
 * counter. FnTraceIn and FnTraceOut bracket a call: they extend or shrink the name chain and log
 * the time since start or since the previous mark, and each timing call moves the previous mark
 * forward. The UnitTest_ methods bypass Trace and append directly to a file under c:\.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace ESCore3.Public
{
	public class CesDebug
	{
		public static String m_sLogFilePath;

		private static StreamWriter m_oTraceLog;

		private static TextWriterTraceListener m_oListener;

		/// <summary>
		/// Names of the currently traced calls joined by " &gt; ", for example "A &gt; B &gt; C".
		/// </summary>
		private static String m_sFnNameLst;

		private static Int64 m_lInitTimePoint;

		private static Int64 m_lPrevTimePoint;

		private static Int32 m_iCounter;

		#region Trace 

		/// <summary>
		/// Appends fnName to the chain, then logs elapsed milliseconds since the previous mark when
		/// getPrevSpan is true, otherwise since the start point.
		/// </summary>
		public static void FnTraceIn(String fnName, Boolean getPrevSpan = false)
		{
			if (!String.IsNullOrEmpty(m_sFnNameLst))
			{
				m_sFnNameLst = m_sFnNameLst + " > ";
			}

			m_sFnNameLst = m_sFnNameLst + fnName;
			Indent();
			if (getPrevSpan)
			{
				GetTimeSpanFromPrev(m_sFnNameLst + " in");
			}
			else
			{
				GetTimeSpanFromInit(m_sFnNameLst + " in");
			}
		}

		public static void FnTraceOut(String fnName, Boolean getPrevSpan = false)
		{
			if (getPrevSpan)
			{
				GetTimeSpanFromPrev(m_sFnNameLst + " out");
			}
			else
			{
				GetTimeSpanFromInit(m_sFnNameLst + " out");
			}

			Unindent();
			// Removes the last " > fnName" from the chain: "A > B > C" with fnName "B" finds index
			// 1 and gives "A" + " > C" = "A > C". The first name in the chain has no leading
			// separator, so tracing it out is not found and clears the whole chain.
			var fnNamePos = m_sFnNameLst.LastIndexOf(" > " + fnName);
			if (fnNamePos < 0)
			{
				m_sFnNameLst = "";
				return;
			}

			m_sFnNameLst = m_sFnNameLst.Substring(0, fnNamePos) + m_sFnNameLst.Substring(fnNamePos + (" > " + fnName).Length);
		}

		/// <summary>
		/// Resets the name chain as well as both time points.
		/// </summary>
		public static void SetTimePoint()
		{
			SetTimePoint("");
			m_sFnNameLst = "";
		}

		public static void SetTimePoint(String note)
		{
			// Both the start point and the previous mark move to now, so both kinds of span count
			// from here.
			DateTime nowTime = TimeCounter.GetExactNow();
			m_lInitTimePoint = nowTime.Ticks;
			m_lPrevTimePoint = TimeCounter.GetExactNow().Ticks;
			Trace("" + note + "", true);
		}

		public static decimal GetTimeSpanFromInit()
		{
			return GetTimeSpanFromInit("");
		}

		public static decimal GetTimeSpanFromInit(String note)
		{
			DateTime nowTime = TimeCounter.GetExactNow();
			m_lPrevTimePoint = nowTime.Ticks;
			// Ticks are 100 ns units, so dividing by 10000 gives milliseconds: 25,000,000 ticks
			// gives 2500. Updating the previous mark here means a later GetTimeSpanFromPrev
			// measures from this call.
			Decimal lnTimeSpan = (Decimal)(m_lPrevTimePoint - m_lInitTimePoint) / 10000;

			String[] infoLst = new String[5];
			infoLst[0] = "●";
			infoLst[1] = note;
			infoLst[2] = "";
			infoLst[3] = lnTimeSpan.ToString();
			infoLst[4] = "";
			Trace(String.Concat(infoLst), true);

			return lnTimeSpan;
		}

		public static decimal GetTimeSpanFromPrev()
		{
			return GetTimeSpanFromPrev("");
		}

		public static decimal GetTimeSpanFromPrev(String note)
		{
			Int64 lnNowTime = TimeCounter.GetExactNow().Ticks;
			// The previous mark advances to now, so consecutive calls report non-overlapping
			// intervals.
			Decimal lnTimeSpan = (Decimal)(lnNowTime - m_lPrevTimePoint) / 10000;
			m_lPrevTimePoint = lnNowTime;
			String[] infoLst = new String[5];
			infoLst[0] = "● ";
			infoLst[1] = note;
			infoLst[2] = ": ";
			infoLst[3] = lnTimeSpan.ToString();
			infoLst[4] = "n";
			Trace(String.Concat(infoLst), true);

			return lnTimeSpan;
		}

		#endregion

		#region debug

		public static Int32 SetCounter()
		{
			return SetCounter(0);
		}

		public static Int32 SetCounter(Int32 num)
		{
			m_iCounter = num;
			Debug0("" + m_iCounter + "", false);
			return m_iCounter;
		}

		public static Int32 AddCounter()
		{
			return AddCounter(1);
		}

		public static Int32 AddCounter(Int32 num)
		{
			m_iCounter += num;
			Debug0("" + m_iCounter + "", false);
			return m_iCounter;
		}

		/// <summary>
		/// Appends to the existing file at the given path rather than overwriting it.
		/// </summary>
		public static void BeginLog(String filePath = @"c:\1\ces_cax_log.txt")
		{
			Boolean clearOldLog = false;
			SetLogFile(filePath, clearOldLog);
		}

		///<summary>
		///<para> clearOldLog: true overwrites the file, false appends to it</para>
		///</summary>
		public static void SetLogFile(String filePath, Boolean clearOldLog = false)
		{
			m_sLogFilePath = filePath;
			// The second StreamWriter argument is "append", hence the negation.
			m_oTraceLog = new StreamWriter(filePath, !clearOldLog);

			m_oListener = new TextWriterTraceListener(m_oTraceLog);
			// Each call registers one more listener; earlier ones stay in Trace.Listeners.
			System.Diagnostics.Trace.Listeners.Add(m_oListener);
		}

		public static void StopTrace()
		{
			if (m_oListener != null)
			{
				m_oListener.Close();
			}
			if (m_oTraceLog != null)
			{
				m_oTraceLog.Close();
			}
		}

		public static void ShowLogFile()
		{
		}

		public static void Trace(String msg, Boolean hasTime = true)
		{
			Log(CES_DEBUG_INFO.kInfoTrace, msg, hasTime);
		}

		public static void Debug0(String msg, Boolean hasTime = true)
		{
			return;
		}

		public static void ErrorLog(String msg, Boolean hasTime = true)
		{
			return;
		}

		public static void Indent()
		{
			return;
		}

		public static void Unindent()
		{
			return;
		}

		private static void Log(CES_DEBUG_INFO infoType, String msg, Boolean hasTime = true)
		{
			LogToFile(infoType, msg, hasTime);
			return;
		}

		private static void LogToFile(CES_DEBUG_INFO infoType, String msg, Boolean hasTime = true)
		{
			String outStr = "";
			// With hasTime, the line starts with the current local time followed by a tag chosen
			// by message type.
			if (hasTime)
			{
				outStr = outStr + DateTime.Now;
				if (infoType == CES_DEBUG_INFO.kInfoTrace)
				{
					outStr = outStr + " ";
				}
				else if (infoType == CES_DEBUG_INFO.kInfoDebug)
				{
					outStr = outStr + "Debug: ";
				}
				else if (infoType == CES_DEBUG_INFO.kInfoError)
				{
					outStr = outStr + "Error: ";
				}
				else
				{
					outStr = outStr + " ";
				}
			}
			outStr = outStr + msg;
			// Debug messages are built but never written.
			if (infoType == CES_DEBUG_INFO.kInfoDebug)
			{
				return;
			}
			System.Diagnostics.Trace.WriteLine(outStr);
			// Flushing after every line keeps the file current.
			System.Diagnostics.Trace.Flush();
			return;
		}

		private static string Read(String filePath)
		{
			String sRet = "";

			return sRet;
		}

		#endregion
		#region UnitTest debug

		/// <summary>
		/// Writes to c:\ plus fileName, and only when that directory exists; any exception is
		/// swallowed.
		/// </summary>
		public static void UnitTest_DEBUG(String s = "", String fileName = @"ces_cax_log.txt", Boolean hasNow = true, String pre = "")
		{
			StreamWriter w = null;
			try
			{
				String fnFile = @"c:\" + fileName;
				if (System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(fnFile)))
				{
					w = new StreamWriter(fnFile, true);
					w.WriteLine((hasNow ? DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss") : "") + pre + " ---" + s);
				}
			}
			catch
			{
			}
			finally
			{
				try
				{
					if (w != null)
					{
						w.Close();
					}
				}
				catch
				{
				}
			}
		}

		private static void GCClear()
		{
			GC.Collect();
			GC.WaitForPendingFinalizers();
			GC.Collect();
			GC.WaitForPendingFinalizers();
		}

		/// <summary>
		/// Shares the previous mark with GetTimeSpanFromPrev, so mixing the two moves each other's
		/// reference point.
		/// </summary>
		public static void UnitTest_TimeStart()
		{
			DateTime beginTime = TimeCounter.GetExactNow();
			m_lPrevTimePoint = beginTime.Ticks;

			return;
		}

		public static void UnitTest_TimeEnd(String name = "")
		{
			DateTime endTime = TimeCounter.GetExactNow();
			Int64 endTimePoint = endTime.Ticks;
			// Milliseconds again, then divided by 1000 in the message to give seconds: 15,000,000
			// ticks gives 1500 ms and 1.5.
			Decimal processLastTime = (Decimal)(endTimePoint - m_lPrevTimePoint) / 10000;
			UnitTest_DEBUG(String.Format("Î¨Ò: {0}: {1}", name, processLastTime / 1000), "ces_cax_log.txt", true, "");

			m_lPrevTimePoint = endTimePoint;
			return;
		}

		#endregion

		private CesDebug()
		{
		}

		private enum CES_DEBUG_INFO
		{
			kInfoTrace = 0,
			kInfoDebug = 1,
			kInfoError = 2
		}

		/// <summary>
		/// Both time points start when the class is first used, so spans are meaningful even
		/// without SetTimePoint.
		/// </summary>
		static CesDebug()
		{
			m_sLogFilePath = @"-ces_cax_log.txt";
			DateTime nowTime = TimeCounter.GetExactNow();
			m_lInitTimePoint = nowTime.Ticks;
			m_lPrevTimePoint = TimeCounter.GetExactNow().Ticks;

			m_sFnNameLst = "";
			m_iCounter = 0;
		}
	}
}
