' A modal dialog that cancels document check-outs, either for a list of documents or for the
' documents in one folder. The caller sets the mode and ids through ShowAndReturn, and then the
' Load handler fills m_oCnlObj. In mode 0 that is an ArrayList of DmDoc, and in mode 1 it is a
' DmFolder. The OK handler switches on the same flag to cancel each check-out and mark existing
' local copies read-only.
Option Compare Text
Imports ESBasic
Imports ESCore
Imports ESFramework.Boj
Imports ESDm
Imports ESDm.CommonTool
Imports ESFramework.Common
Imports System.IO


Public Class frmDm_CancelCheckOut
    Private m_sIds As String
    Private m_iFlag As Integer '0: 撤销签出文件；1撤销签出文件夹
    Private m_oCnlObj As Object 'DmDoc; Dmfolder

#Region "外部调用"

    ''' <summary>
    ''' Both values must be stored before ShowDialog because the Load handler reads them. In mode 0,
    ''' ids is a comma-separated list of document ids, and in mode 1 it is one folder id. If an
    ''' exception is caught, the function returns the default DialogResult.
    ''' </summary>
    Public Function ShowAndReturn(Optional ByVal flag As Integer = 0, Optional ByVal ids As String = "") As DialogResult
        Try
            Me.m_iFlag = flag
            Me.m_sIds = ids
            Return Me.ShowDialog()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Function

#End Region


#Region "窗体事件"

    Private Sub frmDm_CancelCheckOut_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Select Case m_iFlag
                Case 0
                    lblCancelCheckOut.Text = ResourceControl.LoadResString("frmDmDoc", "lblCancelCheckOutDoc")
                    Me.m_oCnlObj = New ArrayList
                    If Me.m_sIds <> "" Then
                        ' For example, "12,15" loads two documents. A non-numeric piece makes CInt
                        ' throw, which the outer handler reports. If one document fails to load,
                        ' loading stops but the dialog still opens with the documents read so far.
                        Dim s() As String = Me.m_sIds.Split(","c)
                        For i As Integer = 0 To UBound(s)
                            Dim dmDoc As New DmDoc(g_newConnState, "")
                            If Not dmDoc.GetOne(CInt(s(i)), True) Then
                                ErrorControl.EchoError(dmDoc)
                                Exit Sub
                            End If
                            CType(Me.m_oCnlObj, ArrayList).Add(dmDoc)
                        Next
                    End If
                Case 1
                    ' Document administrators see a different label from other users.
                    lblCancelCheckOut.Text = IIf(goUser.IsDocAdmin, ResourceControl.LoadResString("frmDmFolder", "lblCancelCheckOutAllFolder_Admin"), ResourceControl.LoadResString("frmDmFolder", "lblCancelCheckOutFolder_Admin"))
                    Me.m_oCnlObj = New DmFolder(g_newConnState, "")
                    If Not CType(Me.m_oCnlObj, DmFolder).GetOne(Me.m_sIds, CESENUM_DMFOLDER_FILTER.kFilterFolderId) Then
                        ErrorControl.EchoError(CType(Me.m_oCnlObj, DmFolder))
                        Exit Sub
                    End If
            End Select
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            Select Case m_iFlag
                Case 0   '撤销签出文件
                    Me.CancelCheckOutDocs()
                Case 1   '撤销签出文件夹
                    Me.CancelCheckOutFolder()

            End Select
            ' The result is OK even when a cancel routine stopped early, because those routines
            ' report errors themselves instead of throwing.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub

#End Region

#Region "内部函数"

    Private Sub CancelCheckOutDocs()
        '将未自动撤销签出的撤销掉
        For i As Integer = 0 To CType(Me.m_oCnlObj, ArrayList).Count - 1
            Dim doc As DmDoc = CType(Me.m_oCnlObj, ArrayList)(i)
            ' The first failure ends the loop, so later documents keep their check-out.
            If Not doc.CancelCheckOut() Then
                ErrorControl.EchoError(doc)
                Exit Sub
            End If
            Dim docs As New DmDocs(g_newConnState, "", False)
            ' Documents that depend on this one also have their check-out cancelled, and their
            ' results are not checked.
            docs.GetAllBeDepended(doc.docId, False)
            For Each depdoc As DmDoc In docs.List
                depdoc.CancelCheckOut()
            Next

            '把本地文件设置为只读模式
            Try
                ' Any error while setting the attribute is swallowed, so a bad local path does not
                ' stop the remaining documents.
                Dim fileAttri As New IO.FileInfo(doc.localPath)
                If fileAttri.Exists Then
                    fileAttri.IsReadOnly = True
                End If

            Catch ex As Exception

            End Try

        Next
    End Sub

    Private Sub CancelCheckOutFolder()
        '将未自动撤销签出的文件撤销掉
        Dim docs As New DmDocs(g_newConnState, "", False)
        ' The folder id string must be numeric, or CInt throws to the caller's handler.
        If Not docs.GetAllInFolderIncludeSubDir(CInt(Me.m_sIds), True) Then
            ErrorControl.EchoError(docs)
            Exit Sub
        End If
        For i As Integer = 0 To docs.Count - 1
            ' Only documents checked out by the current user are cancelled, unless the user is a
            ' document administrator. Or evaluates both sides.
            If docs(i).checkoutById = g_newConnState.loginInfo.userId Or goUser.IsDocAdmin Then
                ' Unlike document mode, a failure is reported and the loop continues with the next
                ' document.
                If Not docs(i).CancelCheckOut() Then
                    ErrorControl.EchoError(docs(i))
                End If
                '把本地文件设置为只读模式
                Try
                    ' An empty local path means there is no local copy to protect.
                    If docs(i).localPath <> "" Then
                        Dim fileAttri As New IO.FileInfo(docs(i).localPath)
                        If fileAttri.Exists Then
                            fileAttri.IsReadOnly = True
                        End If
                    End If

                Catch ex As Exception

                End Try
            End If
        Next
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
#End Region

End Class
