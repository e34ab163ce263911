/*
 * Describes one task by TId within PId and RtId, with its type, name, description, shape name and
 * many int switches for read-only mode, notices, return, joint handling, saving and printing.
 * PIdNew, RtIdNew and TIdNew repeat the types of PId, RtId and TId as a second set of ids.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
namespace MiviBex.Model
{
	public class ES_WfTaskModel
	{
        public int TId{get;set;}
		public int PId{get;set;}
		public int TType{get;set;}
		public string RtId{get;set;}
		public string TName{get;set;}
		public string TDesc{get;set;}
		public string ShapeName{get;set;}
		public int Flag{get;set;}
		public int IfReadOnly{get;set;}
		public int IfSendSms{get;set;}
		public int IfSendEmail{get;set;}
		public int CanReturn{get;set;}
		public int PIdNew{get;set;}
		public string RtIdNew{get;set;}
		public int TIdNew{get;set;}
		public int JointType{get;set;}
		public int JointNum{get;set;}
		public int JointNumType{get;set;}
		public int IfJointData{get;set;}
		public int QuickOpen{get;set;}
		/// <summary>
		/// SaveCaption and SavePrompt are the only strings besides the ids, names and ShapeName,
		/// and they stay null until set.
		/// </summary>
		public string SaveCaption { get; set; }
		public string SavePrompt { get; set; }
		public int DelFlag{get;set;}
		public int CommitByDataWriter{get;set;}
		public int LogoutAfterCommit{get;set;}
		public int SaveRetData{get;set;}
		public int BackData{get;set;}
		public int NoTempSave{get;set;}
		public int PrtEnabled{get;set;}
		public int CanBatchDealWi { get; set; }
		public int PrtReadEnabled { get; set; }
    
	}

    
}
