using System;

namespace ESBasic.Helpers
{
    /// <summary>The time the site stamps its records with.</summary>
    public static class DateTimeHelper
    {
        public static DateTime Now { get { return DateTime.Now; } }
    }
}
