/*
 * Gives DateTime readings driven by the performance counter, anchored once to the system clock.
 * GetElapsedTicks turns the counter into 100-nanosecond ticks using a cached frequency, and the
 * first call to Now records the offset between wall time and that count so later calls only add
 * fresh counts.
 */
using System;
using System.Security;
using System.DirectoryServices.Protocols;
using System.Runtime;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[SecuritySafeCritical]
internal class PerfClock
{
    /// <summary>
    /// Zero means not yet queried and -1 means the frequency query failed, which switches to
    /// Environment.TickCount.
    /// </summary>
    private static long perfFrequency;
    private static long startOffset;
    [DllImport("kernel32.dll")]
    internal static extern bool QueryPerformanceCounter([In][Out]ref long p0);
    [DllImport("kernel32.dll")]
    internal static extern bool QueryPerformanceFrequency([In][Out]ref long p0);
    private PerfClock() { }
    static PerfClock() { }
    private static long GetElapsedTicks()
    {
        long num2, counter;
        num2 = perfFrequency;
        if (num2 == 0)
        {
            if (QueryPerformanceFrequency(ref num2))
                perfFrequency = num2;
            else
                perfFrequency = -1;
        }
        if (num2 == -1)
            return ((long)Environment.TickCount) * 10000;
        counter = 0;
        QueryPerformanceCounter(ref counter);
        // At frequency 10,000,000 a count of 5,000,000 gives 5,000,000 ticks, half a second.
        return (long)((counter * 1000d * 10000d) / num2);
    }
    internal static DateTime Now()
    {
        if (startOffset == 0)
        {
            long num;
            DateTime now;
            num = GetElapsedTicks();
            now = DateTime.Now;
            startOffset = now.Ticks - num;
            return now;
        }
        return new DateTime(startOffset + GetElapsedTicks());
    }

}
