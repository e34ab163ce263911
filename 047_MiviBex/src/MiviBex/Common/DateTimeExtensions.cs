/*
 * Calendar helpers for DateTime: short Chinese date text, month, day and Monday-based week
 * boundaries, and a Unix timestamp in milliseconds.
 */
using System;
namespace MiviBex.Common
{
    public static class DateTimeExtensions
    {
        /// <summary>
        /// 简短日期：当年输出"MM月dd"，否则输出"yyyy年MM月dd日"
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static string ToSimpleDateString(this DateTime dt)
        {
            // Compares with the local current year; a date from this year drops the year and the 日
            // suffix.
            if (dt.Year == DateTime.Now.Year)
            {
                return dt.Month.ToString("00") + "月" + dt.Day.ToString("00");
            }

            return dt.ToString("yyyy年MM月dd日");
        }

        /// <summary>
        /// 获取该月的第一天
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static DateTime GetFirstDayOfMonth(this DateTime dt)
        {
            // Moves back Day-1 days, so the 15th moves back 14 days, and keeps the time of day.
            return dt.AddDays(1 - dt.Day);
        }

        /// <summary>
        /// 获取该月最后一天的  DateTime
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static DateTime GetLastDayOfMonth(this DateTime dt)
        {
            // AddMonths clamps to the last valid day, so Jan 31 becomes Feb 28 or 29, then Feb 1,
            // then one day earlier, Jan 31; the time of day is kept.
            return dt.AddMonths(1).GetFirstDayOfMonth().AddDays(-1);
        }

        /// <summary>
        /// 返回DateTime所在日期的结束时间(23:59:59.999)
        /// </summary>
        /// <param name="date"></param>
        /// <returns></returns>
        public static DateTime EndOfDay(this DateTime date)
        {
            // The new value has Kind Unspecified, whatever the Kind of the input; StartOfDay
            // behaves the same.
            return new DateTime(date.Year, date.Month, date.Day, 23, 59, 59, 999);
        }

        /// <summary>
        /// 返回DateTime所在日期的开始时间(00:00:00.000)
        /// </summary>
        /// <param name="date"></param>
        /// <returns></returns>
        public static DateTime StartOfDay(this DateTime date)
        {
            return new DateTime(date.Year, date.Month, date.Day);
        }

        /// <summary>
        /// 当前周第一天
        /// </summary>
        /// <param name="now"></param>
        /// <returns></returns>
        public static DateTime GetFirstDayOfWeek(this DateTime now)
        {
            // Weeks start on Monday: Sunday (0) maps to 6 and steps back six days, while Wednesday
            // (3) steps back two; .Date then clears the time.
            var dayOfWeek = ((int)now.DayOfWeek) - 1;
            if (dayOfWeek == -1) dayOfWeek = 6;

            return now.AddDays(-dayOfWeek).Date;
        }

        /// <summary>
        /// 获取unix时间戳
        /// </summary>
        /// <param name="now"></param>
        /// <returns></returns>
        public static long GetUnixTimestamp(this DateTime now)
        {
            // Gives milliseconds, not seconds, since unixBaseTime. ToUniversalTime treats a value
            // of Kind Unspecified as local time.
            return (long)(now.ToUniversalTime() - unixBaseTime).TotalMilliseconds;
        }

        /// <summary>
        /// unix基础时间
        /// </summary>
        private static readonly DateTime unixBaseTime = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
    }
}
