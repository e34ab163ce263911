using System;
using System.Diagnostics;

namespace ESCore3.Public
{
    /// <summary>
    /// The current time at the resolution of the high-resolution performance counter: the clock
    /// time taken once, plus the counter's elapsed time since then.
    /// </summary>
    public static class TimeCounter
    {
        private static readonly DateTime s_start = DateTime.Now;
        private static readonly Stopwatch s_watch = Stopwatch.StartNew();

        public static DateTime GetExactNow()
        {
            return s_start.AddTicks(s_watch.Elapsed.Ticks);
        }
    }
}
