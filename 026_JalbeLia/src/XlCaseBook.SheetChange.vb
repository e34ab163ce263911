' Reacts to an edit inside a case book table. SheetChange checks the field under the first edited
' cell, then restores or clears values that may not be typed directly. It also gathers the rules,
' automatic IDs and barcodes that the edited fields trigger. GetTriggerObjs fills two
' table-to-fields dictionaries and two table-name lists, and GetFldsAutoId groups "table.field"
' targets by table for it. CreTriggerObjs then runs the rule agent, pending detail-insert rules,
' automatic ID creation and barcode creation, in that order. m_oActV holds the edited cell's value
' from the previous change and is the baseline for the next one.
Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Groups a comma list of "table.field" targets by table into hTab, appending to that table's
    ''' comma-separated field list. Each entry must contain a dot, or aOb(1) is out of range. For
    ''' example, "A.x,B.z,A.y" yields A with x and y appended in turn, and B with "z".
    ''' </summary>
    Private Sub GetFldsAutoId(ByRef hTab As Dictionary(Of String, String), ByVal triggerAutoIds As String)
        Dim aOb() As String
        Dim aTrigger() As String, i As Integer
        aTrigger = Split(triggerAutoIds, ",")
        Dim sTable As String, sFld As String, sFlds As String
        For i = 0 To UBound(aTrigger)
            aOb = Split(aTrigger(i), ".")
            sTable = aOb(0)
            sFld = aOb(1)
            If hTab.ContainsKey(sTable) Then
                sFlds = hTab(sTable)
                PubFunc.AppItemToList(sFld, sFlds, ",")

                hTab(sTable) = sFlds
            Else
                hTab.Add(sTable, sFld)
            End If
        Next
    End Sub


    Friend Sub SheetChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal isSingleCell As Boolean)

        Dim oTab As XlTable = Nothing, oFld As XlField = Nothing, tabSty As CESEnum_TabStyle = CESEnum_TabStyle.ESTabStyle_Ver
        ' Only the first cell of the range decides whether anything happens. This call fills oFld,
        ' tabSty and oTab, which start empty and are used from here on.
        If Not CheckCellInFld(sheetId, r1, c1, r1, c1, oFld, tabSty, oTab) Then Exit Sub
        ' A field whose Status is False, or no field at all, ends the handler before any value is
        ' touched.
        Dim bHasValAndDisabled As Boolean = If(oFld Is Nothing, False, oFld.Status)
        If Not bHasValAndDisabled Then Exit Sub

        Dim hTabs As New Dictionary(Of String, String)
        Dim hBarcodeTabs As New Dictionary(Of String, String)
        Dim tabAutoId As String = "", tabBarcode As String = ""
        ' The fields picked here take values from lists, pictures, fingerprint, one-key input,
        ' barcodes or location, or they trigger automatic IDs. Their typed value is checked
        ' against the previous one.
        If ((oFld.StdType = CESEnum_StdType.ESStdAcptSelNo OrElse oFld.StdType = CESEnum_StdType.ESStdAcptSelMult OrElse oFld.StdType = CESEnum_StdType.ESStdMultiList) AndAlso Not oFld.StdMia) _
            OrElse (oFld.LinkType <> Enum_LinkType.NotLink AndAlso oFld.CtlType = EnumCtlType.CTLPIC_) OrElse oFld.CtlType = EnumCtlType.CTLPIC _
            OrElse oFld.triggerAutoId <> "" OrElse (g_oHome.UseFingerPrint AndAlso oFld.InputFingerPrint) OrElse _
            oFld.BaseType = CESEnum_BaseType.ESOneKeyInput OrElse (oFld.BaseType = CESEnum_BaseType.ESBarcode AndAlso oFld.m_oFldStdList.Count > 0 AndAlso Not oFld.m_oFldStdList.Item(0).BarcodeMia) OrElse oFld.locType <> CESEnum_LocType.NoLoc Then
            Dim sV As String = m_oOperator.getValue2(sheetId, r1, c1)
            ' For list, picture, fingerprint and barcode fields, a value that differs from m_oActV
            ' is rejected, and the previous value is written back.
            If sV <> CStr(m_oActV) AndAlso ((Len(sV) > 0 AndAlso (oFld.StdType = CESEnum_StdType.ESStdAcptSelNo OrElse oFld.StdType = CESEnum_StdType.ESStdAcptSelMult OrElse oFld.StdType = CESEnum_StdType.ESStdMultiList OrElse oFld.StdType = CESEnum_StdType.ESStdTreeList) AndAlso Not oFld.StdMia) _
                OrElse (oFld.LinkType <> Enum_LinkType.NotLink AndAlso oFld.CtlType = EnumCtlType.CTLPIC_) OrElse oFld.CtlType = EnumCtlType.CTLPIC _
                OrElse (g_oHome.UseFingerPrint AndAlso (oFld.InputFingerPrint OrElse oFld.BaseType = CESEnum_BaseType.ESOneKeyInput)) OrElse oFld.BaseType = CESEnum_BaseType.ESBarcode) Then
                ' While a fingerprint value is being fetched, the new value is kept and the
                ' handler goes on.
                If Not m_bOnGetFingerPrintValue Then
                    On Error Resume Next
                    'disable event to avoid recurse trigger
                    Dim bEnableEvent As Boolean = DisableEvent()
                    m_oOperator.setValue2(sheetId, r1, c1, m_oActV)

                    ' sV is the value the user entered. If that was empty, the link on a search or
                    ' linked field is cleared as well.
                    If Len(sV) = 0 And (oFld.BaseType = CESEnum_BaseType.UNSearch OrElse oFld.LinkType <> Enum_LinkType.NotLink) Then
                        m_oOperator.AddLink(sheetId, r1, c1, "", "")
                    End If

                    If bEnableEvent Then EnableEvent()
                    Exit Sub
                End If
            ElseIf Len(sV) > 0 And sV = CStr(m_oActV) And oFld.triggerAutoId = "" Then
                Exit Sub
            ElseIf Len(sV) = 0 Then '值为空时，熟循联想要清除
                If oFld.BaseType = CESEnum_BaseType.UNSearch OrElse oFld.LinkType <> Enum_LinkType.NotLink Then
                    m_oOperator.AddLink(sheetId, r1, c1, "", "")
                End If
            Else
                '7818,清除联动的字段值
                If oFld.locType <> CESEnum_LocType.NoLoc Then
                    m_oOperator.setValue2(sheetId, r1, c1, "")
                End If
            End If
        End If

        Dim oRng As New XlRng, tabId_A As String = ""
        ' For a department-code field whose first standard entry is flagged BarcodeMia, the cell
        ' text is decoded as a barcode. The decoding adds its targets to the same trigger
        ' collections.
        If oFld.StdType = CESEnum_StdType.ESMapDeptCode AndAlso oFld.m_oFldStdList.Count > 0 AndAlso oFld.m_oFldStdList.Item(0).BarcodeMia Then
            Dim sV As String = m_oOperator.getValue2(sheetId, r1, c1)
            If Len(sV) > 0 Then
                DecodeBarcode("", r1, c1, oFld, Nothing, hTabs, tabAutoId, hBarcodeTabs, tabBarcode, sV)
            End If
        End If

        If Not oFld.PropBinds Is Nothing AndAlso oFld.PropBinds.Count > 0 Then
            Dim sV As String = m_oOperator.getValue2(sheetId, r1, c1)
            ' Clearing a cell bound to properties deletes the file attached to it.
            If String.IsNullOrEmpty(sV) Then FileDelete(oFld, sheetId, r1, c1)
        End If

        If oFld.StdType = CESEnum_StdType.ESStdGeneral Then
            CheckIgnoreChar(sheetId, r1, c1, r2, c2, isSingleCell)
        End If

        '从d中取得绑定字典，曾字典，cellAddress,曾fld
        GetTriggerObjs(oTab.LocalName, oFld, hTabs, tabAutoId, hBarcodeTabs, tabBarcode)

        ' Shared by every ProcFldChangeForShareDoc call in this edit.
        Dim hFlds As New HashSet(Of Integer)
        If isSingleCell Then
            oRng.SetRng(r1, c1, r2, c2, oTab.SheetId)
            If EnableShareDoc Then
                ProcFldChangeForShareDoc(r1, c1, r2, c2, oFld, oTab, hFlds)
            End If
        Else
            Dim nStartR As Integer, nEndR As Integer, nStartC As Integer, nEndC As Integer
            ' For multi-cell edits, oRng and the loop bounds depend on the table style. For
            ' example, a horizontal field in columns 3 to 5 and an edit on row 10, columns 3 to 8,
            ' give oRng rows r1 to r2, columns 3 to 5. The loop then visits row 10, columns 6 to
            ' 8.
            If tabSty = CESEnum_TabStyle.ESTabStyle_Ver Then
                oRng.SetRng(r1, c1, r2, c2, oTab.SheetId)
                nStartR = r1
                nEndR = r2
                nStartC = c1
                nEndC = c2
            ElseIf tabSty = CESEnum_TabStyle.ESTabStyle_Hor Then
                oRng.SetRng(r1, oFld.Rng.c1, r2, oFld.Rng.c2, oTab.SheetId)
                nStartR = r1
                nEndR = r1
                nStartC = oFld.Rng.c2 + 1
                nEndC = c2
            ElseIf tabSty = CESEnum_TabStyle.ESTabStyle_HorVer Then
                ' Mirror of the horizontal case: rows are limited to the field, and the loop walks
                ' column c1 below the field's last row.
                oRng.SetRng(oFld.Rng.r1, c1, oFld.Rng.r2, c2, oTab.SheetId)
                nStartR = oFld.Rng.r2 + 1
                nEndR = r2
                nStartC = c1
                nEndC = c1
            Else
                'ESMultiHorVer 
                oRng.SetRng(Max(oFld.Rng.r1, r1), Max(oFld.Rng.c1, c1), Min(oFld.Rng.r2, r2), Min(oFld.Rng.c2, c2), oTab.SheetId)
            End If

            If EnableShareDoc Then
                ProcFldChangeForShareDoc(r1, c1, r2, c2, oFld, oTab, hFlds)
            End If

            'foreach cell, get triggered
            If tabSty <> CESEnum_TabStyle.ESTabStyle_MultiHorVer Then
                Dim i As Integer, j As Integer
                For i = nStartR To nEndR
                    For j = nStartC To nEndC
                        ' Cells outside any field are skipped. Each matched cell adds its field's
                        ' triggers to the same dictionaries and lists.
                        If CheckCellInFld(sheetId, i, j, i, j, oFld, tabSty, oTab) Then
                            '从d中取得绑定字典，曾字典，cellAddress,曾fld
                            GetTriggerObjs(oTab.LocalName, oFld, hTabs, tabAutoId, hBarcodeTabs, tabBarcode)
                            If EnableShareDoc Then
                                ' A vertical table field is passed its own cell i,j; other styles get
                                ' the full changed range. hFlds stops a field from being queued twice.
                                If tabSty = CESEnum_TabStyle.ESTabStyle_Ver Then
                                    ProcFldChangeForShareDoc(i, j, i, j, oFld, oTab, hFlds)
                                Else
                                    ProcFldChangeForShareDoc(r1, c1, r2, c2, oFld, oTab, hFlds)
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        End If

        ' Everything gathered from the first cell and the loop is run once here, with oRng marking
        ' the manually filled area.
        CreTriggerObjs(hTabs, tabAutoId, hBarcodeTabs, tabBarcode, True, oRng, True)

        If oFld.StdType = CESEnum_StdType.ESCellComb Then
            Dim v As Object = m_oOperator.getValue2(sheetId, r1, c1)
            ' Only a combined-cell field whose value differs from the previous one updates its
            ' form control.
            If Not Equals(v, m_oActV) Then
                m_oOperator.SetFormControlValue(sheetId, r1, c1)
            End If
        End If

        m_oOperator.SetStyleOfFillPromptCell(sheetId, r1, c1, r2, c2, False)
        ' Stores the baseline that the next change compares against and restores.
        m_oActV = m_oOperator.getValue2(sheetId, r1, c1)

    End Sub
    ''' <summary>
    ''' 根据父表或者子表操作（新增、删除、粘贴）所关联的自动化ID创建（子表字段所关联的AutoId不再自动刷新，变成保留原来的旧值不动）
    ''' </summary>
    ''' <param name="hTabs">操作表的内容有变更时,刷新操作表所关联的自动化ID</param>
    ''' <param name="autoIdTabs">操作表（包含ESBind关联的表，其它操作表）|| 绑定表附带了自动化规则||有键值发生变动时 才会刷新</param>
    Private Sub CreTriggerObjs(ByRef hTabs As Dictionary(Of String, String), ByVal autoIdTabs As String, ByRef hBarcodeTabs As Dictionary(Of String, String), ByVal barcodeTabs As String, Optional ByVal manualFill As Boolean = False, Optional ByVal manualFillRng As XlRng = Nothing)
        ' Set by the first unprotect call and kept True, so the book is unprotected at most once
        ' and reprotected in Finally only if this method unprotected it.
        Dim bUnProtect As Boolean = False
        Try
            '执行自动化规则
            If Me.m_oRuleAgent.IsEmpty = False Then
                If bUnProtect = False Then bUnProtect = UnProtectBook(False)
                Rule_Apply("", False, False, manualFill, manualFillRng, hTabs, autoIdTabs, hBarcodeTabs, barcodeTabs)
            End If
            '执行所有前一个粘贴时，新增子表触发的接口
            Me.RuleInsDetail_Apply()
            If hTabs.Count > 0 Then
                ' Flattens the table-to-fields dictionary into one string. An empty result skips
                ' the automatic ID step.
                Dim tabIds As String = JoinHash(hTabs, CURSTEP_SEP, CType_SEP, True)
                If Not String.IsNullOrEmpty(tabIds) Then
                    ' The book may already be unprotected by the rule step, in which case no
                    ' second call is made.
                    If (bUnProtect = False) Then bUnProtect = UnProtectBook(False)
                    '执行自动化ID规则 ！！！
                    Call CreAutoIdByBindChg(tabIds, autoIdTabs, manualFill, manualFillRng)
                    '根据操作了的控件，获取触发器
                    GetTriggerRulesOnFlds(tabIds, hTabs, autoIdTabs, hBarcodeTabs, barcodeTabs)
                End If
            End If
            ' Barcode creation comes after automatic IDs and trigger rules, and only when some
            ' field named barcode targets.
            If hBarcodeTabs.Count > 0 Then
                Dim barFlds As String = JoinHash(hBarcodeTabs, CURSTEP_SEP, CType_SEP, True)
                If Not String.IsNullOrEmpty(barFlds) Then
                    If (bUnProtect = False) Then bUnProtect = UnProtectBook(False)
                    '执行条形码生成 ！！！
                    Call CreBarcodeByBindChg(barFlds, barcodeTabs, manualFill, manualFillRng)
                End If
            End If
        Catch ex As Exception
            ' Errors from any step, including those raised by CreBarcodeByBindChg, are recorded in
            ' m_err and not passed to the caller. Later steps in the try are skipped.
            m_err.SetError(ex, -1)
        Finally
            If bUnProtect = True Then ProtectBook(0)
        End Try
    End Sub


    Private Sub GetTriggerObjs(ByVal tabName As String, ByRef f As XlField, ByRef hTabs As Dictionary(Of String, String), ByRef autoIdTabs As String, _
                               ByRef hBarcodeTabs As Dictionary(Of String, String), ByRef barcodeTabs As String, _
                               Optional ByVal exceptDestTable As String = "")

        '只取单个字段的trigger,其他的可以放在protected

        With f
            ' Trigger rule IDs come from the field's comma-separated triggerRule.
            If Not String.IsNullOrEmpty(.triggerRule) Then
                ' With an excluded destination table, rule IDs missing from m_oRuleAll and query
                ' rules writing to that table are dropped. For example, "R1,R2,R3", with R2 a
                ' query into the excluded table and R3 unknown, leaves "R1".
                If Not String.IsNullOrEmpty(exceptDestTable) Then
                    'ESS-7265【中端】修改计算过账日期的条件后，失去焦点，提示运行错误
                    Dim sTrigger As String = ""
                    Dim aTrigger() As String = .triggerRule.Split(",")
                    For Each t As String In aTrigger
                        If m_oRuleAll.ContainsKey(t) Then
                            If TypeOf m_oRuleAll.Item(t) Is cRuleQry AndAlso DirectCast(m_oRuleAll.Item(t), cRuleQry).DestTabLocalName = exceptDestTable Then
                                Continue For
                            End If
                            PubFunc.AppItemToList(t, sTrigger, ",")
                        End If
                    Next

                    ' If every rule was filtered out, nothing is appended for the field.
                    If Not String.IsNullOrEmpty(sTrigger) Then
                        AppendTriggerRules(.fldId, sTrigger)
                    End If

                Else
                    ' Without an exclusion the whole list is appended unchecked.
                    AppendTriggerRules(.fldId, .triggerRule)
                End If
            End If
            ' The targets go into hTabs grouped by table, and the editing field's own table is
            ' added to autoIdTabs. Both are ByRef, so repeated calls accumulate.
            If Not String.IsNullOrEmpty(.triggerAutoId) Then
                GetFldsAutoId(hTabs, .triggerAutoId)
                PubFunc.AppItemToList(tabName, autoIdTabs, ",")
            End If
            If Not String.IsNullOrEmpty(.triggerBarcode) Then
                ' Same accumulation as for automatic IDs, into the barcode collections.
                GetFldsAutoId(hBarcodeTabs, .triggerBarcode)
                PubFunc.AppItemToList(tabName, barcodeTabs, ",")
            End If
        End With
    End Sub

    Private Sub CreBarcodeByBindChg(ByVal flds As String, ByVal tabs As String, Optional ByVal manualFill As Boolean = False, Optional ByRef manualFillRng As XlRng = Nothing)
        Dim i As Integer
        Dim oTab As XlTable
        Dim bInDestTab As Boolean
        ' Tables are written to the local database before barcode generation. Vertical tables are
        ' always written; other tables only when their LocalName occurs in the tabs string.
        For i = 1 To m_oXlTabs.Count
            oTab = m_oXlTabs.Item(i)
            If oTab.Style = CESEnum_TabStyle.ESTabStyle_Ver Then
                Xl_2_localDb_1(oTab, "", False)
            ElseIf InStr(1, tabs, oTab.LocalName) > 0 Then
                bInDestTab = False
                ' Only a manual fill checks whether the filled range lies in this table.
                If manualFill Then
                    bInDestTab = Rule_rngInDestTab_(manualFillRng, oTab)
                End If
                If Not Xl_2_localDb_nx(oTab, "", bInDestTab, manualFillRng, False, False) Then
                    ' A failed write is raised with m_err's number and text, which stops the loop
                    ' and skips barcode creation.
                    Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                End If
            End If
        Next

        GetFldSize(flds)
        ' Barcodes are generated for the joined field list in the context of the current
        ' instance's identifiers, and a failure is raised with g_oEMnew's error.
        If Not g_oEMnew.CreBarcode(m_sKk, m_sRtId, m_iWftId, m_sRcId, flds) Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If
        ' Only after successful generation are the barcode fields cleared for the filled range and
        ' the barcodes shown.
        ClrBarCodes(flds, manualFill, manualFillRng)
        ShowBarcodes()
    End Sub

End Class
