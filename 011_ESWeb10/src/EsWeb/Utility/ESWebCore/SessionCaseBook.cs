/*
 * Helpers that mimic VB-style checks and read spreadsheet-style values, plus a serializable
 * container for one case book. The helpers test whether strings parse as numbers or dates, read
 * resource strings with a fallback, name weekdays, turn OLE date serials into text, and split
 * A1-style cell addresses into row and column numbers. SessionCaseBook groups book info, workbook
 * data and tables, and builds itself from serialized data through its base class.
 */
using EsWeb.Models;
using System;
using System.Data;
using System.DirectoryServices;
using System.Reflection.Emit;
using System.Runtime.Serialization;
using System.Text;

namespace EsWeb.Utility.ESWebCore
{
    internal static class VBFuncs
    {
        public static bool IsNumeric(string exp)
        {
            double result;
            return double.TryParse(exp, out result);
        }

        public static bool IsDate(string exp)
        {
            DateTime result;
            return DateTime.TryParse(exp, out result);
        }

        /// <summary>
        /// Treats both a missing resource and an empty string as absent, so callers get defaultVal
        /// in either case.
        /// </summary>
        public static string GetString(this System.Resources.ResourceManager rm, string code, string defaultVal = "")
        {
            var result = rm.GetString(code);
            if (string.IsNullOrEmpty(result))
            {
                return defaultVal;
            }
            else
            {
                return result;
            }
        }

        /// <summary>
        /// Uses the spreadsheet numbering where 1 is Sunday; the modulo wraps 8 back to Sunday and
        /// 7 to Saturday.
        /// </summary>
        public static string WeekdayName(int weekday)
        {
            var dtf = System.Globalization.CultureInfo.CurrentCulture
                .GetFormat(typeof(System.Globalization.DateTimeFormatInfo))
                as System.Globalization.DateTimeFormatInfo;

            // xlSunday  1
            return dtf.GetDayName((DayOfWeek)((weekday - 1) % 7));

        }

        /// <summary>
        /// Reads an OLE Automation date serial, for example "0.5" becomes "1899-12-30 12:00:00";
        /// double.Parse throws on non-numeric text.
        /// </summary>
        internal static string numToDate(string v)
        {
            double val = double.Parse(v);
            DateTime dt = System.DateTime.FromOADate(val);
            return dt.ToString("yyyy-MM-dd HH:mm:ss");
        }

        /// <summary>
        /// For example, "$B$12" becomes "B12", with rn 12 and cn 2. Returns false if there are no
        /// digits or the row is above 65535.
        /// </summary>
        public static bool CellInterpreter(string CellAddr, ref int rn, ref int cn)
        {
            //返回行号 列号
            var ccAA = CellAddr.Replace("$", "");
            if (ccAA.Length == 0)
            {
                return false;
            }
            string ca = "";
            string rs = "";
            for (int i = 0; i < ccAA.Length; i++)
            {
                var cd = ccAA[i];
                if (cd >= '0' && cd <= '9')
                {
                    rs = ccAA.Substring(i);
                    break;
                }
                ca += cd;
            }
            if (!int.TryParse(rs, out rn))
            {
                return false;
            }
            if (rn > 65535)
            {
                return false;
            }
            cn = ColInterpreter(ca);
            return true;
        }

        /// <summary>
        /// Reads the letters as a base-26 number with A as 1, so "AB" gives 1*26+2 = 28; it expects
        /// uppercase letters.
        /// </summary>
        public static int  ColInterpreter(string colA)
        {
            var ca = colA.Replace("$", "");
            int cn = 0;

            char chr;
            var uka = 65;
            for (int i = 0; i < ca.Length; i++)
            {
                chr = ca[i];
                cn = (cn * 26) + (chr - uka + 1);
            }
            return cn;
        }


    }

    [Serializable]
    public class SessionCaseBook: JsonSerializeObj
    {
        public CaseBookInfo bookInfo;
        public XlBookData xlBookData;
        public XlTables xlTables;

        public SessionCaseBook() { }
        /// <summary>
        /// Deserialization constructor that passes the stored data to the base class.
        /// </summary>
        public SessionCaseBook(SerializationInfo info, StreamingContext context) : base(info, context) {}
    }

}
