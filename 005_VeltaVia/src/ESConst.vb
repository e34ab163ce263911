Namespace Global.ESEventProvider
    ''' <summary>The names and separators of the case's local tables and of its rule SQL (XlCaseBook, CVbaPub).</summary>
    Public Module ESConst
        ''' <summary>A local table's key column (the case's kk) and row number.</summary>
        Public Const MainFieldName As String = "kk"
        Public Const RowId As String = "rn"
        ''' <summary>"Table.Field" names a field of one table.</summary>
        Public Const c_TblFldSprtr As String = "."
        ''' <summary>The list items "tableId:fieldId" and the list separator.</summary>
        Public Const c_RuntTabFldValSrpt As String = ":"
        Public Const c_ssprtr As String = ","
        ''' <summary>Wraps each name of a list of view classes.</summary>
        Public Const SPLIT_CHAR1 As String = "|"
        ''' <summary>The table id in SignString.ESMainValueExpTemplate.</summary>
        Public Const MainValue As String = "${_mv}"
        ''' <summary>The work item's system column, named as its neighbours in the add-in's ModEnum.SysFldName (SYSRCID, SYSRN …).</summary>
        Public Const SysWiID As String = "SYSWIID"

        ''' <summary>The local table of a table id, and the key as a parameter.</summary>
        Public NotInheritable Class SignString
            Public Const ESMainValueExpTemplate As String = "ESTAB_" & MainValue
            Public Const ESKey As String = "?"
        End Class

        ''' <summary>The marks in XlCaseBook's sensitive-field SQL templates: the local table (${_mt_tb}) and the key (${_ka});
        ''' ESValue begins a value's mark.</summary>
        Public NotInheritable Class NewSignString
            Public Const ESMainValueExp As String = "${_mt_tb}"
            Public Const ESKey As String = "${_ka}"
            Public Const ESValue As String = "${_mv_"
        End Class
    End Module
End Namespace

''' <summary>The ids of the dictionary dialogs' texts (frmAdm_StdTree); LoadEsError gives the id.</summary>
Public NotInheritable Class ESStd
    Public ReadOnly LoadEsError As String

    Private Sub New(id As String)
        LoadEsError = id
    End Sub

    Public Shared ReadOnly cs1 As New ESStd("cs1")
    Public Shared ReadOnly csASCCharCode As New ESStd("csASCCharCode")
    Public Shared ReadOnly csBuPaiXu As New ESStd("csBuPaiXu")
    Public Shared ReadOnly csCodeZhi As New ESStd("csCodeZhi")
    Public Shared ReadOnly csCuoWuBuCunZaiWu As New ESStd("csCuoWuBuCunZaiWu")
    Public Shared ReadOnly csDESCCharCode As New ESStd("csDESCCharCode")
    Public Shared ReadOnly csDispZhi As New ESStd("csDispZhi")
    Public Shared ReadOnly csGridName As New ESStd("csGridName")
    Public Shared ReadOnly csGridRtnFld As New ESStd("csGridRtnFld")
    Public Shared ReadOnly csNo As New ESStd("csNo")
    Public Shared ReadOnly csParent型 As New ESStd("csParent型")
    Public Shared ReadOnly csShunXu As New ESStd("csShunXu")
    Public Shared ReadOnly csXinJieDianBuNengYuYuanJieDianXiangTong As New ESStd("csXinJieDianBuNengYuYuanJieDianXiangTong")
    Public Shared ReadOnly csZhiShouSuoCunZhiBiaoBiXu As New ESStd("csZhiShouSuoCunZhiBiaoBiXu")
    Public Shared ReadOnly cs修改节点 As New ESStd("cs修改节点")
    Public Shared ReadOnly cs添加子节点失败 As New ESStd("cs添加子节点失败")
    Public Shared ReadOnly cs添加节点失败 As New ESStd("cs添加节点失败")
    Public Shared ReadOnly cs码推导型 As New ESStd("cs码推导型")
    Public Shared ReadOnly cs级型 As New ESStd("cs级型")
    Public Shared ReadOnly cs请输入Name As New ESStd("cs请输入Name")
    Public Shared ReadOnly cs返回值 As New ESStd("cs返回值")
End Class

''' <summary>The columns of the template rights grid (frmDgn_TmpProp): column N-1 holds c_mN.</summary>
Public Enum AuthGrdcolEnum
    c_m2_iUserOrRoleName = 1
    c_m4_iDeptIds = 3
    c_m5_iDeptNames = 4
    c_m7_iC = 6
    c_m8_iU = 7
    c_m9_iD = 8
    c_m10_iR = 9
    c_m11_iPrt = 10
    c_m12_iCanLock = 11
    c_m13_iCanUnlock = 12
    c_m14_iSaveLoc = 13
    c_m15_iExport = 14
    c_m16_iInitData = 15
    c_m17_iDeleteDetails = 16
    c_m18_iInitPic = 17
    c_m19_iCanWatchProc = 18
    c_m20_iReadScope = 19
    c_m21_iPartInProc = 20
    c_m22_iFillBySub = 21
    c_m23_iFillBySuper = 22
    c_m24_iFillFlds = 23
    c_m25_iHiddenFlds = 24
    c_m26_iAuthId = 25
    c_m27_iUserOrRoleId = 26
    c_m28_iSelfUpd = 27
    c_m29_iScopeReadByFlds = 28
    c_m30_iScopeReadExpSpec = 29
    c_m31_iScopeReadExpDesc = 30
    c_m32_iAuthType = 31
