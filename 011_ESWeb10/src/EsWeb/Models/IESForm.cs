using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;



namespace EsWeb.Models
{
    /// <summary>
    /// One open form record. Field calls identify a field by rtfId and a row by index i, which is 0
    /// when omitted, so single-record tables need no index.
    /// </summary>
    public interface IESForm
    {
        CESError ErrInfo { get; }
        string RtId { get; set; }
        string RtName { get; set; }
        string RcId { get; set; }
        string WiId { get; set; }
        bool isNewForm { get; }
        bool CanUpdate { get; set; }
        bool CanDelete { get; set; }
        bool CanDeleteDetails { get; }
        bool CanUndo { get; set; }
        bool CanSaveTempWi { get; }
        string LstWiId { get; set; }
        Dictionary<string, IESFormTable> Tables { get; }
        bool ReadOnly { get; }
        string kk { get; }
        Dictionary<string, Object> Dropdowns { get; }
        string ManualRules { get; set; }
        int TaskId { get; set; }
        string TaskName { get; set; }        
        bool ReadOnlyTask { get; set; }
        bool QryOnly { get; set; }

        int RttIdOf(int rtfId);
        bool NewCase(bool addRecent = true, bool hasTransData = false);
        bool OpenCase(string rcId, bool readOnly = false, bool addRecent = true);
        bool DoWi(string wiId, string rcId = "", bool redo=false);
        bool Save(string selectedUsers = "", string locationInfos =""); // 保存当前表格数据
        bool SaveTempWi(string locationInfos =""); // 临时保存当前会话
        bool Delete(string rcId);
        bool Undo(string wiId);  // 驳回
        /// <summary>
        /// The value comes first, then the field id and row. coerce is false by default.
        /// </summary>
        string FldChanged(string v, int rtfId, int i = 0, bool coerce = false);  // FormView_FieldChanged
        string FldValue(int rtfId, int i = 0); // FormView_FldValue
        /// <summary>
        /// The value comes first, then the field id and row. src defaults to empty.
        /// </summary>
        void SetFldValue(string v, int rtfId, int i = 0, string src = ""); // FormView_SetFldValue
        string JsonStrDtData();  // FormView_DtData
        string JsonStrEmptyRecs();  // FormView_EmptyRecs
        string RemoveRow(int rttId, int i);    // FormView_RemoveRow
        string AddEmptyRow(int rttId);    // FormView_AddEmptyRow
        string AcceptDetEntry(int rttId, int i); // FormView_AcceptDetEntry
        bool Close(); // FormView_CloseThisCase 关闭当前打开中的工作记录

        string GetTree(string treeName, int rtfId, int i = 0); // 树格字段树形列表 FormView_GetTree
        /// <summary>
        /// pageNo starts at 1 here, unlike row indexes, which start at 0.
        /// </summary>
        string GetList(string listName, int rtfId, int i = 0, int pageNo = 1, string search = "", string treeName = ""); // 获取List类型字段的下拉候选列表   FormView_GetList
        bool SetFile2Fld(string fileSpec, int rtfId, int rowIndex = 0);
        bool NeedDeviceAccess(); // 当前表格中是否有需要访问GPS、摄像头、扫描仪等设备的字段
        bool GetDynamicStdName(int rtfId, int rowIndex, ref int stdType, ref string stdName, ref int mia);
        string ExecRules(string ruleIds, int rttId, int rowIndex = 0); // 功能函数 ExecRules  
        string InterpretQRCode(string codetext, int rtfId, int i = 0); // FormView_InterpretQRCode

        string TasksInfo { get; }
	    string PromptNextMsg { get; }	// extra prompt for save
	    string OkDesc { get; }	// description for confirmation

        string UpdId{get;}
        Hashtable GetUserList(string type, string cls, int position); // 获取用户列表，用于指定办理人
        bool BackWorkItem(); // FormView_BackWorkItem  
        bool CanUntreadWi { get; set; }
        string DftRtId { get; set; }
        string OpenLink(int rttId, int rowIndex, int rtfId, int r, int c, ref string linkRtId); // FormView_OpenLink
        bool CanWatchWfProc { get; set; }
    }
}
