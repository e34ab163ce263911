' Shows a modal dialog for creating or editing a view class under an optional parent class, then
' hands the chosen ids and name back to the caller. ShowAndReturn stores the ids, connects the
' shared repository, and shows the form. Load then fills the text boxes, using a class id of 0 to
' mean a new entry and a parent id of 0 to mean no parent. OK validates the input, saves through
' the shared repository, and stores the saved id and name. ShowAndReturn then copies them back
' into its ByRef arguments.
Option Compare Text

Public Class frmDgn_ViewClass

    Private m_iSuperId As Integer
    Private m_iClassId As Integer
    Private m_sName As String
    Private m_sSuperName As String

    ''' <summary>
    ''' The loaded name and parent let Valid skip the uniqueness check when neither has changed.
    ''' </summary>
    Private m_sOldName As String
    Private m_iOldSuperId As Integer
    Private m_oViewClass As New ESViewClassRepo
    '根据传入的视图分类ID显示相应的分类信息
    Public Function ShowAndReturn(ByRef superId As Integer, ByRef classId As Integer, ByRef name As String) As Boolean
        Me.m_iSuperId = superId
        Me.m_iClassId = classId
        ' This connected repository is the one that OK and Valid use; Load opens its own instance.
        CType(m_oViewClass, BOSet).Connect(g_newConnState, "", "")
        Me.ShowDialog()
        classId = Me.m_iClassId
        superId = Me.m_iSuperId
        name = Me.m_sName
        Return (Me.DialogResult = Windows.Forms.DialogResult.OK)
    End Function

    Private Sub frmDgn_ViewClass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim o As New ESViewClassRepo
        Dim c As BOSet
        c = o
        c.Connect(g_newConnState, "", "")
        Dim oViewClass As ESViewClassItem
        If Me.m_iClassId = 0 Then
            If Me.m_iSuperId = 0 Then
                Me.m_sSuperName = ""
            Else
                oViewClass = o.GetOne(Me.m_iSuperId)
                Me.m_sSuperName = oViewClass.FullName
            End If
        Else
            oViewClass = o.GetOne(Me.m_iClassId)
            Me.m_iSuperId = oViewClass.SuperId
            m_iOldSuperId = oViewClass.SuperId
            Me.m_sName = oViewClass.Name
            m_sOldName = oViewClass.Name
            Me.m_sSuperName = oViewClass.SuperFullName
        End If
        txtSuper.Text = Me.m_sSuperName
        txtName.Text = Me.m_sName
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        If Not Valid() Then Exit Sub

        Dim oViewClassItem As ESViewClassItem
        oViewClassItem = New ESViewClassItem
        oViewClassItem = m_oViewClass.GetOne(m_iClassId)
        If oViewClassItem Is Nothing Then oViewClassItem = New ESViewClassItem
        With oViewClassItem
            .Id = m_iClassId
            .Name = txtName.Text
            .SuperId = m_iSuperId
            ' The full name is built as the parent's full path plus "/" and the name, so parent
            ' "A/B" with name "C" gives "A/B/C".
            If Me.m_sSuperName <> "" Then
                .FullName = Me.m_sSuperName & "/" & .Name
            Else
                .FullName = .Name
            End If
        End With

        If Me.m_iClassId = 0 Then
            m_oViewClass.AddItem(oViewClassItem)
        Else
            m_oViewClass.Update(oViewClassItem)
        End If
        ' The saved id and name are kept so that ShowAndReturn can return them.
        Me.m_iClassId = oViewClassItem.Id
        Me.m_sName = oViewClassItem.Name

        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnBrowser_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowser.Click
        Dim o As New frmDgn_SelectViewClass
        ' The selector writes the chosen parent's id and full name straight into the form's fields
        ' by reference.
        If o.ShowAndReturn(Me.m_iSuperId, Me.m_sSuperName, m_sName, False, False) Then
            Me.txtSuper.Text = Me.m_sSuperName
        End If
    End Sub

    Private Function Valid() As Boolean
        Try
            Valid = True

            txtName.Text = ClearSpecChar(txtName.Text)
            If txtName.Text = "" Then
                ' Err.Raise throws, so the Catch below reports the message, focuses the name box
                ' and returns False.
                Err.Raise(-1, , ResourceControl.LoadResString(gc_sLanguageEmpty, "名称不能为空"))
            End If
            ' "/" is rejected because it separates levels in FullName.
            If InStr(1, txtName.Text, "/", CompareMethod.Text) > 0 Then
                Err.Raise(-1, , Replace(ResourceControl.LoadResString(gc_sLanguageBadName, "名字所含的字符非法：%s。文件名中不能包含字符：\ / : * ? "" < > |"), "%s", txtName.Text))
            End If

            ' Under Option Compare Text, a rename that only changes letter case counts as
            ' unchanged and skips the check.
            If m_sOldName <> txtName.Text Or Me.m_iOldSuperId <> Me.m_iSuperId Then
                If Not m_oViewClass.CheckUnique(Me.m_iSuperId, Me.txtName.Text) Then
                    Err.Raise(-1, , m_oViewClass.ErrDescription)
                End If
            End If
        Catch ex As Exception
            Valid = False
            txtName.Focus()
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Function

    Private Function ClearSpecChar(ByVal s As String) As String
        ' Spaces, tabs and carriage returns are removed everywhere, not just at the ends, so " my
        ' class" becomes "myclass".
        s = Trim(s)
        s = Replace(s, Chr(13), "", , , CompareMethod.Text)
        s = Replace(s, Chr(32), "", , , CompareMethod.Text)
        s = Replace(s, Chr(9), "", , , CompareMethod.Text)
        ClearSpecChar = s
    End Function

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
