' A dialog for creating or editing a template class record, which has a name and a parent class.
' The caller passes the record id and parent id to ShowAndReturn, and the Load event then runs
' Init. Init connects the repository and fills the text boxes from the existing record or from a
' preset parent, and it remembers the original name and parent. OK validates the input and checks
' uniqueness only when the name or parent changed, then adds or updates the record. txtSuper.Tag
' carries the parent id from start to finish.
Option Compare Text
Imports ESCCPublicAPI30
Public Class frmDgn_TmpClass
    Inherits BaseDialogForm
    Private m_iId As Integer
    Private m_sName As String
    Private m_iSuperId As Integer
    Private m_sOldName As String
    Private m_iOldSuperId As Integer
    Private m_oTmpClass As New ESTmpClassRepo

    ''' <summary>
    ''' The ByRef arguments are written back only when the result is OK, so Cancel and Abort leave
    ''' the caller's values unchanged.
    ''' </summary>
    Public Function ShowAndReturn(ByRef classId As Integer, ByRef lSuperId As Integer, ByRef className As String) As System.Windows.Forms.DialogResult
        m_iId = classId
        m_iSuperId = lSuperId


        MyBase.ShowAndReturn()

        ShowAndReturn = MyBase.DialogResult

        If ShowAndReturn.Equals(DialogResult.OK) Then
            classId = m_iId
            lSuperId = m_iSuperId
            className = m_sName
        End If
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim oTmpClass As New ESTmpClass
        Try
            ' Exit Sub inside Try still runs Finally but skips Me.Close, so a validation or
            ' uniqueness failure keeps the dialog open for correction.
            If Not Me.Valid() Then Exit Sub

            ' A Nothing Tag also converts to a String that equals "", so both empty cases become
            ' 0, and the Integer conversion near the end cannot fail on them.
            If CType(Me.txtSuper.Tag, String) = "" Then txtSuper.Tag = 0

            ' 取可编辑内容
            oTmpClass = m_oTmpClass.GetOne(m_iId)
            If oTmpClass Is Nothing Then
                oTmpClass = New ESTmpClass
            End If
            With oTmpClass

                .ClassName = txtSortName.Text
                .SuperId = IIf(CType(txtSuper.Tag, String) = "", 0, CType(txtSuper.Tag, Integer))
            End With

            '检查唯一性
            If Not m_sOldName = txtSortName.Text.Trim Or Not m_iOldSuperId = oTmpClass.SuperId Then
                ' Because of Option Compare Text, the name comparison above ignores case, so
                ' renaming "abc" to "ABC" under the same parent skips this check.
                If Not m_oTmpClass.CheckUnique(oTmpClass) Then
                    ErrorControl.EchoMsg(Me.m_oTmpClass.ErrDescription)
                    Exit Sub
                End If
            End If


            ' An id of 0 means the dialog was opened for a new record.
            If m_iId = 0 Then
                If Not m_oTmpClass.AddItem(oTmpClass) Then
                    Err.Raise(Me.m_oTmpClass.ErrNumber, , Me.m_oTmpClass.ErrDescription)
                End If
            Else
                oTmpClass.ClassId = m_iId
                If Not m_oTmpClass.UpdateItem(oTmpClass) Then
                    Err.Raise(Me.m_oTmpClass.ErrNumber, , Me.m_oTmpClass.ErrDescription)
                End If
            End If

            ' Copying ClassId back lets the caller receive the record's id after an add as well as
            ' after an update.
            m_iId = oTmpClass.ClassId
            m_sName = txtSortName.Text
            m_iSuperId = CType(txtSuper.Tag, Integer)

            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            ErrorControl.EchoMsg(ex.Message)
            ' Abort distinguishes a failed save from a user cancel, and the Close below still
            ' runs.
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        Finally
            oTmpClass = Nothing
        End Try
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' These resets have no effect on the caller, because ShowAndReturn copies the fields only
        ' on OK.
        m_iId = 0
        m_sName = ""
        m_iSuperId = 0

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnBrowser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowser.Click
        Try
            Dim lSuperId As Integer
            Dim sSuperName As String

            Dim sFilter As String

            lSuperId = 0
            ' A blank or non-numeric Tag starts the picker with parent id 0.
            If IsNumeric(txtSuper.Tag) Then lSuperId = CInt(txtSuper.Tag)
            sSuperName = txtSuper.Text.Trim
            sFilter = ""

            ' When the picker returns False, the current parent text and Tag are kept.
            If CMControl.SelectTmpClass(lSuperId, sSuperName, sFilter, False, True, txtSortName.Text.Trim) Then
                txtSuper.Text = sSuperName
                txtSuper.Tag = lSuperId
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub frmDgn_TmpClass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Init()
    End Sub

    Private Sub Init()
        Dim oTmpClass As ESTmpClass
        Try
            ' Every later GetOne, CheckUnique, AddItem and UpdateItem call uses this connection,
            ' so Init must run before OK is pressed.
            Call m_oTmpClass.Connect(gModule.g_newConnState, "", "")

            If Not m_iId = 0 Then
                oTmpClass = m_oTmpClass.GetOne(m_iId)
                If oTmpClass Is Nothing Then
                    Err.Raise(Me.m_oTmpClass.ErrNumber, , Me.m_oTmpClass.ErrDescription)
                End If

                txtSortName.Text = oTmpClass.ClassName
                txtSuper.Text = oTmpClass.SuperFullName
                txtSuper.Tag = oTmpClass.SuperId
                m_iOldSuperId = oTmpClass.SuperId
            ElseIf Not (m_iSuperId = 0) Then
                oTmpClass = m_oTmpClass.GetOne(Me.m_iSuperId)
                If oTmpClass Is Nothing Then
                    Err.Raise(Me.m_oTmpClass.ErrNumber, , Me.m_oTmpClass.ErrDescription)
                End If

                txtSuper.Text = oTmpClass.FullName
                txtSuper.Tag = oTmpClass.ClassId
                m_iOldSuperId = oTmpClass.ClassId
            Else
                m_iOldSuperId = 0
            End If

            ' This is captured after the boxes are filled, so for a new record the original name
            ' is empty and any entered name triggers the uniqueness check.
            m_sOldName = Me.txtSortName.Text.Trim

        Catch ex As Exception
            MsgBox(ex.Message)
            ' Abort tells the caller the dialog could not be prepared, as distinct from a user cancel.
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        Finally
            oTmpClass = Nothing
        End Try
    End Sub

    Private Function Valid() As Boolean
        Valid = True

        ' The cleaned text is written back to the box, so " a;b " is shown and saved as "ab".
        txtSortName.Text = ClearSpecChar(txtSortName.Text)
        If txtSortName.Text = "" Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("4005", "不能为空,请输入"))
            Valid = False
        End If

        If InStr(1, Me.txtSortName.Text, """") > 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString("5448", "不能含有非法字符[%s]"), Me.txtSortName.Text)
            Valid = False
        End If
    End Function
    ''' <summary>
    ''' Every single quote, double quote and semicolon is removed anywhere in the string.
    ''' </summary>
    Private Function ClearSpecChar(ByVal s As String) As String
        ' Trimming happens again after removal, so "x ;" becomes "x" with no trailing space.
        s = Trim(s)
        s = Replace(s, "'", "", 1, -1, CompareMethod.Text)
        s = Replace(s, """", "", 1, -1, CompareMethod.Text)
        s = Replace(s, ";", "", 1, -1, CompareMethod.Text)
        s = Trim(s)
        ClearSpecChar = s
    End Function

    
End Class
