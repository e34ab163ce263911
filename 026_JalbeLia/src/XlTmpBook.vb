' Manages a template workbook: it maps Excel selections and sheets to the data tables and fields
' stored in the local database, and keeps the print settings in step with the workbook's page
' setup. m_oTabs is the shared table list; Init and AfterDefFlds reload it, and SelectionHasFlds,
' CheckCellInFld and DtFldRngChanged read it. Before fields are defined, BeforeDefFlds uses
' DtFldRngChanged to compare the stored definitions with the workbook's named ranges. After fields
' are defined, AfterDefFlds rebuilds those range names. SavePrintProp merges the current page
' setup into the cached print property XML through Tmp_refreshPrintProp, then writes it back.
Imports ESCore
Imports ESBase.Const.Pub
Imports ESMvc.Impl.Local.Repo
Imports ESBase.Const.PubError
Imports ESBaseConst
Imports ESLogic.Impl
Friend Class XlTmpBook
    Inherits JalbeLia.XlBook
    Public Sub New()
        ' Marks this book as a template (BkTmp) for the base class.
        MyBase.New(CESEnum_BookType.BkTmp)
    End Sub
    ''' <summary>
    ''' Holds a flag that callers set and read; nothing in this class reads it.
    ''' </summary>
    Private m_bNeedSave As Boolean
    Public Property NeedSave() As Boolean
        Get
            Return m_bNeedSave
        End Get
        Set(ByVal Value As Boolean)
            m_bNeedSave = Value
        End Set
    End Property
    Public Overrides Sub Init(ByVal conn As String, ByVal xlOperator As xlOperator)
        ' The table list is loaded only after the base initialization has run.
        MyBase.Init(conn, xlOperator)
        InitTables_()
    End Sub
    Private Sub InitTables_()
        ' Replaces m_oTabs with the table definitions stored in the local database for this report
        ' id.
        m_oTabs = ESMvc.Model.Simple.SimpleQry.GetRttsFromLocalDB((Me.m_sRtId))
    End Sub
    ''' <summary>
    ''' Appends "table.field" for each selected area that covers a defined field, skipping names
    ''' already in flds. It returns True when flds is non-empty afterwards, which includes text it
    ''' already held on entry.
    ''' </summary>
    Friend Function SelectionHasFlds(ByRef flds As String) As Boolean
        Dim ar As String()
        Dim i As Integer, j As Integer, k As Integer, l As Integer, m As Integer
        Dim p As Integer, q As Integer
        Dim curBooksheetId As Integer
        Dim fItemName As String
        Dim res As Boolean
        Dim selection As String
        Dim sFldName As String
        Dim sTabName As String
        Dim rgn As String
        res = False
        ' Only the active sheet is checked, even when the selection text lists several areas.
        curBooksheetId = Me.m_oOperator.activeSheetId
        selection = Me.m_oOperator.selection
        ' An empty selection leaves res False and flds unchanged.
        If selection = "" Then
            '无法获取Excel选定的单元格地址
            Exit Function
        End If
        '选定的工作表只考虑当前工作表
        ar = Split(selection, ",")
        q = UBound(ar)
        sFldName = ""
        sTabName = ""
        For p = 0 To q
            rgn = ar(p)
            ' Each comma-separated area is turned into bounds: j and m are the rows, i and l are
            ' the columns. They are passed to CheckCellInFld as r1, c1, r2, c2. The matched field
            ' id k is not used.
            Me.m_oOperator.rngBound(rgn, j, i, m, l)
            If Me.CheckCellInFld(curBooksheetId, j, i, m, l, k, sFldName, sTabName) Then
                ' sFldName and sTabName keep their previous values between areas, but they are
                ' only used after a match has set them.
                fItemName = sTabName & "." & sFldName
                PubFunc.AppItemToList(fItemName, flds, ",", False)
            End If
        Next
        res = (flds <> "")
        Return res
    End Function
    ''' <summary>
    ''' Returns True when the rectangle r1..r2 by c1..c2 on the given sheet encloses a field of a
    ''' table on that sheet. The fldId, fldName and tabName outputs are left untouched when nothing
    ''' matches.
    ''' </summary>
    Public Function CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, _
    ByVal r2 As Integer, ByVal c2 As Integer, ByRef fldId As Integer, ByRef fldName As String, ByRef tabName As String) As Boolean
        Dim rt1 As Integer, rt2 As Integer, rf1 As Integer, rf2 As Integer
        Dim i As Integer, j As Integer, c As Integer, n As Integer

        Dim res As Boolean

        res = False

        c = m_oTabs.Count
        For i = 0 To c - 1
            With m_oTabs.Item(i)
                If .SheetId = sheetId Then
                    n = .Fields.Count
                    For j = 0 To n - 1
                        With .Fields.Item(j)
                            rt1 = .Rt
                            rt2 = .Rf
                            rf1 = .Ct
                            rf2 = .Cf

                            ' For a match, the rectangle's top-left must be at or before the
                            ' field's Rt/Ct, and its bottom-right at or past Rf/Cf. Example: a
                            ' field with Rt=3, Ct=2, Rf=5, Cf=2 is matched by rows 1..6 and
                            ' columns 1..4.
                            If r1 <= rt1 And c1 <= rf1 And r2 >= rt2 And c2 >= rf2 Then
                                res = True
                                fldId = .Id
                                fldName = .Name
                                tabName = m_oTabs.Item(i).Name
                                ' This exits only the field loop, so a matching field in a later
                                ' table on the same sheet overwrites the outputs.
                                Exit For
                            End If
                        End With
                    Next j
                End If
            End With
        Next i
        CheckCellInFld = res
    End Function
    ''' <summary>
    ''' Rebuilds the workbook names for table and field ranges from freshly loaded definitions.
    ''' Errors go to m_err, and the result is False.
    ''' </summary>
    Friend Function AfterDefFlds(Optional ByVal rttId As Integer = 0) As Boolean
        Dim screenRefreshed As Boolean
        screenRefreshed = False
        Try
            Dim sTabs As BOList(Of ESRtTable)
            Dim i As Integer, c As Integer
            Dim oTborRepo As ESMvc.Model.Repo.ESRtTableRepo
            Dim otb As ESRtTable

            ' The list is cleared before reloading, so no stale definitions survive.
            Me.m_oTabs.Clear()

            InitTables_()

            sTabs = m_oTabs

            ' When a single table id is given, only that table's names are set. The result is True
            ' even if the id is not found, and no validation or screen handling takes place.
            If rttId > 0 Then
                otb = sTabs.ItemById(rttId)
                If otb IsNot Nothing Then
                    SetTableRngName_(otb)
                End If
                Return True
            End If

            ' Screen updating is turned off for the bulk rename. The returned flag decides whether
            ' Finally turns it back on.
            screenRefreshed = m_oOperator.screenRefresh(False)

            ' Existing data names are removed first, so a deleted table or field leaves no name
            ' behind.
            m_oOperator.RemoveDtNames()

            c = sTabs.Count
            oTborRepo = New ESMvc.Model.Repo.ESRtTableRepo()

            For i = 0 To c - 1
                otb = sTabs.Item(i)
                '取数字段范围必须连续
                If Not oTborRepo.ValidFldsRng(otb) Then
                    Me.m_err.SetError(oTborRepo.ErrInfo, "")
                    ' The first table whose field ranges fail validation stops the loop. Tables
                    ' before it have already been renamed.
                    Return False
                End If
                SetTableRngName_(otb)
            Next i
            Return True

        Catch ex As Exception
            Me.m_err.SetError(ex, -1)
        Finally
            ' This runs on every exit path, including the early Return statements and the Catch.
            If screenRefreshed Then
                m_oOperator.screenRefresh(True)
            End If
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Names the table's whole range "_EST" plus its id, and then each field range "_ESF" plus the
    ''' field id. A table without fields gets no names at all.
    ''' </summary>
    Private Sub SetTableRngName_(ByRef t As ESRtTable)
        Dim f As ESRtField
        Dim j As Integer
        Dim iSheet As Integer
        If t.Fields.Count = 0 Then
            Return
        End If
        iSheet = t.SheetId
        '设置取数区域的名称
        m_oOperator.setRngName(iSheet, t.Rf, t.Cf, t.Rt, t.Ct, "_EST" & t.Id, True)
        For j = 0 To t.Fields.Count - 1
            f = t.Fields.Item(j)
            SetFldRngName_(iSheet, f)
        Next
    End Sub
    Private Sub SetFldRngName_(ByVal iSheet As Integer, ByRef f As ESRtField)
        '取数字段的区域名
        m_oOperator.setRngName(iSheet, f.Rf, f.Cf, f.Rt, f.Ct, "_ESF" & f.Id, False)
    End Sub
    ''' <summary>
    ''' Returns True when no stored range has changed. When one has, it asks the user: OK sets
    ''' clickedSaveTmp and returns True, and Cancel returns False. dtSheet and fldRng are filled by
    ''' DtFldRngChanged.
    ''' </summary>
    Friend Function BeforeDefFlds(ByRef clickedSaveTmp As Boolean, ByRef dtSheet As String, ByRef fldRng As String) As Boolean
        Dim res As Boolean

        res = False
        clickedSaveTmp = False
        If Me.DtFldRngChanged(dtSheet, fldRng) Then
            If EchoQuestionInExcel(ResourceControl.LoadResString("R28700"), MessageBoxButtons.OKCancel, MessageBoxDefaultButton.Button1).Equals(DialogResult.OK) Then
                clickedSaveTmp = True
                res = True
            End If
        Else
            res = True
        End If
        BeforeDefFlds = res
    End Function

    ''' <summary>
    ''' Reports whether the workbook's data ranges no longer match the stored table and field
    ''' definitions. It checks only that each stored item is still present, so extra names in the
    ''' workbook do not count as a change.
    ''' </summary>
    Friend Function DtFldRngChanged(ByRef dtSheet As String, ByRef fldRng As String) As Boolean
        Dim sTabs As BOList(Of ESRtTable)
        Dim otb As ESRtTable
        Dim oFld As ESRtField
        Dim nTbs As Integer, nFs As Integer
        Dim i As Integer, j As Integer

        If Me.SheetNumChanged Then
            If Me.m_oTabs.Count > 0 Then
                ' A change in sheet count always counts as changed. The range lists are still
                ' filled for callers whenever tables exist.
                m_oOperator.GetDtRng(dtSheet, fldRng)
            End If

            DtFldRngChanged = True
            Return DtFldRngChanged
        End If
        sTabs = Me.m_oTabs
        If sTabs.Count = 0 Then
            '还没有定义过数据表
            DtFldRngChanged = False
            Return DtFldRngChanged
        End If

        ' If the ranges cannot be read from the workbook, the definitions are treated as changed.
        If Not m_oOperator.GetDtRng(dtSheet, fldRng) Then
            DtFldRngChanged = True
            Return DtFldRngChanged
        End If
        '检查已定义的数据表或字段所在范围

        nTbs = sTabs.Count

        For i = 0 To nTbs - 1
            otb = sTabs.Item(i)
            ' Each table must appear in dtSheet as "id:sheet". For example, table 5 on sheet 2
            ' must be listed as "5:2".
            If Not PubFunc.ItemExists(CStr(otb.Id) & ":" & otb.SheetId, dtSheet, ",") Then
                Return True
            End If

            nFs = otb.Fields.Count
            '检验字段是否一样
            For j = 0 To nFs - 1
                oFld = otb.Fields.Item(j)
                ' Each field must appear in fldRng as its upper-cased "id:range". For example,
                ' field 7 with range b3:b9 must be listed as "7:B3:B9".
                If Not PubFunc.ItemExists(UCase(oFld.Id & ":" & oFld.DataRng), fldRng, ",") Then
                    Return True
                End If
            Next j

        Next i
        Return False
    End Function
    ''' <summary>
    ''' Compares the number of template sheets recorded in the local ES_TmpSheet table for this
    ''' report with the workbook's current sheet count.
    ''' </summary>
    Private Function SheetNumChanged() As Boolean
        Dim cmndText As String
        Dim rds As CLDBCommon.IESRecordset
        Dim nSheet As Integer
        Dim nSheet1 As Integer
        cmndText = "select count(*) from ES_TmpSheet where rtId=?"

        Dim pa As CLDBCommon.cESParams
        pa = New CLDBCommon.cESParams
        pa.SetText(0, "rtId", Me.m_sRtId, False, False, Nothing)
        rds = Me.m_oDbaLocal.ExecQuery(cmndText, pa, Nothing)
        Using rds
            If rds.eof Then
                ' A query that returns no row is raised as an error rather than treated as zero.
                Err.Raise(-1, Nothing, ResourceControl.LoadResString("R28701"))
            End If
            nSheet = CInt(rds.fields(0))
        End Using
        nSheet1 = Me.m_oOperator.sheetCount
        Return (nSheet <> nSheet1)
    End Function
    ''' <summary>
    ''' Copies each sheet's page setup from Excel into the print property XML and derives paper name
    ''' and size entries. It then drops sheet entries beyond the current sheet count. The property
    ''' root is returned even after an error, because errH reports the error and resumes at TD.
    ''' </summary>
    Friend Function Tmp_refreshPrintProp() As System.Xml.XmlElement
        Dim oPropRo As ESCore.ESSheetProp
        Dim bNewR As Boolean
        Dim oPropRoot As System.Xml.XmlElement
        Dim nsi As System.Xml.XmlNode
        Dim aProp As System.Xml.XmlElement, sheetPr As System.Xml.XmlElement
        Dim oProp As System.Xml.XmlElement
        Dim ss As String
        Dim sh As System.Xml.XmlNode
        Dim si As Integer
        Dim sv As String
        oPropRo = New ESCore.ESSheetProp
        On Error GoTo errH
        oPropRoot = Me.GetPrtPropRoot_

        ss = Me.m_oOperator.Print_GetPageSetup
        If Len(ss) = 0 Then
            ' An empty page setup leaves the stored properties unchanged.
            GoTo TD
        End If

        Me.m_oXml.LoadXml(ss)
        Me.m_oSheetsPageSetup = Me.m_oXml.DocumentElement
        sheetPr = Me.m_oSheetsPageSetup
        For Each aProp In sheetPr.ChildNodes
            bNewR = False
            oPropRo.PropType = 0
            oPropRo.RtId = Me.m_sRtId
            ' Each child of the page setup is one sheet, identified by its "i" attribute. Each of
            ' that sheet's children becomes a property named after the element, with the value
            ' taken from its "v" attribute.
            oPropRo.Sh = CInt(aProp.GetAttribute("i"))
            For Each oProp In aProp.ChildNodes
                oPropRo.Reset()
                oPropRo.PropName = oProp.Name
                oPropRo.PropValue1 = oProp.GetAttribute("v")
                ModESClient.PopulateRTPrintProp(oPropRoot, oPropRo)
            Next

            bNewR = False
            sv = CType(aProp.SelectSingleNode("PaperSize"), System.Xml.XmlElement).Attributes.GetNamedItem("v").Value
            If CInt(sv) < 0 Then
                ' A negative PaperSize skips all paper-derived properties for this sheet.
                GoTo NPP
            End If
            If Not PrintPropExists(oPropRoot, oPropRo.Sh, gaPrintPropName(14)) Then
                bNewR = True
            ElseIf Not PrintPropExistsByName(oPropRoot, oPropRo.Sh, gaPrintPropName(23)) Then
                bNewR = True

            ElseIf CInt(oPropRo.PropValue1) > 41 Then '指定了纸型时的输出纸型
                If ghPaperName.Count < CInt(sv) Then
                    bNewR = False
                ElseIf (ghPaperName(CInt(sv) - 1)) <> ModPrint.Print_getPropVal(
                CType(oPropRoot.SelectSingleNode("RT/Sheet" & "[@sh='" & oPropRo.Sh & "']"), System.Xml.XmlElement), ModPrint.esPropName.esPrt_custPaperName, "", "", "") Then
                    bNewR = True
                End If
            End If
            ' When a property is missing or differs, the last copied property is written again. A
            ' paper index beyond the name list then falls back to "9". For example, with 10 names
            ' and PaperSize 12, sv becomes "9".
            If bNewR And ghPaperName.Count > 0 Then
                Call ModESClient.PopulateRTPrintProp(oPropRoot, oPropRo)
                If ghPaperName.Count < CInt(sv) Then
                    sv = "9"
                End If
            End If
            If ghPaperName.Count <> 0 Then
                ' The paper name and size are written only when sv is within the loaded name and
                ' size lists. sv is 1-based, so an sv of 9 reads entry 8.
                If ghPaperName.Count >= CInt(sv) Then
                    oPropRo.Reset()
                    oPropRo.PropName = gaPrintPropName(23)
                    oPropRo.PropValue1 = CStr(ghPaperName(CInt(sv) - 1))
                    Call ModESClient.PopulateRTPrintProp(oPropRoot, oPropRo)

                    oPropRo.Reset()
                    oPropRo.PropName = gaPrintPropName(17)
                    oPropRo.PropValue1 = "3"
                    Call ModESClient.PopulateRTPrintProp(oPropRoot, oPropRo)

                    oPropRo.Reset()
                    oPropRo.PropName = gaPrintPropName(15)
                    oPropRo.PropValue1 = CStr(gaPaperSize(CInt(sv) - 1).x)
                    Call ModESClient.PopulateRTPrintProp(oPropRoot, oPropRo)

                    oPropRo.Reset()
                    oPropRo.PropName = gaPrintPropName(16)
                    oPropRo.PropValue1 = CStr(gaPaperSize(CInt(sv) - 1).y)
                    Call ModESClient.PopulateRTPrintProp(oPropRoot, oPropRo)
                End If
            End If