End Enum

''' <summary>The menu items of the host's case and field menus, which the facade shows, hides and renames.</summary>
Public Enum CESEnum_MenuPara
    ApplyRule
    AttachActionFld
    BatchPrintCase
    CaseEdit
    CaseRedo
    CaseSave
    CaseSaveAs
    DeletePic
    FillDate
    FillDateNow
    FillDelColumn
    FillDelRow
    FillDropDown
    FillInsColumn
    FillInsRow
    FillLink
    FillLinkSaveAs
    FillMerge
    FillNextPage
    FillPicture
    FillPopup
    FillPrevPage
    FillPrint
    FillRadioCheckBox
    FillRelatedDocs
    FillTempSave
    FillUnMerge
    FillUntreadWI
    FldProp
    GatherFingerprint
    RulesCheck
    SaveLocal
    ShowPic
End Enum

''' <summary>The fields of the host's operator (g_oOperator.Field): its id and the active row or column range.</summary>
Public Enum OprFld
    OpId
    OpRowColActRng
    OpRowColRngLeft
    OpRowColSheetId
    OpRowColshtIdx
End Enum

''' <summary>The facade's event when the host's Excel closes (CveltaVia.onCloseExcel).</summary>
Public Delegate Sub onCloseExcelEventHandler()

''' <summary>Separators and ids of ModUIFunc and the data helpers.</summary>
Public Module UIConst
    ''' <summary>A rule's task ids and task names are comma-joined lists, as the core stores them (TIds, TNames).</summary>
    Public Const g_strCharSeparate As String = ","
    Public Const g_strCharSeparateDispRaw As String = ","
    ''' <summary>Separates the captions of a menu (ModUIFunc.AdjustMenu).</summary>
    Public Const MenuItemSeq As String = "|"
    Public Const msg_Close As String = "msg_Close"
    Public Const ExpEditBox_TMS_MN_CODE As String = "ExpEditBox_TMS_MN_CODE"
    ''' <summary>The label of the timing line ShowData.SetDataSource writes.</summary>
    Public Const ESPASS As String = "ESPASS"

    ''' <summary>A prompt's text by its id.</summary>
    Public Function Gen_PromptText(id As String) As String
        Return ResourceControl.LoadResString(id)
    End Function
End Module

''' <summary>
''' The parts of a data tree's node keys (DataKey): a key is "type_id" nodes joined by spk, and a year's month
''' follows the year after sFwl ("2004-2").
''' </summary>
Friend NotInheritable Class NodeKey
    Friend Const spk As String = "-"
    Friend Const sFwl As String = "-"
