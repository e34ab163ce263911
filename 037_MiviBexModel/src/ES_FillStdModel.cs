/*
 * Holds one entry keyed by StdId: its type, DtId, Filter, Expr and GrpExpr strings, built-in
 * markers and audit fields. It also carries Std_ID and Std_Val alongside StdId.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_FillStdModel
	{
	 
		/// <summary>
		/// StdId is an int while Std_ID is a string; they are independent properties, so setting
		/// one leaves the other unchanged.
		/// </summary>
		public int StdId{get;set;}
		public string StdName{get;set;}
		public int StdType{get;set;}
		public int BuiltIn{get;set;}
		public int BuiltInId{get;set;}
		public int DsType{get;set;}
		public int DtId{get;set;}
		public string Filter{get;set;}
		public string Expr{get;set;}
		public int Mia{get;set;}
		public int CreUId{get;set;}
		public string CreUName{get;set;}
		public DateTime CreTime{get;set;}
		public int UpdUId{get;set;}
		public string UpdUName{get;set;}
		public DateTime UpdTime{get;set;}
		public int OtherCanUpd{get;set;}
		public string GrpExpr{get;set;}
		public int UseIsNull{get;set;}
		public int ClassId{get;set;}
		// The standard as the standards' mapping (ES_DataFieldBLL.Get_BIStdFld) reads it.
		public string Std_ID{get;set;}
		public string Std_Val{get;set;}
    
	}
}