NPP:
        Next
        nsi = oPropRoot.ChildNodes.Item(0)
        If sheetPr.ChildNodes.Count < nsi.ChildNodes.Count Then
            ' Sheets are removed from the end backwards, so removing one does not shift the ones
            ' still to be checked. For example, a setup with 3 sheets against stored sheets 1 to 5
            ' removes sheets 5 and 4.
            For si = nsi.ChildNodes.Count - 1 To 0 Step -1
                sh = CType(nsi.ChildNodes.Item(si), System.Xml.XmlElement)
                If CDbl(CType(sh, System.Xml.XmlElement).GetAttribute("sh")) > sheetPr.ChildNodes.Count Then
                    Call nsi.RemoveChild(nsi.ChildNodes.Item(si))
                End If
            Next
        End If
TD:
        Tmp_refreshPrintProp = oPropRoot
        On Error Resume Next
        oPropRo = Nothing
        Exit Function
errH:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "print", True, False)
        Resume TD
    End Function
    ''' <summary>
    ''' Loads the stored print properties once and caches both the root and the repository, which
    ''' SavePrintProp then reuses for saving.
    ''' </summary>
    Private Function GetPrtPropRoot_() As System.Xml.XmlElement
        If Not Me.m_oPrtPropRoot Is Nothing Then
            GetPrtPropRoot_ = Me.m_oPrtPropRoot
            Exit Function
        End If
        Me.m_oPrtPropRepo = New ESMvc.Model.Repo.ESSheetPropRepo
        Me.m_oPrtPropRepo.Connect(modESXlMain.g_newConnState, "", "")
        Me.m_oPrtPropRepo.Init(Me.m_sRtId, 0)
        Me.m_oPrtPropRepo.Load(False)
        Me.m_oXml.LoadXml(Me.m_oPrtPropRepo.Prop)
        Me.m_oPrtPropRoot = Me.m_oXml.DocumentElement
        GetPrtPropRoot_ = Me.m_oPrtPropRoot
    End Function
    '打印属性的row是否已经存在
    Private Function PrintPropExists(ByRef root As System.Xml.XmlElement, ByVal sh As Integer, ByVal propName As String) As Boolean
        Dim rtRoot As System.Xml.XmlElement
        Dim prop As System.Xml.XmlElement
        Dim sheet As System.Xml.XmlElement
        PrintPropExists = False '不存在
        rtRoot = CType(root.SelectSingleNode("RT"), System.Xml.XmlElement)
        If rtRoot Is Nothing Then
            Exit Function
        End If
        sheet = CType(rtRoot.SelectSingleNode("Sheet" & "[@sh='" & sh & "']"), System.Xml.XmlElement)
        If sheet Is Nothing Then
            Exit Function
        End If
        prop = CType(sheet.SelectSingleNode("Prop" & "[@PropName='" & propName & "']"), System.Xml.XmlElement)
        If prop Is Nothing Then
            GoTo TD
        End If

        PrintPropExists = True
