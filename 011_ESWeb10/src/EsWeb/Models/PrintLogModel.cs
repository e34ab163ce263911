using System;

namespace EsWeb.Models
{
    /// <summary>A print of a case as the form's print log lists it (FormController.GetPrintLog).</summary>
    public class PrintLogModel
    {
        public int LogId { get; set; }
        public string Name { get; set; }
        public string Printer { get; set; }
        public string PrintPage { get; set; }
        public string PrintType { get; set; }
        public DateTime PrintTime { get; set; }
        public string Error { get; set; }
    }
}
