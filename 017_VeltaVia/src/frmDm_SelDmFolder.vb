' Lets the user pick a folder of one document repository from a tree and returns its id through a
' ByRef argument. ShowAndReturn stores the starting folder id and the repository id before
' ShowDialog. The Load handler can then fetch the folders the logged-in user may access, build the
' tree keyed by folder id, and preselect the starting folder. Only an OK result overwrites the
' caller's folderId.
Imports System.Windows.Forms
Imports ESDm
Imports CLDBCommon

Public Class frmDm_SelDmFolder
    Private m_iSelFolderId As Integer
    Private m_iDMId As Integer
    Public Function ShowAndReturn(ByRef folderId As Integer, ByVal dmId As Integer) As DialogResult
        Try
            m_iSelFolderId = folderId
            m_iDMId = dmId

            ShowAndReturn = ShowDialog()
            If ShowAndReturn = DialogResult.OK Then
                ' The node name is the folder id given to AddNode at load, and assigning it
                ' converts it back to Integer.
                folderId = Me.tvDMDir.CurrentNode.Name()
            End If

        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source)
        End Try
    End Function
    Private Sub frmDm_SelDmFolder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim dmFolders As New DmFolders(g_newConnState, "")
            dmFolders.filters.Add(CESENUM_DMFOLDERS_FILTER.kFilterRepositoryId, m_iDMId)
            If dmFolders.GetAllWithAuth(g_newConnState.loginInfo.userId) = False Then
                EchoError(dmFolders)
                Exit Sub
            End If

            Dim dmFolder As DmFolder
            For i As Integer = 0 To dmFolders.Count - 1
                dmFolder = dmFolders(i)
                ' Folders whose parent is 0 get an empty parent key and sit at the root. Other
                ' folders hang under their parent's id. Each node's tooltip shows the full path.
                Me.tvDMDir.AddNode(dmFolder.folderId, dmFolder.folderName, IIf(dmFolder.parentFolderId = 0, "", dmFolder.parentFolderId)).ToolTipText = dmFolder.pathName
            Next

            ' A starting id of 0 means no folder is preselected.
            If m_iSelFolderId <> 0 Then
                Me.tvDMDir.SelectedNode = Me.tvDMDir.GetNode(m_iSelFolderId)
            End If
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source)
        End Try
    End Sub


    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Try
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source)
        End Try
    End Sub

End Class
