/// <summary>
/// Integer-backed enumerations used across the program: document query filters and states, log
/// object and operation kinds, access and application numbers, comparison operators, data source,
/// transaction and layout choices, formatting options, error codes and error levels. Every member
/// has an explicit value, so moving members around does not change their numbers. Several enums
/// start at 1, among them CESEnum_BGImgLayout, CESEnum_CompOp, CESEnum_FontClass and
/// CESEnum_DOCCOLS_DM. In those, 0, the default of an unset variable, names no member.
/// </summary>
public enum CESENUM_DMDOCS_FILTER : int
{
    kFilterRepositoryId = 0,
    kFilterFolderId = 1,
    kFilterFolderIdIncludeSubDir = 2,
    kFilterRcIdBeLinked = 3,
    kFilterDocIds = 4,
    kFilterDocIdGetLinkDocs = 5,
    kFilterDocIdGetDependDocs = 6,
    kFilterDocIdGetBeDependDocs = 7,
}

public enum CESENUM_DMDOC_STATE : int
{
    kDmDocStateReadonly = 0,
    kDmDocStateCheckedout = 1,
}

public enum CESENUM_DMLOG_OBJTYPE : int
{
    /// <summary>
    /// kObjUnknow here and kDmLogOpUnknow below are 0, so an unset field of either type reads as
    /// its unknown kind.
    /// </summary>
    kObjUnknow = 0,
    kObjIsRepository = 1,
    kObjIsFolder = 2,
    kObjIsDoc = 3,
    kObjIsBaseLine = 4,
}

public enum CESENUM_DMLOG_OPTYPE : int
{
    kDmLogOpUnknow = 0,
    kDmLogOpAdd = 1,
    kDmLogOpUpdate = 2,
    kDmLogOpDelete = 3,
    kDmLogOpCheckOut = 4,
    kDmLogOpCancelCheckOut = 5,
    kDmLogOpCheckIn = 6,
    kDmLogOpBackUp = 7,
    kDmLogOpTransfer = 8,
    kDmLogOpChangeFolder = 9,
    kDmLogOpOnlineOpen = 10,
}

public enum CESEnum_AclType : int
{
    /// <summary>
    /// Starts at 1, so a default 0 matches no access type.
    /// </summary>
    CreDir = 1,
    DownLoadFile = 2,
    DownLoadFolder = 3,
    UpLoadFile = 4,
    UpLoadFolder = 5,
}

public enum CESEnum_AppNo : int
{
    AdminConsole = 0,
    ExcelClient = 1,
    Web = 2,
    WebUpload = 3,
    SysConsole = 4,
    Service = 5,
    MiviBex = 6,
}

public enum CESEnum_AttchFldType : int
{
    None = 0,
    ComputeFld = 1,
    JoinFld = 2,
}

public enum CESEnum_BGImgLayout : int
{
    Tile = 1,
    Center = 2,
    Stretch = 3,
    Zoom = 4,
    Fill = 5,
}

public enum CESEnum_BKLogScope : int
{
    /// <summary>
    /// Each value is a distinct power of two, so scopes can be combined with bitwise OR and tested
    /// with AND; for example OptLog | MailLog is 1 + 8 = 9.
    /// </summary>
    OptLog = 1,
    LoginLog = 2,
    ImLog = 4,
    MailLog = 8,
    SmsLog = 16,
}

public enum CESEnum_BannerBuiltInId : int
{
    Custom = 0,
    Navigation = 1,
    System = 2,
    Design = 3,
    RepCaseData = 4,
    NFS = 5,
    DocManage = 6,
    BI = 7,
}

public enum CESEnum_BaseType : int
{
    /// <summary>
    /// The numbering has gaps (4, 5, 9 and 10 are unused), so casting one of those integers gives a
    /// value that matches no member.
    /// </summary>
    esBaseTypeNum = 1,
    esBaseTypeString = 2,
    esBaseTypeDate = 3,
    esBaseTypePic = 6,
    esBaseTypeLink = 7,
    esBaseTypeNText = 8,
    esBaseTypeFpTmp = 11,
}

public enum CESEnum_CasePicUseFor : int
{
    caseForm = 0,
    addProp = 1,
}

public enum CESEnum_CompOp : int
{
    opEqual = 1,
    opNotEqual = 2,
    opGT = 3,
    opGE = 4,
    opLT = 5,
    opLE = 6,
    opBetween = 7,
    opLike = 8,
    opNotNull = 9,
    opNull = 10,
    opRepeat = 11,
    opCount = 12,
    opIn = 13,
}

