/*
 * Describes one entry by ObjId, with ObjName, ObjNo, ObjType, ClassId, OpType and QryOnly, plus
 * creation and update user ids, names and times. Unset times read as DateTime.MinValue.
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
	public class ES_BOModel
	{
	 
		public int ObjId{get;set;}
		public string ObjName{get;set;}
		public int ObjType{get;set;}
		public int ClassId{get;set;}
		public int OpType{get;set;}
		public string ObjNo{get;set;}
		public int QryOnly{get;set;}
		public int CreUId{get;set;}
		public string CreUName{get;set;}
		public DateTime CreTime{get;set;}
		public int UpdUId{get;set;}
		public string UpdUName{get;set;}
		public DateTime UpdTime{get;set;}
    
	}
}
