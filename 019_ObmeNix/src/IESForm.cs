/*
 * Declares the contract for a form that works on one case at a time: its ids (RtId, RcId, WiId),
 * permission and read-only flags, and a dictionary of tables keyed by string. It also declares
 * operations to create, open, save, delete and undo cases and work items. Field reads and writes
 * are addressed by rtfId plus a row index i that defaults to 0. Detail rows are added, removed and
 * accepted by rttId.
 */
using System.Collections.Generic;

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
        Dictionary<string, object> Dropdowns { get; }
        string ManualRules { get; set; }
        int TaskId { get; set; }
        string TaskName {get;set;}

        bool ReadOnlyTask { get; set; }
        bool QryOnly { get; set; }

        int RttIdOf(int rtfId);

        /// <summary>
        /// Both flags are optional, so a bare NewCase() passes addRecent true and hasTransData
        /// false.
        /// </summary>
        bool NewCase(bool addRecent=true, bool hasTransData = false);
		bool OpenCase(string rcId, bool readOnly = false, bool addRecent = true);

		bool DoWi(string wiId, string rcId = "", bool redo = false);

		/// <summary>
		/// Both arguments default to empty strings, so Save() with no arguments is a valid call.
		/// </summary>
		bool Save(string selectedUsers="", string locationInfos="");
		bool SaveTempWi(string locationInfos="");

		bool Delete(string rcId);

		bool Undo(string wiId);

		string FldChanged( string v, int rtfId, int i = 0,bool coerce = false);

		string FldValue(int rtfId, int i = 0);
		void SetFldValue(string v, int rtfId, int i = 0, string src = "");

        string JsonStrDtData();
        string JsonStrEmptyRecs();

        string RemoveRow(int rttId, int i);
		string AddEmptyRow(int rttId);
		string AcceptDetEntry(int rttId, int i);

		bool Close();
	
		string GetTree(string treeName, int rtfId, int i = 0);
		/// <summary>
		/// pageNo defaults to 1, while search and treeName default to empty.
		/// </summary>
		string GetList(string listName, int rtfId, int i = 0, int pageNo = 1, string search = "",string treeName="");

		bool SetFile2Fld( string fileSpec, int rtfId, int rowIndex = 0);

		bool NeedDeviceAccess();

        /// <summary>
        /// Besides the bool result, it hands back values through ref stdType, stdName and mia, so
        /// C# requires callers to assign all three before the call.
        /// </summary>
        bool GetDynamicStdName(int rtfId, int rowIndex, ref int stdType, ref string stdName, ref int mia);

        string ExecRules(string ruleIds, int rttId, int rowIndex = 0);

        string InterpretQRCode(string codetext, int rtfId, int i=0);

        string TasksInfo { get;}


        string PromptNextMsg { get; }

        string OkDesc { get; }

        string UpdId { get; }


        /// <summary>
        /// The result is a non-generic Hashtable, so callers cast what they read from it.
        /// </summary>
        System.Collections.Hashtable GetUserList(string type, string cls, int position);        
        bool BackWorkItem();

        bool CanUntreadWi { get; set; }

        string DftRtId { get; set; }
        /// <summary>
        /// The returned string is separate from linkRtId, which comes back through ref, so the
        /// caller must assign linkRtId first.
        /// </summary>
        string OpenLink(int rttId, int rowIndex, int rtfId, int r, int c, ref string linkRtId);

        bool CanWatchWfProc { get; set; }
    }
