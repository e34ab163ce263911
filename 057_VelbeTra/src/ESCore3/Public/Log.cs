/*
 * Declares static logging and timing fields for a debug class, and imports the Windows
 * high-resolution counter functions. The fields start as empty strings, null references or zero,
 * and the three-value enum fixes its numbers at 0, 1 and 2.
 */
using System.Diagnostics;
using System.IO;
using System.Web.SessionState;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using System.Runtime.InteropServices;
using System.Security;
using ESCore3.Public;

namespace ESCore3.Public
{
	public class CesDebug
	{
		public static string m_sLogFilePath = "";
		static StreamWriter m_oLog = null;
		static TextWriterTraceListener m_oTraceListener = null;
		static string m_sPerfLog = "";
		static long m_nLastTime = 0;
		static long m_nFrequency = 0;
		static int m_nMaxChar;
		enum kInfoTabType { kInfoTrace = 0, kInfoDebug = 1, kInfoError = 2 }
	}
}

namespace VelbeTra
{
	[SecuritySafeCritical]
	internal class PerformanceCounterApi
	{
		private static long frequency;
		private static long lastCount;

		/// <summary>
		/// The counter call writes the current tick count into its ref argument and returns false
		/// on failure; dividing a tick difference by the frequency gives seconds, e.g. 3,000,000
		/// ticks at 10,000,000 per second is 0.3 s.
		/// </summary>
		[DllImport("kernel32.dll", EntryPoint = "QueryPerformanceCounter")]
		[return: MarshalAs(UnmanagedType.Bool)]
		internal extern static bool QueryPerformanceCounter([In, Out] ref long lpPerformanceCount);
		[DllImport("kernel32.dll", EntryPoint = "QueryPerformanceFrequency")]
		[return: MarshalAs(UnmanagedType.Bool)]
		internal extern static bool QueryPerformanceFrequency([In, Out] ref long lpFrequency);
	}
}
