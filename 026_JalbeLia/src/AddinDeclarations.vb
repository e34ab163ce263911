''' <summary>The add-in's operator as the desktop client calls it (JalbeLiaOperator, ProgId JalbeLia.xlOperator).</summary>
Public Interface IJalbeLiaOperator
    ReadOnly Property IsEqualOrGreaterExcel2007() As Boolean
    ReadOnly Property IsWps() As Boolean
    Sub ShellDoc(ByVal path As String)
    Function CheckBookOpen() As Boolean
    Sub UpdateGlobalVariable()
    Sub ShowAi()
    Sub refreshExcelPageSetup(Orientation As String, Margin As String, BlackAndWhite As String, PaperSize As String)
    Function logout() As Boolean
    Sub TmpNew(Optional classId As Integer = 0)
    Sub OpenTmp(Optional rtId As String = "", Optional rtName As String = "")
    Sub NewCase(rtId As String, rtName As String, isNextOne As Boolean, keyOfLastbook As String, isCaxForm As Boolean, needRestoreWorkBench As Boolean, rcId As String, caller As Object, bannerId As Integer, Optional recent As Boolean = True, Optional transData As Dictionary(Of Int32, String) = Nothing)
    Function InEditMode() As Boolean
    Sub OpenCase(rcId As String, isReadonly As Boolean, isCaxForm As Boolean, caller As Object, bannerId As Integer, Optional canUpd As Boolean = False, Optional canRedo As Boolean = False, Optional wiId As String = "", Optional showWi As Boolean = True, Optional [async] As Object = Nothing, Optional noCheckAuth As Boolean = True)
    Sub CopyNewCase(rcId As String, Optional wiId As String = "", Optional bannerId As Integer = -1)
    Sub DealWi(rcId As String, wiId As String, bannerId As Integer)
    Sub OpenWi(rcId As String, wiId As String, Optional redo As Boolean = False)
    Sub ResaveCase(rcId As String, ByRef saveSucceed As Boolean, Optional [async] As Object = Nothing)
    Sub ExportExl(ByVal fileName As String, ByVal shNames As List(Of String), ByVal data As Object)
    Sub ExportExl2(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As Object, ByVal iStartRowIndex As Integer)
    Sub PrintBook(Optional ByVal filename As String = "")
    Sub ImportData(ByVal fileName As String, ByVal rcIds As String, ByRef shNames As List(Of String), ByRef data As Object)
    Function readXlsData(ByVal fileName As String, Optional ByVal cursor As Int32 = 1, Optional ByVal fetchSize As Int32 = 0, Optional ByRef toTheEnd As Boolean = False) As Object
    Sub SaveAsRep(ByVal rcId As String, ByVal nameType As String, ByVal num As Integer, ByRef caseName As String, Optional ByVal fileType As CESEnum_ExportFileType = CESEnum_ExportFileType.ExportFileNormal, Optional ByVal waterMarkXml As String = "")
    Function CaseSaveAs(filePath As String, rtId As String, rtName As String, ByRef nextWfts As String, Optional resave As Boolean = False) As String
    Function SaveCase(ByVal beforeClose As Boolean, ByVal noForm As Boolean, ByVal askfillNext As Boolean, ByVal tempSave As Boolean, ByRef errMsg As String, Optional resave As Boolean = False) As Boolean
    Sub PrintRep(rcId As String, sheetName As String, useCustom As Boolean, printerName As String)
    Function HasShowDialog() As Boolean
    Function EsBookCount() As Integer
    Sub SheetFollowHyperlink(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, Optional ByVal closeAfterOpenLink As Boolean = False)
    Sub FillDataByCmdLogin(ByVal datasNode As String)
    Sub OpenCellSelector(ByRef address As String, ByRef activeBookName As String)
    Sub SetActivateBookByRtId(rtId As String)
    Function GetTmpFldNameByRng(bookName As String, sheetName As String, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As String
    Function TmpIsOpen(rtId As String) As String
    Sub AddInitData(rtId As String, destFieldName As String, srcField As Object, Optional isValue As Boolean = True)
End Interface

''' <summary>
''' The add-in's globals: the host application that Connect.OnConnection hands over, and the host's version flags that
''' ExcelAddin.setAppInfo sets from it (WPS is VeltaVia's g_bIsWps).
''' </summary>
Friend Module modAddin
    Friend m_oXl As Microsoft.Office.Interop.Excel.Application
    Friend g_bRibbonX As Boolean
    Friend g_bEqualOrGreaterExcel2007 As Boolean
    Friend g_bEqualOrGreaterExcel2010 As Boolean
    Friend g_bEqualOrGreaterExcel2013 As Boolean
    Friend g_bEqualOrGreaterExcel2016 As Boolean
    Friend g_bIsOffice365 As Boolean
    ''' <summary>Set while the add-in closes books itself, so that the host's close event leaves them alone.</summary>
    Friend g_bPassClose As Boolean
    ''' <summary>The add-in's main object (VeltaVia's facade CveltaVia), created by outerLogin.</summary>
    Friend g_oXlMain As ESXlMain

    Friend Function ItemExists(ByVal itemName As String, ByVal itemList As String, ByVal splitChar As String) As Boolean
        Return PubFunc.ItemExists(itemName, itemList, splitChar)
    End Function

    Friend Sub ShowError(ByVal msg As String, ByVal source As String)
        MessageBox.Show(msg, source, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Friend Sub ShowError(ByVal ex As Exception, ByVal source As String)
        ShowError(ex.Message, source)
    End Sub

    ''' <summary>Enables or disables the host's built-in menu commands ids (CESEnum_ExlMenu).</summary>
    Friend Sub dealExlMenu(ByVal enable As Boolean, ByVal ParamArray ids() As CESEnum_ExlMenu)
        For Each id As CESEnum_ExlMenu In ids
            m_oXl.CommandBars.FindControl(Id:=CInt(id)).Enabled = enable
        Next
    End Sub

    ''' <summary>Enables or disables the host's toolbars by name.</summary>
    Friend Sub EnableExlTool(ByVal enable As Boolean, ByVal ParamArray names() As String)
        For Each name As String In names
            m_oXl.CommandBars(name).Enabled = enable
        Next
    End Sub
End Module

''' <summary>The add-in's texts by resource id ("R24549"): VeltaVia's string table, through its ResourceControl.</summary>
Friend Module ResourceExternal
    Friend Function LoadResString(ByVal id As String, Optional ByVal defaultText As String = "") As String
        Return ResourceControl.LoadResString(id, defaultText)
    End Function
End Module

''' <summary>What the add-in asks of its host: the host application, its version and kind, and its window.</summary>
Friend Module TextUtil
    ''' <summary>The host has the ribbon (Excel 2007 and later).</summary>
    Friend ReadOnly Property RibbonEnabled As Boolean
        Get
            Return g_bRibbonX
        End Get
    End Property

    ''' <summary>WPS lacks Office's built-in images, so the ribbon takes its images from the add-in.</summary>
    Friend ReadOnly Property UseCustomImages As Boolean
        Get
            Return g_bIsWps
        End Get
    End Property

    Friend ReadOnly Property IsXlVerEx2007 As Boolean
        Get
            Return g_bEqualOrGreaterExcel2007
        End Get
    End Property

    Friend ReadOnly Property IsXlWps As Boolean
        Get
            Return g_bIsWps
        End Get
    End Property

    Friend ReadOnly Property ExcelApp As Object
        Get
            Return m_oXl
        End Get
    End Property

    Friend Sub SetActiveWnd(ByVal hwnd As Integer)
        NativeMethods.SetForegroundWindow(New IntPtr(hwnd))
    End Sub
End Module

''' <summary>Keys sent to a part of the host's window (the ribbon's active tab when the host has no ribbon to call).</summary>
Friend NotInheritable Class KeyboardHelper
    Friend Enum KeyTarget
        kActiveRibbonTab
    End Enum

    Friend Shared Sub SendKeys(ByVal target As KeyTarget, ByVal keys As String, ByVal hwnd As Object)
        System.Windows.Forms.SendKeys.SendWait(keys)
    End Sub
