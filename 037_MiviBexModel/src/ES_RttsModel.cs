/*
 * Holds one ES_Rtts entry by RttId, tied to RtId, SheetId and DtId, with int flags and an Alias
 * string.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_RttsModel
    {
        /// <summary>
        /// A const, so it belongs to the type, and other assemblies that read it embed the value
        /// when they compile; changing it needs them rebuilt.
        /// </summary>
        public const string Tablename = "ES_Rtts";
        public int RttId { get; set; }
        public string RtId { get; set; }
        public int SheetId { get; set; }
        public int DtId { get; set; }
        public int OccurNo { get; set; }
        public int Style { get; set; }
        public int Extendable { get; set; }
        public int Extendable1 { get; set; }
        public int IfHidden { get; set; }
        public int Num { get; set; }
        public string Alias { get; set; }
        public int HasGrp { get; set; }
        public int Required { get; set; }
        
	}
}