End Class

''' <summary>The kinds of a template's print properties (ESSheetProp.PropType): a sheet's page setup is 1, as the core
''' stores it.</summary>
Public Enum CESEnum_PropType
    PrtSheet = 1
End Enum

''' <summary>The template checks of ModMain_CBase on the template's local copy (LocalDB's ES_v_Rtfs, ES_v_Rtts).</summary>
Public Module TmpCheckSql
    ''' <summary>The fields of the template's (?) other tables whose cells overlap a field of table ? on its sheet: the
    ''' table (cRtId), the field (cName) and its rows and columns (cRfRt, cCfCt).</summary>
    Public Const g_SQL_ValidFldsRng As String =
        "select t.DtName as cRtId, f.FldName as cName, f.Rf || '-' || f.Rt as cRfRt, f.Cf || '-' || f.Ct as cCfCt " &
        "from ES_v_Rtfs f join ES_v_Rtts t on t.RtId = f.RtId and t.RttId = f.RttId " &
        "where exists (select 1 from ES_v_Rtfs m where m.RtId = ? and m.RttId = ? and m.RtId = f.RtId " &
        "and m.SheetId = f.SheetId and m.RttId <> f.RttId and f.Rf <= m.Rt and m.Rf <= f.Rt and f.Cf <= m.Ct and m.Cf <= f.Ct)"
End Module

''' <summary>
''' The display columns of userDisplayCols (the user's ShowField setting: DISPLAYCOL elements with a columnType
''' attribute and COLUMN children): element and attribute names, column keys (upper case, as GetColName compares
''' them) and list types, each its own name.
''' </summary>
Friend Module DisplayColConst
    Friend Const DISPlAYCOL As String = "DISPLAYCOL"
    Friend Const COLUMN As String = "COLUMN"
    Friend Const COLUMN_TYPE As String = "columnType"
    Friend Const COLUMN_NAME As String = "columnName"
    Friend Const COLUMN_BARCODE As String = "COLUMN_BARCODE"
    Friend Const COLUMN_BOOK_NAME As String = "COLUMN_BOOK_NAME"
    Friend Const COLUMN_CALL_NO As String = "COLUMN_CALL_NO"
    Friend Const COLUMN_DATE_BORROW As String = "COLUMN_DATE_BORROW"
    Friend Const COLUMN_EMP_REG_DATE As String = "COLUMN_EMP_REG_DATE"
    Friend Const COLUMN_EMP_REG_LIBRARY As String = "COLUMN_EMP_REG_LIBRARY"
    Friend Const COLUMN_EMP_REG_LOGON_NAME As String = "COLUMN_EMP_REG_LOGON_NAME"
    Friend Const COLUMN_EMP_REG_REASON As String = "COLUMN_EMP_REG_REASON"
    Friend Const COLUMN_IN_DATE_TIME As String = "COLUMN_IN_DATE_TIME"
    Friend Const COLUMN_IN_LIBRARY_NAME As String = "COLUMN_IN_LIBRARY_NAME"
    Friend Const COLUMN_IN_LOGON_NAME As String = "COLUMN_IN_LOGON_NAME"
    Friend Const COLUMN_IN_METHOD_NAME As String = "COLUMN_IN_METHOD_NAME"
    Friend Const COLUMN_IN_READER_BARCODE As String = "COLUMN_IN_READER_BARCODE"
    Friend Const COLUMN_IN_READER_NAME As String = "COLUMN_IN_READER_NAME"
    Friend Const COLUMN_LIBRARY_BORROW_NAME As String = "COLUMN_LIBRARY_BORROW_NAME"
    Friend Const COLUMN_LIBRARY_RETURN_NAME As String = "COLUMN_LIBRARY_RETURN_NAME"
    Friend Const COLUMN_LOGON_NAME_BORROW As String = "COLUMN_LOGON_NAME_BORROW"
    Friend Const COLUMN_LOGON_NAME_RETURN As String = "COLUMN_LOGON_NAME_RETURN"
    Friend Const COLUMN_READER_BARCODE As String = "COLUMN_READER_BARCODE"
    Friend Const COLUMN_READER_NAME As String = "COLUMN_READER_NAME"
    Friend Const COLUMN_RETURN_DATE As String = "COLUMN_RETURN_DATE"
    Friend Const COLUMN_TYPE_BOOK_VALUE As String = "COLUMN_TYPE_BOOK_VALUE"
    Friend Const COLUMN_TYPE_BORROW_VALUE As String = "COLUMN_TYPE_BORROW_VALUE"
    Friend Const COLUMN_TYPE_EMP_REG_VALUE As String = "COLUMN_TYPE_EMP_REG_VALUE"
    Friend Const COLUMN_TYPE_IN_VALUE As String = "COLUMN_TYPE_IN_VALUE"
    Friend Const COLUMN_TYPE_READER_VALUE As String = "COLUMN_TYPE_READER_VALUE"
    Friend Const DEFAULT_COLS_BOOK As String = "DEFAULT_COLS_BOOK"
    Friend Const DEFAULT_COLS_READER As String = "DEFAULT_COLS_READER"
End Module

''' <summary>The document tree's node kinds under DMCode's names (DMKey.NodeIcon): a folder, the documents' root, a
''' document repository, its unmanaged files and the found documents.</summary>
Friend Enum NodeType
    kFolderType = DMTvType.FolderRW
    kDmBaseType = DMTvType.Docs
    kDmType = DMTvType.Doc
    kDmFileType = DMTvType.DocWithNoManage
    kDmDocType = DMTvType.FindDocs
End Enum

''' <summary>The file and folder pickers the facade, the data export and the file pop-up open.</summary>
Friend Module ModFolder
    ''' <summary>A file to open (isOpen) or to save as, starting in initDir; "" when cancelled.</summary>
    Friend Function SelectFileDlg(filter As String, isOpen As Boolean, initDir As String) As String
        Return SelectFileDlg(filter, "", isOpen, initDir, DialogResult.OK, False)
    End Function

    ''' <summary>
    ''' The picked file (fileName proposed), or with multiSelect the picked files joined by "|"; "" unless the dialog
    ''' ends with okResult.
    ''' </summary>
    Friend Function SelectFileDlg(filter As String, fileName As String, isOpen As Boolean, initDir As String,
                                  okResult As DialogResult, multiSelect As Boolean) As String
        Using dlg As FileDialog = If(isOpen, New OpenFileDialog With {.Multiselect = multiSelect}, CType(New SaveFileDialog, FileDialog))
            dlg.Filter = filter
            dlg.FileName = fileName
            If initDir <> "" Then dlg.InitialDirectory = initDir
            If dlg.ShowDialog() <> okResult Then Return ""
            Return String.Join("|", dlg.FileNames)
        End Using
    End Function
End Module

''' <summary>The system columns of a data list (cGetData's aliases of the case id and the work item id).</summary>
Friend NotInheritable Class ES_FldId
    Friend Const CES_RCID As String = "_rcId"
    Friend Const CES_CWI_ID As String = "_wiId"
End Class

''' <summary>The named columns of the data grids (the execute-page column a list may hold).</summary>
Friend NotInheritable Class CESResxCompatibility
    Friend Enum ESColumn
        ExecutePageCol
    End Enum
End Class

''' <summary>The case book's quotes and list separators, as its SQL and the lists it reads and writes show them.</summary>
Friend Module CaseBookConst
    ''' <summary>An SQL string literal's quote (the values are written with their quotes doubled).</summary>
    Friend Const quotedStr As String = "'"
    Friend Const cstrQuote As String = "'"
    Friend Const cstrQuoteSingle As String = "'"
    ''' <summary>A list of sheet or operation ids ("3,7"); cstrAll stands for every sheet.</summary>
    Friend Const cstrDot As String = ","
    Friend Const cstrAll As String = ConstMark.Mark_AllSheetsAreLocked
    ''' <summary>The tables and their changed fields, "table.fld1,fld2|table2.fld3" (CreAutoIdByBindChg splits so).</summary>
    Friend Const CURSTEP_SEP As String = "|"
    Friend Const CType_SEP As String = "."
    ''' <summary>The rows a query inserts, "start:count" items comma-joined, as the core's rule agent writes them.</summary>
    Friend Const g_csFS As String = ","
    Friend Const g_csESPrime As String = ":"
    ''' <summary>The columns of a default value list.</summary>
    Friend Const g_csESDot As String = ","
    ''' <summary>The changed fields handed from the last book to the new one: "table=fldA,fldB;table2=fld1" (CVbaPub's
    ''' TransData reads them so).</summary>
    Friend Const g_sPars As String = ";"
    Friend Const g_sPar As String = "="
    Friend Const c_hashSprtr_OutTab As String = g_sPars
    Friend Const c_hashSprtr_TabFld As String = g_sPar
    ''' <summary>The fields that make their auto numbers and barcodes before a save: "table:fields;table2:fields", as
    ''' the core's cESM.CreBarcode reads them.</summary>
    Friend Const es_SymbolO As String = ";"
    Friend Const es_SymbolS As String = ":"
    ''' <summary>The case book's tables and fields by key: a table "ESTAB_" and its id (XlTable.TabId), a field "fld" and
    ''' its id (XlCaseBook.InsertRowAndMerge and .Protection look them up so).</summary>
    Friend Const t_RUL As String = "ESTAB_"
    Friend Const f_RUL As String = "fld"
    Friend Const gcCstPreTabField As String = f_RUL
    ''' <summary>The local tables of a case, comma-joined as F_delLocalTabBykk's list ("表名 ,间隔").</summary>
    Friend Const C_STR_LINK_OR As String = ","
    Friend Const C_STR_LINK_DOU As String = ","
    ''' <summary>Where ExpandTable0 inserts: rows below ("r") or columns to the right ("c"), as Print_expandTp passes them.</summary>
    Friend Const gcBELOW As String = "r"
    Friend Const gcRIGHTER As String = "c"
    ''' <summary>Where the case book's errors happened: its module, and ExecTimeQry (its timed query).</summary>
    Friend Const cModName As String = "XlCaseBook"
    Friend Const cProcExecTimeQry As String = "ExecTimeQry"
    ''' <summary>The folder separator of a file's path; the case book names a linked file by what follows the last one.</summary>
    Friend Const cResFileDeli As String = "\"
    ''' <summary>A table and a field of the case's templates by id: "T" and "F" before the id, the keys the core's
    ''' ESRtTables.Item and ESRtFields.Item take.</summary>
    Friend Const g_c_ForTblNamePre As String = "T"
    Friend Const g_c_ForFldNamePre As String = "F"
