' Lets the user set, for each field of a rule's destination tables, the expression that fills it.
' On load the rule's fill manner is taken and the destination tables for the rule's RtIdDest are
' read from the repository. Each table becomes a tab holding a grid, with one row per non-identity
' field. Grids and tab pages are kept in parallel arrays whose index matches the tab index, and
' PopExp, grd_CellClick and MakeFillManner all rely on that. OK rebuilds the fill manner from
' every grid before closing, and Option Compare Text makes the placeholder comparisons
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Friend Class frmDgn_RuleWord_Fill
    Inherits BaseDialogForm
#Region "Enum"
    ''' <summary>
    ''' Column numbers for Text(row, col). They follow the AddCol order in InitGrid and the SetRow
    ''' argument order in FillGrd, so columns 4 to 6 are zero-width columns carrying field id, base
    ''' type and the IfIndex flag.
    ''' </summary>
    Private Enum CESEnum_GH
        Exp = 1
        Line = 2
        FldName = 3
        RtfIdDest = 4
        BaseType = 5
        IfIndex = 6
    End Enum
#End Region
    Private Const cstLine As String = "->"
    ''' <summary>
    ''' Assigned by ShowAndReturn before ShowDialog, because the Load handler reads it at once.
    ''' </summary>
    Private m_oRule As cRuleNewWord

    '提供给调用实体的过程，显示窗体


    Private m_oFillManner As ESRuleNewWord_FillManner
    '----当前选择的Rule及其需要填充替换区的集合，用于空表的插入


    Private m_arrGrid(-1) As Ocx11.MyGrid
    ''' <summary>
    ''' Both arrays start empty (upper bound -1) and are only appended to, so entry i belongs to tab
    ''' page i as long as the tabs are built once per load.
    ''' </summary>
    Private m_arrTp(-1) As System.Windows.Forms.TabPage


    '*****************************************************************


    Public Function ShowAndReturn(ByVal oRule As cRuleNewWord) As System.Windows.Forms.DialogResult
        m_oRule = oRule
        ShowAndReturn = Me.ShowDialog()
        If ShowAndReturn = System.Windows.Forms.DialogResult.OK Then
        End If
    End Function


    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub cmdExp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExp.Click
        On Error GoTo Label1
        PopExp(tabs.SelectedIndex)
        Exit Sub
Label1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub


    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' MakeFillManner traps its own errors, so the dialog still closes with OK even when the
        ' rebuild stops partway.
        MakeFillManner()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


    ''' <summary>
    ''' If anything fails here, the OK and Exp buttons are disabled so a half-built form cannot
    ''' write back to the fill manner.
    ''' </summary>
    Private Sub frmDgn_RuleCase_Fill_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo Label5


        m_oFillManner = m_oRule.FillManner
        Me.txtTmp.Text = m_oRule.RtNameDest

        InitForm()

        Exit Sub
