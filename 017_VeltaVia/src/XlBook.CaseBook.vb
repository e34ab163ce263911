' Checks that a workbook's required fields are filled and restores saved cell formats when a sheet
' is shown. ValidNotNull_ walks every table and sends each required field either to
' ValidNotNull_1_, which counts NULL rows in the local table, or to ValidNotNull_n_, which lists
' the empty cells of a detail table. Both helpers append to two ByRef strings owned by the caller,
' and a field-specific prompt stops the scan at once. The result is stored in m_err during batch
' import or shown in Excel, and then the first visible, unlocked empty field is selected.
' Show_Format_ applies the formats stored in the local ESFORMAT table once and then deletes them.
' Option Compare Text makes string comparisons case-insensitive.
Option Compare Text

Imports ESBasic
Imports ESBasic.Constants
Imports ESBasic.Helpers
Imports CommonView

Partial Friend Class XlCaseBook
    Inherits VeltaVia.XlBook

#Region "字段定义"
#End Region

#Region "私有子特定"

#Region "数据有效性验证部分"
    ''' <summary>
    ''' 判断用户的必填项是否已输入，缺失的给出提示并放在消息栏中，然后跳转到第一个缺失位置处
    ''' </summary>
    Private Function ValidNotNull_(Optional ByVal inBatchImport As Boolean = False) As Boolean
        Dim bValid As Boolean, iSid As Integer, j As Integer, iFirstCol As Integer
        Dim oFld As XlField, t As XlTable
        Dim sDtlErr As String, sTmp As String
        Dim sNullNotInDB As String
        Dim sErr As String = ""
        Dim sMsg As String

        sDtlErr = ""    '明细表填写缺失信息
        sNullNotInDB = ""

        Dim firstEmptyFld As XlField = Nothing

        Try
            bValid = True
            ' sMsg collects missing field names for one table and is reset for each table, while
            ' sErr gathers prompts across all tables and ends the scan once it holds text.
            For Each t In m_oXlTabs
                sMsg = ""
                iSid = t.SheetId
                ' A required table is first checked as a whole; when that check fails, its
                ' per-field checks are skipped and only a region message is queued in
                ' sNullNotInDB.
                If t.Required AndAlso Not Me.ValidNotNull_DetailTable(t) Then
                    bValid = False
                    sTmp = RngAddress(t.Rng.r1, t.Rng.c1, t.Rng.r2, t.Rng.c2)
                    sTmp = m_oOperator.Sheets(iSid) & "【" & t.TabName & "】在区域" & sTmp & "填写不完整,请全部选中此区域点清除!"
                    If sNullNotInDB = "" Then
                        sNullNotInDB = sTmp
                    Else
                        sNullNotInDB += vbCrLf + sTmp
                    End If
                Else
                    iFirstCol = t.FieldNum
                    For j = 1 To iFirstCol
                        oFld = t(j)
                        If oFld.notNull Then
                            '常规项
                            If t.Style = CESEnum_TabStyle.simple Or Len(oFld.notNullPrompt) > 0 Then
                                If Not ValidNotNull_1_(t, t(j), sErr, sMsg) Then
                                    bValid = False
                                    ' A hidden or locked field is never remembered for selection;
                                    ' the first field that qualifies wins.
                                    If firstEmptyFld Is Nothing And Not m_oOperator.IsRngHidden(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, oFld.Rng.r2, oFld.Rng.c2) And Not oFld.isLock Then
                                        firstEmptyFld = t(j)
                                    End If
                                End If
                            Else
                                '明细表只必填一个字段的情况
                                If Not ValidNotNull_n_(t, t(j), sErr, sMsg) Then
                                    bValid = False
                                    If firstEmptyFld Is Nothing And Not m_oOperator.IsRngHidden(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, oFld.Rng.r2, oFld.Rng.c2) And Not oFld.isLock Then
                                        firstEmptyFld = t(j)
                                    End If
                                End If
                            End If
                            ' A non-empty sErr means a field prompt was added, so scanning stops
                            ' here and that prompt alone is reported.
                            If Not bValid And Len(sErr) > 0 Then GoTo ShowResult
                        End If
                        oFld = Nothing
                    Next
                    ' The missing field names for this table are wrapped with the sheet name using
                    ' resource templates 28609 and 28610.
                    If Not bValid And Len(sMsg) > 0 Then
                        If Len(sDtlErr) > 0 Then
                            sDtlErr = sDtlErr + vbCrLf
                        End If
                        sDtlErr &= GetErrMsg(LoadResString(28609), m_oOperator.Sheets(iSid)) & vbCrLf & GetErrMsg(LoadResString(28610), sMsg)
                    End If
                End If
            Next
ShowResult:
            If Not bValid Then
                ' sErr replaces any collected detail text; otherwise the region messages from
                ' required tables are appended after a header and resource string 28626.
                If Len(sErr) > 0 Then
                    sDtlErr = sErr
                ElseIf Not String.IsNullOrEmpty(sNullNotInDB) Then
                    sDtlErr = sDtlErr & vbCrLf & "必填项如下:" & vbCrLf & sNullNotInDB & vbCrLf & LoadResString(28626)
                End If
                ' During batch import the message goes to m_err instead of a message box, so no
                ' dialog interrupts the run.
                If inBatchImport Then
                    Me.m_err.SetError(sDtlErr)
                Else
                    Me.EchoMsgInExcel(sDtlErr, MessageBoxIcon.Exclamation)
                End If
                If firstEmptyFld IsNot Nothing Then
                    m_oOperator.SelectRange(firstEmptyFld.sheetId, firstEmptyFld.Rng.r1, firstEmptyFld.Rng.c1, firstEmptyFld.Rng.r2, firstEmptyFld.Rng.c2)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            ' On an exception the error is recorded and execution falls through, so the function
            ' returns the Boolean default, False.
            Me.m_err.SetError(ex, -1)
        End Try
    End Function

    ''' <summary>
    ''' 常规项可能是没数据，也可能是明细表字段为单个的必填项，但必填项未填当成空处理。
    ''' </summary>
    Private Function ValidNotNull_1_(ByRef t As XlTable, ByRef fld As XlField, ByRef msg As String, ByRef fldMsg As String) As Boolean
        Dim sql As String, r As CLDBCommon.IESRecordset = Nothing

        Try
            ' m_sKk follows the table name directly. The #_ALIAS placeholder is then replaced
            ' case-insensitively by the field's column name at every occurrence (start 1, count
            ' -1).
            sql = "Select Count(*) From " + t.LocalName + " " + m_sKk + " "
            sql += " WHERE #_ALIAS IS NULL"
            sql = Replace(sql, "#_ALIAS", fld.LocalName, 1, -1, vbTextCompare)
            r = m_oDbaLocal.ExecQuery(sql, Nothing, Nothing)
            ' The field is valid only when no row is NULL; a failed query also counts as invalid
            ' and still produces a message below.
            ValidNotNull_1_ = (r.fields(0, 0) = 0)
        Catch ex As Exception
            ValidNotNull_1_ = False
        Finally
            If r IsNot Nothing Then r.Dispose()
        End Try

        If ValidNotNull_1_ Then
            Return True
        End If

        ' A field with its own prompt writes to msg, which is the caller's sErr and stops the
        ' scan; otherwise the field name and its range address go to fldMsg with a trailing comma.
        If _
            Len(fld.notNullPrompt) > 0 Then
            If Len(msg) > 0 Then
                msg = msg & vbCrLf
            End If
            msg = msg & fld.notNullPrompt
        Else
            If Len(fldMsg) > 0 Then
                fldMsg = fldMsg & vbCrLf
            End If
            fldMsg &= fld.FldName & "(位于" & RngAddress(fld.Rng.r1, fld.Rng.c1, fld.Rng.r2, fld.Rng.c2) & "),"
        End If
    End Function

    Private Function ValidNotNull_n_(ByRef t As XlTable, ByRef fld As XlField, ByRef msg As String, ByRef fldMsg As String) As Boolean
        Dim sql As String, r As CLDBCommon.IESRecordset = Nothing, sTmp As String

        Try
            '检查过程：进行无数据检查（按行、列检查，返回完全空行，空白字段则定位到同行、列的第一个空行处）
            Dim isErr As Boolean, strTableName As String
            ' isErr stays True while the row or column count check passes and the local table is
            ' queried; a failed count check sets it False and switches to the session-prefixed
            ' table on a new connection.
            isErr = True
            strTableName = t.LocalName
            '对于按行、列明细表，先比较数据行(列)数
            If t.Style = CESEnum_TabStyle.byRow OrElse t.Style = CESEnum_TabStyle.byCol Then
                If Not Me.CheckDetailTableDataNum(t) Then
                    isErr = False
                    strTableName = "SEID" & gModule.g_newConnState.loginInfo.sesId & "_" & t.LocalName
                End If
            End If
            '再比较填写内容
            sTmp = ""
            ' Non-cross tables wrap the column in first(xx.…) and select SEID and KK; cross tables
            ' compare xx.column directly and also select XX.
            If t.Style <> CESEnum_TabStyle.cross Then
                sql = "SELECT SEID, KK FROM " & strTableName & " " & m_sKk & " WHERE 1=1"
                ' When the count check has failed, TChar fields are matched against '' and every
                ' other base type against null.
                If isErr = False Then
                    If fld.BaseType = CESEnum_BaseType.TVarcharArr Then
                        '多值
                        sql &= " and first(xx.#_ALIAS)=null "
                    ElseIf fld.BaseType = CESEnum_BaseType.TChar Then
                        '单值
                        sql &= " and first(xx.#_ALIAS)='' "
                    Else
                        '非字符
                        sql &= " and first(xx.#_ALIAS)=null "
                    End If
                Else
                    ' When the count check has passed, the local table is searched for rows whose
                    ' column compares <> null.
                    sql &= " and first(xx.#_ALIAS)<>null "
                End If
            Else
                sql = "SELECT SEID, XX, KK FROM " & strTableName & " " & m_sKk & " WHERE 1=1"
                If isErr = False Then
                    If fld.BaseType = CESEnum_BaseType.TVarcharArr Then
                        '多值
                        sql &= " and xx.#_ALIAS=null "
                    ElseIf fld.BaseType = CESEnum_BaseType.TChar Then
                        '单值
                        sql &= " and xx.#_ALIAS='' "
                    Else
                        '非字符
                        sql &= " and xx.#_ALIAS=null "
                    End If

                Else
                    sql &= " and xx.#_ALIAS<>null "
                End If
            End If
            sql = Replace(sql, "#_ALIAS", fld.LocalName, 1, -1, vbTextCompare)
            If isErr = False Then
                Dim mdba As CLDBCommon.IDBAccessor = DBHelper.CreateDba(gModule.g_newConnState)
                r = mdba.ExecQuery(sql, Nothing, Nothing)
            Else
                r = m_oDbaLocal.ExecQuery(sql, Nothing, Nothing)
            End If
            ' Any returned row means the field fails; zero rows means it passes.
            If r.rowCount = 0 Then
                ValidNotNull_n_ = True
                Return True
            End If
            ' When the field has a prompt, only the prompt is added and the function exits with
            ' the default False.
            If Len(fld.notNullPrompt) > 0 Then
                If Len(msg) > 0 Then
                    msg = msg & vbCrLf
                End If
                msg = msg & fld.notNullPrompt
                Exit Function
            End If
            Do Until r.eof
                If Len(sTmp) > 0 Then
                    sTmp = sTmp & ","
                End If
                Dim seidDelthVal As Integer
                ' The value read, minus one, is an offset from the field's first cell. For
                ' example, a byRow field at r1=5, c1=3 with a value of 3 gives offset 2 and the
                ' address RngAddress(7, 3, 0, 0).
                seidDelthVal = r.fields(0, 1) - 1
                Dim idx As Integer
                ' For cross tables the same offset is added to the column as well, so the reported
                ' cell moves along the diagonal.
                If t.Style = CESEnum_TabStyle.cross Then
                    idx = r.fields(0, 1) - 1
                End If
                If t.Style = CESEnum_TabStyle.byRow Then
                    sTmp = sTmp & RngAddress(fld.Rng.r1 + seidDelthVal, fld.Rng.c1, 0, 0)
                ElseIf t.Style = CESEnum_TabStyle.byCol Then
                    sTmp = sTmp & RngAddress(fld.Rng.r1, fld.Rng.c1 + seidDelthVal, 0, 0)
                Else
                    '交叉表需要计算数据行号，与SEID相关的是第几个空行，与位置相关的是第几行
                    sTmp = sTmp & RngAddress(fld.Rng.r1 + seidDelthVal, fld.Rng.c1 + idx, 0, 0)
                End If
                r.MoveNext()
            Loop
            ' The cell addresses are joined with commas after the field name, and the function
            ' then ends, returning False.
            If Len(fldMsg) > 0 Then
                fldMsg = fldMsg & vbCrLf
            End If
            fldMsg &= fld.FldName & "(位于" & sTmp & "),"
        Catch ex As Exception
            ' Errors pass up to ValidNotNull_, whose handler records them; the Finally block still
            ' disposes the recordset.
            Throw
        Finally
            If Not r Is Nothing Then
                r.Dispose()
            End If
        End Try
    End Function
#End Region

    ''' <summary>
    ''' 工作表进入事件中恢复控件状态
    ''' </summary>
    Private Function Show_Format_(Optional ByVal onFstShow As Boolean = False) As Boolean
        Dim pm As New CLDBCommon.cESParams
        Dim r As CLDBCommon.IESRecordset, iSid As Integer, fldId As Integer
        Dim iRow As Integer, iCol As Integer, sFmt As String
        Dim t As XlTable, fld As VeltaVia.XlField

        ' The parameter binds m_sKk as :0 against the #_SEUSER column, so only this key's stored
        ' formats are read here and deleted afterwards.
        pm.SetText(0, "#_SEUSER", m_sKk, False, False, Nothing)
        r = m_oDbaLocal.ExecQuery("SELECT * FROM ESFORMAT WHERE #_SEUSER=:0", pm, Nothing)
        Using r
            If r.eof Then
                Show_Format_ = True
                Exit Function
            End If
            Do Until r.eof
                iSid = CInt(r.fields("#_EBSHEETID"))
                iRow = CInt(r.fields("ROWID"))
                iCol = CInt(r.fields("COLID"))
                fldId = CInt(r.fields("FLD"))
                sFmt = CStr(r.fields("ECS"))
                ' Rows with a zero field id, an empty format string, or a field id not found in
                ' m_oXlTabs are skipped.
                If fldId <> 0 Then
                    If sFmt <> "" Then
                        fld = m_oXlTabs.GetFld(fldId)
                        If Not fld Is Nothing Then
                            '判法不执行恢复字段积累与横向（或纵向）位置的状态
                            If onFstShow Then
                                t = fld.Parent
                                If t.Style = CESEnum_TabStyle.simple Then
                                    iRow = fld.Rng.r1
                                    iCol = fld.Rng.c1
                                End If
                            End If
                            m_oOperator.SetCellFormat(iSid, iRow, iCol, sFmt)
                        End If
                    End If
                End If
                r.MoveNext()
            Loop
            ' The delete uses the same parameter and removes this key's ESFORMAT rows, so each
            ' stored format is applied once.
            m_oDbaLocal.DeleteTable("ESFORMAT", pm, Nothing, Nothing, Nothing)
        End Using
        Return True
    End Function
#End Region

#Region "公共子过程"

    ''' <summary>
    ''' Public entry point that forwards onFstShow to Show_Pic_ and passes False for its other two
    ''' flags.
    ''' </summary>
    Public Function ShowPic(Optional ByVal onFstShow As Boolean = False) As Boolean
        Return Me.Show_Pic_(onFstShow, False, False)
    End Function

#End Region

End Class
