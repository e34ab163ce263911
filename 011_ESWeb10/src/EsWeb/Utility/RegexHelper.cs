using System.Text.RegularExpressions;

namespace EsWeb.Utility
{
    public static class RegexHelper
    {
        /// <summary>Whether the text is digits only (a bank account number).</summary>
        public static bool IsNumberic(string s)
        {
            return s != null && Regex.IsMatch(s, @"^\d+$");
        }
    }
}