End Class

''' <summary>The host's built-in menu commands that the add-in locks (ExcelAddin.dealExlMenu), by their control ids in the
''' host's command bars.</summary>
Friend Enum CESEnum_ExlMenu
    DeleteSheet = 1
    insertSheet
    renameSheet
    moveSheet
    Cut
    Top_InsertSheet
    hideSheet
    unHideSheet
    protectMenu
    ExlVba
    canEdit
    protectSheet
    protectWorkBook
    ShareWorkBook
    Macro
    REC
    Safety
    VBAEditor
    viewCode
End Enum

''' <summary>The ribbon's top menus whose items the add-in fills at run time (TopMenu_2, TopMenu_3 in the ribbon's state).</summary>
Friend Enum CESEnum_TopMenu
    Reports = 2
    Design = 3
End Enum

''' <summary>
''' The ribbon's state: the ribbon's markup (CustomUI.xml beside the add-in) and its commands (CustomUIState.xml), each
''' command a node by id whose attributes (Visible, MenuPara, rtId, Label …) the menus read; and the state of the
''' active book that the operator keeps for the ribbon's callbacks.
''' </summary>
Friend Module CustomUIState
    Friend BookType As CESEnum_BookType = CESEnum_BookType.BkNone
    Friend NotCaseBook As Boolean = True
    Friend PrintEnabled As Boolean
    Friend Security As Boolean
    Private m_oState As Xml.XmlDocument

    Friend Function readFile(ByVal name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(My.Application.Info.DirectoryPath, name & ".xml"))
    End Function

    Friend Sub getUIState()
        m_oState = New Xml.XmlDocument
        m_oState.LoadXml(readFile("CustomUIState"))
    End Sub

    Friend Function getNode(ByVal id As String) As Xml.XmlElement
        If m_oState Is Nothing Then getUIState()
        Return CType(m_oState.SelectSingleNode("//*[@id='" & id & "']"), Xml.XmlElement)
    End Function

    Friend Function getDynamicMenuNode(ByVal topMenu As CESEnum_TopMenu) As Xml.XmlElement
        Return getNode("TopMenu_" & CInt(topMenu))
    End Function
