/*
 * Holds one FldId and StdId pair with int list, filter and tree settings, a DispName, and a second
 * set of members starting at Std_Fld_ID.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_StdFldModel
	{
        /// <summary>
        /// Same const pattern as ES_RttsModel.Tablename: its value is embedded in any assembly
        /// compiled against it.
        /// </summary>
        public const string Tablename = "ES_StdFld";
	 
		/// <summary>
		/// FldId and StdId are ints, while Std_ID and Std_Map_ID below are strings; the two sets
		/// are separate, and setting one changes nothing in the other.
		/// </summary>
		public int FldId{get;set;}
		public int StdId{get;set;}
		public int Op{get;set;}
		public int IsReturn{get;set;}
		public int OrdType{get;set;}
		public int GrpInList{get;set;}
		public int HiddenInList{get;set;}
		public string DispName{get;set;}
		public int Num{get;set;}
		public int IsFilter{get;set;}
		public int TreeId{get;set;}
		public int TreeFldId{get;set;}
		public int DispTotal{get;set;}
		public int DtId{get;set;}
		// The field and its standard as the standards' mapping (ES_DataFieldBLL.Get_BIStdFld) reads them, with the mapping it gives.
		public int Std_Fld_ID{get;set;}
		public string Std_ID{get;set;}
		public string Fld_Code{get;set;}
		public string Std_Val{get;set;}
		public string Std_Map_Name{get;set;}
		public string Std_Map_ID{get;set;}
		public string Std_Map_Val{get;set;}
    
	}
}
