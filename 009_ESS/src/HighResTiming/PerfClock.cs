/*
 * Supplies DateTime values from the Windows high-resolution performance counter. The first Now
 * call anchors the counter to the wall clock, and later calls add counter time to that anchor.
 */
using System;
using System.Runtime.InteropServices;

namespace HighResTiming {
	class PerfClock {
		#region PInvoke 성능 타이머 방식
		#region PInvokes
		[DllImport("kernel32.dll")]
		internal static extern bool QueryPerformanceCounter(ref long p0);

		[DllImport("kernel32.dll")]
		internal static extern bool QueryPerformanceFrequency(ref long p0);
		#endregion

		static long s_frequency = 0, s_baseTicks = 0;
		private PerfClock() {
		}

    static long GetElapsedTicks() {
			long p = s_frequency;
			if (p == 0) {
				if (QueryPerformanceFrequency(ref p))
					s_frequency = p;
				else
					s_frequency = -1;
			}
			if (p == -1)
				return (long)Environment.TickCount * 10000;
			// Converts counts to 100 ns ticks: at 10,000,000 counts per second, 25,000,000 counts
			// gives 25,000,000 ticks.
			long c = 0;	QueryPerformanceCounter(ref c);	return (long)((c * 1000.0 * 10000) / p);
		}

    internal static DateTime Now() {
      if (s_baseTicks == 0) {
				// application start point
        long tick = GetElapsedTicks();
        DateTime now = DateTime.Now;
				s_baseTicks = now.Ticks - tick;
				return now;
      }
			return new DateTime(s_baseTicks + GetElapsedTicks());
		}
		#endregion
	}
}
