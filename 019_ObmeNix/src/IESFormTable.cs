/*
 * Declares a table of RtFld fields holding records addressed by row index i, with most field
 * accessors given both by field name and by rtfId. SetTable and AddField set up its identity and
 * fields. GetData and SaveData load and store records for an rcId. Rows are added, inserted and
 * removed by index, and records can be turned into JSON strings or objects.
 */
using System.Collections.Generic;
/// <summary>
/// ESFormTable是一个多记录表，就是Excel里的一张表。它可以包含一到无限多条记录。rttId第一条记录是主记录，之后是明细记录。它有一组字段（Flds）
/// </summary>
	public interface IESFormTable
	{
        CESError ErrInfo { get; }

        //property
        int RecordNum { get; }
        int FldNum { get; }
		string TableName { get; }
        bool MultiRecords { get; }
        int RttId { get; }
        int LayoutStyle { get; set; }

		//method
		void SetTable(int rttId, string name, bool multiRecords);

		void AddField(RtFld f);

		object DftValue(string fldName);

        object DftValue(int rtfId);

		string FldValue(string fldName, int i = 0);
		string FldValue(int rtfId, int i = 0);
		string FldSource(string fldName, int i = 0);
		string FldSource(int rtfId, int i = 0);
		void SetFldValue(string v, string fldName, int i = 0, string source="");

		void SetFldValue(string v, int rtfId, int i = 0, string source="");
        
		int AddRow(); //:index of  new row(0 based)
        
		/// <summary>
		/// before and num default to false and 1, so a call with only at inserts one row, and the
		/// int result is returned to the caller.
		/// </summary>
		int InsertRow(int at, bool before = false, int num = 1);
        
		void RemoveRow(int at, int num = 1);

		bool SaveData(string rcId, string wiId = "");
        
		bool GetData(string rcId);

        string RecordDesc(int i);

		RtFld Flds(int index);
   
		RtFld Flds(string fldName);
        IEnumerable<RtFld> Flds();

        FldUiProp GetFldUiProp(string fldName, int i);
        FldUiProp GetFldUiProp(int rtfId, int i);
        void SetFldUiProp(string fldName, int i, FldUiProp prop);
        void SetFldUiProp(int rtfId, int i, FldUiProp prop);

        string GetCalc(int i);

        object FldJsonObj(int rtfId, int i = 0);
        string Record2JsonString(int i = -1,string rtfIds="");
        object Record2JsonObj(int i = -1,string rtfIds="");

        string SummaryFldIds { get; set; }
        string SummaryFldNames { get; set; }
        string FldName(int rtfId);
        bool Extension { get; set; }
        int RowsCount { get; set; }
    }
