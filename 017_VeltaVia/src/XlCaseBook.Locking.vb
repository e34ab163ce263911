' Handles per-field state on a case workbook: locking or hiding fields, applying work-section
' prompt formatting, clearing field values, and cleaning up local data after the case is closed.
' Every routine walks the tables in m_oXlTabs and their XlField items, updates the field object,
' and passes the field's sheet and row/column range to m_oOperator to change the sheet itself.
' Field lists arrive as delimited strings, and each routine expects its own format. AfterClose
' relies on m_sKk, which it sets from KK, for both the row deletes and the work-directory path.
' Option Compare Text makes InStr matching of field ids case-insensitive.
Option Compare Text

Imports CLDBCommon
Imports ESCore2
Imports ESMbCore12

Partial Class XlCaseBook
    Inherits XlBook

#Region "登入数据"

#End Region

    '==Fld相关==================================

    Public Function CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByRef fldId As Integer, ByRef fldName As String) As Boolean
        ' These locals only receive the fuller overload's outputs; just the field's id and name
        ' are passed back to the caller.
        Dim oFld As XlField = Nothing
        Dim tabStyle As CESEnum_TabStyle
        Dim oTab As XlTable = Nothing
        Dim bFlag1 As Boolean = False
        Dim bFlag2 As Boolean = False
        Dim fldList As List(Of XlField) = Nothing
        CheckCellInFld = Me.CheckCellInFld(sheetId, r1, c1, r2, c2, oFld, tabStyle, oTab, bFlag1, bFlag2, fldList)

        ' When the overload finds no field, fldId and fldName keep whatever the caller passed in,
        ' so callers should check the Boolean result.
        If oFld IsNot Nothing Then
            fldId = oFld.fldId
            fldName = oFld.FldName
        End If
    End Function


    ''' <summary>
    ''' 关闭后步骤
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AfterClose()
        Dim bInTrans As Boolean
        Dim i, n As Integer

        Try
            ' KK is cached first because F_delLocalTabBykk and the directory path below both read
            ' m_sKk.
            Me.m_sKk = Me.KK
            ' Only a transaction opened here is committed here; if the caller already had one
            ' open, committing stays with the caller.
            bInTrans = m_oDbaLocal.inTrans
            If bInTrans = False Then
                m_oDbaLocal.BeginTrans()
            End If

            Dim sTabN As String
            ' The list starts with C_SQL_FIELD_CASE_Kk and then adds each table's LocalName,
            ' joined by C_STR_LINK_DOU; with tables A and B it becomes C_SQL_FIELD_CASE_Kk, A, B,
            ' which means three deletes.
            sTabN = C_SQL_FIELD_CASE_Kk

            n = m_oXlTabs.Count

            For i = 1 To n
                sTabN = sTabN & C_STR_LINK_DOU & m_oXlTabs.Item(i).LocalName
            Next
            Me.F_delLocalTabBykk(sTabN)


            If bInTrans = False Then
                If (m_oDbaLocal.inTrans) Then
                    m_oDbaLocal.CommitTrans()
                End If
            End If

        Catch ex As Exception
            ' Errors are swallowed after the rollback, so the directory cleanup below still runs.
            Me.m_oDbaLocal.RollbackTrans()
        End Try

        ' Removes this case's folder under the login work directory along with everything in it,
        ' whether or not the database step succeeded.
        If My.Computer.FileSystem.DirectoryExists(g_newConnState.loginInfo.workDir & C_STR_SLASH & Me.m_sKk) Then
            My.Computer.FileSystem.DeleteDirectory(g_newConnState.loginInfo.workDir & C_STR_SLASH & Me.m_sKk, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

    End Sub
    ''' <summary>
    ''' 删除案卷的某些表
    ''' </summary>
    ''' <param name="tabNames">表名 ,间隔</param>
    ''' <remarks></remarks>
    Private Sub F_delLocalTabBykk(ByVal tabNames As String)
        ' An empty list means there is nothing to delete.
        If Len(tabNames) = 0 Then Exit Sub

        Dim oParams As New cESParams
        Dim sTabN() As String
        Dim i As Integer

        ' Parameter 0 limits every delete to rows whose case key equals m_sKk; the same parameter
        ' object is reused for each table.
        oParams.SetText(0, C_SQL_FIELD_CASE_Kk, Me.m_sKk, False, False, Nothing)

        ' Tables are deleted in list order, one DeleteTable call per name.
        sTabN = Split(tabNames, C_STR_LINK_DOU)
        For i = 0 To UBound(sTabN)
            Me.m_oDbaLocal.DeleteTable(sTabN(i), oParams, Nothing, Nothing, Nothing)
        Next
    End Sub


    ''' <summary>
    ''' Public entry point; all the work is done in SetLock_.
    ''' </summary>
    Public Sub SetLock(ByVal lockFlds As String)
        Call SetLock_(lockFlds)
    End Sub

    ''' <summary>
    ''' 修改字段只读属性
    ''' </summary>
    ''' <param name="lockFlds">只读字段</param>
    ''' <remarks></remarks>
    Private Sub SetLock_(ByVal lockFlds As String)
        Dim i, k As Integer
        Dim oTab As XlTable
        Dim oFld As XlField
        Dim itemb As Boolean
        Dim bExisted As Boolean

        ' Wrapping in ";" lets every id, including the first and last, be matched as ";id;": "3;7"
        ' becomes ";3;7;", which matches id 7 but not id 73. An empty list matches nothing, so
        ' every field is unlocked.
        If Len(lockFlds) > 0 Then
            lockFlds = ";" & lockFlds & ";"
        End If

        For i = 1 To m_oXlTabs.Count
            oTab = m_oXlTabs.Item(i)
            For k = 1 To oTab.FieldNum
                itemb = False
                oFld = oTab.Field(k)
                bExisted = InStr(lockFlds, ";" & oFld.fldId & ";") > 0
                ' Every field in every table is reassigned, so fields missing from the list are
                ' unlocked again.
                oFld.isLock = bExisted

                ' The sheet range receives the lock flag, together with whether the table is in
                ' simple style.
                Call m_oOperator.SetXlItemProperty(oFld.sheetId, oFld.Rng.r1, oFld.Rng.r2, oFld.Rng.c1, oFld.Rng.c2, bExisted, oTab.Style = CESEnum_TabStyle.simple)
                ' Locking forces read-only unless the field is hidden; unlocking does not restore
                ' the earlier CtlType.
                If bExisted Then
                    If oFld.CtlType <> CESxlEnum_ctlType.eXlHidden Then
                        oFld.CtlType = CESxlEnum_ctlType.eXlReadOnly
                    End If
                End If
                oFld = Nothing
            Next
        Next
    End Sub


    ''' <summary>
    '''  设置字段为输入状态 只输入字段
    ''' </summary>
    ''' <param name="lockFlds">输入字段</param>
    ''' <param name="workSectionPromptStyle">工作环节设定</param>
    ''' <remarks></remarks>
    Private Sub SetWorkSectionPromptStyle_(ByVal lockFlds As String, ByVal workSectionPromptStyle As String, Optional ByVal flds As String = "")
        '只读的话, 就不设置
        If String.IsNullOrEmpty(workSectionPromptStyle) Then Exit Sub
        ' A read-only workbook gets no prompt formatting.
        If Me.IsReadonly = True Then Exit Sub
        Dim i, k As Integer
        Dim oTab As XlTable
        Dim oFld As XlField
        Dim itemb As Boolean
        Dim bExisted As Boolean
        '===============================================================================================

        If Len(lockFlds) > 0 Then
            ' Same ";id;" wrapping as SetLock_, so membership is tested the same way.
            lockFlds = ";" & lockFlds & ";"
        End If


        ' The setting is either a legacy triple of three numbers (condition, colour, font) or an
        ' XML string that is used as-is.
        Dim workSectionPromptStyleArr() As String = workSectionPromptStyle.Split(",")
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim conditionFormat As System.Xml.XmlElement = Nothing
        Dim cellFormat As System.Xml.XmlElement = Nothing
        Dim dataVtFormat As System.Xml.XmlElement = Nothing
        Dim condFormatXml As String = ""
        Dim dataVtFormatXml As String = ""
        If workSectionPromptStyleArr.Length = 3 AndAlso IsNumeric(workSectionPromptStyleArr(0)) AndAlso IsNumeric(workSectionPromptStyleArr(1)) AndAlso IsNumeric(workSectionPromptStyleArr(2)) Then
            '这块将原来的配置信息转成新的xml格式的配置信息，单独对几个特殊的处理吧
            If workSectionPromptStyleArr(0) <> "1" OrElse (workSectionPromptStyleArr(1) <> "0" OrElse workSectionPromptStyleArr(2) <> "0") Then
                ' Built unless the triple is exactly 1,0,0; that value leaves conditionFormat
                ' Nothing, so the method exits at the check below.
                conditionFormat = xmlDoc.CreateElement("conditionFormat")
                dataVtFormat = xmlDoc.CreateElement("dataValidationFormat")
                dataVtFormat.SetAttribute("cfid", "1")
                conditionFormat.AppendChild(dataVtFormat)
                Dim fontCellFormat, cellFormats As System.Xml.XmlElement
                ' A first value of "2" skips the per-status colours. Otherwise four cellFormat
                ' elements are made, one each for rBackColor, wBackColor, roBackColor and
                ' disabledBackColor, all carrying the condition value and the colour.
                If workSectionPromptStyleArr(0) <> "2" Then
                    cellFormats = xmlDoc.CreateElement("cellFormats")
                    dataVtFormat.AppendChild(cellFormats)
                    For m As Integer = 0 To 3
                        cellFormat = xmlDoc.CreateElement("cellFormat")
                        cellFormat.SetAttribute("cellStatus", IIf(m = 0, "rBackColor", IIf(m = 1, "wBackColor", IIf(m = 2, "roBackColor", "disabledBackColor"))))
                        cellFormat.SetAttribute("conditionStatus", workSectionPromptStyleArr(0))
                        ' The type attribute is 2 for conditions 1 and 5, 4 for condition 3, and
                        ' left off for any other value.
                        If workSectionPromptStyleArr(0) = "1" OrElse workSectionPromptStyleArr(0) = "5" Then
                            '为1 设置值时对应背景色或者数据有效性校验时对应背景色
                            cellFormat.SetAttribute("type", "2")
                        ElseIf workSectionPromptStyleArr(0) = "3" Then
                            cellFormat.SetAttribute("type", "4")
                        End If
                        cellFormat.SetAttribute("color", workSectionPromptStyleArr(1))
                        cellFormats.AppendChild(cellFormat)
                    Next
                End If
                ' A non-zero colour either rewrites the colour on the four existing children or,
                ' when step 172 was skipped, creates four cellFormat elements that hold only a
                ' colour. For example "2,255,0" gives four cellFormat elements with color 255 and
                ' no condition.
                If workSectionPromptStyleArr(1) <> "0" Then
                    If cellFormats Is Nothing Then '如果未设置过背景色，则再创建一级
                        cellFormats = xmlDoc.CreateElement("cellFormats")
                        dataVtFormat.AppendChild(cellFormats)
                        For m As Integer = 0 To 3
                            cellFormat = xmlDoc.CreateElement("cellFormat")
                            cellFormat.SetAttribute("color", workSectionPromptStyleArr(1))
                            cellFormats.AppendChild(cellFormat)
                            cellFormat = Nothing
                        Next
                    Else
                        For m As Integer = 0 To 3
                            cellFormat = CType(cellFormats.ChildNodes.Item(m), System.Xml.XmlElement)
                            cellFormat.SetAttribute("color", workSectionPromptStyleArr(1))
                        Next
                    End If
                End If
                ' A non-zero third value adds a fontCellFormat element holding it in the sc
                ' attribute.
                If workSectionPromptStyleArr(2) <> "0" Then
                    fontCellFormat = xmlDoc.CreateElement("fontCellFormat")
                    fontCellFormat.SetAttribute("sc", workSectionPromptStyleArr(2))
                    dataVtFormat.AppendChild(fontCellFormat)
                End If
            End If
        Else
            '原配置即为xml串
            xmlDoc.LoadXml(workSectionPromptStyle)
            ' Any setting that is not a numeric triple is parsed as XML; malformed XML throws from
            ' LoadXml, which is not caught here.
            conditionFormat = xmlDoc.DocumentElement
        End If
        If conditionFormat Is Nothing Then Exit Sub

        ' These XPaths are absolute and expect a conditionFormat root. dataValidationFormat is
        ' later applied to unlocked fields, and escapeCellFormat with cfid=1 to locked ones; the
        ' legacy conversion never builds an escapeCellFormat.
        If conditionFormat.SelectSingleNode("/conditionFormat/dataValidationFormat") Is Nothing Then
            condFormatXml = ""
        Else
            condFormatXml = conditionFormat.SelectSingleNode("/conditionFormat/dataValidationFormat").OuterXml
        End If
        If conditionFormat.SelectSingleNode("/conditionFormat/escapeCellFormat[@cfid=1]") Is Nothing Then
            dataVtFormatXml = ""
        Else
            dataVtFormatXml = conditionFormat.SelectSingleNode("/conditionFormat/escapeCellFormat[@cfid=1]").OuterXml
        End If
        '===============================================================================================
        For i = 1 To m_oXlTabs.Count
            oTab = m_oXlTabs.Item(i)
            For k = 1 To oTab.FieldNum

                itemb = False
                oFld = oTab.Field(k)
                ' A non-empty flds restricts the pass to the field ids it lists, separated by
                ' C_STR_LINK_DOU.
                If Not String.IsNullOrEmpty(flds) AndAlso Not PubFunc.ItemExists(oFld.fldId, flds, C_STR_LINK_DOU) Then
                    '不包含的字段跳过
                    Continue For
                End If
                bExisted = InStr(lockFlds, ";" & oFld.fldId & ";") > 0
                ' Fields that are neither in lockFlds nor marked lockeFormulaDone get the
                ' condition format; all others get the escape format, and only when that format
                ' exists.
                If Not bExisted AndAlso Not oFld.lockeFormulaDone Then '非锁定情况下才进行设置
                    If Not String.IsNullOrEmpty(condFormatXml) Then
                        Call m_oOperator.SetCellConditionFormat(oFld.sheetId, oFld.Rng.r1, oFld.Rng.r2, oFld.Rng.c1, oFld.Rng.c2, condFormatXml, oTab.Style = CESEnum_TabStyle.simple)
                    End If
                Else
                    If Not String.IsNullOrEmpty(dataVtFormatXml) Then
                        Call m_oOperator.SetCellConditionFormat(oFld.sheetId, oFld.Rng.r1, oFld.Rng.r2, oFld.Rng.c1, oFld.Rng.c2, dataVtFormatXml, oTab.Style = CESEnum_TabStyle.simple)
                    End If
                End If
                oFld = Nothing
            Next
        Next

    End Sub


    '设置字段隐藏-----------
    Private Sub SetHidden_(ByVal flds As String)
        Dim vTabFlds() As String
        Dim vTabFld() As String
        Dim i As Integer
        Dim sTabN As String
        Dim sFldn As String
        Dim oXlTab As XlTable
        Dim oXlFld As XlField

        ' Each entry is a table name and field names joined by C_STR_LINK_DOU.
        vTabFlds = Split(flds, C_STR_LINK_FENGE)

        For i = 0 To UBound(vTabFlds)
            vTabFld = Split(vTabFlds(i), C_STR_LINK_DOU)

            ' Tables and fields are looked up by name with a C_STR_SLASH prefix.
            sTabN = C_STR_SLASH & vTabFld(0)
            oXlTab = Me.m_oXlTabs.Item(sTabN)
            vTabFld = Split(vTabFld(1), C_STR_LINK_FENGE)

            Dim j As Integer
            For j = 0 To UBound(vTabFld)
                sFldn = C_STR_SLASH & vTabFld(j)

                oXlFld = oXlTab.Item(sFldn)
                oXlFld.isHidden = True

                ' Applies the sheet-side change for the field's range; the field is then flagged
                ' hidden and its control type set to eXlHidden.
                Call m_oOperator.SetXlItemProperty(oXlFld.sheetId, oXlFld.Rng.r1, oXlFld.Rng.r2, oXlFld.Rng.c1, oXlFld.Rng.c2, oXlTab.Style = CESEnum_TabStyle.simple)
                oXlFld.CtlType = CESxlEnum_ctlType.eXlHidden
                ' Photo fields are also added by bare name to m_sHiddenFlds, joined with
                ' C_STR_LINK_DOU.
                If oXlFld.BaseType = CESEnum_BaseType.Photo Then
                    PubFunc.AppItemToList(vTabFld(j), Me.m_sHiddenFlds, C_STR_LINK_DOU, False)
                End If

                oXlFld = Nothing
            Next
        Next
    End Sub

    ''' <summary>
    ''' 清空指定字段的栏位条码
    ''' </summary>
    ''' <param name="flds">字段列表(格式：表名:字段名,字段名,......;表名:字段名,字段名,......)</param>
    ''' <remarks></remarks>
    Private Sub ClrBarCodes(ByVal flds As String, Optional ByVal manualFill As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing)
        Dim tabDispName As String
        Dim fldArrs() As String
        Dim fld As XlField
        Dim tb As XlTable
        Dim fldCount As Integer

        Dim tmpFields As String
        Dim arrFields() As String
        Dim bEventDisabled As Boolean = False

        ' Entries look like "table:fld,fld", separated by ";", as in the summary; the table is
        ' looked up by the part before ":".
        arrFields = Split(flds, ";")
        Dim TabNum As Integer = UBound(arrFields)

        Try
            ' Sheet events stay off while cells are cleared. Finally re-enables them only when
            ' this call was the one that disabled them.
            bEventDisabled = Me.DisableEvent()

            For i As Integer = 0 To TabNum
                tabDispName = Split(arrFields(i), ":")(0)
                tmpFields = Split(arrFields(i), ":")(1)
                ' Table names that do not resolve are skipped.
                tb = m_oXlTabs.Item(tabDispName)
                If Not tb Is Nothing Then
                    fldArrs = Split(tmpFields, ",")
                    fldCount = UBound(fldArrs)
                    tmpFields = ""

                    Dim bLimitInTab As Boolean = False
                    ' In manual-fill mode, each field's range is clipped only when
                    ' Rule_rngInDestTab_ places rngLimit in this table.
                    If manualFill Then
                        bLimitInTab = Me.Rule_rngInDestTab_(rngLimit, tb)
                    End If

                    For n As Integer = 0 To fldCount

                        ' Anything after "|" in a field entry is dropped before the lookup.
                        If fldArrs(n).Contains("|") Then
                            fldArrs(n) = Split(fldArrs(n), "|")(0)
                        End If

                        fld = tb(fldArrs(n))


                        If Not fld Is Nothing Then
                            ' The range is cloned so that clipping never changes the field's
                            ' stored range.
                            Dim rngThisField As XlRng = fld.Rng.Clone
                            If bLimitInTab = True AndAlso rngThisField.sheetIdx = rngLimit.sheetIdx Then
                                ' Row-oriented fields keep their columns and clip only rows: a
                                ' field on rows 5–20 with a limit on rows 8–10 clears rows 8–10. A
                                ' limit that does not overlap, or that sits on another sheet,
                                ' leaves the whole range to be cleared.
                                If tb.Style = CESEnum_TabStyle.XlTableStyle_Row OrElse (tb.Style = CESEnum_TabStyle.XlTableStyle_Multi AndAlso fld.headMark = 1) Then
                                    If rngLimit.r2 >= rngThisField.r1 AndAlso rngLimit.r1 <= rngThisField.r2 Then
                                        rngThisField.r1 = Max(rngLimit.r1, rngThisField.r1)
                                        rngThisField.r2 = Min(rngLimit.r2, rngThisField.r2)
                                    End If
                                ElseIf tb.Style = CESEnum_TabStyle.XlTableStyle_Col OrElse (tb.Style = CESEnum_TabStyle.XlTableStyle_Multi AndAlso fld.headMark = 2) Then
                                    ' Column-oriented fields are clipped in the same way, but on
                                    ' columns only.
                                    If rngLimit.c2 >= rngThisField.c1 AndAlso rngLimit.c1 <= rngThisField.c2 Then
                                        rngThisField.c1 = Max(rngLimit.c1, rngThisField.c1)
                                        rngThisField.c2 = Min(rngLimit.c2, rngThisField.c2)
                                    End If
                                ElseIf tb.Style = CESEnum_TabStyle.XlTableStyle_Multi AndAlso fld.headMark = 0 Then
                                    ' Fields in a multi-style table with headMark 0 are clipped on
                                    ' both axes, and only when the ranges overlap on both.
                                    If rngLimit.r2 >= rngThisField.r1 AndAlso rngLimit.r1 <= rngThisField.r2 AndAlso rngLimit.c2 >= rngThisField.c1 AndAlso rngLimit.c1 <= rngThisField.c2 Then
                                        rngThisField.r1 = Max(rngLimit.r1, rngThisField.r1)
                                        rngThisField.r2 = Min(rngLimit.r2, rngThisField.r2)
                                        rngThisField.c1 = Max(rngLimit.c1, rngThisField.c1)
                                        rngThisField.c2 = Min(rngLimit.c2, rngThisField.c2)
                                    End If
                                End If
                            End If
                            ' Only cell values are cleared; the field objects are left unchanged.
                            m_oOperator.ClearRngVal(rngThisField.sheetIdx, rngThisField.r1, rngThisField.r2, rngThisField.c1, rngThisField.c2)
                        End If
                    Next
                End If
            Next


        Catch ex As Exception
        Finally
            If bEventDisabled = True Then
                Me.EnableEvent()
            End If
        End Try

    End Sub
End Class
