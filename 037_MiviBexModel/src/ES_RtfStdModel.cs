/*
 * Holds settings for one StdId and RtfId pair, with filter strings, list and tree options and
 * barcode options. Several names also appear on ES_RtfsModel, such as TreeSeparateFill, ListFill
 * and StdValRefresh, but the two classes share no base and copy nothing between them.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_RtfStdModel
	{
	 
		public int StdId{get;set;}
		public int RtfId{get;set;}
		public int No{get;set;}
		public string OpCond{get;set;}
		public string Filter{get;set;}
		public string FilterSpec{get;set;}
		public string FilterSpecListGrp{get;set;}
		public int TreeSeparateFill{get;set;}
		public int ListMultiSel{get;set;}
		public string ListFill{get;set;}
		public int AutoIdGen{get;set;}
		public int NoBindNoId{get;set;}
		public int NewIdBindChg{get;set;}
		public int StdValRefresh{get;set;}
		public int FilterNoMatch{get;set;}
		public int TreeRtnType{get;set;}
		public int UseTypeOf2dBarcode{get;set;}
		public int BarcodeMia{get;set;}
		public int DistinctFromSelf{get;set;}
		public int CheckDescendant{get;set;}
		public int StdMia{get;set;}
    
	}
}
