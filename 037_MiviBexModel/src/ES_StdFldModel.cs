using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	/// <summary>
	/// Every member is an int except DispName, so a new instance has zeros throughout and a null
	/// DispName.
	/// </summary>
	public class ES_StdFldModel
	{
        public const string Tablename = "ES_StdFld";
	 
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
    
	}
}
