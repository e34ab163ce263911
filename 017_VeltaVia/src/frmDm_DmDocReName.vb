' Lets the user change a stored document's display name and user file name in a modal dialog.
' ShowAndReturn loads the record into m_oDoc, the Load handler fills the text boxes from it, and
' btnOk_Click checks and applies the rename. Option Compare Text makes every string comparison
' here ignore letter case.
Option Compare Text

Imports ESBasic
Imports ESBasic.Helpers
Imports ESBasic.Global
Imports ESBasic.Security
Imports ESBasic.Parameters

Public Class frmDm_DmDocReName
    Inherits BaseDialogForm


    Private m_oDoc As ESDm.DmDoc
    '重命名会判断fileName,更名重复否,只要是在本应用中的重复名大小写都不敏感.

    Public Function ShowAndReturn(ByVal docId As Integer, ByRef newName As String, ByRef fileName As String) As DialogResult


        Try

            m_oDoc = New ESDm.DmDoc(g_newConnState, "")

            ' The record must be loaded before ShowDialog, because the Load handler reads m_oDoc.
            If m_oDoc.GetOne(docId, False) = False Then
                EchoError(m_oDoc)
                ' Leaving here returns the default value 0 (DialogResult.None), so the caller sees
                ' neither OK nor Cancel.
                Exit Function
            End If

            ShowAndReturn = Me.ShowDialog

            ' The ByRef outputs change only on OK; on Cancel, None or an exception the caller
            ' keeps its own values.
            If ShowAndReturn = Windows.Forms.DialogResult.OK Then
                newName = m_oDoc.docName
                fileName = m_oDoc.filenameUser
            End If

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Function


    Private Sub frmDm_DmDocReName_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            Me.txtDocName.Text = m_oDoc.docName
            Me.txtFileName.Text = m_oDoc.filenameUser

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click

        Try

            ' Under Option Compare Text, a case-only edit counts as unchanged, so the dialog
            ' closes with OK without renaming.
            If Me.txtDocName.Text = m_oDoc.docName And Me.txtFileName.Text = m_oDoc.filenameUser Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
                Exit Sub
            End If


            Dim fileName As String
            fileName = txtFileName.Text
            ' A name that fails the check keeps the dialog open so the user can edit it.
            If m_oDoc.CheckFileUserNameIsUnique(fileName) = False Then
                EchoError(m_oDoc)
                Exit Sub
            End If

            GetFileNameAndExt(fileName, fileName, m_oDoc.ext, m_oDoc.caxDocType = CaxDocTypeDm.ctdmProe)

            If m_oDoc.Rename(Me.txtDocName.Text, Me.txtFileName.Text) = False Then
                EchoError(m_oDoc)
                Exit Sub
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
