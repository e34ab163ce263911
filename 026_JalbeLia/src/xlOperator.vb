Imports Microsoft.Office.Interop.Excel

''' <summary>
''' IOperator on Excel: the add-in's operator on the host (m_oXl), which ConnectBase creates and holds with its events,
''' the facade and the case book call late-bound as g_oOperator, and ObtaTor's events reach through AppState. It holds
''' the ribbon's state (CustomUIState's commands), the host's settings while signed in, its workbooks.
''' </summary>
Public Class xlOperator
    ''' <summary>The host pasted values only (the add-in's paste menu).</summary>
    Public Event OnPasteVOnly()
    ''' <summary>The session ended (logout): ConnectBase restores the host and drops the facade.</summary>
    Public Event afterLogout()
    ''' <summary>A command of the add-in's own menus (by its id in CustomUIState).</summary>
    Public Event ButtonClick(ByVal Id As String)

    Private m_bLogined As Boolean
    Private m_bPasteVOnly As Boolean
    ''' <summary>The host's settings before the login (SetAppAttr keeps them, RestoreAppAttr puts them back).</summary>
    Private m_bOldFormulaBar As Boolean = True
    Private m_oOldStatusBar As Object = False
    Private m_bAttrSaved As Boolean
    Private ReadOnly m_oAddIns As New Dictionary(Of String, Workbook)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        AppState.XlOperator = Me
    End Sub

    ''' <summary>The desktop client that signed in (outerLogin's object): CMControl tells it of changed globals, ES messages
    ''' and document data.</summary>
    Public Property Host As Object

#Region "The ribbon"
    ''' <summary>The menus before the login: only the login, help and about commands show.</summary>
    Public Sub initMenu()
        LoginMenuStateChanged(False, True, False, False, "", "", "")
    End Sub

    ''' <summary>The add-in's menus go with it.</summary>
    Public Sub deleteMenu()
        m_bLogined = False
        RibbonController.InvalidateControlById("")
    End Sub

    ''' <summary>
    ''' The menus after the login changed: each command of CustomUIState shows when signed in (one marked design="1" only
    ''' for a designer), the login command when not; the recent templates (tmpLists, "ids|names" as the core lists them)
    ''' fill TopMenu_2 (new case), the designed ones (caseLists) TopMenu_3 (open template).
    ''' </summary>
    Public Sub LoginMenuStateChanged(ByVal tabVisible As Boolean, ByVal security As Boolean, ByVal logined As Boolean,
                                     ByVal isDesigner As Boolean, ByVal tmpLists As String, ByVal caseLists As String,
                                     ByVal shortCutLists As String)
        m_bLogined = logined
        CustomUIState.Security = security
        For Each node As Xml.XmlElement In CustomUIState.getNode("Bar_0").OwnerDocument.SelectNodes("//*[@onAction]")
            Dim action As String = node.GetAttribute("onAction")
            Dim show As Boolean
            Select Case action
                Case "login_Click" : show = Not logined
                Case "Help_Click", "About_Click" : show = True
                Case Else : show = logined AndAlso tabVisible AndAlso (isDesigner OrElse node.GetAttribute("design") <> "1")
            End Select
            node.SetAttribute("Visible", CStr(show))
        Next
        FillList(CESEnum_TopMenu.Reports, "newCase_Click", tmpLists, logined)
        FillList(CESEnum_TopMenu.Design, "openTmp_Click", If(isDesigner, caseLists, ""), logined)
        RibbonMenuRefresher.RefreshTopMenu()
    End Sub

    ''' <summary>A dynamic menu's items, one per template of list ("id,id|name,name").</summary>
    Private Sub FillList(ByVal topMenu As CESEnum_TopMenu, ByVal action As String, ByVal list As String, ByVal logined As Boolean)
        Dim menu As Xml.XmlElement = CustomUIState.getDynamicMenuNode(topMenu)
        If menu Is Nothing Then Exit Sub
        menu.RemoveAll()
        menu.SetAttribute("id", "TopMenu_" & CInt(topMenu))
        If Not logined OrElse String.IsNullOrEmpty(list) Then Exit Sub
        Dim parts() As String = list.Split("|"c)
        Dim ids() As String = parts(0).Split(","c)
        Dim names() As String = If(parts.Length > 1, parts(1).Split(","c), ids)
        For i As Integer = 0 To ids.Length - 1
            If ids(i) = "" Then Continue For
            Dim b As Xml.XmlElement = menu.OwnerDocument.CreateElement("button")
            b.SetAttribute("id", "TopMenu_" & CInt(topMenu) & "_" & (i + 1))
            b.SetAttribute("rtId", ids(i))
            b.SetAttribute("Label", If(i < names.Length, names(i), ids(i)))
            b.SetAttribute("onAction", action)
            b.SetAttribute("Visible", "True")
            menu.AppendChild(b)
        Next
    End Sub

    ''' <summary>A command of the add-in's menus was pressed.</summary>
    Public Sub Click(ByVal id As String)
        RaiseEvent ButtonClick(id)
    End Sub

    Public Sub InvalidateAll()
        RibbonController.InvalidateControlById("")
    End Sub

    ''' <summary>A command's visibility in the ribbon's state, by its MenuPara.</summary>
    Public Sub CustomUIMenuState(ByVal id As CESEnum_MenuPara, ByVal visible As Boolean)
        For Each node As Xml.XmlElement In CustomUIState.getNode("Bar_0").OwnerDocument.SelectNodes("//*[@MenuPara='" & CInt(id) & "']")
            node.SetAttribute("Visible", CStr(visible))
            RibbonController.InvalidateElement(node)
        Next
    End Sub

    Public Sub FldMnuEnableSet(ByVal id As CESEnum_MenuPara, Optional ByVal enabled As Boolean = False)
        CustomUIMenuState(id, enabled)
    End Sub

    ''' <summary>A command shown or not; caption, when given, is its label (the case's save command).</summary>
    Public Sub SetMenu(ByVal id As CESEnum_MenuPara, ByVal enabled As Boolean, Optional ByVal caption As String = "")
        CustomUIMenuState(id, enabled)
        If caption = "" Then Exit Sub
        For Each node As Xml.XmlElement In CustomUIState.getNode("Bar_0").OwnerDocument.SelectNodes("//*[@MenuPara='" & CInt(id) & "']")
            node.SetAttribute("Label", caption)
        Next
    End Sub

    Public Sub DealMenu(ByVal id As CESEnum_MenuPara, ByVal enabled As Boolean)
        CustomUIMenuState(id, enabled)
    End Sub
#End Region

#Region "The session"
    ''' <summary>Ends the session: the menus go back to the login's, and ConnectBase hears afterLogout.</summary>
    Public Function logout() As Boolean
        initMenu()
        RaiseEvent afterLogout()
        Return True
    End Function

    ''' <summary>The desktop client left: the session ends.</summary>
    Public Function ClientUserLeave() As Boolean
        Return logout()
    End Function

    ''' <summary>The host's settings while signed in: Enter moves the selection, the status bar, the formula bar.</summary>
    Public Sub SetAppAttr(ByVal moveDirect As Boolean, ByVal statusBar As Boolean, ByVal showEditBox As Boolean)
        If Not m_bAttrSaved Then
            m_bOldFormulaBar = m_oXl.DisplayFormulaBar
            m_oOldStatusBar = m_oXl.StatusBar
            m_bAttrSaved = True
        End If
        m_oXl.DisplayFormulaBar = showEditBox
        If Not statusBar Then m_oXl.StatusBar = False
    End Sub

    Public Sub RestoreAppAttr()
        If Not m_bAttrSaved Then Exit Sub
        m_oXl.DisplayFormulaBar = m_bOldFormulaBar
        m_oXl.StatusBar = m_oOldStatusBar
        m_bAttrSaved = False
    End Sub

    ''' <summary>The add-in's function library (name.ext beside the add-in) opens with the session and closes after it.</summary>
    Public Sub AddInAdd(ByVal name As String, ByVal ext As String)
        Dim path As String = IO.Path.Combine(My.Application.Info.DirectoryPath, name & "." & ext)
        If m_oAddIns.ContainsKey(name) OrElse Not IO.File.Exists(path) Then Exit Sub
        m_oAddIns(name) = m_oXl.Workbooks.Open(path)
    End Sub

    Public Sub AddinRemove(ByVal name As String, ByVal ext As String)
        If Not m_oAddIns.ContainsKey(name) Then Exit Sub
        m_oAddIns(name).Close(False)
        m_oAddIns.Remove(name)
    End Sub
#End Region

#Region "The host"
    ''' <summary>A cell is being edited (the host's edit mode): the stand-in host has none while a command runs.</summary>
    Public Function InEditMode() As Boolean
        Return Not m_oXl.Interactive
    End Function

    ''' <summary>A cell is being edited (the facade then sends the host Esc).</summary>
    Public Function IsUserNormal() As Boolean
        Return InEditMode()
    End Function

    ''' <summary>Before a command: the host leaves its edit mode (invokeProc: the command then runs at once).</summary>
    Public Sub ProcInEditMode(ByVal invokeProc As Boolean)
        If invokeProc Then m_oXl.Interactive = True
    End Sub

    ''' <summary>The host's events are passed over while the add-in changes the books itself.</summary>
    Public ReadOnly Property IsPassEvent As Boolean
        Get
            Return Not m_oXl.EnableEvents
        End Get
    End Property

    ''' <summary>The host's version, its window and the window a book opened in (AppInstance reads them).</summary>
    Public Function OATOGetVersion() As Integer
        Return CInt(Val(m_oXl.Version))
    End Function

    Public Function OATOGetHwnd() As Integer
        Return m_oXl.Hwnd
    End Function

    Public Function OATOGetHwndAtOpening() As Integer
        Return m_oXl.Hwnd
    End Function

    Public Function MyHwnd() As Integer
        Return m_oXl.Hwnd
    End Function

    Public ReadOnly Property ActiveWorkbookName As String
        Get
            Return If(m_oXl.ActiveWorkbook Is Nothing, "", m_oXl.ActiveWorkbook.Name)
        End Get
    End Property

    ''' <summary>The selection's address ("$1:$1048576" for whole columns' rows).</summary>
    Public ReadOnly Property selection As String
        Get
            Dim r As Range = TryCast(m_oXl.Selection, Range)
            Return If(r Is Nothing, "", r.Address)
        End Get
    End Property

    ''' <summary>The selection's sheet, rows and columns.</summary>
    Public Sub activeSelection(ByRef sheetId As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)
        Dim r As Range = TryCast(m_oXl.Selection, Range)
        If r Is Nothing Then Exit Sub
        sheetId = CType(m_oXl.ActiveSheet, Worksheet).Index
        r1 = r.Row : c1 = r.Column
        r2 = r1 + r.Rows.Count - 1 : c2 = c1 + r.Columns.Count - 1
    End Sub

    Public Function GetScreenUpdating(ByVal value As Boolean) As Boolean
        GetScreenUpdating = m_oXl.ScreenUpdating
        m_oXl.ScreenUpdating = value
    End Function

    ''' <summary>Screen updating back to value: the counterpart of GetScreenUpdating, as the facade pairs them.</summary>
    Public Sub SetSheetsNoGridLines(ByVal value As Boolean)
        m_oXl.ScreenUpdating = value
    End Sub

    Public Function GetDisplayAlert(ByVal value As Boolean) As Boolean
        GetDisplayAlert = m_oXl.DisplayAlerts
        m_oXl.DisplayAlerts = value
    End Function

    Public Sub DispAlert(ByVal value As Boolean)
        m_oXl.DisplayAlerts = value
    End Sub

    ''' <summary>Automatic calculation (True) or manual; GetPerfZero returns whether it was automatic.</summary>
    Public Function GetPerfZero(ByVal automatic As Boolean) As Boolean
        GetPerfZero = (m_oXl.Calculation = XlCalculationAutomatic)
        PerfZero(automatic)
    End Function

    Public Sub PerfZero(ByVal automatic As Boolean)
        m_oXl.Calculation = If(automatic, XlCalculationAutomatic, XlCalculationManual)
    End Sub

    Private Const XlCalculationAutomatic As Integer = -4105
    Private Const XlCalculationManual As Integer = -4135

    ''' <summary>The active book is shown for viewing only (the user may not change it); GetWbViewOnly returns the old
    ''' state and sets the new.</summary>
    Public Function GetWbViewOnly(ByVal value As Boolean) As Boolean
        GetWbViewOnly = m_oViewOnly.Contains(ActiveWorkbookName)
        SetWbViewOnly(value)
    End Function

    Public Sub SetWbViewOnly(ByVal value As Boolean)
        If value Then m_oViewOnly.Add(ActiveWorkbookName) Else m_oViewOnly.Remove(ActiveWorkbookName)
    End Sub

    Private ReadOnly m_oViewOnly As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Function EnableEvent(ByVal enabled As Boolean) As Boolean
        EnableEvent = m_oXl.EnableEvents
        m_oXl.EnableEvents = enabled
    End Function

    Public Function DisplayAlerts(ByVal enabled As Boolean) As Boolean
        DisplayAlerts = m_oXl.DisplayAlerts
        m_oXl.DisplayAlerts = enabled
    End Function

    ''' <summary>The host takes input again (enable) or not; the old state is returned.</summary>
    Public Function EnableExcel(ByVal enable As Boolean) As Boolean
        EnableExcel = m_oXl.Interactive
        m_oXl.Interactive = enable
    End Function

    ''' <summary>A book is open for selection (it is not saved then); GBSelect(False) ends that and returns whether the
    ''' host's input is to be given back. Nothing opens a book for selection, so none is.</summary>
    Public Function GBSelect(Optional ByVal selecting As Boolean = False) As Boolean
        Return False
    End Function

    ''' <summary>The host's caption (the open case's file name).</summary>
    Public Function GetXlCmdText() As String
        Return CStr(m_oXl.Caption)
    End Function

    Public Sub SetXlCmdText(ByVal text As String)
        m_oXl.Caption = text
    End Sub

    ''' <summary>A rich-text box of WPS has the focus: the host here is Excel, which has none.</summary>
    Public Function IsWPSRichtextFocus() As Boolean
        Return False
    End Function

    ''' <summary>The stand-in host's printer takes every paper size.</summary>
    Public Function IsSupportPaperSize(ByVal paperNo As Integer) As Boolean
        Return paperNo > 0
    End Function

    ''' <summary>The active sheet's page setup from the print dialog's choices.</summary>
    Public Sub refreshExcelPageSetup(ByVal orientation As String, ByVal margin As String, ByVal blackAndWhite As String, ByVal paperSize As String)
        Dim sh As Worksheet = TryCast(m_oXl.ActiveSheet, Worksheet)
        If sh Is Nothing Then Exit Sub
        With sh.PageSetup
            If IsNumeric(orientation) Then .Orientation = CInt(orientation)
            If blackAndWhite <> "" Then .BlackAndWhite = CBool(blackAndWhite)
            If IsNumeric(paperSize) Then .PaperSize = CInt(paperSize)
        End With
    End Sub

    ''' <summary>Opens a document in the program the system gives it.</summary>
    Public Sub shellDoc(ByVal path As String)
        Process.Start(path)
    End Sub

    ''' <summary>Prints the book fileName (opened for it when not open).</summary>
    Public Sub PrintBook2(ByVal fileName As String)
        Dim wb As Workbook = m_oXl.Workbooks.Open(fileName)
        wb.PrintOut()
    End Sub

    ''' <summary>Closes the active book (fileName: that book), saved unless noSave.</summary>
    Public Sub CloseBook(Optional ByVal noSave As Boolean = True, Optional ByRef closed As Boolean = False, Optional ByVal fileName As String = "")
        Dim wb As Workbook = If(fileName = "", m_oXl.ActiveWorkbook, FindBook(fileName))
        If wb Is Nothing Then Exit Sub
        g_bPassClose = True
        Try
            wb.Close(Not noSave)
            closed = True
        Finally
            g_bPassClose = False
        End Try
    End Sub

    Private Function FindBook(ByVal fileName As String) As Workbook
        For Each wb As Workbook In m_oXl.Workbooks
            If String.Equals(wb.FullName, fileName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(wb.Name, fileName, StringComparison.OrdinalIgnoreCase) Then Return wb
        Next
        Return Nothing
    End Function

    Public Function IsOpend(ByVal fileName As String) As Boolean
        Return FindBook(fileName) IsNot Nothing
    End Function

    ''' <summary>The add-in's paste: values only when the active book asks it (bookProp), else the host's own.</summary>
    Public Sub onClickPaste(ByVal control As Object, ByRef cancelDefault As Boolean)
        If m_bPasteVOnly Then
            cancelDefault = True
            RaiseEvent OnPasteVOnly()
        End If
    End Sub

    ''' <summary>The active book's kind and its paste rules.</summary>
    Public Sub bookProp(ByVal bk As CESEnum_BookType, ByVal paste As Boolean, ByVal pasteVOnly As Boolean, ByVal tmpPropLockFormula As Boolean, ByVal pasteKeepFormula As Boolean)
        CustomUIState.BookType = bk
        CustomUIState.NotCaseBook = (bk <> CESEnum_BookType.BkCase)
        m_bPasteVOnly = pasteVOnly
    End Sub
#End Region

#Region "Cells"
    Private Function Sheet(ByVal sheetId As Integer) As Worksheet
        Return CType(m_oXl.ActiveWorkbook.Worksheets(sheetId), Worksheet)
    End Function

    Private Function Cell(ByVal sheetId As Integer, ByVal r As Integer, ByVal c As Integer) As Range
        Return CType(Sheet(sheetId).Cells(r, c), Range)
    End Function

    Private Function Rng(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As Range
        Return Sheet(sheetId).Range(Cell(sheetId, r1, c1), Cell(sheetId, r2, c2))
    End Function

    Public Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Object
        Return Cell(sheetId, r1, c1).Value2
    End Function

    Public Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As Object
        Return Rng(sheetId, r1, c1, r2, c2).Value2
    End Function

    Public Sub setValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal value As Object)
        Cell(sheetId, r1, c1).Value2 = value
    End Sub

    ''' <summary>A value into a cell: as a formula when setFormula, then locked (doLock, or nullLock and empty) or unlocked.</summary>
    Public Sub setRngVal_1(ByVal va As Object, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal bt As Integer,
                           Optional ByVal CacheVOnFormuCell As Boolean = False, Optional ByVal setFormula As Boolean = False,
                           Optional ByVal doLock As Boolean = False, Optional ByVal nullLock As Boolean = False, Optional ByVal unLock As Boolean = False)
        Dim c As Range = Cell(sheetId, r1, c1)
        If setFormula Then c.Formula = va Else c.Value2 = va
        If doLock OrElse (nullLock AndAlso (va Is Nothing OrElse CStr(va) = "")) Then
            c.Locked = True
        ElseIf unLock Then
            c.Locked = False
        End If
    End Sub

    ''' <summary>Empties the cells (valChanged: some held a value), unlocking them when unlockRng.</summary>
    Public Sub ClearRngVal(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer,
                           Optional ByVal unlockRng As Boolean = False, Optional ByVal isSingleCell As Boolean = False, Optional ByVal clearPic As Boolean = False,
                           Optional ByRef picNames As String = "", Optional ByVal withLink As Boolean = False,
                           Optional ByRef valChanged As Boolean = False, Optional ByVal clearVal As Boolean = False)
        For r As Integer = r1 To r2
            For c As Integer = c1 To c2
                If Not String.IsNullOrEmpty(CStr(Cell(sheetId, r, c).Value2)) Then valChanged = True
            Next
        Next
        Dim x As Range = Rng(sheetId, r1, c1, r2, c2)
        x.ClearContents()
        If unlockRng Then x.Locked = False
    End Sub

    Public Sub SetRngLocked(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer,
                            ByVal locked As Boolean, ByVal isSingleCell As Boolean, Optional ByVal setPromptStyleType As Integer = 0)
        Rng(sheetId, r1, c1, r2, c2).Locked = locked
    End Sub

    Public Function GetCellLock(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Boolean
        Return CBool(Cell(sheetId, r1, c1).Locked)
    End Function

    ''' <summary>A cell's value, and its shown text in txt.</summary>
    Public Function GetCellVal(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, Optional ByRef txt As String = "") As Object
        Dim c As Range = Cell(sheetId, r1, c1)
        txt = CStr(c.Text)
        Return c.Value2
    End Function

    Public Function CellHasFormula(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Boolean
        Return CBool(Cell(sheetId, r1, c1).HasFormula)
    End Function

    ''' <summary>The rows and columns of an address of the active sheet ("B2:D5").</summary>
    Public Sub rngBound(ByVal address As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)
        Dim x As Range = CType(m_oXl.ActiveSheet, Worksheet).Range(address)
        r1 = x.Row : c1 = x.Column
        r2 = r1 + x.Rows.Count - 1 : c2 = c1 + x.Columns.Count - 1
    End Sub

    ''' <summary>Names the cells in the active book.</summary>
    Public Sub setRngName(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer,
                          ByVal name As String, Optional ByVal chgUsedRange As Boolean = False)
        m_oXl.ActiveWorkbook.Names.Add(name, Rng(sheetId, r1, c1, r2, c2))
    End Sub

    Public ReadOnly Property activeSheetId As Integer
        Get
            Return CType(m_oXl.ActiveSheet, Worksheet).Index
        End Get
    End Property

    Public ReadOnly Property activeRow As Integer
        Get
            Return m_oXl.ActiveCell.Row
        End Get
    End Property

    Public ReadOnly Property activeColumn As Integer
        Get
            Return m_oXl.ActiveCell.Column
        End Get
    End Property

    ''' <summary>The active cell's value.</summary>
    Public Property value2 As Object
        Get
            Return m_oXl.ActiveCell.Value2
        End Get
        Set(value As Object)
            m_oXl.ActiveCell.Value2 = value
        End Set
    End Property

    Public ReadOnly Property sheetCount As Integer
        Get
            Return m_oXl.ActiveWorkbook.Worksheets.Count
        End Get
    End Property

    ''' <summary>The number of the active book's sheet sheetName (0 when it has none).</summary>
    Public Function GetSheetId(ByVal sheetName As String) As Integer
        For Each sh As Worksheet In m_oXl.ActiveWorkbook.Worksheets
            If String.Equals(sh.Name, sheetName, StringComparison.OrdinalIgnoreCase) Then Return sh.Index
        Next
        Return 0
    End Function

    ''' <summary>The active book was changed since it was saved.</summary>
    Public Property changed As Boolean
        Get
            Return m_oXl.ActiveWorkbook IsNot Nothing AndAlso Not m_oXl.ActiveWorkbook.Saved
        End Get
        Set(value As Boolean)
            m_oXl.ActiveWorkbook.Saved = Not value
        End Set
    End Property
#End Region

#Region "Books"
    ''' <summary>Opens workDir's book fileName (fileName gets the book's name).</summary>
    Public Function openBook(ByVal workDir As String, ByRef fileName As String, ByVal bkType As CESEnum_BookType) As Boolean
        Dim wb As Workbook = m_oXl.Workbooks.Open(IO.Path.Combine(workDir, fileName))
        fileName = wb.Name
        Return True
    End Function

    ''' <summary>Saves the active book into workDir as fileName (its full name in fullName; the name it had in oldFileName).</summary>
    Public Function saveBook(ByVal workDir As String, ByRef fullName As String, ByRef fileName As String, Optional ByRef oldFileName As String = "",
                             Optional ByVal noBeforeSaveEvent As Boolean = False, Optional ByVal compatibleDownward As Integer = 0) As Boolean
        Dim wb As Workbook = m_oXl.ActiveWorkbook
        oldFileName = wb.Name
        If fileName = "" Then fileName = wb.Name
        fullName = IO.Path.Combine(workDir, fileName)
        Dim events As Boolean = EnableEvent(Not noBeforeSaveEvent)
        Try
            wb.SaveAs(fullName)
        Finally
            m_oXl.EnableEvents = events
        End Try
        Return True
    End Function

    Public Function setActivateWorkBook(ByVal fileName As String) As Boolean
        Dim wb As Workbook = FindBook(fileName)
        If wb Is Nothing Then Return False
        wb.Activate()
        Return True
    End Function

    ''' <summary>Asks the user for a value (the facade's count of rows to insert …).</summary>
    Public Function InputBoxEx(ByVal prompt As String, ByVal title As String, ByVal defaultValue As Object) As String
        Return Interaction.InputBox(prompt, title, CStr(defaultValue))
    End Function

    Public ReadOnly Property IsEqualOrGreaterExcel2013 As Boolean
        Get
            Return OATOGetVersion() >= 15
        End Get
    End Property
#End Region
#Region "Opening a template (the facade's TmpOpen_, RegNewBook, ActiveActBook; the template book XlTmpBook)"
    ''' <summary>The user's recent designed templates ("ids|names" as the core lists them) fill the open-template menu.</summary>
    Public Sub SaveOperator(ByVal recentDgnTmps As String)
        FillList(CESEnum_TopMenu.Design, "openTmp_Click", recentDgnTmps, m_bLogined)
        RibbonMenuRefresher.RefreshTopMenu()
    End Sub

    ''' <summary>The active case's rules that the user may apply ("ids#names#types", each "|"-separated; none: ""): the
    ''' apply-rules command shows when there are any.</summary>
    Public Sub SetRules(ByVal rules As String)
        CustomUIMenuState(CESEnum_MenuPara.ApplyRule, rules <> "")
    End Sub

    ''' <summary>Screen updating set to value; the old state is returned.</summary>
    Public Function ScreenUpdating(ByVal value As Boolean) As Boolean
        Return GetScreenUpdating(value)
    End Function

    Public Sub ScreenUpdate(ByVal value As Boolean)
        m_oXl.ScreenUpdating = value
    End Sub

    ''' <summary>The host's events on (True) or off; ChgSheetEvents returns the old state.</summary>
    Public Function ChgSheetEvents(ByVal enabled As Boolean) As Boolean
        Return EnableEvent(enabled)
    End Function

    Public Sub HandleSheetEvent(ByVal enabled As Boolean)
        m_oXl.EnableEvents = enabled
    End Sub

    ''' <summary>Automatic calculation on (True) or off; AutoCalc returns whether it was on, Calculate turns it back (the
    ''' host recalculates then).</summary>
    Public Function AutoCalc(ByVal automatic As Boolean) As Boolean
        Return GetPerfZero(automatic)
    End Function

    Public Sub Calculate(ByVal automatic As Boolean)
        PerfZero(automatic)
    End Sub

    ''' <summary>Opens the book checked out into workDir (fileName: its name there) in the host.</summary>
    Public Function PreOpenFile(ByVal workDir As String, ByVal fileName As String, ByVal bkType As CESEnum_BookType) As Boolean
        Return openBook(workDir, fileName, bkType)
    End Function

    ''' <summary>The paste rights of the book type (the case's template properties).</summary>
    Public Sub SetBookProp(ByVal bkType As CESEnum_BookType, ByVal canPaste As Boolean, ByVal pasteVOnly As Boolean, ByVal lockFormula As Boolean)
        bookProp(bkType, canPaste, pasteVOnly, lockFormula, False)
    End Sub

    ''' <summary>The host's caption: set to caption when one is given; the caption is returned.</summary>
    Public Function AppCaption(Optional ByVal caption As String = Nothing) As String
        If caption IsNot Nothing Then m_oXl.Caption = caption
        Return CStr(m_oXl.Caption)
    End Function

    ''' <summary>The count of the host's books (none: 0) and the active one.</summary>
    Public ReadOnly Property AddinTag As Integer
        Get
            Return m_oXl.Workbooks.Count
        End Get
    End Property

    Public ReadOnly Property ActWorkbook As Workbook
        Get
            Return m_oXl.ActiveWorkbook
        End Get
    End Property

    ''' <summary>Excel before 2013 shows its books in one window.</summary>
    Public Function MDIMode() As Boolean
        Return Not IsEqualOrGreaterExcel2013
    End Function

    ''' <summary>Only WPS unfreezes its window by itself after a book opens.</summary>
    Public ReadOnly Property AutoUnFreeze As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>The active sheet's protection (wasProtected); SheetIsProtected(False) only asks.</summary>
    Public Function SheetIsProtected(ByVal unprotect As Boolean) As Boolean
        Dim sh As Worksheet = CType(m_oXl.ActiveSheet, Worksheet)
        SheetIsProtected = sh.ProtectContents
        If unprotect Then sh.Unprotect()
    End Function

    Public Sub UnProtectSheet()
        CType(m_oXl.ActiveSheet, Worksheet).Unprotect()
    End Sub

    Public Sub ProtectSheet(ByVal contents As Boolean)
        CType(m_oXl.ActiveSheet, Worksheet).Protect(Contents:=contents)
    End Sub

    ''' <summary>Names a table's or a field's cells in the active book (TIBR…, FLD…).</summary>
    Public Sub SetRangeName(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer,
                            ByVal name As String, Optional ByVal chgUsedRange As Boolean = False)
        setRngName(sheetId, r1, c1, r2, c2, name, chgUsedRange)
    End Sub

    ''' <summary>Another book (a template, a case or a plain book) is active: the ribbon asks its commands' state again.</summary>
    Public Sub DealMsoItem(ByVal bkType As CESEnum_BookType)
        RibbonController.InvalidateControlById("")
    End Sub

    ''' <summary>The home's settings on the active book's window: headings, gridlines and the formula bar hidden or not.</summary>
    Public Sub HideExcelUI(ByVal hideHead As Boolean, ByVal hideGridline As Boolean, ByVal hideEditBox As Boolean)
        If m_oXl.ActiveWindow IsNot Nothing Then
            m_oXl.ActiveWindow.DisplayHeadings = Not hideHead
            m_oXl.ActiveWindow.DisplayGridlines = Not hideGridline
        End If
        m_oXl.DisplayFormulaBar = Not hideEditBox
    End Sub
#End Region
#Region "Data books"
    ''' <summary>Writes records into a new book saved as fileName, a sheet each of shNames: data holds, in that order, each
    ''' sheet's values (a 1-based [rows, columns] array, the field names in row 1) and its columns' BLOB flags.</summary>
    Public Sub PopExportExl(ByVal fileName As String, ByVal shNames As List(Of String), ByVal data As ArrayList)
        Dim wb As Workbook = m_oXl.Workbooks.Add()
        For i As Integer = 0 To shNames.Count - 1
            WriteSheet(wb, i + 1, shNames(i), CType(data(2 * i), Array), 1)
        Next
        wb.SaveAs(fileName)
        wb.Close(False)
    End Sub

    ''' <summary>Writes one sheet's records (data: its values, then its BLOB flags) into sheet iSheet of the book fileName,
    ''' named shName, from row iStartRowIndex on; the book is made when it is not there.</summary>
    Public Sub PopExportExl(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As ArrayList, ByVal iStartRowIndex As Integer)
        Dim wb As Workbook = If(IO.File.Exists(fileName), m_oXl.Workbooks.Open(fileName), m_oXl.Workbooks.Add())
        WriteSheet(wb, iSheet, shName, CType(data(0), Array), iStartRowIndex)
        wb.SaveAs(fileName)
        wb.Close(False)
    End Sub

    Private Sub WriteSheet(ByVal wb As Workbook, ByVal iSheet As Integer, ByVal shName As String, ByVal values As Array, ByVal r1 As Integer)
        While wb.Worksheets.Count < iSheet
            wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count))
        End While
        Dim sh As Worksheet = CType(wb.Worksheets(iSheet), Worksheet)
        sh.Name = shName
        sh.Range(sh.Cells(r1, 1), sh.Cells(r1 + values.GetLength(0) - 1, values.GetLength(1))).Value2 = values
    End Sub

    ''' <summary>Reads the book fileName as the core imports it: shNames gets its sheets' names, data each sheet's values (a
    ''' 1-based [rows, columns] array, the field names in row 1) and, last, a sheet of the distinct keys of their records.
    ''' rcIds names the key field and then the keys already in the database (empty: the case id, no keys); the records
    ''' of those keys are left out.</summary>
    Public Sub PopImportData(ByVal fileName As String, ByVal rcIds As String, ByRef shNames As List(Of String), ByRef data As Array)
        Dim oldKeys As String() = rcIds.Split(","c)
        Dim keyName As String = If(rcIds = "", DBPub.GetSysFldName(CESEnum_SysFld.SysRcId), oldKeys(0))
        Dim keys As New List(Of String)
        Dim sheets As New List(Of Object)
        shNames = New List(Of String)
        Dim wb As Workbook = m_oXl.Workbooks.Open(fileName, ReadOnly:=True)
        Try
            For Each sh As Worksheet In wb.Worksheets
                Dim values As Array = CType(sh.UsedRange.Value2, Array)
                Dim cols As Integer = values.GetLength(1)
                Dim kc As Integer = Enumerable.Range(1, cols).FirstOrDefault(Function(c) String.Equals(CStr(values(1, c)), keyName, StringComparison.OrdinalIgnoreCase))
                Dim rows As New List(Of Integer) From {1}
                For r As Integer = 2 To values.GetLength(0)
                    Dim key As String = If(kc = 0, Nothing, CStr(values(r, kc)))
                    If key IsNot Nothing AndAlso Array.IndexOf(oldKeys, key, 1) > 0 Then Continue For
                    rows.Add(r)
                    If key IsNot Nothing AndAlso Not keys.Contains(key) Then keys.Add(key)
                Next
                Dim kept As Array = Array.CreateInstance(GetType(Object), {rows.Count, cols}, {1, 1})
                For r As Integer = 1 To rows.Count
                    For c As Integer = 1 To cols
                        kept(r, c) = values(rows(r - 1), c)
                    Next
                Next
                shNames.Add(sh.Name)
                sheets.Add(kept)
            Next
        Finally
            wb.Close(False)
        End Try
        Dim ids As Array = Array.CreateInstance(GetType(Object), {keys.Count + 1, 1}, {1, 1})
        ids(1, 1) = keyName
        For i As Integer = 0 To keys.Count - 1
            ids(i + 2, 1) = keys(i)
        Next
        shNames.Add(keyName)
        sheets.Add(ids)
        data = sheets.ToArray()
    End Sub
#End Region
End Class
