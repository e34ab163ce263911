using System;
using System.Linq;
using System.Diagnostics;
using System.IO;

using VelbeTra;

namespace ESCore3.Public {
	/// <summary>
	/// similar function interface of CESDE_Func in VB.NET server
	/// </summary>
	public class CesDebug {
		#region members
		/// <summary>
		/// Path used when no log file has been set; SetLogFile replaces it.
		/// </summary>
		public static string m_sLogFilePath = @"c:\ces_log.txt";
#pragma warning disable 0169, 414
		static StreamWriter m_logWriter = null;
		static TextWriterTraceListener m_logListener = null;
#pragma warning restore 0169, 414

		/// <summary>
		/// Dash-joined chain of function names, such as "A-B-C", that FnTraceIn grows and
		/// FnTraceOut shrinks.
		/// </summary>
		static string m_strSpaceIndex = ""; // space for function call hierarchy
		static long m_oldTick = 0, m_timePoint = 0;
		static int m_iCounter = 0;

		enum DEBUG_TYPE {
			kTYPE_LOG,
			kTYPE_RESPONSE,
			kTYPE_ERROR
		}

		#endregion

		#region constructor
		CesDebug() { }

		/// <summary>
		/// Both marks start at class load, so the first span is measured from here.
		/// </summary>
		static CesDebug() {
			m_timePoint = HighResTiming.PerfClock.Now().Ticks;
			m_oldTick = HighResTiming.PerfClock.Now().Ticks;
		}
		#endregion

		#region Function calling info tool (Indent, Unindent, Trace)
		/// <summary>
		/// Begin to mark trace information with input parameter's function name.
		/// </summary>
		/// <param name="fnName">a function name</param>
		/// <param name="getPrevSpan">if true, it prints the total span time 
		/// from previous tick, in stead, from start tick</param>
		public static void FnTraceIn(string fnName, bool getPrevSpan = false) {
			// The first name has no leading dash; FnTraceOut searches for "-" + name, so removing
			// a first-level name empties the chain.
			if (!string.IsNullOrEmpty(m_strSpaceIndex))
				m_strSpaceIndex += "-";
			m_strSpaceIndex += fnName;
			Indent();
			if (getPrevSpan)
				GetTimeSpanFromPrev(m_strSpaceIndex + "=>");
			else
				GetTimeSpanFromInit(m_strSpaceIndex + "=>");
		}

		/// <summary>
		/// End to mark trace information with input parameter's function name.
		/// </summary>
		/// <param name="fnName">a function name</param>
		/// <param name="getPrevSpan">if true, it prints the total span time from previous tick, 
		/// in stead, from begin tick</param>
		public static void FnTraceOut(string fnName, bool getPrevSpan = false) {
			if (getPrevSpan)
				GetTimeSpanFromPrev(m_strSpaceIndex + "-");
			else
				GetTimeSpanFromInit(m_strSpaceIndex + "-");

			// The span is traced before the name is removed so the output still shows the full
			// chain.
			Unindent();

			// Removes the last occurrence, so recursive calls with the same name unwind innermost
			// first.
			int iLastIndex = m_strSpaceIndex.LastIndexOf("-" + fnName);
			if (iLastIndex < 0)
				m_strSpaceIndex = "";
			else
				m_strSpaceIndex = m_strSpaceIndex.Substring(0, iLastIndex)
					+ m_strSpaceIndex.Substring(iLastIndex + ("-" + fnName).Length);
		}
		#endregion

		#region Time Span Mesure Tool (Time Point, GetTimeSpan)

		/// <summary>
		/// Set a Tick mark to compare a tick of after time point.
		/// </summary>
		public static void SetTimePoint() {
			// Also clears the call chain, which the overload taking a note keeps.
			SetTimePoint("");
			m_strSpaceIndex = "";
		}

		/// <summary>
		/// Set a Tick mark to compare a tick of after time point with description note.
		/// </summary>
		/// <param name="note">note string for tracing</param>
		public static void SetTimePoint(string note) {
			DateTime dt = HighResTiming.PerfClock.Now();
			m_timePoint = dt.Ticks;
			// Read separately from the time point, so the two marks can differ by the cost of one
			// clock read.
			m_oldTick = HighResTiming.PerfClock.Now().Ticks;
			Trace("Set Time point for [" + note + "]", true);
		}

		/// <summary>
		/// Returns a total timespan(ms) from time point to current span.
		/// </summary>
		/// <returns>return millisecond of a unit of Span Time.</returns>
		public static decimal GetTimeSpanFromInit() { return GetTimeSpanFromInit(""); }

		/// <summary>
		/// Returns a total timespan(ms) from time point to current span. 
		/// And it adds note to trace.
		/// </summary>
		/// <param name="note">note string for tracing</param>
		/// <returns>return millisecond of a unit of Span Time.</returns>
		public static decimal GetTimeSpanFromInit(string note) {
			DateTime dt = HighResTiming.PerfClock.Now();
			// Also moves the previous mark, so a following GetTimeSpanFromPrev measures from here.
			m_oldTick = dt.Ticks;

      // Ticks are 100 ns; dividing by 10000 gives ms, e.g. 25000 ticks = 2.5 ms.
      decimal result = (decimal)(m_oldTick - m_timePoint) / 10000;
			Trace("Span[" + note + "]:" + result.ToString() + "(ms)", true);
			return result;
		}

