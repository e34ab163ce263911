/*
 * Bundles three identifier strings with one template model, all unset until assigned.
 */
namespace MiviBex.Model
{
    public class ES_BITemplateModel
    {
        public string ExcelServerRCID { get; set; }
        public string ExcelServerWIID { get; set; }
        public string ExcelServerRTID { get; set; }
        public ES_TmpModel Template { get; set; }
    }
}
