/*
 * Holds static SQL helper state: a token regex and three dictionaries, null until assigned.
 */
namespace VelbeTra
{
    using ESCore3.Source;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Text.RegularExpressions;
    using System.Transactions;
    using CoESDBWrapperLib;
    using ESCore3.Public;

    public static class SqlHelper
    {
        /// <summary>
        /// Matches $, # or @ delimited tokens with an optional ? and .nnn suffixes, e.g. #Fld.001#,
        /// or a bare &amp;#.
        /// </summary>
        private static Regex systemClass = new Regex(@"[\$\#\@]\??[\w\:\#]+(?:\.[0-9]{3})*[\$\#\@]|&#");
        public static Dictionary<CESEnum_SysFld, string> sysFldName;
        private static Dictionary<string, string> nameLookup;
        private static Dictionary<string, string> aliasLookup;
    }
}