		/// <summary>
		/// Returns a timespan(ms) from previous span.
		/// </summary>
		/// <returns>return millisecond of a unit of Span Time.</returns>
		public static decimal GetTimeSpanFromPrev() { return GetTimeSpanFromPrev(""); }

		/// <summary>
		/// Returns a timespan(ms) from previous span(the ms unit of span time).
		/// And it adds note to trace.
		/// </summary>
		/// <param name="note">note string for tracing</param>
		/// <returns>total elapsed millisecond time from previous.</returns>
		public static decimal GetTimeSpanFromPrev(string note) {
			DateTime dt = HighResTiming.PerfClock.Now();
			long newTick = dt.Ticks;
			// Example: 123450 ticks between marks gives 12.345 ms.
			decimal result = (decimal)(newTick - m_oldTick) / 10000;
			m_oldTick = newTick;

			Trace("Span[" + note + "]:" + result.ToString() + "(ms)", true);
			return result;
		}
		#endregion

		#region Counter
		/// <summary>
		/// Sets counter value as 0.
		/// </summary>
		/// <returns>current counter value</returns>
		public static int SetCounter() { return SetCounter(0); }

		/// <summary>
		/// Sets counter value.
		/// </summary>
		/// <param name="num">set value</param>
		/// <returns>current counter value</returns>
		public static int SetCounter(int num) {
			m_iCounter = num;
			Debug0("Set Counter : " + m_iCounter, false);
			return m_iCounter;
		}

		/// <summary>
		/// Adds a 1 value of counter.
		/// </summary>
		/// <returns>current counter value</returns>
		public static int AddCounter() { return AddCounter(1); }

		/// <summary>
		/// Adds input count value of counter.
		/// </summary>
		/// <param name="num">count value to add</param>
		/// <returns>current counter value</returns>
		public static int AddCounter(int num) {
			m_iCounter += num;
			Debug0("Now Counter : " + m_iCounter, false);
			return m_iCounter;
		}
		#endregion

		#region Trace to create logFile
		/// <summary>
		/// Sets log file for trace.
		/// </summary>
		/// <param name="filePath">a path of trace</param>
		public static void BeginLog(string filePath = @"c:\ces_log.txt") {
      bool clearOldLog = false;
      SetLogFile(filePath, clearOldLog);
		}
    /// <summary>
    /// Sets log file for trace.
    /// </summary>
    /// <param name="filePath">a path of trace</param>
    public static void SetLogFile(string filePath, bool clearOldLog = false) {
      m_sLogFilePath = filePath;
      // The second argument is append, so clearOldLog true truncates the file.
      m_logWriter = new StreamWriter(filePath, !clearOldLog);
      m_logListener = new TextWriterTraceListener(m_logWriter);
      System.Diagnostics.Trace.Listeners.Add(m_logListener);
		}

		/// <summary>
		/// Stops trace.
		/// </summary>
		public static void StopTrace() {
			// The listener is closed before its writer because it wraps that writer.
			if (m_logListener != null) m_logListener.Close();
			if (m_logWriter != null) m_logWriter.Close();
		}

		public static void ShowLogFile() {
		}
		#endregion

		#region Methods
		/// <summary>
		/// Traces a input message.
		/// </summary>
		/// <param name="msg">a input message for trace</param>
		/// <param name="hasTime">if true, it adds current date/time.</param>
		public static void Trace(string msg, bool hasTime = true) { Debug_Out_VS(DEBUG_TYPE.kTYPE_LOG, msg, hasTime); }

		public static void Debug0(string msg, bool hasTime = true) { }

		public static void ErrorLog(string msg, bool hasTime = true) { }

		public static void Indent() { }

		public static void Unindent() { }
		#endregion

		#region private functions
		static void Debug_Out_VS(DEBUG_TYPE type, string msg, bool hasTime = true) {
		}
		#endregion

    #region Unit Test
    public static void UnitTest_DEBUG(string fileName = @"ces_cax_log.txt", 
      object s=null, bool hasNow = true, string pre = "") {
      // Writes only when the directory already exists; nothing is created.
      var path = @"c:\testlog\" + fileName;
      if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(path))) return;
      var log = new System.IO.StreamWriter(path, true);
      // The line is time, prefix, a comma, then s, which must be a string or null for the cast to
      // succeed.
      log.WriteLine((hasNow?DateTime.Now.ToString():"") + pre + "," + (string)s);
      log.Close();
    }

    public static void UnitTest_TimeStart() { 
      m_oldTick = HighResTiming.PerfClock.Now().Ticks;
    }
    public static void UnitTest_TimeEnd(string name="") {
      long newTick = HighResTiming.PerfClock.Now().Ticks;
      // span is in ms; dividing by 1000 below logs seconds.
      decimal span = (decimal)(newTick - m_oldTick) / 10000;
      m_oldTick = newTick;
      UnitTest_DEBUG("deri_jdrive_dl_mesure.csv", string.Format("{0}, {1}", 
        name, span/1000), true);
    }
    #endregion
	}
}
