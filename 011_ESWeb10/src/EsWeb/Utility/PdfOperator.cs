using System;
using System.Collections.Generic;

namespace EsWeb.Utility
{
    /// <summary>The exports' conversion of workbooks to PDF, handed on to SpireHelper.</summary>
    public static class PdfOperator
    {
        public static bool Excel2PDF(string source, string target)
        {
            return SpireHelper.SpireHelper.Excel2PDF(source, target);
        }

        /// <summary>Converts each workbook (key) to its PDF (value); progress gets the share done, 0 to 100.</summary>
        public static void Excel2PDF(Dictionary<string, string> files, Action<double> progress)
        {
            int done = 0;
            foreach (var kv in files)
            {
                if (!Excel2PDF(kv.Key, kv.Value)) throw new Exception("The PDF of " + System.IO.Path.GetFileName(kv.Key) + " could not be made.");
                progress?.Invoke(++done * 100.0 / files.Count);
            }
        }
    }
}