public enum CESEnum_CrossTabMark : int
{
    Data = 0,
    Row = 1,
    Col = 2,
}

public enum CESEnum_CrossTabShowType : int
{
    ByDataCount = 0,
    ByRowCol = 1,
}

public enum CESEnum_DBTransType : int
{
    NotUseTrans = 0,
    LocalTrans = 1,
    DistributedTrans = 2,
}

public enum CESEnum_DM_Err : int
{
    /// <summary>
    /// Codes fall into groups: 10000 for the connection, 20201 to 20210 for the NFS wrapper, and
    /// 20011 for a missing folder, which sits outside the wrapper range.
    /// </summary>
    kCesErrBoConnNotExists = 10000,
    kCesErrNfsWrapperFnConnect = 20201,
    kCesErrNfsWrapperFnMk = 20202,
    kCesErrNfsWrapperFnUploadFile = 20203,
    kCesErrNfsWrapperFnRenameFile = 20204,
    kCesErrNfsWrapperFnDownFile = 20205,
    kCesErrNfsWrapperFnCopyFileTo = 20206,
    kCesErrNfsWrapperFnDeleteFile = 20207,
    kCesErrNfsWrapperFnRenameFolder = 20208,
    kCesErrNfsWrapperServerPort = 20209,
    kCesErrNfsWrapperDownLoad = 20210,
    kCesErrDmFolderNotExists = 20011,
}

public enum CESEnum_DOCCOLS_DM : int
{
    /// <summary>
    /// Column numbers run from 1 to 21 without gaps.
    /// </summary>
    Image = 1,
    Id = 2,
    CheckOutById = 3,
    FolderId = 4,
    DMId = 5,
    PathId = 6,
    DocName = 7,
    Path = 8,
    FileName = 9,
    DocType = 10,
    State = 11,
    VersionDM = 12,
    OperateTime = 13,
    CopyLoc = 14,
    CheckoutByName = 15,
    CreatorName = 16,
    CreateTime = 17,
    OperatorName = 18,
    Size = 19,
    Flag = 20,
    DMTvType = 21,
}

public enum CESEnum_DataFormat_UseRange : int
{
    OnlyData = 0,
    OnlyTitle = 1,
    All = 2,
}

public enum CESEnum_DataFormat_Usefor : int
{
    Tmp = 0,
    Word = 1,
    Qry = 2,
    Shape = 3,
    AttchFld = 4,
    View = 5,
}

public enum CESEnum_DsType : int
{
    AppDb = 0,
    ForeignDB = 1,
    Apphisdb = 2,
}

public enum CESEnum_DynamicLayout : int
{
    Flat = 0,
    Compant = 1,
}

public enum CESEnum_ErrLevel : int
{
    general = 0,
    info = 1,
    sessionterminated = 2,
    fatal = 3,
}

public enum CESEnum_ExportFileType : int
{
    WordOrExcelOnly = 0,
    PdfOnly = 1,
    All = 2,
}

public enum CESEnum_FWSendState : int
{
    /// <summary>
    /// All is -1, outside the 0 to 2 range of Wait, Succ and Fail, so it cannot collide with any of
    /// those states.
    /// </summary>
    All = -1,
    Wait = 0,
    Succ = 1,
    Fail = 2,
}

public enum CESEnum_FiscalMonthInYear : int
{
    thisYear = 0,
    lastYear = 1,
}

public enum CESEnum_FldMeanForFpMatch : int
{
    kMatchUserName = 0,
    kMatchUserLogin = 1,
    kMatchDeptNo = 2,
    kMatchDeptFullName = 3,
    kMatchRoleName = 4,
}

public enum CESEnum_FontClass : int
{
    Normal = 1,
    Numerial = 2,
    DateTime = 3,
    Time = 4,
    Custom = 5,
}

public enum CESEnum_FontDateTimeType : int
{
    /// <summary>
    /// Formats run 1 to 9 here and 1 to 8 in CESEnum_FontTimeType; neither enum defines 0.
    /// </summary>
    Format1 = 1,
    Format2 = 2,
    Format3 = 3,
    Format4 = 4,
    Format5 = 5,
    Format6 = 6,
    Format7 = 7,
    Format8 = 8,
    Format9 = 9,
}

public enum CESEnum_FontTimeType : int
{
    Format1 = 1,
    Format2 = 2,
    Format3 = 3,
    Format4 = 4,
    Format5 = 5,
    Format6 = 6,
    Format7 = 7,
    Format8 = 8,
}
