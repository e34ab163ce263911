' Attaches file links to cells of a case workbook and, before saving, rebuilds cell formats and
' embedded picture data in local tables keyed by the case book id m_sKk. AddLink finds the target
' cell and its field, lets m_oOperator show the link in the sheet, and then inserts or updates the
' matching Biz_ILink row. PreSave_getFormat and PreSave_GetPics each clear their table's rows for
' m_sKk first, then rebuild them from what m_oOperator reads out of the sheet. AddLink reports
' errors in a dialog, while the pre-save functions store them in m_err and return False. Option
' Compare Text makes the string comparisons and InStrRev here case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports ESBasic
Imports ESBasic.Constants
Imports ESBasic.Win32
Imports ESBasic.Helpers
Imports CLDBCommon
Imports ESBasic.ObjectManagement
Imports ESBasic.Logger
Imports ESBasic.Security
Imports ESBasic.Authorize
Imports ESBasic.Authorize.Constants
Imports ESCore
Imports ESBasic.IO

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' If sh, r or c is zero, the link goes to the active cell and the active field m_oActF.
    ''' Otherwise the given cell must lie inside a field, and CheckCellInFld returns that field.
    ''' fileSizeLimit is only passed on to CheckFileLimit.
    ''' </summary>
    Friend Sub AddLink(ByVal path As String, Optional ByVal sh As Integer = 0, Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, Optional ByVal fileSizeLimit As String = "", Optional ByVal displayName As String = "")

        Dim sSQL As String
        Dim sCmd As String

        Dim sKey As String = ""
        Dim sName As String = ""
        Dim sFileID As String = ""

        Dim sRelKey As String = ""

        Dim oFld As XlField

        Dim bDisableEvent As Boolean
        Dim bUnprotectBook As Boolean

        Dim oTmpRs As CLDBCommon.IESRecordset
        Dim lPos As Integer

        Dim oP, oP2, oP3 As cESParams

        Dim lSh As Integer, lRow As Integer, lCol As Integer

        On Error GoTo ErrHandler

        ' The limit check runs first, so a rejected file raises the home object's error and
        ' reaches the handler with nothing changed.
        If (Not g_oHome.CheckFileLimit(path, "link", fileSizeLimit)) Then
            Err.Raise(g_oHome.ErrNumber, , g_oHome.ErrDescription)
        End If

        oFld = Nothing
        ' A zero in any one coordinate is enough to discard all three given values.
        If (sh = 0 Or r = 0 Or c = 0) Then
            lSh = m_oOperator.GetSheetId
            lRow = m_oOperator.GetRow
            lCol = m_oOperator.GetCol
            oFld = m_oActF
        Else
            If (Not Me.CheckCellInFld(sh, r, c, r, c, oFld)) Then
                GoTo Exitsub
            End If
            lSh = sh
            lRow = r
            lCol = c
        End If
        ' Leaving here needs no restore because events and protection are not touched yet, and
        ' both flags are still False.
        If (oFld Is Nothing) Then
            GoTo Exitsub
        End If

        If (oFld.BaseType <> CESEnum_BaseType.FILE_NAME) Then
            GoTo Exitsub
        End If

        ' The flags record what these calls changed, so the exit block undoes only that.
        bDisableEvent = Me.DisableEvent
        bUnprotectBook = Me.UnProtectBook(False)

        If (String.IsNullOrEmpty(displayName)) Then
            sName = path
            ' For a 10-character path whose last delimiter is at position 4, sName becomes
            ' characters 5 to 10. With no delimiter, InStrRev gives 0 and Mid from 1 keeps the
            ' whole path. A trailing delimiter fails the length test and also leaves the whole
            ' path.
            lPos = InStrRev(path, cResFileDeli)
            If (lPos >= 0 And lPos < Len(path)) Then
                sName = Mid$(path, lPos + 1)
            End If
        Else
            sName = displayName
        End If

        ' MapPath_ fills sKey and sFileID from the path; they are stored below as relId and as
        ' relKey and fileId.
        MapPath_(path, sKey, sFileID)
        ' Looks up an existing link for this case book, field and cell; the first column of the
        ' first match becomes sRelKey.
        sSQL = "SELECT * FROM Biz_ILink Where CaseBookId=? And fldId=? And row=? And col=?"
        oP = New cESParams()
        oP.SetText(0, "CaseBookId", m_sKk, False, False, Nothing)
        oP.SetInt(1, "fldId", oFld.fldId, False, Nothing)
        oP.SetInt(2, "row", lRow, False, Nothing)
        oP.SetInt(3, "col", lCol, False, Nothing)
        oTmpRs = m_oDbaLocal.ExecQuery(sSQL, oP, Nothing)
        Using oTmpRs
            If (Not oTmpRs.eof) Then
                sRelKey = oTmpRs.fields(0)
            End If
        End Using

        ' The table changes only when the sheet accepted the link, so a failed operator call
        ' leaves the stored rows as they were.
        If (m_oOperator.AddLink(lSh, lRow, lCol, path, sName)) Then
            ' An empty sRelKey means no row was found, so a new row is inserted with relState 0
            ' and an empty relType.
            If (sRelKey = "") Then
                '这个单元格不包含附件
                oP2 = New cESParams()
                oP2.SetText(0, "CaseBookId", m_sKk, False, False, Nothing)
                oP2.SetText(1, "relType", "", False, False, Nothing)
                oP2.SetInt(2, "relState", 0, False, Nothing)
                oP2.SetText(3, "relKey", sFileID, False, False, Nothing)
                oP2.SetText(4, "relId", sKey, False, False, Nothing)
                oP2.SetText(5, "path", path, False, False, Nothing)
                oP2.SetInt(6, "fldId", oFld.fldId, False, Nothing)
                oP2.SetInt(7, "sheetId", lSh, False, Nothing)
                oP2.SetInt(8, "row", lRow, False, Nothing)
                oP2.SetInt(9, "col", lCol, False, Nothing)
                oP2.SetText(10, "dispName", sName, False, False, Nothing)
                oP2.SetText(11, "fileId", sFileID, False, False, Nothing)
                m_oDbaLocal.InsertTable("Biz_ILink", oP2, Nothing, Nothing, Nothing)
            Else
                '这个单元格已经添加过了
                sCmd = "Update Biz_ILink Set relKey=?, path=?, relId=?, fldId=?, sheetId=?, row=?, col=?, dispName=?, fileId=? Where CaseBookId=? And relKey=?"
                ' Rewrites the row found above, matched by case book and its old relKey, so the
                ' cell keeps a single link row that now points at the new file.
                oP3 = New cESParams()
                oP3.SetText(0, "relKey", sFileID, False, False, Nothing)
                oP3.SetText(1, "path", path, False, False, Nothing)
                oP3.SetText(2, "relId", sKey, False, False, Nothing)
                oP3.SetInt(3, "fldId", oFld.fldId, False, Nothing)
                oP3.SetInt(4, "sheetId", lSh, False, Nothing)
                oP3.SetInt(5, "row", lRow, False, Nothing)
                oP3.SetInt(6, "col", lCol, False, Nothing)
                oP3.SetText(7, "dispName", sName, False, False, Nothing)
                oP3.SetText(8, "fileId", sFileID, False, False, Nothing)
                oP3.SetText(9, "CaseBookId", m_sKk, False, False, Nothing)
                oP3.SetText(10, "oldRelKey", sRelKey, False, False, Nothing)
                m_oDbaLocal.ExecSql(sCmd, oP3, Nothing, False, Nothing)
            End If
        End If

Exitsub:
        ' Every path ends here, including the error handler, and further errors are ignored so
        ' events and book protection are restored.
        On Error Resume Next
        oTmpRs = Nothing
        If (bDisableEvent) Then
            Me.EnableEvent()
        End If
        If (bUnprotectBook) Then
            Me.ProtectBook(0)
        End If
        Exit Sub
ErrHandler:
        ' Shows the error against the Excel window and then resumes at the cleanup block.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "AddLink", True)
        Resume Exitsub
    End Sub

    ''' <summary>
    ''' Returns True at once when there are no special fields. Otherwise it deletes this case book's
    ''' Biz_CaseFmt rows and, for each comma-separated field id in m_sSpecialFlds, reads the formats
    ''' of that field's range into parameters for Biz_CaseFmt. Ids with no matching field are
    ''' skipped, and any exception is stored in m_err, giving False.
    ''' </summary>
    Friend Function PreSave_getFormat() As Boolean
        If (Not m_bHasSpecialFld) Then
            Return True
        End If

        Dim asAr() As String = Nothing

        Dim oCons As New CLDBCommon.cESParams()
        Dim oTab As XlTable
        Dim oFld As XlField

        Try
            Dim i, j As Integer
            Dim oP As CLDBCommon.cESParams

            Dim m_oFmts As Object = Nothing


            oP = New CLDBCommon.cESParams
            oP.SetText(0, "CaseBookId", m_sKk, False, False, Nothing)
            m_oDbaLocal.DeleteTable("Biz_CaseFmt", oP, Nothing, Nothing, Nothing) '不能再事务中执行，因为里面有破坏性的Ddl操作：DeleteTable

            asAr = Split(m_sSpecialFlds, ",")
            Dim m_UBound As Integer = UBound(asAr)
            For i = 0 To m_UBound
                oFld = m_oXlTabs.GetFld(CInt(asAr(i)))
                If (oFld Is Nothing) Then
                    Continue For
                End If

                oTab = oFld.Parent
                '存储格式
                Dim lCols As Integer = 0
                ' SaveRangeFmtToArr fills m_oFmts and sets lCols. Rows 0, 1 and 2 hold the row,
                ' column and format text, with entries starting at index 1, hence j + 1; with
                ' lCols = 2, columns 1 and 2 are read.
                m_oFmts = New Object(2, 0) {}
                m_oOperator.SaveRangeFmtToArr(oTab.Style, oTab.SheetId, oFld.Rng.r1, oFld.Rng.r2, oFld.Rng.c1, oFld.Rng.c2, m_oFmts, lCols)

                For j = 0 To lCols - 1
                    oCons.SetText(0, "CaseBookId", m_sKk, False, False, Nothing)
                    oCons.SetInt(1, "row", CInt(m_oFmts(0, j + 1)), False, Nothing)
                    oCons.SetInt(2, "col", CInt(m_oFmts(1, j + 1)), False, Nothing)
                    oCons.SetInt(3, "sheetId", oTab.SheetId, False, Nothing)
                    oCons.SetInt(4, "fldId", oFld.fldId, False, Nothing)
                    oCons.SetText(5, "fmt", CStr(m_oFmts(2, j + 1)), False, False, Nothing)
                Next
            Next

            ' Nothing is inserted when no field produced a format entry.
            If (oCons.count > 0) Then
                m_oDbaLocal.InsertTable("Biz_CaseFmt", oCons, Nothing, Nothing, Nothing)
            End If

            Return True
        Catch ex As Exception
            m_err.SetError(ex, -1)
        Finally
            oTab = Nothing
            oFld = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True at once when there is no picture field. Otherwise it rebuilds Biz_XCasePic for
    ''' this case book from the sheet's picture infos, with one picture per column of oPicInfo. It
    ''' then passes stored rows back to SetPic and removes rows whose picid is absent from
    ''' Biz_CasePic for the same case book.
    ''' </summary>
    Friend Function PreSave_GetPics() As Boolean
        ''保存嵌入图片
        If (Not Me.m_bHasPicFld) Then
            Return True
        End If

        Dim oTmpRs As CLDBCommon.IESRecordset
        Dim oP As CLDBCommon.cESParams
        Dim i As Integer
        Dim lPicCount As Integer

        Dim oPicInfo(3, 0) As Object
        Dim oPicCons As cESParams

        Dim sSQL As String

        Try
            oP = New CLDBCommon.cESParams()
            oP.SetText(0, "CaseBookId", m_sKk, False, False, Nothing)
            ' Existing rows for this case book are removed first so the rebuild starts from an
            ' empty set.
            m_oDbaLocal.ExecSql("Delete From Biz_XCasePic Where CaseBookId=?", oP, Nothing, False, Nothing)
            m_oOperator.GetPicInfos(oPicInfo, lPicCount)
            oPicCons = New cESParams()
            sSQL = "Insert Into Biz_XCasePic(CaseBookId, picid, picData, sheetId, sortId) Values(?,?,?,?,?)"
            For i = 0 To lPicCount - 1
                oPicCons.SetText(0, "CaseBookId", m_sKk, False, False, Nothing)
                oPicCons.SetInt(1, "picid", CInt(oPicInfo(0, i)), False, Nothing)
                oPicCons.SetText(2, "picData", CStr(oPicInfo(1, i)), False, False, Nothing)
                oPicCons.SetInt(3, "row2", CInt(oPicInfo(2, i)), False, Nothing)
                oPicCons.SetInt(4, "col2", CInt(oPicInfo(3, i)), False, Nothing)
            Next
            m_oDbaLocal.ExecSql(sSQL, oPicCons, Nothing, False, Nothing)

            sSQL = "SELECT * FROM Biz_XCasePic WHERE CaseBookId=?"
            oTmpRs = m_oDbaLocal.ExecQuery(sSQL, oP, Nothing)
            Using oTmpRs
                Do While Not oTmpRs.eof
                    ' Rows with a zero in any of the three checked columns are skipped, so SetPic
                    ' never receives a zero value from them.
                    If (oTmpRs.fields(5, 0) <> 0 And oTmpRs.fields(3, 0) <> 0 And oTmpRs.fields(4, 0) <> 0) Then
                        m_oOperator.SetPic(oTmpRs.fields(5), oTmpRs.fields(3), oTmpRs.fields(3), oTmpRs.fields(4), oTmpRs.fields(4), , , True, , , , True)
                    End If
                    oTmpRs.MoveNext()
                Loop
            End Using

            ' Adding a second value lets the case book id fill both placeholders of the delete
            ' below.
            oP.SetText(1, "CaseBookId2", m_sKk, False, False, Nothing)
            m_oDbaLocal.ExecSql("Delete From Biz_XCasePic Where CaseBookId=? And Not (picid In(Select picid From Biz_CasePic Where CaseBookId=?))", oP, Nothing, False, Nothing)
            ' Turns each negative picId into its positive value.
            m_oDbaLocal.ExecSql("Update Biz_XCasePic Set picId=-picId Where picId<0", oP, Nothing, False, Nothing)
            Return True
        Catch ex As Exception
            m_err.SetError(ex, -1)
        End Try
    End Function

End Class
