' Supports one workbook class by moving case data between the sheet, the local database reached
' through m_oDbaLocal and the clipboard, with m_sKk as the current record's KK value in every
' statement. One routine writes a value array into a local table and records attachment
' references. Another copies fields marked NoClear from a previous workbook into the current one
' within a single transaction. Others redisplay a table in a new order, detect manual-approval
' rules, paste clipboard values while book protection is lifted, and decide on and read values for
' configured auto-save fields. Option Compare Text makes the string comparisons here, InStr,
' InStrRev and Replace case-insensitive.
Option Compare Text

Imports CLDBCommon
Imports gLib.gModule
Imports ESMbCore12.ESMbCore

Partial Friend Class XlCaseBook
    Inherits XlBook

    '@desc：添加一个方法，FillFld_insIntoLocalDB_，从FillFld_insIntoLocalDB方法中拷贝
    Private Sub FillFld_insIntoLocalDB_(ByRef t As XlTable, ByRef arrFlds() As String, ByRef arrV As Object, ByVal rn As Integer, Optional ByVal cn As Integer = 0)
        '@desc:若rn/cn=0,默认等于1
        If rn = 0 Then
            ' A zero start row or column means 1, so with rn = 0 the inserted rows are numbered 1,
            ' 2, 3 and so on.
            rn = 1
        End If
        If cn = 0 Then
            cn = 1
        End If

        Dim i As Integer
        Dim k As Integer
        Dim jCnt As Integer
        Dim iCnt As Integer
        Dim iFldCount As Integer
        Dim v As Object
        Dim s As String
        Dim sPathRef As String, sFldN As String
        Dim f As XlField
        Dim params As cESParams
        Dim rsTmp As cESParams
        '清除原来所有缓存数据
        iCnt = UBound(arrFlds)
        ' A one-dimensional arrV is read as arrV(k) for every field, so each field in that row
        ' gets the same value; a two-dimensional arrV is read as arrV(i, k), with fields in the
        ' first dimension and rows in the second.
        jCnt = arrV.Rank
        ' Despite its name, this is the upper bound of the row dimension: for arrV(0 To 2, 0 To
        ' 4), jCnt is 2 and iFldCount is 4, giving five rows numbered rn to rn + 4.
        iFldCount = UBound(arrV, jCnt)
        params = New cESParams
        s = t.LocalName

        rsTmp = New cESParams
        rsTmp.SetText(0, "KK", m_sKk, False, False, Nothing)
        ' Deletes every existing row of the table whose KK equals m_sKk before inserting, so the
        ' routine replaces that record's rows instead of appending to them.
        m_oDbaLocal.DeleteTable(s, rsTmp, Nothing, Nothing, Nothing)
        Dim sPath As String
        sPath = ""
        '插入数据
        For k = 0 To iFldCount
            ' Positions 0 and 1 hold KK and the row number, field values take positions i + 2, and
            ' the cross-style direction takes iCnt + 3, just past the last field; the same params
            ' object is refilled for each row.
            params.SetText(0, "KK", m_sKk, False, False, Nothing)
            params.SetInt(1, "rn", rn + k, False, Nothing)
            For i = 0 To iCnt
                sFldN = arrFlds(i)
                f = t.Fld(sFldN)
                If f Is Nothing Then
                    ' An unknown field name aborts the fill after the delete above and before
                    ' InsertTable runs.
                    Err.Raise(-1, , ResourceControl.LoadResString(CStr(28611)))
                End If
                If jCnt = 1 Then
                    v = arrV(k)
                Else
                    v = arrV(i, k)
                End If
                '多媒体替换为本地的图片路径
                If f.BaseType = CESEnum_BaseType.picture Then
                    ' An empty or Nothing value writes no reference row, and the value is passed
                    ' on unchanged.
                    If Not String.IsNullOrEmpty(CStr(v)) Then
                        sPathRef = g_oEMnew.picToLocal(CStr(v), 1)
                        sPath = ""
                        If sPathRef <> "" Then
                            ' Keeps the text from the last backslash onward, backslash included:
                            ' for "C:\a\b.jpg" InStrRev gives 5, and Right takes 10 - 5 + 1 = 6
                            ' characters, giving "\b.jpg"; with no backslash, the whole string is
                            ' kept.
                            sPath = Microsoft.VisualBasic.Right(sPathRef, Len(sPathRef) - InStrRev(sPathRef, "\") + 1)
                        End If
                        Dim strSql As String
                        strSql = " insert into ES_AttachRef(AttachmentUID,TabUID,KK,rn,FldUID,sheetUID) values("


                        ' Each text value has its single quotes doubled and is wrapped in
                        ' quotedStr, so the value stays a single SQL literal.
                        strSql = strSql & quotedStr & "" & Replace(m_sKk, "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(CStr(v), "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(sPath, "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(sPathRef, "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & f.fldId & quotedStr & ","
                        strSql = strSql & quotedStr & "" & f.sheetId & quotedStr & ")"
                        m_oDbaLocal.ExecSql(strSql, Nothing, Nothing, False, Nothing)
                        ' When no local copy path came back, the field value is cleared, so the
                        ' column is stored empty while the reference row is still written.
                        If sPathRef = "" Then
                            v = Nothing
                        End If
                    End If
                End If
                If f.BaseType = CESEnum_BaseType.att Then
                    If Not String.IsNullOrEmpty(CStr(v)) Then
                        sPathRef = g_oEMnew.picToLocal(CStr(v), 2)
                        Dim sName As String, sExt As String, i1 As Integer
                        sName = ""
                        sExt = sPathRef
                        ' InStrRev returns 0 when there is no dot, and then Mid(sPathRef, 1) keeps
                        ' the whole path; for "x\file.docx" the dot is at 7, and sExt becomes
                        ' "docx".
                        i1 = InStrRev(sPathRef, ".")
                        If i1 >= 0 And i1 < Len(sPathRef) Then
                            sExt = Mid(sPathRef, i1 + 1)
                        End If
                        MapPath_(sPathRef, sPath, sName)
                        ' If the original value occurs in sExt, that value and one more character
                        ' are cut from the front: v "abc" with sExt "abc.pdf" leaves "pdf".
                        If InStrRev(sExt, v) > 0 Then
                            sExt = Mid(sExt, Len(v) + 2)
                        End If

                        Dim strSql As String
                        strSql = "insert into ES_AttachRef(AttachmentUID,TabUID,KK,rn,FldUID,sheetUID,ext,FileName) values("

                        strSql = strSql & quotedStr & "" & Replace(m_sKk, "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(CStr(v), "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(sPath, "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(sPathRef, "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & f.fldId & quotedStr & ","
                        ' Attachment rows take the operator's active sheet id, while picture rows
                        ' above take the field's own sheetId.
                        strSql = strSql & quotedStr & "" & m_oOperator.ActiveSheetId & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(sExt, "'", "''") & quotedStr & ","
                        strSql = strSql & quotedStr & "" & Replace(sName, "'", "''") & quotedStr & ")"
                        m_oDbaLocal.ExecSql(strSql, Nothing, Nothing, False, Nothing)
                    End If
                End If
                ' Every field is added to the row, including picture and attachment fields, with
                ' the column type mapped from the field's base type by DbType_.
                DBHelper.SetCol(params, sFldN, v, DbType_(f.BaseType), False, Nothing, False, i + 2)
            Next

            '@desp 转置表需要增加列。
            If t.Style = CESEnum_TabStyle.cross Then
                ' Cross-style tables get the same direction value cn in every row.
                params.SetInt(iCnt + 3, "dir", cn, False, Nothing)
            End If
        Next

        ' All rows built above are handed to a single insert after the loop.
        m_oDbaLocal.InsertTable(s, params, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' 拷贝上期工作簿的一些说明
    ''' </summary>
    Public Function CopyFromLastBook(ByRef lastBook As XlCaseBook, ByRef changedFlds As String) As Boolean
        ' Maps a table's local name to its list of changed field names; it is filled from
        ' changedFlds and then extended with each table's copied fields.
        Dim changedFldsHash As New Dictionary(Of String, String), i As Integer, b() As String
        Dim sql As String, rs As IESRecordset = Nothing, t As XlTable
        Dim strFlds As String, strFlds_Hd As String
        Dim strDiMiaoFlds As String, strBiaoShenFlds As String, strTuPianFlds As String
        Dim sKK_last As String
        Dim jCnt As Integer
        Dim trck As Boolean

        strDiMiaoFlds = ""
        strBiaoShenFlds = ""
        strTuPianFlds = ""


        trck = False

        Try
            If Len(changedFlds) > 0 Then
                ' changedFlds holds entries separated by g_sPars, each split by g_sPar into table
                ' name and field list; a duplicate table name or an entry without g_sPar throws,
                ' which the Catch turns into False.
                b = Split(changedFlds, g_sPars)
                For i = 0 To UBound(b)
                    changedFldsHash.Add(Split(b(i), g_sPar)(0), Split(b(i), g_sPar)(1))
                Next
            End If

            sKK_last = lastBook.KK
            ' The old and new KK values have single quotes doubled because they are pasted into
            ' SQL literals below.
            Dim sKK_lastSql As String = Replace(sKK_last, "'", "''")
            Dim sKK_curSql As String = Replace(m_sKk, "'", "''")


            ' A transaction is begun, committed or rolled back here only if none was open on
            ' entry; otherwise the caller's transaction covers these statements.
            trck = m_oDbaLocal.inTrans
            If Not trck Then
                m_oDbaLocal.BeginTrans()
            End If
            For Each t In lastBook.XlTables
                strFlds_Hd = ""
                strFlds = ""
                jCnt = t.FieldNum
                Dim sTblN As String = t.LocalName

                For i = 1 To jCnt
                    Dim fd As XlField = t.Fld(i)
                    ' Only fields marked NoClear are carried over from the last book.
                    If fd.NoClear Then
                        ' Simple tables hold one row per KK, so each non-attachment field is
                        ' copied by an update of the current row, and only when the last book's
                        ' value is non-empty.
                        If t.Style = CESEnum_TabStyle.simple And Not (fd.BaseType = CESEnum_BaseType.att Or fd.BaseType = CESEnum_BaseType.picture) Then
                            sql = "select  " + fd.LocalName + "  from " + sTblN + " where KK='" + sKK_lastSql + "'"
                            rs = m_oDbaLocal.ExecQuery(sql, Nothing, Nothing)
                            Using rs
                                If CStr(rs.fields(0, "")) <> "" Then
                                    sql = "update <tbl_name> set <fld_name>=(select <fld_name> from <tbl_name> where KK='<KK_last>') where KK='<KK_cur>' "
                                    sql = Replace(sql, "<tbl_name>", sTblN, , , CompareMethod.Text)
                                    sql = Replace(sql, "<fld_name>", fd.LocalName, , , CompareMethod.Text)
                                    sql = Replace(sql, "<KK_last>", sKK_lastSql, , , CompareMethod.Text)
                                    sql = Replace(sql, "<KK_cur>", sKK_curSql, , , CompareMethod.Text)
                                    m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
                                End If
                            End Using
                        End If
                        ' Attachment and picture field ids go to separate lists for the reference
                        ' copies below; other fields are listed for the row copy, and special
                        ' fields are also recorded for ES_LastKey.
                        If fd.BaseType = CESEnum_BaseType.att Then
                            PubFunc.AppItemToList(CStr(fd.fldId), strTuPianFlds)
                        ElseIf fd.BaseType = CESEnum_BaseType.picture Then
                            PubFunc.AppItemToList(CStr(fd.fldId), strDiMiaoFlds)
                        Else
                            '@desp 记录标识字段
                            If fd.FldSpecial Then
                                PubFunc.AppItemToList(CStr(fd.fldId), strBiaoShenFlds)
                            End If
                            PubFunc.AppItemToList(fd.LocalName, strFlds)
                        End If


                        ' Every NoClear field, attachments included, is reported back through
                        ' changedFlds.
                        PubFunc.AppItemToList(fd.LocalName, strFlds_Hd)
                    End If
                    fd = Nothing
                Next
                ' Multi-row tables copy all of the last KK's rows in one insert-select: for a
                ' byRow table with fields A and B, this gives "insert into
                ' T(KK,C2_App_ESTabHideDir,A,B) select 'cur',C2_App_ESTabHideDir,A,B from T where
                ' KK='last'". Cross tables also carry C2_App_ESTCrossDir.
                If t.Style <> CESEnum_TabStyle.simple And Len(strFlds) > 0 Then
                    strFlds = "C2_App_ESTabHideDir," & strFlds
                    If t.Style = CESEnum_TabStyle.cross Then
                        strFlds = "C2_App_ESTCrossDir," & strFlds
                    End If

                    sql = "insert into <tbl_name>(KK,<fld_list>) select  '<KK_cur>',<fld_list>  from <tbl_name>  where KK='<KK_last>'"
                    sql = Replace(sql, "<tbl_name>", sTblN, , , CompareMethod.Text)
                    sql = Replace(sql, "<fld_list>", strFlds, , , CompareMethod.Text)
                    sql = Replace(sql, "<KK_last>", sKK_lastSql, , , CompareMethod.Text)
                    sql = Replace(sql, "<KK_cur>", sKK_curSql, , , CompareMethod.Text)
                    m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
                End If

                ' If the table is already listed, PubFunc.MergeSet combines the old and new field
                ' lists; otherwise the list is added as a new entry.
                If Len(strFlds_Hd) > 0 Then
                    If changedFldsHash.ContainsKey(sTblN) Then

                        Dim strOld As String
                        strOld = changedFldsHash.Item(sTblN)
                        PubFunc.MergeSet(strOld, strFlds_Hd)

                        changedFldsHash.Item(sTblN) = strOld
                    Else
                        changedFldsHash.Add(sTblN, strFlds_Hd)
                    End If
                End If
            Next


            '多媒体字段
            If strDiMiaoFlds <> "" Then
                ' Duplicates the last KK's attachment reference rows for the listed field ids
                ' under the current KK, keeping rn, sheet, extension and file name.
                sql = "insert into ES_AttachRef(KK,TabUID,rn,FldUID,sheetUID,ext,FileName,AttachmentUID)" & _
                        "select '<KK_cur>',TabUID,rn,FldUID,sheetUID,ext,FileName,AttachmentUID" & _
                        " from ES_AttachRef where KK='<KK_last>' and FldUID in ( " & strDiMiaoFlds & ") "
                sql = Replace(sql, "<KK_cur>", sKK_curSql, , , CompareMethod.Text)
                sql = Replace(sql, "<KK_last>", sKK_lastSql, , , CompareMethod.Text)
                m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If

            If strTuPianFlds <> "" Then
                sql = "insert into ES_AttachRef(KK,TabUID,rn,FldUID,sheetUID,ext,FileName,AttachmentUID)" & _
                        "select '<KK_cur>',TabUID,rn,FldUID,sheetUID,ext,FileName,AttachmentUID" & _
                        " from ES_AttachRef where KK='<KK_last>' and FldUID in ( " & strTuPianFlds & ") "
                sql = Replace(sql, "<KK_cur>", sKK_curSql, , , CompareMethod.Text)
                sql = Replace(sql, "<KK_last>", sKK_lastSql, , , CompareMethod.Text)
                m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If

            If strBiaoShenFlds <> "" Then
                ' Special-field key rows are copied with iMode forced to 0.
                sql = "insert into ES_LastKey(iMode,KK,TabUID,rn,FldUID)" & _
                        "select 0,'<KK_cur>',TabUID,rn,FldUID" & _
                        " from ES_LastKey where KK='<KK_last>' and FldUID in ( " & strBiaoShenFlds & ") "
                sql = Replace(sql, "<KK_cur>", sKK_curSql, , , CompareMethod.Text)
                sql = Replace(sql, "<KK_last>", sKK_lastSql, , , CompareMethod.Text)
                m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If

            If Not trck Then
                If m_oDbaLocal.inTrans Then m_oDbaLocal.CommitTrans()
            End If

            ' If no entries were parsed or added, changedFlds is left exactly as passed in.
            If changedFldsHash.Count > 0 Then
                changedFlds = ModESClient.JoinHash(changedFldsHash)
            End If

            CopyFromLastBook = True

        Catch ex As Exception
            If Not trck Then
                If m_oDbaLocal.inTrans Then m_oDbaLocal.RollbackTrans()
            End If

            CopyFromLastBook = False
        Finally
            ' Disposes the last recordset opened in the loop when the function exits, whether or
            ' not it failed.
            Using rs
            End Using
        End Try

    End Function

    ''' <summary>
    ''' Writes the sheet table to the local database, shows it again sorted by orderBy, then clears
    ''' the sheet area below the rows that were shown.
    ''' </summary>
    Private Sub ShowData_Reorder(ByVal tLocalName As String, ByVal orderBy As String)
        Dim t As XlTable
        Dim rng1 As XlRng
        Dim iRnR As Integer
        Dim hasF As Dictionary(Of String, Integer)

        t = m_oXlTabs.Item(tLocalName)
        ' Failures are rethrown with the number and text held in m_err.
        If Not Xl_2_localDb_nx(t, "", False, Nothing, False, False) Then
            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
        End If

        ' An empty table has nothing to reorder or clear.
        If t.MaxRn = 0 Then Exit Sub

        ShowData_n_(t, False, "", "", 1, "", iRnR, orderBy, False, False, False, False)


        hasF = New Dictionary(Of String, Integer)
        ' When fewer rows were shown than t.MaxRn, the first field's range is moved past them: for
        ' byRow with r1 = 5, iRnR = 3 and MaxRn = 10, r1 becomes 8 and r2 becomes 18; byCol moves
        ' columns the same way, and any other style leaves the range as it is.
        If t.MaxRn > iRnR Then
            rng1 = t.Fld(1).Rng.Clone
            If t.Style = CESEnum_TabStyle.byRow Then
                rng1.r1 = rng1.r1 + iRnR
                rng1.r2 = rng1.r1 + t.MaxRn
            ElseIf t.Style = CESEnum_TabStyle.byCol Then
                rng1.c1 = rng1.c1 + iRnR
                rng1.c2 = rng1.c1 + t.MaxRn
            End If
            Rule_clearFlds(hasF, t, t.FldsList, Enum_RuleFillOp.roInitData, True, rng1, 1, CESEnum_TabStyle.byRow, False, "")
        End If

    End Sub

    '获得是否有人工审核流程
    Friend Function HasRule_manualApp() As Boolean
        Dim i As Integer
        Dim hasRule As Boolean = False
        Dim t As cRuleBase
        For i = 0 To m_oRuleQrys.Count - 1
            t = m_oRuleQrys.Item(i)
            ' Wrapping Op and the flag in commas matches only whole list items: Op "3,12" becomes
            ' ",3,12,", which does not contain ",2,", so flag 2 does not match inside 12.
            If InStr(1, "," & t.Op & ",", "," & Enum_RuleOpFlag.roControlapp & ",") > 0 Then

                hasRule = True
                Exit For
            End If
        Next

        ' Manual-execution update rules count too when they carry the approval-return flag.
        For i = 0 To m_oRuleUpdsManualExec.Count - 1
            Dim t2 As cRuleBase
            t2 = m_oRuleUpdsManualExec.Item(i)
            If InStr(1, "," & t2.Op & ",", "," & Enum_RuleOpFlag.roAppReturn & ",") > 0 Then
                hasRule = True
                Exit For
            End If
            t2 = Nothing
        Next

        HasRule_manualApp = hasRule
    End Function

    ''' <summary>
    ''' Pastes the clipboard into the book, lifting protection only for the paste and putting it
    ''' back afterwards.
    ''' </summary>
    Friend Sub PasteVOnly()
        Dim clp As String
        Dim unProrectCLP As Boolean
        Dim clpAfter As String

        On Error GoTo errHandle

        If m_oOperator.IsBookLocked Then
            Exit Sub
        End If

        clp = CesClipBoard.GetText
        If Len(clp) = 0 Then Exit Sub

        ' UnProtectBook can change the clipboard contents, so the original text is put back before
        ' pasting.
        unProrectCLP = UnProtectBook(False)
        If unProrectCLP Then

            clpAfter = CesClipBoard.GetText
            If clpAfter <> clp And Not clp = "" Then
                CesClipBoard.SetText(clp)
            End If
        End If


        m_oOperator.paste()

00:
        ' Both the normal path and the error handler end here; errors are ignored so that
        ' restoring protection cannot loop back into the handler.
        On Error Resume Next
        If unProrectCLP Then ProtectBook(0)

        Exit Sub

errHandle:
        ' After the error is shown, execution resumes at label 00, so protection is still
        ' restored.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "PasteVOnly", True)

        Resume 00
    End Sub


    Friend Sub FormControlEvent(ByVal sheetId As Integer, ByVal shapeName As String)
        m_oOperator.FormControlValue2Excel(sheetId, shapeName)

    End Sub

    ''' <summary>
    ''' True only when every configured auto-save field found on the sheet has a value, and the
    ''' record is either new or has at least one value that differs from VInDb.
    ''' </summary>
    Public Function CanAutoSaveAfterFill() As Boolean
        If String.IsNullOrEmpty(Me.m_oTmpProp.AutoSaveFillRtfIds) Then
            Return False
        End If

        '已保存过的记录，VInDb中须有数据
        If Not Me.IsNew AndAlso (VInDb Is Nothing OrElse VInDb.Count() = 0) Then Return False

        '当前记录是否已经保存过，以VInDb是否有数据判断,依据当前记录iId，判断之前是否保存过，是否相等，即缓存有值时
        Dim strids As String() = Me.m_oTmpProp.AutoSaveFillRtfIds.Split(","c)
        ' AutoSaveFillRtfIds is a comma list of "tableId.fieldId" items such as "12.345,12.346"; a
        ' part that is not numeric throws when converted to Integer.
        Dim fieldIdstemp As Integer
        Dim tableIdstemp As Integer
        Dim currentFld As XlField
        Dim fillValue
        Dim blnIsModify As Boolean = False '记录是否有修改，刚打开的时候无修改，除非是新纪录
        For Each str As String In strids
            tableIdstemp = str.Split("."c)(0)
            fieldIdstemp = str.Split("."c)(1)

            currentFld = Me.m_oXlTabs.GetFld(fieldIdstemp)
            ' Ids with no matching field in the workbook are skipped, not treated as failures.
            If currentFld Is Nothing Then Continue For
            fillValue = m_oOperator.GetCellVal(currentFld.sheetId, currentFld.Rng.r1, currentFld.Rng.c1, "")
            ' One empty cell makes the result False, even for a new record.
            If fillValue Is Nothing OrElse String.IsNullOrEmpty(fillValue.ToString) Then Return False

            '模板执行过程中重新加载的时候，需要比较一下，若第一次不相等，需要列入待保存范围；若两次VInDb中保存的都相等，也列入待保存范围
            If Not Me.IsNew Then
                ' A date field whose cell returns an OLE serial number is turned into a Date, so
                ' it compares as a date with the stored value.
                If currentFld.BaseType = CESEnum_BaseType.CET_DATE AndAlso IsNumeric(fillValue) Then
                    '字段日期型的时候，比较，格式转化
                    fillValue = Date.FromOADate(fillValue)
                End If

                ' VInDb keys are "F" followed by the field id; a field missing from VInDb makes
                ' the result False.
                If Not VInDb.ContainsKey("F" & fieldIdstemp) Then Return False
                If VInDb("F" & fieldIdstemp) <> fillValue Then
                    blnIsModify = True
                End If
            End If

        Next
        If Me.IsNew Then
            Return True
        Else
            Return blnIsModify
        End If
    End Function

    ''' <summary>
    ''' Reads the stored values of the configured auto-save fields for the current KK from the local
    ''' tables, returning column name to value, with Nothing for ignored fields.
    ''' </summary>
    Public Function GetAutoSaveFillRtfValFromLocal(ignoreFlds As String) As Dictionary(Of String, Object)
        Dim dicRtfValue As New Dictionary(Of String, Object) '待返回值
        If String.IsNullOrEmpty(Me.m_oTmpProp.AutoSaveFillRtfIds) Then
            Return dicRtfValue
        End If
        Dim strids As String() = Me.m_oTmpProp.AutoSaveFillRtfIds.Split(","c)
        Dim fieldId As Integer
        Dim tableId As Integer
        Dim currentFld As XlField
        Dim tableIds As String
        Dim fldIds As String
        Dim sql As String
        Dim params As CLDBCommon.cESParams
        Dim rsTemp As CLDBCommon.IESRecordset
        Dim i As Integer
        Dim ignoreFldIds As String = ""
        ' ignoreFlds holds ";"-separated items, and the part after each ":" is kept: "a:F12;b:F30"
        ' yields F12 and F30, which are later compared with the result column names.
        If Not String.IsNullOrEmpty(ignoreFlds) Then
            Dim ignoreFldInfo As String() = ignoreFlds.Split(";"c)
            Dim str As String
            For Each str In ignoreFldInfo
                PubFunc.AppItemToList(str.Split(":"c)(1), ignoreFldIds, ",")
            Next
        End If
        For Each str As String In strids
            tableId = str.Split("."c)(0)
            fieldId = str.Split("."c)(1)

            currentFld = Me.m_oXlTabs.GetFld(fieldId)
            If currentFld Is Nothing Then Continue For
            ' Tables are named "T" plus the table id and columns "F" plus the field id, which is
            ' how the query below addresses them.
            PubFunc.AppItemToList("T" & tableId, tableIds)
            PubFunc.AppItemToList("F" & fieldId, fldIds)

        Next
        If String.IsNullOrEmpty(fldIds) OrElse String.IsNullOrEmpty(tableIds) Then Return dicRtfValue

        ' All listed tables go into one from clause, joined on kk, and only the first row is read.
        Dim tabs As String() = tableIds.Split(","c)
        ' For tables T1 and T2 this builds "T1.kk=? and T2.kk=T1.kk", so the one parameter bound
        ' to m_sKk restricts every table.
        Dim kkCond As String = tabs(0) & ".kk=?"
        For i = 1 To tabs.Length - 1
            kkCond &= " and " & tabs(i) & ".kk=" & tabs(0) & ".kk"
        Next
        sql = String.Format("select {0} from {1} where {2}", fldIds, tableIds, kkCond)
        params = New cESParams
        params.SetText(0, "kk", m_sKk)
        rsTemp = m_oDbaLocal.ExecQuery(sql, params)
        Using rsTemp
            ' No matching row returns an empty dictionary; otherwise only the first row is read.
            If rsTemp IsNot Nothing AndAlso Not rsTemp.eof Then
                For i = 0 To rsTemp.fieldCount - 1
                    '忽略掉地址栏中带看属性的富文本
                    If PubFunc.ItemExists(rsTemp.fieldName(i), ignoreFldIds, ",") Then
                        dicRtfValue.Add(rsTemp.fieldName(i), Nothing)
                    Else
                        dicRtfValue.Add(rsTemp.fieldName(i), rsTemp.fields(i))
                    End If
                    
                Next
            End If
        End Using
        Return dicRtfValue
    End Function
End Class
