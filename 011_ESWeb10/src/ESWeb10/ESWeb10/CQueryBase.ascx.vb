' A pager user control that keeps page count, record count and the zero-based page index in
' ViewState, so they survive postbacks. The host calls SetPage, and SetButtonStatus then shows the
' one-based page and swaps the first/previous and next/last link buttons for plain labels at
' either end. The Go button and the link-button commands each work out a new zero-based index,
' store it, and raise PageIndexChange. The filter checkbox raises PageFilterCheckedChanged
' together with the current index.
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace ESWeb10.ESWeb10
Public Partial Class Uo_Pagination
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Resource manager that supplies the localized caption for the filter checkbox in
    ''' ShowPageFilter.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager = Global.ESWeb10.Resources.res.ResourceManager

    Public Event PageIndexChange(ByVal sender As Object, ByVal index As Integer) '索引变化事件
    Public Event PageFilterCheckedChanged(ByVal sender As Object, ByVal checked As Boolean, ByVal pageIndex As Integer) '是否使用索引事件

    Public Property TargetId() As String
        Get
            Return ViewState("TargetId")
        End Get
        Set(ByVal value As String)
            ViewState("TargetId") = value
        End Set
    End Property

    Public Property PageCount() As Integer
        Get
            ' Before anything is stored, the ViewState entry is Nothing, and it converts to 0 for
            ' the Integer properties.
            Return ViewState("PageCount")
        End Get
        Set(ByVal value As Integer)
            ViewState("PageCount") = value
        End Set
    End Property


    Public Property RecordCount() As Integer
        Get
            Return ViewState("RecordCount")
        End Get
        Set(ByVal value As Integer)
            ViewState("RecordCount") = value
        End Set
    End Property

    Public Property PageIndex() As Integer
        Get
            Return ViewState("PageIndex")
        End Get
        Set(ByVal value As Integer)
            ViewState("PageIndex") = value
        End Set
    End Property


    ''' <summary>
    ''' 设置页码控件的属性（页数和索引，总记录数）
    ''' </summary>
    ''' <param name="pageCount">页数</param>
    ''' <param name="pageIndex">索引</param>
    Public Sub SetPage(ByVal pageCount As Integer, ByVal pageIndex As Integer, ByVal recordCount As Integer)
        Me.PageCount = pageCount
        Me.PageIndex = pageIndex
        Me.RecordCount = recordCount

        ' An index past the last page is brought back to the last page; the stored PageIndex is
        ' never set below 0.
        If pageIndex + 1 > pageCount Then
            ' Example: pageCount 5 with pageIndex 7 gives 4, so the last page (5) is displayed.
            pageIndex = pageCount - 1
            Me.PageIndex = Math.Max(pageIndex, 0)
        End If

        SetButtonStatus()
    End Sub

    ''' <summary>
    ''' 设置页码控件内包含的控件状态
    ''' </summary>
    Private Sub SetButtonStatus()
        btnGo.Visible = True
        ' The labels show a one-based page number, so index 0 displays as "1".
        lblCurPage.Text = PageIndex + 1
        txtCurPage.Text = lblCurPage.Text
        lblPageNum.Text = PageCount
        lblRecordNum.Text = RecordCount

        ' On page 1, the first and previous buttons are replaced by labels so they cannot be
        ' clicked.
        If CDbl(lblCurPage.Text) = 1 Then
            lblFirst.Visible = True
            lblPre.Visible = True
            btnFirst.Visible = False
            btnPre.Visible = False
        Else
            lblFirst.Visible = False
            lblPre.Visible = False
            btnFirst.Visible = True
            btnPre.Visible = True
        End If

        ' This compares label texts, so the next and last buttons hide only when the displayed
        ' page equals the displayed page count.
        If lblCurPage.Text = lblPageNum.Text Then
            btnNext.Visible = False
            btnLast.Visible = False
            lblNext.Visible = True
            lblLast.Visible = True
        Else
            btnNext.Visible = True
            btnLast.Visible = True
            lblNext.Visible = False
            lblLast.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' 点击转到按钮
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Input that is not a number falls back to page 1 and is then kept within 1..PageCount.
        ' Example: "9" with 5 pages becomes 5, so PageIndex becomes 4.
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        If CDbl(txtCurPage.Text) > PageCount Then
            txtCurPage.Text = PageCount
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If

        PageIndex = CDbl(txtCurPage.Text) - 1

        RaiseEvent PageIndexChange(Me, PageIndex)
    End Sub

    ''' <summary>
    ''' 控件里的LinkButton都调用这个事件
    ''' </summary>
    ''' <param name="e">传入命令行参数，可以是First、Pre、Next、Last，分别代表首页、上页、下页、末页</param>
    Public Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' Commands are matched without regard to case. An unknown argument leaves the label
        ' unchanged, so the same index is raised again.
        Dim strCmd As String = e.CommandArgument.ToString().ToLower()
        Select Case strCmd
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                ' The label text is converted to a number, changed by one and written back as
                ' text. Staying in range depends on SetButtonStatus hiding these buttons at the
                ' ends.
                lblCurPage.Text -= 1
            Case "next"
                lblCurPage.Text += 1
            Case "last"
                lblCurPage.Text = PageCount
        End Select

        PageIndex = CDbl(lblCurPage.Text) - 1
        RaiseEvent PageIndexChange(Me, PageIndex)
    End Sub

    ''' <summary>
    ''' 点击启用索引处理的复选框
    ''' </summary>
    Public Sub ChkFilter_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFilter.CheckedChanged
        ' The current PageIndex is passed along so the handler can reload the same page after the
        ' filter setting changes.
        RaiseEvent PageFilterCheckedChanged(Me, Me.chkFilter.Checked, PageIndex)
    End Sub

    ''' <summary>
    ''' 控制是否显示可使用索引的复选框
    ''' </summary>
    Public Sub ShowPageFilter(ByVal show As Boolean)
        chkFilter.Visible = show
        chkFilter.Text = mRm.GetString("S58555")
    End Sub

    ''' <summary>
    ''' 如果该复选框可见时，设置其是否被选中
    ''' </summary>
    Public Sub SetPageFilterChecked(ByVal checked As Boolean)
        chkFilter.Checked = checked
    End Sub
End Class
End Namespace
