/*
 * Defines the shared types of a form engine: enums for how a field is edited, how a table is laid
 * out and what role a list item plays. It also declares interfaces for one form, a paged list of
 * records and one table inside a form. IESForm reaches its tables through its Tables dictionary of
 * IESFormTable. Both address a field by an integer rtfId and a row index that defaults to 0, and
 * each interface reports failures through ErrInfo.
 */
using System.Web;
using System.Collections;
using System.Security.Cryptography;
using System.Web.UI.WebControls;
using System.Collections.Generic;


using System.Drawing;//Image

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


//**************************************************************************************************************************  CES
public enum CESEnum_ESWebCoreEditStyle
{
    /// <summary>
    /// Every negative value is a style whose field cannot be edited; -2 has no member, so casting
    /// -2 yields an unnamed value.
    /// </summary>
    DisplayNone=-5,
    VisibitiHidden=-4,
    hiddenV=-3,

    cantEdit = -1, // locked
    textbox =0,    //general, general_Input:
    dropdown = 1,  //dropdown, dropdown_Select:
    tree   = 2,    //tree:
    list   = 3,    // list: 
    dynamic = 4,    //dynamic:
    k2dBarcodeUseTypeEncode = 5, //k2dBarcodeUseTypeEncode:
    k2dBarcodeUseTypeDecode = 6, //k2dBarcodeUseTypeDecode:
    sign      = 7,    //sign
    infoCollection = 8, // fld associatedto info collection subform
    
}
/// <summary>
/// Member names match the edit-style enum only for -1 through 4, so an int cast between the two
/// lines up only there; from 5 on they diverge, for example infoCollection is 8 there but 15 here.
/// </summary>
public enum CESEnum_InputDsType {
    hidden = -2,//hidden
    locked = -1,//locked general_DisplayOnly:
    general = 0,//general, general_Input:
    dropdown = 1,//dropdown, dropdown_Select:
    tree = 2,//tree:
    list = 3,//    list: 
    dynamic = 4,//dynamic:
    qrEncode = 5,    // encode
    qrcode = 6,      // decode
    gps = 7,// gps
    img = 8,//img
    file = 9, // selectfile:     
    location = 10,   // "gpsAddress
    address = 11, //mapAddress:"
    position = 12,//addressGPS
    signature = 13, //signature
    files = 14,//files
    infoCollection = 15, // InformCollection
}


// TABLE layout
public enum CESEnum_RtTableLayout {
    /// <summary>
    /// Numbering starts at 1, so default(CESEnum_RtTableLayout), which is 0, is not a named layout.
    /// </summary>
    Simple = 1, // 1
    ByRow = 2,// 2
    ByCol = 3,//3 
    Cross = 4,// 4
}

// list layout style
public enum Enum_LayoutItemType {
    /// <summary>
    /// No member holds 7 or 8, and the Tel and Action aliases share the values 6 and 9, so
    /// Enum.GetName on those values may return either spelling.
    /// </summary>
    Ttitle = 0,
    Description = 1,
    Features = 2,
    Price = 3,
    OldPrice = 4,
    AmountChange = 5,
    Phone = 6,
    NewForm = 9,
    // CustomHelpers' spellings: a phone number, an action (a new form).
    Tel = Phone, Action = NewForm,
}

/// <summary>
/// Contract for one form instance: case lifecycle (NewCase, OpenCase, DoWi, Save, Delete, Undo,
/// Close), field access by rtfId and row, and row edits on tables named by rttId.
/// </summary>
public interface IESForm {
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
    string TaskName { get; set; }
    bool ReadOnlyTask { get; set; }
    bool QryOnly { get; set; }
    int RttIdOf(int rtfId);
    bool NewCase(bool addRecent = true, bool hasTransData = false);
    bool OpenCase(string rcId, bool readOnly = false, bool addRecent = true);
    bool DoWi(string wiId, string rcId = "", bool redo = false);
    bool Save(string selectedUsers = "", string locationInfos = "");
    bool SaveTempWi(string locationInfos = "");
    bool Delete(string rcId);
    bool Undo(string wiId);
    /// <summary>
    /// FldChanged and SetFldValue take the value first, then the field id and row; FldChanged
    /// returns a string and has a coerce flag that is off by default.
    /// </summary>
    string FldChanged(string v, int rtfId, int i = 0, bool coerce = false);
    string FldValue(int rtfId, int i = 0);
    void SetFldValue(string v, int rtfId, int i = 0, string src = "");
    string JsonStrDtData();
    string JsonStrEmptyRecs();
    string RemoveRow(int rttId, int i);
    string AddEmptyRow(int rttId);
    string AcceptDetEntry(int rttId, int i);
    bool Close();
    string GetTree(string treeName, int rtfId, int i = 0);
    string GetList(string listName, int rtfId, int i = 0, int pageNo = 1, string search = "", string treeName = "");
    bool SetFile2Fld(string fileSpec, int rtfId, int rowIndex = 0);
    bool NeedDeviceAccess();
    /// <summary>
    /// The three ref arguments must be assigned by the caller before the call, since C# requires
    /// definite assignment for ref parameters.
    /// </summary>
    bool GetDynamicStdName(int rtfId, int rowIndex, ref int stdType, ref string stdName, ref int mia);
    string ExecRules(string ruleIds, int rttId, int rowIndex = 0);
    string InterpretQRCode(string codetext, int rtfId, int i = 0);
    string TasksInfo { get; }
    string PromptNextMsg { get; }
    string OkDesc { get; }
    string UpdId { get; }
    Hashtable GetUserList(string type, string cls, int position);
    bool BackWorkItem();
    bool CanUntreadWi { get; set; }
    string DftRtId { get; set; }
    string OpenLink(int rttId, int rowIndex, int rtfId, int r, int c, ref string linkRtId);
    bool CanWatchWfProc { get; set; }
}

