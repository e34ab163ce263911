' A dialog that creates or edits one node in a tree of standard classes. ShowAndReturn must run
' first: it connects the repository and records the node id, parent id and type in the fields. For
' an existing id it loads the node; for a new one it loads only the parent's full name. It then
' sets the caption from the type and calls the parameterless ShowAndReturn. The browse button and
' the OK handler work on those same fields, and the caller's ByRef arguments are only overwritten
' when the result is OK.
Option Compare Text

Public Class frmAdm_StdClass
    Inherits VeltaVia.BaseDialogForm

    '所属节点名称、标准类别、类别名称、节点类别
    Private m_iSuperId As Integer
    Private m_sSuperName As String
    Private m_iStdType As CESEnum_pathType
    ''' <summary>
    ''' Old name and parent are kept only in edit mode, so that Valid can skip the uniqueness check
    ''' when neither changed; for a new node they stay empty and 0.
    ''' </summary>
    Private m_sOldName As String
    Private m_iOldSuperId As Integer
    Private m_sClassName As String
    Private m_iClassId As Integer
    Private m_oStdClass As New ESStdClassRepo

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            If Valid() = False Then Exit Sub

            m_oStdClass.Connect(g_newConnState, "", "")
            Dim oStdClassItem As ESStdClassItem = m_oStdClass.GetOne(m_iClassId)
            ' For a new node (id 0), GetOne finds nothing and a fresh item is filled instead.
            If oStdClassItem Is Nothing Then oStdClassItem = New ESStdClassItem
            With oStdClassItem
                .Id = m_iClassId
                .Name = txtName.Text
                .SuperId = m_iSuperId
                .StdType = m_iStdType
                ' The full path is the parent's path, then the separator, then the name; a root
                ' node's full name is just its own name.
                If m_sSuperName <> "" Then
                    .FullName = txtSuper.Text + gsSCh47 + .Name
                Else
                    .FullName = .Name
                End If
            End With

            ' A failed save becomes an exception, so the catch shows the message and sets the
            ' result to Abort.
            If m_oStdClass.Save(oStdClassItem) = False Then Err.Raise(m_oStdClass.ErrNumber, , m_oStdClass.ErrDescription)

            m_sClassName = oStdClassItem.Name
            ' The id is read back after Save, so any id that Save assigns is what goes back to the
            ' caller.
            m_iClassId = oStdClassItem.Id
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            ErrorControl.EchoMsg(ex.Message)
            Me.DialogResult = DialogResult.Abort
        End Try
    End Sub

    ''' <summary>
    ''' A classId of 0 means create a node under superId. If anything fails before the dialog is
    ''' shown, the result stays at its default, not OK.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByRef classId As Integer, ByRef superId As Integer, ByVal stdType As CESEnum_StdType, ByRef className As String) As DialogResult
        Try
            m_iSuperId = superId
            m_iStdType = stdType
            m_iClassId = classId

            m_oStdClass.Connect(g_newConnState, "", "")
            If m_iClassId <> 0 Then
                Dim oStdClassItem As ESStdClassItem = m_oStdClass.GetOne(m_iClassId)
                If oStdClassItem Is Nothing Then Err.Raise(m_oStdClass.ErrNumber, , m_oStdClass.ErrDescription)
                With oStdClassItem
                    m_sClassName = .Name
                    ' When editing, the stored parent and type replace the values passed in.
                    m_iSuperId = .SuperId
                    m_iStdType = .StdType
                    m_sSuperName = .SuperFullName
                    m_sOldName = .Name
                    m_iOldSuperId = .SuperId
                End With
                txtName.Text = m_sClassName
                txtSuper.Text = m_sSuperName
            Else
                If m_iSuperId <> 0 Then
                    Dim oStdClassItem As ESStdClassItem = m_oStdClass.GetOne(m_iSuperId)
                    m_sSuperName = oStdClassItem.FullName
                Else
                    m_sSuperName = ""
                End If
                txtSuper.Text = m_sSuperName
            End If

            ' The type picks the caption. An unlisted type throws, the catch reports it, and the
            ' dialog is never shown.
            Select Case m_iStdType
                Case CESEnum_pathType.SaveRep2Local
                    Me.Text = ResourceControl.LoadResString(3628)
                Case CESEnum_pathType.ExportForm
                    Me.Text = ResourceControl.LoadResString(3630)
                Case CESEnum_pathType.ImportData
                    Me.Text = ResourceControl.LoadResString(3632)
                Case CESEnum_pathType.ExportData
                    Me.Text = ResourceControl.LoadResString(5047)
                Case CESEnum_pathType.ExportTmpWordPath
                    Me.Text = ResourceControl.LoadResString(6827, "3124")
                Case Else
                    Throw New Exception(Query_Rep_Failed + " Std Class Type " + CStr(m_iStdType))
            End Select

            ShowAndReturn()
            ShowAndReturn = Me.DialogResult
            ' ByRef arguments change only on OK, so a cancel or abort leaves the caller's values
            ' as they were.
            If ShowAndReturn.Equals(System.Windows.Forms.DialogResult.OK) = True Then
                classId = m_iClassId
                superId = m_iSuperId
                className = m_sClassName
            End If

        Catch ex As Exception
            ErrorControl.EchoMsg(ex.Message)
        End Try

    End Function

    Private Sub BtnBrowser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowser.Click
        Try
            ' The parent box is refreshed only when the picker reports a selection.
            If CMControl.EditSelectStdClass(m_iStdType, m_iSuperId, m_sSuperName, m_sClassName, False, False) = True Then txtSuper.Text = m_sSuperName
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub

    Private Function Valid() As Boolean
        Try
            Valid = True
            ' The cleaned name is written back into the box, so the saved name is the cleaned one;
            ' for example "  a/b's " becomes "abs".
            txtName.Text = ClearSpecChar(txtName.Text)
            If txtName.Text = "" Then
                Err.Raise(-1, , ResourceControl.LoadResString(3526, "4200"))
            End If

            If InStr(1, txtName.Text, "<") > 0 Then
                Err.Raise(-1, , ResourceControl.LoadResString(3700, "3701"), txtName.Text)
            End If

            '新增节点, 重名检查
            If m_sOldName <> txtName.Text Or m_iOldSuperId <> m_iSuperId Then
                If m_oStdClass.CheckUnique(m_iSuperId, m_iStdType, txtName.Text) = False Then Err.Raise(-1, , m_oStdClass.ErrDescription)
            End If
        Catch ex As Exception
            ' Any failure returns False and puts the focus back on the name box.
            Valid = False
            txtName.Focus()
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Function

    Private Function ClearSpecChar(ByVal s As String) As String
        ' Trim runs before the removals, so spaces exposed by removing a character are not trimmed
        ' again.
        s = Trim(s)
        s = Replace(s, "/", "", 1, -1, CompareMethod.Text)
        s = Replace(s, "\", "", 1, -1, CompareMethod.Text)
        s = Replace(s, "'", "", 1, -1, CompareMethod.Text)
        ClearSpecChar = s
    End Function

    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