End Module

''' <summary>The add-in's help: the host's own help window (ConnectBase.ShowHelp).</summary>
Friend NotInheritable Class BaseForm
    Friend Shared Sub ShowHelp()
        m_oXl.Help()
    End Sub
End Class

''' <summary>The edge of a cell whose border the web XML reads (modGetWebContent.f_checkBorderMerge); numbered as the host's
''' XlBordersIndex.</summary>
Friend Enum CESBordersIndex
    CESDiagonalDown = 5
    CESDiagonalUp = 6
    CESEdgeLeft = 7
    CESEdgeTop = 8
    CESEdgeBottom = 9
    CESEdgeRight = 10
End Enum

''' <summary>A cell border's default line in the web XML (modGetWebContent.f_GetLine), numbered as the host's XlLineStyle and
''' XlBorderWeight.</summary>
Friend Enum CESLineStyle
    CESContinuous = 1
End Enum

Friend Enum CESBorderWeight
    CESThin = 2
End Enum

''' <summary>A conditional format's kind as the web XML writes it (modGetWebContent), numbered as the host's
''' XlFormatConditionType.</summary>
Friend Enum CESFormatConditionType
    CESCellValue = 1
    CESExpression = 2
    CESColorScale = 3
    CESDatabar = 4
    CESTop10 = 5
    CESIconSets = 6
    CESUniqueValues = 8
    CESTextString = 9
    CESBlanksCondition = 10
    CESTimePeriod = 11
    CESAboveAverageCondition = 12
    CESNoBlanksCondition = 13
    CESErrorsCondition = 16
    CESNoErrorsCondition = 17
End Enum
