' Finds text in the cells of the grid given through Grid, colouring each match yellow and the
' selected match orange, scrolling that match into view, and showing its position and the match
' count beside the text box. Each edit of the text resets the selection to the first match, and
' the up and down buttons move the selection and rerun the whole search. Every search is followed
' by RefreshStatus, so the colouring, count, buttons and label are rebuilt together. A DataChanged
' event from the grid clears the search through Reset.
Imports System.Windows.Forms

Public Class SearchBoxControl
    ''' <summary>
    ''' Only HideResult sets this, to True, and nothing in this class clears it.
    ''' </summary>
    Private m_bHideResult As Boolean = False

    ''' <summary>
    ''' SearchContent uses the grid with no null check, so Grid must be assigned before the text
    ''' changes or a button is clicked.
    ''' </summary>
    Private WithEvents m_oGrid As MyGrid

    ''' <summary>
    ''' One instance is assigned to every matching cell, so a change to its BackColor shows on all
    ''' of them.
    ''' </summary>
    Private m_oFoundCellStyle As New DataGridViewCellStyle
    Private m_oFocusFoundCellStyle As New DataGridViewCellStyle

    Sub New()
        InitializeComponent()
        m_oFoundCellStyle.BackColor = Color.Yellow
        m_oFocusFoundCellStyle.BackColor = Color.Orange
        ResourceControl.GetDpi(Me)
        ' Recomputed here because the field initializer read ResourceControl.m_fDpi before
        ' ResourceControl.GetDpi(Me) was called.
        m_lblResultTotalWidth = 150 * ResourceControl.m_fDpi
        Reset()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property Grid() As MyGrid
        Get
            Return Me.m_oGrid
        End Get
        Set(ByVal Value As MyGrid)
            Me.m_oGrid = Value
        End Set
    End Property

    ''' <summary>The text searched for.</summary>
    Public Property SearchTxtContent As String
        Get
            Return Me.txtContent.Text
        End Get
        Set(ByVal value As String)
            Me.txtContent.Text = value
        End Set
    End Property

    ''' <summary>The match (1-based) that the search shows focused and scrolls to.</summary>
    Public Property SelectedIndex As Integer
        Get
            Return Me.m_iSelectedIndex
        End Get
        Set(ByVal value As Integer)
            Me.m_iSelectedIndex = value
        End Set
    End Property

    ''' <summary>Whether the up and down buttons wrap from the last match to the first and back.</summary>
    Public Property CircularSearch As Boolean = True

    ''' <summary>Whether the up and down buttons stay enabled while nothing is found.</summary>
    Public Property CanUpDownWhenNoResult As Boolean

    ''' <summary>Whether the box may be collapsed to its find button (Collopsed).</summary>
    Public Property CanCollopse As Boolean

    Private m_bCollopsed As Boolean
    ''' <summary>Collapsed, only the find button shows; a box that cannot collapse stays open.</summary>
    Public Property Collopsed As Boolean
        Get
            Return m_bCollopsed
        End Get
        Set(ByVal value As Boolean)
            m_bCollopsed = value AndAlso CanCollopse
            Me.txtContent.Visible = Not m_bCollopsed
            Me.lblResult.Visible = Not m_bCollopsed
            Me.btnUp.Visible = Not m_bCollopsed
            Me.btnDown.Visible = Not m_bCollopsed
        End Set
    End Property

    Public Sub HideResult()
        Me.m_bHideResult = True
        Me.lblResult.Text = ""
        Me.lblResult.Width = 0
        CalTxtBoxWidth()
    End Sub

    ''' <summary>
    ''' If the box held text, clearing it raises TextChanged, which searches with empty text and so
    ''' removes the highlights; m_bHideResult is left as it is.
    ''' </summary>
    Public Sub Reset()
        Me.txtContent.Text = ""
        Me.lblResult.Text = ""
        Me.lblResult.Width = 0
        CalTxtBoxWidth()
        Me.m_iSelectedIndex = 1
        Me.m_iSelectedCount = 0
    End Sub

    Private m_iSelectedIndex As Integer = 1
    Private m_iSelectedCount As Integer = 0
    Private m_lblResultTotalWidth As Integer = 150 * ResourceControl.m_fDpi
    '输入条件带来的处理
    Private Sub txtContent_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtContent.TextChanged
        ' Back to the first match, so each edit focuses the earliest match in row order.
        Me.m_iSelectedIndex = 1
        SearchContent()
        RefreshStatus()
    End Sub

    Private Sub SearchContent()
        Dim sSearchContent As String
        ' Matching is a case-insensitive substring test of the trimmed text, so "AB " finds a cell
        ' showing "xaby".
        sSearchContent = txtContent.Text.Trim.ToLower

        Dim iCheckedIndex As Integer = 0
        Dim iRowIndex As Integer
        Dim iColumnIndex As Integer

        Dim oCell As DataGridViewCell
        Dim sCellText As String

        ' Walks rows, then columns by index, so match numbers run along a row and then down; the
        ' count restarts from 0 on every run.
        For iRowIndex = 0 To m_oGrid.RowCount - 1
            For iColumnIndex = 0 To m_oGrid.ColumnCount - 1
                oCell = m_oGrid.Rows(iRowIndex).Cells(iColumnIndex)
                If Not oCell.Visible Then Continue For
                ' Columns are skipped by exact type name, so a subclass of
                ' DataGridViewCheckBoxColumn is still searched.
                If oCell.OwningColumn.GetType.Name = "DataGridViewCheckBoxColumn" Then Continue For
                ' A Nothing value reads as empty and never matches; otherwise the formatted value,
                ' as the grid shows it, is compared.
                If oCell.Value Is Nothing Then
                    sCellText = ""
                Else
                    sCellText = oCell.FormattedValue.ToString.ToLower
                End If


                '判断条件再调用方法
                If Not String.IsNullOrEmpty(sCellText) AndAlso Not String.IsNullOrEmpty(sSearchContent) AndAlso sCellText.Contains(sSearchContent) Then
                    iCheckedIndex += 1
                    ' Only the match whose number equals m_iSelectedIndex is focused and scrolled
                    ' to; an index of 0 or above the count focuses none.
                    If iCheckedIndex = Me.m_iSelectedIndex Then
                        '处理搜索到的返回值，设置背景色
                        oCell.Style = m_oFocusFoundCellStyle

                        '处理滚动位置
                        MoveScroll(iRowIndex)
                    Else
                        oCell.Style = m_oFoundCellStyle
                    End If
                Else
                    ' Any style on a searched cell that does not match is dropped, even one set
                    ' elsewhere; hidden and check box cells keep theirs.
                    If oCell.HasStyle Then
                        oCell.Style = Nothing
                    End If
                End If
            Next
        Next
        Me.m_iSelectedCount = iCheckedIndex
    End Sub

    ''' <summary>
    ''' Called only for a found cell, so Rows(0) exists. The visible line count is grid height over
    ''' first-row height, rounded to Integer: height 200 with rows of 22 gives 9, so match row 12
    ''' scrolls to row 12 - 9 + 3 = 6, while any match row below 9 scrolls to the top.
    ''' </summary>
    Private Sub MoveScroll(ByVal rowIndex As Integer)
        Dim iRowIndex As Integer
        Dim iGridHeight As Integer = m_oGrid.Height
        Dim iLineCount As Integer = iGridHeight / m_oGrid.Rows(0).Height

        iRowIndex = rowIndex - iLineCount + 3

        If rowIndex >= iLineCount Then
            iRowIndex = rowIndex - iLineCount + 3
        Else
            iRowIndex = 0
        End If

        m_oGrid.FirstDisplayedScrollingRowIndex = iRowIndex
    End Sub

    Private Sub RefreshStatus()
        Me.btnUp.Enabled = Me.m_iSelectedCount > 0 OrElse CanUpDownWhenNoResult
        Me.btnDown.Enabled = Me.m_iSelectedCount > 0 OrElse CanUpDownWhenNoResult

        ' ImageList1 image 0 shows for an empty box and image 1 otherwise; this runs even when
        ' results are hidden.
        If String.IsNullOrEmpty(txtContent.Text) Then
            Me.btnClear.Image = Me.ImageList1.Images(0)
        Else
            Me.btnClear.Image = Me.ImageList1.Images(1)
        End If

        If Me.m_bHideResult Then Exit Sub

        ' Whitespace-only text clears the label just as empty text does, since the trimmed search
        ' finds nothing.
        If Not String.IsNullOrEmpty(Me.txtContent.Text.Trim) Then
            '设置搜索结果情况
            If Me.m_iSelectedCount = 0 Then
                Me.lblResult.Text = ResourceControl.LoadResString("R40519", "没有找到相关记录")
            Else
                Me.lblResult.Text = ResourceControl.GetErrMsg(ResourceControl.LoadResString("R40520"), Me.m_iSelectedIndex.ToString, Me.m_iSelectedCount)
            End If
            ' The label width is set before CalTxtBoxWidth because the text box takes the width
            ' the label leaves.
            Me.lblResult.Width = m_lblResultTotalWidth
            CalTxtBoxWidth()
        Else
            Me.lblResult.Text = ""
            Me.lblResult.Width = 0
            CalTxtBoxWidth()
        End If
    End Sub

    ''' <summary>
    ''' With CircularSearch, wraps from the first match to the last. The search reruns to move the highlight.
    ''' </summary>
    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click
        If m_iSelectedIndex > 1 Then
            m_iSelectedIndex -= 1
        ElseIf CircularSearch Then
            m_iSelectedIndex = m_iSelectedCount
        End If
        SearchContent()
        RefreshStatus()
    End Sub

    ''' <summary>
    ''' With CircularSearch, wraps from the last match back to the first.
    ''' </summary>
    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.Click
        ' With 3 matches, index 3 becomes 1 with CircularSearch and stays 3 without it; the search
        ' reruns either way.
        If m_iSelectedIndex < m_iSelectedCount Then
            m_iSelectedIndex += 1
        ElseIf CircularSearch Then
            m_iSelectedIndex = 1
        End If
        SearchContent()
        RefreshStatus()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ' When the box held text this raises TextChanged, which resets the index to 1 and
        ' searches; the two calls below then repeat that empty search.
        Me.txtContent.Text = ""
        SearchContent()
        RefreshStatus()
    End Sub

    Private Sub DataGridChange() Handles m_oGrid.DataChanged
        Me.Reset()
    End Sub

    ''' <summary>
    ''' The text box gets the control width less the three buttons and the label: 300 - 3 × 24 - 150
    ''' leaves 78.
    ''' </summary>
    Private Sub CalTxtBoxWidth()
        Me.txtContent.Width = Me.Width - Me.btnClear.Width - Me.btnDown.Width - Me.btnUp.Width - Me.lblResult.Width
    End Sub

End Class
