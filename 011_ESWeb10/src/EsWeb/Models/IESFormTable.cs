using System.Collections.Generic;

namespace EsWeb.Models
{
    /// <summary>
    /// Field members take either a field name or an rtfId. The row index i defaults to 0.
    /// </summary>
    public interface IESFormTable
    {
        CESError ErrInfo { get; }

        int RecordNum { get; }
        int FldNum { get; }
        int LayoutStyle { get; set; }

        string TableName { get; }
        bool MultiRecords { get; }
        int RttId { get;}

        void SetTable(int rttId, string name, bool multiRecords = false);
        void AddField(RtFld f);
        object DftValue(string fldName);
        object DftValue(int rtfId);
        string FldValue(string fldName, int i = 0 );
        string FldValue(int rtfId, int i = 0 );
        string FldSource(string fldName, int i = 0 );
        string FldSource(int rtfId, int i = 0 );
        void SetFldValue(string v, string fldName, int i = 0, string source = "" );
        void SetFldValue(string v, int rtfId, int i = 0, string source = "" );
        int AddRow();
        /// <summary>
        /// at is the row position, before is false by default, and num defaults to one row.
        /// </summary>
        int InsertRow(int at, bool before = false, int num = 1 );
        void RemoveRow(int at, int num = 1);
        bool SaveData(string rcId, string wiId = "");
        bool GetData(string rcId);
        string RecordDesc(int i); // 根据描述字段的格式及记录中相应字段值获取格式化描述值
        string SummaryFldIds{get;set;}
        string SummaryFldNames { get; set; }

        RtFld Flds(int index);
        RtFld Flds(string fldName);
        IEnumerable<RtFld> Flds(); // 迭代容器

        FldUiProp GetFldUiProp(string fldName, int i);
        FldUiProp GetFldUiProp(int rtfId, int i);
        void SetFldUiProp(string fldName, int i, FldUiProp prop);
        void SetFldUiProp(int rtfId, int i, FldUiProp prop);

        string GetCalc(int i);
        object FldJsonObj(int rtfId, int i =0);
        /// <summary>
        /// Here i defaults to -1, not 0 as in the field calls, and rtfIds defaults to empty.
        /// </summary>
        string Record2JsonString(int i = -1, string rtfIds = "");
        object Record2JsonObj(int i = -1, string rtfIds = "");
        string FldName(int rtfId);
        bool Extension{get; set;}

        int RowsCount{get; set;}
        int MaxRn{get; set;}
        int CountRn{get; set;}
        int CountCn{get; set;}
    }
}
