/*
 * Holds one entry under a string RuleId, with an int RtfIdDest, an Expr string, a FldName string
 * and int Op, Ord, Num and Locked values. Op is an int here but a string on ES_RulesModel.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_RuleFillModel
	{
	 
		public string RuleId{get;set;}
		public int RtfIdDest{get;set;}
		public string Expr{get;set;}
		public int Op{get;set;}
		public int Ord{get;set;}
		public int Num{get;set;}
		public int Locked{get;set;}
		public string FldName{get;set;}
    
	}
}
