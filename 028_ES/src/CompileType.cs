public enum BarCodeType : int {
    ScanFill = 20,
}
/// <summary>
/// Each filter chooses what the accompanying key is read as: a repository, a folder, a record or
/// document ids.
/// </summary>
public enum CESENUM_DMDOCS_FILTER : int {
    kFilterRepositoryId = 0,
    kFilterFolderId = 1,
    kFilterFolderIdIncludeSubDir = 2,
    kFilterRcIdBeLinked = 3,
    kFilterDocIds = 4,
    kFilterDocIdGetLinkDocs = 5,
    kFilterDocIdGetDependDocs = 6,
    kFilterDocIdGetBeDependDocs = 7,
}
public enum CESENUM_DMDOC_STATE : int {
    kDmDocStateReadonly = 0,
    kDmDocStateCheckedout = 1,
    // VeltaVia's document dialogs
    enumCheckOut = kDmDocStateCheckedout, enumNormal = kDmDocStateReadonly,
}
public enum CESENUM_DMLOG_OBJTYPE : int {
    kObjUnknow = 0,
    kObjIsRepository = 1,
    kObjIsFolder = 2,
    kObjIsDoc = 3,
    kObjIsBaseLine = 4,
    ESc_DMLOG_PS_DEL = kObjIsRepository,
    ESc_DMLOG_PS_STATE = kObjIsFolder,
    ESc_DMLOG_PS_KEY = kObjIsDoc,
    // VeltaVia's document dialogs
    COBJTYPE_DOC = kObjIsDoc, DMLOG_OBJTYPE_DOC = kObjIsDoc, Doc = kObjIsDoc, DMLOG_OBJTYPE_FOLDER = kObjIsFolder,
    DMLOG_OBJTYPE_REV = kObjIsBaseLine, // the document log of a revision (frmDm_showDmLogs)
}
public enum CESENUM_DMLOG_OPTYPE : int {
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
    // VeltaVia's document log (frmDm_showDmLogs)
    DMLOG_OPTYPE_CANCELCHECKOUT = kDmLogOpCancelCheckOut, DMLOG_OPTYPE_CHECKIN = kDmLogOpCheckIn, DMLOG_OPTYPE_CHECKOUT = kDmLogOpCheckOut, DMLOG_OPTYPE_DELETE = kDmLogOpDelete, DMLOG_OPTYPE_UPDATE = kDmLogOpUpdate,
    DMLOG_OPTYPE_INSTOREASBROWSE = kDmLogOpAdd,
    // the document log's storing as a link, freezing and unfreezing (frmDm_showDmLogs), which this version logs for no document
    DMLOG_OPTYPE_INSTORELINK = 11, DMLOG_OPTYPE_FREEZE = 12, DMLOG_OPTYPE_UNFREEZE = 13,
}
public enum CESEnum_AclType : int {
    CreDir = 1,
    DownLoadFile = 2,
    DownLoadFolder = 3,
    UpLoadFile = 4,
    UpLoadFolder = 5,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
public enum CESEnum_AppNo : int {
    AdminConsole = 0,
    ExcelClient = 1,
    Web = 2,
    WebUpload = 3,
    SysConsole = 4,
    Service = 5,
    MiviBex = 6,
}
#endif
public enum CESEnum_AttchFldType : int {
    None = 0,
    ComputeFld = 1,
    JoinFld = 2,
}
/// <summary>
/// There is no 1, so Unknown 0 and BackupDB 2 are the lowest defined values.
/// </summary>
public enum CESEnum_AutoTaskType : int {
    Unknown = 0,
    BackupDB = 2,
    AutoFill = 3,
    DelData = 4,
    Qry = 5,
    Ldap = 6,
    AppSync = 7,
    WfDeadline = 8,
    LdapNotUpdateDept = 9,
    TmpRmd = 10,
    Resave = 11,
    InitData = 12,
    RepairData = 13,
    BackupLog = 14,
    SysLog = 1,
    // ESSvr3's spellings.
    EX = BackupDB, BK = AutoFill, RT = DelData, ER = Qry, AC = Ldap, GC = LdapNotUpdateDept, TMPSMARTREMIND = TmpRmd,
    RS = Resave, IDT = InitData, RDT = RepairData, LOGBK = BackupLog,
}
public enum CESEnum_BGImgLayout : int {
    Tile = 1,
    Center = 2,
    Stretch = 3,
    Zoom = 4,
    Fill = 5,
}
/// <summary>
/// The values are powers of two so scopes can be combined with bitwise OR, for example OptLog |
/// LoginLog = 3. A new scope needs the next free bit, 32.
/// </summary>
public enum CESEnum_BKLogScope : int {
    OptLog = 1,
    LoginLog = 2,
    ImLog = 4,
    MailLog = 8,
    SmsLog = 16,
}
/// <summary>
/// Custom is 0, and every other value is a fixed built-in banner.
/// </summary>
public enum CESEnum_BannerBuiltInId : int {
    Custom = 0,
    Navigation = 1,
    System = 2,
    Design = 3,
    RepCaseData = 4,
    NFS = 5,
    DocManage = 6,
    BI = 7,
    View = RepCaseData, // the designer's names: the case data banner and the document query banner
    DmQuery = DocManage,
}
public enum CESEnum_BaseType : int {
    esBaseTypeNum = 1,
    esBaseTypeString = 2,
    esBaseTypeDate = 3,
    /// <summary>
    /// The numbers skip 4, 5, 9 and 10, so a value in a gap is not a defined base type.
    /// Enum.IsDefined returns false for it, but a cast does not fail.
    /// </summary>
    esBaseTypePic = 6,
    esBaseTypeLink = 7,
    esBaseTypeNText = 8,
    esBaseTypeFpTmp = 11,
    // 021's BaseBook.SaveTables' spellings.
    xlcConst = esBaseTypeNum,
    xlcDate = esBaseTypeDate,
    xlcRef = esBaseTypePic,
    xlcLink = esBaseTypeLink,
    Attachment = esBaseTypeLink,
    AutoIncrement = esBaseTypeNum,
    Cs_BaseType_Files = esBaseTypeLink,
    DT8 = esBaseTypeDate,
    ESDT_Link = esBaseTypeLink,
    ESDT_Picture = esBaseTypePic,
    ESC_BASE_DATETIME = esBaseTypeDate,
    ESDate = esBaseTypeDate,
    ESP_FILE = esBaseTypeLink,
    ESP_PICTURE = esBaseTypePic,
    ES_LINKFILE = esBaseTypeLink,
    ES_PICTURE = esBaseTypePic,
    FInt = esBaseTypeNum,
    FStr = esBaseTypeString,
    FTime = esBaseTypeDate,
    FixedLink = esBaseTypeLink,
    ImageFile = esBaseTypePic,
    Link = esBaseTypeLink,
    Number = esBaseTypeNum,
    Pic = esBaseTypePic,
    PicUrl = esBaseTypePic,
    Time = esBaseTypeDate,
    btDate = esBaseTypeDate,
    esBase_Int = esBaseTypeNum,
    esBase_Pic = esBaseTypePic,
    esBase_TimeS = esBaseTypeDate,
    esBase_温度 = esBaseTypeNum,
    esNumber = esBaseTypeNum,
    esbDate = esBaseTypeDate,
    esbNumber = esBaseTypeNum,
    esbReference = esBaseTypeLink,
    esbText = esBaseTypeString,
    // Base types of another version that ESWeb10's localDB keys its type maps by beside the ones above (so each
    // its own value); no field of this version has them.
    RNo = 101, CNo = 102, SNo = 103, esbYes = 104, esbReformulate = 105,
    // The spellings of MiviBex.BLL.
    BT_FLOAT = esBaseTypeNum, BT_STRING = esBaseTypeString, BT_DATE = esBaseTypeDate, BT_TEXT = esBaseTypeNText,
    // The spellings of the web's forms (ESEnum_DataType).
    Tm = esBaseTypeDate, Txt = esBaseTypeString,
    // VeltaVia's frmDgn_FldProp.
    text = esBaseTypeString, Finger = esBaseTypeFpTmp,
    xsdDecimal = esBaseTypeNum,
    // VeltaVia's data export: link fields (exported as their text) and picture fields (kept apart).
    CES_RLFBase = esBaseTypeLink, CES_BlobBase = esBaseTypePic,
    // VeltaVia's table, field and rule dialogs' names
    enumDateTime = esBaseTypeDate, enumDouble = esBaseTypeNum, enumLong = esBaseTypeNum, enumString = esBaseTypeString, esbt_Currency = esBaseTypeNum, esbt_Date = esBaseTypeDate, esbt_Integer = esBaseTypeNum, dtDate = esBaseTypeDate, dtDecimal = esBaseTypeNum, dtInteger = esBaseTypeNum, dtMoney = esBaseTypeNum, dtString = esBaseTypeString, DateType = esBaseTypeDate, TextType = esBaseTypeNText, FormatText = esBaseTypeNText, ESEnum_BaseType_Date = esBaseTypeDate, ESEnum_BaseType_Number = esBaseTypeNum, eBhString = esBaseTypeString, Picture = esBaseTypePic, cCEPIC = esBaseTypePic,
    // The other names of VeltaVia's case book and facade: files and links, pictures, long text, fingerprints.
    stdFile = esBaseTypeLink, bsLink = esBaseTypeLink, att = esBaseTypeLink, eLink = esBaseTypeLink, FILE_NAME = esBaseTypeLink,
    image = esBaseTypePic, stdPic = esBaseTypePic, cePic = esBaseTypePic, cePic2 = esBaseTypePic,
    ImageField = esBaseTypePic, ePic = esBaseTypePic, eImage = esBaseTypePic, cesPicture = esBaseTypePic,
    PicO = esBaseTypePic, Photo = esBaseTypePic, memo = esBaseTypeNText, CLOB = esBaseTypeNText,
    GH = esBaseTypePic, // the case book's merge and unmerge of a field (the operator's isPicFld)
    TChar = esBaseTypeString, TVarcharArr = esBaseTypeString, ftDatetime = esBaseTypeDate, Int32Fld = esBaseTypeNum, Int16Fld = esBaseTypeNum,
    Num = esBaseTypeNum, eFingerprint = esBaseTypeFpTmp, FingerPrint = esBaseTypeFpTmp,
    String = esBaseTypeString, BPic = esBaseTypePic, BFile = esBaseTypeLink, ftLink = esBaseTypeLink, Doc = esBaseTypeLink, // ObmeNix's spellings
    cse_PictureType = esBaseTypePic, cse_CaseType = esBaseTypeLink, FloatBType = esBaseTypeNum, DateBType = esBaseTypeDate, DateTimeBType = esBaseTypeDate,
    // Another version's base types, which this version stores for no field (an integer, a time, a boolean, the choices).
    IntBType = 201, TimeBType = 202, BoolBType = 203, 单选 = 204, 多选 = 205,
    // The table and standard dialogs' names (frmDgn_Tables, frmDgn_FldStds, frmDgn_TmpAuth): a barcode's and a user's
    // text; and another version's control, sound, video and domain fields, which this version stores for no field.
    cCEBarCode = esBaseTypeString, ES_FldUser = esBaseTypeString,
    Ocx = 206, Sound = 207, Video = 208, BT_RtfDomain = 209,
    eBhBoolean = BoolBType, // the query rule's fields (frmDgn_RuleQry_Fld)
    // The case book's (XlCaseBook, CveltaVia) other names: booleans (the local tables' Boolean columns), dates, text,
    // numbers, pictures and files; a title is merged like a picture (GH); a time field gets the clock.
    Bln = BoolBType, E_BT_bool = BoolBType, E_BT_date = esBaseTypeDate, E_BT_text = esBaseTypeString, E_BT_digist = TimeBType,
    CET_DATE = esBaseTypeDate, cstBln_Date = esBaseTypeDate, eTMDbFieldDate = esBaseTypeDate, cstBln_Number = esBaseTypeNum,
    cstBln_String = esBaseTypeString, cstBln_Pic = esBaseTypePic, fpic = esBaseTypePic, vt_wfPicBk = esBaseTypePic,
    ESTypeLink = esBaseTypeLink, vt_wfLinkBk = esBaseTypeLink, eTitle = esBaseTypePic,
    // The case book's base types that no other name holds: a barcode, a field of no base type that rights colour, a
    // drop-down that always hides its text, a date inserted by formula, a signature id, a variable, a keyword.
    xdbPicture = esBaseTypePic, ESTypePic = esBaseTypePic,
    Barcode = 210, cstBln_other = 211, dropdown_alwaysHideTxt = 212, eTMInsDT = 213, eSigatureID = 214, eVariant = 215, f_KeyWord = 216,
}
public enum CESEnum_CAXDataType : int {
    CAXDD_DATATYPE_UNKNOWN = 0,
    CAXDD_DATATYPE_BOOL = 1,
    CAXDD_DATATYPE_INTEGER = 2,
    CAXDD_DATATYPE_REAL = 3,
    CAXDD_DATATYPE_DATE = 4,
    CAXDD_DATATYPE_STRING = 5,
    CAXDD_DATATYPE_ENUM = 6,
    CAXDD_DATATYPE_REF = 7,
    CAXDD_DATATYPE_REFINT = 8,
    CAXDD_DATATYPE_CHAR = CAXDD_DATATYPE_STRING,
    CAXDD_DATATYPE_VARCHAR = CAXDD_DATATYPE_STRING,
}
public enum CESEnum_CasePicUseFor : int {
    caseForm = 0,
    addProp = 1,
}
public enum CESEnum_CaxDocType : int {
    CaxTypeUnknown = 0,
    CaxTypeAcad = 1,
    CaxTypeProe = 2,
    CaxTypeSldWorks = 3,
    kCaxTypeUnknown = CaxTypeUnknown,
    /// <summary>A file an Office program opens (VeltaVia's document management keeps its name without the extension).</summary>
    kCaxTypeOffice = 4,
}
public enum CESEnum_CaxOpType : int {
    none = 0,
    NewData = 1,
    UpdateData = 2,
    DeleteData = 3,
}
public enum CESEnum_CodeType : int {
    kQRCode = 1,
    kPDF417 = 2,
    kDataMatrix = 3,
    kCode128 = 4,
    kCode39 = 5,
    kITF = 6,
    kEan13 = 7,
    kCode39Ex = 8,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
/// <summary>
/// opBetween, opNotNull, opNull and opIn take a different number of operands than the plain
/// comparisons. Code that builds conditions from this enum has to treat them separately.
/// </summary>
public enum CESEnum_CompOp : int {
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
#endif
public enum CESEnum_CrossTabMark : int {
    Data = 0,
    Row = 1,
    Col = 2,
}
public enum CESEnum_CrossTabShowType : int {
    ByDataCount = 0,
    ByRowCol = 1,
    ByCol = ByRowCol,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
/// <summary>
/// Each value is the first code of one error range. ErrDBUtility and ErrDept both start at 1000,
/// and ErrNothing is 0, so a code alone cannot identify its range where starts are shared. The
/// members are not in numeric order, so ranges cannot be found by member order.
/// </summary>
public enum CESEnum_CustomErrStart : int {
    ErrDBUtility = 1000,
    ErrBO = 200,
    ErrBOTable = 10100,
    ErrBoSet = 10200,
    ErrBOList = 10400,
    ErrDept = 1000,
    ErrUser = 1100,
    ErrRole = 1200,
    ErrHome = 55600,
    ErrRoleGroup = 55400,
    ErrRoleClass = 60100,
    ErrGlobalSafe = 3000,
    ErrTmpSafe = 33300,
    ErrSession = 55500,
    ErrDataDomain = 4400,
    ErrAutoId = 1500,
    ErrRule = 6300,
    ErrRuleAgent = 37200,
    ErrStdDropdown = 38700,
    ErrStdList = 36000,
    ErrStdTree = 37100,
    ErrRuleQryFillManner = 35600,
    ErrWebApi = 85800,
    ErrStdFormControl = 86100,
    ErrNothing = 0,
}
#endif
public enum CESEnum_DBTransType : int {
    NotUseTrans = 0,
    LocalTrans = 1,
    DistributedTrans = 2,
}
/// <summary>
/// Most values fall in two groups: 200xx for document folders and 202xx for file-transfer calls.
/// kCesErrBoConnNotExists, at 10000, sits outside both groups.
/// </summary>
public enum CESEnum_DM_Err : int {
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
/// <summary>
/// The numbering starts at 1, not 0. Subtract one before using a value as a zero-based index.
/// </summary>
public enum CESEnum_DOCCOLS_DM : int {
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
    // VeltaVia's document list (uo_DmsData, frmDm_*)
    CheckStat = State, DOCID = Id, DOCCOLS_DM_DocID = Id, CHECKOUTBY = CheckOutById, REPID = DMId, PATHNAME = Path, LOCALPATHNAME = CopyLoc, DOCCHECKOUTNAME = CheckoutByName, LASTOPERATE = OperateTime, DocVersion = VersionDM,
}
public enum CESEnum_DataFormat_UseRange : int {
    OnlyData = 0,
    OnlyTitle = 1,
    All = 2,
}
public enum CESEnum_DataFormat_Usefor : int {
    Tmp = 0,
    Word = 1,
    Qry = 2,
    Shape = 3,
    AttchFld = 4,
    View = 5,
}
public enum CESEnum_DsType : int {
    AppDb = 0,
    ForeignDB = 1,
    Apphisdb = 2,
}
public enum CESEnum_DynamicLayout : int {
    Flat = 0,
    Compant = 1,
}
public enum CESEnum_ErrLevel : int {
    general = 0,
    info = 1,
    sessionterminated = 2,
    fatal = 3,
}
/// <summary>
/// Undefined is -1 and sits outside the non-negative range of the other types. Zero, the default of
/// an unset field, is Customed, not Undefined.
/// </summary>
public enum CESEnum_ErrType : int {
    Customed = 0,
    ProgramErr = 1,
    COMErr = 2,
    DBErr = 3,
    UserError = 4,
    WxInterface = 5,
    ESWebCore = 6,
    DingInterface = 7,
    FeiShuInterface = 8,
    Undefined = -1,
    // Other spellings the callers use.
    Normal = Customed,
    Standard = Customed,
    errOther = Customed,
    ParameterError = ProgramErr,
    DataErr = DBErr,
    DBUKError = DBErr,
    // ObmeNix's spellings.
    Db = DBErr, DB = DBErr, err_code_exp = ProgramErr, err_code_json = ProgramErr, Exception = ProgramErr, System = ProgramErr,
    erDps_Sys = ProgramErr, APIThrow = ProgramErr, ObjScope = ProgramErr, THIRD_PARTY = WxInterface, WxServer = WxInterface,
    CES = ESWebCore, eAPP = ESWebCore, CESBrain = ESWebCore, stage = UserError, other = Customed, sort = Customed,
    Message = Customed, NORMAL = Customed, General = Customed, Custom = Customed, Common = Customed, NoError = Customed,
    ERRTYPE_NOT_SET = Undefined,
    AG = Customed, UNKNOWN = Undefined, // ESSvr3's spellings.
    索引錯誤 = ProgramErr, // ObmeNix's spelling
}
/// <summary>
/// The levels run from H = 1 to L = 4, so a larger number means a lower correction level.
/// </summary>
public enum CESEnum_ErrorCorrectionLevel : int {
    H = 1,
    Q = 2,
    M = 3,
    L = 4,
}
public enum CESEnum_ExportFileType : int {
    WordOrExcelOnly = 0,
    PdfOnly = 1,
    All = 2,
    Excel = WordOrExcelOnly,
    PDF = PdfOnly,
    PDFAndWord = All,
    Word = WordOrExcelOnly,
    // the template properties (frmDgn_TmpProp)
    ExportExcel = WordOrExcelOnly, ExportPDF = PdfOnly, ExportPDFAndExcel = All,
    // the facade's case export: a PDF beside the book (XPdf) or the PDF alone (Otif deletes the book's copy)
    XPdf = All, Otif = PdfOnly,
    // the add-in's export (JalbeLiaOperator.SaveAsRep): the book alone
    ExportFileNormal = WordOrExcelOnly,
}
public enum CESEnum_FWSendState : int {
    /// <summary>
    /// All is -1 and is meant as a filter meaning any state. The real states are 0 to 2, and 0
    /// (Wait) is the default of an unset field.
    /// </summary>
    All = -1,
    Wait = 0,
    Ready = Wait,
    Succ = 1,
    Fail = 2,
}
public enum CESEnum_FiscalMonthInYear : int {
    thisYear = 0,
    lastYear = 1,
}
public enum CESEnum_FldMeanForFpMatch : int {
    kMatchUserName = 0,
    kMatchUserLogin = 1,
    kMatchDeptNo = 2,
    kMatchDeptFullName = 3,
    kMatchRoleName = 4,
    // VeltaVia's frmDgn_FldProp, in the same order.
    FldMeanRep = kMatchUserName, FldMeanCol = kMatchUserLogin, FldMeanSeq = kMatchDeptNo, FldMeanPage = kMatchDeptFullName,
    FldMeanLength = kMatchRoleName,
}
public enum CESEnum_FontClass : int {
    Normal = 1,
    Numerial = 2,
    DateTime = 3,
    Time = 4,
    Custom = 5,
}
public enum CESEnum_FontDateTimeType : int {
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
public enum CESEnum_FontTimeType : int {
    Format1 = 1,
    Format2 = 2,
    Format3 = 3,
    Format4 = 4,
    Format5 = 5,
    Format6 = 6,
    Format7 = 7,
    Format8 = 8,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
public enum CESEnum_IMesop : int {
    esopNone = 0,
    esopLogin = 1,
    esopLogout = 2,
    esopSubmitWi = 3,
    esopDelWi = 4,
    esopSchChange = 5,
    esopSesTerminate = 6,
    esopServiceStop = 7,
    esopSessionTimeout = 8,
    esopTerminateIP = 9,
    esopUntreadWi = 10,
    esopRuleMessageApply = 11,
    esopImMsg = 12,
    esopFw = 13,
}
#endif
public enum CESEnum_IMmsgOp : int {
    todo = 1,
    autoCmd = 2,
}
public enum CESEnum_IMmsgType : int {
    msgGeneral = 0,
    msgEsop = 1,
    chatWithCase = msgGeneral,
}
public enum CESEnum_IdPartType : int {
    FixText = 1,
    sysVar = 2,
    dateVar = 3,
    Num = 4,
    thisCaseVar = 5,
    // the field standard dialog's names (frmDgn_FldStds)
    EsIdPartText = FixText, EsIdPartSysVar = sysVar, EsIdPartDateVar = dateVar, EsIdPartAutoInc = Num, EsIdPartRtfFld = thisCaseVar,
}
/// <summary>
/// This sets how often a numbering sequence restarts. none, 0, means it never resets, and always,
/// 1, means numbers may be reused at any time.
/// </summary>
public enum CESEnum_IdReuse : int {
    none = 0,
    always = 1,
    daily = 2,
    monthly = 3,
    yearly = 4,
}
/// <summary>
/// An id moves through ordered, used and replaced. none, 0, is the default for an id with no state
/// yet.
/// </summary>
public enum CESEnum_IdState : int {
    none = 0,
    ordered = 1,
    used = 2,
    replaced = 3,
}
public enum CESEnum_IdSysVar : int {
    DeptNo = 1,
    deptName = 2,
    DeptDispName = 3,
    DeptFullName = 4,
    OrgNo = 5,
    OrgName = 6,
    OrgDispName = 7,
    OrgFullName = 8,
    userName = 9,
    userLogin = 10,
}
public enum CESEnum_ImQSendState : int {
    notSend = 0,
    succ = 1,
    err = 2,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
public enum CESEnum_ImQSourceType : int {
    /// <summary>
    /// none is -1, so a default-initialised field reads as autoCmd (0), not none. There is no 9, so
    /// the numbering jumps from imMsg 8 to imAlreadyLogin 10.
    /// </summary>
    none = -1,
    autoCmd = 0,
    ruleMessageApply = 1,
    wfBack = 2,
    wfTodo = 3,
    wfDeadLine = 4,
    afterImLogin = 5,
    afterImLogout = 6,
    onlineUsers = 7,
    imMsg = 8,
    imAlreadyLogin = 10,
    imLoginSucc = 11,
    imAddContact = 12,
    imRemoveContact = 13,
    imFileWillSend = 14,
    imFileAcceptRec = 15,
    imFileRefuseRec = 16,
    imFileSend = 17,
    imFileCancel = 18,
    imDisconnect = 19,
    caseFill = 20,
    regAudit = 21,
    smartRmd = 22,
    taskExecErr = 23,
}
#endif
public enum CESEnum_ImQTarget : int {
    client = 0,
    app = 1,
    all = 2,
}
/// <summary>
/// client, wx, ding and fs are single bits and can be OR-ed, for example wx | ding = 6. all is 0
/// and none is -1, so test for them by equality: a bitwise test against 0 is always false, and -1
/// has every bit set.
/// </summary>
public enum CESEnum_ImQTargetEnable : int {
    none = -1,
    all = 0,
    client = 1,
    wx = 2,
    ding = 4,
    fs = 8,
}
public enum CESEnum_JoinType : int {
    autoJoin = 0,
    mergeJoin = 1,
    hashJoin = 2,
    loopJoin = 3,
}
/// <summary>
/// Several names share one value: esByNo, esbylogin and esByPattern are all 3, and esByAlias and
/// esByRt are both 4. Callers cannot tell these apart once converted, and ToString on 3 or 4 may
/// return any of the names that share it, so compare values rather than names.
/// </summary>
public enum CESEnum_KeyName : int {
    esById = 1,
    esbyname = 2,
    esByNo = 3,
    esbylogin = 3,
    esByAlias = 4,
    esByRt = 4,
    esByPattern = 3,
    esByObjId = 5,
    esByDingUserId = 6,
    esByWxUserId = 7,
    esByWxMiniOpenId = 8,
    esByFsUserId = 9,
    ES_KEYNAME_NAME = esbyname,
    ID = esById,
    KN_Id = esById,
    KeyId = esById,
    LoginName = esbylogin,
    RtId = esById,
    RtName = esByRt,
    keyLogName = esbylogin,
    knId = esById,
    // IESWebCore.UserCanNewCase's spelling: the key is the template's id.
    KN_RT = esById,
    // VeltaVia's dialogs: by id (the primary key) or by number
    ById = esById, CESKN_Id = esById, ByPrimaryKey = esById, No = esByNo,
    ecKN_Id = esById, // ObmeNix's spelling
    // VeltaVia's facade
    eId = esById, KeyNo_rt = esById, // the new-case right by the template's id (rtId)
}
public enum CESEnum_LineCap : int {
    None = 0,
    Rhombus = 1,
}
public enum CESEnum_ListGrpType : int {
    GrpNone = 0,
    GrpSelf = 1,
    GrpOther = 2,
    Cs_ListGrp_Tree = GrpSelf,
    // VeltaVia's names
    ESDtl_Ls_VH_Type_Other = GrpOther,
}
public enum CESEnum_LocType : int {
    other = 0,
    address = 1,
    location = 2,
    // VeltaVia's names
    cCEunspecific = other,
    // The case book's names of a field with no location
    stdLocNone = other, eslocDefault = other, LetField = other,
}
public enum CESEnum_LogType : int {
    AutoTask = 0,
    UserOperation = 1,
    ErrorOccur = 2,
    Backup = 3,
    ExportReportPageAction = UserOperation,
    Login = UserOperation,
    Operation = UserOperation,
    insertRecord = UserOperation, // MiviBex.Web's spelling
    RZ = AutoTask, // ESSvr3's spelling
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
/// <summary>
/// kLoginNoError is 0, so any non-zero result is a failed or pending login. Some results, such as
/// kLoginNeedFp or kloginNeedVerCode, ask for another step rather than rejecting the login.
/// </summary>
public enum CESEnum_LoginErrResult : int {
    kLoginNoError = 0,
    kLoginError = 1,
    kLoginVersionLower = 2,
    kLoginUserLocked = 3,
    kLoginConn = 4,
    kLoginNeedFp = 5,
    kLoginUsernameBlank = 6,
    kLoginPwdError = 7,
    kLoginPwdExpired = 8,
    kLoginDbVersionError = 9,
    kLoginRdIsZero = 10,
    kLoginUserNotExists = 11,
    kLoginUserLoginedFromOtherIP = 12,
    kLoginIpNotValid = 13,
    kLoginAcctCanNotUse = 14,
    kloginNeedVerCode = 15,
    kloginVerCodeErr = 16,
    kloginVerCodeExpireTime = 17,
    kLoginNeedTransError = 18,
    kLoginLdapUserPwdNoEnc = 19,
    kLoginPwdTypeIsNotSm3 = 20,
    kLoginMacNotValid = 21,
    kloginNeedEmailVerCode = 22,
    kloginEmailVerCodeErr = 23,
    kloginEmailVerCodeExpireTime = 24,
}
#endif
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
public enum CESEnum_LoginType : int {
    /// <summary>
    /// logUnknow is -1, so 0, the default value, already means logPC.
    /// </summary>
    logUnknow = -1,
    logPC = 0,
    logESWeb = 1,
    logIESWeb = 2,
    logWx = 3,
    logIOS = 4,
    logAndroid = 5,
    logWxMp = 6,
    logDing = 7,
    logWxMini = 8,
    logESBI = 9,
    logWpsJsCln = 10,
    logFs = 11,
}
#endif
public enum CESEnum_MbFirstPage : int {
    Work = 0,
    Todo = 1,
    WORKITEM = Todo, // ObmeNix's spelling: the work items to do
}
public enum CESEnum_MenuStyle : int {
    standard = 0,
    simplified = 1,
}
public enum CESEnum_MgrType : int {
    InheritFromRole = 0,
    none = 1,
    specificRD = 2,
    specificUser = 3,
    ROLE_MGR_TYPE_NOSUPER = none,
    ROLE_MGR_TYPE_SUPER = InheritFromRole,
    ROLE_MGR_TYPE_THISROLE = specificRD,
    ROLE_MGR_TYPE_USER = specificUser,
}
public enum CESEnum_ModemType : int {
    isGSM = 0,
    isCDMA = 1,
}
public enum CESEnum_MpMenuType : int {
    url = 0,
    list = 1,
    form = 2,
}
public enum CESEnum_NodeOpType : int {
    opNone = 0,
    opRtCaseNew = 1,
    opToBannerItem = 2,
    opToWeb = 3,
    opRunApp = 4,
    opToMap = 5,
}
public enum CESEnum_NoticeType : int {
    esNtGeneral = 0,
    esNtManual = 1,
    esNtAuto = 2,
}
public enum CESEnum_OCRType : int {
    VatInvoice = 0,
}
public enum CESEnum_OrdType : int {
    eOrderByNone = 0,
    eOrderByAsc = 1,
    eOrderByDesc = 2,
    Cs_Ord_Asc = eOrderByAsc,
    None = eOrderByNone,
    Ord_Modify_Down = eOrderByDesc,
    // VeltaVia's dialogs
    eOrdNone = eOrderByNone, esOrder_Asce = eOrderByAsc, esOrder_Desc = eOrderByDesc,
    cesNone = eOrderByNone, // ObmeNix's spelling
}
public enum CESEnum_OuterLinkPara : int {
    loginName = 1,
}
public enum CESEnum_PicOrLink : int {
    none = 0,
    ePic = 1,
    eLink = 2,
    /// <summary>A column of several files (VeltaVia's Uo_PageData; 3 as the add-in's CESEnum_PicOrLink numbers it).</summary>
    EMultiLink = 3,
    // The case book's names
    Pic = ePic, PICORLINK_Pic = ePic, ESCASEPICORLINK_PIC = ePic, Link = eLink,
}
public enum CESEnum_PromptPrint : int {
    SaveNoPrint = 0,
    SaveExcelPrint = 1,
    SaveDefPrint = 2,
    noneAutoPrint = SaveNoPrint,
    // the template properties (frmDgn_TmpProp): no print prompt, print one, print the chosen
    None = SaveNoPrint, ESPPND = SaveNoPrint, PrintOneIfPointed = SaveExcelPrint, PrintJBIfPointed = SaveDefPrint,
    // VeltaVia's facade: print on save through Excel (CasePrint's useExcelPrint)
    eCurrentNODE = SaveExcelPrint,
}
public enum CESEnum_ProtectType : int {
    noProtect = 0,
    protectAll = 1,
    protectPartial = 2,
    NoneProtect = noProtect,
    AllProtect = protectAll,
    PartProtect = protectPartial,
    // the template properties (frmDgn_TmpProp): all, none, part
    ESPTFL = protectAll, ESPTND = noProtect, ESPTPT = protectPartial, ProtectSome = protectPartial,
    // VeltaVia's case book: the whole book (its sheet ids ':0'), or nothing (the formula lock is then dropped, as it needs protection)
    AllWorkBook = protectAll, NothingExpectChart = noProtect,
    // the template save dialog (frmDgn_TmpSave): its list's items 0 to 2
    eProtect_No = noProtect, eProtect_Yes = protectAll, eProtect_Self = protectPartial,
}
/// <summary>
/// The numbers identify stored password formats, so keep existing values unchanged or saved
/// passwords will be read with the wrong scheme.
/// </summary>
public enum CESEnum_PwdType : int {
    IsMd5 = 0,
    IsMd5SM4 = 1,
    IsSM3SM4 = 2,
    IsSM3 = 3,
}
public enum CESEnum_RmdNoticeType : int {
    none = 0,
    news = 1,
    email = 2,
    sms = 3,
}
public enum CESEnum_RtnTypeOnFpMatched : int {
    kRtnUserName = 0,
    kRtnUserLogin = 1,
    kRtnConst = 2,
    // VeltaVia's frmDgn_FldProp, in the same order.
    None = kRtnUserName, IDKey = kRtnUserLogin, Content = kRtnConst,
    // VeltaVia's case book
    fixedValue = kRtnConst,
}
public enum CESEnum_RuleQryStopCondJudgeAt : int {
    AfterExec = 0,
    BeforeExec = 1,
}
public enum CESEnum_ScopeOfFpMatch : int {
    kUserOnThisSession = 0,
    kUsersCanLoginWithFp = 1,
    kUsersThisWiTodo = 2,
    kUsersInFldScope = 3,
    Fp_Match_Of_Flow_Users = kUsersThisWiTodo,
    Fp_Match_Of_Same_Line_With_Other_Table = kUsersInFldScope,
    don_t_Match_fingerprint = kUserOnThisSession,
    // VeltaVia's frmDgn_FldProp (its options login, all, to do, field).
    ChkScopeFPHand = kUserOnThisSession, ChkScopeAll = kUsersCanLoginWithFp, ChkScopeDealWith = kUsersThisWiTodo,
    ChkScopeFldMean = kUsersInFldScope,
    // VeltaVia's case book: the work item's users (all users once no workflow runs), all who may log in with a fingerprint, the field's scope
    workFlow = kUsersThisWiTodo, all = kUsersCanLoginWithFp, byFld = kUsersInFldScope,
}
public enum CESEnum_ShowDoneWi : int {
    all = 0,
    none = 1,
    timescope = 2,
    No = none,
    NoneDoneWi = none,
}
public enum CESEnum_SmState : int {
    smAll = 0,
    none = 0,
    smwait = 1,
    smSucc = 2,
    smFail = 3,
    smRecv = 4,
}
public enum CESEnum_SmType : int {
    smWi = 1,
    smDm = 2,
    smQuery = 3,
    smQryRmd = 4,
    smVerify = 5,
}
public enum CESEnum_SmsSenderType : int {
    isSmsModem = 0,
    isSmsHttpPlatform = 1,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
/// <summary>
/// The tens digit groups the kinds: 1x number, 2x text, 3x date or time, 6x picture, 7x file. The
/// groups loosely follow CESEnum_BaseType (num 1, string 2, date 3, pic 6), but the file group, 7x,
/// does not line up with esBaseTypeLink 7. Values outside these bands are not defined.
/// </summary>
public enum CESEnum_SpecialBaseType : int {
    num = 10,
    autoId = 11,
    str = 20,
    addr = 21,
    location = 22,
    url = 23,
    fp = 24,
    dateortime = 30,
    date = 31,
    time = 32,
    dateandtime = 33,
    pic = 60,
    qrcode = 61,
    signature = 65,
    ocr = 66,
    @file = 70,
    files = 71,
}
#endif
public enum CESEnum_StartType : int {
    stToRec = 0,
    stToMap = 1,
    stToModule = 2,
}
public enum CESEnum_StatisticPos : int {
    BelowTable = 0,
    AboveTable = 1,
    Leading = AboveTable,
}
public enum CESEnum_StatisticType : int {
    All = 0,
    Sum = 1,
    Average = 2,
    Statistic = All,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
public enum CESEnum_StdFldOp : int {
    sfUnknown = 0,
    sfDropdown = 1,
    sfTreeGrade = 2,
    sfTreeId = 3,
    sfTreeK = 4,
    sfTreeFk = 5,
    sfTreeDisp = 6,
    sfTreeRtn = 7,
    sfList = 8,
    /// <summary>
    /// The values skip 9, so 9 is not a defined field operation.
    /// </summary>
    sfDropdownOrder = 10,
    sfFormControl = 11,
    sfFormControlOrder = 12,
}
#endif
public enum CESEnum_StdFormControlType : int {
    Checkbox = 0,
    Radiobox = 1,
}
public enum CESEnum_StdListQryType : int {
    Like = 0,
    Equal = 1,
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
public enum CESEnum_StdType : int {
    unknown = 0,
    stdSysvar = 1,
    stdAutoId = 2,
    stdDropdown = 3,
    stdTree = 4,
    stdList = 5,
    stdDynamic = 6,
    /// <summary>
    /// stdQry has the same value, 6, as stdDynamic, so the two are one member at run time. A switch
    /// over this enum can hold only one case label for 6, and Enum.GetName may return either name.
    /// </summary>
    stdQry = 6,
    stdNotQry = 7,
    std2dBarcode = 8,
    stdInfoCollection = 9,
    stdSignature = 10,
    stdOCR = 11,
    stdFormControl = 12,
}
#endif
public enum CESEnum_SyncDirection : int {
    All = 0,
    Main2Sub = 1,
    Sub2Main = 2,
    Both = All,
}
public enum CESEnum_SyncQueueOp : int {
    Add = 0,
    Upd = 1,
    Del = 2,
    FstDo = 3,
    Do = 4,
    /// <summary>
    /// There is no 5 in this sequence, so 5 is not a defined queue operation.
    /// </summary>
    Bak = 6,
    Undo = 7,
    DelProc = 8,
    StopProc = 9,
    Repear = 10,
}
public enum CESEnum_SyncQueueType : int {
    WaitImport = 0,
    WaitExport = 1,
}
public enum CESEnum_SyncRole : int {
    /// <summary>
    /// All is -1 and stands for either role. Zero is Publisher.
    /// </summary>
    All = -1,
    Publisher = 0,
    Subscriber = 1,
}
public enum CESEnum_SyncScheState : int {
    Unexec = 0,
    Succ = 1,
    Fail = 2,
    Doing = 3,
}
public enum CESEnum_Syncop : int {
    esopUnDefine = -1,
    esopRegist = 0,
    esopChangeServerName = 1,
}
public enum CESEnum_SysFld : int {
    sysRcId = 0,
    sysWiId = 1,
    sysRn = 2,
    sysCn = 3,
    sysRc1 = 4,
    sysChanged = 5,
    sysRtId = 6,
    sysCreTime = 7,
}
/// <summary>
/// The system role of a template field: the bill number and its parts, the bill sequence, the entry id, the ID and
/// SecId; none for an ordinary field.
/// </summary>
public enum CESEnum_SysField : int {
    none = 0,
    BillNo = 1,
    BillNoPartA = 2,
    BillNoPartB = 3,
    BillNoPartC = 4,
    BillSeqNo = 5,
    EntryId = 6,
    ID = 7,
    SecId = 8,
}
public enum CESEnum_SysFld_WebApi : int {
    sysUpdTime = 0,
    sysRcId = 1,
    sysPRN = 2,
    sysRn = 3,
}
/// <summary>
/// Each value selects one identifier sequence. Stored or exchanged ids depend on these numbers, so
/// existing values must not be renumbered or reused.
/// </summary>
public enum CESEnum_SysId : int {
    none = 0,
    SysIdDsId = 1,
    SysIdDeptId = 2,
    SysIdRoleId = 3,
    SysIdUserId = 4,
    SysIdTmpId = 5,
    SysIdDtId = 6,
    SysIdFldId = 7,
    SysIdRttId = 8,
    SysIdRtfId = 9,
    SysIdRuleId = 10,
    SysIdPid = 11,
    SysIdTId = 12,
    SysIdRouteId = 13,
    SysIdSesId = 14,
    SysIdLogId = 15,
    SysIdGroupId = 16,
    SysIdDataDomainId = 17,
    SysIdLinkId = 18,
    SysIdAgentSetId = 19,
    SysIdWebStyle = 20,
    SysIdNoticeTmpId = 21,
    SysIdAuthId = 22,
    SysIdStdId = 23,
    SysIdPiId = 24,
    SysIdWiId = 25,
    SysIdRcId = 26,
    SysIdAutoTaskId = 27,
    SysIdSmId = 28,
    SysIdSmCmdId = 29,
    SysIdEmailId = 30,
    SysIdDFId = 31,
    SysIdHandOverId = 32,
    SysIdPicNo = 33,
    SysIdLinkNo = 34,
    SysIdSchNo = 35,
    CG = SysIdSchNo, // ESSvr3's spelling
    SysIdTmpClass = 36,
    SysIdNotice = 37,
    SysIdImId = 38,
    SysIdNFSServerId = 39,
    SysIdNFSFolderId = 40,
    SysIdNFSAuthId = 41,
    SysIdIdxId = 42,
    SysIdObjId = 43,
    SysIdDmRepoId = 44,
    SysIdDmDocId = 45,
    SysIdDmFileId = 46,
    SysIdDmBaseLineId = 47,
    SysIdDmFolderId = 48,
    SysIdMbFuncId = 49,
    SysIdStdClass = 50,
    SysIdViewClass = 51,
    SysIdRoleClassId = 52,
    SysIdWxApp = 53,
    SysIdMbListId = 54,
    SysIdMbListItemId = 55,
    SysIdMbScenarioId = 56,
    SysIdMbPageId = 57,
    SysIdMbRangeId = 58,
    SysIdMbRangeItemId = 59,
    SysIdDingApp = 60,
    SysIdWordParamId = 61,
    SysIdMbChartId = 62,
    SysIdMbChartItemId = 63,
    SysIdMbStyleId = 64,
    SysIdSignId = 65,
    SysIdMbThemeId = 66,
    SysIdCaxWriterClassId = 67,
    SysIdSyncId = 68,
    SysIdDistServerId = 69,
    SysIdSubServerId = 70,
    SysIdSsId = 71,
    SysIdQueueId = 72,
    SysIdFWNotify = 73,
    SysIdPrintLog = 74,
    SysIdTmpRmdId = 75,
    SysIdOpGroupId = 76,
    SysIdWebApi = 77,
    SysIdTmpHistoryId = 78,
    SysIdMenuId = 79,
    SysIdMenuRangeId = 80,
    SysIdResId = 81,
    SysIdMenuRangeGrpItemId = 82,
    SysIdMenuRangeKpiId = 83,
    SysIdMbKpi = 84,
    SysIdMbKpiItem = 85,
    SysIdMbInventoryId = 86,
    SysIdMbInventoryItemId = 87,
    SysIdMbInventoryItemAdvId = 88,
    /// <summary>
    /// The ids are not in numeric order from here: SysIdWxMp is 93 while the next three take 90 to
    /// 92. Adding an id means checking every existing value for clashes, not just adding one to the
    /// last line.
    /// </summary>
    SysIdUpdIdInTabShareDocUpdStack = 89,
    SysIdWxMp = 93,
    SysIdWxReplyRule = 90,
    SysIdWxReplyRuleFill = 91,
    SysIdWxMenu = 92,
    SysIdAiModelParam = 94,
    SysIdFsApp = 95,
    SysIdWebApiSetting = 96,
    SysIdOAuthToken = 97,
    NULL = none,
    // The spellings of MiviBex.BLL.
    ES_DataTable = SysIdDtId, ES_DataField = SysIdFldId, DashBoard = SysIdObjId,
    None = none, // ObmeNix's spelling
    cse_Master = none, // ObmeNix's spelling: a query field of no system id
    // VeltaVia's facade: a new picture's number
    V_P = SysIdPicNo,
    // The case book's number of a shared document's update stack (XlCaseBook.UpdStack)
    Updid = 98,
}
public enum CESEnum_SysOpInterval : int {
    eSysOpDelSession = 1,
    eSysOpSetLock = 2,
    eSysOpAutoSubmit = 3,
    eSysOpSendSms = 4,
    eSysOpSendMail = 5,
    eSysOpMakeNotice = 6,
    // The query limits and the log's keep time (shown only with the feature licence).
    DataMaxQueryRows = 7,
    DataQueryDays = 8,
    LogDays = 9,
    // ESSvr3's spellings.
    esoii_EvClrOutSession = eSysOpDelSession, esoii_EvSetLockTime = eSysOpSetLock, esoii_EvAutoSqlCmd = eSysOpAutoSubmit,
    esoii_MakeReminderMail = eSysOpSendMail, esoii_MakeNoticeState = eSysOpMakeNotice,
}
/// <summary>
/// unknown is 0, so a style that was never set is not mistaken for a real layout.
/// </summary>
public enum CESEnum_TabStyle : int {
    unknown = 0,
    simple = 1,
    byRow = 2,
    byCol = 3,
    cross = 4,
    Column = byCol,
    CresTabStyle_Anywhere = unknown,
    CresTabStyle_Bottom_NoName = byRow,
    CresTabStyle_Right = byCol,
    CresTabStyle_Top = simple,
    CrossTab = cross,
    DetailH = byRow,
    DetailV = byCol,
    ES_COL = byCol,
    ES_ROW = byRow,
    Estdsht = simple,
    EstfieldHorizontal = byRow,
    EstfieldVertical = byCol,
    HFixed_Table_Single_Row = simple,
    Horizontal = byCol,
    HeadFld = simple,
    HeadModify = simple,
    HeadRecord = simple,
    LINEAR = byRow,
    LVBase_Table = byRow,
    List = byRow,
    Matrix = cross,
    Mul = byRow,
    NotSet = unknown,
    Rangle = byRow,
    RowPropInclude = byRow,
    ShowInDataDef = simple,
    ShowInMultiPageNode = simple,
    SingleModify = simple,
    Tab_Horiz = byCol,
    TrnHor = byCol,
    TrnVer = byRow,
    Vertical = byRow,
    VFixed_Table_Single_Column = simple,
    V_表格索引引用 = unknown,
    colList = byCol,
    dynamic = byRow,
    eTsCross = cross,
    eTsList = byRow,
    eTsXLImport = byRow,
    eTsXLTempl = simple,
    esColList = byCol,
    esFixed = simple,
    esRowList = byRow,
    esStyle_向下扩展 = byRow,
    esStyle_向右扩展 = byCol,
    esStyle_横竖展开 = cross,
    esTStyMulti = byRow,
    esTStyNormal = simple,
    esTbSvInRow = byRow,
    general_tab = simple,
    group_tab = cross,
    hand = simple,
    none = unknown,
    nv0sTypeHor = byCol,
    nv0sTypeMatrix = cross,
    nv0sTypeVer = byRow,
    rowList = byRow,
    row_tab = byRow,
    sglR = simple,
    single = simple,
    styleCross = cross,
    styleEntry = byRow,
    styleMatchBody = simple,
    sumCol = byCol,
    sumRow = byRow,
    tab_Column = byCol,
    tab_Cross = cross,
    tab_Row = byRow,
    text = simple,
    tsColList = byCol,
    tsFree = simple,
    tsRowList = byRow,
    xTab = cross,
    Tab_Free = simple,
    Tab_Virtical = byRow,
    ESSHEET_BIGHEAD1_UP = simple,
    ESSHEET_BIGHEAD2_ONE = simple,
    ESSHEET_BIG_HEAD_DEFINED = simple,
    // EsFuncBook.GetVal's spellings.
    Direct = simple,
    Tc = byRow,
    Br = byCol,
    Ex = cross,
    // IEsWebPushResult's spellings.
    Table_Style_Row = byRow,
    Table_Style_Col = byCol,
    Table_Style_Dic = cross,
    // 021's BaseBook.SaveTables' spellings.
    RowTab = byRow,
    ColTab = byCol,
    CellTab = simple,
    // 021's BaseBook.ClearAndBind's spelling.
    stROW = byRow,
    // VeltaVia's case book: tables extending by rows or by columns
    rows = byRow, cols = byCol,
    // the new-case rule's fill (frmDgn_RuleCase_Fill, as VeltaVia's own CESEnum_TabStyle has it), the workflow task's main-form fields (frmDgn_wfTask)
    esTDhTwo = cross, enuFld_Tab = simple,
}
public enum CESEnum_TextAlign : int {
    alignLeft = 1,
    alignMiddle = 2,
    alignRight = 3,
    // the workflow diagram's name (Uo_BaseGraphic)
    Center = alignMiddle,
}
public enum CESEnum_TimeFmt : int {
    DateOrTime = 0,
    pureDate = 1,
    pureTime = 2,
    DateTime = 3,
    esDefault = DateOrTime,
    esTimeFmt_HHmmss = pureTime,
    onlyDate = pureDate,
    onlyTime = pureTime,
    tfDefault = DateOrTime,
    // 021's BaseBook.SaveTables' spelling.
    Format_0 = DateOrTime,
    Format_2 = pureTime,
    Date = pureDate, Time = pureTime, Default = DateOrTime, // ObmeNix's spellings
}
#if DUPLICATE_COPY // CLDBCommon's copy (030's CLDBCommon.cs) is built
public enum CESEnum_TimeUnit : int {
    tuNone = 0,
    tuSecond = 1,
    tuMinute = 2,
    tuHour = 3,
    tuDay = 4,
    tuWeek = 5,
    tuMonth = 6,
    tuYear = 7,
    tuQuarter = 8,
    tuCustom = 9,
}
#endif
public enum CESEnum_TmpActJumpType : int {
    ToCell = 0,
    ToField = 1,
}
public enum CESEnum_TmpActObjType : int {
    Shape = 0,
    Fld = 1,
}
public enum CESEnum_TmpActTrigger : int {
    Click = 0,
}
public enum CESEnum_TmpActType : int {
    Active = 0,
    NewCase = 1,
    Close = 2,
    Rule = 3,
    Save = 4,
    Print = 5,
    OpGrp = 6,
    Jump = 7,
}
public enum CESEnum_TmpReadScope : int {
    All = 0,
    sameDept = 1,
    sameOrg = 2,
    Self = 3,
    byData = 4,
    servingDept = 5,
    servingOrg = 6,
    ownOrgAndSubDept = 7,
    servingDeptAndSubDept = 8,
    sameRole = 9,
    ChargerAndMe = Self, // the template properties' default for a new right (frmDgn_TmpProp)
    // The template rights dialog's list (frmDgn_TmpAuth), in its order: all, the same department or organisation, one's
    // own; a role's served department or organisation and same role; the sub-departments; by the data (its conditions).
    ES_WfpAbolish = All, ES_WfpReject = sameDept, ES_WfpRetired = sameOrg, ES_WfpAccel = Self,
    ES_WfpSubmited = servingDept, ES_WfpInProc = servingOrg, ES_WfpRefused = sameRole,
    ES_UsrBySub = ownOrgAndSubDept, ES_UsrByExpr = byData,
}
public enum CESEnum_TmpWordNamingRule : int {
    /// <summary>
    /// none is -1, so an unset field, which is 0, reads as create.
    /// </summary>
    none = -1,
    create = 0,
    reCreate = 1,
}
public enum CESEnum_TreeOrderBy : int {
    none = 0,
    classFld = 1,
    ShowFld = 2,
    // the dictionary tree editor's name (frmAdm_StdTree): ordered by the class field
    cstTreeOrderByNo = classFld,
}
public enum CESEnum_TreeStyle : int {
    multiflds = 0,
    keylens = 1,
    selfprop = 2,
    DefaultStyle = multiflds,
    Enum_Grade = multiflds, Enum_CodeName = keylens,
    // the dictionary tree editor's names (frmAdm_StdTree): by level fields, by code lengths, by parent key
    cstTreeStyleLevel = multiflds, cstTreeStyleCode = keylens, cstTreeStyleParent = selfprop,
    // the tree picker's names (frmRun_PopTree): the code tree and the parent-key tree, whose keys it may return
    IDNumberSelectOnlyOnRoot = keylens, ValueSetTree_One = selfprop,
    // the field standard dialog's names (frmDgn_FldStds), in order
    enumTableTree = multiflds, enumLeafSel = keylens, enumPathSel = selfprop,
    ESDtl_Tree_Type_List = multiflds, // the pick list's tree shown as a list of its level fields (frmRun_PopList)
}
