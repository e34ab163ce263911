' A modal dialog that edits a data filter's name, description and type and saves it through the
' filter repository. The caller passes the record to ShowAndReturn, which stores it in the field
' before showing the form. The Load handler fills the controls from that field. OK checks that the
' name is non-empty and not already used, copies the controls back, saves, and closes with OK,
' after which ShowAndReturn assigns the record back to the caller.
Option Compare Text
Option Explicit On
Imports ESCore
Imports System.Windows.Forms

Public Class frmDat_SaveFilter
    Inherits BaseDialogForm

    Private m_oDataFilter As New CESType_DataFilter

    '　功能：显示窗体并返回
    '　参数：oDataFilter 过滤条件记录
    '　返回：显示窗体的结果
    Public Function ShowAndReturn(ByRef dataFilter As CESType_DataFilter) _
            As Windows.Forms.DialogResult

        ' This must be set before ShowDialog, because the Load handler reads this field to fill
        ' the controls.
        m_oDataFilter = dataFilter

        Me.ShowDialog()

        ShowAndReturn = Me.DialogResult
        ' The caller's ByRef argument is reassigned only on OK, so Cancel leaves that reference as
        ' passed.
        If Me.DialogResult = DialogResult.OK Then
            dataFilter = m_oDataFilter
        End If

    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim roFLT As New cDataFilterRepo
        roFLT.Connect(g_newConnState, "", "")

        ' From here, RaiseError and Err.Raise jump to ErrHandle, which reports the error and
        ' leaves the dialog open so the name can be corrected.
        On Error GoTo ErrHandle
        '检查名称非空，否则发出错误，重新输入
        If Trim(txtName.Text) = "" Then
            txtName.Select()
            RaiseError(27546, Me.Text)
        End If
        '检查名称重复，否则发出错误，重新输入
        If roFLT.ExistsName(m_oDataFilter.DfId, Trim(txtName.Text)) Then
            txtName.Select()
            RaiseError(27545, Me.Text, Trim(txtName.Text))

        ElseIf roFLT.ErrNumber <> 0 Then
            Err.Raise(roFLT.ErrNumber, _
                      Description:=roFLT.ErrDescription)
        End If

        '将类中数据赋值(添加成Filter包名)
        With m_oDataFilter
            .FilterName = Trim(txtName.Text)
            .FilterDesc = txtDesc.Text
            .DataType = CInt(cboType.ItemData)
        End With

        '如果没设置成功，则error
        If Not roFLT.SetDataFilter(m_oDataFilter) Then
            Err.Raise(roFLT.ErrNumber, _
                      Description:=roFLT.ErrDescription)
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

Fin:
        roFLT = Nothing
        Exit Sub

ErrHandle:
        EchoError(Err.Number, Err.Description, "", True, 0)
        Resume Fin

    End Sub

    Private Sub frmDatSaveFilter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim i As Integer
        With cboType
            ' Adds type entries 0 and 1, captioned from resource strings 27541 and 27542, before
            ' the stored DataType is applied below.
            For i = 0 To 1
                .AddItem(i, LoadResString(27541 + i), True)
            Next i
        End With

        With m_oDataFilter
            txtName.Text = .FilterName
            txtDesc.Text = .FilterDesc
            cboType.ItemData = .DataType
        End With

    End Sub
End Class