End Module

''' <summary>The rules the facade lists for running by hand: query rules run manually and update rules run manually (the
''' core's rule operations; the case book loads the latter by Op 4).</summary>
Friend Enum CESEnum_RuleDefine
    EXECMANUAL = Enum_esRuleOp.eFill_Manual
    EXEC_UPDMASTER = Enum_esRuleOp.eUpd_Manual
End Enum

''' <summary>The protection mark of a book whose sheets are all locked (the case book sets ":0" for a whole-book
''' protection).</summary>
Friend NotInheritable Class ConstMark
    Friend Const Mark_AllSheetsAreLocked As String = ":0"
End Class

''' <summary>The kinds of a sheet's shapes that the case book's print copies (an OLE control, a picture), as the EsWeb
''' site's CESShapeType numbers them.</summary>
Friend Enum CESShapeType
    CESOLEControlObject = 12
    CESPicture = 13
End Enum

''' <summary>The host that AppInstance.Host names, as the add-in's copy of the case book compares it (026's
''' AttachmentManager: AddLink_byFld links cell by cell in host 3; a picture field takes no outside standard in host 2).</summary>
Friend Enum Enum_product
    esCapture = 3
End Enum

Namespace Global.ESCore
    Friend Enum CESEnum_AppName
        WebClient = 2
    End Enum
End Namespace
