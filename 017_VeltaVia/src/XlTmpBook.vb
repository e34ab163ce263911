' Manages a template workbook. It loads the table and field definitions for m_sRtId from the local
' database into m_oTabs, maps the Excel selection onto those fields, and names the table and field
' ranges in the sheet. It also checks whether the sheet layout still matches the stored
' definitions and merges page setup read from Excel into the stored print properties. Init must
' run first, because the other methods read m_oTabs or the operator. The print methods share
' m_oXml and the cached m_oPrtPropRoot, which SavePrintProp writes back. Option Compare Text makes
' string comparisons here case-insensitive, including the paper-name check.
Option Compare Text

Imports CLDBCommon
Imports System.Xml
Imports System.Windows.Forms
Friend Class XlTmpBook
    Inherits XlBook
    Private m_bNeedSave As Boolean

    Public Sub New()
        MyBase.New(CESEnum_BookType.BkTmp)
    End Sub

    Public Property NeedSave() As Boolean
        Get
            NeedSave = m_bNeedSave
        End Get
        Set(ByVal vNewValue As Boolean)
            m_bNeedSave = vNewValue
        End Set
    End Property

    Public Overloads Overrides Sub Init(conn As String, xlOperator As Object)
        MyBase.Init(conn, xlOperator)
        ' InitTables_ reads m_sRtId, so it runs after the base initialisation rather than before
        ' it.
        InitTables_()
    End Sub

    Private Sub InitTables_()
        ' Replaces the whole table list; AfterDefFlds clears it and calls this again to pick up
        ' definitions changed since Init.
        m_oTabs = SimpleQry.GetRttsFromLocalDB(m_sRtId)
    End Sub
    '
    Friend Function SelectionHasFlds(ByRef flds As String) As Boolean
        Dim sFlds() As String
        Dim i As Integer, r1 As Integer, c1 As Integer, _
            r2 As Integer, c2 As Integer, iSht As Integer, _
            fldId As Integer, u As Integer, _
            fldName As String, fldName1 As String, fldSel As String
        Dim bfound As Boolean
        bfound = False

        iSht = m_oOperator.GetSheetNumber()

        fldSel = m_oOperator.GetCurrentSelectedRange()
        '
        If fldSel = "" Then
        Else
            ' The selection string holds one address per area, separated by "@", so a multi-area
            ' selection is checked area by area.
            sFlds = Split(fldSel, "@")

            u = UBound(sFlds)
            fldName1 = ""
            For i = 0 To u
                fldName = sFlds(i)
                ' Fills r1, c1, r2 and c2 with the corners of this area.
                m_oOperator.GetSelectionAddress(fldName, r1, c1, r2, c2)

                If CheckCellInFld(iSht, r1, c1, r2, c2, fldId, fldName1) Then
                    ' Names are joined with "@"; flds is not cleared on entry, so text the caller
                    ' passed in is kept and also makes the result True.
                    flds = flds & IIf(flds = "", "", "@") & fldName1
                End If
            Next i

            bfound = (flds <> "")
        End If
        SelectionHasFlds = bfound
    End Function

    ''' <summary>
    ''' Treats the area and each field as rectangles and reports overlap, not only containment. For
    ''' an area of rows 3-5 in column 2 and a field with Rf 5, Rt 6, Cf 1, Ct 4, all four tests hold
    ''' (3&lt;=6, 2&lt;=4, 5&gt;=5, 2&gt;=1), so the field matches. Only tables on sheetId are
    ''' searched.
    ''' </summary>
    Public Function CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByRef fldId As Integer, ByRef fldName As String) As Boolean
        'Returns the first field the cell is in
        Dim bFound As Boolean
        Dim iTabCount As Integer, iTab As Integer, nFlds As Integer, nFld As Integer

        iTabCount = m_oTabs.Count
        bFound = False
        Dim t As ESRtTable
        For iTab = 0 To iTabCount - 1
            t = m_oTabs.Item(iTab)
            If t.SheetId = sheetId Then
                nFlds = t.Fields.Count
                For nFld = 0 To nFlds - 1
                    Dim f1 As ESRtField = t.Fields.Item(nFld)
                    If r1 <= f1.Rt And c1 <= f1.Ct And r2 >= f1.Rf And c2 >= f1.Cf Then
                        bFound = True
                        fldId = f1.Id
                        fldName = f1.Name
                        ' Exit For leaves only the field loop, so a match in a later table on the
                        ' same sheet replaces fldId and fldName; when nothing matches, both keep
                        ' the caller's values.
                        Exit For
                    End If
                    f1 = Nothing
                Next
            End If
        Next
        CheckCellInFld = bFound
    End Function

    '
    Friend Function AfterDefFlds(Optional ByVal rttId As Integer = 0) As Boolean
        Dim i As Integer, count As Integer, wasProtected As Boolean
        Dim t As ESRtTable
        Try
            ' Definitions are reloaded so the names set below follow the latest definition step.
            m_oTabs.Clear()
            InitTables_()
            ' With a table id, only that table is named, with no unprotect or validation;
            ' wasProtected stays False, so Finally leaves protection alone. An unknown id still
            ' returns True.
            If rttId > 0 Then
                t = m_oTabs.ItemById(rttId)
                If Not t Is Nothing Then
                    Call SetTableRngName_(t)
                End If
                AfterDefFlds = True
                Exit Function
            End If
            wasProtected = m_oOperator.SheetIsProtected(False)
            ' Names are set on an unprotected sheet; the earlier protection state is restored in
            ' Finally, also after an early return or an error.
            Call m_oOperator.UnProtectSheet()

            count = m_oTabs.Count
            For i = 0 To count - 1
                t = m_oTabs.Item(i)
                Call SetTableRngName_(t)
                ' Stops at the first table whose field ranges fail validation, leaving the tables
                ' after it unnamed.
                If Not ModMain_CBase.ValidFldsRng(t) Then
                    AfterDefFlds = False
                    Exit Function
                End If
            Next
            '
            AfterDefFlds = True
            Exit Function
        Catch ex As Exception
            ' On an exception the error is recorded and the function returns its default False.
            m_err.SetError(ex, -1)
        Finally
            If wasProtected Then Call m_oOperator.ProtectSheet(True)
        End Try

    End Function
    '
    Private Sub SetTableRngName_(ByRef t As ESRtTable)
        Dim iSheet As Integer
        ' A table without fields gets no names at all, not even the table-area name.
        If t.Fields.Count = 0 Then Exit Sub

        iSheet = t.SheetId
        ' The table area is named "TIBR" plus the table id, e.g. "TIBR12" for id 12; each field
        ' gets "FLD" plus its id in SetFldRngName_, which passes no final flag.
        m_oOperator.SetRangeName(iSheet, t.Rf, t.Cf, t.Rt, t.Ct, "TIBR" & t.Id, True)
        '
        Dim i As Integer, count As Integer
        Dim f As ESRtField
        'set the data rng
        count = t.Fields.Count
        For i = 0 To count - 1
            f = t.Fields.Item(i)
            Call SetFldRngName_(iSheet, f)
        Next
        '
    End Sub
    Private Sub SetFldRngName_(ByVal iSheet As Integer, ByRef f As ESRtField)
        m_oOperator.SetRangeName(iSheet, f.Rf, f.Cf, f.Rt, f.Ct, "FLD" & f.Id)
    End Sub
    '
    Friend Function BeforeDefFlds(ByRef clickedSaveTmp As Boolean,
            ByRef dtSheet As String, ByRef fldRng As String) As Boolean
        Dim bMustSave As Boolean
        BeforeDefFlds = False
        clickedSaveTmp = False

        ' dtSheet and fldRng are filled through DtFldRngChanged and handed back to the caller.
        bMustSave = DtFldRngChanged(dtSheet, fldRng)
        If bMustSave Then
            ' Only a changed layout needs confirmation: OK returns True with clickedSaveTmp set,
            ' Cancel returns False, and an unchanged layout returns True without asking.
            If EchoQuestionInExcel(ResourceControl.LoadResString("3068"), MessageBoxButtons.OKCancel,
                                    MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                clickedSaveTmp = True
                BeforeDefFlds = True
            End If
        Else
            BeforeDefFlds = True
        End If
    End Function

    Friend Function DtFldRngChanged(ByRef dtSheet As String, ByRef fldRng As String) As Boolean
        'Determines whether the params(dtSheet,flds) are consistent with server
        'whether the Sheet number is the same with server
        Dim i As Integer, j As Integer, count As Integer
        Dim t As ESRtTable
        ' A differing sheet count counts as a change by itself; the addresses are still written
        ' into dtSheet and fldRng when tables exist.
        If Me.SheetNumChanged Then
            If m_oTabs.Count > 0 Then
                'This case:one excel has more than one sheet,one of them has Tmp_book,
                'but another sheet which hasn't tmp_book is deleted by user.Currently 
                'this doesn't affect other's record...will confuse user...
                m_oOperator.UpdRttExcelAddr(dtSheet, fldRng)
            End If
            DtFldRngChanged = True
        ElseIf m_oTabs.Count = 0 Then 'This case:user selects other sheet and define new data table.
            DtFldRngChanged = False
        ElseIf Not m_oOperator.UpdRttExcelAddr(dtSheet, fldRng) Then
            DtFldRngChanged = True
        Else
            count = m_oTabs.Count
            For i = 0 To count - 1
                t = m_oTabs.Item(i)
                ' Each stored table must appear in dtSheet as id#sheet under the TIBR prefix, e.g.
                ' "7#2" for table 7 on sheet 2. Each field must appear in fldRng as id#data range
                ' in upper case under FLD. The first missing entry returns True; if all are found,
                ' the function returns its default False.
                If Not PubFunc.ItemExists(CStr(t.Id) & "#" & t.SheetId, dtSheet, "TIBR") Then
                    DtFldRngChanged = True
                    Exit Function
                End If
                For j = 0 To t.Fields.Count - 1
                    Dim f1 As ESRtField = t.Fields.Item(j)
                    If Not PubFunc.ItemExists(UCase(f1.Id & "#" & f1.DataRng), fldRng, "FLD") Then
                        DtFldRngChanged = True
                        Exit Function
                    End If
                    f1 = Nothing
                Next
            Next
            '
        End If
    End Function
    '
    Private Function SheetNumChanged() As Boolean
        Dim sSql As String, oRs As IESRecordset, curSheets As Integer, storedSheets As Integer
        sSql = "select wtoo_sheet from rt_table where rt_id=?"
        Dim params As New cESParams()
        params.SetText(0, "rt_id", m_sRtId, False, False, Nothing)
        oRs = m_oDbaLocal.ExecQuery(sSql, params, Nothing)
        Using oRs
            ' A missing rt_table row raises an error instead of giving a result, so it reaches
            ' callers of DtFldRngChanged.
            If oRs.eof Then Err.Raise(-1, , ResourceControl.LoadResString("3070"))
            storedSheets = oRs.fields(0)
        End Using
        curSheets = m_oOperator.GetCountOfSheets()
        SheetNumChanged = (storedSheets <> curSheets)
    End Function
    '
    Friend Function Tmp_refreshPrintProp() As Xml.XmlElement
        Dim shownDlg As Boolean, needPutDefaultPaper As Boolean
        Dim oProp As ESSheetProp = New ESSheetProp
        Dim xlProp As Xml.XmlElement
        Dim tmpPagesProp As Xml.XmlElement
        Dim oTmpSheetProp As Xml.XmlElement
        Dim oTmpPagePropProp As Xml.XmlElement
        Dim tmpXmlStr As String
        Dim defPaperName As String
        On Error GoTo ErrLbl

        ' Gets the cached print-property root first; the page setup from Excel is merged into it.
        xlProp = GetPrtPropRoot_()
        tmpXmlStr = m_oOperator.xmlSheetPropDoc()
        '
        If Len(tmpXmlStr) = 0 Then
            ' With no page setup from Excel, the stored root is returned unchanged.
            GoTo lb1
        End If
        '
        m_oXml.LoadXml(tmpXmlStr)
        ' m_oXml is reused for this document; xlProp still refers to the element obtained earlier,
        ' and that element is the one edited.
        m_oSheetsPageSetup = m_oXml.DocumentElement
        tmpPagesProp = m_oSheetsPageSetup
        For Each oTmpSheetProp In tmpPagesProp.ChildNodes
            shownDlg = False
            oProp.PropType = CESEnum_PropType.PrtSheet
            oProp.RtId = m_sRtId

            ' Every property written below for this sheet carries this node's SheetIndex.
            oProp.Sh = CInt(oTmpSheetProp.GetAttribute("SheetIndex"))
            For Each oTmpPagePropProp In oTmpSheetProp.ChildNodes()
                ' Each child element becomes one property named after the element, with its
                ' propValue attribute as the value.
                oProp.Reset()
                oProp.PropName = oTmpPagePropProp.Name
                oProp.PropValue1 = oTmpPagePropProp.GetAttribute("propValue")
                PopulateRTPrintProp(xlProp, oProp)
            Next
            needPutDefaultPaper = False
            'check if the def paper is newly added to client's prt driver
            defPaperName = oTmpSheetProp.SelectSingleNode("PageProp").Attributes.GetNamedItem("Name").Value
            ' A default paper is forced when property 14 is missing, or property 23 is missing as
            ' a pageProp. It is also forced when the last copied value exceeds 41 and the stored
            ' paper name differs from the entry at the default position.
            If Not PrintPropExists(xlProp, oProp.Sh, gaPrintPropName(14)) Then
                needPutDefaultPaper = True
            ElseIf Not PrintPropExistsByName(xlProp, oProp.Sh, gaPrintPropName(23)) Then
                needPutDefaultPaper = True
            ElseIf CInt(oProp.PropValue1) > 41 Then
                ' A default position beyond the paper list never forces the default here.
                If ghPaperName.Count < CInt(defPaperName) Then
                    needPutDefaultPaper = False
                ElseIf ghPaperName.Item(CInt(defPaperName) - 1) <> Print_getPropVal(xlProp.SelectSingleNode("pageSetup[@sheetIndex=" & oProp.Sh & "]"), 23, "", "", "") Then
                    needPutDefaultPaper = True
                End If
            End If
            '
            If needPutDefaultPaper And ghPaperName.Count > 0 Then
                PopulateRTPrintProp(xlProp, oProp)
                If ghPaperName.Count < CInt(defPaperName) Then
                    ' Past the end of the list, position 9 is used instead; if the list has fewer
                    ' than 9 entries, the block below is skipped.
                    defPaperName = 9
                End If
            End If
            '
            'put the def paper preference
            If ghPaperName.Count <> 0 AndAlso ghPaperName.Count >= CInt(defPaperName) Then
                'put the pagename
                oProp.Reset()
                ' For a default position of 5, property 23 gets ghPaperName.Item(4) and 17 gets 3,
                ' while 15 and 16 get the x and y of gaPaperSize(4).
                oProp.PropName = gaPrintPropName(23)
                oProp.PropValue1 = ghPaperName.Item(CInt(defPaperName) - 1)
                PopulateRTPrintProp(xlProp, oProp)
                oProp.Reset()
                oProp.PropName = gaPrintPropName(17)
                oProp.PropValue1 = 3
                PopulateRTPrintProp(xlProp, oProp)
                oProp.Reset()
                oProp.PropName = gaPrintPropName(15)
                oProp.PropValue1 = gaPaperSize(CInt(defPaperName) - 1).x
                PopulateRTPrintProp(xlProp, oProp)
                oProp.Reset()
                oProp.PropName = gaPrintPropName(16)
                oProp.PropValue1 = gaPaperSize(CInt(defPaperName) - 1).y
                PopulateRTPrintProp(xlProp, oProp)
            End If
        Next
lb1:
        Tmp_refreshPrintProp = xlProp
        On Error Resume Next
        oProp = Nothing
        Exit Function
ErrLbl:
        ' Errors are shown to the user and control resumes at lb1, so the root is returned with
        ' whatever merging was done before the failure.
        EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "XlTmpBook.Tmp_refreshPrintProp", True)
        Resume lb1
    End Function
    Private Function GetPrtPropRoot_() As Xml.XmlElement
        ' The root is built once per instance; later calls return the same element, so successive
        ' refreshes edit it in place.
        If Not m_oPrtPropRoot Is Nothing Then
            GetPrtPropRoot_ = m_oPrtPropRoot
            Exit Function
        End If
        '
        m_oPrtPropRepo = New ESSheetPropRepo
        ' This repository is also the one SavePrintProp writes through.
        m_oPrtPropRepo.Connect(g_newConnState, "", "")
        m_oPrtPropRepo.Init(m_sRtId, 0)
        m_oPrtPropRepo.Load()
        '
        m_oXml.LoadXml(m_oPrtPropRepo.Prop())
        m_oPrtPropRoot = m_oXml.DocumentElement
        GetPrtPropRoot_ = m_oPrtPropRoot
    End Function

    Private Function PrintPropExists(ByRef root As Xml.XmlElement, ByVal sh As Integer, ByVal propName As String) As Boolean
        Dim propNode As Xml.XmlElement
        Dim oTmpPageSetup As Xml.XmlElement
        Dim oTmpSheetProp As Xml.XmlElement

        PrintPropExists = False
        ' Walks pages/pageSetup, then the sheetProp with this sheet index, then a prop child whose
        ' fldName equals propName; any missing step returns False.
        oTmpPageSetup = root.SelectSingleNode("pages/pageSetup")
        If oTmpPageSetup Is Nothing Then Exit Function

        oTmpSheetProp = oTmpPageSetup.SelectSingleNode("sheetProp[@sheetIndex=" & sh & "]")
        If oTmpSheetProp Is Nothing Then Exit Function

        propNode = oTmpSheetProp.SelectSingleNode("prop" & "[@fldName='" & propName & "']")
        If propNode Is Nothing Then Exit Function

        PrintPropExists = True
    End Function
    Private Function PrintPropExistsByName(ByRef root As Xml.XmlElement, ByVal sh As Integer, ByVal propName As String) As Boolean
        Dim propNode As Xml.XmlElement
        Dim oTmpPageSetup As Xml.XmlElement
        Dim oTmpSheetProp As Xml.XmlElement

        PrintPropExistsByName = False
        oTmpPageSetup = root.SelectSingleNode("pages/pageSetup")
        If oTmpPageSetup Is Nothing Then Exit Function

        oTmpSheetProp = oTmpPageSetup.SelectSingleNode("sheetProp[@sheetIndex=" & sh & "]")
        If oTmpSheetProp Is Nothing Then Exit Function

        ' Same path as PrintPropExists, but the property must be a pageProp element.
        propNode = oTmpSheetProp.SelectSingleNode("pageProp" & "[@fldName='" & propName & "']")
        If propNode Is Nothing Then Exit Function

        PrintPropExistsByName = True
    End Function
    Friend Sub SavePrintProp()
        ' The refresh comes first: through GetPrtPropRoot_ it creates m_oPrtPropRepo and
        ' m_oPrtPropRoot, and it merges the current Excel page setup before the XML is saved.
        Call Tmp_refreshPrintProp()
        If Not m_oPrtPropRepo.Save(m_oPrtPropRoot.OuterXml, True) Then
            ' A failed save becomes a raised error carrying the repository's number and
            ' description.
            Err.Raise(m_oPrtPropRepo.ErrNumber, , m_oPrtPropRepo.ErrDescription)
        End If
        '
    End Sub

End Class
