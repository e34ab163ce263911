Option Compare Text

''' <summary>
''' 2018/06/13 时间有关
''' </summary>
''' <remarks></remarks>
Public Enum CESEnum_TimeFmt
    DateOrTime = 0
    PureDate = 1

    PureTime = 2

    DateTime = 3

    ''' <summary>XlCaseBook.Xl_getV's default: a number read as a date in the default format.</summary>
    cstYYYYMMDD = DateOrTime

End Enum

''' <summary>
''' 2018/07/04
''' </summary>
''' <remarks></remarks>
Public Enum CESEnum_BookType
    ''' <summary>
    ''' An unassigned CESEnum_BookType holds 0, which is BkGeneral, not BkNone.
    ''' </summary>
    BkNone = -1

    BkGeneral = 0

    BkTmp = 1

    BkCase = 2

End Enum

''' <summary>
''' No member has the value 0, which is what an unassigned style holds.
''' </summary>
Public Enum CESEnum_TabStyle
    simple = 1

    byRow = 2

    byCol = 3

    cross = 4

    ''' <summary>frmDgn_FldProp's name of style 2 ("2集成表").</summary>
    ChildTable = byRow

    ''' <summary>The table and field standard dialogs' names (frmDgn_Tables, frmDgn_FldStds): a one-record table (an
    ''' appended form, a header table whose fields ids bind to), one extending right, and a cross table of heads and cells.</summary>
    OTS_Append = simple
    Appendix = simple
    enumTRTab = simple
    cCESingleSheetDyn = byCol
    cesCombo = cross
    FrmTab = cross

    ''' <summary>ModMain_CBase's names: a table of row and column heads with values (cross), fields side by side
    ''' extending down (byRow) or stacked extending right (byCol), and a single-record table (simple).</summary>
    seriesType = cross
    iTypeTableDiagnose = byRow
    iTypeTableRemedy = byCol
    predefinedType = simple

    ''' <summary>The rule and workflow dialogs: the main form's fields (frmDgn_RuleWord_Fill, frmDgn_wfTask's deadline fields),
    ''' a chart, which frmDgn_Rule_TableOnTmp leaves out of a rule's tables, and a document table, whose first column
    ''' frmDgn_RuleQuery_Fld_Simple draws narrower: no table of this version has those two.</summary>
    UserBasic = simple
    NumStyle = simple
    ESTab_Chart = 5
    eRtStyleEDMS = 6

    ''' <summary>The table and rule dialogs' names: a cross table (eBhTabSZ, esTDhTwo, a matrix, a group), a fixed one (eBhTabFZ),
    ''' one extending down, right or both ways.</summary>
    eBhTabSZ = cross
    eBhTabFZ = simple
    cCEMulLineDyn = byRow
    cCESingleSheetStatic = simple
    Common = simple
    ExtendDown = byRow
    ExtendRight = byCol
    ExtendBoth = cross
    esTDhTwo = cross
    EW_Tab_Matrix = cross
    TableStyleCol = byCol
    VerticalTable = byRow
    cCEGroup = cross

    ''' <summary>XlCaseBook.Xl_getFldValue2Arr_'s default: no style given (0, what an unassigned style holds).</summary>
    cstTsNone = 0

    ''' <summary>The case book's other names (026's pieces), each by what its callers do: a fixed table, one extending down
    ''' (its fields in columns, head mark 1), one extending right (head mark 2), a cross table.</summary>
    ESTabStyle_Ver = simple
    esFormTabRC = simple
    ES_TAB_FIX = simple
    cstTsFixed = simple
    TABSTYLE_VERT = simple
    E_TS_UniqueRow = simple
    ESNr = byRow
    ESTabStyle_Hor = byRow
    XlTableStyle_Row = byRow
    TABSTYLE_HORZ = byRow
    CESRowTab = byRow
    TabStyle_Col = byRow
    esFormTabR = byRow
    cstTsRowFill = byRow
    arow = byRow
    ES_TAB_ROW = byRow
    Col = byRow
    E_TS_Horizontal = byRow
    horizontal = byRow
    TABSTYLE_VERTICAL = byRow
    s_row = byRow
    TABSTYLE_HORIZONTAL = byCol
    s_col = byCol
    CESFreeTab = simple
    ESNc = byCol
    ESTabStyle_HorVer = byCol
    XlTableStyle_Col = byCol
    TABSTYLE_CHK = byCol
    CESColTab = byCol
    TabStyle_Row = byCol
    esFormTabC = byCol
    cstTsColFill = byCol
    tcol = byCol
    ES_TAB_COL = byCol
    Row = byCol
    E_TS_Vertical = byCol
    vertical = byCol
    ESNrc = cross
    ESTabStyle_MultiHorVer = cross
    XlTableStyle_Multi = cross
    esFormTabRC_R = cross
    cstTsRngMatchMerge = cross
    E_TS_crosstab = cross

    ''' <summary>A combined table, which InitTables_ makes no XlTable of (no table of this version has it).</summary>
    EST_Combine = 7
End Enum

''' <summary>
''' 2019/03/15
''' </summary>
''' <remarks></remarks>
Public Enum CesEnum_FilterType
    ''' <summary>
    ''' The values are implicit, CesTmp = 0 through CesFilter = 5, so inserting or reordering
    ''' members shifts every later number.
    ''' </summary>
    CesTmp
    CesTodo
    CesDone
    CesView
    CesPopList
    CesFilter
End Enum
''' <summary>
''' 2018/07/03
''' </summary>
''' <remarks></remarks>
Public Enum CESEnum_fileFormat
    Xlsx
    Xls
    Xlsm
    Xlsb

End Enum

''' <summary>
''' The values are explicit and have gaps (1, 2, 7 and 8 are unused), so new members should be given
''' explicit values too.
''' </summary>
Public Enum CESxlEnum_ctlType

    eXlHidden = -3

    eXlReadOnly = -1

    eXlGeneral = 0
    '2018/08/26
    eXlDropDown = 3
    eXlTree = 4
    eXlListSel = 5

    eXlDynamic = 6

    eXlInfoCollection = 9

    eXlPic = 10

    eXlLink = 11

    eXlDate = 12

    '2019/04/07 电子签章
    eXlSignature = 13
    ''' <summary>The case book's names (XlCaseBook.Xl_getCtlType_): a check box for a boolean, the date or time pop-up,
    ''' the signature, the tree, the general cell.</summary>
    E_CTL_Cb = 14
    E_CTL_DatePopup = eXlDate
    E_CTL_Clock = eXlDate
    E_CTL_SignPicture = eXlSignature
    E_CTL_Tv = eXlTree
    E_CTL_Default = eXlGeneral
End Enum

#Region "与Dm相关"
''' <summary>
''' 2018/08/01 树型节点的类型
''' </summary>
''' <remarks></remarks>
Public Enum DMTvType
    ''' <summary>
    ''' 2018/08/01 
    ''' </summary>
    ''' <remarks></remarks>
    None

    ''' <summary>
    ''' 2018/08/01
    ''' </summary>
    ''' <remarks></remarks>
    Docs

    ''' <summary>
    ''' 2018/08/01
    ''' </summary>
    ''' <remarks></remarks>
    Doc

    ''' <summary>
    '''  2018/08/29
    ''' </summary>
    ''' <remarks></remarks>
    DocWithNoManage

    FolderRW
    ''' <summary>
    ''' 2018/08/01
    ''' </summary>
    ''' <remarks></remarks>
    FolderR

    ''' <summary>
    ''' 2018/08/01
    ''' </summary>
    ''' <remarks></remarks>
    FolderW

    ''' <summary>
    ''' 2019/02/24
    ''' </summary>
    FindDocs
    ''' <summary>The document view's name of the search results node.</summary>
    Search = FindDocs
End Enum

''' <summary>
''' A module with no access modifier is Friend, so CESEnum_SaveChoice can be used only inside this
''' assembly.
''' </summary>
Module Enum_ESCBase
    Public Enum CESEnum_SaveChoice
        eChoiceSave = 1

        eChoiceCancel = 2

        eChoiceClose = 3
    End Enum
End Module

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
#End Region
