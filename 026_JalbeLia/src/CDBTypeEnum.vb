''' <summary>
''' Named integer codes used across the program for lookup keys, table layouts, system field
''' positions, cell control types, file path kinds and Excel file formats.
''' </summary>
Public Enum CESEnum_KeyName
    esById = 1
    esbyname = 2
    ''' <summary>
    ''' esByNo, esbylogin and esByPattern all equal 3, so a stored or compared value cannot tell
    ''' them apart.
    ''' </summary>
    esByNo = 3
    esbylogin = 3
    ''' <summary>
    ''' esByAlias and esByRt share 4 in the same way.
    ''' </summary>
    esByAlias = 4
    esByRt = 4
    esByPattern = 3
    esByObjId = 5
End Enum
Public Enum CESEnum_TabStyle
    simple = 1
    byRow = 2
    byCol = 3
    cross = 4
End Enum
'..系统字段序号:跟CoESDBWrapper.定义的需要一致
Public Enum CESEnum_SysFld
    SysRcId = 0
    SysWiId = 1
    SysRn = 2
    SysCn = 3
    SysRc1 = 4
    SysChanged = 5
    SysRtId = 6
End Enum
Public Enum CESEnum_PicOrLink
    EPic = 1
    ELink = 2
    EMultiLink = 3
    EUrl = 4
End Enum
Public Enum CESEnum_SetPromptStyleType
    ''' <summary>
    ''' No and Nothing are both -1; Nothing needs brackets because it is a Visual Basic keyword.
    ''' </summary>
    No = -1
    [Nothing] = -1
    ByLockChange = 0
    Always = 1
End Enum
Public Enum CESEnum_TimeFmt
    DateOrTime = 0
    PureDate = 1
    PureTime = 2
    DateTime = 3
End Enum
'cell type
Public Enum CESxlEnum_ctlType
    ''' <summary>
    ''' Values are not contiguous: -2, 1, 2, 7 and 8 have no member.
    ''' </summary>
    eXlHidden = -3
    eXlReadOnly = -1
    eXlGeneral = 0
    eXlDropDown = 3
    eXlTree = 4
    eXlListSel = 5
    eXlDynamic = 6
    eXlInfoCollection = 9
    eXlPic = 10
    eXlLink = 11
    eXlDate = 12
    eXlSignature = 13
    eXlOCR = 14
End Enum
'数据的显示类型
Public Enum CESEnum_ShowDoneWiType As Integer
    CesShowDoneWiAll = 0
    CesShowDoneWiNo = 1
    CesShowDoneWiFilter = 2
End Enum
Public Enum CESEnum_pathType
    SaveTmp2Local = 1
    SaveRep2Local = 2
    ExportForm = 3
    ExportData = 4
    ImportData = 5
    ExportTmpPath = 6
    ImportTmpPath = 7
    ExportTmpWordPath = 8
    CreateWordPath = 9
    BatchImportExcelPath = 10
End Enum
Public Enum CESEnum_fileFormat
    ''' <summary>
    ''' Xlsx is 0, so an unassigned variable of this type reads as Xlsx.
    ''' </summary>
    Xlsx = 0
    Xls = 1
    Xlsm = 2
    Xlsb = 3
End Enum
