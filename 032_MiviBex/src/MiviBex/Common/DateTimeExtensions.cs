/*
 * Date helpers: short display text, month and week boundaries, start and end of day, and Unix
 * milliseconds. Weeks start on Monday. Boundary methods that build a new DateTime from the parts
 * return Unspecified kind.
 */
using System;

namespace MiviBex.Common
{
    public static class DateTimeExtensions
    {
        public static string ToSimpleDateString(this DateTime dt)
        {
            // Dates in the current local year show only "MM-dd"; other years get the full
            // "yyyy-MM-dd".
            return dt.Year == DateTime.Now.Year ? dt.Month.ToString("D2") + "-" + dt.Day.ToString("D2") : dt.ToString("yyyy-MM-dd");
        }

        public static DateTime GetFirstDayOfMonth(this DateTime dt)
        {
            // Keeps the time of day; only the day moves back to 1.
            return dt.AddDays(1 - dt.Day);
        }

        public static DateTime GetLastDayOfMonth(this DateTime dt)
        {
            // Steps into the next month, takes its first day, then goes back one day. From a 31st,
            // AddMonths(1) clamps to the end of the next month, so the result is still this
            // month's last day.
            return dt.AddMonths(1).GetFirstDayOfMonth().AddDays(-1);
        }

        public static DateTime EndOfDay(this DateTime date)
        {
            return new DateTime(date.Year, date.Month, date.Day, 23, 59, 59, 999);
        }

        public static DateTime StartOfDay(this DateTime date)
        {
            return new DateTime(date.Year, date.Month, date.Day, 0, 0, 0, 0);
        }

        public static DateTime GetFirstDayOfWeek(this DateTime now)
        {
            int i = (int)now.DayOfWeek - 1;
            // DayOfWeek counts Sunday as 0, so Sunday gives -1 here. It is mapped to 6, which
            // moves back six days to the Monday before.
            if (i == -1) i = 6;
            return now.AddDays(-1 * i).Date;
        }

        static readonly DateTime _UNIX_STARTTIME = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        /// <summary>
        /// 转换为Unix时间戳
        /// </summary>
        /// <param name="now"></param>
        /// <returns>毫秒数</returns>
        public static Int64 GetUnixTimestamp(this DateTime now)
        {
            // ToUniversalTime treats an Unspecified value as local time before the epoch is
            // subtracted.
            return (long)(now.ToUniversalTime() - _UNIX_STARTTIME).TotalMilliseconds;
        }

    }

}
