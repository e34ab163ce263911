using System.Text.RegularExpressions;

namespace MiviBex.Common
{
    public static class RegexHelper
    {
        /// <summary>
        /// True when the text is a whole number of digits.
        /// </summary>
        public static bool IsIntNum(string str)
        {
            return str != null && Regex.IsMatch(str, @"^\d+$");
        }

        public static string SqlFilter(string source)
        {
            return CommonHelper.SqlFilter(source);
        }
    }
}