TD:
        Exit Function
    End Function
    ''' <summary>
    ''' Uses the same path lookup as PrintPropExists.
    ''' </summary>
    Private Function PrintPropExistsByName(ByRef root As System.Xml.XmlElement, ByVal sh As Integer, ByVal propName As String) As Boolean '按名称搜索
        Dim rtRoot As System.Xml.XmlElement
        Dim prop As System.Xml.XmlElement
        Dim sheet As System.Xml.XmlElement
        PrintPropExistsByName = False '不存在
        rtRoot = CType(root.SelectSingleNode("RT"), System.Xml.XmlElement)
        If rtRoot Is Nothing Then
            Exit Function
        End If
        sheet = CType(rtRoot.SelectSingleNode("Sheet" & "[@sh='" & sh & "']"), System.Xml.XmlElement)
        If sheet Is Nothing Then
            Exit Function
        End If
        prop = CType(sheet.SelectSingleNode("Prop" & "[@PropName='" & propName & "']"), System.Xml.XmlElement)
        If prop Is Nothing Then
            GoTo TD
        End If

        PrintPropExistsByName = True
TD:
        Exit Function
    End Function

    Friend Sub SavePrintProp()
        Dim root As System.Xml.XmlElement
        ' Refreshing first makes sure m_oPrtPropRepo and m_oPrtPropRoot are set before they are
        ' saved.
        root = Me.Tmp_refreshPrintProp
        If Not Me.m_oPrtPropRepo.Save(Me.m_oPrtPropRoot.OuterXml, True) Then
            ' A failed save is raised as an error, using the number and text reported by the
            ' repository.
            Err.Raise(Me.m_oPrtPropRepo.ErrNumber, , Me.m_oPrtPropRepo.ErrDescription)
        End If
    End Sub

End Class
