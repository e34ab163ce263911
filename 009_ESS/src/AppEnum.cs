/// <summary>
/// Declares integer-backed enumerations of codes for access actions, applications, banners, field
/// and database types, comparison operators, error ranges and kinds, login results, messaging, ID
/// parts and sort order. Every member has an explicit value, so each code is fixed by its number,
/// not by its position. Some members share a number, which affects conversions and switch
/// statements.
/// </summary>
public enum CESEnum_AclType : int
{
  CreDir = 1,
  DownLoadFile = 2,
  DownLoadFolder = 3,
  UpLoadFile = 4,
  UpLoadFolder = 5,
}

/// <summary>
/// AdminConsole is 0, so default(CESEnum_AppNo) or an unassigned field of this type reads as
/// AdminConsole, not as "no application".
/// </summary>
public enum CESEnum_AppNo : int
{
  AdminConsole = 0,
  ExcelClient = 1,
  Web = 2,
  WebUpload = 3,
  SysConsole = 4,
  Service = 5,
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

/// <summary>
/// Values 4, 5, 9 and 10 have no name here. Casting one of those integers to this enum still
/// succeeds and gives an unnamed value, which Enum.IsDefined reports as false.
/// </summary>
public enum CESEnum_BaseType : int
{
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
}

/// <summary>
/// The values are not in ascending order, and ErrDBUtility and ErrDept are both 1000. Calling
/// ToString on 1000 yields only one of the two names, and a switch cannot use both as separate case
/// labels. ErrNothing is 0, the default value.
/// </summary>
public enum CESEnum_CustomErrStart : int
{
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
  ErrNothing = 0,
}

/// <summary>
/// esDsSqlite is -1 while esDsSqlServer is 0, so a default or unassigned value of this type means
/// esDsSqlServer, not esDsSqlite.
/// </summary>
public enum CESEnum_DBMSType : int
{
  esDsSqlite = -1,
  esDsSqlServer = 0,
  esDsAccess = 1,
  esDsSybase = 2,
  esDsOracle = 3,
  esDsInformix = 4,
  esDsMySql = 5,
  esDsDB2 = 6,
  esDsDB2ForAS400 = 7,
  esDsSqlAnywhere = 8,
  esDsODBC = 9,
  esDsOracle11g = 10,
  esDsDM = 11,
  esDsPostgreSQL = 12,
}

public enum CESEnum_DBTransType : int
{
  NotUseTrans = 0,
  LocalTrans = 1,
  DistributedTrans = 2,
}

public enum CESEnum_DsType : int
{
  AppDb = 0,
  ForeignDB = 1,
  Apphisdb = 2,
}

public enum CESEnum_ErrLevel : int
{
  general = 0,
  info = 1,
  sessionterminated = 2,
  fatal = 3,
}

/// <summary>
/// Undefined is -1 rather than 0, so default(CESEnum_ErrType) is Customed, not Undefined.
/// </summary>
public enum CESEnum_ErrType : int
{
  Customed = 0,
  ProgramErr = 1,
  COMErr = 2,
  DBErr = 3,
  UserError = 4,
  WxInterface = 5,
  ESWebCore = 6,
  DingInterface = 7,
  Undefined = -1,
}

public enum CESEnum_ExportFileType : int
{
  WordOrExcelOnly = 0,
  PdfOnly = 1,
  All = 2,
}

public enum CESEnum_FldMeanForFpMatch : int
{
  kMatchUserName = 0,
  kMatchUserLogin = 1,
  kMatchDeptNo = 2,
  kMatchDeptFullName = 3,
  kMatchRoleName = 4,
}

public enum CESEnum_IMesop : int
{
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
}

public enum CESEnum_IMmsgOp : int
{
  todo = 1,
  autoCmd = 2,
}

public enum CESEnum_IMmsgType : int
{
  msgGeneral = 0,
  msgEsop = 1,
}

public enum CESEnum_IdPartType : int
{
  FixText = 1,
  sysVar = 2,
  dateVar = 3,
  Num = 4,
  thisCaseVar = 5,
}

public enum CESEnum_IdSysVar : int
{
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

public enum CESEnum_ImQSendState : int
{
  notSend = 0,
  succ = 1,
  err = 2,
}

/// <summary>
/// The numbers skip 9, going from imMsg at 8 to imAlreadyLogin at 10, so a cast of 9 gives an
/// unnamed value.
/// </summary>
public enum CESEnum_ImQSourceType : int
{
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
}

public enum CESEnum_ImQTarget : int
{
  client = 0,
  app = 1,
  all = 2,
}

public enum CESEnum_JoinType : int
{
  autoJoin = 0,
  mergeJoin = 1,
  hashJoin = 2,
  loopJoin = 3,
}

/// <summary>
/// Several names are aliases: esByNo, esbylogin and esByPattern are all 3, and esByAlias and esByRt
/// are both 4. Aliases compare equal, so a value of 3 cannot show which of its names was meant, and
/// a switch may list only one name per value.
/// </summary>
public enum CESEnum_KeyName : int
{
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
}

public enum CESEnum_LocType : int
{
  other = 0,
  address = 1,
  location = 2,
}

public enum CESEnum_LogType : int
{
  AutoTask = 0,
  UserOperation = 1,
  ErrorOccur = 2,
  Backup = 3,
}

/// <summary>
/// kLoginNoError is 0, so a default or unassigned result reads as kLoginNoError.
/// </summary>
public enum CESEnum_LoginErrResult : int
{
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
}

public enum CESEnum_LoginType : int
{
  logPC = 0,
  logESWeb = 1,
  logIESWeb = 2,
  logWx = 3,
  logIOS = 4,
  logAndroid = 5,
  logWxMp = 6,
  logDing = 7,
  logWxMini = 8,
}

public enum CESEnum_MbFirstPage : int
{
  Work = 0,
  Todo = 1,
}

public enum CESEnum_ModemType : int
{
  isGSM = 0,
  isCDMA = 1,
}

public enum CESEnum_NodeOpType : int
{
  opNone = 0,
  opRtCaseNew = 1,
  opToBannerItem = 2,
  opToWeb = 3,
  opRunApp = 4,
  opToMap = 5,
}

/// <summary>
/// eOrderByNone is 0, so a default or unassigned order type means no ordering.
/// </summary>
public enum CESEnum_OrdType : int
{
  eOrderByNone = 0,
  eOrderByAsc = 1,
  eOrderByDesc = 2,
}

public enum CESEnum_PicOrLink : int
{
  none = 0,
  ePic = 1,
  eLink = 2,
}

public enum CESEnum_RmdNoticeType : int
{
  none = 0,
  news = 1,
  email = 2,
  sms = 3,
}

public enum CESEnum_RtnTypeOnFpMatched : int
{
  kRtnUserName = 0,
  kRtnUserLogin = 1,
  kRtnConst = 2,
}
