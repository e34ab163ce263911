/*
 * Describes one rule by RuleId and RtId, with its type, spec and filter strings, AppOrder, audit
 * fields and Ver. Its table details come as strings, DtName, SDts, TIds and JoinCond, whose format
 * this class does not check.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_RulesModel
	{
		public string RuleId{get;set;}
		public string RtId{get;set;}
		public string RuleName{get;set;}
		public string RuleDesc{get;set;}
		public int RuleType{get;set;}
		public string RuleSpec{get;set;}
		public int AppOrder{get;set;}
		/// <summary>
		/// Op is a string here, while ES_RuleFillModel and ES_StdFldModel declare Op as int, so
		/// values can't be assigned across without conversion.
		/// </summary>
		public string Op{get;set;}
		public string FilterCond{get;set;}
		public int DbType{get;set;}
		public string TIds{get;set;}
		public DateTime CreTime{get;set;}
		public int CreUId{get;set;}
		public string CreUName{get;set;}
		public DateTime UpdTime{get;set;}
		public int UpdUId{get;set;}
		public string UpdUName{get;set;}
		public int Ver{get;set;}
		public int UseIsNull{get;set;}
		public int NotAddRcIdRel{get;set;}
		public int AppHide{get;set;}
		public int AppMenu { get; set; }
		public string DtName { get; set; }
		public string SDts { get; set; }
		public string JoinCond { get; set; }
        
	}
}