Label5:
        Me.cmdOk.Enabled = False
        Me.cmdExp.Enabled = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
    '----从m_oRule初始化窗体
    '目标表的取得----窗体上显示

    '-------------------------------------
    Private Sub InitForm()
        Dim n As Integer

        Dim xlRps As New ESRtTablesWord '动态库表
        Dim a_FilterRps As CESType_FilterRtTable
        Dim s_All As New ESRtTableWordRepo


        a_FilterRps = New CESType_FilterRtTable
        a_FilterRps.RtId = m_oRule.RtIdDest

        s_All.Connect(gModule.g_newConnState, "", "")
        xlRps = s_All.GetAll(a_FilterRps, True)
        ' A Nothing result becomes a raised error with the repository's own number and text, which
        ' the Load handler's trap then reports.
        If xlRps Is Nothing Then
            Err.Raise(s_All.ErrNumber, , s_All.ErrDescription)
        End If
        n = xlRps.Count

        InitForm_Tabs(n, xlRps)
    End Sub


    '----生成Tabs
    '----
    Private Sub InitForm_Tabs(ByVal n As Integer, ByRef xlTabs As ESRtTablesWord)
        Dim i As Integer


        Me.tabs.TabPages.Clear()
        ' Tables are added in collection order, so the tab at index i shows the grid that
        ' NewTabPageWithGrid stored at m_arrGrid(i).
        For i = 0 To n - 1
            Me.tabs.TabPages.Add(NewTabPageWithGrid(CType(xlTabs(i), ESRtTableWord)))
        Next

    End Sub


    Private Function NewTabPageWithGrid(ByRef xlTab As ESRtTableWord) As System.Windows.Forms.TabPage

        Dim xlC1 As New Ocx11.MyGrid
        Dim xlTp As New System.Windows.Forms.TabPage


        ''设置Tab的
        xlTp.Text = xlTab.Name

        'UPGRADE_WARNING: 无法判定对象 Tab.Style 的属性。 单击以获得更多信息:“ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"”
        '----这里的设置当前是无效的,但可以用，所以留着


        xlTp.BackColor = System.Drawing.Color.Transparent


        '--C1.2
        ''--grid prop
        xlC1.Width = 200
        xlC1.Height = 100

        ' Handlers are attached here because these grids are created at run time, while the
        ' Handles clauses name only the designer grid grd.
        AddHandler xlC1.CellDoubleClick, AddressOf grd_CellDoubleClick
        AddHandler xlC1.CellClick, AddressOf grd_CellClick


        '-- init grid
        'UPGRADE_WARNING: 无法判定对象 Tab.Style 的属性。 单击以获得更多信息:“ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"”
        InitGrid(xlC1, CInt(xlTab.Style))

        '--fill grid
        FillGrd(xlC1, xlTab)


        '****************************************************************
        '--置于FillTab 附加于NewTabPage
        xlTp.Controls.Add(xlC1)

        xlC1.Top = 3
        xlC1.Left = 1
        xlC1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)


        ' Both arrays grow by one slot in step, so their upper bounds stay equal.
        ReDim Preserve m_arrGrid(UBound(m_arrGrid) + 1)
        ReDim Preserve m_arrTp(UBound(m_arrTp) + 1)


        m_arrGrid(UBound(m_arrGrid)) = xlC1
        m_arrTp(UBound(m_arrTp)) = xlTp


        NewTabPageWithGrid = xlTp

        '********************************************************8


    End Function


    '----各个DataGridView的通用方法
    '
    Private Sub grd_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellDoubleClick
        ' Only column 1, the expression, opens the editor. The column index goes through
        ' grd.RealColumnIndex, and PopExp then works on the selected tab's grid, not on sender.
        If Not grd.RealColumnIndex(e.ColumnIndex) = 1 Then Exit Sub
        PopExp(tabs.SelectedIndex)
    End Sub

    Private Sub PopExp(ByVal index As Integer)
        Dim n As Integer
        Dim xlCtl As Ocx11.MyGrid
        Dim value As String = ""
        Dim fExp2 As New frmDgn_Exp


        On Error GoTo Label5


        xlCtl = m_arrGrid(index)
        If xlCtl.RowCount = 0 Then GoTo Label2
        n = xlCtl.CurrentRowIndex
        ' With no rows, no current row or an empty expression cell, the editor is not shown, but
        ' Label2 still disposes it.
        If n < 0 OrElse xlCtl.Text(n, CESEnum_GH.Exp) = "" Then GoTo Label2


        ' The placeholder text means "not mapped", so the editor starts from an empty expression
        ' instead.
        If xlCtl.Text(n, CESEnum_GH.Exp) = ResourceControl.LoadResString(1041, "动态状态栏用(禁止编辑)") Then
            value = ""
        Else
            value = xlCtl.Text(n, CESEnum_GH.Exp)
        End If

        Select Case fExp2.ShowAndReturn(value, False, Enum_ExpDataType.None, Enum_esExpUseFor.RuleWordFill, _
                                        CInt(xlCtl.Text(n, CESEnum_GH.BaseType)), "", m_oRule.RtId, "", False, 0, "", "", "", "")
            Case System.Windows.Forms.DialogResult.OK
                ' A blank result puts the placeholder back so MakeFillManner skips the row; any
                ' other text becomes the expression. Results other than OK leave the cell
                ' unchanged.
                If Trim(value) = "" Then
                    xlCtl.Text(n, CESEnum_GH.Exp) = ResourceControl.LoadResString(1041, "动态状态栏用(禁止编辑)")
                    xlCtl.SetRowColor(n)

                Else
                    xlCtl.Text(n, CESEnum_GH.Exp) = value
                    xlCtl.SetRowColor(n)

                End If
        End Select

Label2:
        fExp2.Dispose()
        fExp2 = Nothing
        Exit Sub

Label5:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        ' Resuming at Label2 makes sure the editor form is disposed even after an error.
        Resume Label2
    End Sub


    Private Sub grd_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellClick
        '当caption不同时对cmdTabs()的OobjectID进行设定,在使它允许单击
        '----只允许对cap与swd不空的允许单击
        Dim oIfReturn As Boolean
        Dim n As Integer
        Dim g_Bt As Boolean

        n = tabs.SelectedIndex
        oIfReturn = False


        On Error GoTo Label5
        'UPGRADE_WARNING: 无法判定对象 sender.Row 的属性。 单击以获得更多信息:“ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"”

        If m_arrGrid(n).RowCount > 0 Then
            ' sender is late-bound under Option Strict Off, so Row, RowCount and Text are resolved
            ' at run time on the clicked grid.
            Dim nRow As Integer = sender.Row
            If nRow >= 0 AndAlso nRow < sender.RowCount _
                AndAlso sender.Text(nRow, CESEnum_GH.Exp) <> "" Then
                oIfReturn = True
            End If
        End If
        g_Bt = (oIfReturn)
        ' The button is enabled only for a row whose expression cell is not empty, and Enabled is
        ' written only when it actually changes.
        If Not g_Bt = cmdExp.Enabled Then cmdExp.Enabled = g_Bt