/// <summary>
/// Contract for a paged list: GetPage takes a page number defaulting to 0 and an optional filter,
/// and per-row members take a row index i.
/// </summary>
public interface IESFormList {
    CESError ErrInfo { get; }
    string RtId { get; set; }
    string Title { get; set; }
    string filter { get; set; }
    int TotalCount { get; }
    int ItemCount { get; }
    int PageCount { get; }
    int PageNo { get; }
    int PageSize { get; set; }
    string RcId(int i);
    string WiId(int i);
    string RcDesc(int i);
    bool CanUpdate(int i);
    bool CanDelete(int i);
    bool CanUndo(int i);
    bool CanWatchWfProc(int i);
    string FldValue(string fldName, int i);
    string FldSource(string fldName, int i);
    string FldFormat(string fldName, string value);
    bool GetPage(int pageNo = 0, string filter = "");
    bool CanNew { get; }
    MbList Layout { get; set; }
    bool HasLayout { get; }
    void GetLayout();
    string GetPicFldPath(string picNo);
    string GetCustomContent(string contentInnerSpec, int r);
}

/// <summary>
/// Most accessors here come in two overloads, by field name or by rtfId, each with a row index
/// defaulting to 0.
/// </summary>
public interface IESFormTable {
    CESError ErrInfo { get; }
    int RecordNum { get; }
    int FldNum { get; }
    string TableName { get; }
    bool MultiRecords { get; }
    int RttId { get; }
    int LayoutStyle { get; set; }
    void SetTable(int rttId, string name, bool multiRecords = false);
    void AddField(RtFld f);
    object DftValue(string fldName);
    object DftValue(int rtfId);
    string FldValue(string fldName, int i = 0);
    string FldValue(int rtfId, int i = 0);
    string FldSource(string fldName, int i = 0);
    string FldSource(int rtfId, int i = 0);
    void SetFldValue(string v, string fldName, int i = 0, string source = "");
    void SetFldValue(string v, int rtfId, int i = 0, string source = "");
    int AddRow();
    /// <summary>
    /// InsertRow and RemoveRow share the at/num pair with num defaulting to 1; only InsertRow has a
    /// before flag and returns an int.
    /// </summary>
    int InsertRow(int at, bool before = false, int num = 1);
    void RemoveRow(int at, int num = 1);
    bool SaveData(string rcId, string wiId = "");
    bool GetData(string rcId);
    string RecordDesc(int i);
    RtFld Flds(int index);
    RtFld Flds(string fldName);
    IEnumerable<RtFld> Flds();
    FldUiProp GetFldUiProp(string fldName, int i = 0);
    FldUiProp GetFldUiProp(int rtfId, int i);
    void SetFldUiProp(string fldName, int i, FldUiProp prop);
    void SetFldUiProp(int rtfId, int i, FldUiProp prop);
    string GetCalc(int i);
    object FldJsonObj(int rtfId, int i = 0);
    /// <summary>
    /// The JSON exporters default the row index to -1 rather than 0, and take rtfIds as one string.
    /// </summary>
    string Record2JsonString(int i = -1, string rtfIds = "");
    object Record2JsonObj(int i = -1, string rtfIds = "");
    string SummaryFldIds { get; set; }
    string SummaryFldNames { get; set; }
    string FldName(int rtfId);
    bool Extension { get; set; }
    int RowsCount { get; set; }
}
