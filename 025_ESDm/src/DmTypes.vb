''' <summary>
''' Keys and filter kinds of the document-management objects, which their callers use and no file declared:
''' a Bos list finds an item by IBoHasKey.Key or IBoHasName.Name.
''' </summary>
Public Interface IBoHasKey
    ReadOnly Property Key() As Object
End Interface

Public Interface IBoHasName
    ReadOnly Property Name() As String
End Interface

''' <summary>The error numbers of the older business objects: those of CESConst_Error where one stands for the same failure.</summary>
Public Enum ESCESystemErrors
    ES_NOTANY = 10001
    ES_MBNOTANY = 10002
    ES_COMISVBSECONDSIDISNOTEXIST = kCesErrDBPubSysIdNotDefine
    ES_COMRETURNERR = kCesErrDBPubFnGetSysId
    ES_SYSVARUSERNOTEXIST = kCesErrDBPubUserNotExists
    ES_SYSVARSESIDERROR = kCesErrDBPubSesNotExists
End Enum

Public Enum CESENUM_DMFOLDER_FILTER
    kFilterFolderId
    kFilterPathId
    kFilterPathName
    ''' <summary>VeltaVia's document view's and check-out dialog's names of the filter by the folder's id.</summary>
    All = kFilterFolderId
    enumAll = kFilterFolderId
End Enum

Public Enum CESENUM_DMFOLDERS_FILTER
    kFilterRepositoryId
End Enum

Public Enum CESENUM_DMDOCS_ORDERBY_FLD
    kOrderByDocId
End Enum

''' <summary>A folder right's department scope (DEPT_SCOPE): 0 all, 1 the listed departments (DEPT_IDS), 2 the user's own.</summary>
Public Enum eDmDeptScope
    kAllDepts = 0
    kAllSubDepts = 3
    kAllSeneiorDepts = 4
    kAllHigherDepts = 5
End Enum

''' <summary>CAXDOCTYPE of a document: 2 is a Pro/E file, whose name carries its version.</summary>
Public Enum CaxDocTypeDm
    ctdmProe = 2
End Enum

''' <summary>CAXFORM of a form record that a CAD document is linked to.</summary>
Public Enum CesEnumCaxForm
    isCaxForm = 1
End Enum

''' <summary>The document errors, numbered as in CESConst_Error.</summary>
Public Enum CESErr
    kCommonErr = kCesErrDmDocFnGetOne
    kNotFoundDocInDb = kCesErrDmDocNotExists
    kFileExists = kCesErrDmDocNameExists
    kAddDocExp = kCesErrDmDocFnAdd
    kVersionUpExp = kCesErrDmDocFnCheckIn
    kDwonDocExp = kCesErrDmDocFnDownLoad
    kCheckoutExp = kCesErrDmDocFnCheckOut
    kCheckInExp = kCesErrDmDocFnCheckIn
    kCheckCanExp = kCesErrDmDocFnCanCheckOutOrCancel
    kDeleteExp = kCesErrDmDocFnDelete
    kCancelCheckoutExp = kCesErrDmDocFnCancelCheckOut
    kRenameDocExp = kCesErrDmDocFnRename
    kRenameDocEmptyDocName = kCesErrDmDocNameIsEmpty
    kRenameDocEmptyFileName = kCesErrDmDocFileNameIsEmpty
    kRenameDocNoChange = kCesErrDmDocNameNotChange
    kCantRenameWhenCheckOut = kCesErrDmDocCheckedOut
    kGetDocsExp = kCesErrDmDocsFnGetAll
End Enum