Label2:
        Exit Sub

Label5:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume Label2
    End Sub

    Private Sub InitGrid(ByRef grid As Ocx11.MyGrid, ByVal style As Integer)
        With grid
            .AddCol(ResourceControl.LoadResString(1039, "数据源(双击进行定义编辑)"), 240, , , DataGridViewContentAlignment.MiddleCenter) ' 1 - 数据源
            .AddCol("", 50, , , DataGridViewContentAlignment.MiddleCenter) ' 2 - 验证
            ' Style 1 widens the third column from 100 to 150.
            .AddCol(ResourceControl.LoadResString(1040, "行类型"), IIf(style = 1, 150, 100), , , DataGridViewContentAlignment.MiddleCenter) ' 3 - 行类型
            .AddCol("", 0, , , DataGridViewContentAlignment.MiddleCenter) ' 4 - Dest fld id
            .AddCol("", 0, , , DataGridViewContentAlignment.MiddleCenter) ' 5 - 数据源基本类型
            .AddCol("", 0, , , DataGridViewContentAlignment.MiddleCenter) ' 6 - 是验证

        End With
    End Sub


    Private Sub FillGrd(ByRef grid As Ocx11.MyGrid, ByRef xlTab As ESRtTableWord)

        Dim i, nRow, nField As Integer

        Dim nRtfIdDest As Integer

        Dim sExp As String

        Dim bIf As Boolean

        nField = xlTab.Fields.Count
        nRow = -1
        grid.RowCount = 0
        sExp = ""
        bIf = False
        For i = 0 To nField - 1
            With xlTab.Fields(i)
                ' Identity fields get no row, so grid rows do not line up with field indexes. For
                ' example, fields (identity Id, Name, Age) give rows 0 and 1 for Name and Age, and
                ' the hidden column 4 carries each field's Id to tie the row back.
                If .IsIdentity Then Continue For
                nRow = nRow + 1
                grid.RowCount = nRow + 1
                nRtfIdDest = .Id
                '赋值

                If m_oFillManner.ContainsId(nRtfIdDest) Then
                    sExp = m_oFillManner.ItemById(nRtfIdDest).Expr '数据源


                    bIf = m_oFillManner.ItemById(nRtfIdDest).IfIndex
                    grid.SetRowColor(nRow)
                Else
                    sExp = ResourceControl.LoadResString(1041, "动态状态栏用(禁止编辑)")
                    bIf = False
                End If


                grid.SetRow(nRow, sExp, "", .Name, nRtfIdDest, CInt(.BaseType), bIf)


            End With
        Next

    End Sub

    '****************************************************************
    ' 传递当前的Tab的值 To m_oFillManner
    Private Sub MakeFillManner()

        On Error GoTo Label5


        Dim oBaseType As CESEnum_BaseType
        Dim sExp As String
        Dim i, j As Integer
        Dim xlCtl As Ocx11.MyGrid

        Dim nType As Integer


        '***************************************************************
        '----!!!
        With m_oFillManner
            ' The fill manner is cleared and rebuilt from every tab, not only the selected one, so
            ' rows reset to the placeholder drop out of it.
            .Clear()
            For i = 0 To UBound(m_arrGrid)
                xlCtl = m_arrGrid(i)
                For j = 0 To xlCtl.RowCount - 1
                    sExp = xlCtl.Text(j, CESEnum_GH.Exp)
                    nType = 0
                    ' Empty cells, cells holding the resource 1590 error text and unmapped placeholder cells are not saved.
                    If sExp <> "" And Not Trim(sExp) = Trim(ResourceControl.LoadResString(1590, "錯誤:")) _
                        And Not Trim(sExp) = Trim(ResourceControl.LoadResString(1041, "动态状态栏用(禁止编辑)")) Then

                        ' The hidden IfIndex cell holds the Boolean written by SetRow, and CBool
                        ' turns that cell text back into a flag.
                        If CBool(xlCtl.Text(j, CESEnum_GH.IfIndex)) Then
                            nType = 1
                        End If
                        oBaseType = xlCtl.Text(j, CESEnum_GH.BaseType)
                        ' nType = 1 is passed as a Boolean, so the flag reaches Add as True or
                        ' False. The id, name and base type come from the hidden and name columns.
                        .Add(xlCtl.Text(j, CESEnum_GH.RtfIdDest), xlCtl.Text(j, CESEnum_GH.FldName), sExp, nType = 1, oBaseType, 0, CESEnum_TabStyle.UserBasic)
                    End If
                Next
            Next
            ' MakeDesc runs only after every row has been added.
            .MakeDesc()
        End With


Label2:
        Exit Sub

' A failure is reported here, and the fill manner keeps whatever items were added before it.
Label5:
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume Label2
    End Sub
End Class
